Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Drawing.Drawing2D


''' <summary>
''' Helpers for parsing and rewriting G-code text. Most methods keep their own position and G90/G91
''' state in locals, so one call does not affect another. The instance fields below are the
''' exception.
''' </summary>
Public Class GTools
    ''' <summary>
    ''' ProcessMovementWithRotation and UpdateCurrentPosition read these fields, and the first three
    ''' position and mode fields are also written by them. Because they are instance fields, a
    ''' position stored by one call carries into the next call on the same GTools object.
    ''' </summary>
    Dim rotationPoint As PointF
    Dim rotationAngle As Double
    Dim currentPlane As String
    Dim currentX As Single
    Dim currentY As Single
    Dim rotationActive As Boolean = False
    Dim currentMode As String = "G90"

    ''' <summary>
    ''' Splits one line into words, each a letter followed by everything up to the next letter.
    ''' Example: "G1X10Y-5" gives {"G1","X10","Y-5"}, and "G1 X10" gives {"G1","X10"}. Each word is
    ''' trimmed of the spaces that follow it. Text before the first letter
    ''' is dropped, and an N word comes out as a component of its own.
    ''' </summary>
    Public Function SplitString(input As String) As String()
        Dim components As String()

        ' Define a regular expression to match the letters and numbers separately
        Dim pattern As String = "[A-Za-z][^A-Za-z]*"

        'first, take care of the special comment characters ";" and "("
        If input.Contains(";") Then
            'take just the left part of input until we find the ";"
            input = input.Split(";")(0)
        End If
        ' Everything from the first "(" onward is dropped, including any code after the matching
        ' ")". Example: "G1 (rapid) X5" leaves "G1 ".
        If input.Contains("(") Then
            'take just the left part of input until we find the "("
            input = input.Split("(")(0)
        End If

        ' Returns a one-element array holding "" rather than an empty array, so callers that only
        ' test Length = 0 still get one empty word. Whitespace-only text does not take this
        ' branch. It reaches the regex, which finds no letters and returns an empty array.
        If input = "" Then
            'No data there (that we care about)
            Return {""}
        End If

        'Now see if we need to split up this string
        ' Find the components using the regular expression
        components = Regex.Matches(input, pattern). _
        Cast(Of Match)(). _
        Select(Function(m) m.Value.Trim()). _
        ToArray()

        Return components
    End Function
    ''' <summary>
    ''' Bounding rectangle of the X and Y words in the text, following G90/G91. A Catch returning
    ''' Nothing from a RectangleF function gives an all-zero rectangle. If no X word (or no Y word)
    ''' is ever read, that axis keeps its start values.
    ''' </summary>
    Public Function GetMaxSizeRect(gcode As String) As RectangleF
        Try

            ' Max starts at Single.MinValue and min at Single.MaxValue, so the first coordinate
            ' read replaces both.
            Dim maxX As Single = Single.MinValue
            Dim maxY As Single = Single.MinValue
            Dim currentX As Single = 0.0F ' Keep last X
            Dim currentY As Single = 0.0F ' Keep last Y
            Dim minX As Single = Single.MaxValue
            Dim minY As Single = Single.MaxValue
            Dim absoluteMode As Boolean = True ' Default to absolute mode


            ' Splits on LF only. The CR of a CRLF line is trimmed off with the last word.
            Dim lines() As String = gcode.Split(New Char() {Chr(10)})
            Dim components As String()
            For Each gl As String In lines
                components = SplitString(gl)

                ' Comment-only lines come back as {""} and pass this test. The empty word then
                ' matches none of the checks below.
                If components.Length = 0 Then Continue For

                For i As Integer = 0 To components.Length - 1
                    ' Check for G90/G91 commands
                    If components(i) = "G90" Then
                        absoluteMode = True
                        Continue For
                    ElseIf components(i) = "G91" Then
                        absoluteMode = False
                        Continue For
                    End If

                    If components(i).StartsWith("X") Then
                        ' Single.Parse reads a point as the decimal sign and throws on a malformed number.
                        ' That ends the whole scan through the Catch below.
                        Dim xValue As Single = Single.Parse(components(i).Substring(1), CultureInfo.InvariantCulture)
                        If absoluteMode Then
                            currentX = xValue
                        Else
                            ' Relative words add to the running position. Example: X5 at X10 in
                            ' G91 gives 15.
                            currentX += xValue
                        End If
                        maxX = Math.Max(maxX, currentX)
                        minX = Math.Min(minX, currentX)
                    ElseIf components(i).StartsWith("Y") Then
                        Dim yValue As Single = Single.Parse(components(i).Substring(1), CultureInfo.InvariantCulture)
                        If absoluteMode Then
                            currentY = yValue
                        Else
                            currentY += yValue
                        End If
                        maxY = Math.Max(maxY, currentY)
                        minY = Math.Min(minY, currentY)
                    ElseIf components(i) Like "G[0-3]" Then
                        ' Any move, arcs too: the start point counts; an arc's bulge does not
                        maxX = Math.Max(maxX, currentX)
                        maxY = Math.Max(maxY, currentY)
                        minX = Math.Min(minX, currentX)
                        minY = Math.Min(minY, currentY)
                    End If
                Next i
            Next gl
            ' Width and height are max minus min. Example: X from -5 to 20 gives left -5 and width
            ' 25.
            Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
        Catch
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Creates a GraphicsPath representing the 2D toolpath.
    ''' - G0/G1 => straight lines
    ''' - G2/G3 => arcs
    ''' - If I/J are given => center from the offsets
    ''' - If R + (X,Y) are given => center from the chord; a radius below half the chord falls back to a line
    ''' - Z is ignored
    ''' - Handles G90/G91
    ''' - Strips comments and extraneous characters
    ''' </summary>
    ''' <param name="gcodeLines">G-code lines to process.</param>
    ''' <returns>GraphicsPath of the toolpath.</returns>
    Function Create2DToolPathGraphicsPath(gcodeLines As List(Of String)) As System.Drawing.Drawing2D.GraphicsPath
        Try
            ' Points are added in G-code units, with no scaling and no Y flip.
            Dim path As New System.Drawing.Drawing2D.GraphicsPath()

            ' Track current position (start at 0,0 by default)
            Dim currentX As Double = 0.0, currentY As Double = 0.0
            ' Target position of the current line
            Dim newX As Double = 0.0, newY As Double = 0.0

            ' G90 (absolute) is the default
            Dim isAbsolute As Boolean = True

            ' Keep track of the last motion mode (G0..G3)
            Dim lastMotionMode As String = ""

            For Each line In gcodeLines
                ' Upper-casing first lets lower-case words such as "g1 x5" match the upper-case
                ' tests below.
                Dim trimmedLine = line.Trim().ToUpper()

                ' Skip blank lines and comments
                If String.IsNullOrWhiteSpace(trimmedLine) OrElse
                   trimmedLine.StartsWith("(") OrElse
                   trimmedLine.StartsWith(";") Then
                    Continue For
                End If

                ' Split line into tokens
                Dim components() As String = SplitString(trimmedLine)
                ' SplitString never returns Nothing. The empty array comes from lines with no
                ' letters at all.
                If components Is Nothing OrElse components.Length = 0 Then
                    Continue For
                End If

                ' Initialize for this line
                Dim currentMotionMode As String = ""
                ' R starts as NaN and the has* flags record which words were present, so a line
                ' without R can be told apart from R0.
                Dim offsetI As Double = 0.0, offsetJ As Double = 0.0, arcR As Double = Double.NaN
                Dim hasI As Boolean = False, hasJ As Boolean = False, hasR As Boolean = False

                ' Default to the previous (unchanged) values
                newX = currentX
                ' Axes missing from the line keep the current value, so "X5" alone moves only in
                ' X.
                newY = currentY

                '----------------------------------------------------
                ' 1) Parse tokens in the line
                '----------------------------------------------------
                For Each token As String In components
                    If token = "G90" Then
                        isAbsolute = True
                    ElseIf token = "G91" Then
                        isAbsolute = False
                    ElseIf token Like "G[0-3]" OrElse token Like "G0[0-3]" Then
                        ' Capture motion mode for this line
                        currentMotionMode = "G" & token.Substring(token.Length - 1)
                    ElseIf token.StartsWith("X") Then
                        Dim xVal As Double = Double.Parse(token.Substring(1), CultureInfo.InvariantCulture)
                        If isAbsolute Then
                            newX = xVal
                        Else
                            ' Relative words add onto newX, so "X2 X3" on one G91 line moves 5.
                            newX += xVal
                        End If
                    ElseIf token.StartsWith("Y") Then
                        Dim yVal As Double = Double.Parse(token.Substring(1), CultureInfo.InvariantCulture)
                        If isAbsolute Then
                            newY = yVal
                        Else
                            newY += yVal
                        End If
                    ElseIf token.StartsWith("I") Then
                        offsetI = Double.Parse(token.Substring(1), CultureInfo.InvariantCulture)
                        hasI = True
                    ElseIf token.StartsWith("J") Then
                        offsetJ = Double.Parse(token.Substring(1), CultureInfo.InvariantCulture)
                        hasJ = True
                    ElseIf token.StartsWith("R") Then
                        arcR = Double.Parse(token.Substring(1), CultureInfo.InvariantCulture)
                        hasR = True
                    End If
                Next

                '----------------------------------------------------
                ' 2) Handle motion mode carryover
                '----------------------------------------------------
                If currentMotionMode <> "" Then
                    ' Motion mode is modal: a line with only X/Y reuses the last G0 to G3 seen.
                    lastMotionMode = currentMotionMode
                End If

                ' Nothing to draw or track until a motion mode has been seen
                If lastMotionMode <> "" Then

                    '----------------------------------------------------
                    ' 3) Shape to path based on lastMotionMode
                    '----------------------------------------------------
                    Select Case lastMotionMode
                        ' Rapids are drawn exactly like feed moves.
                        Case "G0", "G1"
                            ' Straight line
                            If currentX <> newX OrElse currentY <> newY Then
                                ' A move with no X/Y change, such as a Z-only move, adds no
                                ' segment.
                                path.AddLine(CSng(currentX), CSng(currentY),
                                             CSng(newX), CSng(newY))
                            End If

                        Case "G2", "G3"
                            ' Arc
                            Dim success As Boolean = True
                            Dim centerX As Double
                            Dim centerY As Double
                            Dim radius As Double

                            ' Determine which method we use to get the arc center/radius
                            If hasI OrElse hasJ Then
                                ' -- Option A: Center by I/J
                                centerX = currentX + offsetI
                                centerY = currentY + offsetJ
                                ' The radius is the distance from the start to the I/J center. The
                                ' end point only sets the end angle and is not checked against
                                ' this radius.
                                radius = Math.Sqrt(offsetI * offsetI + offsetJ * offsetJ)

                            ElseIf hasR Then
                                '---------------------------------------------------------
                                ' R-based center
                                '---------------------------------------------------------
                                Dim dx As Double = newX - currentX
                                Dim dy As Double = newY - currentY
                                Dim chordLen As Double = Math.Sqrt(dx * dx + dy * dy)
                                ' When start equals end there is no chord to place the center on,
                                ' so a zero-length R arc falls back to the line branch and draws
                                ' nothing.
                                If chordLen <= 0.0 Then
                                    success = False  ' start == end, can't do arc
                                End If

                                ' The sign of R is dropped here; a negative R, which asks for the
                                ' arc over half a circle, flips the center's side below.
                                Dim rawR As Double = Math.Abs(arcR)
                                ' A radius smaller than half the chord can't form an arc
                                If success AndAlso rawR < (chordLen / 2.0 - 0.000000001) Then
                                    success = False  ' degenerate arc
                                End If

                                If success Then
                                    ' Midpoint & perpendicular
                                    Dim midX As Double = (currentX + newX) / 2.0
                                    Dim midY As Double = (currentY + newY) / 2.0
                                    ' This is the distance from the chord midpoint to the center.
                                    ' Example: from (0,0) to (10,0) with R13, the chord is 10 and
                                    ' dist = sqrt(169 - 25) = 12. The perpendicular is (0,1), so
                                    ' G3 centers at (5,12) and G2 at (5,-12). Math.Max keeps a
                                    ' result that rounds just below zero, when R equals half the
                                    ' chord within 1e-9, from turning into NaN.
                                    Dim dist As Double = Math.Sqrt(Math.Max(0.0,
                                                               rawR * rawR - chordLen * chordLen / 4.0))

                                    ' Perp vector
                                    Dim perpX As Double = -dy / chordLen
                                    Dim perpY As Double = dx / chordLen

                                    ' Flip dist for the CW (G2) vs CCW (G3) sense, and for a negative R
                                    If lastMotionMode = "G2" Then
                                        dist = -dist
                                    End If
                                    If arcR < 0 Then dist = -dist

                                    centerX = midX + perpX * dist
                                    centerY = midY + perpY * dist
                                    radius = rawR
                                End If

                            Else
                                ' A G2/G3 line with neither I/J nor R is drawn as a straight line.
                                success = False
                            End If

                            ' If we can't form a valid arc (radius <= 0), draw a line
                            If success = False OrElse Not IsFinite(radius) OrElse
                               radius <= 0.000001 Then
                                If currentX <> newX OrElse currentY <> newY Then
                                    path.AddLine(CSng(currentX), CSng(currentY),
                                                 CSng(newX), CSng(newY))
                                End If
                            Else
                                ' --- Draw arc from (currentX, currentY) to (newX, newY) around center ---
                                ' Start/end angles
                                Dim startAngle As Double = Math.Atan2(currentY - centerY,
                                                                      currentX - centerX)
                                Dim endAngle As Double = Math.Atan2(newY - centerY,
                                                                    newX - centerX)

                                ' Convert both to degrees
                                Dim startDeg As Double = RadiansToDegrees(startAngle)
                                ' After conversion both angles lie in (-180, 180], so the raw
                                ' difference lies in (-360, 360).
                                Dim endDeg As Double = RadiansToDegrees(endAngle)

                                ' Sweep computed directly as "end minus start" per GDI+ convention.
                                ' Positive = counter-clockwise, negative = clockwise in screen coords.
                                Dim sweep As Double = endDeg - startDeg

                                ' Normalize sweep to a sensible range
                                If lastMotionMode = "G2" AndAlso sweep >= 0.0 Then
                                    ' G2 sweeps are forced negative and G3 sweeps positive.
                                    ' Example: start 90 and end 0 give -90; G2 keeps it, and G3
                                    ' turns it into 270. Equal start and end angles give 0, which
                                    ' becomes -360 or 360.
                                    sweep -= 360.0
                                End If
                                If lastMotionMode = "G3" AndAlso sweep <= 0.0 Then
                                    sweep += 360.0
                                End If

                                ' Full circle, or identical points with arc terms
                                Const nearZero As Double = 0.000001
                                ' The first test catches the ±360 produced above when start and
                                ' end angles coincide. The second catches start and end points
                                ' that coincide within 1e-6.
                                Dim fullCircle As Boolean = (Math.Abs(Math.Abs(sweep) - 360.0) < 0.001) OrElse
                                   (NearlyEqual(currentX, newX, nearZero) AndAlso
                                    NearlyEqual(currentY, newY, nearZero) AndAlso
                                    (hasI OrElse hasJ OrElse hasR))
                                ' GDI+ arcs are given by the circle's bounding square: left, top
                                ' and diameter.
                                Dim left As Double = centerX - radius
                                Dim top As Double = centerY - radius
                                Dim dia As Double = radius * 2.0

                                ' Both halves use the same square. The second half starts where
                                ' the first ends (startDeg ± 180), so the two join into one closed
                                ' circle in the programmed direction.
                                If fullCircle Then
                                    ' Draw two half-circles to keep rotation direction well-defined
                                    Dim halfSweep As Single = If(lastMotionMode = "G2", -180.0F, 180.0F)

                                    ' First half
                                    path.AddArc(CSng(left), CSng(top), CSng(dia), CSng(dia), CSng(startDeg), halfSweep)
                                    ' Second half
                                    path.AddArc(CSng(left), CSng(top), CSng(dia), CSng(dia), CSng(startDeg + halfSweep), halfSweep)
                                ElseIf Not IsFinite(left) OrElse Not IsFinite(top) OrElse
                                       Not IsFinite(dia) OrElse Not IsFinite(startDeg) OrElse
                                       Not IsFinite(sweep) OrElse
                                       Math.Abs(sweep) < nearZero OrElse
                                       dia <= 0 Then
                                    ' Guard invalid values before handing to GDI+
                                    path.AddLine(CSng(currentX), CSng(currentY),
                                                 CSng(newX), CSng(newY))
                                Else
                                    ' Values are narrowed to Single only here. The sweep passes
                                    ' through as computed, anywhere from -360 to 360.
                                    path.AddArc(CSng(left), CSng(top), CSng(dia), CSng(dia), CSng(startDeg), CSng(sweep))
                                End If
                            End If
                    End Select

                    ' Update current coords
                    currentX = newX
                    ' The position advances only once a motion mode has been seen, so X/Y words
                    ' before the first G0 to G3 do not move the start point.
                    currentY = newY
                End If
            Next

            Return path

        Catch ex As Exception
            ' Any exception, including a number Double.Parse rejects, is shown in a message box
            ' and an empty path is returned. Callers therefore never get Nothing.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Create2DToolPathGraphicsPath error")
            Return New System.Drawing.Drawing2D.GraphicsPath()
        End Try
    End Function

    ' Helpers
    Private Function RadiansToDegrees(rad As Double) As Double
        ' Example: Pi/2 gives 90.
        Return rad * (180.0 / Math.PI)
    End Function

    Private Function NearlyEqual(a As Double, b As Double, Optional eps As Double = 0.000001) As Boolean
        ' Inclusive: a difference exactly equal to eps counts as equal.
        Return Math.Abs(a - b) <= eps
    End Function

    Private Function IsFinite(d As Double) As Boolean
        ' False for NaN and both infinities. Used to keep such values out of GDI+ calls.
        Return Not Double.IsNaN(d) AndAlso Not Double.IsInfinity(d)
    End Function

    ''' <summary>
    ''' Converts G2/G3 arcs in a list of G-code lines to multiple incremental G1 line segments.
    ''' </summary>
    ''' <param name="gcodeLines">The input list of G-code lines.</param>
    ''' <param name="segmentsPerMM">Number of segments to approximate per mm of arc length.</param>
    ''' <returns>A new list of G-code lines with G2/G3 arcs replaced by multiple G1 segments.</returns>
    Function ConvertArcsToLines(gcodeLines As List(Of String), segmentsPerMM As Double) As List(Of String)
        ' Arcs are rebuilt only from I/J offsets; R words are not read.
        Dim outputLines As New List(Of String)()
        Dim absoluteMode As Boolean = True ' Track G90/G91 mode
        Dim currentX As Double = 0.0
        Dim currentY As Double = 0.0

        For Each line In gcodeLines
            Dim trimmedLine As String = line.Trim().ToUpper()
            ' Blank lines are dropped from the output, not passed through.
            If String.IsNullOrWhiteSpace(trimmedLine) Then
                Continue For
            End If

            ' Split the line into G-code components
            Dim components As String() = SplitString(trimmedLine)
            If components.Length = 0 Then
                Continue For
            End If

            Select Case components(0)
                Case "G90"
                    absoluteMode = True
                    ' Mode lines are copied out so the converted text keeps the same G90/G91
                    ' state.
                    outputLines.Add(trimmedLine) ' Pass through the mode change command
                Case "G91"
                    absoluteMode = False
                    outputLines.Add(trimmedLine) ' Pass through the mode change command

                Case Else
                    ' Variables for new positions and center offsets
                    Dim newX As Double = currentX
                    Dim newY As Double = currentY
                    Dim offsetI As Double = 0.0
                    Dim offsetJ As Double = 0.0
                    Dim hasNewX As Boolean = False
                    Dim hasNewY As Boolean = False

                    ' Parse X, Y, I, J parameters from the G-code line
                    For Each component In components
                        If component.StartsWith("X") Then
                            Dim valX As Double = Double.Parse(component.Substring(1), CultureInfo.InvariantCulture)
                            If absoluteMode Then
                                newX = valX
                            Else
                                newX += valX
                            End If
                            hasNewX = True
                        ElseIf component.StartsWith("Y") Then
                            Dim valY As Double = Double.Parse(component.Substring(1), CultureInfo.InvariantCulture)
                            If absoluteMode Then
                                newY = valY
                            Else
                                newY += valY
                            End If
                            hasNewY = True
                        ElseIf component.StartsWith("I") Then
                            offsetI = Double.Parse(component.Substring(1), CultureInfo.InvariantCulture)
                        ElseIf component.StartsWith("J") Then
                            offsetJ = Double.Parse(component.Substring(1), CultureInfo.InvariantCulture)
                        End If
                    Next

                    If components(0) Like "G[23]" OrElse components(0) Like "G0[23]" Then ' Arc commands
                        ' Calculate center point for arc
                        Dim centerX As Double = currentX + offsetI
                        Dim centerY As Double = currentY + offsetJ

                        ' Calculate radius and angles
                        Dim radius As Double = Math.Sqrt(offsetI * offsetI + offsetJ * offsetJ)
                        ' Angles are in radians, in (-Pi, Pi].
                        Dim startAngle As Double = Math.Atan2(currentY - centerY, currentX - centerX)
                        Dim endAngle As Double = Math.Atan2(newY - centerY, newX - centerX)
                        Dim sweepAngle As Double = endAngle - startAngle

                        ' Adjust sweep angle for clockwise or counterclockwise direction
                        If components(0) = "G2" OrElse components(0) = "G02" Then
                            ' G2 sweeps are forced negative and G3 positive. Equal start and end
                            ' angles become a full turn of -2Pi or +2Pi.
                            If sweepAngle >= 0 Then sweepAngle -= 2 * Math.PI ' Clockwise adjustment
                        ElseIf sweepAngle <= 0 Then
                            sweepAngle += 2 * Math.PI ' Counterclockwise adjustment
                        End If

                        ' Calculate arc length and determine number of segments
                        Dim arcLength As Double = Math.Abs(radius * sweepAngle)
                        ' CInt rounds to the nearest integer, and Max keeps at least one segment.
                        ' Example: an R5 quarter circle is 7.854 long. At 2 segments per mm that
                        ' is 15.7, rounded to 16 segments of 5.625 degrees each.
                        Dim numSegments As Integer = Math.Max(1, CInt(arcLength * segmentsPerMM))
                        Dim incrementalAngle As Double = sweepAngle / numSegments

                        ' Generate G1 moves approximating the arc
                        For i As Integer = 1 To numSegments
                            ' The last point is computed from the angle, not copied from X/Y, so
                            ' it can differ from the programmed end by rounding.
                            Dim angle As Double = startAngle + (i * incrementalAngle)
                            Dim xPos As Double = centerX + (radius * Math.Cos(angle))
                            Dim yPos As Double = centerY + (radius * Math.Sin(angle))
                            ' Segments are written as G1 with absolute coordinates, at most three
                            ' decimals, with a point for the decimal sign. F, Z and any other
                            ' words on the arc line are not carried over.
                            outputLines.Add(FormattableString.Invariant($"G1 X{xPos:0.###} Y{yPos:0.###}"))
                        Next

                        ' Update current position to the arc's endpoint
                        currentX = newX
                        currentY = newY
                    Else
                        ' Add other G-code lines unchanged
                        outputLines.Add(trimmedLine)
                        ' Only axes named on the line move the tracked position.
                        If hasNewX Then currentX = newX
                        If hasNewY Then currentY = newY
                    End If
            End Select
        Next

        Return outputLines
    End Function


    ''' <summary>
    ''' Converts G2/G3 arcs into a series of G1 line segments (tracks G90/G91,
    ''' handles arcs defined by R/I/J, or implicit I/J=0 for full circles).
    ''' </summary>
    ''' <param name="gcodeLines">A vector (list) of G-Code lines to process.</param>
    ''' <param name="chordTolerance">
    ''' Max allowed distance between the true arc and the approximating chord 
    ''' (smaller => more segments).
    ''' </param>
    ''' <returns>
    ''' A vector (list) of G-Code lines where G2/G3 commands have been replaced
    ''' by linear moves, while retaining any non-motion or other commands.
    ''' </returns>
    Function ConvertArcsToLinesEnhanced(gcodeLines As List(Of String),
                                            chordTolerance As Double) As List(Of String)
        ' Output container
        Dim outputLines As New List(Of String)()

        ' --- State for absolute/relative positioning ---
        Dim absoluteMode As Boolean = True   ' Track G90 (true) vs G91 (false)

        ' Current and target positions, in absolute (machine) coordinates
        Dim currentX As Double = 0.0
        Dim currentY As Double = 0.0
        Dim currentZ As Double = 0.0
        ' currentF holds the last F seen. It comes back through newF to put a feed on the first
        ' segment of each converted arc.
        Dim currentF As Double = 0.0

        ' Keep track of the current motion mode if a line omits G0/G1/G2/G3
        Dim lastMotionMode As String = ""

        ' With the invariant culture "." is always the decimal point, both when reading words and
        ' when writing segments.
        Dim ci As System.Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        For Each rawLine As String In gcodeLines
            ' Original line for pass-through if unhandled
            Dim originalLine As String = rawLine

            ' Trim input (handles strings that are whitespace or end with CR)
            Dim trimmedLine As String = rawLine.Trim()

            ' Skip empty/comment lines here, or pass them through unchanged
            If String.IsNullOrWhiteSpace(trimmedLine) OrElse
           trimmedLine.StartsWith("(") OrElse
           trimmedLine.StartsWith(";") OrElse
           trimmedLine.StartsWith("%") Then
                ' Blank, comment and "%" lines are copied exactly as given, keeping their
                ' whitespace and case.
                outputLines.Add(originalLine)
                Continue For
            End If

            ' Upper-case for easier parsing
            Dim upperLine As String = trimmedLine.ToUpper()
            Dim components As String() = SplitString(upperLine)
            ' SplitString returns {""} when nothing remains before a ";" or "(". The second test
            ' catches that.
            If components.Length = 0 OrElse
           (components.Length = 1 AndAlso components(0) = "") Then
                ' Pass through any unexpected line
                outputLines.Add(originalLine)
                Continue For
            End If

            '-----------------------------------------------------
            ' Parse this line, noting G-code motion, coordinates, 
            ' and arc data. We handle switching G90/G91 here too.
            '-----------------------------------------------------
            Dim currentMotionMode As String = ""
            ' Axes not on the line default to the current position.
            Dim newX As Double = currentX
            Dim newY As Double = currentY
            Dim newZ As Double = currentZ

            ' Parameter offsets for arcs
            Dim arcI As Double = 0.0
            Dim arcJ As Double = 0.0
            Dim arcR As Double = 0.0

            ' Track if we found each parameter on this line
            Dim hasX As Boolean = False
            Dim hasY As Boolean = False
            Dim hasZ As Boolean = False
            Dim hasF As Boolean = False
            Dim hasR As Boolean = False
            Dim hasIJ As Boolean = False
            Dim hasOtherG As Boolean = False

            Dim newF As Double = currentF

            '----------------------------------------------------------
            ' 1) See if there's a motion command (G0/G1/G2/G3) or 
            '    G90/G91 mode commands in this line
            ' 2) Gather coordinate words X/Y/Z, arc parameters I/J/R
            '----------------------------------------------------------
            For Each comp As String In components
                Dim token As String = comp.Trim()

                ' Mode-setting commands
                If token = "G90" Then
                    absoluteMode = True
                    Continue For
                ElseIf token = "G91" Then
                    absoluteMode = False
                    Continue For
                End If

                ' Motion commands
                If token = "G0" OrElse token = "G00" Then
                    currentMotionMode = "G0"
                ElseIf token = "G1" OrElse token = "G01" Then
                    currentMotionMode = "G1"
                ElseIf token = "G2" OrElse token = "G02" Then
                    currentMotionMode = "G2"
                ElseIf token = "G3" OrElse token = "G03" Then
                    currentMotionMode = "G3"
                ElseIf token.StartsWith("G") AndAlso token.Length > 1 Then
                    ' Any other G word (G17, G21, G54 and so on) marks the line. A bare coordinate
                    ' on such a line then does not inherit the last arc mode.
                    hasOtherG = True
                Else
                    ' Try to parse numeric parameters
                    If token.StartsWith("X") Then
                        Dim tmpX As Double
                        ' A word that fails to parse is dropped silently: hasX stays False and the
                        ' position is unchanged.
                        Try
                            tmpX = Double.Parse(token.Substring(1), ci)
                            ' newX = currentX + tmpX replaces rather than accumulates, so with two
                            ' X words on one G91 line only the last counts.
                            If absoluteMode Then
                                newX = tmpX
                            Else
                                ' For relative mode, relative is current + the move
                                newX = currentX + tmpX
                            End If
                            hasX = True
                        Catch
                        End Try
                    ElseIf token.StartsWith("Y") Then
                        Dim tmpY As Double
                        Try
                            tmpY = Double.Parse(token.Substring(1), ci)
                            If absoluteMode Then
                                newY = tmpY
                            Else
                                newY = currentY + tmpY
                            End If
                            hasY = True
                        Catch
                        End Try
                    ElseIf token.StartsWith("Z") Then
                        Dim tmpZ As Double
                        Try
                            tmpZ = Double.Parse(token.Substring(1), ci)
                            If absoluteMode Then
                                newZ = tmpZ
                            Else
                                newZ = currentZ + tmpZ
                            End If
                            hasZ = True
                        Catch
                        End Try
                    ElseIf token.StartsWith("I") Then
                        Try
                            arcI = Double.Parse(token.Substring(1), ci)
                            hasIJ = True
                        Catch
                        End Try
                    ElseIf token.StartsWith("J") Then
                        Try
                            arcJ = Double.Parse(token.Substring(1), ci)
                            hasIJ = True
                        Catch
                        End Try
                    ElseIf token.StartsWith("R") AndAlso Not token.StartsWith("RET") Then
                        ' Some controls use "RET" (or "RTP") for some retract moves, but 
                        ' that is not an arc radius. So skip that if you see "RET".
                        Try
                            arcR = Double.Parse(token.Substring(1), ci)
                            hasR = True
                        Catch
                        End Try
                    ElseIf token.StartsWith("F") Then
                        Try
                            newF = Double.Parse(token.Substring(1), ci)
                            hasF = True
                        Catch
                        End Try
                    End If
                End If
            Next

            ' If we found G0..3 in this line, remember it as the "last" motion
            If currentMotionMode <> "" Then
                lastMotionMode = currentMotionMode
            End If

            ' If we found no coordinate words AND no arc words AND no G0..3,
            ' but we do have an implied motion mode (e.g. "X10" by itself),
            ' treat it as if we have that motionMode (common in many G-code streams).
            Dim effectiveMotionMode As String = currentMotionMode
            ' Inheritance is skipped when the line has another G word. Example: after a G2, "G17
            ' X10" is passed through as is, while "X10 Y5" alone is converted as a G2.
            If effectiveMotionMode = "" AndAlso Not hasOtherG Then
                If hasX OrElse hasY OrElse hasZ OrElse hasIJ OrElse hasR Then
                    effectiveMotionMode = lastMotionMode
                End If
            End If

            '-----------------------------------------------------
            ' Now check if we have an arc command (G2/G3).
            ' If so, we convert it to multiple G1 lines.
            ' If not, pass through the original line unchanged.
            '-----------------------------------------------------
            If effectiveMotionMode = "G2" OrElse effectiveMotionMode = "G3" Then
                ' Try to compute arc center/radius
                Dim arcCenterX As Double
                Dim arcCenterY As Double
                Dim arcRadius As Double

                ' Figure out arcCenter
                If hasR Then
                    ' If radius (R) is given, we can figure out the center 
                    ' from the chord (from start to end) and sign for CW/CCW.
                    Dim chordX As Double = newX - currentX
                    Dim chordY As Double = newY - currentY
                    ' When start equals end there is no chord. A zero-length R arc, including an R
                    ' full circle, is copied out unconverted and the position is left as it was.
                    Dim chordLen As Double = Math.Sqrt(chordX * chordX + chordY * chordY)
                    If chordLen <= 0.0 Then
                        ' Start and end are the same point: not a valid R arc, pass the line through
                        outputLines.Add(originalLine)
                        Continue For
                    End If

                    ' The center is kind of "off to the side" from the chord, 
                    ' a distance that depends on R, plus reversed for G2 vs G3.
                    Dim halfChord As Double = chordLen / 2.0
                    ' An |R| below half the chord is clamped to offset 0, which puts the center on
                    ' the chord midpoint.
                    Dim offset As Double = Math.Sqrt(Math.Max(0.0, arcR * arcR - halfChord * halfChord))

                    Dim midX As Double = (currentX + newX) / 2.0
                    Dim midY As Double = (currentY + newY) / 2.0

                    ' Normal to the chord. For arcs (G2/G3) swap the sign 
                    ' so the center lies on the correct side of the chord
                    Dim sign As Integer = If(effectiveMotionMode = "G2", -1, 1)
                    ' A negative R selects the center on the other side of the chord, the larger
                    ' arc. Example: from (0,0) to (10,0) with R13 the offset is sqrt(169 - 25) =
                    ' 12. G3 gives center (5,12); G2, or G3 with R-13, gives (5,-12).
                    If arcR < 0.0 Then sign = -sign

                    arcCenterX = midX + sign * offset * (-chordY / chordLen)
                    arcCenterY = midY + sign * offset * (chordX / chordLen)
                    arcRadius = Math.Abs(arcR)

                Else
                    ' If I/J are provided, that is the center offset 
                    ' relative to the current position
                    arcCenterX = currentX + arcI
                    arcCenterY = currentY + arcJ
                    arcRadius = Math.Sqrt(arcI * arcI + arcJ * arcJ)
                End If

                ' If radius is tiny or zero, we can't do much
                If arcRadius < 0.0001 Then
                    ' Pass the line through as-is (degenerate arc)
                    outputLines.Add(originalLine)
                    ' The position is updated even though the line is passed through, so later
                    ' relative moves and arcs start from its end.
                    currentX = newX
                    currentY = newY
                    currentZ = newZ
                    If hasF Then currentF = newF
                    Continue For
                End If

                Dim startAngle As Double = Math.Atan2(currentY - arcCenterY,
                                                    currentX - arcCenterX)
                Dim endAngle As Double = Math.Atan2(newY - arcCenterY,
                                                  newX - arcCenterX)

                ' Compute the sweep angle in the specified direction
                Dim sweep As Double = endAngle - startAngle

                ' For G2 (CW), we want sweep <= 0. For G3 (CCW), sweep >= 0.
                If effectiveMotionMode = "G2" Then
                    If sweep >= 0 Then sweep -= 2 * Math.PI
                Else ' G3
                    If sweep <= 0 Then sweep += 2 * Math.PI
                End If

                ' Handle implicit full circle: no X/Y given, or no R given
                ' and start=end (no dX, dY),
                '   meaning a full 360-degree path in the same direction.
                Dim displacement As Double = Math.Sqrt((newX - currentX) * (newX - currentX) +
                                                     (newY - currentY) * (newY - currentY))
                ' VB gives Not priority over AndAlso, and AndAlso priority over OrElse. The test
                ' is therefore (no X and no Y) or (no R and start equals end). Either way the
                ' sweep becomes a full turn in the arc's direction.
                If Not hasX AndAlso Not hasY OrElse Not hasR AndAlso displacement < 0.000001 Then
                    ' In the correct direction:
                    If effectiveMotionMode = "G2" Then
                        ' force a full negative sweep
                        sweep = -2 * Math.PI
                    Else ' G3
                        ' force a full positive sweep
                        sweep = 2 * Math.PI
                    End If
                End If

                ' ---- Determine the number of segments based on chordTolerance ----
                Dim tol As Double = chordTolerance
                ' A zero or negative tolerance falls back to 0.01.
                If tol <= 0.0 Then
                    tol = 0.01  ' Avoid zero or negative tolerance
                End If

                ' For each chord, approximate the deflection:
                '   chordLen = 2 * R * sin(delta/2)
                '   deflection = R - R * cos(delta/2)
                ' Solve for delta by setting deflection = tol, approx:
                Dim ratio As Double = Math.Min(1.0, tol / arcRadius)
                ' This is the chord angle whose sagitta equals tol. Example: R10 with tol 0.01
                ' gives ratio 0.001 and acos(0.999) = 0.0447, so 0.0894 rad (about 5.1 degrees); a
                ' full circle then needs 71 chords. Min caps the ratio at 1, which keeps the Acos
                ' argument inside [0, 1].
                Dim deltaAngle As Double = 2.0 * Math.Acos(1.0 - ratio)

                ' Just to be safe, cap at e.g. 22.5 degrees 
                ' (so we have at least 16 chords per full circle):
                If deltaAngle > (Math.PI / 8.0) Then deltaAngle = Math.PI / 8.0

                ' Ceiling keeps every chord angle at or below deltaAngle, and Max keeps at least
                ' one segment.
                Dim totalSegments As Integer = Math.Max(1, CInt(Math.Ceiling(Math.Abs(sweep) / deltaAngle)))
                ' Also cap the total segments to avoid super-large output 
                ' (say, maximum 5000). Adjust as you see fit:
                If totalSegments > 5000 Then totalSegments = 5000

                ' Once the 5000 cap applies, each chord covers more angle and its deviation can
                ' exceed tol.
                Dim angleStep As Double = sweep / totalSegments

                ' Handle Z change, distribute linearly by angle fraction:
                Dim deltaZ As Double = (newZ - currentZ)

                ' For the final motion, set Z to newZ
                ' and put F only on the first step if needed.

                For i As Integer = 1 To totalSegments
                    ' For the very last step, land exactly on (newX, newY)
                    Dim xPos As Double, yPos As Double
                    ' Only arcs with an X or Y word snap the last point onto the programmed end. A
                    ' full circle without X/Y closes from the angle, back at the start within
                    ' rounding.
                    If i = totalSegments AndAlso (hasX OrElse hasY) Then
                        xPos = newX
                        yPos = newY
                    Else
                        Dim ang As Double = startAngle + i * angleStep
                        xPos = arcCenterX + arcRadius * Math.Cos(ang)
                        yPos = arcCenterY + arcRadius * Math.Sin(ang)
                    End If

                    ' Z is spread evenly over the segments, giving a helix. Example: Z from 0 to
                    ' -1 in 4 segments writes -0.25, -0.5, -0.75 and -1.
                    Dim zPos As Double = currentZ + (deltaZ * (i / totalSegments))
                    Dim outLine As String = "G1 X" & xPos.ToString("0.####", ci) &
                                            " Y" & yPos.ToString("0.####", ci)

                    ' Always include Z if the original arc was moving in Z
                    If (hasZ OrElse Math.Abs(deltaZ) > 0.0001) Then
                        outLine &= " Z" & zPos.ToString("0.####", ci)
                    End If

                    ' Only emit F on the FIRST arc step 
                    If (newF > 0 AndAlso i = 1) Then
                        ' newF starts as currentF, so the first segment of every arc repeats the
                        ' modal feed even when the arc line has no F.
                        outLine &= " F" & newF.ToString("0.###", ci)
                    End If

                    outputLines.Add(outLine)
                Next i

                ' Now finalize the position
                currentX = newX
                currentY = newY
                currentZ = newZ
                If hasF Then currentF = newF

            Else
                ' Not an arc command (G0, G1, etc.), pass it through unchanged
                ' but note that if there's no special handling needed.
                ' If we found no coordinates, new* = current*, so no harm.
                outputLines.Add(originalLine)
                ' Pass-through lines update only the axes they name, using the mode active while
                ' they were parsed.
                If hasX Then currentX = newX
                If hasY Then currentY = newY
                If hasZ Then currentZ = newZ
                If hasF Then currentF = newF
            End If

        Next ' next rawLine

        Return outputLines
    End Function
    ''' <summary>
    ''' Checks if the G-Code lines contain any G2/G3 arc commands.
    ''' </summary>
    ''' <param name="gcodeLines">The list of G-code lines to check.</param>
    ''' <returns>True if any G2 or G3 commands are found, otherwise false.</returns>
    Public Function ContainsArcs(gcodeLines As List(Of String)) As Boolean
        ' SplitString strips comments, so a "G2" inside "(...)" or after ";" does not count. A
        ' bare X/Y line continuing an arc is found only through the line that holds the G2/G3
        ' word.
        For Each line In gcodeLines
            Dim trimmedLine As String = line.Trim().ToUpper()
            Dim components() As String = SplitString(trimmedLine)

            ' Check each component for G2 or G3
            For Each component In components
                If component.Trim() = "G2" OrElse component.Trim() = "G02" OrElse
               component.Trim() = "G3" OrElse component.Trim() = "G03" Then
                    Return True
                End If
            Next
        Next

        ' No arcs found
        Return False
    End Function
    ''' <summary>
    ''' Returns job extents and settings for the whole text: X/Y/Z ranges including arc bulges,
    ''' offsets, the last unit and position modes, spindle codes, tool changes and an optional
    ''' STOCKSIZE comment. Values stay in file units; G20/G21 are recorded, not converted. Returns
    ''' Nothing if anything throws.
    ''' </summary>
    Public Function GetMaxSizeBounds(gcode As String) As JobParameters
        Try
            ' Dimension & Axis offset
            Dim MaxX As Single = Single.MinValue
            Dim MaxY As Single = Single.MinValue
            Dim MaxZ As Single = Single.MinValue ' Keep track of Z bounds including minimum Z
            Dim MinX As Single = Single.MaxValue
            Dim MinY As Single = Single.MaxValue
            Dim MinZ As Single = Single.MaxValue ' Initialize to max value for minimum Z
            Dim CurrentX As Single = 0.0F ' Keep last X
            Dim CurrentY As Single = 0.0F ' Keep last Y
            Dim CurrentZ As Single = 0.0F ' Keep last Z
            Dim absoluteMode As Boolean = True ' Default to absolute mode
            Dim currentMotionMode As Integer = -1
            Dim currentUnitMode As String = ""
            Dim currentPositionMode As String = ""
            Dim spindleOnCode As String = ""
            Dim spindleOffCode As String = ""
            Dim toollist As New List(Of String)
            ' Properties to store values from the STOCKSIZE statement if it was found
            Dim stockX As Single = 0.0F
            Dim stockY As Single = 0.0F
            Dim stockZ As Single = 0.0F

            Dim ci As System.Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

            ' Split G-code into lines
            Dim lines() As String = gcode.Split(New Char() {Chr(10)})


            ' Iterate through each line
            Dim components() As String
            ' Counts every LF-separated line, blank and comment lines included, so tool entries
            ' and NumberOfLines use 1-based file line numbers. Text ending in LF counts one extra
            ' empty line.
            Dim CurrentLineNumber As Integer = 0
            For Each gl As String In lines
                CurrentLineNumber += 1

                '-----------------------------------------------------------------------
                ' Scan for STOCKSIZE in a comment (case-insensitive) only if we have
                ' not found it yet.  We also assume there's only one STOCKSIZE line.
                '-----------------------------------------------------------------------
                If stockX = 0.0F AndAlso stockY = 0.0F AndAlso stockZ = 0.0F Then
                    ' The raw line is scanned before SplitString drops comments, because STOCKSIZE
                    ' sits inside one, for example "(STOCKSIZE: X100 Y50 Z12)". Scanning stops
                    ' once any of the three values is nonzero. A STOCKSIZE that parses to all
                    ' zeros lets a later line be tried.
                    Dim upperStr As String = gl.ToUpperInvariant()
                    Dim stockPos As Integer = upperStr.IndexOf("STOCKSIZE:")
                    If stockPos >= 0 Then
                        ' Parse the portion after "STOCKSIZE:"
                        Dim rest As String = upperStr.Substring(stockPos + 10)  ' 10 = length of "STOCKSIZE:"
                        ParseStockSize(rest, stockX, stockY, stockZ)
                    End If
                End If

                ' Split the line into components
                components = SplitString(gl.Trim)

                ' Skip empty lines
                If components.Length = 0 Then Continue For

                ' Track which words we saw in this line
                Dim sawX As Boolean = False
                Dim sawY As Boolean = False
                Dim sawZ As Boolean = False
                Dim sawI As Boolean = False
                Dim sawJ As Boolean = False
                Dim sawR As Boolean = False

                Dim newX As Single = 0.0F
                Dim newY As Single = 0.0F
                Dim newZ As Single = 0.0F
                Dim newI As Single = 0.0F
                Dim newJ As Single = 0.0F
                Dim newR As Single = 0.0F

                ' Loop through each component
                For c As Integer = 0 To components.Length - 1
                    Dim token = components(c).Trim
                    If token.Length = 0 Then Continue For

                    ' Check for G90/G91 commands
                    If token = "G90" Then
                        absoluteMode = True
                        currentPositionMode = "G90"
                    ElseIf token = "G91" Then
                        absoluteMode = False
                        currentPositionMode = "G91"
                    ElseIf token = "G20" Then
                        currentUnitMode = "G20"
                    ElseIf token = "G21" Then
                        currentUnitMode = "G21"
                    ElseIf token = "G0" OrElse token = "G00" Then
                        currentMotionMode = 0
                    ElseIf token = "G1" OrElse token = "G01" Then
                        currentMotionMode = 1
                    ElseIf token = "G2" OrElse token = "G02" Then
                        currentMotionMode = 2
                    ElseIf token = "G3" OrElse token = "G03" Then
                        currentMotionMode = 3
                    ElseIf token = "M4" OrElse token = "M04" Then
                        spindleOnCode = "M4"
                    ElseIf token = "M3" OrElse token = "M03" Then
                        spindleOnCode = "M3"
                    ElseIf token = "M5" OrElse token = "M05" Then
                        spindleOffCode = "M5"
                    ElseIf token.StartsWith("T") Then
                        Dim toolNumber As Integer
                        If Integer.TryParse(token.Substring(1), toolNumber) Then
                            toollist.Add(toolNumber.ToString & ":" & CurrentLineNumber.ToString)
                        End If
                    ElseIf token.StartsWith("X") Then
                        ' NumberStyles.Any with the invariant culture makes "." the decimal point.
                        ' A word that fails to parse is ignored and leaves its flag False.
                        If Single.TryParse(token.Substring(1), Globalization.NumberStyles.Any, ci, newX) Then
                            sawX = True
                        End If
                    ElseIf token.StartsWith("Y") Then
                        If Single.TryParse(token.Substring(1), Globalization.NumberStyles.Any, ci, newY) Then
                            sawY = True
                        End If
                    ElseIf token.StartsWith("Z") Then
                        If Single.TryParse(token.Substring(1), Globalization.NumberStyles.Any, ci, newZ) Then
                            sawZ = True
                        End If
                    ElseIf token.StartsWith("I") Then
                        If Single.TryParse(token.Substring(1), Globalization.NumberStyles.Any, ci, newI) Then
                            sawI = True
                        End If
                    ElseIf token.StartsWith("J") Then
                        If Single.TryParse(token.Substring(1), Globalization.NumberStyles.Any, ci, newJ) Then
                            sawJ = True
                        End If
                    ElseIf token.StartsWith("R") Then
                        If Single.TryParse(token.Substring(1), Globalization.NumberStyles.Any, ci, newR) Then
                            sawR = True
                        End If
                    End If
                Next c

                ' Only lines that move an axis (or give arc offsets in arc mode) change the bounds
                If sawX OrElse sawY OrElse sawZ OrElse ((sawI OrElse sawJ) AndAlso (currentMotionMode = 2 OrElse currentMotionMode = 3)) Then
                    ' Arc lines with only I/J still count, since they describe a full circle
                    ' around the current point. Lines without coordinates leave the bounds alone.
                    Dim targetX As Single = CurrentX
                    Dim targetY As Single = CurrentY
                    Dim targetZ As Single = CurrentZ
                    ' Relative words add to the position reached by the previous counted line.
                    If sawX Then targetX = If(absoluteMode, newX, CurrentX + newX)
                    If sawY Then targetY = If(absoluteMode, newY, CurrentY + newY)
                    If sawZ Then targetZ = If(absoluteMode, newZ, CurrentZ + newZ)

                    ' For arcs, include the extremes of the arc itself
                    If currentMotionMode = 2 OrElse currentMotionMode = 3 Then
                        If sawI OrElse sawJ OrElse sawR Then
                            Dim centerX As Single = 0.0F
                            Dim centerY As Single = 0.0F
                            Dim haveCenter As Boolean = False
                            If sawI OrElse sawJ Then
                                ' I/J wins over R when both appear.
                                centerX = CurrentX + newI
                                centerY = CurrentY + newJ
                                haveCenter = True
                            ElseIf sawR Then
                                ' Center from the chord and the radius, side chosen by direction and R sign
                                Dim chordX As Double = CDbl(targetX) - CDbl(CurrentX)
                                Dim chordY As Double = CDbl(targetY) - CDbl(CurrentY)
                                Dim chordSq As Double = chordX * chordX + chordY * chordY
                                ' Chords shorter than about 0.0003 give no center. The endpoints
                                ' alone then set the bounds.
                                If chordSq > 0.0000001 Then
                                    ' The height from the chord midpoint to the center, squared.
                                    ' It is clamped to 0 when |R| is below half the chord.
                                    Dim heightSq As Double = CDbl(newR) * CDbl(newR) - chordSq / 4.0
                                    If heightSq < 0.0 Then
                                        heightSq = 0.0
                                    End If
                                    ' heightFactor is height divided by chord, so (-chordY,
                                    ' chordX) scaled by it has the length of the height. Example:
                                    ' (0,0) to (10,0) with R13 gives heightSq = 169 - 25 = 144 and
                                    ' factor 1.2. G3 centers at (5,12) and G2 at (5,-12); a
                                    ' negative R swaps the side.
                                    Dim heightFactor As Double = Math.Sqrt(heightSq / chordSq)
                                    Dim dirSign As Double = If(currentMotionMode = 2, -1.0, 1.0) * If(newR < 0.0F, -1.0, 1.0)
                                    centerX = CSng(CurrentX + chordX / 2.0 - dirSign * heightFactor * chordY)
                                    centerY = CSng(CurrentY + chordY / 2.0 + dirSign * heightFactor * chordX)
                                    haveCenter = True
                                End If
                            End If
                            If haveCenter Then
                                ' Adds the arc's extreme points. The endpoints are added below in
                                ' either case.
                                UpdateArcBounds(CurrentX, CurrentY, targetX, targetY, centerX, centerY, currentMotionMode = 2,
                                                MinX, MaxX, MinY, MaxY)
                            End If
                        End If
                    End If

                    ' Evaluate the bounds each time
                    MinX = Math.Min(MinX, targetX)
                    MaxX = Math.Max(MaxX, targetX)
                    MinY = Math.Min(MinY, targetY)
                    MaxY = Math.Max(MaxY, targetY)
                    MinZ = Math.Min(MinZ, targetZ)
                    MaxZ = Math.Max(MaxZ, targetZ)

                    ' Update cut positions
                    CurrentX = targetX
                    CurrentY = targetY
                    CurrentZ = targetZ

                End If
            Next gl

            ' Handle unset MinX/MinY values
            If MinX = Single.MaxValue Then
                ' When no X word was seen, 0 is reported instead of the start sentinels.
                MinX = 0.0
                MaxX = 0.0
            End If

            If MinY = Single.MaxValue Then
                MinY = 0.0
                MaxY = 0.0
            End If

            If MinZ = Single.MaxValue Then
                MinZ = 0.0
                MaxZ = 0.0
            End If

            ' Calculate X, Y, and Z ranges
            Dim XRange As Double = Math.Round(MaxX - MinX, 4)
            Dim YRange As Double = Math.Round(MaxY - MinY, 4)
            Dim ZRange As Double = Math.Round(MaxZ - MinZ, 4)

            ' Offsets are only ever zero or negative. Example: MinX -12.5 gives -12.5, and MinX 3
            ' gives 0.
            Dim XOffset As Double = Math.Round(Math.Min(MinX, 0), 4)
            Dim YOffset As Double = Math.Round(Math.Min(MinY, 0), 4)
            ' The highest Z is reported as the safe Z and the absolute value of the lowest Z as
            ' the cut depth. Example: Z from -3 to 5 gives range 8, offset 5 and depth 3.
            Dim ZOffset As Double = Math.Round(MaxZ, 4)
            Dim ZDepth As Double = Math.Round(Math.Abs(MinZ), 4)
            Dim toolListText As String = ""
            For Each toolEntry As String In toollist
                ' Every entry is followed by "|", as in "1:3|2:40|". No tools gives "".
                toolListText &= toolEntry & "|"
            Next

            ' Return the X range, Y range, and Z range
            Return New JobParameters(
                XRange,
                YRange,
                ZRange,
                XOffset,
                YOffset,
                ZOffset,
                ZDepth,
                CurrentLineNumber,
                currentUnitMode,
                currentPositionMode,
                spindleOnCode,
                spindleOffCode,
                toolListText) With {
                    .StockX = stockX,
                    .StockY = stockY,
                    .StockZ = stockZ
                }
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Widens the bounds by the points where the arc crosses 0, 90, 180 and 270 degrees, the only
    ''' places a circle can reach a new X or Y extreme. The radius comes from the start point; the
    ''' end point only sets the end angle.
    ''' </summary>
    Private Sub UpdateArcBounds(sx As Single, sy As Single, ex As Single, ey As Single,
                           cx As Single, cy As Single, clockwise As Boolean,
                           ByRef minX As Single, ByRef maxX As Single,
                           ByRef minY As Single, ByRef maxY As Single)

        Dim startDx As Double = CDbl(sx) - CDbl(cx)
        Dim startDy As Double = CDbl(sy) - CDbl(cy)
        Dim r As Double = Math.Sqrt(startDx * startDx + startDy * startDy)
        ' A start point on the center gives no circle.
        If r < 0.0000001 Then Exit Sub

        Dim startAngle As Double = Math.Atan2(sy - cy, sx - cx)
        Dim endAngle As Double = Math.Atan2(ey - cy, ex - cx)

        ' The sweep is measured in the travel direction and lies in (0, 2Pi]. Start equal to end
        ' counts as a full circle, so an I/J-only line adds all four extremes.
        Dim sweep As Double = If(clockwise, startAngle - endAngle, endAngle - startAngle)
        Do While sweep <= 0.0000001
            sweep += 2 * Math.PI
        Loop

        ' Extend bounds with the quadrant extremes that lie on the arc
        For i As Integer = 0 To 3
            Dim angle As Double = i * Math.PI / 2
            ' Angular distance from the start to this axis direction, measured in the travel
            ' direction. Example: counter-clockwise from 0 to 180 degrees the sweep is Pi. 90
            ' degrees lies at Pi/2 and is added; 270 lies at 3Pi/2 and is not. Clockwise between
            ' the same points reaches 270 after Pi/2 instead.
            Dim angleFromStart As Double = If(clockwise, startAngle - angle, angle - startAngle)
            Do While angleFromStart < 0
                angleFromStart += 2 * Math.PI
            Loop
            Do While angleFromStart >= 2 * Math.PI
                angleFromStart -= 2 * Math.PI
            Loop
            If angleFromStart <= sweep Then
                Dim qx As Single = cx + r * Math.Cos(angle)
                Dim qy As Single = cy + r * Math.Sin(angle)
                minX = Math.Min(minX, qx)
                maxX = Math.Max(maxX, qx)
                minY = Math.Min(minY, qy)
                maxY = Math.Max(maxY, qy)
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Reads X, Y and Z numbers from the upper-cased text after "STOCKSIZE:". Spaces between the
    ''' letter and the number are allowed; a leading "." or "+" is not. A missing letter leaves that
    ''' value untouched, and the first match wins for each letter.
    ''' </summary>
    Private Sub ParseStockSize(s As String, ByRef sx As Single, ByRef sy As Single, ByRef sz As Single)
        Try
            Dim xMatch = System.Text.RegularExpressions.Regex.Match(s, "X\s*(-?\d+(\.\d+)?)")
            Dim yMatch = System.Text.RegularExpressions.Regex.Match(s, "Y\s*(-?\d+(\.\d+)?)")
            Dim zMatch = System.Text.RegularExpressions.Regex.Match(s, "Z\s*(-?\d+(\.\d+)?)")

            If xMatch.Success Then Single.TryParse(xMatch.Groups(1).Value, System.Globalization.NumberStyles.Any,
                                               System.Globalization.CultureInfo.InvariantCulture, sx)
            If yMatch.Success Then Single.TryParse(yMatch.Groups(1).Value, System.Globalization.NumberStyles.Any,
                                               System.Globalization.CultureInfo.InvariantCulture, sy)
            If zMatch.Success Then Single.TryParse(zMatch.Groups(1).Value, System.Globalization.NumberStyles.Any,
                                               System.Globalization.CultureInfo.InvariantCulture, sz)
        Catch
            ' ignore
        End Try
    End Sub

    ''' <summary>
    ''' Time estimate without axis limits: distance divided by feed. The result is in seconds when F
    ''' is per minute. Example: F600 gives 10 per second, so a 50 mm move adds 5 s. G0 moves use the
    ''' last F too, and G4 P is added as given.
    ''' </summary>
    Public Function CalculateJobTimeCURR(gcode As String) As Double
        ' Initialize variables
        Dim totalTime As Double = 0.0 ' Total time
        Dim currentX As Double = 0.0  ' Current X position
        Dim currentY As Double = 0.0  ' Current Y position
        Dim currentZ As Double = 0.0  ' Current Z position
        Dim currentF As Double = 0.0  ' Current feed rate (default G1 speed in mm/sec)
        Dim absoluteMode As Boolean = True ' Default to absolute mode
        Dim currentMode As String = ""

        ' Split G-code into lines, trimming whitespace and skipping empty lines
        Dim lines() As String = gcode.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)

        ' Loop through each line of G-code
        For Each gline In lines
            ' Trim whitespace and convert to uppercase for consistent parsing
            Dim line As String = gline.Trim().ToUpper()

            ' Skip empty lines or comments (starting with ';' or '(')
            If String.IsNullOrWhiteSpace(line) OrElse line.StartsWith("(") OrElse line.StartsWith(";") Then
                Continue For
            End If

            ' Split line into components
            Dim components() As String = SplitString(line)

            ' Skip if no components are found
            If components.Length = 0 Then Continue For

            ' Initialize variables for the line
            Dim newX As Double = currentX
            Dim newY As Double = currentY
            Dim newZ As Double = currentZ
            Dim I As Double = 0.0 ' Arc center X offset
            Dim J As Double = 0.0 ' Arc center Y offset

            ' Loop through each component
            For Each component In components
                If component = "G90" Then
                    absoluteMode = True
                ElseIf component = "G91" Then
                    absoluteMode = False
                ElseIf component Like "G[0-3]" OrElse component Like "G0[0-3]" Then
                    currentMode = "G" & component.Substring(component.Length - 1) ' Set current mode
                ElseIf component.StartsWith("F") Then
                    Dim feedRate As Double
                    If Double.TryParse(component.Substring(1), NumberStyles.Float, CultureInfo.InvariantCulture, feedRate) Then
                        currentF = feedRate / 60.0 ' Convert to mm/sec for G1
                    End If
                ElseIf component.StartsWith("X") Then
                    ' Double.Parse reads a point as the decimal sign and throws on a malformed word.
                    ' Nothing in this method catches it.
                    Dim xValue As Double = Double.Parse(component.Substring(1), CultureInfo.InvariantCulture)
                    If absoluteMode Then
                        newX = xValue
                    Else
                        newX += xValue
                    End If
                ElseIf component.StartsWith("Y") Then
                    Dim yValue As Double = Double.Parse(component.Substring(1), CultureInfo.InvariantCulture)
                    If absoluteMode Then
                        newY = yValue
                    Else
                        newY += yValue
                    End If
                ElseIf component.StartsWith("Z") Then
                    Dim zValue As Double = Double.Parse(component.Substring(1), CultureInfo.InvariantCulture)
                    If absoluteMode Then
                        newZ = zValue
                    Else
                        newZ += zValue
                    End If
                ElseIf component.StartsWith("I") Then
                    I = Double.Parse(component.Substring(1), CultureInfo.InvariantCulture)
                ElseIf component.StartsWith("J") Then
                    J = Double.Parse(component.Substring(1), CultureInfo.InvariantCulture)
                ElseIf component.StartsWith("G4") Then
                    ' Find the 'P' component for dwell time
                    Dim pComponent As String = components.FirstOrDefault(Function(t) t.StartsWith("P"))
                    ' The dwell is P taken as given and added straight to the total. A G4 without
                    ' P adds nothing.
                    Dim dwellTime As Double
                    If pComponent IsNot Nothing AndAlso Double.TryParse(pComponent.Substring(1), NumberStyles.Float, CultureInfo.InvariantCulture, dwellTime) Then
                        totalTime += dwellTime ' Add dwell time to total time
                    End If
                End If
            Next

            ' If no mode is active, skip this line
            If String.IsNullOrEmpty(currentMode) Then
                ' Nothing is timed and no position is tracked until a motion word has been read.
                Continue For
            End If

            ' Handle movement and calculate toolpath length and time
            Select Case currentMode
                Case "G0", "G1"
                    ' Calculate straight line distance
                    Dim dx As Double = newX - currentX
                    Dim dy As Double = newY - currentY
                    Dim dz As Double = newZ - currentZ
                    Dim straightLineLength As Double = Math.Sqrt(dx * dx + dy * dy + dz * dz)

                    ' Calculate time for G0 or G1
                    If currentF > 0 AndAlso straightLineLength > 0 Then
                        ' A move made before any F has been read adds no time; the position still
                        ' advances below.
                        totalTime += straightLineLength / currentF
                    End If

                Case "G2", "G3"
                    ' Compute arc parameters
                    Dim arcCenterX As Double = currentX + I
                    Dim arcCenterY As Double = currentY + J
                    ' The arc center comes only from I/J, which reset to 0 on each line. A line
                    ' without them has radius 0 and adds no time.
                    Dim radius As Double = Math.Sqrt(I * I + J * J)
                    Dim startAngle As Double = Math.Atan2(currentY - arcCenterY, currentX - arcCenterX)
                    Dim endAngle As Double = Math.Atan2(newY - arcCenterY, newX - arcCenterX)
                    Dim deltaAngle As Double = endAngle - startAngle

                    ' Adjust delta angle for direction (G2 = clockwise, G3 = counterclockwise)
                    If currentMode = "G2" AndAlso deltaAngle >= 0 Then
                        deltaAngle -= 2 * Math.PI
                    End If
                    If currentMode = "G3" AndAlso deltaAngle <= 0 Then
                        deltaAngle += 2 * Math.PI
                    End If

                    ' Calculate arc length and time for G2 or G3
                    Dim arcLength As Double = Math.Abs(radius * deltaAngle)
                    If currentF > 0 AndAlso arcLength > 0 Then
                        totalTime += arcLength / currentF
                    End If
            End Select

            ' Update current position
            currentX = newX
            currentY = newY
            currentZ = newZ
        Next

        ' Return total job time
        Return totalTime
    End Function


    ''' <summary>
    ''' Estimates the job time of the G-code, limiting each move by the axis speeds and accelerations.
    ''' </summary>
    ''' <param name="gcode">G-code text to evaluate.</param>
    ''' <param name="xMaxSpeed">Max rapid rate for the X axis</param>
    ''' <param name="yMaxSpeed">Max rapid rate for the Y axis.</param>
    ''' <param name="zMaxSpeed">Max rapid rate for the Z axis.</param>
    ''' <param name="xAccel">X-axis acceleration in mm/sec².</param>
    ''' <param name="yAccel">Y-axis acceleration in mm/sec².</param>
    ''' <param name="zAccel">Z-axis acceleration in mm/sec².</param>
    ''' <returns>The estimated job time.</returns>
    ''' <remarks>
    ''' This is adjusted  to check the axis speed and acceleration limitations. If you did not choose the greatest
    ''' axis speed and acceleration along the line segment length, a very small line segment could 
    ''' appear to happen faster than the controller can keep up unless these limits are met for each line
    ''' of G-Code. The limiting speed and acceleration guarantee that axis start and stop within the line length
    ''' and speed/acceleration limitations on the controller.
    ''' </remarks>
    Public Function CalculateJobTime(gcode As String, xMaxSpeed As Double, yMaxSpeed As Double, zMaxSpeed As Double, xAccel As Double, yAccel As Double, zAccel As Double) As Double
        Dim totalTimeSec As Double = 0.0
        Dim currentX As Double = 0.0
        Dim currentY As Double = 0.0
        Dim currentZ As Double = 0.0
        Dim currentF As Double = 0.0 ' Current feed rate
        Dim absoluteMode As Boolean = True
        ' Motion mode is -1 until the first G0 to G3, then reused by lines that carry only
        ' coordinates.
        Dim lastMotionMode As Integer = -1

        ' Split G-code into lines
        Dim lines() As String = gcode.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)

        ' Define a regex to capture command letter and numeric value
        Dim regex As Regex = New Regex("([A-Z])([-+]?\d*\.?\d+)", RegexOptions.IgnoreCase)

        For Each rawLine As String In lines
            Dim line As String = rawLine.Trim().ToUpper()
            If String.IsNullOrWhiteSpace(line) OrElse line.StartsWith("(") OrElse line.StartsWith(";") Then
                Continue For
            End If

            ' Use regex to extract components
            Dim matches As MatchCollection = regex.Matches(line)
            If matches.Count = 0 Then Continue For

            ' Initialize variables for this line
            Dim newX As Double = currentX
            Dim newY As Double = currentY
            Dim newZ As Double = currentZ
            Dim I As Double = 0.0 ' Arc center X offset
            Dim J As Double = 0.0 ' Arc center Y offset
            Dim hasDwell As Boolean = False ' Track if G4 (dwell) is present
            Dim dwellTime As Double = 0.0 ' Store dwell time for G4

            ' Process each match
            For Each match As Match In matches
                Dim command As String = match.Groups(1).Value
                Dim value As Double
                If Double.TryParse(match.Groups(2).Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then
                    Select Case command
                        Case "G"
                            ' Fix truncates, so G2.5 counts as G2. Codes other than 0 to 4, 90 and
                            ' 91 are ignored.
                            Select Case CInt(Fix(value))
                                Case 0, 1, 2, 3
                                    lastMotionMode = CInt(Fix(value))
                                Case 4
                                    ' G4 command: Set hasDwell flag
                                    hasDwell = True
                                Case 90
                                    absoluteMode = True
                                Case 91
                                    absoluteMode = False
                            End Select
                        Case "F"
                            ' F is taken as per minute and turned into per second. The axis speeds
                            ' and accelerations passed in are used without conversion, so they
                            ' must be in the same per-second units.
                            currentF = value / 60.0 ' Convert feed rate to mm/sec
                        Case "X"
                            If absoluteMode Then
                                newX = value
                            Else
                                newX += value
                            End If
                        Case "Y"
                            If absoluteMode Then
                                newY = value
                            Else
                                newY += value
                            End If
                        Case "Z"
                            If absoluteMode Then
                                newZ = value
                            Else
                                newZ += value
                            End If
                        Case "I"
                            I = value
                        Case "J"
                            J = value
                        Case "P"
                            ' Store dwell time for G4 
                            dwellTime = value
                    End Select
                End If
            Next

            ' Handle G4: Dwell time (if present)
            If hasDwell AndAlso dwellTime > 0 Then
                ' Add the dwell time
                totalTimeSec += dwellTime
            ElseIf lastMotionMode >= 0 Then
                ' Calculate toolpath length and time for movement commands
                If currentF > 0 Then
                    ' Straight moves use the 3D distance. Rapids are limited by the same F, capped
                    ' by the axis speeds.
                    Dim pathLength As Double = 0.0
                    Select Case lastMotionMode
                        Case 0, 1 ' Linear interpolation
                            Dim dx As Double = newX - currentX
                            Dim dy As Double = newY - currentY
                            Dim dz As Double = newZ - currentZ
                            pathLength = Math.Sqrt(dx * dx + dy * dy + dz * dz)
                            If pathLength > 0 Then
                                totalTimeSec += CalculateMoveTimeWithAccel(pathLength, dx, dy, dz,
                                                                        currentF, xMaxSpeed, yMaxSpeed, zMaxSpeed,
                                                                        xAccel, yAccel, zAccel)
                            End If
                        Case 2, 3 ' Arc interpolation (G2 = CW, G3 = CCW)
                            Dim arcCenterX As Double = currentX + I
                            Dim arcCenterY As Double = currentY + J
                            Dim radius As Double = Math.Sqrt(I * I + J * J)
                            If radius > 0 Then
                                Dim angleStart As Double = Math.Atan2(currentY - arcCenterY, currentX - arcCenterX)
                                Dim angleEnd As Double = Math.Atan2(newY - arcCenterY, newX - arcCenterX)
                                Dim deltaAngle As Double = angleEnd - angleStart
                                If lastMotionMode = 2 AndAlso deltaAngle >= 0 Then
                                    deltaAngle -= 2 * Math.PI
                                End If
                                If lastMotionMode = 3 AndAlso deltaAngle <= 0 Then
                                    deltaAngle += 2 * Math.PI
                                End If
                                ' Arc time uses the arc length but takes axis shares from the
                                ' chord, with Z ignored. Example: a half circle of R10 is 31.4
                                ' long while its chord is 20. A full circle has no chord and takes
                                ' them from its tangent at the start, (J, I).
                                pathLength = Math.Abs(radius * deltaAngle)
                                Dim fullCircle As Boolean = newX = currentX AndAlso newY = currentY
                                If pathLength > 0 Then
                                    totalTimeSec += CalculateMoveTimeWithAccel(pathLength, If(fullCircle, J, newX - currentX), If(fullCircle, I, newY - currentY), 0,
                                                                            currentF, xMaxSpeed, yMaxSpeed, zMaxSpeed,
                                                                            xAccel, yAccel, zAccel)
                                End If
                            End If
                    End Select
                End If

                ' Update current position
                currentX = newX
                ' A dwell line with P above 0 skips this block, so it never moves the position.
                currentY = newY
                currentZ = newZ
            End If
        Next

        ' Return total job time
        Return totalTimeSec
    End Function


    ''' <summary>
    ''' Time for one straight move with equal acceleration and deceleration: a trapezoid when the
    ''' feed is reached, a triangle when it is not. All rates must share one time unit.
    ''' </summary>
    Private Function CalculateMoveTimeWithAccel(distance As Double, dx As Double, dy As Double, dz As Double, jobFeedRate As Double,
                                            xMaxSpeed As Double, yMaxSpeed As Double, zMaxSpeed As Double,
                                            xAccel As Double, yAccel As Double, zAccel As Double) As Double
        If distance <= 0 OrElse jobFeedRate <= 0 Then Return 0

        ' Calculate the components' proportion of the total distance
        Dim xProp As Double = Math.Abs(dx) / distance
        ' Each axis's share of the path. The path speed that keeps an axis at its own limit is
        ' that limit divided by its share.
        Dim yProp As Double = Math.Abs(dy) / distance
        Dim zProp As Double = Math.Abs(dz) / distance

        ' Calculate maximum allowable speeds based on axis limits
        Dim maxSpeeds As New List(Of Double)
        ' At least one of dx, dy and dz must be nonzero. With all three zero the lists stay empty
        ' and Min() throws InvalidOperationException.
        If xProp > 0 Then maxSpeeds.Add(xMaxSpeed / xProp)
        If yProp > 0 Then maxSpeeds.Add(yMaxSpeed / yProp)
        If zProp > 0 Then maxSpeeds.Add(zMaxSpeed / zProp)

        ' Use the most restrictive speed
        Dim feedRate As Double = Math.Min(jobFeedRate, maxSpeeds.Min())
        ' Example: dx 3 and dy 4 over 5 mm give shares 0.6 and 0.8. With 50 per second on both
        ' axes, the path speed is capped at 50 / 0.8 = 62.5.
        If feedRate <= 0 Then Return 0

        ' Calculate acceleration limits similarly
        Dim maxAccels As New List(Of Double)
        If xProp > 0 Then maxAccels.Add(xAccel / xProp)
        If yProp > 0 Then maxAccels.Add(yAccel / yProp)
        If zProp > 0 Then maxAccels.Add(zAccel / zProp)

        ' Use the most restrictive acceleration
        Dim effectiveAccel As Double = maxAccels.Min()
        If effectiveAccel <= 0 Then Return 0

        ' Acceleration and deceleration distances
        Dim accelDistance As Double = (feedRate * feedRate) / (2 * effectiveAccel)

        ' Reaching the feed from rest takes v squared over 2a. Example: v 10 and a 100 need 0.5 mm
        ' to speed up and 0.5 mm to stop, so a 100 mm move takes 2 × 0.1 + 99 / 10 = 10.1 s.
        If 2 * accelDistance <= distance Then
            ' Trapezoidal profile (feed rate is reached)
            Dim accelTime As Double = feedRate / effectiveAccel
            Dim constantTime As Double = (distance - 2 * accelDistance) / feedRate
            Return 2 * accelTime + constantTime
        Else
            ' Triangular profile (feed rate is not reached)
            Dim peakSpeed As Double = Math.Sqrt(distance * effectiveAccel)
            ' The peak speed sqrt(d·a) is reached halfway, and the total time is 2·sqrt(d/a).
            ' Example: 0.5 mm at a 100 gives 0.141 s.
            Return 2 * (peakSpeed / effectiveAccel)
        End If
    End Function



    ''' <summary>
    ''' Result of GetMaxSizeBounds. JobWidth, JobLength and JobHeight are the X, Y and Z ranges.
    ''' JobSafeZ is the highest Z and JobCutDepth the absolute value of the lowest Z. The stock
    ''' values are set through the object initializer and stay 0 when no STOCKSIZE comment was
    ''' found.
    ''' </summary>
    Public Class JobParameters
        ' Properties to store the calculated job parameters
        Public JobWidth As Single
        Public JobLength As Single
        Public JobHeight As Single
        Public JobXOffset As Single
        Public JobYOffset As Single
        Public JobSafeZ As Single
        Public JobCutDepth As Single
        Public NumberOfLines As Integer
        ''' <summary>
        ''' GetMaxSizeBounds passes its G20/G21 unit into this field and the G90/G91 position mode
        ''' into JobUnit. Both hold the last value seen, or "" if none.
        ''' </summary>
        Public UnitMode As String
        Public JobUnit As String
        Public SpindleON As String
        Public SpindleOFF As String
        ' Tools used in the job, each as "tool:line number", separated by "|"
        Public ToolList As String
        Public StockX As Single
        Public StockY As Single
        Public StockZ As Single

        ' Constructor to initialize all properties (dimensions and spindle codes included)
        Public Sub New(jobWidth As Single, jobLength As Single, jobHeight As Single, jobXOffset As Single, jobYOffset As Single, jobSafeZ As Single, jobCutDepth As Single, numberOfLines As Integer,
                   unitMode As String, positionMode As String, spindleOn As String, spindleOff As String, toolList As String)
            ' Assign the calculated values
            Me.JobWidth = jobWidth
            Me.JobLength = jobLength
            Me.JobHeight = jobHeight
            Me.JobXOffset = jobXOffset
            Me.JobYOffset = jobYOffset
            Me.JobSafeZ = jobSafeZ
            Me.JobCutDepth = jobCutDepth
            Me.NumberOfLines = numberOfLines

            ' Assign the spindle codes passed in
            Me.UnitMode = unitMode
            Me.JobUnit = positionMode
            Me.SpindleON = spindleOn
            Me.SpindleOFF = spindleOff
            Me.ToolList = toolList

        End Sub
    End Class

    ''' <summary>
    ''' Machine state reached at a chosen line, used to build restart code. Text properties start
    ''' with "(Not found ...)" markers, and GetStartupGCode skips any value that still contains
    ''' "(Not found".
    ''' </summary>
    Public Class GCodeState
        ''' <summary>
        ''' Represents the state of the G-code file.
        ''' </summary>
        ''' 
        Private _X As Single
        Private _Y As Single
        Private _Z As Single
        Private _A As Single
        Private _B As Single
        Private _C As Single
        Private _LastI As Single
        Private _LastJ As Single
        Private _LastK As Single
        Private _XUsed As Boolean
        Private _YUsed As Boolean
        Private _ZUsed As Boolean
        Private _AUsed As Boolean
        Private _BUsed As Boolean
        Private _CUsed As Boolean

        ''' <summary>
        ''' GetGCodeStateAtLine always sets this to M3, M4 or M5, using M5 when none was seen.
        ''' </summary>
        Private _SpindleState As String = "(Not found - M3/M4/M5)"
        Private _FeedRate As Single
        Private _SpindleSpeed As Single
        Private _MaxDwellDuration As Single
        ''' <summary>
        ''' GetGCodeStateAtLine also uses this as a "G4 seen, waiting for P" flag and clears it once
        ''' the P has been read.
        ''' </summary>
        Private _DwellUsed As Boolean = False ' Track G4
        Private _UnitMode As String = "(Not found - G20/G21)"
        Private _PositionMode As String = "(Not found - G90/G91)"
        Private _Plane As String = "(Not found - G17/G18/G19)"
        ''' <summary>
        ''' GetGCodeStateAtLine never stores G0 here, so after a G1 followed by rapids it still
        ''' reads G1.
        ''' </summary>
        Private _LastMotionType As String = "(Not found - G0/G1/G2/G3)"

        Private _CurrentTool As String = "(No tool specified)"

        ''' <summary>
        ''' X-coordinate
        ''' </summary>
        Public Property X As Single
            Get
                Return _X
            End Get
            Set(value As Single)
                _X = value
            End Set
        End Property

        ''' <summary>
        ''' Y-coordinate
        ''' </summary>
        Public Property Y As Single
            Get
                Return _Y
            End Get
            Set(value As Single)
                _Y = value
            End Set
        End Property

        ''' <summary>
        ''' Z-coordinate
        ''' </summary>
        Public Property Z As Single
            Get
                Return _Z
            End Get
            Set(value As Single)
                _Z = value
            End Set
        End Property

        ''' <summary>
        ''' A-coordinate (rotation about X)
        ''' </summary>
        Public Property A As Single
            Get
                Return _A
            End Get
            Set(value As Single)
                _A = value
            End Set
        End Property

        ''' <summary>
        ''' B-coordinate (rotation about Y)
        ''' </summary>
        Public Property B As Single
            Get
                Return _B
            End Get
            Set(value As Single)
                _B = value
            End Set
        End Property

        ''' <summary>
        ''' C-coordinate (rotation about Z)
        ''' </summary>
        Public Property C As Single
            Get
                Return _C
            End Get
            Set(value As Single)
                _C = value
            End Set
        End Property

        ''' <summary>
        ''' Last arc center offset in I direction
        ''' </summary>
        Public Property LastI As Single
            Get
                Return _LastI
            End Get
            Set(value As Single)
                _LastI = value
            End Set
        End Property

        ''' <summary>
        ''' Last arc center offset in J direction
        ''' </summary>
        Public Property LastJ As Single
            Get
                Return _LastJ
            End Get
            Set(value As Single)
                _LastJ = value
            End Set
        End Property

        ''' <summary>
        ''' Last arc center offset in K direction
        ''' </summary>
        Public Property LastK As Single
            Get
                Return _LastK
            End Get
            Set(value As Single)
                _LastK = value
            End Set
        End Property

        ''' <summary>
        ''' Whether the X-coordinate is used for movement
        ''' </summary>
        Public Property XUsed As Boolean
            Get
                Return _XUsed
            End Get
            Set(value As Boolean)
                _XUsed = value
            End Set
        End Property

        ''' <summary>
        ''' Whether the Y-coordinate is used for movement
        ''' </summary>
        Public Property YUsed As Boolean
            Get
                Return _YUsed
            End Get
            Set(value As Boolean)
                _YUsed = value
            End Set
        End Property

        ''' <summary>
        ''' Whether the Z-coordinate is used for movement
        ''' </summary>
        Public Property ZUsed As Boolean
            Get
                Return _ZUsed
            End Get
            Set(value As Boolean)
                _ZUsed = value
            End Set
        End Property

        ''' <summary>
        ''' Whether the A-coordinate is used for movement
        ''' </summary>
        Public Property AUsed As Boolean
            Get
                Return _AUsed
            End Get
            Set(value As Boolean)
                _AUsed = value
            End Set
        End Property

        ''' <summary>
        ''' Whether the B-coordinate is used for movement
        ''' </summary>
        Public Property BUsed As Boolean
            Get
                Return _BUsed
            End Get
            Set(value As Boolean)
                _BUsed = value
            End Set
        End Property

        ''' <summary>
        ''' Whether the C-coordinate is used for movement
        ''' </summary>
        Public Property CUsed As Boolean
            Get
                Return _CUsed
            End Get
            Set(value As Boolean)
                _CUsed = value
            End Set
        End Property

        ''' <summary>
        ''' Current state of the spindle (ON/OFF)
        ''' </summary>
        Public Property SpindleState As String
            Get
                Return _SpindleState
            End Get
            Set(value As String)
                _SpindleState = value
            End Set
        End Property

        ''' <summary>
        ''' Feed rate for movement
        ''' </summary>
        Public Property FeedRate As Single
            Get
                Return _FeedRate
            End Get
            Set(value As Single)
                _FeedRate = value
            End Set
        End Property

        ''' <summary>
        ''' Spindle speed
        ''' </summary>
        Public Property SpindleSpeed As Single
            Get
                Return _SpindleSpeed
            End Get
            Set(value As Single)
                _SpindleSpeed = value
            End Set
        End Property

        ''' <summary>
        ''' Tracks the longest dwell duration for the file
        ''' </summary>
        Public Property MaxDwellDuration As Single
            Get
                Return _MaxDwellDuration
            End Get
            Set(value As Single)
                _MaxDwellDuration = value
            End Set
        End Property
        Public Property DwellUsed As Boolean
            Get
                Return _DwellUsed
            End Get
            Set(value As Boolean)
                _DwellUsed = value
            End Set
        End Property
        ''' <summary>
        ''' Unit mode (G20 for inches, G21 for millimeters)
        ''' </summary>
        Public Property UnitMode As String
            Get
                Return _UnitMode
            End Get
            Set(value As String)
                _UnitMode = value
            End Set
        End Property

        ''' <summary>
        ''' Position mode (G90 for absolute, G91 for incremental)
        ''' </summary>
        Public Property PositionMode As String
            Get
                Return _PositionMode
            End Get
            Set(value As String)
                _PositionMode = value
            End Set
        End Property

        ''' <summary>
        ''' Current working plane (G17, G18, or G19)
        ''' </summary>
        Public Property Plane As String
            Get
                Return _Plane
            End Get
            Set(value As String)
                _Plane = value
            End Set
        End Property

        ''' <summary>
        ''' Last used motion type (G1, G2, G3, G5)
        ''' </summary>
        Public Property LastMotionType As String
            Get
                Return _LastMotionType
            End Get
            Set(value As String)
                _LastMotionType = value
            End Set
        End Property

        ''' <summary>
        ''' Current tool description (optional comment support)
        ''' </summary>
        Public Property CurrentTool As String
            Get
                Return _CurrentTool
            End Get
            Set(value As String)
                _CurrentTool = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Replays the first lineNumber lines (indexes 0 to lineNumber - 1) and returns the modal state
    ''' after them. lineNumber must not exceed gLines.Count. Coordinates follow G90/G91 and are not
    ''' converted between units.
    ''' </summary>
    Public Function GetGCodeStateAtLine(gLines As List(Of String), lineNumber As Integer) As GCodeState
        Dim state As New GCodeState()
        Dim currentX As Single, currentY As Single, currentZ As Single
        Dim currentA As Single, currentB As Single, currentC As Single
        Dim currentSpindleState As String = "M5"
        Dim spindleSpeed As Single
        Dim dwellDuration As Single
        Dim currentFeedRate As Single
        Dim useAbsolutePositioning As Boolean = True ' Start with G90 as default
        Dim currentTool As String = "(No Tool # found)"
        Dim currentMode As String = Nothing
        Dim currentIJK(2) As Single ' Array to store arc center offsets [I, J, K]
        Dim currentPlane As String = "G17" ' Default plane is G17

        ' Parse lines up to the desired line number
        For i As Integer = 0 To lineNumber - 1
            Dim rawLine = gLines(i).Trim
            If String.IsNullOrWhiteSpace(rawLine) OrElse rawLine.StartsWith(";") OrElse rawLine.StartsWith("(") Then
                Continue For
            End If

            Dim line = RemoveGCodeComments(rawLine)
            If String.IsNullOrWhiteSpace(line) Then Continue For

            ' Tokenize the G-Code line
            Dim tokens = New List(Of String)
            Dim currentToken = ""

            ' A new token starts before each letter in the set. Other letters (N, R, H, D and so
            ' on) stay joined to the token before them, and spaces stay inside tokens until the
            ' Trim. Example: "G1X10 Y5F300" gives G1, X10, Y5 and F300.
            For Each c As Char In line
                If "XYZABCFIJKMGPST".Contains(Char.ToUpper(c)) AndAlso currentToken.Length > 0 Then
                    tokens.Add(currentToken.Trim())
                    currentToken = ""
                End If
                currentToken &= c
            Next

            If currentToken.Length > 0 Then tokens.Add(currentToken.Trim())

            For Each part In tokens
                If String.IsNullOrWhiteSpace(part) Then Continue For

                Dim word = part.Trim()

                ' Normalize commands
                For Each letter As Char In {"G"c, "M"c, "P"c, "T"c}
                    If word.StartsWith(letter, StringComparison.OrdinalIgnoreCase) AndAlso word.Length > 1 Then
                        ' Leading zeros are stripped from G, M, P and T words only. Examples: G01
                        ' becomes G1, M03 becomes M3, and P0.5 becomes P.5, which still parses as
                        ' 0.5.
                        Dim num = word.Substring(1).TrimStart("0"c) ' Strip leading zeroes
                        If num = "" Then num = "0" ' Ensure G0 is not stripped out
                        word = letter & num
                        Exit For
                    End If
                Next

                Select Case True
                    Case word.Equals("G90", StringComparison.OrdinalIgnoreCase)
                        useAbsolutePositioning = True
                        state.PositionMode = "G90"

                    Case word.Equals("G91", StringComparison.OrdinalIgnoreCase)
                        useAbsolutePositioning = False
                        state.PositionMode = "G91"

                    Case word.Equals("G20", StringComparison.OrdinalIgnoreCase)
                        state.UnitMode = "G20"

                    Case word.Equals("G21", StringComparison.OrdinalIgnoreCase)
                        state.UnitMode = "G21"

                    Case word.Equals("G17", StringComparison.OrdinalIgnoreCase) OrElse
                     word.Equals("G18", StringComparison.OrdinalIgnoreCase) OrElse
                     word.Equals("G19", StringComparison.OrdinalIgnoreCase)
                        currentPlane = word
                        state.Plane = word

                    Case word.StartsWith("X", StringComparison.OrdinalIgnoreCase)
                        Dim xValue As Single
                        If TryParseCoord(word, xValue) Then
                            If useAbsolutePositioning Then currentX = xValue Else currentX += xValue
                            state.XUsed = True
                        End If

                    Case word.StartsWith("Y", StringComparison.OrdinalIgnoreCase)
                        Dim yValue As Single
                        If TryParseCoord(word, yValue) Then
                            If useAbsolutePositioning Then currentY = yValue Else currentY += yValue
                            state.YUsed = True
                        End If

                    Case word.StartsWith("Z", StringComparison.OrdinalIgnoreCase)
                        Dim zValue As Single
                        If TryParseCoord(word, zValue) Then
                            If useAbsolutePositioning Then currentZ = zValue Else currentZ += zValue
                            state.ZUsed = True
                        End If

                    Case word.StartsWith("A", StringComparison.OrdinalIgnoreCase)
                        Dim aValue As Single
                        If TryParseCoord(word, aValue) Then
                            If useAbsolutePositioning Then currentA = aValue Else currentA += aValue
                            state.AUsed = True
                        End If

                    Case word.StartsWith("B", StringComparison.OrdinalIgnoreCase)
                        Dim bValue As Single
                        If TryParseCoord(word, bValue) Then
                            If useAbsolutePositioning Then currentB = bValue Else currentB += bValue
                            state.BUsed = True
                        End If

                    Case word.StartsWith("C", StringComparison.OrdinalIgnoreCase)
                        Dim cValue As Single
                        If TryParseCoord(word, cValue) Then
                            If useAbsolutePositioning Then currentC = cValue Else currentC += cValue
                            state.CUsed = True
                        End If

                    Case word.Equals("M3", StringComparison.OrdinalIgnoreCase) OrElse
                     word.Equals("M4", StringComparison.OrdinalIgnoreCase) OrElse
                     word.Equals("M5", StringComparison.OrdinalIgnoreCase)
                        currentSpindleState = word

                    Case word.StartsWith("F", StringComparison.OrdinalIgnoreCase)
                        Dim feedRate As Single
                        If TryParseCoord(word, feedRate) Then currentFeedRate = feedRate

                    Case word.StartsWith("S", StringComparison.OrdinalIgnoreCase)
                        Dim speedValue As Single
                        If TryParseCoord(word, speedValue) Then spindleSpeed = speedValue

                    Case word.Equals("G1", StringComparison.OrdinalIgnoreCase)
                        state.LastMotionType = "G1"

                    Case word.Equals("G2", StringComparison.OrdinalIgnoreCase)
                        state.LastMotionType = "G2"
                        currentMode = "G2"

                    Case word.Equals("G3", StringComparison.OrdinalIgnoreCase)
                        state.LastMotionType = "G3"
                        currentMode = "G3"

                    Case word.Equals("G5", StringComparison.OrdinalIgnoreCase)
                        state.LastMotionType = "G5"

                    Case word.StartsWith("I", StringComparison.OrdinalIgnoreCase)
                        ' Merely storing I,J,K arc center offsets, don't set XUsed here
                        Dim iValue As Single
                        If TryParseCoord(word, iValue) Then
                            currentIJK(0) = iValue
                        End If

                    Case word.StartsWith("J", StringComparison.OrdinalIgnoreCase)
                        ' Merely storing I,J,K arc center offsets, don't set YUsed here
                        Dim jValue As Single
                        If TryParseCoord(word, jValue) Then
                            currentIJK(1) = jValue
                        End If

                    Case word.StartsWith("K", StringComparison.OrdinalIgnoreCase)
                        ' Don't set ZUsed here; these are just offsets
                        Dim kValue As Single
                        If TryParseCoord(word, kValue) Then
                            currentIJK(2) = kValue
                        End If
                    Case word.Equals("G4", StringComparison.OrdinalIgnoreCase)
                        state.DwellUsed = True
                    ' A P counts only while a G4 is waiting for it, from the same or an earlier
                    ' line. The longest dwell is kept; for example, G4 P2 followed by G4 P0.5
                    ' gives 2.
                    Case word.StartsWith("P", StringComparison.OrdinalIgnoreCase) AndAlso state.DwellUsed = True
                        Dim dwell As Single
                        If TryParseCoord(word, dwell) Then
                            dwellDuration = Math.Max(dwellDuration, dwell)
                            state.DwellUsed = False
                        End If
                    Case word.StartsWith("T", StringComparison.OrdinalIgnoreCase)
                        Dim tool As Integer
                        If word.Length > 1 AndAlso Integer.TryParse(word.Substring(1), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, tool) Then
                            currentTool = "T" & tool.ToString()
                        End If

                End Select
            Next

            ' Process arc movements if currentMode is G2 or G3
            If currentMode IsNot Nothing AndAlso currentIJK IsNot Nothing Then
                ' currentMode is set only by a G2 or G3 word on this line and is cleared below.
                ' Lines that continue an arc without repeating G2/G3 are therefore not handled
                ' here.
                Dim endPoint = CalculateArcEndpoint(currentX, currentY, currentZ, currentIJK, currentMode, currentPlane)
                currentX = endPoint(0)
                currentY = endPoint(1)
                currentZ = endPoint(2)

                ' Reset values
                currentMode = Nothing
                currentIJK = New Single(2) {} ' Reset arc center offsets
            End If
        Next

        ' Assign parsed values to the state object
        state.X = currentX
        state.Y = currentY
        state.Z = currentZ
        state.A = currentA
        state.B = currentB
        state.C = currentC
        state.SpindleState = currentSpindleState
        state.FeedRate = currentFeedRate
        state.SpindleSpeed = spindleSpeed
        ' currentPlane starts at G17, so Plane always holds a real plane after this call and the
        ' startup code always writes one.
        state.Plane = currentPlane
        state.MaxDwellDuration = dwellDuration
        state.CurrentTool = currentTool
        state.LastI = currentIJK(0)
        state.LastJ = currentIJK(1)
        state.LastK = currentIJK(2)

        Return state
    End Function

    Private Function TryParseCoord(token As String, ByRef result As Single) As Boolean
        ' A bare letter fails. The Float style with the invariant culture allows a sign, a decimal
        ' point, an exponent and surrounding spaces.
        If token.Length <= 1 Then Return False
        Return Single.TryParse(token.Substring(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, result)
    End Function
    ''' <summary>
    ''' Removes "( ... )" sections and everything after a ";" that lies outside them. Example: "G1
    ''' (rough) X5 ;end" gives "G1  X5". A ";" inside parentheses does not end the line, and an
    ''' unclosed "(" drops the rest.
    ''' </summary>
    Private Function RemoveGCodeComments(input As String) As String
        Dim output As New Text.StringBuilder()
        Dim inParentheses As Boolean = False

        For Each ch As Char In input
            If ch = "(" Then
                inParentheses = True
            ElseIf ch = ")" Then
                inParentheses = False
            ElseIf Not inParentheses Then
                If ch = ";" Then Exit For ' stop at inline comment
                output.Append(ch)
            End If
        Next

        Return output.ToString().Trim()
    End Function
    ''' <summary>
    ''' Returns {x, y, z}. A plane other than G17, G18 or G19 returns all zeros.
    ''' </summary>
    Private Function CalculateArcEndpoint(x As Single, y As Single, z As Single, ijk As Single(), arcMode As String, currentPlane As String) As Single()
        ' Initialize variables for endpoint
        Dim endX As Single
        Dim endY As Single
        Dim endZ As Single

        ' Calculate center based on I, J, K offsets
        Dim centerX As Single = x + ijk(0)
        Dim centerY As Single = y + ijk(1)
        Dim centerZ As Single = z + ijk(2)

        ' Calculate radius and incremental angle change
        Dim radius As Single
        Dim incrementalAngle As Single

        ' Determine endpoint based on the current plane
        Select Case currentPlane
            Case "G17" ' X-Y plane
                radius = Math.Sqrt(ijk(0) * ijk(0) + ijk(1) * ijk(1))
                incrementalAngle = Math.Atan2(ijk(1), ijk(0)) ' Angle from center to current point

                ' Adjust angle increment based on direction (G2: clockwise, G3: counterclockwise)
                If arcMode = "G2" Then
                    incrementalAngle -= Math.PI ' Clockwise
                Else
                    incrementalAngle += Math.PI ' Counterclockwise
                End If

                endX = centerX + radius * Math.Cos(incrementalAngle)
                endY = centerY + radius * Math.Sin(incrementalAngle)
                endZ = z ' Z remains constant in XY plane

            Case "G18" ' X-Z plane
                radius = Math.Sqrt(ijk(0) * ijk(0) + ijk(2) * ijk(2))
                incrementalAngle = Math.Atan2(ijk(2), ijk(0))

                If arcMode = "G2" Then
                    incrementalAngle -= Math.PI ' Clockwise
                Else
                    incrementalAngle += Math.PI ' Counterclockwise
                End If

                endX = centerX + radius * Math.Cos(incrementalAngle)
                endY = y ' Y remains constant in XZ plane
                endZ = centerZ + radius * Math.Sin(incrementalAngle)

            Case "G19" ' Y-Z plane
                radius = Math.Sqrt(ijk(1) * ijk(1) + ijk(2) * ijk(2))
                incrementalAngle = Math.Atan2(ijk(2), ijk(1))

                If arcMode = "G2" Then
                    incrementalAngle -= Math.PI ' Clockwise
                Else
                    incrementalAngle += Math.PI ' Counterclockwise
                End If

                endX = x ' X remains constant in YZ plane
                endY = centerY + radius * Math.Cos(incrementalAngle)
                endZ = centerZ + radius * Math.Sin(incrementalAngle)
        End Select

        ' Return the endpoint as an array
        Return New Single() {endX, endY, endZ}
    End Function


    ''' <summary>
    ''' Creates a G-Code start-up sequence based on the current G-Code state.
    ''' </summary>
    ''' <param name="state">The current G-Code state.</param>
    ''' <param name="safeZHeight">The safe Z height for moves.</param>
    ''' <param name="laserMode">Laser mode: the spindle is started after the moves instead of before them.</param>
    ''' <returns>G-Code startup lines in a string</returns>
    Public Function GetStartupGCode(state As GCodeState, safeZHeight As Single, laserMode As Boolean) As String
        Dim startupGCode As String = ""

        ' Handle unit mode (G20/G21)
        If Not String.IsNullOrEmpty(state.UnitMode) AndAlso Not state.UnitMode.Contains("(Not found") Then
            startupGCode &= state.UnitMode & vbCrLf
        End If

        ' Handle positioning mode (G90/G91)
        If Not String.IsNullOrEmpty(state.PositionMode) AndAlso Not state.PositionMode.Contains("(Not found") Then
            startupGCode &= state.PositionMode & vbCrLf
        End If

        ' Handle XY initial movement
        If state.ZUsed Then
            ' Order matters: lift to safe Z before any XY move, position in XY, start the spindle,
            ' then go down to the saved Z. This keeps the tool from travelling at cutting depth.
            startupGCode &= "G0 Z" & safeZHeight.ToString("0.####", CultureInfo.InvariantCulture) & vbCrLf
        End If

        If state.XUsed Or state.YUsed Then
            startupGCode &= "G0"
            If state.XUsed Then startupGCode &= " X" & state.X.ToString("0.####", CultureInfo.InvariantCulture)
            If state.YUsed Then startupGCode &= " Y" & state.Y.ToString("0.####", CultureInfo.InvariantCulture)
            startupGCode &= vbCrLf
        End If

        Dim spindleCommand As String = ""
        ' Handle Spindle State if not in laser mode
        If Not state.SpindleState.Contains("(Not found") Then
            spindleCommand = state.SpindleState
        End If
        If Not laserMode And (state.SpindleState = "M3" Or state.SpindleState = "M4") Then
            ' Starts the spindle at the saved speed, then dwells as long as the longest G4 P seen
            ' before the restart point.
            startupGCode &= spindleCommand & " S" & state.SpindleSpeed.ToString(CultureInfo.InvariantCulture) & vbCrLf
            If state.MaxDwellDuration > 0 Then startupGCode &= "G4 P" & state.MaxDwellDuration.ToString(CultureInfo.InvariantCulture) & vbCrLf
        End If

        If state.ZUsed Then
            startupGCode &= "G0 Z" & state.Z.ToString("0.####", CultureInfo.InvariantCulture) & vbCrLf
        End If

        ' Handle G0 for additional B or C
        If state.BUsed Then startupGCode &= "G0 B" & state.B.ToString("0.####", CultureInfo.InvariantCulture) & vbCrLf
        If state.CUsed Then startupGCode &= "G0 C" & state.C.ToString("0.####", CultureInfo.InvariantCulture) & vbCrLf

        ' Handle Spindle State if IN laser mode
        If laserMode And (state.SpindleState = "M3" Or state.SpindleState = "M4") Then
            ' In laser mode M3/M4 comes after every positioning move.
            startupGCode &= state.SpindleState & " S" & state.SpindleSpeed.ToString(CultureInfo.InvariantCulture) & vbCrLf
            If state.MaxDwellDuration > 0 Then startupGCode &= "G4 P" & state.MaxDwellDuration.ToString(CultureInfo.InvariantCulture) & vbCrLf
        End If

        ' Set the feed rate (F) and plane (G17, G18, G19)
        Dim motionMode As String = ""
        Dim currentplane As String = ""

        ' A feed of 0, meaning none was seen, falls back to 1000.
        Dim currentfeedrate As String = If(state.FeedRate = 0, 1000, state.FeedRate.ToString(CultureInfo.InvariantCulture))
        If Not state.LastMotionType.Contains("(Not found") Then
            motionMode = state.LastMotionType
        End If

        If Not state.Plane.Contains("(Not found") Then
            currentplane = state.Plane
        End If

        ' The text always ends with a blank line (two line breaks). With no plane, this line
        ' starts with " F".
        startupGCode &= currentplane & " F" & currentfeedrate & vbCrLf & vbCrLf

        Return startupGCode
    End Function

    ''' <summary>
    ''' Builds restart code for starting at lineStartNumber, which is 1-based and must lie between 1
    ''' and gCodeLines.Count. The state includes that line itself. Throws ArgumentException outside
    ''' that range.
    ''' </summary>
    Public Function JobStartUpGcode(gCodeLines As List(Of String), lineStartNumber As Integer, maxSafeZHeight As Single, LaserMode As Boolean) As List(Of String)
        'This checks the start up values at the job start point and inserts the code at the selected line.

        ' Check for bad starting line number
        If lineStartNumber < 1 Or lineStartNumber > gCodeLines.Count Then
            Throw New ArgumentException("Invalid line number", "lineStartNumber")
        End If

        ' Get the state of the G-Code at the specified line
        Dim ThisGCodeState As GCodeState = GetGCodeStateAtLine(gCodeLines, lineStartNumber)

        ' Spit out startup G-Code based on the current state
        Dim StartupGcode As String = GetStartupGCode(ThisGCodeState, maxSafeZHeight, LaserMode)

        Dim startupGcodeList As New List(Of String)
        startupGcodeList.AddRange(StartupGcode.Split(New String() {vbCrLf}, StringSplitOptions.None))

        ' Remove the last empty line if it exists (as the split adds an empty string at the end)
        If startupGcodeList(startupGcodeList.Count - 1) = "" Then
            ' Only one empty entry is removed. The trailing blank line from GetStartupGCode leaves
            ' one more empty string at the end.
            startupGcodeList.RemoveAt(startupGcodeList.Count - 1)
        End If

        ' Return the resulting G-Code startup command list
        Return startupGcodeList
    End Function
    ''' <summary>
    ''' Rotates a point about the origin within the chosen plane. The angle is in radians and the
    ''' plane name is matched case-insensitively; any other plane throws ArgumentException. Examples
    ''' at 90 degrees: G17 (1,0,0) gives (0,1,0), G18 (1,0,0) gives (0,0,-1), and G19 (0,1,0) gives
    ''' (0,0,1).
    ''' </summary>
    Public Function RotateCoord(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal angleRad As Double, ByVal plane As String) As Double()
        ' Copy x, y, z to initialize newx, newy, newz
        Dim newx As Double = x
        Dim newy As Double = y
        Dim newz As Double = z

        ' Calculate cosine and sine for rotation
        Dim cosTheta As Double = Math.Cos(angleRad)
        Dim sinTheta As Double = Math.Sin(angleRad)

        ' Implement switch case logic for the specified plane
        If plane.Equals("G17", StringComparison.OrdinalIgnoreCase) Then
            ' Default X-Y plane
            newx = x * cosTheta - y * sinTheta
            newy = x * sinTheta + y * cosTheta
            ' newz remains equal to z
        ElseIf plane.Equals("G18", StringComparison.OrdinalIgnoreCase) Then
            ' X-Z plane
            newx = x * cosTheta + z * sinTheta
            ' newy remains equal to y
            newz = z * cosTheta - x * sinTheta
        ElseIf plane.Equals("G19", StringComparison.OrdinalIgnoreCase) Then
            ' Y-Z plane
            ' newx remains equal to x
            newy = y * cosTheta - z * sinTheta
            newz = y * sinTheta + z * cosTheta
        Else
            Throw New ArgumentException("Invalid plane specified.")
        End If

        ' Return new coordinates as an array
        Return New Double() {newx, newy, newz}
    End Function


    ''' <summary>
    ''' Processes G-code lines by applying G68 transformations, or overriding G17/G18/G19 if forced.
    ''' </summary>
    ''' <param name="gcodeLines">A list of G-code lines.</param>
    ''' <param name="ForceG68">If True, all movements are rotated regardless of G17/G18/G19 or G68/G69 status.</param>
    ''' <param name="RotatePointX">You can force 2D X rotation around the point specified. (Optional)</param>
    ''' <param name="RotatePointY">You can force 2D Y rotation around the point specified. (Optional)</param>
    ''' <param name="RotateAngle">You can force 2D rotation of this angle. (Optional)</param>
    ''' <returns>A new list of G-code lines with G68 commands processed.</returns>
    Public Function ProcessG68GCode(gcodeLines As List(Of String), Optional ForceG68 As Boolean = False,
    Optional RotatePointX As Double = 0.0, Optional RotatePointY As Double = 0.0, Optional RotateAngle As Double = 0.0) As List(Of String)
        ' The words of each line that are not mode words are written as one output line; "G90 G1
        ' X10 Y5" yields "G1 X10 Y5". A rotated move's command, X and Y take the place of its G word.
        Dim processedLines As New List(Of String)
        Dim absoluteMode As Boolean = True ' Track G90/G91

        ' Rotation state variables
        Dim currentPlane As String = "G17" ' Default rotation plane

        ' Transformation active flag, read with the rotation fields by ProcessMovementWithRotation
        rotationActive = ForceG68

        ' If ForceG68 is enabled, override ExtractRotationPoint/Angle with user-provided params
        If ForceG68 Then
            rotationPoint = New PointF(RotatePointX, RotatePointY)
            rotationAngle = RotateAngle
        End If
        ' Iterate through each line in the G-code file
        For i As Integer = 0 To gcodeLines.Count - 1
            ' Trim line for consistent "startswith detection"
            Dim line As String = gcodeLines(i).Trim()
            ' Comment lines and lines starting with T are left out of the output entirely.
            If line.StartsWith(";") OrElse line.StartsWith("(") OrElse line.StartsWith("T") Then
                Continue For ' Skip comments
            End If

            ' Tokenize G-code line properly
            Dim tokens As New List(Of String)
            Dim currentToken As String = ""

            ' Same splitting as in GetGCodeStateAtLine but without T, so letters outside the set
            ' stay on the token before them.
            For Each c In line
                If "XYZABCFIJKMGPS".Contains(Char.ToUpper(c)) AndAlso currentToken.Length > 0 Then
                    tokens.Add(currentToken.Trim())
                    currentToken = ""
                End If
                currentToken &= c
            Next

            If currentToken.Length > 0 Then tokens.Add(currentToken.Trim())

            ' Process each token in the line
            Dim rotatedMove As Boolean = False ' its X, Y, I and J words are written with the move
            Dim outLine As String = ""
            For Each Token In tokens
                ' Ensure Token does not have unintended leading zeros
                For Each letter As Char In {"M"c, "P"c, "G"c}
                    If Token.StartsWith(letter, StringComparison.OrdinalIgnoreCase) AndAlso
                       Not Token.TrimStart("0"c).Equals(letter.ToString(), StringComparison.OrdinalIgnoreCase) Then
                        Token = $"{letter}{Token.Substring(1).TrimStart("0"c).PadLeft(1, "0"c)}"
                        Exit For
                    End If
                Next

                ' G90, G91, G17 to G19, G68 and G69 only change state here and are not written to
                ' the output.
                Select Case Token

                    Case "G90"
                        absoluteMode = True
                    Case "G91"
                        absoluteMode = False
                    Case "G17", "G18", "G19" ' dont force rotation plane and detect the current plane
                        currentPlane = Token
                    Case "G68"
                        ' A forced rotation stands instead of the file's own G68 line
                        If ForceG68 Then Exit For ' ignore G68/69 inside the parsed file

                        rotationActive = True
                        ' Extract rotation point and angle from line G68 X Y R; its words are used up
                        rotationPoint = ExtractRotationPoint(line)
                        rotationAngle = ExtractRotationAngle(line)
                        Exit For

                    Case "G69"
                        If ForceG68 Then Continue For ' ignore G68/69 inside the parsed file
                        rotationActive = False

                    Case Else
                        ' If transformation is active, process movements and arcs
                        If rotationActive AndAlso currentPlane = "G17" AndAlso IsMovementCommand(Token) Then
                            outLine = (outLine & " " & ProcessMovementWithRotation(line, absoluteMode)).Trim()
                            rotatedMove = True
                        ElseIf Not (rotatedMove AndAlso "XYIJ".Contains(Token(0))) Then
                            outLine = (outLine & " " & Token).Trim()
                        End If
                End Select
            Next
            If outLine <> "" Then processedLines.Add(outLine)
        Next

        Return processedLines
    End Function

    Private Function IsMovementCommand(token As String) As Boolean
        Return token = "G0" OrElse
               token = "G1" OrElse
               token = "G2" OrElse
               token = "G3"
    End Function

    ''' <summary>
    ''' Takes the first "R" followed by a number anywhere in the text. Throws
    ''' InvalidOperationException when there is none.
    ''' </summary>
    Private Function ExtractRotationAngle(line As String) As Single
        ' Use a regex to extract the R value (rotation angle)
        Dim pattern As String = "R(-?\d+(\.\d+)?)"
        Dim match = Regex.Match(line, pattern)

        If match.Success Then
            ' Parse the value as Single
            Return Convert.ToSingle(match.Groups(1).Value, CultureInfo.InvariantCulture)
        Else
            ' Throw an exception if R value is not found
            Throw New InvalidOperationException("Rotation angle not found in G68 command line.")
        End If
    End Function

    Private Function ExtractRotationPoint(line As String) As PointF
        ' Extract X and Y for the rotation point, defaulting to origin if missing
        Dim x As Single = ExtractCoordinateOrDefault(line, "X", 0.0F)
        Dim y As Single = ExtractCoordinateOrDefault(line, "Y", 0.0F)
        Return New PointF(x, y)
    End Function

    ''' <summary>
    ''' Returns the G word only when it comes first on the line: "G2X5" gives "G2", while "N10 G2"
    ''' gives "".
    ''' </summary>
    Private Function ExtractCommand(line As String) As String
        ' Use a regular expression to find the G-code command
        Dim pattern As String = "^\s*(G\d+)" ' Matches "G2" or "G3" at the start of the line
        Dim match As Match = Regex.Match(line, pattern) ' Use the System.Text.RegularExpressions.Match explicitly
        If match.Success Then
            Return match.Groups(1).Value
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Rewrites one movement line with only its command, X and Y, and an arc's I and J; every other
    ''' word is dropped. The position lives in the class fields currentX and currentY, so it carries
    ''' over between calls on the same instance.
    ''' </summary>
    Private Function ProcessMovementWithRotation(line As String, absMode As Boolean) As String
        ' Extract X and Y coordinates from the line, handling relative and absolute modes

        Dim currentCommand As String = ExtractCommand(line)

        Dim x As Single? = ExtractCoordinate(line, "X")
        Dim y As Single? = ExtractCoordinate(line, "Y")

        ' Start with the current command
        Dim rotatedLine As String = currentCommand

        ' Apply rotation to the relative or absolute coordinates if transformation is active

        If rotationActive Then
            ' Calculate target position
            Dim targetX As Single = If(absMode, 0, currentX) + If(x.HasValue, x.Value, 0)
            ' In relative mode the word adds to the current position; for example, current X 10
            ' with X5 gives target 15. An axis missing from the line adds 0, which in absolute
            ' mode means a target of 0 on that axis.
            Dim targetY As Single = If(absMode, 0, currentY) + If(y.HasValue, y.Value, 0)

            ' Rotate the target position
            Dim rotatedPoint As PointF = RotatePoint(New PointF(targetX, targetY), rotationPoint, rotationAngle)

            ' Update current position
            currentX = rotatedPoint.X
            currentY = rotatedPoint.Y

            ' Add rotated coordinates to the line
            If x.HasValue Then rotatedLine &= " X" & rotatedPoint.X.ToString("0.###", CultureInfo.InvariantCulture)
            ' The output keeps only the axes present on the input line, so a line with X alone
            ' writes no Y.
            If y.HasValue Then rotatedLine &= " Y" & rotatedPoint.Y.ToString("0.###", CultureInfo.InvariantCulture)

            ' An arc's center offset turns by the same angle, about its own start
            Dim i As Single? = ExtractCoordinate(line, "I")
            Dim j As Single? = ExtractCoordinate(line, "J")
            If i.HasValue OrElse j.HasValue Then
                Dim rotatedIJ As PointF = RotatePoint(New PointF(If(i, 0), If(j, 0)), PointF.Empty, rotationAngle)
                rotatedLine &= " I" & rotatedIJ.X.ToString("0.###", CultureInfo.InvariantCulture) &
                               " J" & rotatedIJ.Y.ToString("0.###", CultureInfo.InvariantCulture)
            End If
        Else
            ' No rotation, handle relative/absolute positions as usual

            If x.HasValue Then
                If absMode Then
                    currentX = x.Value ' Absolute mode
                Else
                    currentX += x.Value ' Relative mode
                End If
                rotatedLine &= " X" & currentX.ToString("0.###", CultureInfo.InvariantCulture)
            End If

            If y.HasValue Then
                If absMode Then
                    currentY = y.Value ' Absolute mode
                Else
                    currentY += y.Value ' Relative mode
                End If
                rotatedLine &= " Y" & currentY.ToString("0.###", CultureInfo.InvariantCulture)
            End If
        End If
        Return rotatedLine
    End Function

    Private Sub UpdateCurrentPosition(line As String)
        ' Update the current position based on the last G1/G2/G3 command
        Dim x As Single? = ExtractCoordinate(line, "X")
        Dim y As Single? = ExtractCoordinate(line, "Y")

        If currentMode = "G91" Then
            ' Relative mode
            If x.HasValue Then currentX += x.Value
            If y.HasValue Then currentY += y.Value
        Else
            ' Absolute mode
            If x.HasValue Then currentX = x.Value
            If y.HasValue Then currentY = y.Value
        End If
    End Sub

    ''' <summary>
    ''' The number must follow the letter directly: "X-1.5" matches, while "X 1.5", "X+1" and "X.5"
    ''' give Nothing. Matching is case-sensitive and takes the first occurrence.
    ''' </summary>
    Private Function ExtractCoordinate(line As String, coordinate As String) As Single?
        Dim pattern As String = $"{coordinate}(-?\d+(\.\d+)?)"
        Dim match As Match = Regex.Match(line, pattern)

        If match.Success Then
            Return Convert.ToSingle(match.Groups(1).Value, CultureInfo.InvariantCulture)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Rotates counter-clockwise, with Y up, about the pivot by an angle in degrees. Example: point
    ''' (10,5) about pivot (5,5) by 90 degrees gives (5,10) within rounding.
    ''' </summary>
    Private Function RotatePoint(point As PointF, pivot As PointF, angle As Double) As PointF
        Dim radians As Double = angle * (Math.PI / 180.0)
        Dim cosTheta As Double = Math.Cos(radians)
        Dim sinTheta As Double = Math.Sin(radians)

        Dim x As Double = point.X - pivot.X
        Dim y As Double = point.Y - pivot.Y
        Dim rotatedX As Double = cosTheta * x - sinTheta * y + pivot.X
        Dim rotatedY As Double = sinTheta * x + cosTheta * y + pivot.Y
        Return New PointF(rotatedX, rotatedY)
    End Function

    ''' <summary>
    ''' Same pattern as ExtractCoordinate, returning defaultValue instead of Nothing.
    ''' </summary>
    Private Function ExtractCoordinateOrDefault(line As String, coordinate As String, defaultValue As Single) As Single
        ' Use a regex to extract the coordinate value (e.g., X or Y). Return defaultValue if not found.
        Dim pattern As String = coordinate & "(-?\d+(\.\d+)?)"
        Dim match = Regex.Match(line, pattern)

        If match.Success Then
            Return Convert.ToSingle(match.Groups(1).Value, CultureInfo.InvariantCulture)
        Else
            Return defaultValue
        End If
    End Function
    Private Function CalculateAndRotateArcEndpointXY(x As Single, y As Single, ijk As Single(), arcMode As String,
    rotationPoint As PointF, rotationAngle As Single) As PointF
        ' Calculate the center of the arc
        Dim centerX As Single = x + ijk(0)
        Dim centerY As Single = y + ijk(1)

        ' Calculate radius and incremental angle
        Dim radius As Single = Math.Sqrt(ijk(0) * ijk(0) + ijk(1) * ijk(1))
        Dim incrementalAngle As Single = Math.Atan2(y - centerY, x - centerX)

        ' Adjust angle based on direction
        If arcMode = "G2" Then
            incrementalAngle -= Math.PI
        Else
            incrementalAngle += Math.PI
        End If

        ' Calculate the endpoint of the arc
        Dim endX As Single = centerX + radius * Math.Cos(incrementalAngle)
        Dim endY As Single = centerY + radius * Math.Sin(incrementalAngle)

        ' Apply rotation to both the center and end points
        Dim rotatedStartPoint As PointF = RotatePoint(New PointF(centerX, centerY), rotationPoint, rotationAngle)
        Dim rotatedEndPoint As PointF = RotatePoint(New PointF(endX, endY), rotationPoint, rotationAngle)

        ' Return the rotated endpoint
        Return rotatedEndPoint
    End Function
    ''' <summary>
    ''' Single overload, picked when the angle argument is a Single. Same formula as the Double
    ''' version, at Single precision.
    ''' </summary>
    Private Function RotatePoint(point As PointF, pivot As PointF, angle As Single) As PointF
        ' Convert angle to radians
        Dim radians As Single = angle * (Math.PI / 180.0)

        ' Calculate cosine and sine values for rotation
        Dim cosTheta As Single = Math.Cos(radians)
        Dim sinTheta As Single = Math.Sin(radians)

        ' Translate point to origin based on pivot
        Dim x As Single = point.X - pivot.X
        Dim y As Single = point.Y - pivot.Y

        ' Apply rotation
        Dim rotatedX As Single = cosTheta * x - sinTheta * y + pivot.X
        Dim rotatedY As Single = sinTheta * x + cosTheta * y + pivot.Y

        Return New PointF(rotatedX, rotatedY)
    End Function

    ''' <summary>
    ''' Generates G-code for thread milling (or drilling).
    ''' </summary>
    ''' <param name="thread">ISO Standard Thread Types (Pitch in mm)</param>
    ''' <param name="totalDepth">Thread Depth</param>
    ''' <param name="numberOfPasses">Number of Passes</param>
    ''' <param name="RPM">How Fast to Go</param>
    ''' <param name="feedRate">How Slow to go</param>
    ''' <returns>G-Code to Perform Task as String</returns>
    ''' <remarks>Metric Thread Sizes http://www.tap-die.com/tapdrill.pdf</remarks>
    Public Function GenerateThreadMillGCode(thread As ThreadType, totalDepth As Double, numberOfPasses As Integer,
                                           RPM As Double, feedRate As Double) As String

        ' Retrieve the pitch for ISO metric threads (in mm)
        Dim pitch As Double
        ' ISO metric coarse pitches in mm. Every ThreadType member has a case, so a defined member
        ' never leaves the pitch at 0.
        Select Case thread

            Case ThreadType.M1
                pitch = 0.25
            Case ThreadType.M2
                pitch = 0.4
            Case ThreadType.M3
                pitch = 0.5

            Case ThreadType.M4
                pitch = 0.7

            Case ThreadType.M5
                pitch = 0.8

            Case ThreadType.M6
                pitch = 1


            Case ThreadType.M8
                pitch = 1.25

            Case ThreadType.M10
                pitch = 1.5

            Case ThreadType.M12
                pitch = 1.75

            Case ThreadType.M14
                pitch = 2

            Case ThreadType.M16
                pitch = 2

            Case ThreadType.M18
                pitch = 2.5

            Case ThreadType.M20
                pitch = 2.5

        End Select

        ' Initialize G-code string
        Dim gcode As String = ""
        ' Each output line carries its explanation as a ";" comment after the word.
        gcode += "G21 ; Set units to millimeters" & Environment.NewLine
        gcode += "G17 ; Select XY plane" & Environment.NewLine
        gcode += FormattableString.Invariant($"F{feedRate} ; Set feed rate") & Environment.NewLine
        gcode += FormattableString.Invariant($"S{RPM} ; Set spindle speed") & Environment.NewLine
        gcode += "G0 Z0 ; Move to safe height" & Environment.NewLine

        Dim circleRadius As Double = pitch / 2
        ' Generate G-code for each pass
        Dim depthPerPass As Double = totalDepth / numberOfPasses
        ' Each pass goes deeper by totalDepth / numberOfPasses. Example: depth 3 in 3 passes gives
        ' passes ending at -1, -2 and -3. With numberOfPasses 0 the loop does not run and only the
        ' header and final retraction are written.
        For pass As Integer = 1 To numberOfPasses

            Dim depth As Double = -(pass) * depthPerPass

            ' Position the tool to start helical path
            gcode += FormattableString.Invariant($"G0 X{-circleRadius} Y0 ; Position to start of helix") & Environment.NewLine

            ' Generate helical interpolation moves
            For angle As Integer = 0 To 359 Step 5

                ' Each pass writes 72 steps of 5 degrees, with Z going from 0 to just above the
                ' pass depth. Example: a pass depth of -2 at 180 degrees gives Z -1.
                Dim currentDepth As Double = depth * (angle / 360) ' Gradual descent
                ' Add helical interpolation move
                gcode += FormattableString.Invariant($"G1 Z{currentDepth} ; Move down") & Environment.NewLine
                gcode += "G3 I" & circleRadius.ToString(CultureInfo.InvariantCulture) & " J0 ; Counterclockwise circle" & Environment.NewLine

            Next

            ' Return to safe height
            gcode += "G1 Z0 ; Return to safe height" & Environment.NewLine
        Next

        ' Final retraction
        gcode += "G0 Z0 ; Return to safe height" & Environment.NewLine

        Return gcode
    End Function

    ''' <summary>
    ''' Values run consecutively from 0. Only these sizes have a pitch in GenerateThreadMillGCode.
    ''' </summary>
    Public Enum ThreadType
        M1 = 0
        M2 = 1
        M3 = 2
        M4 = 3
        M5 = 4
        M6 = 5
        M8 = 6
        M10 = 7
        M12 = 8
        M14 = 9
        M16 = 10
        M18 = 11
        M20 = 12
    End Enum

    ''' <summary>
    ''' Generates G-code for thread milling a metric ISO thread.
    ''' </summary>
    ''' <param name="toolDiameter">Diameter of the thread mill tool in mm.</param>
    ''' <param name="majorDiameter">Major diameter of the thread in mm.</param>
    ''' <param name="minorDiameter">Minor diameter of the thread in mm.</param>
    ''' <param name="pitch">Thread pitch in mm.</param>
    ''' <param name="length">Length of the thread in mm.</param>
    ''' <param name="depth">Depth of the thread in mm.</param>
    ''' <param name="feedRate">Feed rate for cutting in mm/min.</param>
    ''' <param name="plungeFeedRate">Feed rate for plunging in mm/min.</param>
    ''' <returns>G-code as a string.</returns>
    Public Function GenerateThreadMillingGCode(toolDiameter As Double, majorDiameter As Double, minorDiameter As Double,
                                           pitch As Double, length As Double, depth As Double,
                                           feedRate As Double, plungeFeedRate As Double) As String
        Dim gcode As New System.Text.StringBuilder()

        ' Calculate helical interpolation parameters
        Dim helicalRadius As Double = (majorDiameter - minorDiameter) / 2 ' Radius of the thread
        Dim stepDepth As Double = depth / 2 ' Depth used for the passes
        ' Example: depth 6 and tool 4 give stepDepth 3 and zStart 3 + 2 = 5.
        Dim zStart As Double = stepDepth + (toolDiameter / 2) ' Starting Z position

        ' Initialize G-code generation
        gcode.AppendLine("G99")
        gcode.AppendLine(FormattableString.Invariant($"G00 X{majorDiameter / 2} Y0 Z{zStart:F2}")) ' Move to starting position for cutting

        ' First pass to full depth
        gcode.AppendLine(FormattableString.Invariant($"G01 F{plungeFeedRate} Z{stepDepth:F2}")) ' Plunge

        ' Each block is written on one line, its words separated by spaces
        Dim wordSeparator As String = " "
        Dim blockEnd As String = ""

        ' Helical interpolation path
        For i As Integer = 0 To Math.Round(length / pitch)
            ' The loop runs Math.Round(length / pitch) + 1 times, writing two arcs each time, and
            ' each G03 goes one pitch down in Z. Example: length 10 and pitch 1.5 give 6.67, rounded
            ' to 7, so 8 passes and 16 arcs ending at Z stepDepth - 12. Math.Round rounds halves to
            ' even, so 2.5 gives 2.
            gcode.AppendLine(FormattableString.Invariant($"G02 F{feedRate}") &
                             wordSeparator & FormattableString.Invariant($"X{majorDiameter / 2} Y0") &
                             wordSeparator & FormattableString.Invariant($"I{helicalRadius} J0") &
                             wordSeparator & FormattableString.Invariant($"Z{stepDepth - pitch * i:F2}") &
                             blockEnd)

            gcode.AppendLine(FormattableString.Invariant($"G03 F{feedRate}") &
                             wordSeparator & FormattableString.Invariant($"X{majorDiameter / 2} Y0") &
                             wordSeparator & FormattableString.Invariant($"I{-helicalRadius} J0") &
                             wordSeparator & FormattableString.Invariant($"Z{stepDepth - pitch * (i + 1):F2}") &
                             blockEnd)
        Next

        ' Retract to safe position
        gcode.AppendLine("G00 Z10")

        Return gcode.ToString()
    End Function
End Class
