''' <summary>
''' Reads the G-code file named on the command line (sample.nc beside the program when none is
''' named) and prints what RalleLor's GTools and ToolProfileCodec compute from it.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        Dim file As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.nc"))
        If Not IO.File.Exists(file) Then
            Console.Error.WriteLine("No such G-code file: " & file)
            Return 1
        End If
        Dim text As String = IO.File.ReadAllText(file)
        Dim lines As New List(Of String)(IO.File.ReadAllLines(file))
        Dim tools As New GTools()

        Console.WriteLine("File: " & Path.GetFileName(file))
        Dim job = tools.GetMaxSizeBounds(text)
        If job Is Nothing Then
            Console.Error.WriteLine("The job bounds could not be read.")
            Return 1
        End If
        Console.WriteLine("Job size (X x Y x Z): {0} x {1} x {2}", job.JobWidth, job.JobLength, job.JobHeight)
        Console.WriteLine("Offsets: X {0}, Y {1}; safe Z {2}; cut depth {3}", job.JobXOffset, job.JobYOffset, job.JobSafeZ, job.JobCutDepth)
        Console.WriteLine("Lines: {0}; units {1}; positioning {2}", job.NumberOfLines, job.UnitMode, job.JobUnit)
        Console.WriteLine("Spindle on {0}, off {1}", job.SpindleON, job.SpindleOFF)
        For Each entry In job.ToolList.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts = entry.Split(":"c)
            Console.WriteLine("Tool T{0} from line {1}", parts(0), parts(1))
        Next
        If job.StockX > 0 OrElse job.StockY > 0 OrElse job.StockZ > 0 Then
            Console.WriteLine("Stock: {0} x {1} x {2}", job.StockX, job.StockY, job.StockZ)
        End If

        Dim seconds As Double = tools.CalculateJobTimeCURR(text)
        Console.WriteLine("Estimated time: {0} ({1:0.0} s)", TimeSpan.FromSeconds(Math.Round(seconds)), seconds)

        Dim hasArcs As Boolean = tools.ContainsArcs(lines)
        Console.WriteLine("Arcs: {0}", If(hasArcs, "yes", "no"))
        If hasArcs Then
            Console.WriteLine("Lines after arcs to lines (2 per mm): {0}", tools.ConvertArcsToLines(lines, 2).Count)
        End If

        ' A custom tool's profile token, "U" then the token, as tool descriptions carry it.
        For Each m As Match In Regex.Matches(text.ToUpperInvariant(), "\bU([0-9A-HJ-LN-TV-Z]{4,}M\d+\.?\d*)\b")
            Dim token = m.Groups(1).Value
            Dim radii As Double() = Nothing
            Dim cutLength As Double
            If ToolProfileCodec.TryDecodeHeaderToken(token, 1.0, radii, cutLength) Then
                Console.WriteLine("Profile {0}: {1} radii over {2} mm, as parts of the tool radius:", token, radii.Length, cutLength)
                Console.WriteLine("  " & String.Join(" ", radii.Select(Function(r) r.ToString("0.00"))))
            Else
                Console.WriteLine("Profile {0}: not a valid token", token)
            End If
        Next
        Return 0
    End Function

End Module
