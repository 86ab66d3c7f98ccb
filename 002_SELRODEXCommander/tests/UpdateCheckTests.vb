Public Class UpdateCheckTests

    <Fact>
    Public Sub UpdateCheckAsksTheServerAndReportsThatTheDownloadCannotComplete()
        Dim url As String = "http://127.0.0.1:8766/"
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add(url)
        listener.Start()
        Dim requested As String = Nothing
        Dim serve = Task.Run(Sub()
                                 Dim ctx = listener.GetContext()
                                 requested = ctx.Request.Url.AbsolutePath
                                 Dim body = Text.Encoding.ASCII.GetBytes("1.1" & vbCrLf & "ReleaseNotes.txt")
                                 ctx.Response.OutputStream.Write(body, 0, body.Length)
                                 ctx.Response.Close()
                             End Sub)
        ' frmMain reads ServiceConfig.txt beside the running executable.
        Dim config As String = IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), "ServiceConfig.txt")
        IO.File.WriteAllText(config, url & vbCrLf & "1.0")
        Try
            Using frm As New frmMain()
                frm.Show()
                Assert.True(serve.Wait(5000))
                Assert.Equal("/VersionCheck.txt", requested)
                Assert.Equal("Server cannot be contacted at this time", frm.Controls.Find("lblResponse", True)(0).Text)
            End Using
        Finally
            listener.Stop()
            IO.File.Delete(config)
        End Try
    End Sub

    <Fact>
    Public Sub FailedUpdateCheckStartsTheCommanderWithoutReadingTheVersionFile()
        Dim config As String = IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), "ServiceConfig.txt")
        IO.File.WriteAllText(config, "http://127.0.0.1:8767/" & vbCrLf & "1.0")
        ' Closes the message box that shows the downloader's error.
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        If TypeOf f IsNot frmMain Then f.Close()
                                    Next
                                End Sub
        closer.Start()
        Try
            Using frm As New frmMain()
                ' A cancelled download throws.
                frm.HTTP.Cancel()
                frm.Show()
                Dim splash = CType(frm.GetType().GetField("_tmrSplash", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm), Timer)
                Assert.True(splash.Enabled)
            End Using
        Finally
            closer.Dispose()
            IO.File.Delete(config)
        End Try
    End Sub

End Class
