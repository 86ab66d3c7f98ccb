Public Class GToolsTests

    Private ReadOnly _tools As New GTools()

    Private Shared Function Lines(ParamArray text As String()) As List(Of String)
        Return New List(Of String)(text)
    End Function

    ' Reads the X and Y words of a "G1 X.. Y.." line written by the arc converters.
    Private Shared Function XY(line As String) As PointF
        Dim words = line.Split(" "c)
        Return New PointF(Single.Parse(words(1).Substring(1), Globalization.CultureInfo.InvariantCulture),
                          Single.Parse(words(2).Substring(1), Globalization.CultureInfo.InvariantCulture))
    End Function

#Region "Job bounds"

    <Fact>
    Public Sub MaxSizeRectFollowsAbsoluteAndRelativeMoves()
        ' The first move starts at the origin.
        Dim rect = _tools.GetMaxSizeRect("G90" & vbLf & "G0 X-5 Y2" & vbLf & "G1 X20 Y10" & vbLf &
                                         "G91" & vbLf & "G1 X5 Y-4")
        Assert.Equal(New RectangleF(-5, 0, 30, 10), rect)
    End Sub

    <Fact>
    Public Sub MaxSizeBoundsReportsExtentsSpindleToolsAndStock()
        Dim gcode = String.Join(vbLf,
            "(STOCKSIZE: X120 Y80.5 Z12)",
            "G90",
            "T1 M6",
            "M03 S12000",
            "G0 X10 Y0 Z5",
            "G1 Z-2 F300",
            "G3 X-10 Y0 I-10 J0",
            "G91",
            "G1 Y-5",
            "T2",
            "M5")
        Dim job = _tools.GetMaxSizeBounds(gcode)

        ' The half circle from (10,0) to (-10,0) about the origin bulges up to Y10.
        Assert.Equal(20.0F, job.JobWidth)
        Assert.Equal(15.0F, job.JobLength)
        Assert.Equal(7.0F, job.JobHeight)
        Assert.Equal(-10.0F, job.JobXOffset)
        Assert.Equal(-5.0F, job.JobYOffset)
        Assert.Equal(5.0F, job.JobSafeZ)
        Assert.Equal(2.0F, job.JobCutDepth)
        Assert.Equal(11, job.NumberOfLines)
        Assert.Equal("M3", job.SpindleON)
        Assert.Equal("M5", job.SpindleOFF)
        Assert.Equal("1:3|2:10|", job.ToolList)
        Assert.Equal(120.0F, job.StockX)
        Assert.Equal(80.5F, job.StockY)
        Assert.Equal(12.0F, job.StockZ)
    End Sub

    <Fact>
    Public Sub BoundsOfTextWithoutMovesOrThatFailsAreEmpty()
        ' No axis word leaves every range at 0, not at the start sentinels.
        Dim job = _tools.GetMaxSizeBounds("M3 S1000" & vbLf & "M5")
        Assert.Equal(0.0F, job.JobWidth)
        Assert.Equal(0.0F, job.JobCutDepth)
        Assert.Equal("", job.ToolList)
        ' A failure returns Nothing, or an empty rectangle.
        Assert.Null(_tools.GetMaxSizeBounds(Nothing))
        Assert.Equal(RectangleF.Empty, _tools.GetMaxSizeRect("G1 X1.2.3"))
    End Sub

#End Region

#Region "2D toolpath outline"

    <Fact>
    Public Sub ToolPathOutlineDrawsLinesAndArcs()
        ' A line to (10,0), a quarter circle about the origin to (0,10), then a G2 half circle
        ' of R5 over the top from (0,10) to (10,10).
        Using path = _tools.Create2DToolPathGraphicsPath(Lines(
                "(outline)", "G1 X10 Y0", "G3 X0 Y10 I-10 J0", "G2 X10 Y10 R5"))
            Dim b = path.GetBounds()
            Assert.Equal(0.0F, b.Left, 3)
            Assert.Equal(0.0F, b.Top, 3)
            Assert.Equal(10.0F, b.Right, 3)
            Assert.Equal(15.0F, b.Bottom, 3)
        End Using
    End Sub

    <Fact>
    Public Sub ToolPathOutlineRules()
        ' Nothing moves before a motion word; the mode is modal; G91 adds; a Z-only move adds
        ' nothing; an R below half the chord falls back to a straight line.
        Using path = _tools.Create2DToolPathGraphicsPath(Lines(
                "X50 Y50", "G1 X2 Y0", "X4", "G91", "Y3", "G1 Z-1", "G90", "G2 X20 Y3 R1"))
            Assert.Equal(New PointF() {New PointF(0, 0), New PointF(2, 0), New PointF(4, 0),
                                       New PointF(4, 3), New PointF(20, 3)},
                         path.PathPoints.Distinct())
        End Using
    End Sub

