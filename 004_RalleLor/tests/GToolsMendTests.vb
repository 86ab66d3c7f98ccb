''' <summary>
''' Cases that GTools got wrong on ordinary G-code before they were mended (issue 5), one test
''' per fault, run through the public jobs.
''' </summary>
Public Class GToolsMendTests

    <Fact>
    Public Sub ModeWordsFollowedBySpaceAreRead()
        Dim g As New GTools()
        ' G91 then G1 on the same spaced line: the second X10 adds to the first.
        Assert.Equal(20.0F, g.GetMaxSizeRect("G91 G1 X10" & vbLf & "G1 X10").Width)
        Dim path = g.Create2DToolPathGraphicsPath(New List(Of String) From {"G91 G1 X10", "G1 X10"})
        Assert.Equal(20.0F, path.GetBounds().Width, 3)
        Assert.Equal(2.0, g.CalculateJobTimeCURR("G91 G1 X10 F600" & vbLf & "G1 X10"), 6)

        ' A spaced G2 is converted into G1 segments.
        Dim lines = g.ConvertArcsToLines(New List(Of String) From {"G2 X10 Y0 I5 J0"}, 1)
        Assert.True(lines.Count > 1)
        Assert.All(lines, Sub(l) Assert.StartsWith("G1 ", l))
        Assert.Equal("G1 X10 Y0", lines.Last())
    End Sub

    <Fact>
    Public Sub MotionWordsAreReadWhole()
        Dim g As New GTools()
        ' G02 is an arc, not a G0 line: it bulges 5 above the chord.
        Dim path = g.Create2DToolPathGraphicsPath(New List(Of String) From {"G02 X10 Y0 I5 J0"})
        Assert.True(path.GetBounds().Height > 4.0F)
        Dim arc = g.ConvertArcsToLines(New List(Of String) From {"G02 X10 Y0 I5 J0"}, 1)
        Assert.Equal(16, arc.Count)
        Assert.Equal("G1 X5 Y5", arc(7))
        ' Half circle of radius 5 at 10 mm/s.
        Assert.Equal(Math.PI * 5 / 10, g.CalculateJobTimeCURR("G1 F600" & vbLf & "G02 X10 Y0 I5 J0"), 6)
        ' G21 is not a G2: the modal G1 moves 50 mm at 10 mm/s.
        Assert.Equal(5.0, g.CalculateJobTimeCURR("G1 F600" & vbLf & "G21" & vbLf & "X50"), 6)
    End Sub

    <Fact>
    Public Sub JobBoundsReportSpindleAndModes()
        Dim g As New GTools()
        Dim job = g.GetMaxSizeBounds("G21 G91" & vbLf & "M4 S1000" & vbLf & "G1 X10" & vbLf & "M5" & vbLf & "M30")
        ' M30 ends the program; it does not start the spindle.
        Assert.Equal("M4", job.SpindleON)
        Assert.Equal("M5", job.SpindleOFF)
        Assert.Equal("G21", job.UnitMode)
        Assert.Equal("G91", job.JobUnit)
        Assert.Equal("M3", g.GetMaxSizeBounds("M03" & vbLf & "G1 X1").SpindleON)
    End Sub

    <Fact>
    Public Sub CompactArcsMoveToTheirEndPoint()
        Dim g As New GTools()
        Assert.Equal(20.0F, g.GetMaxSizeRect("G91" & vbLf & "G1X10" & vbLf & "G2X10Y0I5J0").Width)
        Assert.Equal(10.0F, g.GetMaxSizeRect("G2X10Y0I5J0").Width)
    End Sub

    <Fact>
    Public Sub G68RotatesMovesUntilG69()
        Dim g As New GTools()
        ' Forced rotation of 90 degrees about the origin; G21 is not a move, and the file's own G68 line is dropped.
        Dim forced = g.ProcessG68GCode(New List(Of String) From {"G17 G21 G90", "G68 X5 Y5 R45", "G0 X10 Y0", "G01 X0 Y5"}, True, 0, 0, 90)
        Assert.Equal(New String() {"G21", "G0 X0 Y10", "G01 X-5 Y0"}, forced.ToArray())
        ' An arc's center offset turns with it.
        Assert.Equal("G2 X0 Y10 I0 J5", g.ProcessG68GCode(New List(Of String) From {"G2 X10 Y0 I5 J0"}, True, 0, 0, 90).Single())

        ' The same rotation from a G68 line in the file; G69 ends it.
        Dim inFile = g.ProcessG68GCode(New List(Of String) From {"G68 X0 Y0 R90", "G1 X10 Y0", "G69", "G1 X10 Y0"})
        Assert.Equal(New String() {"G1 X0 Y10", "G1 X10 Y0"}, inFile.ToArray())
    End Sub

    <Fact>
    Public Sub RestartCodeHasPlainLines()
        Dim g As New GTools()
        Dim lines As New List(Of String) From {"G21", "G90", "M3 S1000", "G1 X0 Y0 Z-1 F300", "G2 X10 Y0 I5 J0", "G1 X20"}
        Dim startup = g.JobStartUpGcode(lines, 5, 5.0F, False)
        Assert.Equal(New String() {"G21", "G90", "G0 Z5", "G0 X10 Y0", "M3 S1000", "G0 Z-1", "G17 F300", ""},
                     startup.ToArray())
    End Sub

    <Fact>
    Public Sub FullCircleJobTimeIsTimed()
        ' A circle of R5 given by I alone, at 10 mm/s.
        Assert.Equal(Math.PI, New GTools().CalculateJobTime("G1 F600" & vbLf & "G2 I5 J0", 1000, 1000, 1000, 1.0E+9, 1.0E+9, 1.0E+9), 4)
    End Sub

    Private Shared Sub InDecimalCommaLocale(check As Action)
        Dim thread = Threading.Thread.CurrentThread
        Dim saved = thread.CurrentCulture
        thread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            check()
        Finally
            thread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub RestartCodeUsesDecimalPoints()
        Dim lines As New List(Of String) From {"M3 S1000", "G4 P0.5", "G1 X1.5 F150.5"}
        InDecimalCommaLocale(Sub() Assert.Equal(New String() {"G0 X1.5", "M3 S1000", "G4 P0.5", "G17 F150.5", ""},
                                                New GTools().JobStartUpGcode(lines, 3, 5.0F, False).ToArray()))
    End Sub

    <Fact>
    Public Sub DecimalCommaLocaleReadsAndWritesPoints()
        InDecimalCommaLocale(
            Sub()
                Dim g As New GTools()
                Assert.Equal(1.5F, g.GetMaxSizeRect("G1 X1.5").Width)
                Assert.Equal(1.5F, g.Create2DToolPathGraphicsPath(New List(Of String) From {"G1 X1.5"}).GetBounds().Width, 3)
                Assert.Equal(0.15, g.CalculateJobTimeCURR("G1 F600 X1.5"), 6)
                Assert.Equal("G1 X1.5 Y0", g.ConvertArcsToLines(New List(Of String) From {"G2 X1.5 Y0 I0.75 J0"}, 1).Last())
                Assert.Equal("G1 X1.5", g.ProcessG68GCode(New List(Of String) From {"G1 X1.5"}, True).Single())
                Assert.Contains("G01 F100 Z3.00", g.GenerateThreadMillingGCode(4, 10, 8.5, 1.5, 10, 6, 500, 100))
                Assert.Contains("G3 I0.25 J0", g.GenerateThreadMillGCode(GTools.ThreadType.M3, 2, 1, 10000, 300))
            End Sub)
    End Sub

End Class
