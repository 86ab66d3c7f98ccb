' Simulates material removal for a toolpath preview on a 2D heightmap of the stock block, then
' turns the result into WPF 3D meshes. The constructor sizes a grid of square cells over the
' toolpath bounds plus a margin and fills it with the stock top height. ApplySegments lowers the
' cells under each cutting segment up to a chosen G-code line. When the line index only grows, it
' resumes from where the last call stopped, and it stamps pre-carved regions once the last mapped
' line is reached. BuildMeshes converts the grid into uncut stock, cut floors and step walls, and
' CreateModel wraps those meshes in materials derived from the stock colour. Between resets, grid
' heights only ever decrease, so the order of stamps does not change the result.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Public Class CutViewHeightmap

    ''' <summary>
    ''' Height of the remaining material surface at each cell, indexed (column, row) with column
    ''' along X and row along Y; every value starts at _stockTop and is only lowered afterwards.
    ''' </summary>
    Private _grid(,) As Double
    Private _cellSize As Double
    Private _gridW As Integer
    Private _gridH As Integer
    ''' <summary>
    ''' XY of the lower-left corner of cell (0,0); cell i spans from _originX + i*_cellSize for one
    ''' cell, and its centre sits at (i + 0.5) cells.
    ''' </summary>
    Private _originX As Double
    Private _originY As Double
    ''' <summary>
    ''' Top and bottom Z of the stock block: top is the untouched height, bottom is where the side
    ''' skirts and the base quad of the mesh end.
    ''' </summary>
    Private _stockTop As Double
    Private _stockBottom As Double
    ''' <summary>
    ''' Default tool shape, used for every segment when no per-tool profiles are set and for tool
    ''' numbers missing from them.
    ''' </summary>
    Private _endmillRadius As Double
    Private _stockColor As Color
    Private _toolType As CutToolType
    Private _vBitAngle As Double

    ' Per-tool cut profile lookup: tool number -> ToolCutProfile
    Private _ToolProfiles As Dictionary(Of Integer, ToolCutProfile)

    ' Pre-carved stock regions to stamp after main grid replay
    Private _PreCarvedRegions As List(Of PreCarvedRegion)

    Public Property ToolProfiles As Dictionary(Of Integer, ToolCutProfile)
        Get
            Return _ToolProfiles
        End Get
        Set(value As Dictionary(Of Integer, ToolCutProfile))
            _ToolProfiles = value
        End Set
    End Property

    Public Property PreCarvedRegions As List(Of PreCarvedRegion)
        Get
            Return _PreCarvedRegions
        End Get
        Set(value As List(Of PreCarvedRegion))
            _PreCarvedRegions = value
        End Set
    End Property

    Public Property StockColor As Color
        Get
            Return _stockColor
        End Get
        Set(value As Color)
            _stockColor = value
        End Set
    End Property

    ''' <summary>
    ''' Sizes the grid from the toolpath XY bounds widened by margin on every side. Example: bounds
    ''' 0..200 by 0..100, margin 5, a 6 mm end mill and Medium resolution give a cell of 1.0. That
    ''' makes a 210 by 110 grid of 23,100 cells, well under the 1,210,000 budget.
    ''' </summary>
    Public Sub New(boundsMin As Point3D, boundsMax As Point3D, margin As Double, endmillDiam As Double, stockColor As Color, _
                   Optional toolType As CutToolType = CutToolType.Flat, Optional vBitAngle As Double = 90.0, Optional perToolProfiles As Dictionary(Of Integer, ToolCutProfile) = Nothing, _
                   Optional resolution As CutViewResolution = CutViewResolution.Medium, Optional customCellSize As Double = 0.0, _
                   Optional z0AtBed As Boolean = False, Optional stockThickness As Double = 0.0)
        _stockColor = stockColor
        _endmillRadius = endmillDiam / 2.0
        _toolType = toolType
        _vBitAngle = vBitAngle

        ' With Z zero at the bed, the stock runs from 0 up to its thickness; otherwise the top
        ' surface is Z 0 and the bottom sits half a unit below the lowest toolpath Z, leaving a
        ' base under the deepest cut.
        If z0AtBed AndAlso stockThickness > 0 Then
            _stockTop = stockThickness
            _stockBottom = 0.0
        Else
            _stockTop = 0.0
            _stockBottom = boundsMin.Z - 0.5
        End If
        ' Assigned before the diameter scan below, which reads the property.
        ToolProfiles = perToolProfiles

        _originX = boundsMin.X - margin
        _originY = boundsMin.Y - margin

        Dim totalW As Double = boundsMax.X - boundsMin.X + 2.0 * margin
        Dim totalH As Double = boundsMax.Y - boundsMin.Y + 2.0 * margin

        ' Cell size follows the smallest tool in play so the narrowest cutter still spans several
        ' cells; profile diameters of zero or less are ignored, and no profile can raise the value
        ' above endmillDiam.
        Dim minToolDia As Double = endmillDiam
        If ToolProfiles IsNot Nothing AndAlso ToolProfiles.Count > 0 Then
            For Each profile In ToolProfiles.Values
                If profile.Diameter > 0.0 AndAlso profile.Diameter < minToolDia Then
                    minToolDia = profile.Diameter
                End If
            Next
        End If

        Dim divisor As Double = GetResolutionDivisor(resolution)
        Dim cellBudget As Integer = GetResolutionCellBudget(resolution)

        ' Custom resolution with an explicit size uses it directly, floored at 0.02, while Custom
        ' without one divides the diameter by 10. Other resolutions divide the smallest diameter
        ' and floor the result at 0.05.
        If resolution = CutViewResolution.Custom AndAlso customCellSize > 0.0 Then
            _cellSize = Math.Max(0.02, customCellSize)
        Else
            _cellSize = minToolDia / divisor
            If _cellSize < 0.05 Then _cellSize = 0.05
        End If

        _gridW = CInt(Math.Ceiling(totalW / _cellSize))
        _gridH = CInt(Math.Ceiling(totalH / _cellSize))

        Dim totalCells As Double = CDbl(_gridW) * CDbl(_gridH)
        ' If the grid would exceed the resolution's cell budget, the cell size grows by the square
        ' root of the overshoot, so width times height lands near the budget. Example: Ultra with
        ' a 3 mm tool gives 0.3 cells, and a 1000 by 1000 area needs 3334 by 3334, about 11.1
        ' million cells. The factor is then about 1.667, the size becomes about 0.5 and the grid
        ' about 2000 by 2000.
        If totalCells > cellBudget Then
            Dim factor As Double = Math.Sqrt(totalCells / cellBudget)
            _cellSize *= factor
            _gridW = CInt(Math.Ceiling(totalW / _cellSize))
            _gridH = CInt(Math.Ceiling(totalH / _cellSize))
        End If

        ' At least two cells per axis, so the grid and the wall and skirt loops in BuildMeshes
        ' always have a first and a last cell.
        If _gridW < 2 Then _gridW = 2
        If _gridH < 2 Then _gridH = 2

        ReDim _grid(_gridW - 1, _gridH - 1)
        ResetGrid()
    End Sub

    ''' <summary>
    ''' Maps a resolution to how many cells span the smallest tool diameter; a higher level means
    ''' smaller cells, and unknown values are treated as Medium.
    ''' </summary>
    Private Shared Function GetResolutionDivisor(res As CutViewResolution) As Double
        Select Case res
            Case CutViewResolution.Low : Return 4.0
            Case CutViewResolution.Medium : Return 6.0
            Case CutViewResolution.High : Return 7.0
            Case CutViewResolution.Ultra : Return 10.0
            Case CutViewResolution.Custom : Return 10.0
            Case Else : Return 6.0
        End Select
    End Function

    ''' <summary>
    ''' Caps the total cell count per resolution, which bounds both the stamping work and the four
    ''' vertices per cell that BuildMeshes emits.
    ''' </summary>
    Private Shared Function GetResolutionCellBudget(res As CutViewResolution) As Integer
        Select Case res
            Case CutViewResolution.Low : Return 640000
            Case CutViewResolution.Medium : Return 1210000
            Case CutViewResolution.High : Return 1960000
            Case CutViewResolution.Ultra : Return 4000000
            Case CutViewResolution.Custom : Return 25000000
            Case Else : Return 1210000
        End Select
    End Function

    ''' <summary>
    ''' Restores every cell to the uncut stock top; this is the only path by which heights go back
    ''' up.
    ''' </summary>
    Private Sub ResetGrid()
        For i As Integer = 0 To _gridW - 1
            For j As Integer = 0 To _gridH - 1
                _grid(i, j) = _stockTop
            Next
        Next
    End Sub

    ''' <summary>
    ''' Progress of the incremental replay: the last segment index stamped, the line index it was
    ''' stamped up to, and whether pre-carved regions are already in the grid. -1 means nothing has
    ''' been applied yet.
    ''' </summary>
    Private _lastAppliedSegmentIndex As Integer = -1
    Private _lastUpToLineIndex As Integer = -1
    Private _preCarvedApplied As Boolean = False

    ''' <summary>
    ''' Brings the grid to the state after all non-rapid segments whose lineMap entry is at or below
    ''' upToLineIndex; lineMap(i) is read as the line of segments(i), so both lists must be aligned.
    ''' </summary>
    Public Sub ApplySegments(segments As List(Of GCodeGeometryBuilder.LineSegment3D), lineMap As List(Of Integer), upToLineIndex As Integer)
        Dim startIdx As Integer = 0

        ' Moving forward from an earlier call only needs the segments after the last one stamped,
        ' since stamps only lower cells. A smaller line index cannot undo removed material, so the
        ' grid is reset and replayed from the first segment.
        If upToLineIndex >= _lastUpToLineIndex AndAlso _lastAppliedSegmentIndex >= 0 Then
            startIdx = _lastAppliedSegmentIndex + 1
        Else
            ResetGrid()
            _lastAppliedSegmentIndex = -1
            _preCarvedApplied = False
        End If

        StampSegments(segments, lineMap, upToLineIndex, startIdx)

        _lastUpToLineIndex = upToLineIndex

        ' Pre-carved regions are stamped once, and only when the view reaches the last entry of
        ' lineMap or no line map is given; later calls in the same forward run skip them through
        ' _preCarvedApplied.
        If Not _preCarvedApplied AndAlso PreCarvedRegions IsNot Nothing AndAlso PreCarvedRegions.Count > 0 Then
            If lineMap Is Nothing OrElse lineMap.Count = 0 OrElse upToLineIndex >= lineMap(lineMap.Count - 1) Then
                ApplyPreCarvedRegions()
                _preCarvedApplied = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lowers the cells covered by each pre-carved region to the region's interpolated depth map. A
    ''' region is a rectangle in a frame whose Y axis is flipped against grid Y by CanvasH,
    ''' optionally rotated by AngleDeg about its pivot, and Z holds Cols by Rows sample depths.
    ''' </summary>
    Private Sub ApplyPreCarvedRegions()
        For Each region In PreCarvedRegions
            ' Regions with no depth data, fewer than two samples per axis or an empty rectangle
            ' are skipped, since interpolation needs a 2 by 2 sample block and a positive size to
            ' divide by.
            If region Is Nothing OrElse region.Z Is Nothing Then Continue For
            If region.Cols < 2 OrElse region.Rows < 2 Then Continue For
            If region.RectW <= 0.0 OrElse region.RectH <= 0.0 Then Continue For

            Dim angRad As Double = region.AngleDeg * Math.PI / 180.0
            Dim cosA As Double = Math.Cos(angRad)
            Dim sinA As Double = Math.Sin(angRad)

            ' Rotates the four rectangle corners about the pivot and flips their Y into grid space
            ' to get the axis-aligned box to scan; corners k 0..3 are (X,Y), (X+W,Y), (X+W,Y+H)
            ' and (X,Y+H).
            Dim minX As Double = Double.MaxValue
            Dim maxX As Double = Double.MinValue
            Dim minCy As Double = Double.MaxValue
            Dim maxCy As Double = Double.MinValue
            For k As Integer = 0 To 3
                Dim rx As Double = region.RectX + If(k = 1 OrElse k = 2, region.RectW, 0.0)
                Dim ry As Double = region.RectY + If(k >= 2, region.RectH, 0.0)
                If region.AngleDeg <> 0.0 Then
                    Dim rdx As Double = rx - region.PivotX
                    Dim rdy As Double = ry - region.PivotY
                    rx = region.PivotX + rdx * cosA - rdy * sinA
                    ry = region.PivotY + rdx * sinA + rdy * cosA
                End If
                Dim cx As Double = rx
                Dim cy As Double = region.CanvasH - ry
                If cx < minX Then minX = cx
                If cx > maxX Then maxX = cx
                If cy < minCy Then minCy = cy
                If cy > maxCy Then maxCy = cy
            Next

            ' The box becomes cell indices, rounded outward and clamped to the grid, so a region
            ' partly outside is only scanned where cells exist.
            Dim cMinX As Integer = Math.Max(0, CInt(Math.Floor((minX - _originX) / _cellSize)))
            Dim cMaxX As Integer = Math.Min(_gridW - 1, CInt(Math.Ceiling((maxX - _originX) / _cellSize)))
            Dim cMinY As Integer = Math.Max(0, CInt(Math.Floor((minCy - _originY) / _cellSize)))
            Dim cMaxY As Integer = Math.Min(_gridH - 1, CInt(Math.Ceiling((maxCy - _originY) / _cellSize)))

            For gi As Integer = cMinX To cMaxX
                Dim gridX As Double = _originX + (gi + 0.5) * _cellSize
                For gj As Integer = cMinY To cMaxY
                    ' Each cell centre is taken back into the region's own frame. Y is flipped by
                    ' CanvasH, then the point is rotated by the negative angle (the transpose of
                    ' the forward rotation above), so it can be tested against the unrotated
                    ' rectangle.
                    Dim gridCy As Double = _originY + (gj + 0.5) * _cellSize
                    Dim worldX As Double = gridX
                    Dim worldY As Double = region.CanvasH - gridCy

                    If region.AngleDeg <> 0.0 Then
                        Dim dx As Double = worldX - region.PivotX
                        Dim dy As Double = worldY - region.PivotY
                        worldX = region.PivotX + dx * cosA + dy * sinA
                        worldY = region.PivotY - dx * sinA + dy * cosA
                    End If

                    Dim lx As Double = worldX - region.RectX
                    Dim ly As Double = worldY - region.RectY
                    ' Cells inside the bounding box but outside the rotated rectangle are left
                    ' untouched.
                    If lx < 0.0 OrElse lx > region.RectW OrElse ly < 0.0 OrElse ly > region.RectH Then Continue For

                    ' The local position becomes fractional sample indices, with ny inverted so
                    ' row 0 matches the rectangle edge at RectY + RectH. Example: with Cols 11 and
                    ' lx a quarter of RectW, fx is 2.5, so c0 is 2 and tx is 0.5.
                    Dim nx As Double = lx / region.RectW
                    Dim ny As Double = 1.0 - ly / region.RectH
                    Dim fx As Double = nx * (region.Cols - 1)
                    Dim fy As Double = ny * (region.Rows - 1)
                    ' c0 and r0 stay in 0..Cols-2 and 0..Rows-2 so the +1 neighbours remain in
                    ' range; at the far edge fx equals Cols-1, c0 becomes Cols-2 and tx becomes 1.
                    Dim c0 As Integer = CInt(Math.Floor(fx))
                    If c0 > region.Cols - 2 Then c0 = region.Cols - 2
                    Dim r0 As Integer = CInt(Math.Floor(fy))
                    If r0 > region.Rows - 2 Then r0 = region.Rows - 2
                    If c0 < 0 Then c0 = 0
                    If r0 < 0 Then r0 = 0
                    Dim tx As Double = fx - c0
                    If tx < 0.0 Then tx = 0.0
                    If tx > 1.0 Then tx = 1.0
                    Dim ty As Double = fy - r0
                    If ty < 0.0 Then ty = 0.0
                    If ty > 1.0 Then ty = 1.0

                    ' Bilinear blend of the four surrounding samples: first along columns by tx,
                    ' then between the two rows by ty.
                    Dim z00 As Double = region.Z(c0, r0)
                    Dim z10 As Double = region.Z(c0 + 1, r0)
                    Dim z01 As Double = region.Z(c0, r0 + 1)
                    Dim z11 As Double = region.Z(c0 + 1, r0 + 1)
                    Dim carveZ As Double = (z00 * (1.0 - tx) + z10 * tx) * (1.0 - ty) + (z01 * (1.0 - tx) + z11 * tx) * ty

                    ' As with tool stamps, a region can only deepen a cell, never fill it back in.
                    If carveZ < _grid(gi, gj) Then
                        _grid(gi, gj) = carveZ
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Forces the next ApplySegments to reset the grid and replay from the first segment. The
    ''' forward path resumes by index into whatever list it is given, so call this before passing a
    ''' different segment list or changed profiles.
    ''' </summary>
    Public Sub InvalidateCache()
        _lastAppliedSegmentIndex = -1
        _lastUpToLineIndex = -1
        _preCarvedApplied = False
    End Sub

    ''' <summary>
    ''' Sweeps the tool along each qualifying segment from startIdx and lowers every cell under it
    ''' to the lowest point the tool shape reaches there. Tool geometry is recomputed only when the
    ''' tool number changes.
    ''' </summary>
    Private Sub StampSegments(segments As List(Of GCodeGeometryBuilder.LineSegment3D), lineMap As List(Of Integer), upToLineIndex As Integer, startIdx As Integer)
        Dim r As Double = _endmillRadius
        Dim r2 As Double = r * r
        ' The constructor gives no custom profile table, so its Custom type is cut as Flat.
        Dim toolType As CutToolType = If(_toolType = CutToolType.Custom, CutToolType.Flat, _toolType)
        Dim vBitHalfAngleRad As Double = _vBitAngle / 2.0 * Math.PI / 180.0
        ' Samples along a segment are 0.4 of a cell apart, so consecutive tool positions overlap.
        ' Example: a 10-unit move with 1.0 cells gives 25 steps and 26 samples, since k runs from
        ' 0 to nSteps inclusive.
        Dim stepMm As Double = _cellSize * 0.4

        Dim hasPerToolProfiles As Boolean = (ToolProfiles IsNot Nothing AndAlso ToolProfiles.Count > 0)
        ' -999 forces a profile lookup on the first cutting segment. The current* values describe
        ' the active tool: radius, shape, cone slope, taper-ball tip geometry, V-bit flat radius
        ' and the Custom height table.
        Dim currentTool As Integer = -999
        Dim currentR As Double = r
        Dim currentR2 As Double = r2
        Dim currentToolType As CutToolType = toolType
        Dim currentTanHalfAngle As Double = Math.Tan(vBitHalfAngleRad)
        Dim currentTaperR As Double = 0.0
        Dim currentTaperRv As Double = 0.0
        Dim currentTaperZo As Double = 0.0
        Dim currentFlatR As Double = 0.0  ' TipFlat*0.5, radius of the V-Bit flat zone
        Dim currentInvTable() As Double = Nothing

        For i As Integer = startIdx To segments.Count - 1
            ' Segments past the target line are skipped rather than ending the loop, so later
            ' entries mapped to earlier lines are still stamped; rapids remove no material.
            If lineMap(i) > upToLineIndex Then Continue For
            Dim seg = segments(i)
            If seg.IsRapid Then Continue For

            ' Recorded before stamping, so the next forward call resumes right after the last
            ' cutting segment reached; rapids and skipped segments do not advance it.
            _lastAppliedSegmentIndex = i

            If hasPerToolProfiles AndAlso seg.ToolNumber <> currentTool Then
                currentTool = seg.ToolNumber
                Dim prof As ToolCutProfile = Nothing
                If ToolProfiles.TryGetValue(seg.ToolNumber, prof) Then
                    currentR = prof.Diameter / 2.0
                    currentR2 = currentR * currentR
                    currentToolType = prof.ToolType
                    ' A taper ball with no tip radius is a plain cone, so it is cut as a V-bit.
                    If currentToolType = CutToolType.TaperBall AndAlso prof.TipRadius <= 0.0 Then
                        currentToolType = CutToolType.VBit
                    End If
                    currentInvTable = Nothing
                    ' A Custom profile needs a radius list of at least two points and a positive
                    ' cut length to build its radius-to-height table; without one it is cut as
                    ' Flat.
                    If currentToolType = CutToolType.Custom Then
                        If prof.ProfileRadii IsNot Nothing AndAlso prof.ProfileRadii.Length >= 2 AndAlso prof.ProfileCutLength > 0.0 Then
                            currentInvTable = ToolProfileCodec.BuildInverseTable(prof.ProfileRadii, prof.ProfileCutLength, 64)
                        End If
                        If currentInvTable Is Nothing Then currentToolType = CutToolType.Flat
                    End If
                    If currentToolType = CutToolType.VBit OrElse currentToolType = CutToolType.TaperBall Then
                        Dim halfAng As Double = prof.VBitAngle / 2.0 * Math.PI / 180.0
                        ' currentTanHalfAngle holds tan(half angle), the radius gained per unit of
                        ' height, so height above the tip is radius / currentTanHalfAngle. A 90-degree
                        ' bit gives 1.0 and a 60-degree bit about 0.577. Non-positive values are
                        ' replaced with 1.0 to avoid dividing by zero or inverting the cone.
                        currentTanHalfAngle = Math.Tan(halfAng)
                        If currentTanHalfAngle <= 0.0 Then currentTanHalfAngle = 1.0
                        ' A ball tip of radius Rv meets a cone of half angle a at radius
                        ' Rv*cos(a), at height Rv*(1 - sin(a)) above the tip. Example: a 60-degree
                        ' bit with Rv 1 gives 0.866 and 0.5.
                        If currentToolType = CutToolType.TaperBall Then
                            currentTaperRv = prof.TipRadius
                            currentTaperR = currentTaperRv * Math.Cos(halfAng)
                            currentTaperZo = currentTaperRv * (1.0 - Math.Sin(halfAng))
                        End If
                    End If
                    ' TipFlat is a width across the tip, so its half is the radius of the flat
                    ' area at the V-bit point.
                    If currentToolType = CutToolType.VBit Then
                        currentFlatR = prof.TipFlat * 0.5
                    Else
                        currentFlatR = 0.0
                    End If
                Else
                    ' Tool numbers missing from the table fall back to the constructor's default
                    ' tool.
                    currentR = r
                    currentR2 = r2
                    currentToolType = toolType
                    currentTanHalfAngle = Math.Tan(vBitHalfAngleRad)
                    currentFlatR = 0.0
                    currentInvTable = Nothing
                End If
            End If

            Dim dx As Double = seg.P2.X - seg.P1.X
            Dim dy As Double = seg.P2.Y - seg.P1.Y
            Dim dz As Double = seg.P2.Z - seg.P1.Z
            Dim lenXY As Double = Math.Sqrt(dx * dx + dy * dy)
            ' The step count uses only the XY length, so a pure plunge still gets one step and
            ' samples both ends; Z is interpolated along the same parameter t.
            Dim nSteps As Integer = Math.Max(1, CInt(Math.Ceiling(lenXY / stepMm)))

            For k As Integer = 0 To nSteps
                Dim t As Double = If(nSteps = 0, 0.0, k / nSteps)
                Dim cx As Double = seg.P1.X + dx * t
                Dim cy As Double = seg.P1.Y + dy * t
                Dim cz As Double = seg.P1.Z + dz * t

                ' Square footprint of the tool radius around the sample, in cell indices and
                ' clamped to the grid.
                Dim iMin As Integer = CInt(Math.Floor((cx - currentR - _originX) / _cellSize))
                Dim iMax As Integer = CInt(Math.Ceiling((cx + currentR - _originX) / _cellSize))
                Dim jMin As Integer = CInt(Math.Floor((cy - currentR - _originY) / _cellSize))
                Dim jMax As Integer = CInt(Math.Ceiling((cy + currentR - _originY) / _cellSize))

                If iMin < 0 Then iMin = 0
                If jMin < 0 Then jMin = 0
                If iMax >= _gridW Then iMax = _gridW - 1
                If jMax >= _gridH Then jMax = _gridH - 1

                ' The circle test for a V-bit is widened by half a cell diagonal (0.7071 cells),
                ' so cells whose centres fall just outside the nominal radius still get the cone
                ' height computed for their centre.
                Dim toolR As Double = currentR
                If currentToolType = CutToolType.VBit Then
                    Dim diagMargin As Double = _cellSize * 0.7071067811865476
                    toolR = currentR + diagMargin
                End If
                Dim toolR2 As Double = toolR * toolR

                For gi As Integer = iMin To iMax
                    Dim gx As Double = _originX + (gi + 0.5) * _cellSize
                    Dim gdx As Double = gx - cx
                    Dim gdx2 As Double = gdx * gdx
                    For gj As Integer = jMin To jMax
                        Dim gy As Double = _originY + (gj + 0.5) * _cellSize
                        Dim gdy As Double = gy - cy
                        Dim d2 As Double = gdx2 + gdy * gdy
                        ' Only cells whose centres lie inside the circle are cut.
                        If d2 > toolR2 Then Continue For

                        ' mat is the tool surface height above this cell; Flat tools fall through
                        ' every case and cut to the tip height cz across the whole circle.
                        Dim mat As Double = cz
                        Select Case currentToolType
                            Case CutToolType.Ballnose
                                ' A sphere of radius R whose lowest point is at cz reaches cz at d
                                ' 0 and cz + R at the rim. Example: R 3 and d 2 give cz + 3 -
                                ' 2.236, which is cz + 0.764.
                                mat = cz + currentR - Math.Sqrt(currentR2 - d2)
                            Case CutToolType.VBit
                                Dim ringR As Double = Math.Sqrt(d2)
                                ' Inside the flat the tool cuts at tip height, and outside it the
                                ' height rises along the cone from the flat's edge. Example: a
                                ' 90-degree bit with no flat at ring 2 gives cz + 2.
                                If ringR <= currentFlatR Then
                                    mat = cz
                                Else
                                    mat = cz + (ringR - currentFlatR) / currentTanHalfAngle
                                End If
                            Case CutToolType.TaperBall
                                Dim ringR As Double = Math.Sqrt(d2)
                                ' Inside the tangent ring the spherical tip applies, and outside
                                ' it the cone continues from the tangent point, so the two pieces
                                ' meet. Example: Rv 1 at 60 degrees and ring 0.866 give cz + 0.5
                                ' from either formula. Max keeps the root argument non-negative.
                                If ringR <= currentTaperR Then
                                    mat = cz + currentTaperRv - Math.Sqrt(Math.Max(0.0, currentTaperRv * currentTaperRv - d2))
                                Else
                                    mat = cz + currentTaperZo + (ringR - currentTaperR) / currentTanHalfAngle
                                End If
                            Case CutToolType.Custom
                                ' The radial fraction d/R, scaled to the table length, picks the
                                ' height offset added to the tip. At the rim d equals R, so the
                                ' index equals the length and clamps to the last entry.
                                Dim normIdx As Integer = CInt(Math.Floor(Math.Sqrt(d2) / currentR * currentInvTable.Length))
                                If normIdx >= currentInvTable.Length Then normIdx = currentInvTable.Length - 1
                                If normIdx < 0 Then normIdx = 0
                                mat = cz + currentInvTable(normIdx)
                        End Select

                        ' Keeps the lowest height seen, so overlapping samples and segments in any
                        ' order produce the same surface.
                        If mat < _grid(gi, gj) Then
                            _grid(gi, gj) = mat
                        End If
                    Next
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Emits one flat quad per cell at its height, so the surface is terraced at cell scale. Cells
    ''' below the stock top go into the floor mesh and the rest into the uncut mesh, while walls get
    ''' their own mesh; all three are returned ByRef for CreateModel.
    ''' </summary>
    Public Sub BuildMeshes(ByRef uncutMesh As MeshGeometry3D, ByRef cutFloorMesh As MeshGeometry3D, ByRef cutWallMesh As MeshGeometry3D)
        Dim uPos As New Point3DCollection, uNrm As New Vector3DCollection, uIdx As New Int32Collection
        Dim fPos As New Point3DCollection, fNrm As New Vector3DCollection, fIdx As New Int32Collection
        Dim fUV As New PointCollection
        Dim wPos As New Point3DCollection, wNrm As New Vector3DCollection, wIdx As New Int32Collection

        Dim upNormal As New Vector3D(0, 0, 1)
        ' A cell counts as cut only when it is more than 0.001 below the stock top, which keeps
        ' rounding noise out of the floor mesh.
        Dim margin As Double = _stockTop - 0.001
        Dim maxDepth As Double = 0.0
        For j As Integer = 0 To _gridH - 1
            For i As Integer = 0 To _gridW - 1
                Dim z As Double = _grid(i, j)
                If z < margin Then
                    Dim depth As Double = _stockTop - z
                    If depth > maxDepth Then maxDepth = depth
                End If
            Next
        Next
        ' The deepest cut normalises the floor colouring; with nothing cut it becomes 1, avoiding
        ' a division by zero.
        If maxDepth < 0.0001 Then maxDepth = 1.0

        For j As Integer = 0 To _gridH - 1
            For i As Integer = 0 To _gridW - 1
                Dim z As Double = _grid(i, j)
                Dim x0 As Double = _originX + i * _cellSize
                Dim y0 As Double = _originY + j * _cellSize
                Dim x1 As Double = x0 + _cellSize
                Dim y1 As Double = y0 + _cellSize

                Dim isCut As Boolean = (z < margin)
                Dim tPos As Point3DCollection = If(isCut, fPos, uPos)
                Dim tNrm As Vector3DCollection = If(isCut, fNrm, uNrm)
                Dim tIdx As Int32Collection = If(isCut, fIdx, uIdx)

                Dim baseIdx As Integer = tPos.Count
                tPos.Add(New Point3D(x0, y0, z))
                tPos.Add(New Point3D(x1, y0, z))
                tPos.Add(New Point3D(x1, y1, z))
                tPos.Add(New Point3D(x0, y1, z))
                tNrm.Add(upNormal)
                tNrm.Add(upNormal)
                tNrm.Add(upNormal)
                tNrm.Add(upNormal)
                ' Two triangles per quad, 0-1-2 and 0-2-3, counter-clockwise seen from above to
                ' match the up normal.
                tIdx.Add(baseIdx) : tIdx.Add(baseIdx + 1) : tIdx.Add(baseIdx + 2)
                tIdx.Add(baseIdx) : tIdx.Add(baseIdx + 2) : tIdx.Add(baseIdx + 3)

                If isCut Then
                    ' Texture u is the depth fraction, the same at all four corners, so the
                    ' horizontal gradient in CreateModel shades each floor cell by depth. Example:
                    ' top 0, deepest -6 and a cell at -3 give u 0.5.
                    Dim depthFraction As Double = (_stockTop - z) / maxDepth
                    If depthFraction < 0.0 Then depthFraction = 0.0
                    If depthFraction > 1.0 Then depthFraction = 1.0
                    Dim uv As New Point(depthFraction, 0.0)
                    fUV.Add(uv) : fUV.Add(uv) : fUV.Add(uv) : fUV.Add(uv)
                End If

                ' Only the right and north neighbours are checked, so each shared edge is visited
                ' once; height steps of 0.05 or less get no wall.
                If i < _gridW - 1 Then
                    Dim zRight As Double = _grid(i + 1, j)
                    If Math.Abs(zRight - z) > 0.05 Then
                        AddInnerWall_X(wPos, wNrm, wIdx, x1, y0, y1, z, zRight)
                    End If
                End If
                If j < _gridH - 1 Then
                    Dim zNorth As Double = _grid(i, j + 1)
                    If Math.Abs(zNorth - z) > 0.05 Then
                        AddInnerWall_Y(wPos, wNrm, wIdx, y1, x0, x1, z, zNorth)
                    End If
                End If
            Next
        Next

        ' Four perimeter skirts drop each border cell from its height down to the stock bottom and
        ' close the block's sides.
        AddSideWall(uPos, uNrm, uIdx, 0, _gridW, True, True)
        AddSideWall(uPos, uNrm, uIdx, 0, _gridW, True, False)
        AddSideWall(uPos, uNrm, uIdx, 0, _gridH, False, True)
        AddSideWall(uPos, uNrm, uIdx, 0, _gridH, False, False)

        Dim bx0 As Double = _originX, by0 As Double = _originY
        Dim bx1 As Double = _originX + _gridW * _cellSize, by1 As Double = _originY + _gridH * _cellSize
        Dim botBase As Integer = uPos.Count
        ' Base quad at the stock bottom spanning the full grid, wound clockwise from above to pair
        ' with the down normal.
        uPos.Add(New Point3D(bx0, by0, _stockBottom)) : uNrm.Add(New Vector3D(0, 0, -1))
        uPos.Add(New Point3D(bx1, by0, _stockBottom)) : uNrm.Add(New Vector3D(0, 0, -1))
        uPos.Add(New Point3D(bx1, by1, _stockBottom)) : uNrm.Add(New Vector3D(0, 0, -1))
        uPos.Add(New Point3D(bx0, by1, _stockBottom)) : uNrm.Add(New Vector3D(0, 0, -1))
        uIdx.Add(botBase) : uIdx.Add(botBase + 2) : uIdx.Add(botBase + 1)
        uIdx.Add(botBase) : uIdx.Add(botBase + 3) : uIdx.Add(botBase + 2)

        uncutMesh = New MeshGeometry3D() With {.Positions = uPos, .Normals = uNrm, .TriangleIndices = uIdx}
        cutFloorMesh = New MeshGeometry3D() With {.Positions = fPos, .Normals = fNrm, .TriangleIndices = fIdx, .TextureCoordinates = fUV}
        cutWallMesh = New MeshGeometry3D() With {.Positions = wPos, .Normals = wNrm, .TriangleIndices = wIdx}
    End Sub

    ''' <summary>
    ''' Vertical quad at x = xWall spanning the heights of the two neighbours; the normal points
    ''' toward the lower cell, which is +X when the left cell is higher.
    ''' </summary>
    Private Shared Sub AddInnerWall_X(positions As Point3DCollection, normals As Vector3DCollection, indices As Int32Collection, xWall As Double, yA As Double, yB As Double, zLeft As Double, zRight As Double)
        Dim zTop As Double = Math.Max(zLeft, zRight)
        Dim zBottom As Double = Math.Min(zLeft, zRight)
        Dim zSign As Double = If(zLeft > zRight, 1.0, -1.0)
        Dim n As New Vector3D(zSign, 0, 0)
        Dim b As Integer = positions.Count
        positions.Add(New Point3D(xWall, yA, zTop)) : positions.Add(New Point3D(xWall, yB, zTop))
        positions.Add(New Point3D(xWall, yB, zBottom)) : positions.Add(New Point3D(xWall, yA, zBottom))
        normals.Add(n) : normals.Add(n) : normals.Add(n) : normals.Add(n)
        indices.Add(b) : indices.Add(b + 1) : indices.Add(b + 2)
        indices.Add(b) : indices.Add(b + 2) : indices.Add(b + 3)
    End Sub

    ''' <summary>
    ''' Same as AddInnerWall_X along a Y edge; the normal is +Y when the south cell is higher.
    ''' </summary>
    Private Shared Sub AddInnerWall_Y(positions As Point3DCollection, normals As Vector3DCollection, indices As Int32Collection, yWall As Double, xA As Double, xB As Double, zSouth As Double, zNorth As Double)
        Dim zTop As Double = Math.Max(zSouth, zNorth)
        Dim zBottom As Double = Math.Min(zSouth, zNorth)
        Dim zSign As Double = If(zSouth > zNorth, 1.0, -1.0)
        Dim n As New Vector3D(0, zSign, 0)
        Dim b As Integer = positions.Count
        positions.Add(New Point3D(xA, yWall, zTop)) : positions.Add(New Point3D(xB, yWall, zTop))
        positions.Add(New Point3D(xB, yWall, zBottom)) : positions.Add(New Point3D(xA, yWall, zBottom))
        normals.Add(n) : normals.Add(n) : normals.Add(n) : normals.Add(n)
        indices.Add(b) : indices.Add(b + 1) : indices.Add(b + 2)
        indices.Add(b) : indices.Add(b + 2) : indices.Add(b + 3)
    End Sub

    ''' <summary>
    ''' Builds one skirt quad per border cell. isXAxis chooses a wall running along X at the low or
    ''' high Y edge, otherwise one along Y at the low or high X edge. isMinSide picks the edge,
    ''' flips the normal and reverses the triangle order.
    ''' </summary>
    Private Sub AddSideWall(positions As Point3DCollection, normals As Vector3DCollection, indices As Int32Collection, startIdx As Integer, count As Integer, isXAxis As Boolean, isMinSide As Boolean)
        Dim n As Vector3D
        If isXAxis Then
            n = If(isMinSide, New Vector3D(0, -1, 0), New Vector3D(0, 1, 0))
        Else
            n = If(isMinSide, New Vector3D(-1, 0, 0), New Vector3D(1, 0, 0))
        End If

        For i As Integer = startIdx To startIdx + count - 1
            Dim pA As Double, pB As Double, pConst As Double, dZ As Double
            If isXAxis Then
                pA = _originX + i * _cellSize : pB = _originX + (i + 1) * _cellSize
                pConst = If(isMinSide, _originY, _originY + _gridH * _cellSize)
                Dim gridJ As Integer = If(isMinSide, 0, _gridH - 1)
                ' Each quad runs from the border cell's own height down to _stockBottom, so a cut
                ' at the edge shows as a notch in the skirt; the _stockTop fallback covers an
                ' index past the grid.
                dZ = If(i < _gridW, _grid(i, gridJ), _stockTop)
            Else
                pA = _originY + i * _cellSize : pB = _originY + (i + 1) * _cellSize
                pConst = If(isMinSide, _originX, _originX + _gridW * _cellSize)
                Dim gridI As Integer = If(isMinSide, 0, _gridW - 1)
                dZ = If(i < _gridH, _grid(gridI, i), _stockTop)
            End If

            Dim base As Integer = positions.Count
            If isXAxis Then
                positions.Add(New Point3D(pA, pConst, dZ)) : positions.Add(New Point3D(pB, pConst, dZ))
                positions.Add(New Point3D(pB, pConst, _stockBottom)) : positions.Add(New Point3D(pA, pConst, _stockBottom))
            Else
                positions.Add(New Point3D(pConst, pA, dZ)) : positions.Add(New Point3D(pConst, pB, dZ))
                positions.Add(New Point3D(pConst, pB, _stockBottom)) : positions.Add(New Point3D(pConst, pA, _stockBottom))
            End If
            normals.Add(n) : normals.Add(n) : normals.Add(n) : normals.Add(n)
            If isMinSide Then
                indices.Add(base) : indices.Add(base + 2) : indices.Add(base + 1)
                indices.Add(base) : indices.Add(base + 3) : indices.Add(base + 2)
            Else
                indices.Add(base) : indices.Add(base + 1) : indices.Add(base + 2)
                indices.Add(base) : indices.Add(base + 2) : indices.Add(base + 3)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the display model from the three meshes of BuildMeshes. The colours are darker shades
    ''' of StockColor, with each channel reduced and floored at 0. Example: stock (200,160,120)
    ''' gives a floor gradient from (130,100,70) to (35,10,0) and black walls.
    ''' </summary>
    Public Function CreateModel(uncutMesh As MeshGeometry3D, cutFloorMesh As MeshGeometry3D, cutWallMesh As MeshGeometry3D) As Model3DGroup
        Dim stockMaterial As Material = New DiffuseMaterial(New SolidColorBrush(StockColor))
        Dim cutTopColor As Color = Color.FromRgb(CByte(Math.Max(0, StockColor.R - 70)), CByte(Math.Max(0, StockColor.G - 60)), CByte(Math.Max(0, StockColor.B - 50)))
        Dim cutBottomColor As Color = Color.FromRgb(CByte(Math.Max(0, StockColor.R - 165)), CByte(Math.Max(0, StockColor.G - 150)), CByte(Math.Max(0, StockColor.B - 130)))
        ' The gradient runs along u from 0 to 1, matching the depth fraction stored in the floor
        ' mesh's texture coordinates.
        Dim floorGrad As New System.Windows.Media.LinearGradientBrush()
        floorGrad.StartPoint = New Point(0, 0)
        floorGrad.EndPoint = New Point(1, 0)
        floorGrad.GradientStops.Add(New System.Windows.Media.GradientStop(cutTopColor, 0.0))
        floorGrad.GradientStops.Add(New System.Windows.Media.GradientStop(cutBottomColor, 1.0))
        Dim cutFloorMaterial As Material = New DiffuseMaterial(floorGrad)
        Dim cutWallMaterial As Material = New DiffuseMaterial(New SolidColorBrush(Color.FromRgb(CByte(Math.Max(0, StockColor.R - 200)), CByte(Math.Max(0, StockColor.G - 185)), CByte(Math.Max(0, StockColor.B - 165)))))

        ' Back faces use the same material, so every surface renders from both sides regardless of
        ' its winding.
        Dim uncutModel As New GeometryModel3D(uncutMesh, stockMaterial) With {.BackMaterial = stockMaterial}
        Dim cutFloorModel As New GeometryModel3D(cutFloorMesh, cutFloorMaterial) With {.BackMaterial = cutFloorMaterial}
        Dim cutWallModel As New GeometryModel3D(cutWallMesh, cutWallMaterial) With {.BackMaterial = cutWallMaterial}

        Return New Model3DGroup() With {.Children = New Model3DCollection() From {uncutModel, cutFloorModel, cutWallModel}}
    End Function

End Class