#End Region

#Region "Arcs to lines"

    <Fact>
    Public Sub ContainsArcsIgnoresCommentsAndFindsG2G3()
        Assert.False(_tools.ContainsArcs(Lines("G1 X1 Y1", "(G2 in a comment)", "G1 X2 ; G3")))
        Assert.True(_tools.ContainsArcs(Lines("G1 X1 Y1", "g03 X2 Y1 I1 J0")))
    End Sub

    <Fact>
    Public Sub ConvertArcsToLinesSplitsAnArcBySegmentsPerMm()
        Dim result = _tools.ConvertArcsToLines(Lines("G90", "", "G1X10Y0", "G3X0Y10I-10J0"), 1.0)

        ' The quarter circle of R10 is 15.7 mm long: 16 segments at one per mm. The blank line
        ' is dropped.
        Assert.Equal(18, result.Count)
        Assert.Equal("G90", result(0))
        Assert.Equal("G1X10Y0", result(1))
        For Each line In result.Skip(2)
            Dim p = XY(line)
            Assert.Equal(10.0, Math.Sqrt(p.X * p.X + p.Y * p.Y), 2)
        Next
        Assert.Equal("G1 X0 Y10", result(17))
    End Sub

    <Fact>
    Public Sub EnhancedConversionMeetsChordToleranceAndCarriesFeed()
        Dim result = _tools.ConvertArcsToLinesEnhanced(
            Lines("(start)", "G90", "G1 X10 Y0 F300", "G3 X0 Y10 I-10 J0", "G1 X0 Y20"), 0.01)

        ' R10 at 0.01 mm allows 0.0894 rad a chord: a quarter circle needs 18.
        Assert.Equal(22, result.Count)
        Assert.Equal("(start)", result(0))
        Assert.EndsWith(" F300", result(3))
        Assert.Equal("G1 X0 Y10", result(20))
        Assert.Equal("G1 X0 Y20", result(21))
        For i = 3 To 19
            Dim p = XY(result(i))
            Assert.Equal(10.0, Math.Sqrt(p.X * p.X + p.Y * p.Y), 3)
        Next
    End Sub

    <Fact>
    Public Sub EnhancedConversionRules()
        ' A full circle with no X/Y: the chord angle is capped at 22.5 degrees, so 16 chords.
        Dim circle = _tools.ConvertArcsToLinesEnhanced(Lines("G2 I5 J0"), 100)
        Assert.Equal(16, circle.Count)
        Dim last = XY(circle(15))
        Assert.Equal(0.0F, last.X, 3)
        Assert.Equal(0.0F, last.Y, 3)

        ' R picks the centre side by direction and sign: (5,12) for G3 R13, (5,-12) for R-13.
        For Each sign In {1, -1}
            Dim arc = _tools.ConvertArcsToLinesEnhanced(Lines("G3 X10 Y0 R" & (13 * sign).ToString()), 0.05)
            For Each line In arc
                Dim p = XY(line)
                Assert.Equal(13.0, Math.Sqrt((p.X - 5) ^ 2 + (p.Y - 12 * sign) ^ 2), 3)
            Next
        Next

        ' A Z change is spread over the chords as a helix.
        Dim helix = _tools.ConvertArcsToLinesEnhanced(Lines("G3 X0 Y0 I5 J0 Z-1"), 100)
        Assert.EndsWith(" Z-0.5", helix(7))
        Assert.EndsWith(" Z-1", helix(15))

        ' A zero-length R arc is passed through, and so is a G word that is not a motion.
        Assert.Equal(Lines("G2 X0 Y0 R5", "G17 X3"),
                     _tools.ConvertArcsToLinesEnhanced(Lines("G2 X0 Y0 R5", "G17 X3"), 0.01))
    End Sub

#End Region

