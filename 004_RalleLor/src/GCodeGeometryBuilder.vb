Imports System.Globalization
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Public Class GCodeGeometryBuilder

	Public Structure LineSegment3D
		Public P1 As Point3D
		Public P2 As Point3D
		Public IsRapid As Boolean
		Public ZDepth As Double   ' To track depth range for coloring
		Public ToolNumber As Integer   ' T number active during this segment

		Public SValue As Double   ' S spindle value active during this segment
		Public OpIndex As Integer  ' which operation produced this segment
		Public FeedRate As Double
	End Structure

	' Output collections
	Public ReadOnly Property RapidSegments As List(Of LineSegment3D)
	Public Property CutSegments As List(Of LineSegment3D)
	Public ReadOnly Property BoundsMin As Point3D
	Public ReadOnly Property BoundsMax As Point3D
	Public ReadOnly Property MinZ As Double
	Public ReadOnly Property MaxZ As Double
	Public ReadOnly Property LineCount As Integer

	' Mapping from segment index (in _CutSegments) to G-code line index
	Public Property CutSegmentLineMap As List(Of Integer)

	' Mapping from segment index (in _RapidSegments) to G-code line index
	Public ReadOnly Property RapidSegmentLineMap As List(Of Integer)

	' The source lines for reference
	Public ReadOnly Property SourceLines As List(Of String)

	' Laser S-value range (set during Build)
	Public ReadOnly Property MinS As Double
	Public ReadOnly Property MaxS As Double

	' Tool tracking
	Public ReadOnly Property ToolNumbers As List(Of Integer) = New List(Of Integer)

	' For each T change KeyValuePair(LineIndex, ToolNumber), sorted by line
	Public ReadOnly Property ToolChangeMap As List(Of KeyValuePair(Of Integer, Integer)) =
		New List(Of KeyValuePair(Of Integer, Integer))

	Public ReadOnly Property IsLaserJob As Boolean
		Get
			' Only one tool
			If ToolNumbers.Count > 1 Then Return False
			If MaxS <= 0 Then Return False  ' no S values at all = not laser
			' If S varies or Z range is low, likely laser
			Return (MinS <> MaxS) OrElse (MaxZ - MinZ < 1.0)
		End Get
	End Property

	''' <summary>
	''' Header-comment job-type hint (GRBL-style "(LASER ...)" / "(ROUTER ...)" metadata).
	''' JobType.Unknown when no hint was found. This comes ONLY from the header;
	''' it is never derived by code inspection -- see DetectedJobType.
	''' </summary>
	Public ReadOnly Property HeaderJobType As JobType = JobType.Unknown

	''' <summary>
	''' Effective job type. Preference: header metadata (if present) and otherwise a
	''' weak structural fallback based on S-variation and Z range.
	''' </summary>
	Public ReadOnly Property DetectedJobType As JobType
		Get
			If HeaderJobType <> JobType.Unknown Then Return HeaderJobType
			If IsLaserJob Then Return JobType.Laser
			If (MaxZ - MinZ > 1.0) Then Return JobType.Router
			Return JobType.Unknown
		End Get
	End Property

	''' <summary>
	''' True when the G-code was in INCHES rather than mm: the units mode in effect at
	''' the first motion, or, when there is no motion, whether a G20 was found.
	''' </summary>
	Public ReadOnly Property DetectedImperial As Boolean

	''' <summary>True when a G20 (inches) or G21 (mm) unit declaration was found.</summary>
	Public ReadOnly Property UnitsDeclared As Boolean

	''' <summary>
	''' Effective rapid feed rate in mm/min used to fold G0 distance into the time
	''' estimate. Defaults to a value typical of a grbl controller; callers may override it.
	''' </summary>
	Public Property RapidRateMmMin As Double = 4000.0
	Private Const DEFAULT_CUT_FEED_MMMIN As Double = 1000.0


	''' <summary>Total estimated run time in seconds (0 if unknown).</summary>
	Public ReadOnly Property TotalEstimatedSeconds As Double

	' Per-G-code-line cumulative timing. CumulativeSeconds(i) is the estimated elapsed
	' machine time when line i has completed. Enables time-based scrubbing/seek so
	' lines that run in a burst do not distort the timer. Lines with no motion (comments,
	' pure modal codes, pauses) carry the value of the nearest preceding timed line.
	''' <summary>Per-G-code-line cumulative timing (seconds), indexed by line number.</summary>
	Public ReadOnly Property CumulativeSeconds As Double()

	''' <summary>Estimated elapsed machine seconds when <paramref name="lineIndex"/> has completed.</summary>
	Public Function EstimatedSecondsAtLine(ByVal lineIndex As Integer) As Double
		Dim arr = _CumulativeSeconds
		If arr Is Nothing OrElse arr.Length = 0 Then Return 0.0
		If lineIndex < 0 Then Return 0.0
		If lineIndex >= arr.Length Then Return arr(arr.Length - 1)
		Return arr(lineIndex)
	End Function

	''' <summary>Estimated elapsed machine seconds at which line <paramref name="lineIndex"/> STARTS (== end of the previous line).</summary>
	Public Function LineStartSeconds(ByVal lineIndex As Integer) As Double
		Return EstimatedSecondsAtLine(lineIndex - 1)
	End Function

	''' <summary>Estimated time consumed by a single line (0 if instantaneous).</summary>
	Public Function LineDurationSeconds(ByVal lineIndex As Integer) As Double
		Return Math.Max(0.0, EstimatedSecondsAtLine(lineIndex) - LineStartSeconds(lineIndex))
	End Function

	''' <summary>
	''' True-time line index for a given elapsed-seconds value: the latest G-code line
	''' that has completed at or before <paramref name="seconds"/>. Binary search over the
	''' monotonic cumulative array. Returns 0 when seconds precedes the start or unknown.
	''' </summary>
	Public Function LineAtSeconds(ByVal seconds As Double) As Integer
		Dim arr = _CumulativeSeconds
		If arr Is Nothing OrElse arr.Length = 0 Then Return 0
		If seconds <= 0 Then Return 0
		If seconds >= arr(arr.Length - 1) Then Return arr.Length - 1

		Dim lo As Integer = 0, hi As Integer = arr.Length - 1
		While lo < hi
			Dim mid As Integer = (lo + hi) \ 2
			If arr(mid) < seconds Then lo = mid + 1 Else hi = mid
		End While
		Return lo
	End Function

	''' <summary>
	''' Machine position reached during G-code line <paramref name="lineIndex"/>, where
	''' <paramref name="fraction"/> (0..1) is how far through that line's own path length the
	''' timeline currently sits. Walks the line's segments (arc chords included) and
	''' interpolates on the one that holds the target distance. A line whose segments have
	''' no length returns the end of its last segment.
	''' <paramref name="found"/> indicates whether any segment exists for that line at all.
	''' </summary>
	Public Function GetInterpolatedPositionAtLine(ByVal lineIndex As Integer, ByVal fraction As Double,
												  ByRef found As Boolean) As Point3D
		found = False
		If fraction < 0 Then fraction = 0
		If fraction > 1 Then fraction = 1

		' Locate the first segment belonging to this line, preferring the cut map
		' over the rapid map (a single line only ever produces segments of one kind).
		Dim segs As List(Of LineSegment3D) = Nothing
		Dim segMap As List(Of Integer) = Nothing
		Dim first As Integer = FirstSegmentOfLine(_CutSegmentLineMap, lineIndex)
		If first >= 0 Then
			segs = _CutSegments : segMap = _CutSegmentLineMap
		Else
			first = FirstSegmentOfLine(_RapidSegmentLineMap, lineIndex)
			If first >= 0 Then segs = _RapidSegments : segMap = _RapidSegmentLineMap
		End If
		If segs Is Nothing Then Return New Point3D(0, 0, 0)

		' Sum this line's own segment lengths.
		Dim total As Double = 0
		Dim j As Integer = first
		While j < segs.Count AndAlso segMap(j) = lineIndex
			total += SegLength(segs(j))
			j += 1
		End While
		Dim last As Integer = j - 1
		found = True

		' Snap to the end of the final move when the line has no length of its own.
		If total <= 0.000001 Then Return segs(last).P2

		Dim targetDist As Double = total * fraction
		Dim cum As Double = 0
		For k As Integer = first To last
			Dim len As Double = SegLength(segs(k))
			If cum + len >= targetDist OrElse k = last Then
				Dim t As Double = If(len > 0.000001, (targetDist - cum) / len, 1.0)
				If t < 0 Then t = 0
				If t > 1 Then t = 1
				Dim p1 = segs(k).P1
				Dim p2 = segs(k).P2
				Return New Point3D(p1.X + (p2.X - p1.X) * t,
								   p1.Y + (p2.Y - p1.Y) * t,
								   p1.Z + (p2.Z - p1.Z) * t)
			End If
			cum += len
		Next

		Return segs(last).P2
	End Function

	' Binary-search the (non-decreasing, since built in line order) per-segment line map for the
	' FIRST segment index belonging to lineIndex. Returns -1 when none exist.
	Private Shared Function FirstSegmentOfLine(ByVal map As List(Of Integer), ByVal lineIndex As Integer) As Integer
		If map Is Nothing OrElse map.Count = 0 Then Return -1
		Dim lo As Integer = 0, hi As Integer = map.Count - 1, found As Integer = -1
		While lo <= hi
			Dim mid As Integer = (lo + hi) \ 2
			If map(mid) >= lineIndex Then
				If map(mid) = lineIndex Then found = mid
				hi = mid - 1
			Else
				lo = mid + 1
			End If
		End While
		Return found
	End Function

	Private Shared Function SegLength(ByVal s As LineSegment3D) As Double
		Dim dx = s.P2.X - s.P1.X, dy = s.P2.Y - s.P1.Y, dz = s.P2.Z - s.P1.Z
		Return Math.Sqrt(dx * dx + dy * dy + dz * dz)
	End Function

	Private _arcSegmentLength As Double = 1.0

	Public Sub New()
		_RapidSegments = New List(Of LineSegment3D)()
		_CutSegments = New List(Of LineSegment3D)()
		_CutSegmentLineMap = New List(Of Integer)()
		_RapidSegmentLineMap = New List(Of Integer)()
		_MinZ = Double.MaxValue
		_MaxZ = Double.MinValue
		_MinS = Double.MaxValue
		_MaxS = Double.MinValue
	End Sub

	''' <summary>
	''' Parse a list of G-code lines and build the 3D geometry.
	''' </summary>
	Public Sub Build(ByVal gcodeLines As List(Of String), Optional ByVal arcSegmentLength As Double = 1.0)

		_arcSegmentLength = arcSegmentLength
		_SourceLines = gcodeLines
		_RapidSegments.Clear()
		_CutSegments.Clear()
		_CutSegmentLineMap.Clear()
		_RapidSegmentLineMap.Clear()
		_MinZ = Double.MaxValue
		_MaxZ = Double.MinValue
		_MinS = Double.MaxValue
		_MaxS = Double.MinValue
		_ToolNumbers.Clear()
		_ToolChangeMap.Clear()
		_HeaderJobType = JobType.Unknown
		_TotalEstimatedSeconds = 0.0

		' Per-line cumulative machine time (seconds). Indexed 1:1 with the source G-code
		' line index. Pure comments/blank lines keep 0 here and are raised to the previous
		' cumulative value afterwards. Populated as we walk the lines below.
		Dim cumSec(gcodeLines.Count - 1) As Double
		Dim cumClock As Double = 0.0

		' Scan initial comment lines for an explicit header job-type hint.
		' Only the first 50 lines are looked at.
		' We look for GRBL-style leading comments like "(LASER ...)" or "(ROUTER ...)".
		' Never derive job-type from code structure -- only use header metadata.
		For i As Integer = 0 To Math.Min(50, gcodeLines.Count) - 1
			Dim line = gcodeLines(i)
			If String.IsNullOrWhiteSpace(line) Then Continue For
			Dim t = line.Trim()
			If t.StartsWith("(") OrElse t.StartsWith(";") OrElse t.StartsWith("%") Then
				Dim up = t.ToUpperInvariant()
				If System.Text.RegularExpressions.Regex.IsMatch(up, "\bPEN\b") OrElse up.Contains("KNIFE") OrElse up.Contains("DRAG KNIFE") Then _HeaderJobType = JobType.PenKnife : Exit For
				If up.Contains("PLASMA") OrElse up.Contains("THC") Then _HeaderJobType = JobType.Plasma : Exit For
				If up.Contains("LASER") OrElse up.Contains("LIGHTBURN") OrElse up.Contains("GRBLLASER") Then _HeaderJobType = JobType.Laser : Exit For
				If up.Contains("ROUTER") OrElse up.Contains("SPINDLE") OrElse up.Contains("ENDMILL") OrElse up.Contains("END MILL") Then _HeaderJobType = JobType.Router : Exit For
			End If
		Next

		' Current machine position (modal)
		Dim posX As Double = 0, posY As Double = 0, posZ As Double = 0
		Dim prevX As Double = 0, prevY As Double = 0, prevZ As Double = 0

		Dim isAbsolute As Boolean = True
		Dim modalMotion As String = ""
		' Modal tool, S value, feed rate and operation index. S-values are modal
		' (a single M3 S100 turns on the laser and subsequent G1 moves inherit it).
		Dim currentToolNum As Integer = 0   ' active T number

		Dim currentS As Double = 0
		Dim currentF As Double = 0
		Dim opIndex As Integer = 0

		' Multiply file coordinates, arc offsets and feed rates by this to get mm
		' (25.4 after G20, 1.0 after G21 or when no unit is declared).
		Dim scaleToMm As Double = 1.0
		Dim sawInchesCommand As Boolean = False
		Dim sawMotion As Boolean = False
		_DetectedImperial = False
		_UnitsDeclared = False

		' Bounds (in machine space)
		Dim minX As Double = Double.MaxValue, minY As Double = Double.MaxValue, minZ As Double = Double.MaxValue
		Dim maxX As Double = Double.MinValue, maxY As Double = Double.MinValue, maxZ As Double = Double.MinValue

		_LineCount = gcodeLines.Count

		For lineIdx = 0 To gcodeLines.Count - 1
			Dim rawLine = gcodeLines(lineIdx).Trim().ToUpper()

			' Skip empty lines
			If String.IsNullOrWhiteSpace(rawLine) Then
				Continue For
			End If

			' Skip pure comment lines
			If rawLine.StartsWith("(") OrElse rawLine.StartsWith(";") OrElse rawLine.StartsWith("%") Then
				' A comment after cutting has begun starts a new operation.
				If _CutSegments.Count > 0 Then opIndex += 1
				Continue For
			End If

			Dim tokens = SplitTokens(rawLine)

			If tokens.Length = 0 Then Continue For

			' Parse tokens for this line
			Dim lineMode As String = ""
			Dim arcI As Double = 0, arcJ As Double = 0, arcR As Double = Double.NaN
			Dim hasI As Boolean = False, hasJ As Boolean = False, hasR As Boolean = False
			Dim hasP As Boolean = False
			Dim pVal As Double = 0

			prevX = posX
			prevY = posY
			prevZ = posZ

			For Each tok In tokens
				' G-codes: G0,G1,G2,G3,... (sets modal mode)
				If tok.StartsWith("G") AndAlso tok.Length >= 2 Then
					Dim gStr = tok.Substring(1)
					Dim gNum As Integer = -1
					If Integer.TryParse(gStr, NumberStyles.None, CultureInfo.InvariantCulture, gNum) Then
						Select Case gNum
							Case 0 : lineMode = "G0"
							Case 1 : lineMode = "G1"
							Case 2 : lineMode = "G2"
							Case 3 : lineMode = "G3"
							Case 4 : hasP = True
							Case 20 : scaleToMm = 25.4 : sawInchesCommand = True : _UnitsDeclared = True   ' inches
							Case 21 : scaleToMm = 1.0 : _UnitsDeclared = True
							Case 90 : isAbsolute = True
							Case 91 : isAbsolute = False
								' Non-motion G codes don't touch lineMode; unknown G codes are ignored
						End Select
					End If
				ElseIf tok.StartsWith("X") AndAlso tok.Length > 1 Then
					Dim val As Double
					If Double.TryParse(tok.Substring(1), NumberStyles.Any, CultureInfo.InvariantCulture, val) Then
						val *= scaleToMm
						If isAbsolute Then posX = val Else posX += val
					End If
				ElseIf tok.StartsWith("Y") AndAlso tok.Length > 1 Then
					Dim val As Double
					If Double.TryParse(tok.Substring(1), NumberStyles.Any, CultureInfo.InvariantCulture, val) Then
						val *= scaleToMm
						If isAbsolute Then posY = val Else posY += val
					End If
				ElseIf tok.StartsWith("Z") AndAlso tok.Length > 1 Then
					Dim val As Double
					If Double.TryParse(tok.Substring(1), NumberStyles.Any, CultureInfo.InvariantCulture, val) Then
						val *= scaleToMm
						If isAbsolute Then posZ = val Else posZ += val
					End If
				ElseIf tok.StartsWith("I") AndAlso tok.Length > 1 Then
					Dim val As Double
					If Double.TryParse(tok.Substring(1), NumberStyles.Any, CultureInfo.InvariantCulture, val) Then
						arcI = val * scaleToMm
						hasI = True
					End If
				ElseIf tok.StartsWith("J") AndAlso tok.Length > 1 Then
					Dim val As Double
					If Double.TryParse(tok.Substring(1), NumberStyles.Any, CultureInfo.InvariantCulture, val) Then
						arcJ = val * scaleToMm
						hasJ = True
					End If
				ElseIf tok.StartsWith("R") AndAlso tok.Length > 1 Then
					Dim val As Double
					If Double.TryParse(tok.Substring(1), NumberStyles.Any, CultureInfo.InvariantCulture, val) Then
						arcR = val * scaleToMm
						hasR = True
					End If
				ElseIf tok.StartsWith("T") AndAlso tok.Length > 1 Then
					' Tool number: T comes before M6 (tool change)
					Dim val As Integer
					If Integer.TryParse(tok.Substring(1), NumberStyles.None, CultureInfo.InvariantCulture, val) Then
						currentToolNum = val
						If Not _ToolNumbers.Contains(val) Then _ToolNumbers.Add(val)
						_ToolChangeMap.Add(New KeyValuePair(Of Integer, Integer)(lineIdx, val))
					End If
				ElseIf tok.StartsWith("S") AndAlso tok.Length > 1 Then
					Dim val As Double
					If Double.TryParse(tok.Substring(1), NumberStyles.Any, CultureInfo.InvariantCulture, val) Then
						currentS = val
					End If
				ElseIf tok.StartsWith("F") AndAlso tok.Length > 1 Then
					Dim val As Double
					If Double.TryParse(tok.Substring(1), NumberStyles.Any, CultureInfo.InvariantCulture, val) Then
						currentF = val * scaleToMm ' g20/g21 switching
					End If
				ElseIf tok.StartsWith("P") AndAlso tok.Length > 1 Then
					' Dwell (G4) in seconds. No geometry effect, folded into the time estimate.
					Dim val As Double
					If Double.TryParse(tok.Substring(1), NumberStyles.Any, CultureInfo.InvariantCulture, val) Then
						pVal = val
					End If
				End If
			Next

			If lineMode <> "" Then modalMotion = lineMode
			If modalMotion = "" Then
				' No motion this line. Still record elapsed time for a dwell.
				If hasP AndAlso pVal > 0 Then
					cumClock += pVal
					cumSec(lineIdx) = cumClock
				End If
				prevX = posX
				prevY = posY
				prevZ = posZ
				Continue For
			End If

			' The units mode in effect at the first motion decides whether the file is imperial.
			Dim moved = (posX <> prevX OrElse posY <> prevY OrElse posZ <> prevZ)
			If Not sawMotion AndAlso (moved OrElse
				(modalMotion = "G2" OrElse modalMotion = "G3") AndAlso (hasI OrElse hasJ OrElse hasR)) Then
				sawMotion = True
				_DetectedImperial = scaleToMm > 1
			End If

			' Compute target position
			Dim tgtX = posX, tgtY = posY, tgtZ = posZ

			' Path length of this move, and whether it runs at the rapid rate.
			Dim segLen As Double = 0
			Dim isRapidMove As Boolean = False

			' Dispatch on modal motion mode.
			Select Case modalMotion
				Case "G0"  ' Rapid
					If moved Then
						AddSegment(New Point3D(prevX, prevY, prevZ),
								   New Point3D(tgtX, tgtY, tgtZ),
								   True,
								   tgtZ, lineIdx, currentToolNum, currentS, currentF, opIndex)
						segLen = Dist3D(prevX, prevY, prevZ, tgtX, tgtY, tgtZ)
						isRapidMove = True
					End If

				Case "G1"  ' Linear cut
					If moved Then
						AddSegment(New Point3D(prevX, prevY, prevZ),
								   New Point3D(tgtX, tgtY, tgtZ),
								   False, tgtZ, lineIdx, currentToolNum, currentS, currentF, opIndex)
						segLen = Dist3D(prevX, prevY, prevZ, tgtX, tgtY, tgtZ)
					End If

				Case "G2", "G3"  ' Circular arc
					BuildArcSegments(prevX, prevY, prevZ, tgtX, tgtY, tgtZ,
									 arcI, arcJ, arcR, hasI, hasJ, hasR,
									 modalMotion = "G2",
									 lineIdx, currentToolNum, currentS, currentF,
									 minX, minY, minZ, maxX, maxY, maxZ, opIndex, segLen)

			End Select

			' Fold this move's distance into the estimated machine time at the rapid rate
			' for G0, otherwise at the modal feed (or a default cut feed when none is set).
			If segLen > 0 Then
				Dim rate As Double
				If isRapidMove Then
					rate = RapidRateMmMin
				ElseIf currentF > 0 Then
					rate = currentF
				Else
					rate = DEFAULT_CUT_FEED_MMMIN
				End If
				If rate > 0 Then cumClock += (segLen / rate) * 60.0
			End If
			' G4 dwell: P seconds
			If hasP AndAlso pVal > 0 Then cumClock += pVal


			cumSec(lineIdx) = cumClock

			' Update bounds
			UpdateBounds(tgtX, tgtY, tgtZ, minX, minY, minZ, maxX, maxY, maxZ)

			' Move position forward
			prevX = tgtX : prevY = tgtY : prevZ = tgtZ
		Next

		' Enforce a monotonic non-decreasing cumulative-time curve so the binary search
		' in LineAtSeconds / EstimatedSecondsAtLine is always valid.
		For k = 1 To cumSec.Length - 1
			If cumSec(k) < cumSec(k - 1) Then cumSec(k) = cumSec(k - 1)
		Next
		_CumulativeSeconds = cumSec
		_TotalEstimatedSeconds = If(cumSec.Length > 0, cumSec(cumSec.Length - 1), 0.0)

		' If no motion line set the imperial flag, fall back to whether a G20 was seen.
		If Not sawMotion Then _DetectedImperial = sawInchesCommand

		' Set bounds
		If minX = Double.MaxValue Then
			_BoundsMin = New Point3D(0, 0, 0)
			_BoundsMax = New Point3D(100, 100, 10)
		Else
			_BoundsMin = New Point3D(minX, minY, minZ)
			_BoundsMax = New Point3D(maxX, maxY, maxZ)
		End If

		If _MinZ = Double.MaxValue Then _MinZ = 0
		If _MaxZ = Double.MinValue Then _MaxZ = 0
		If _MinS = Double.MaxValue Then _MinS = 0
		If _MaxS = Double.MinValue Then _MaxS = 0
		If _ToolNumbers.Count = 0 Then
			If _CutSegments.Count > 0 OrElse _RapidSegments.Count > 0 Then _ToolNumbers.Add(0)
		End If
		If _ToolChangeMap.Count = 0 Then _ToolChangeMap.Add(New KeyValuePair(Of Integer, Integer)(0, If(_ToolNumbers.Count > 0, _ToolNumbers(0), 0)))

		If _CutSegments.Count > 100000 Then
			' Merge collinear, contiguous move chains into single segments.
			DecimateCutSegments()
		End If
	End Sub

	''' <summary>
	''' Merge collinear consecutive cut segments and drop zero-length segments, keeping
	''' CutSegmentLineMap in sync. This reduces the segment count drastically on files
	''' with many short collinear moves and reduces GPU geometry build time.
	''' </summary>
	Private Sub DecimateCutSegments()
		Dim segs = _CutSegments
		Dim lineMap = _CutSegmentLineMap
		Dim newSegs = New List(Of LineSegment3D)(segs.Count \ 2)
		Dim newLineMap = New List(Of Integer)(segs.Count \ 2)

		Dim i As Integer = 0
		While i < segs.Count
			Dim seg = segs(i)
			Dim startLine As Integer = lineMap(i)

			Dim segDx As Double = seg.P2.X - seg.P1.X
			Dim segDy As Double = seg.P2.Y - seg.P1.Y
			Dim segDz As Double = seg.P2.Z - seg.P1.Z
			Dim segLenSq = segDx * segDx + segDy * segDy + segDz * segDz

			' Drop degenerate (near-zero-length) segments.
			If segLenSq < 0.0001 Then
				i += 1
				Continue While
			End If

			' Accumulate collinear chain into one long segment.
			Dim mergeToX = seg.P2.X
			Dim mergeToY = seg.P2.Y
			Dim mergeToZ = seg.P2.Z

			' Unit direction of the first segment.
			Dim dx0 = segDx, dy0 = segDy, dz0 = segDz
			Dim segLen0 = Math.Sqrt(segLenSq)
			dx0 /= segLen0 : dy0 /= segLen0 : dz0 /= segLen0

			Dim accLen = segLen0
			Dim j As Integer = i + 1
			While j < segs.Count
				Dim nextSeg = segs(j)
				' Must be same operation, same tool, same S-value, contiguous.
				If nextSeg.ToolNumber <> seg.ToolNumber OrElse
				   nextSeg.SValue <> seg.SValue OrElse
				   nextSeg.OpIndex <> seg.OpIndex OrElse
				   Math.Abs(nextSeg.P1.X - mergeToX) > 0.001 OrElse
				   Math.Abs(nextSeg.P1.Y - mergeToY) > 0.001 OrElse
				   Math.Abs(nextSeg.P1.Z - mergeToZ) > 0.001 Then Exit While

				Dim nextDx As Double = nextSeg.P2.X - nextSeg.P1.X
				Dim nextDy As Double = nextSeg.P2.Y - nextSeg.P1.Y
				Dim nextDz As Double = nextSeg.P2.Z - nextSeg.P1.Z
				Dim nextLen = Math.Sqrt(nextDx * nextDx + nextDy * nextDy + nextDz * nextDz)

				' Skip degenerate segment.
				If nextLen < 0.0001 Then
					j += 1
					Continue While
				End If

				' Check collinearity: dot product of next direction with current unit direction.
				Dim dot = (dx0 * nextDx + dy0 * nextDy + dz0 * nextDz) / nextLen

				' If not sufficiently collinear, or the path has grown too long,
				' stop accumulating. A tolerance of about 1 degree keeps high visual accuracy.
				If dot < 0.9998 OrElse accLen + nextLen > 50.0 Then
					Exit While
				End If

				mergeToX = nextSeg.P2.X
				mergeToY = nextSeg.P2.Y
				mergeToZ = nextSeg.P2.Z
				accLen += nextLen
				j += 1
			End While

			' Emit the merged segment.
			Dim merged As New LineSegment3D()
			merged.P1 = seg.P1
			merged.P2 = New Point3D(mergeToX, mergeToY, mergeToZ)
			merged.IsRapid = False
			merged.ZDepth = seg.ZDepth
			merged.ToolNumber = seg.ToolNumber
			merged.SValue = seg.SValue
			merged.OpIndex = seg.OpIndex
			merged.FeedRate = seg.FeedRate
			newSegs.Add(merged)
			newLineMap.Add(startLine)
			i = j
		End While

		_CutSegments = newSegs
		_CutSegmentLineMap = newLineMap
	End Sub

	Private Sub AddSegment(ByVal p1 As Point3D, ByVal p2 As Point3D, ByVal isRapid As Boolean, ByVal zDepth As Double, ByVal lineIdx As Integer, ByVal toolNum As Integer, ByVal sVal As Double, ByVal fVal As Double, Optional ByVal opIndex As Integer = 0)
		Dim seg As New LineSegment3D()
		seg.P1 = p1
		seg.P2 = p2
		seg.IsRapid = isRapid
		seg.ZDepth = zDepth
		seg.ToolNumber = toolNum
		seg.SValue = sVal
		seg.OpIndex = opIndex
		seg.FeedRate = fVal

		If isRapid Then
			_RapidSegments.Add(seg)
			_RapidSegmentLineMap.Add(lineIdx)
		Else
			_CutSegments.Add(seg)
			_CutSegmentLineMap.Add(lineIdx)
			' Track depth range for cutting moves only
			If zDepth < _MinZ Then _MinZ = zDepth
			If zDepth > _MaxZ Then _MaxZ = zDepth
			' Track laser S-value
			If sVal > 0 Then
				If sVal < _MinS Then _MinS = sVal
				If sVal > _MaxS Then _MaxS = sVal
			End If
		End If
	End Sub


	Private Shared Function Dist3D(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double) As Double
		Dim dx = x2 - x1, dy = y2 - y1, dz = z2 - z1
		Return Math.Sqrt(dx * dx + dy * dy + dz * dz)
	End Function

	''' <summary>
	''' Build tessellated arc segments along a G2/G3 move.
	''' </summary>
	Private Sub BuildArcSegments(ByVal startX As Double, ByVal startY As Double, ByVal startZ As Double, ByVal endX As Double, ByVal endY As Double, ByVal endZ As Double, ByVal iOff As Double, ByVal jOff As Double, ByVal rVal As Double, ByVal haveI As Boolean, ByVal haveJ As Boolean, ByVal haveR As Boolean, ByVal isCW As Boolean, ByVal lineIdx As Integer, ByVal toolNum As Integer, ByVal sVal As Double, ByVal fVal As Double, ByRef bMinX As Double, ByRef bMinY As Double, ByRef bMinZ As Double, ByRef bMaxX As Double, ByRef bMaxY As Double, ByRef bMaxZ As Double, Optional ByVal opIndex As Integer = 0, Optional ByRef pathLenOut As Double = 0)
		' Compute arc center
		Dim centerX As Double, centerY As Double, arcR As Double
		Dim success As Boolean = True

		If haveI OrElse haveJ Then
			' I/J center offsets (relative to start)
			centerX = startX + iOff
			centerY = startY + jOff
			arcR = Math.Sqrt(iOff * iOff + jOff * jOff)
		ElseIf haveR Then
			' R-format
			Dim chordX = endX - startX
			Dim chordY = endY - startY
			Dim chordLen = Math.Sqrt(chordX * chordX + chordY * chordY)

			If chordLen <= 0 Then
				success = False
			End If
			Dim absR = Math.Abs(rVal)
			' Reject if R < chordLen/2 (strictly short)
			If success AndAlso absR < chordLen / 2 - 0.000001 Then
				success = False
			End If

			If success Then
				Dim midX = (startX + endX) / 2
				Dim midY = (startY + endY) / 2
				' Height of sagitta
				Dim h = Math.Sqrt(Math.Max(0, absR * absR - chordLen * chordLen / 4))
				' The perpendicular direction: rotate chord direction by 90 CCW
				Dim perpX = -chordY / chordLen
				Dim perpY = chordX / chordLen
				' Flip for CW; a negative R takes the arc over 180 degrees (other side)
				Dim sign = If(isCW Xor rVal < 0, -1.0, +1.0)

				centerX = midX + perpX * (sign * h)
				centerY = midY + perpY * (sign * h)
				arcR = absR
			Else
				centerX = 0 : centerY = 0 : arcR = 0
			End If
		Else
			success = False
			centerX = 0 : centerY = 0 : arcR = 0
		End If

		If Not success OrElse Double.IsNaN(arcR) OrElse Double.IsInfinity(arcR) OrElse arcR <= 0.000001 Then
			' Degenerate: return a single segment from start to end
			If startX <> endX OrElse startY <> endY OrElse startZ <> endZ Then
				AddSegment(New Point3D(startX, startY, startZ),
						   New Point3D(endX, endY, endZ),
						   False, endZ, lineIdx, toolNum, sVal, fVal, opIndex)
				pathLenOut = Dist3D(startX, startY, startZ, endX, endY, endZ)
			End If
			Return
		End If

		' Compute angle range
		Dim startAngle = Math.Atan2(startY - centerY, startX - centerX)
		Dim endAngle = Math.Atan2(endY - centerY, endX - centerX)
		Dim theta = endAngle - startAngle

		' Normalize arc extent per direction.
		' A full circle (G2 X... Y...) has start==end in X/Y and gets the full
		' sweep; otherwise start and end land at different angles.
		If (Math.Abs(startX - endX) < 0.0001 AndAlso Math.Abs(startY - endY) < 0.0001) AndAlso
		   (haveI OrElse haveJ OrElse haveR) Then
			theta = If(isCW, -2 * Math.PI, 2 * Math.PI)
		ElseIf isCW Then
			' Clockwise: theta should decrease (go negative)
			If theta >= 0 Then theta -= 2 * Math.PI
		Else
			' Counter-clockwise: theta should increase (go positive)
			If theta <= 0 Then theta += 2 * Math.PI
		End If

		' Arc length along path
		Dim arcLen = Math.Abs(theta * arcR)

		' Number of segments: one per arcSegmentLength of arc length, at least four.
		' Larger radii = more segments for accurate display.
		Dim numSegs As Integer = Math.Max(4, CInt(Math.Ceiling(arcLen / _arcSegmentLength)))

		' Z may vary linearly along the arc
		Dim zStep = (endZ - startZ)

		' Total path length for time estimation.
		pathLenOut = Math.Sqrt(arcLen * arcLen + zStep * zStep)

		' Generate chord segments
		Dim prevP As New Point3D(startX, startY, startZ)

		For i = 1 To numSegs
			Dim t = i / numSegs
			Dim ang = startAngle + theta * t
			Dim px = centerX + arcR * Math.Cos(ang)
			Dim py = centerY + arcR * Math.Sin(ang)
			Dim pz = startZ + zStep * t
			Dim curP = New Point3D(px, py, pz)

			AddSegment(prevP, curP, False, pz, lineIdx, toolNum, sVal, fVal, opIndex)
			UpdateBounds(px, py, pz, bMinX, bMinY, bMinZ, bMaxX, bMaxY, bMaxZ)

			prevP = curP
		Next

	End Sub

	Private Sub UpdateBounds(ByVal x As Double, ByVal y As Double, ByVal z As Double,
							 ByRef minX As Double, ByRef minY As Double, ByRef minZ As Double,
							 ByRef maxX As Double, ByRef maxY As Double, ByRef maxZ As Double)
		If x < minX Then minX = x
		If y < minY Then minY = y
		If z < minZ Then minZ = z
		If x > maxX Then maxX = x
		If y > maxY Then maxY = y
		If z > maxZ Then maxZ = z
	End Sub

	Public Function GetDepthColor(ByVal z As Double) As Color
		If _MaxZ <= _MinZ Then Return Colors.LimeGreen

		Dim t = (z - _MinZ) / (_MaxZ - _MinZ)
		t = Math.Max(0, Math.Min(1, t))

		' Color gradient: deep = blue, shallow = red
		If t < 0.25 Then
			Dim u = t / 0.25
			Return Color.FromRgb(0, CByte(u * 255), 255) ' blue -> cyan
		ElseIf t < 0.5 Then
			Dim u = (t - 0.25) / 0.25
			Return Color.FromRgb(0, 255, CByte(255 * (1 - u))) ' cyan -> green
		ElseIf t < 0.75 Then
			Dim u = (t - 0.5) / 0.25
			Return Color.FromRgb(CByte(255 * u), 255, 0) ' green -> yellow
		Else
			Dim u = (t - 0.75) / 0.25
			Return Color.FromRgb(255, CByte(255 * (1 - u)), 0) ' yellow -> red
		End If
	End Function

	''' <summary>
	''' Map an S-value to a heat/power color: pale yellow at low power,
	''' through orange, to deep red at full power.
	''' </summary>
	Public Function GetSColor(ByVal s As Double) As Color
		If _MaxS <= _MinS Then Return Color.FromRgb(220, 80, 40)

		Dim t = (s - _MinS) / (_MaxS - _MinS)
		t = Math.Max(0, Math.Min(1, t))

		If t < 0.5 Then
			Dim u = t / 0.5
			Return Color.FromRgb(255, CByte(255 - u * 115), CByte(180 - u * 180)) ' pale yellow -> orange
		Else
			Dim u = (t - 0.5) / 0.5
			Return Color.FromRgb(CByte(255 - u * 75), CByte(140 - u * 140), 0) ' orange -> deep red
		End If

	End Function

	''' <summary>
	''' Image-engraving variant of <see cref="GetSColor(Double)"/>: a sepia gradient,
	''' low power = light tan, full power = dark brown,
	''' so engraved photos render as a sepia image.
	''' </summary>
	Public Function GetEngraveColor(ByVal s As Double) As Color
		' Engraving S actually varies, so use the observed per-job range. With no
		' observed range, use the darkest shade.
		If _MaxS <= _MinS Then Return Color.FromRgb(45, 25, 15)

		' t = 0 at lowest power, 1 at max
		Dim t = (s - _MinS) / (_MaxS - _MinS)
		t = Math.Max(0, Math.Min(1, t))

		' Sepia gradient: low S = light, high S = dark
		Dim r As Byte = CByte(200 + -155 * t)
		Dim g As Byte = CByte(170 + -145 * t)
		Dim b As Byte = CByte(130 + -115 * t)
		Return Color.FromRgb(r, g, b)
	End Function

	Private Shared Function SplitTokens(ByVal line As String) As String()
		Dim semiIndex = line.IndexOf(";"c)
		If semiIndex >= 0 Then line = line.Substring(0, semiIndex)

		' Strip inline comments in parentheses
		Dim parenIdx = line.IndexOf("("c)
		If parenIdx >= 0 Then line = line.Substring(0, parenIdx)

		line = line.Trim()
		If String.IsNullOrEmpty(line) Then Return Array.Empty(Of String)()

		Dim sb As New System.Text.StringBuilder(line.Length + 20)
		For i = 0 To line.Length - 1
			Dim c = line(i)
			If i > 0 AndAlso Char.IsLetter(c) AndAlso Not Char.IsWhiteSpace(line(i - 1)) Then
				sb.Append(" "c)
			End If
			sb.Append(c)
		Next

		Return sb.ToString().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
	End Function

	''' <summary>
	''' Find the end position of the last segment belonging to a specific G-code line.
	''' Returns (0,0,0) if no segment matches.
	''' Uses binary search O(log n) over the segment-line maps for performance.
	''' </summary>
	Public Function GetPositionAtLine(ByVal lineIndex As Integer) As Point3D
		Dim bestLine As Integer = -1
		Dim bestPos As New Point3D(0, 0, 0)

		' Binary search: find last cut segment with LineIdx <= lineIndex
		If _CutSegments.Count > 0 AndAlso _CutSegmentLineMap.Count > 0 Then
			Dim lo = 0, hi = _CutSegmentLineMap.Count - 1, bestIdx = -1
			While lo <= hi
				Dim mid = (lo + hi) \ 2
				If _CutSegmentLineMap(mid) <= lineIndex Then
					bestIdx = mid
					lo = mid + 1
				Else
					hi = mid - 1
				End If
			End While
			If bestIdx >= 0 AndAlso _CutSegmentLineMap(bestIdx) > bestLine Then
				bestLine = _CutSegmentLineMap(bestIdx)
				bestPos = _CutSegments(bestIdx).P2
			End If
		End If

		' Binary search: find last rapid segment with LineIdx <= lineIndex
		If _RapidSegments.Count > 0 AndAlso _RapidSegmentLineMap.Count > 0 Then
			Dim lo = 0, hi = _RapidSegmentLineMap.Count - 1, bestIdx = -1
			While lo <= hi
				Dim mid = (lo + hi) \ 2
				If _RapidSegmentLineMap(mid) <= lineIndex Then
					bestIdx = mid
					lo = mid + 1
				Else
					hi = mid - 1
				End If
			End While
			If bestIdx >= 0 AndAlso _RapidSegmentLineMap(bestIdx) > bestLine Then
				bestLine = _RapidSegmentLineMap(bestIdx)
				bestPos = _RapidSegments(bestIdx).P2
			End If
		End If

		Return bestPos
	End Function

	''' <summary>
	''' Return the active T (tool number) at a given G-code line index.
	''' </summary>
	Public Function GetToolAtLine(ByVal lineIndex As Integer) As Integer
		If _ToolChangeMap.Count = 0 Then Return 0
		Dim lo = 0 : Dim hi = _ToolChangeMap.Count - 1
		Dim best = _ToolChangeMap(0).Value
		While lo <= hi
			Dim mid = (lo + hi) \ 2
			If _ToolChangeMap(mid).Key <= lineIndex Then
				best = _ToolChangeMap(mid).Value : lo = mid + 1
			Else
				hi = mid - 1
			End If
		End While
		Return best
	End Function

End Class
