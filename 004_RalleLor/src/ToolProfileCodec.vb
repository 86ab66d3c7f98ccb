' Converts an authored tool profile, written as "r:y;r:y" pairs, into a radius-over-height
' envelope and then into a compact header token, and reverses that for cutter setup. Encoding runs
' ParseProfilePoints, ComputeEnvelope, then EncodeToken, which samples the envelope through
' EnvelopeRadiusAt; EncodeHeaderToken appends "M" and the height. Decoding runs
' TryDecodeHeaderToken, which splits at the marker and calls DecodeToken, and BuildInverseTable
' turns the decoded radii into head positions. Each sample is quantised to one of 32 levels, so
' decoded radii are only approximate.
Imports System.Globalization
Imports System.Text

''' <summary>
''' Codec for the tool profile header token. The token holds evenly spaced
''' samples of a monotonic tool profile from the profile origin to the
''' maximum external radius, followed by "M&lt;totalHeight&gt;".
''' </summary>
Public Module ToolProfileCodec

    ''' <summary>
    ''' The 32 characters map to levels 0 to 31 and contain no "M", so the first M in a header
    ''' always ends the samples.
    ''' </summary>
    Public Const TokenAlphabet As String = "0123456789ABCDEFGHJKLNPQRSTVWXYZ"
    Public Const TokenSampleCount As Integer = 12
    Private ReadOnly IC As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>
    ''' Entries are split on ";" and each must be exactly "r:y"; anything else is dropped without
    ''' error. Radii become absolute values, and empty input yields an empty list.
    ''' </summary>
    Public Function ParseProfilePoints(spec As String) As List(Of PointF)
        Dim pts As New List(Of PointF)
        If String.IsNullOrWhiteSpace(spec) Then Return pts
        For Each part In spec.Split(";"c)
            Dim kv = part.Split(":"c)
            If kv.Length = 2 Then
                Dim r As Single, y As Single
                If Single.TryParse(kv(0).Trim(), NumberStyles.Any, IC, r) AndAlso
                   Single.TryParse(kv(1).Trim(), NumberStyles.Any, IC, y) Then
                    pts.Add(New PointF(Math.Abs(r), y))
                End If
            End If
        Next
        Return pts
    End Function

    Public Function FormatProfilePoints(points As IEnumerable(Of PointF)) As String
        If points Is Nothing Then Return ""
        Dim parts As New List(Of String)
        For Each p In points
            ' Values are rounded to three decimals, so a format-then-parse round trip can lose
            ' finer precision.
            parts.Add(Math.Abs(p.X).ToString("0.###", IC) & ":" & p.Y.ToString("0.###", IC))
        Next
        Return String.Join(";", parts)
    End Function

    ''' <summary>
    ''' Returns the monotonic outer envelope of a point set. The Y coordinate
    ''' is normalised to zero at the lowest authored point.
    ''' </summary>
    Public Function ComputeEnvelope(points As List(Of PointF)) As List(Of PointF)
        Dim result As New List(Of PointF)
        If points Is Nothing OrElse points.Count < 2 Then Return result

        ' The lowest Y is found first so that the shifted envelope starts at height zero.
        Dim minY As Single = Single.MaxValue
        For Each p In points
            If p.Y < minY Then minY = p.Y
        Next

        Dim normalized As New List(Of PointF)
        For Each p In points
            normalized.Add(New PointF(Math.Abs(p.X), p.Y - minY))
        Next

        ' Sorting by height lets the running maximum below make radius non-decreasing upward.
        normalized.Sort(Function(a, b) a.Y.CompareTo(b.Y))

        ' Running maximum radius: input (2,0),(1,5),(3,10) becomes (2,0),(2,5),(3,10), so narrower
        ' points above a wider one are hidden.
        Dim maxR As Single = 0
        For Each p In normalized
            If p.X > maxR Then maxR = p.X
            ' Heights within 0.0001 of the last kept entry merge into it. The radius is the
            ' running maximum, so the order among tied points does not change the result.
            If result.Count > 0 AndAlso
               Math.Abs(result(result.Count - 1).Y - p.Y) < 0.0001F Then
                result(result.Count - 1) = New PointF(maxR, p.Y)
            Else
                result.Add(New PointF(maxR, p.Y))
            End If
        Next

        ' A profile with no height or no radius gives an empty list, which every later step treats
        ' as invalid.
        If result.Count = 0 OrElse result(result.Count - 1).Y <= 0.0001F OrElse
           result(result.Count - 1).X <= 0.0001F Then
            result.Clear()
        End If
        Return result
    End Function

    Public Function EnvelopeMaxRadius(envelope As List(Of PointF)) As Single
        If envelope Is Nothing OrElse envelope.Count = 0 Then Return 0
        ' The last point holds the largest radius because the envelope is non-decreasing.
        Return envelope(envelope.Count - 1).X
    End Function

    Public Function EnvelopeHeight(envelope As List(Of PointF)) As Single
        If envelope Is Nothing OrElse envelope.Count = 0 Then Return 0
        Return envelope(envelope.Count - 1).Y
    End Function

    ''' <summary>
    ''' Interpolates linearly between the bracketing points and clamps outside the range. For
    ''' (2,0),(2,5),(3,10) at h=7.5 this gives 2+1*0.5=2.5.
    ''' </summary>
    Public Function EnvelopeRadiusAt(envelope As List(Of PointF), h As Double) As Double
        If envelope Is Nothing OrElse envelope.Count = 0 Then Return 0
        If h <= envelope(0).Y Then Return envelope(0).X
        For i = 1 To envelope.Count - 1
            If h <= envelope(i).Y Then
                Dim y0 As Double = envelope(i - 1).Y, y1 As Double = envelope(i).Y
                Dim r0 As Double = envelope(i - 1).X, r1 As Double = envelope(i).X
                ' Near-equal heights would divide by almost zero, so the upper radius is used
                ' instead.
                If y1 - y0 < 0.000001 Then Return r1
                Return r0 + (r1 - r0) * ((h - y0) / (y1 - y0))
            End If
        Next
        Return envelope(envelope.Count - 1).X
    End Function

    Public Function EncodeToken(envelope As List(Of PointF)) As String
        Dim maxR As Double = EnvelopeMaxRadius(envelope)
        Dim height As Double = EnvelopeHeight(envelope)
        If maxR <= 0 OrElse height <= 0 Then Return ""
        Dim sb As New StringBuilder(TokenSampleCount)
        For i = 0 To TokenSampleCount - 1
            ' The twelve samples fall at height*i/11, so the first sample is at 0 and the last at
            ' full height.
            Dim h = height * i / (TokenSampleCount - 1)
            ' The radius ratio is scaled to 0..31 and rounded by CInt. A radius of 2.5 with maxR 3
            ' gives 25.83, which becomes index 26, "T"; the last sample is always "Z".
            Dim idx = CInt(EnvelopeRadiusAt(envelope, h) / maxR * 31.0)
            If idx < 0 Then idx = 0
            If idx > 31 Then idx = 31
            sb.Append(TokenAlphabet(idx))
        Next
        Return sb.ToString()
    End Function

    Public Function EncodeHeaderToken(spec As String) As String
        Dim env = ComputeEnvelope(ParseProfilePoints(spec))
        Dim token = EncodeToken(env)
        If token.Length = 0 Then Return ""
        ' Height is written with at most two decimals, after the marker.
        Return token & "M" & EnvelopeHeight(env).ToString("0.##", IC)
    End Function

    Public Function TryDecodeHeaderToken(body As String, maxRadiusMm As Double,
                                         ByRef radii() As Double,
                                         ByRef cutLengthMm As Double) As Boolean
        ' The outputs are reset first so that any failed parse leaves radii Nothing and a length
        ' of 0.
        radii = Nothing
        cutLengthMm = 0
        If String.IsNullOrWhiteSpace(body) OrElse maxRadiusMm <= 0 Then Return False
        Dim text = body.Trim().ToUpperInvariant()
        Dim markerIndex = text.IndexOf("M"c)
        ' A missing marker (-1) or fewer than four sample characters before it fails, which
        ' matches IsTokenBody's minimum.
        If markerIndex < 4 Then Return False
        If Not Double.TryParse(text.Substring(markerIndex + 1), NumberStyles.Any, IC, cutLengthMm) Then Return False
        If cutLengthMm <= 0 Then Return False
        ' The token stores only ratios, so the absolute scale comes from the caller's maxRadiusMm.
        radii = DecodeToken(text.Substring(0, markerIndex), maxRadiusMm)
        Return radii IsNot Nothing
    End Function

    Public Function IsTokenBody(s As String) As Boolean
        If String.IsNullOrWhiteSpace(s) OrElse s.Length < 4 Then Return False
        Dim t = s.ToUpperInvariant()
        ' Matching is case-insensitive; any character outside the alphabet rejects the body.
        For Each ch In t
            If TokenAlphabet.IndexOf(ch) < 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Decodes an outer radial profile token. Evenly spaced samples are then
    ''' made monotonic for the solid cutter conversion.
    ''' </summary>
    Public Function DecodeToken(tokenBody As String, maxRadiusMm As Double) As Double()
        If Not IsTokenBody(tokenBody) OrElse maxRadiusMm <= 0 Then Return Nothing
        Dim t = tokenBody.ToUpperInvariant()
        ' The sample count follows the body length rather than TokenSampleCount.
        Dim radii(t.Length - 1) As Double
        For i = 0 To t.Length - 1
            Dim idx = TokenAlphabet.IndexOf(t(i))
            radii(i) = maxRadiusMm * idx / 31.0
        Next
        ' Forward maximum pass, so hand-written tokens also give non-decreasing radii.
        For i = 1 To radii.Length - 1
            If radii(i) < radii(i - 1) Then radii(i) = radii(i - 1)
        Next
        Return radii
    End Function

    ''' <summary>
    ''' Inverse-sampling LUT for the cutter: table[j] = headPos where
    ''' radius(headPos) is about radius[j].
    ''' </summary>
    Public Function BuildInverseTable(radii() As Double,
                                      cutLengthMm As Double,
                                      Optional tableSize As Integer = 64) As Double()
        If radii Is Nothing OrElse radii.Length < 2 OrElse cutLengthMm <= 0 Then Return Nothing
        Dim maxRadius = radii(radii.Length - 1)
        If maxRadius <= 0 Then Return Nothing

        Dim table(tableSize - 1) As Double
        ' Samples are spaced evenly along the cut length: n radii span n-1 steps.
        Dim sampleSpacing = cutLengthMm / (radii.Length - 1)
        For j = 0 To tableSize - 1
            ' Each entry queries the radius at its bucket centre. For radii {0,1,2}, cut length 10
            ' and size 4, j=0 queries 0.25 and finds sample 1, giving head (0+0.25)*5=1.25.
            Dim rq = maxRadius * (j + 0.5) / tableSize
            Dim head = cutLengthMm
            For i = 0 To radii.Length - 1
                If radii(i) >= rq Then
                    If i = 0 Then
                        head = 0
                        Exit For
                    End If
                    Dim r0 = radii(i - 1), r1 = radii(i)
                    ' On a flat step, the head position at the start of that step is used.
                    If r1 - r0 < 0.000001 Then
                        head = (i - 1) * sampleSpacing
                    Else
                        head = (i - 1 + (rq - r0) / (r1 - r0)) * sampleSpacing
                    End If
                    Exit For
                End If
            Next
            table(j) = head
        Next
        Return table
    End Function
End Module