#Region "Job time"

    <Fact>
    Public Sub JobTimeIsPathLengthOverFeedPlusDwell()
        ' The first rapid has no feed yet and takes no time. At F600 (10 mm/s): 10 mm, a half
        ' circle of R10 (31.4 mm), then a 2 s dwell.
        Dim t = _tools.CalculateJobTimeCURR(String.Join(vbCrLf,
            "G0 X-10 Y0", "; comment", "G1 X0 Y0 F600", "G3 X20 Y0 I10 J0", "G4 P2"))
        Assert.Equal(1.0 + Math.PI + 2.0, t, 6)
    End Sub

    <Fact>
    Public Sub JobTimeWithAccelerationUsesTrapezoidAndDwell()
        ' 100 mm at 10 mm/s with 100 mm/s²: 0.5 mm to speed up and to stop, 10.1 s in all.
        Dim t = _tools.CalculateJobTime("G1 F600 X100" & vbLf & "G4 P2", 50, 50, 50, 100, 100, 100)
        Assert.Equal(12.1, t, 6)
    End Sub

    <Fact>
    Public Sub JobTimeAxisLimitsAndShortMoves()
        ' Along (3,4) the Y axis limits the path to 50 / 0.8 = 62.5 mm/s and 1000 / 0.8 = 1250 mm/s².
        Dim capped = _tools.CalculateJobTime("G1 F6000 X3 Y4", 50, 50, 50, 1000, 1000, 1000)
        Assert.Equal(2 * 0.05 + (5 - 3.125) / 62.5, capped, 6)

        ' 0.5 mm at 100 mm/s² never reaches 10 mm/s: 2 * sqrt(0.5 / 100).
        Dim shortMove = _tools.CalculateJobTime("G1 F600 X0.5", 50, 50, 50, 100, 100, 100)
        Assert.Equal(2 * Math.Sqrt(0.005), shortMove, 6)

        ' Moves before any F take no time, and lines continue the last motion mode.
        Assert.Equal(1.0, _tools.CalculateJobTime("G0 X100" & vbLf & "F600" & vbLf & "X110",
                                                   1000, 1000, 1000, 1.0E+9, 1.0E+9, 1.0E+9), 4)
    End Sub

#End Region

#Region "Machine state and restart code"

    Private Shared ReadOnly Job As List(Of String) = Lines(
        "G21 G90", "T2 M6", "M03 S12000", "G0 X10 Y20 Z5", "G1 Z-1 F300 (plunge)", "G4 P1.5", "G1 X30", "G1 X40")

    <Fact>
    Public Sub StateAtLineReplaysTheLinesBeforeIt()
        Dim state = _tools.GetGCodeStateAtLine(Job, 7)
        Assert.Equal(30.0F, state.X)
        Assert.Equal(20.0F, state.Y)
        Assert.Equal(-1.0F, state.Z)
        Assert.Equal("M3", state.SpindleState)
        Assert.Equal(12000.0F, state.SpindleSpeed)
        Assert.Equal(300.0F, state.FeedRate)
        Assert.Equal(1.5F, state.MaxDwellDuration)
        Assert.Equal("T2", state.CurrentTool)
        Assert.Equal("G21", state.UnitMode)
        Assert.Equal("G90", state.PositionMode)
        Assert.Equal("G17", state.Plane)
        Assert.Equal("G1", state.LastMotionType)
    End Sub

    <Fact>
    Public Sub StartupCodeLiftsPositionsStartsSpindleAndPlunges()
        Dim state = _tools.GetGCodeStateAtLine(Job, 7)
        Assert.Equal(String.Join(vbCrLf, "G21", "G90", "G0 Z10", "G0 X30 Y20", "M3 S12000", "G4 P1.5",
                                 "G0 Z-1", "G17 F300", "", ""),
                     _tools.GetStartupGCode(state, 10, False))

        ' In laser mode the spindle comes after every positioning move.
        Assert.Equal(String.Join(vbCrLf, "G21", "G90", "G0 Z10", "G0 X30 Y20", "G0 Z-1", "M3 S12000",
                                 "G4 P1.5", "G17 F300", "", ""),
                     _tools.GetStartupGCode(state, 10, True))

        ' Values never found are left out, and a missing feed becomes F1000.
        Assert.Equal(" F1000" & vbCrLf & vbCrLf, _tools.GetStartupGCode(New GTools.GCodeState(), 10, False))
    End Sub

    <Fact>
    Public Sub JobStartUpCodeListsTheLinesAndChecksTheLineNumber()
        Dim code = _tools.JobStartUpGcode(Job, 4, 15, False)
        Assert.Equal(Lines("G21", "G90", "G0 Z15", "G0 X10 Y20", "M3 S12000", "G0 Z5", "G17 F1000", ""), code)

        Assert.Throws(Of ArgumentException)(Sub() _tools.JobStartUpGcode(Job, 0, 15, False))
        Assert.Throws(Of ArgumentException)(Sub() _tools.JobStartUpGcode(Job, Job.Count + 1, 15, False))
    End Sub

