#!/usr/bin/env bash
# Builds the whole suite and runs every test assembly under Mono, on a virtual display.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build CNCSuite.sln
export MONO_IOMAP=all
# Mono's file dialog opens in the folder it last used, kept in ~/.mono/mwf_config; a folder that is gone
# since stops it on a message box that the tests do not expect, so each run starts without that file.
rm -f "$HOME/.mono/mwf_config"
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
status=0
for tests in */tests/bin/Debug/net48/*.Tests.dll; do
  xvfb-run -a mono "$runner" "$tests" || status=1
done
exit $status