#End Region

#Region "Rotation"

    <Fact>
    Public Sub RotateCoordTurnsWithinThePlane()
        Dim quarter = Math.PI / 2
        AssertPoint({0, 1, 0}, _tools.RotateCoord(1, 0, 0, quarter, "G17"))
        AssertPoint({0, 0, -1}, _tools.RotateCoord(1, 0, 0, quarter, "g18"))
        AssertPoint({0, 0, 1}, _tools.RotateCoord(0, 1, 0, quarter, "G19"))
        Assert.Throws(Of ArgumentException)(Sub() _tools.RotateCoord(1, 0, 0, quarter, "G20"))
    End Sub

    Private Shared Sub AssertPoint(expected As Double(), actual As Double())
        For i = 0 To 2
            Assert.Equal(expected(i), actual(i), 9)
        Next
    End Sub

    <Fact>
    Public Sub G68PassThroughDropsCommentsToolsAndModeWords()
        Assert.Equal(Lines("M3 S1000", "G4 P1.5"),
                     _tools.ProcessG68GCode(Lines("(setup)", "; note", "T1", "G90 G17", "M03 S1000", "G04 P01.5")))
    End Sub

#End Region

#Region "Thread milling"

    <Fact>
    Public Sub ThreadMillCodeHelixesEachPass()
        Dim lines = _tools.GenerateThreadMillGCode(GTools.ThreadType.M6, 2, 2, 10000, 300).
            Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)

        Assert.Equal({"G21 ; Set units to millimeters", "G17 ; Select XY plane", "F300 ; Set feed rate",
                      "S10000 ; Set spindle speed", "G0 Z0 ; Move to safe height"}, lines.Take(5))
        ' M6 has a 1 mm pitch: circles of I0.5, 72 steps of 5 degrees in each of the two passes.
        Assert.Equal(2, lines.Count(Function(l) l = "G0 X-0.5 Y0 ; Position to start of helix"))
        Assert.Equal(144, lines.Count(Function(l) l = "G3 I0.5 J0 ; Counterclockwise circle"))
        Assert.Contains("G1 Z-0.5 ; Move down", lines)
        Assert.Contains("G1 Z-1 ; Move down", lines)
        Assert.Equal("G0 Z0 ; Return to safe height", lines.Last())

        ' No passes: only the header and the final retraction.
        Assert.Equal(6, _tools.GenerateThreadMillGCode(GTools.ThreadType.M3, 2, 0, 10000, 300).
            Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Length)
    End Sub

    <Fact>
    Public Sub ThreadMillingCodeStepsOnePitchPerArc()
        Dim words = _tools.GenerateThreadMillingGCode(4, 10, 8.5, 1.5, 10, 6, 500, 100).
            Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)

        Assert.Equal({"G99", "G00 X5 Y0 Z5.00", "G01 F100 Z3.00", "G02 F500 X5 Y0 I0.75 J0 Z3.00",
                      "G03 F500 X5 Y0 I-0.75 J0 Z1.50"}, words.Take(5))
        ' 10 / 1.5 rounds to 7: eight G02/G03 pairs, going down to Z-9.
        Assert.Equal(8, words.Count(Function(w) w.StartsWith("G02 F500 X5 Y0 I0.75 J0 Z")))
        Assert.Equal(8, words.Count(Function(w) w.StartsWith("G03 F500 X5 Y0 I-0.75 J0 Z")))
        Assert.Equal("G03 F500 X5 Y0 I-0.75 J0 Z-9.00", words(words.Length - 2))
        Assert.Equal("G00 Z10", words.Last())
    End Sub

#End Region

#Region "Word forms, modes and locales"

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

#End Region

End Class
