Option Strict On
Option Explicit On

Imports HelixToolkit.Wpf
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Threading

''' <summary>
''' The 3D viewport for the G-code visualizer.
''' Uses HelixToolkit.Wpf's HelixViewport3D for orbit/pan/zoom + ViewCube.
''' </summary>
Public Class GCodeViewport3D
    Inherits UserControl

    Private WithEvents _viewport As HelixViewport3D

    ' Persistent visual lines
    Private _rapidLines As LinesVisual3D          ' Gray rapid moves
    Private _cutLines As New List(Of LinesVisual3D)     ' Per-tool cut move batches
    Private _completedTrailLines As LinesVisual3D ' Bright green trail — completed cuts

    ' Per-tool visibility and color tracking
    Private _toolCutLines As New Dictionary(Of Integer, List(Of LinesVisual3D))
    Private _toolVisibility As New Dictionary(Of Integer, Boolean)
    Private _toolColors As New Dictionary(Of Integer, Color)
    Private _isLaserMode As Boolean = False

    ' Work envelope
    Private _workEnvelope As BoundingBoxWireFrameVisual3D
    ' Persistent XY workspace plane on the bed.
    Private _gridLines As GridLinesVisual3D

    ' Machine bed outline (border showing the actual bed boundary)
    Private _machineBedOutline As LinesVisual3D

    ' Overall toolpath group, shifted by the work coordinate offset
    Private _toolpathGroup As ModelVisual3D
    Private _toolpathTransform As TranslateTransform3D

    ' Axes indicator (small colored arrows at origin)
    Private _axisX, _axisY, _axisZ As ArrowVisual3D
    Private _axisLabelX, _axisLabelY, _axisLabelZ As BillboardTextVisual3D

    ' Cached lighting elements - avoids rebuilding every frame
    Private _ambientLight As AmbientLight
    Private _headLight As DirectionalLight
    Private _topLight As DirectionalLight         ' Extra fill from above
    Private _lightGroup As Model3DGroup

    Private _isCutViewActive As Boolean = False   ' true while the cut view mesh is shown

    ''' <summary>
    ''' Point the head light along the camera's look direction and choose the
    ''' light colors for the current mode: brighter ambient and softer
    ''' directional light in Cut View, the normal balance otherwise.
    ''' </summary>
    Private Sub UpdateHeadLight()
        Dim pc = TryCast(_viewport.Camera, PerspectiveCamera)
        ' Only a perspective camera is handled. Any other camera leaves the lights unchanged.
        If pc Is Nothing Then Exit Sub
        _headLight.Direction = pc.LookDirection
        If _isCutViewActive Then
            ' Cut View: ambient dominates so the stock colors read evenly.
            _ambientLight.Color = Color.FromRgb(140, 140, 140)
            _headLight.Color = Color.FromRgb(50, 50, 50)
            _topLight.Color = Color.FromRgb(90, 90, 90)
        Else
            ' Line view: normal lighting
            _ambientLight.Color = Color.FromRgb(80, 80, 80)
            _headLight.Color = Color.FromRgb(180, 180, 180)
            _topLight.Color = Color.FromRgb(100, 100, 100)
        End If
    End Sub

    ' Tracks which G-Code line the current trail covers up to
    Private _trailLineIndex As Integer = -1

    ' Machine bed size (X, Y) in mm
    Private _machineSizeX As Double = 0
    Private _machineSizeY As Double = 0
    Private _homingInvertX As Boolean = False
    Private _homingInvertY As Boolean = False

    ' Work coordinate system offset
    Private _wcoX As Double = 0, _wcoY As Double = 0, _wcoZ As Double = 0

    ' Visibility controls
    Private _showRapids As Boolean = True
    Private _showGrid As Boolean = True
    Private _axisLength As Double = 20
    ' Stroke-colour mode for the cut lines:
    '   0 = default (laser power, per-tool palette or Z depth),
    '   1 = Z depth, 2 = per-tool palette, 3 = per-operation palette.
    Private _meshColorMode As Integer = 0

    ' When True, the next ZoomExtents call is skipped (used when geometry is
    ' rebuilt only to recolor it, so the user's camera framing is kept).
    Private _suppressZoomOnce As Boolean = False

    ' Machine view: when True the bed outline is scaled to the actual machine
    ' work area; when False the bed outline hides and the grid is sized to the geometry.
    ' Defaults to True so the visualizer opens in machine view.
    Private _machineViewEnabled As Boolean = True

    ' Hover track highlighting
    Private _highlightLine As LinesVisual3D
    Private _hoveredSegmentIndex As Integer = -1
    Private _lastHitTestUtc As DateTime = DateTime.MinValue

    ' Dimmed (ghosted) line visuals for the part of the program after the
    ' current scrub position.
    Private _dimmedCutLines As New List(Of LinesVisual3D)
    Private _dimmedRapidLines As LinesVisual3D    ' Lower-alpha rapid lines for post-scrub state

    ' Cut View — simulated material removal on a heightmap
    Private _cutViewEnabled As Boolean = False
    Private _cutViewModel As ModelVisual3D        ' 3D stock model
    ' Cut View heightmap
    Private _cutViewHeightmap As CutViewHeightmap
    ' Cut View params
    Private _cutViewEndmillDiam As Double = 4.0    ' mm — default diameter when no tool data
    Private _cutViewMargin As Double = 5.0
    Private _cutViewColor As Color = Color.FromRgb(210, 190, 160)
    Private _cutViewToolType As CutToolType = CutToolType.Flat
    Private _cutViewVBitAngle As Double = 90.0     ' degrees — full cone angle
    ' Per-tool cut profiles
    Private _cutViewToolProfiles As Dictionary(Of Integer, ToolCutProfile)
    ' Resolution: preset level or custom cell size (0 = use preset)
    Private _cutViewResolution As CutViewResolution = CutViewResolution.Medium
    Private _cutViewCustomCellSize As Double = 0      ' >0 means override
    ' When True, the cut view stock sits on the bed (Z=0)
    Private _cutViewZ0AtBed As Boolean = False
    ' Stock thickness (mm)
    Private _cutViewStockThickness As Double = 0.0

    ' 3D tool model (shows the endmill)
    Private _toolModelVisual As ModelVisual3D     ' wrapper (has transform)
    Private _showToolModel As Boolean = False
    Private _toolModelToolNum As Integer = -1     ' cached tool number for mesh cache
    Private _toolModelMesh As GeometryModel3D     ' cached geometry model (tip at Z=0, extends +Z)

    ' Overlay scale bar, position readout, job-time readout, selected-line info.
    Private _overlayCanvas As Canvas
    Private _scaleBarLine As Line
    Private _scaleBarText As TextBlock
    Private _scaleBarCapL As Line
    Private _scaleBarCapR As Line
    Private _toolPosText As TextBlock       ' top-left corner: tool X/Y/Z
    Private _jobTimeText As TextBlock       ' top-left corner, just below pos: time elapsed/total
    Private _selInfoText As TextBlock       ' top-right corner: click-selected line info
    ' Coordinate display unit.  0 = follow the program's declared units,
    ' 1 = force metric, 2 = force imperial.
    Private _displayUnitMode As Integer = 0
    ' Machine-preference fallback for programs that never declare G20/G21.
    Private _machineImperial As Boolean = False
    ' G-Code line index displayed by the most recent UpdatePositionReadout,
    ' cached so unit-pref changes can rebuild the position readout text.
    Private _lastReadoutLine As Integer = -1
    ' Cut-segment index whose info is currently being shown — lets unit-pref
    ' changes refresh the click-selected line readout in place.
    Private _selInfoSegIndex As Integer = -1
    ' Click -> G-Code line jump.
    Public Event LineClicked(gcodeLineIndex As Integer)

    ' Cut view stock drop for surface marking jobs (mm)
    Private Const SURFACE_MARK_STOCK_DROP As Double = 0.1

    ' Scrub mode — shows only lines up to a certain G-Code line index
    Private _scrubCutLines As New List(Of LinesVisual3D)   ' Current scrub cut lines
    Private _scrubRapidLines As LinesVisual3D             ' Current scrub rapid lines
    Private _scrubMode As Boolean = False
    Private _scrubLineIndex As Integer = -1               ' G-Code line index of last display
    Private _trailSegmentIndex As Integer = -1            ' Highest cut segment index in completed trail

    ' Points of the green completed-cut trail.
    Private _trailPoints As Point3DCollection

    ' Intra-line glide: smoothly animates the tool along the current G-Code
    ' line while the G-Code line position is constant. Driven with a
    ' DispatcherTimer so the glide runs in real time.
    Private _glideTimer As DispatcherTimer
    Private _glideLine As Integer = -1
    Private _glideStartUtc As DateTime
    Private _glideDurationSec As Double = 0

    ' Manually chosen job type; Unknown means no override.
    Public Property JobTypeOverride As JobType = JobType.Unknown

    Private Shared ReadOnly ToolPalette As Color() = New Color() {
        Color.FromRgb(230, 60, 60),    ' red
        Color.FromRgb(60, 120, 230),   ' blue
        Color.FromRgb(60, 200, 80),    ' green
        Color.FromRgb(240, 160, 30),   ' orange
        Color.FromRgb(160, 80, 210),   ' purple
        Color.FromRgb(40, 200, 210),   ' teal
        Color.FromRgb(220, 210, 40),   ' yellow
        Color.FromRgb(210, 80, 180)    ' pink
    }

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        ' Create the Helix viewport.
        _viewport = New HelixViewport3D() With {
            .ShowViewCube = True,
            .ViewCubeOpacity = 0.5,
            .ViewCubeWidth = 80,
            .ViewCubeHeight = 80,
            .ZoomExtentsWhenLoaded = False,
            .ShowCoordinateSystem = False,
            .IsInertiaEnabled = True,
            .InfiniteSpin = False,
            .RotateAroundMouseDownPoint = True,
            .ZoomAroundMouseDownPoint = True,
            .Background = New SolidColorBrush(Color.FromRgb(&H2B, &H22, &H33))
        }

        ' Set up a default camera - 3/4 isometric view (Z is up in CNC coordinates).
        _viewport.Camera = New PerspectiveCamera() With {
            .Position = New Point3D(50, -80, 60),
            .LookDirection = New Vector3D(-50, 80, -60),
            .UpDirection = New Vector3D(0, 0, 1),
            .FieldOfView = 45,
            .NearPlaneDistance = 0.01,
            .FarPlaneDistance = 100000
        }

        ' Create cached lighting elements once
        _lightGroup = New Model3DGroup()
        _ambientLight = New AmbientLight(Color.FromRgb(&H50, &H50, &H50))
        _headLight = New DirectionalLight(Color.FromRgb(180, 180, 180), New Vector3D(-1, -1, -1))
        _topLight = New DirectionalLight(Color.FromRgb(100, 100, 100), New Vector3D(0, 0, -1))
        _lightGroup.Children.Add(_ambientLight)
        _lightGroup.Children.Add(_headLight)
        _lightGroup.Children.Add(_topLight)

        ' Wrap the lights in a ModelVisual3D and add it to the viewport
        Dim lightVisual As New ModelVisual3D() With {.Content = _lightGroup}
        _viewport.Children.Add(lightVisual)

        AddHandler CType(_viewport.Camera, PerspectiveCamera).Changed,
            Sub(s, e) UpdateHeadLight()

        ' Create the work-surface grid as a persistent XY workspace reference on the bed.
        _gridLines = New GridLinesVisual3D() With {
            .Width = 200,
            .Length = 200,
            .MinorDistance = 10,
            .MajorDistance = 100,
            .Thickness = 1.5,
            .Fill = Nothing,
            .Normal = New Vector3D(0, 0, 1),
            .Center = New Point3D(100, 100, -1),
            .Visible = False
        }

        ' Machine bed outline — border showing the physical bed boundary
        _machineBedOutline = New LinesVisual3D With {
            .Color = Color.FromArgb(255, 255, 255, 255),
            .Thickness = 5
        }
        _viewport.Children.Add(_gridLines)
        _viewport.Children.Add(_machineBedOutline)

        ' Create coordinate axis indicators.
        CreateAxisIndicators()

        ' Create the work envelope wireframe.
        _workEnvelope = New BoundingBoxWireFrameVisual3D() With {
            .Color = Color.FromArgb(80, 255, 255, 255),
            .Thickness = 0.5
        }

        ' Create rapid moves lines (semi-transparent gray).
        _rapidLines = New LinesVisual3D() With {
            .Color = Color.FromArgb(80, &H96, &H96, &H96),
            .Thickness = 0.8
        }

        ' Wrap visualization elements in a transform group so the whole
        ' toolpath can be shifted by the work coordinate offset.
        _toolpathTransform = New TranslateTransform3D(0, 0, 0)
        _toolpathGroup = New ModelVisual3D() With {.Transform = _toolpathTransform}
        _viewport.Children.Add(_toolpathGroup)

        ' Add mouse event handlers for hit-testing
        AddHandler _viewport.MouseMove, AddressOf OnViewportMouseMove
        AddHandler _viewport.MouseLeave, AddressOf OnViewportMouseLeave
        AddHandler _viewport.PreviewMouseLeftButtonDown, AddressOf OnViewportMouseDown

        ' Overlay scale bar + position/job-time + selected-line info
        Dim scaleBrush As New SolidColorBrush(Color.FromArgb(180, 255, 255, 255))
        _scaleBarLine = New Line() With {.Stroke = scaleBrush, .StrokeThickness = 1.5}
        _scaleBarCapL = New Line() With {.Stroke = scaleBrush, .StrokeThickness = 1.5}
        _scaleBarCapR = New Line() With {.Stroke = scaleBrush, .StrokeThickness = 1.5}
        _scaleBarText = New TextBlock() With {
            .Foreground = New SolidColorBrush(Color.FromArgb(200, 255, 255, 255)),
            .FontSize = 11,
            .FontFamily = New FontFamily("Segoe UI")
        }
        ' Position readout pinned to the top-left corner: live X/Y/Z at the
        ' currently displayed G-Code line.
        _toolPosText = New TextBlock() With {
            .Foreground = New SolidColorBrush(Color.FromArgb(220, 255, 255, 255)),
            .FontSize = 12,
            .FontFamily = New FontFamily("Consolas"),
            .Visibility = Windows.Visibility.Collapsed
        }
        ' Selected-line info, top-right corner. Shows the line number, the
        ' G-Code text, and the feed rate at that line.
        _selInfoText = New TextBlock() With {
            .Foreground = New SolidColorBrush(Color.FromArgb(235, 255, 255, 255)),
            .Background = New SolidColorBrush(Color.FromArgb(150, 0, 0, 0)),
            .Padding = New Thickness(7, 4, 7, 4),
            .FontSize = 12,
            .FontFamily = New FontFamily("Consolas"),
            .TextAlignment = TextAlignment.Right,
            .Visibility = Windows.Visibility.Collapsed
        }
        ' Job time readout, top-left below the tool position.
        _jobTimeText = New TextBlock() With {
            .Foreground = New SolidColorBrush(Color.FromArgb(220, 255, 255, 255)),
            .FontSize = 12,
            .FontFamily = New FontFamily("Consolas"),
            .TextAlignment = TextAlignment.Left,
            .Visibility = Windows.Visibility.Collapsed
        }
        _overlayCanvas = New Canvas() With {.IsHitTestVisible = False}
        _overlayCanvas.Children.Add(_scaleBarLine)
        _overlayCanvas.Children.Add(_scaleBarCapL)
        _overlayCanvas.Children.Add(_scaleBarCapR)
        _overlayCanvas.Children.Add(_scaleBarText)
        _overlayCanvas.Children.Add(_toolPosText)
        _overlayCanvas.Children.Add(_selInfoText)
        _overlayCanvas.Children.Add(_jobTimeText)

        ' Compose viewport + canvas into a layout Grid and set as Content.
        Dim layoutGrid As New Grid()
        layoutGrid.Children.Add(_viewport)
        layoutGrid.Children.Add(_overlayCanvas)
        Me.Content = layoutGrid

        ' Subscribe to Helix camera-change event.
        AddHandler _viewport.CameraChanged, AddressOf OnCameraChanged

        ' Update scale bar when the canvas gets laid out.
        AddHandler _overlayCanvas.SizeChanged, Sub(s, ev) UpdateScaleBar()

        ' Set initial lighting
        UpdateHeadLight()
    End Sub

#Region "Machine Bed"

    Public Sub SetMachineBed(sizeX As Double, sizeY As Double, homingInvertX As Boolean, homingInvertY As Boolean)
        ' A zero or negative size is ignored and the previous bed is kept.
        If sizeX <= 0 OrElse sizeY <= 0 Then Return
        _machineSizeX = sizeX
        _machineSizeY = sizeY
        _homingInvertX = homingInvertX
        _homingInvertY = homingInvertY
        ' With machine view off the bed is only stored, and drawn when the view is turned back on.
        If Not _machineViewEnabled Then Return

        Dim minX As Double, maxX As Double, minY As Double, maxY As Double
        GetBedExtents(minX, maxX, minY, maxY)

        ' Update the work-surface grid center to the actual bed center
        _gridLines.Width = sizeY
        _gridLines.Length = sizeX
        ' The grid sits 1 unit below the outline plane so the two do not overlap in depth.
        _gridLines.Center = New Point3D((minX + maxX) / 2, (minY + maxY) / 2, -1)

        ' Update outline corners (pairs of points, one pair per edge)
        Dim corners As New Point3DCollection
        ' LinesVisual3D draws each consecutive pair of points as one segment. Eight points
        ' therefore draw the four edges, and shared corners are repeated.
        corners.Add(New Point3D(minX, minY, 0))
        corners.Add(New Point3D(maxX, minY, 0))
        corners.Add(New Point3D(maxX, minY, 0))
        corners.Add(New Point3D(maxX, maxY, 0))
        corners.Add(New Point3D(maxX, maxY, 0))
        corners.Add(New Point3D(minX, maxY, 0))
        corners.Add(New Point3D(minX, maxY, 0))
        corners.Add(New Point3D(minX, minY, 0))
        _machineBedOutline.Points = corners

        ' Rescale axes based on the new bed size
        Dim maxDim = Math.Max(10, Math.Max(sizeX, sizeY) * 0.08)
        ScaleAxes(maxDim)
    End Sub

    ''' <summary>
    ''' Returns the extents of the physical machine bed.  The home corner is
    ''' the origin; the bed extends toward -X/-Y unless homing is inverted.
    ''' </summary>
    Private Sub GetBedExtents(ByRef minX As Double, ByRef maxX As Double,
                              ByRef minY As Double, ByRef maxY As Double)
        ' For example, an X size of 400 with normal homing gives an X range of -400 to 0. With
        ' inverted homing it gives 0 to 400.
        minX = If(_homingInvertX, 0, -_machineSizeX)
        maxX = If(_homingInvertX, _machineSizeX, 0)
        minY = If(_homingInvertY, 0, -_machineSizeY)
        maxY = If(_homingInvertY, _machineSizeY, 0)
    End Sub

    ''' <summary>
    ''' Update the work-coordinate offset and shift the toolpath by it.
    ''' </summary>
    Public Sub SetWorkOffset(wcoX As Double, wcoY As Double, wcoZ As Double)
        ' Only the toolpath group moves with the offset. The bed outline and axes are added
        ' straight to the viewport. LoadGeometry reads _wcoZ for the bed plane, so the grid,
        ' outline and axes pick up a new offset only on the next load.
        _wcoX = wcoX
        _wcoY = wcoY
        _wcoZ = wcoZ
        _toolpathTransform.OffsetX = wcoX
        _toolpathTransform.OffsetY = wcoY
        _toolpathTransform.OffsetZ = wcoZ
    End Sub

    Private Function IsSurfaceMarkingJobType() As Boolean
        Select Case EffectiveJobType
            Case JobType.SurfaceMarkingSeamed, JobType.SurfaceMarkingNoSeam,
                 JobType.SurfaceMarkingStencil
                Return True
        End Select
        Return False
    End Function

#End Region

#Region "Axes"

    Private Sub CreateAxisIndicators()
        ' Axis indicator dimensions
        Dim headLength As Double = 2.0
        Dim diameter As Double = 0.8

        ' X axis (red)
        _axisX = New ArrowVisual3D() With {
            .Point1 = New Point3D(0, 0, 0),
            .Point2 = New Point3D(_axisLength, 0, 0),
            .Diameter = diameter,
            .HeadLength = headLength,
            .Fill = New SolidColorBrush(Colors.Red)
        }
        _viewport.Children.Add(_axisX)
        _axisLabelX = New BillboardTextVisual3D() With {
            .Text = "X",
            .Position = New Point3D(_axisLength + 3, 0, 0),
            .Foreground = Brushes.Red,
            .FontSize = 14
        }
        _viewport.Children.Add(_axisLabelX)

        ' Y axis (green)
        _axisY = New ArrowVisual3D() With {
            .Point1 = New Point3D(0, 0, 0),
            .Point2 = New Point3D(0, _axisLength, 0),
            .Diameter = diameter,
            .HeadLength = headLength,
            .Fill = New SolidColorBrush(Colors.LimeGreen)
        }
        _viewport.Children.Add(_axisY)
        _axisLabelY = New BillboardTextVisual3D() With {
            .Text = "Y",
            .Position = New Point3D(0, _axisLength + 3, 0),
            .Foreground = Brushes.LimeGreen,
            .FontSize = 14
        }
        _viewport.Children.Add(_axisLabelY)

        ' Z axis (blue)
        _axisZ = New ArrowVisual3D() With {
            .Point1 = New Point3D(0, 0, 0),
            .Point2 = New Point3D(0, 0, _axisLength),
            .Diameter = diameter,
            .HeadLength = headLength,
            .Fill = New SolidColorBrush(Colors.DodgerBlue)
        }
        _viewport.Children.Add(_axisZ)
        _axisLabelZ = New BillboardTextVisual3D() With {
            .Text = "Z",
            .Position = New Point3D(0, 0, _axisLength + 3),
            .Foreground = Brushes.DodgerBlue,
            .FontSize = 14
        }
        _viewport.Children.Add(_axisLabelZ)
    End Sub

    ' Coordinate display unit.  0 = follow program's declared units,
    ' 1 = force metric, 2 = force imperial.  Changing it refreshes the
    ' scale bar, position readout and selected-line info.
    Public Property DisplayUnitMode As Integer
        Get
            Return _displayUnitMode
        End Get
        Set(value As Integer)
            ' Values outside 0 to 2 fall back to following the program's units.
            If value < 0 OrElse value > 2 Then value = 0
            If _displayUnitMode <> value Then
                _displayUnitMode = value
                RefreshUnitDisplays()
            End If
        End Set
    End Property

    ' Machine-preference fallback for programs that don't declare G20/G21.
    ' Only matters when DisplayUnitMode = 0.
    Public Property MachineImperial As Boolean
        Get
            Return _machineImperial
        End Get
        Set(value As Boolean)
            If _machineImperial <> value Then
                _machineImperial = value
                If _displayUnitMode = 0 Then RefreshUnitDisplays()
            End If
        End Set
    End Property

    ' True when the effective display is imperial, after consulting DisplayUnitMode
    ' and the program's declaration.
    Private Function DisplayImperial() As Boolean
        Select Case _displayUnitMode
            Case 1 : Return False  ' force metric
            Case 2 : Return True   ' force imperial
        End Select
        ' A program's own G20/G21 setting wins over the machine preference. The machine preference
        ' is used only when the program declares none.
        If _builder IsNot Nothing AndAlso _builder.UnitsDeclared Then
            Return _builder.DetectedImperial
        End If
        Return _machineImperial
    End Function

    ' Rebuild every unit-sensitive display after a preference change.
    Private Sub RefreshUnitDisplays()
        UpdateScaleBar()
        UpdatePositionReadout(_lastReadoutLine)
        If _selInfoSegIndex >= 0 Then ShowSelectedSegmentInfo(_selInfoSegIndex)
    End Sub

    ''' <summary>
    ''' How the cut lines are colored. See _meshColorMode for the value table.
    ''' Setting the same value twice is a no-op.
    ''' </summary>
    Public Property MeshColorMode As Integer
        Get
            Return _meshColorMode
        End Get
        Set(value As Integer)
            If _meshColorMode = value Then Return
            _meshColorMode = value
            ' Colors are baked in by LoadGeometry, so rebuild the lines.
            ' Keep the camera and the scrub position across the rebuild.
            If _builder IsNot Nothing AndAlso Not _cutViewEnabled Then
                Dim wasScrubbing = _scrubMode
                Dim prevIdx = _scrubLineIndex
                ' LoadGeometry queues ZoomExtents through the dispatcher. The flag is set before
                ' that call so the queued zoom consumes it and the camera does not move.
                _suppressZoomOnce = True
                LoadGeometry(_builder)
                ' ShowUpToLine returns early while still scrubbing at the same index, so the
                ' flag is cleared first.
                _scrubMode = False
                If wasScrubbing Then ShowUpToLine(prevIdx)
            End If
        End Set
    End Property

#End Region

#Region "Load G-Code Geometry"

    ' Cached geometry builder for scrubbing support
    Private _builder As GCodeGeometryBuilder

    ' Cut segment points
    Private _cutSegmentPoints As Point3DCollection

    ''' <summary>
    ''' Color of a cut segment for the current color mode.
    ''' </summary>
    Private Function SegmentColor(seg As GCodeGeometryBuilder.LineSegment3D, multiTool As Boolean) As Color
        Select Case _meshColorMode
            Case 1  ' Z depth
                Return _builder.GetDepthColor(seg.ZDepth)
            Case 2  ' Per-tool palette
                ' The palette index follows the order of ToolNumbers. An unknown tool maps to
                ' index 0, and the 8 colours wrap, so a ninth tool is red again.
                Dim tIdx As Integer = _builder.ToolNumbers.IndexOf(seg.ToolNumber)
                If tIdx < 0 Then tIdx = 0
                Return ToolPalette(tIdx Mod ToolPalette.Length)
            Case 3  ' Per-operation palette
                Dim op As Integer = seg.OpIndex
                ' A negative operation index uses the first palette colour.
                If op < 0 Then op = 0
                Return ToolPalette(op Mod ToolPalette.Length)
            Case Else  ' Default: laser power for laser jobs, per-tool palette
                       ' for multi-tool jobs, otherwise Z depth.
                If _isLaserMode Then
                    Return _builder.GetSColor(seg.SValue)
                ElseIf multiTool Then
                    Dim tIdx As Integer = _builder.ToolNumbers.IndexOf(seg.ToolNumber)
                    If tIdx < 0 Then tIdx = 0
                    Return ToolPalette(tIdx Mod ToolPalette.Length)
                Else
                    Return _builder.GetDepthColor(seg.ZDepth)
                End If
        End Select
    End Function

    ''' <summary>
    ''' Load geometry from a GCodeGeometryBuilder. Each move gets its actual
    ''' color baked in immediately.
    ''' </summary>
    Public Sub LoadGeometry(builder As GCodeGeometryBuilder)
        ' Outside Cut View scrub mode draws its own lines, so a load leaves it first and no scrub
        ' or ghost lines stay over the full-program lines added below.
        If Not _cutViewEnabled Then ShowAll()
        _builder = builder  ' Cache for scrubbing
        _trailLineIndex = -1
        UpdateJobTimeReadout(-1)  ' job total, before scrub begins
        _isLaserMode = builder.IsLaserJob

        ' Counts distinct tools. A single tool with depth colouring is not treated as multi-tool.
        Dim multiTool As Boolean = builder.ToolNumbers.Count > 1

        ' 1. Rapid segments
        Dim rapidPoints As New Point3DCollection(builder.RapidSegments.Count * 2)
        For Each seg In builder.RapidSegments
            rapidPoints.Add(seg.P1)
            rapidPoints.Add(seg.P2)
        Next
        _rapidLines.Points = rapidPoints
        If _showRapids Then
            If Not _toolpathGroup.Children.Contains(_rapidLines) Then
                _toolpathGroup.Children.Add(_rapidLines)
            End If
        Else
            If _toolpathGroup.Children.Contains(_rapidLines) Then
                _toolpathGroup.Children.Remove(_rapidLines)
            End If
        End If

        ' 2. Remove the previous cut lines
        For Each lv In _cutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        _cutLines.Clear()
        _toolCutLines.Clear()
        _toolVisibility.Clear()
        _toolColors.Clear()

        ' 3. Reset engrave palette lines (if any)
        If _engraveCutLines IsNot Nothing Then
            For Each lv In _engraveCutLines
                If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
            Next
            _engraveCutLines = Nothing
        End If

        ' 4. Rebuild cut segments grouped by tool and by computed color
        _cutSegmentPoints = New Point3DCollection(builder.CutSegments.Count * 2)
        ' There is one LinesVisual3D per tool and colour pair. This lets a whole tool be hidden,
        ' and keeps the number of visuals bound to the number of distinct colours, not segments.
        Dim batches As New Dictionary(Of Integer, Dictionary(Of Color, Point3DCollection))
        For Each seg In builder.CutSegments
            _cutSegmentPoints.Add(seg.P1)
            _cutSegmentPoints.Add(seg.P2)

            Dim c As Color = SegmentColor(seg, multiTool)
            Dim toolNum = seg.ToolNumber

            If Not batches.ContainsKey(toolNum) Then batches(toolNum) = New Dictionary(Of Color, Point3DCollection)()
            Dim colMap = batches(toolNum)
            If Not colMap.ContainsKey(c) Then colMap(c) = New Point3DCollection()

            colMap(c).Add(seg.P1)
            colMap(c).Add(seg.P2)
        Next

        ' Create LinesVisual3D for each tool and color combination
        For Each kvp In batches
            Dim toolNum = kvp.Key
            Dim toolList As New List(Of LinesVisual3D)

            For Each colPair In kvp.Value
                Dim lv As New LinesVisual3D() With {
                    .Color = colPair.Key,
                    .Thickness = 1.5,
                    .Points = colPair.Value
                }
                toolList.Add(lv)
                _cutLines.Add(lv)
                _toolpathGroup.Children.Add(lv)
            Next

            _toolCutLines(toolNum) = toolList
            _toolVisibility(toolNum) = True

            ' Store a representative tool color for the layer buttons
            Dim repColor As Color
            If multiTool Then
                ' Uses the same palette index as SegmentColor's per-tool mode, so the layer
                ' buttons match the lines in multi-tool jobs.
                Dim tIdx As Integer = Math.Max(0, builder.ToolNumbers.IndexOf(toolNum)) Mod ToolPalette.Length
                repColor = ToolPalette(tIdx)
            Else
                If _isLaserMode Then
                    repColor = Color.FromRgb(&HDC, &H50, &H28)  ' laser mode color
                Else
                    ' For a single tool, the button colour is the depth colour at the middle of
                    ' the Z range.
                    repColor = builder.GetDepthColor((builder.MinZ + builder.MaxZ) / 2)
                End If
            End If
            _toolColors(toolNum) = repColor
        Next

        ' 5. Work envelope, sized to the bounds of the geometry
        Dim minPt = builder.BoundsMin
        Dim maxPt = builder.BoundsMax
        _workEnvelope.BoundingBox = New Rect3D(
            minPt.X, minPt.Y, minPt.Z,
            maxPt.X - minPt.X, maxPt.Y - minPt.Y, maxPt.Z - minPt.Z)
        If Not _toolpathGroup.Children.Contains(_workEnvelope) Then
            _toolpathGroup.Children.Add(_workEnvelope)
        End If

        ' Z of the bed plane for the grid, bed outline and axes.
        Dim bedAdjacentZ = minPt.Z + _wcoZ
        Dim axisOrigin = New Point3D(0, 0, bedAdjacentZ)

        If Not _machineViewEnabled OrElse _machineSizeX <= 0 OrElse _machineSizeY <= 0 Then
            ' Machine view disabled, or no machine bed known:
            ' hide the bed outline and size the grid plane around
            ' the loaded geometry.
            _machineBedOutline.Points = New Point3DCollection()
            ' The grid is a square 1.5 times the larger XY span. For example, a 200 x 120 part
            ' gets a 300 x 300 grid. When the span is 0, the grid and axes keep their previous
            ' size and position.
            Dim gridBuf = Math.Max(maxPt.X - minPt.X, maxPt.Y - minPt.Y)
            If gridBuf > 0 Then
                _gridLines.Width = gridBuf * 1.5
                _gridLines.Length = gridBuf * 1.5
                _gridLines.Center = New Point3D(
                    (minPt.X + maxPt.X) / 2 + _wcoX,
                    (minPt.Y + maxPt.Y) / 2 + _wcoY,
                    bedAdjacentZ - 1)
                ' The axis length is 15 percent of that span, with a minimum of 10. For example, a
                ' span of 200 gives 30.
                Dim axisBuf = Math.Max(10, gridBuf * 0.15)
                axisOrigin = New Point3D(minPt.X + _wcoX, minPt.Y + _wcoY, bedAdjacentZ)
                PositionAxes(axisBuf, axisOrigin, 1, 1)
            End If
        Else
            ' Machine view: draw the bed rectangle at the bed plane Z and
            ' center the grid on the bed.
            Dim minX As Double, maxX As Double, minY As Double, maxY As Double
            GetBedExtents(minX, maxX, minY, maxY)
            _gridLines.Center = New Point3D((minX + maxX) / 2, (minY + maxY) / 2, bedAdjacentZ - 1)

            ' Outline corners; see SetMachineBed().
            Dim corners As New Point3DCollection
            corners.Add(New Point3D(minX, minY, bedAdjacentZ))
            corners.Add(New Point3D(maxX, minY, bedAdjacentZ))
            corners.Add(New Point3D(maxX, minY, bedAdjacentZ))
            corners.Add(New Point3D(maxX, maxY, bedAdjacentZ))
            corners.Add(New Point3D(maxX, maxY, bedAdjacentZ))
            corners.Add(New Point3D(minX, maxY, bedAdjacentZ))
            corners.Add(New Point3D(minX, maxY, bedAdjacentZ))
            corners.Add(New Point3D(minX, minY, bedAdjacentZ))
            _machineBedOutline.Points = corners

            Dim maxDim = Math.Max(10, Math.Max(_machineSizeX, _machineSizeY) * 0.08)
            ' With normal homing the bed extends toward -X and -Y from the origin, so the arrows
            ' point back into the bed.
            Dim xDir = If(_homingInvertX, 1, -1)
            Dim yDir = If(_homingInvertY, 1, -1)
            PositionAxes(maxDim, New Point3D(0, 0, bedAdjacentZ), xDir, yDir)
        End If

        ' Reset the completed trail
        ClearTracking()
        ' Clear stale click info and hover from any previous load.
        ClearSelectedSegmentInfo()
        ClearHighlight()

        ' If cut view is enabled, create a new heightmap and hide the lines.
        If _cutViewEnabled Then
            ' The heightmap is recreated on every load because its extents come from the new
            ' bounds.
            _cutViewHeightmap = New CutViewHeightmap(
                builder.BoundsMin, builder.BoundsMax,
                _cutViewMargin, _cutViewEndmillDiam, _cutViewColor,
                _cutViewToolType, _cutViewVBitAngle, _cutViewToolProfiles,
                _cutViewResolution, _cutViewCustomCellSize, _cutViewZ0AtBed,
                _cutViewStockThickness)
            _cutViewHeightmap.PreCarvedRegions = _preCarvedRegions
            RebuildCutViewMesh()
            ' As in SetCutView, surface marking keeps the cut lines in engrave colors.
            If IsSurfaceMarkingJobType() Then
                HideRapidsOnly()
                ApplyEngravePaletteToCutLines()
            Else
                HideAllLineVisuals()
            End If
        End If

        ' Defer ZoomExtents until layout has happened.
        _viewport.Dispatcher.BeginInvoke(New Action(AddressOf ZoomExtents), DispatcherPriority.Loaded)
    End Sub

#End Region

#Region "View presets and ZoomExtents"

    ''' <summary>
    ''' Adjust the three axis arrows so their length matches the machine bed scale.
    ''' </summary>
    Private Sub ScaleAxes(length As Double)
        ' xDir/yDir select the direction in which the bed extends from the origin.
        Dim xDir = If(_homingInvertX, 1, -1)
        Dim yDir = If(_homingInvertY, 1, -1)
        PositionAxes(length, New Point3D(0, 0, 0), xDir, yDir)
    End Sub

    ''' <summary>
    ''' Position and size the axis indicators for a given length and origin.
    ''' xDir/yDir: +1 or -1; -1 points that axis arrow toward negative X or Y.
    ''' </summary>
    Private Sub PositionAxes(length As Double, origin As Point3D, Optional xDir As Integer = 1, Optional yDir As Integer = 1)
        _axisLength = length
        Dim diameter As Double = Math.Max(0.3, length * 0.04)
        Dim headLength As Double = Math.Max(1, length * 0.1)
        Dim ox = origin.X, oy = origin.Y, oz = origin.Z
        _axisX.Point1 = origin
        _axisX.Point2 = New Point3D(ox + length * xDir, oy, oz)
        _axisX.Diameter = diameter
        _axisX.HeadLength = headLength
        _axisY.Point1 = origin
        _axisY.Point2 = New Point3D(ox, oy + length * yDir, oz)
        _axisY.Diameter = diameter
        _axisY.HeadLength = headLength
        _axisZ.Point1 = origin
        _axisZ.Point2 = New Point3D(ox, oy, oz + length)
        _axisZ.Diameter = diameter
        _axisZ.HeadLength = headLength
        ' Labels sit just past the arrow tips
        _axisLabelX.Position = New Point3D(ox + (length + length * 0.15) * xDir, oy, oz)
        _axisLabelY.Position = New Point3D(ox, oy + (length + length * 0.15) * yDir, oz)
        _axisLabelZ.Position = New Point3D(ox, oy, oz + length + length * 0.15)
    End Sub

    Public Enum ViewPreset
        Top
        Front
        Right
        Isometric
    End Enum

    Public Sub SetView(preset As ViewPreset)
        Dim center As Point3D
        Dim size As Double

        If _machineSizeX > 0 AndAlso _machineSizeY > 0 Then
            ' Use the hardware bed size
            Dim minX As Double, maxX As Double, minY As Double, maxY As Double
            GetBedExtents(minX, maxX, minY, maxY)
            center = New Point3D((minX + maxX) / 2, (minY + maxY) / 2, 0)
            size = Math.Max(_machineSizeX, _machineSizeY)
        ElseIf _builder IsNot Nothing Then
            ' Fallback to geometry if no bed selected
            center = New Point3D(
            (_builder.BoundsMin.X + _builder.BoundsMax.X) / 2,
            (_builder.BoundsMin.Y + _builder.BoundsMax.Y) / 2,
            (_builder.BoundsMin.Z + _builder.BoundsMax.Z) / 2)
            size = Math.Max(_builder.BoundsMax.X - _builder.BoundsMin.X,
                Math.Max(_builder.BoundsMax.Y - _builder.BoundsMin.Y,
                         _builder.BoundsMax.Z - _builder.BoundsMin.Z))
        Else
            Return
        End If

        ' The camera stands back 1.8 times the largest bed or geometry size.
        Dim dist = size * 1.8

        Dim cam = CType(_viewport.Camera, PerspectiveCamera)
        Select Case preset
            Case ViewPreset.Top
                cam.Position = New Point3D(center.X, center.Y, center.Z + dist)
                cam.LookDirection = New Vector3D(0, 0, -1)
                ' The look direction is parallel to Z here, so +Y is used as up. A Z up vector
                ' would leave no screen-right direction.
                cam.UpDirection = New Vector3D(0, 1, 0)  ' Y up in top view
            Case ViewPreset.Front
                cam.Position = New Point3D(center.X, center.Y - dist, center.Z)
                cam.LookDirection = New Vector3D(0, 1, 0)
                cam.UpDirection = New Vector3D(0, 0, 1)
            Case ViewPreset.Right
                cam.Position = New Point3D(center.X + dist, center.Y, center.Z)
                cam.LookDirection = New Vector3D(-1, 0, 0)
                cam.UpDirection = New Vector3D(0, 0, 1)
            Case ViewPreset.Isometric
                ' Each component is 0.7 times the distance, so the camera ends up about 1.21 times
                ' dist, or about 2.18 times the size, from the centre.
                cam.Position = New Point3D(center.X + dist * 0.7, center.Y - dist * 0.7, center.Z + dist * 0.7)
                ' The look vector's length equals the distance to the centre, which the zoom clamp
                ' in OnCameraChanged keeps within range.
                cam.LookDirection = center - cam.Position
                cam.UpDirection = New Vector3D(0, 0, 1)
        End Select
    End Sub

    Public Sub ZoomExtents()
        ' Consume a pending suppression request first.
        If _suppressZoomOnce Then
            _suppressZoomOnce = False
            Exit Sub
        End If
        ' Skip if geometry bounds contain NaN/Infinity
        If _builder IsNot Nothing Then
            Dim bMin = _builder.BoundsMin
            Dim bMax = _builder.BoundsMax
            ' NaN or infinite bounds would give the zoom an unusable target. In that case the
            ' camera is left unchanged.
            If Double.IsNaN(bMin.X) OrElse Double.IsNaN(bMin.Y) OrElse Double.IsNaN(bMin.Z) OrElse
               Double.IsNaN(bMax.X) OrElse Double.IsNaN(bMax.Y) OrElse Double.IsNaN(bMax.Z) OrElse
               Double.IsInfinity(bMin.X) OrElse Double.IsInfinity(bMin.Y) OrElse Double.IsInfinity(bMin.Z) OrElse
               Double.IsInfinity(bMax.X) OrElse Double.IsInfinity(bMax.Y) OrElse Double.IsInfinity(bMax.Z) Then
                Exit Sub
            End If
        End If
        Try
            ' Zooms with a 500 ms animation. Any exception is ignored, which leaves the current
            ' camera.
            _viewport.ZoomExtents(500)
        Catch
        End Try
    End Sub

#End Region

#Region "Animation Trail"

    ''' <summary>Number of G-Code lines in the loaded program.</summary>
    Public ReadOnly Property TotalLines As Integer
        Get
            Return If(_builder Is Nothing, 0, _builder.LineCount)
        End Get
    End Property

    Public Sub ShowUpToLine(lineIndex As Integer)
        If _builder Is Nothing Then Return
        ' Skip if we're already showing this exact line index via scrub
        If lineIndex = _scrubLineIndex AndAlso _scrubMode Then Return
        StopGlide()
        ' Must be set before RebuildCutViewMesh, which reads _scrubLineIndex as the last line to
        ' carve.
        _scrubLineIndex = lineIndex

        If _cutViewEnabled Then
            _scrubMode = True
            ' Rebuild cut view showing all progress up to lineIndex
            RebuildCutViewMesh()
            ' Update 3D tool model to the position on the scrubbed line
            UpdateToolModel(lineIndex)
            Exit Sub
        End If

        Dim multiTool As Boolean = _builder.ToolNumbers.Count > 1

        ' On entering scrub mode, remove the full-program lines
        If Not _scrubMode Then
            _scrubMode = True
            For Each lv In _cutLines
                If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
            Next
            If _toolpathGroup.Children.Contains(_rapidLines) Then _toolpathGroup.Children.Remove(_rapidLines)
        End If

        ' Remove previous scrub lines and dimmed lines
        For Each lv In _scrubCutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        _scrubCutLines.Clear()
        If _scrubRapidLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_scrubRapidLines) Then
            _toolpathGroup.Children.Remove(_scrubRapidLines)
        End If
        _scrubRapidLines = Nothing
        For Each lv In _dimmedCutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        _dimmedCutLines.Clear()
        If _dimmedRapidLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_dimmedRapidLines) Then
            _toolpathGroup.Children.Remove(_dimmedRapidLines)
        End If
        _dimmedRapidLines = Nothing

        ' Segments up to the scrubbed G-Code line at full color, the rest ghosted, bucketed by color.
        Dim scrubBatches As New Dictionary(Of Color, Point3DCollection)
        Dim ghostBatches As New Dictionary(Of Color, Point3DCollection)
        For i = 0 To _builder.CutSegments.Count - 1
            Dim seg = _builder.CutSegments(i)
            ' Skip segments whose tool is currently hidden.
            If _toolVisibility.ContainsKey(seg.ToolNumber) AndAlso Not _toolVisibility(seg.ToolNumber) Then
                Continue For
            End If
            Dim c As Color = SegmentColor(seg, multiTool)
            ' Segments on the scrubbed line itself count as done and are drawn at full colour.
            If _builder.CutSegmentLineMap(i) <= lineIndex Then
                If Not scrubBatches.ContainsKey(c) Then scrubBatches(c) = New Point3DCollection()
                scrubBatches(c).Add(seg.P1)
                scrubBatches(c).Add(seg.P2)
            Else
                ' Ghosted: same hue at ~10% alpha
                Dim ghost As Color = Color.FromArgb(&H19, c.R, c.G, c.B)
                If Not ghostBatches.ContainsKey(ghost) Then ghostBatches(ghost) = New Point3DCollection()
                ghostBatches(ghost).Add(seg.P1)
                ghostBatches(ghost).Add(seg.P2)
            End If
        Next

        For Each kvp In scrubBatches
            Dim lv As New LinesVisual3D() With {
                .Color = kvp.Key,
                .Thickness = 1.5,
                .Points = kvp.Value
            }
            _scrubCutLines.Add(lv)
            _toolpathGroup.Children.Add(lv)
        Next

        ' Draw ghosted (dimmed) cut lines for the remaining portion
        For Each kvp In ghostBatches
            Dim lv As New LinesVisual3D() With {
                .Color = kvp.Key,
                .Thickness = 1.0,
                .Points = kvp.Value
            }
            _dimmedCutLines.Add(lv)
            _toolpathGroup.Children.Add(lv)
        Next

        ' Rapid segments
        If _showRapids Then
            ' Split rapids into full-alpha (up to scrubbed line) and dimmed
            Dim scrubRapids As New Point3DCollection()
            Dim ghostRapids As New Point3DCollection()
            For i = 0 To _builder.RapidSegments.Count - 1
                Dim seg = _builder.RapidSegments(i)
                If _builder.RapidSegmentLineMap(i) <= lineIndex Then
                    scrubRapids.Add(seg.P1)
                    scrubRapids.Add(seg.P2)
                Else
                    ghostRapids.Add(seg.P1)
                    ghostRapids.Add(seg.P2)
                End If
            Next
            If scrubRapids.Count > 0 Then
                _scrubRapidLines = New LinesVisual3D() With {
                    .Color = Color.FromArgb(80, &H96, &H96, &H96),
                    .Thickness = 0.8,
                    .Points = scrubRapids
                }
                _toolpathGroup.Children.Add(_scrubRapidLines)
            End If
            If ghostRapids.Count > 0 Then
                _dimmedRapidLines = New LinesVisual3D() With {
                    .Color = Color.FromArgb(15, &H96, &H96, &H96),
                    .Thickness = 0.5,
                    .Points = ghostRapids
                }
                _toolpathGroup.Children.Add(_dimmedRapidLines)
            End If
        End If

        ' Update the 3D tool model to the position at the scrub line
        UpdateToolModel(lineIndex)
    End Sub

    ''' <summary>Full-view reset: exit scrub mode, remove scrub lines,
    ''' restore per-tool lines respecting current visibility state.</summary>
    Public Sub ShowAll()
        ' Does nothing unless scrubbing. Outside scrub mode the full-program lines are already
        ' shown.
        If _scrubMode Then
            StopGlide()
            _scrubMode = False
            _scrubLineIndex = -1

            ' In Cut View, leaving scrub mode rebuilds the full stock mesh and leaves the line
            ' visuals hidden.
            If _cutViewEnabled Then
                ' Return to the full cut-view mesh
                If _cutViewHeightmap IsNot Nothing Then _cutViewHeightmap.InvalidateCache()
                RebuildCutViewMesh()
                Exit Sub
            End If

            ' Remove scrub lines, dimmed lines
            For Each lv In _scrubCutLines
                If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
            Next
            _scrubCutLines.Clear()
            If _scrubRapidLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_scrubRapidLines) Then
                _toolpathGroup.Children.Remove(_scrubRapidLines)
            End If
            _scrubRapidLines = Nothing
            For Each lv In _dimmedCutLines
                If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
            Next
            _dimmedCutLines.Clear()
            If _dimmedRapidLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_dimmedRapidLines) Then
                _toolpathGroup.Children.Remove(_dimmedRapidLines)
            End If
            _dimmedRapidLines = Nothing

            ' Restore per-tool lines respecting current visibility
            For Each kvp In _toolCutLines
                ' Tools with no visibility entry are shown.
                Dim show = Not _toolVisibility.ContainsKey(kvp.Key) OrElse _toolVisibility(kvp.Key)
                For Each lv In kvp.Value
                    If show Then
                        If Not _toolpathGroup.Children.Contains(lv) Then
                            _toolpathGroup.Children.Add(lv)
                        End If
                    Else
                        If _toolpathGroup.Children.Contains(lv) Then
                            _toolpathGroup.Children.Remove(lv)
                        End If
                    End If
                Next
            Next

            ' Restore rapid segments
            If _showRapids AndAlso _rapidLines IsNot Nothing AndAlso Not _toolpathGroup.Children.Contains(_rapidLines) Then
                _toolpathGroup.Children.Add(_rapidLines)
            End If

            ' Remove the 3D tool model — not used in full view
            RemoveToolModel()

            ' Clear position readout when leaving scrub mode
            UpdatePositionReadout(-1)
        End If
    End Sub

    Public Sub UpdateTrail(currentGCodeLine As Integer)
        ' The trail only moves forward. An equal or lower line is ignored until ClearTracking
        ' resets _trailLineIndex to -1.
        If _builder Is Nothing OrElse currentGCodeLine <= _trailLineIndex Then
            Return
        End If
        _trailLineIndex = currentGCodeLine

        ' Cut View carves the heightmap up to the current line instead of drawing a green trail.
        If _cutViewEnabled Then
            ' Apply segments up to currentGCodeLine to the heightmap and rebuild the mesh.
            If _cutViewHeightmap IsNot Nothing Then
                _cutViewHeightmap.ApplySegments(
                    _builder.CutSegments, _builder.CutSegmentLineMap, currentGCodeLine)
                Dim uncutMesh As MeshGeometry3D = Nothing
                Dim cutFloorMesh As MeshGeometry3D = Nothing
                Dim cutWallMesh As MeshGeometry3D = Nothing
                _cutViewHeightmap.BuildMeshes(uncutMesh, cutFloorMesh, cutWallMesh)
                Dim mg = _cutViewHeightmap.CreateModel(uncutMesh, cutFloorMesh, cutWallMesh)
                If _cutViewModel IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_cutViewModel) Then
                    _toolpathGroup.Children.Remove(_cutViewModel)
                End If
                _cutViewModel = New ModelVisual3D() With {.Content = mg}
                ' Surface marking: drop the stock as in RebuildCutViewMesh so the engrave lines show.
                If IsSurfaceMarkingJobType() Then _cutViewModel.Transform = New TranslateTransform3D(0, 0, -SURFACE_MARK_STOCK_DROP)
                _toolpathGroup.Children.Add(_cutViewModel)
            End If
            ' Update intra-line glide anchor (no green trail in cut view).
            AnchorGlide(currentGCodeLine)
            ' Runs one tick immediately, so the readouts and tool model move now rather than on
            ' the first timer tick 33 ms later.
            OnGlideTick(Nothing, Nothing)
            Return
        End If

        ' Extend the green completed-cut trail with segments added since _trailSegmentIndex.
        If _trailPoints Is Nothing Then _trailPoints = New Point3DCollection()

        Dim newCutFound = False

        ' Continues after the last segment already in the trail, so each call adds only the new
        ' segments.
        Dim startIdx As Integer = _trailSegmentIndex + 1

        ' Add all cut segments whose line index is <= currentGCodeLine
        For i = startIdx To _builder.CutSegments.Count - 1
            ' Stops at the first segment mapped past the current line. This relies on
            ' CutSegmentLineMap never decreasing along the segment list.
            If _builder.CutSegmentLineMap(i) > currentGCodeLine Then Exit For
            Dim seg = _builder.CutSegments(i)
            _trailPoints.Add(seg.P1)
            _trailPoints.Add(seg.P2)
            _trailSegmentIndex = i
            newCutFound = True
        Next

        ' Create the green LinesVisual3D on first cut
        If newCutFound AndAlso _completedTrailLines Is Nothing Then
            _completedTrailLines = New LinesVisual3D() With {
                .Color = Color.FromRgb(0, &HDC, 0),  ' Bright green
                .Thickness = 2.5,
                .Points = _trailPoints
            }
            _toolpathGroup.Children.Add(_completedTrailLines)
        End If

        ' Update intra-line glide anchor.
        AnchorGlide(currentGCodeLine)
        OnGlideTick(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Removes the completed cut trail and resets trail tracking.
    ''' </summary>
    Public Sub ClearTracking()
        StopGlide()
        If _completedTrailLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_completedTrailLines) Then
            _toolpathGroup.Children.Remove(_completedTrailLines)
        End If
        _completedTrailLines = Nothing
        _trailPoints = Nothing

        _trailSegmentIndex = -1
        _trailLineIndex = -1

        If _cutViewHeightmap IsNot Nothing Then
            _cutViewHeightmap.InvalidateCache()
        End If
    End Sub

#End Region

#Region "3D Tool Model (CNC endmill)"

    ''' <summary>
    ''' Show the 3D tool model.
    ''' </summary>
    Public Property ShowToolModel As Boolean
        Get
            Return _showToolModel
        End Get
        Set(value As Boolean)
            _showToolModel = value
            If Not value Then
                RemoveToolModel()
                Return
            End If
            ' Place the model at the current position
            If _builder IsNot Nothing AndAlso Not IsSurfaceMarkingJobType() Then
                Dim li = If(_scrubMode, _scrubLineIndex, Math.Max(0, _builder.LineCount - 1))
                UpdateToolModel(li)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Position the 3D tool model at the tool position of a G-Code line.
    ''' Also updates the tool position readout.
    ''' </summary>
    Public Sub UpdateToolModel(lineIndex As Integer)
        ' Always update the position readout regardless of tool model visibility
        UpdatePositionReadout(lineIndex)

        ' The position readout above is still updated even when the tool model is hidden.
        If Not _showToolModel OrElse _builder Is Nothing Then Return

        If IsSurfaceMarkingJobType() Then
            RemoveToolModel()
            Return
        End If

        Dim pos = _builder.GetPositionAtLine(lineIndex)
        Dim toolNum = _builder.GetToolAtLine(lineIndex)
        PositionToolModelAt(pos, toolNum)
    End Sub

    ''' <summary>
    ''' Move the tool model to the live tool position (absolute machine
    ''' coordinates) during real-time execution.
    ''' </summary>
    Public Sub SetLiveToolPosition(x As Double, y As Double, z As Double)
        If Not _showToolModel OrElse _builder Is Nothing Then Return
        If IsSurfaceMarkingJobType() Then
            RemoveToolModel()
            Return
        End If
        ' Use the current tool number from the last model build
        Dim toolNum As Integer = _toolModelToolNum
        ' Before any model has been built, this uses the first tool of the program, or tool 0 if
        ' there are none.
        If toolNum < 0 Then
            ' If not yet set, use the first tool in the list
            toolNum = If(_builder.ToolNumbers.Count > 0, _builder.ToolNumbers(0), 0)
        End If

        PositionToolModelAt(New Point3D(x, y, z), toolNum)
    End Sub

    Private Sub PositionToolModelAt(pos As Point3D, toolNum As Integer)
        ' Tool dimensions from the tool's cut profile, or the cut view defaults
        Dim toolDiameter As Double = _cutViewEndmillDiam
        Dim toolType As CutToolType = _cutViewToolType
        Dim vBitAngle As Double = _cutViewVBitAngle
        Dim tipRadius As Double = 0
        Dim tipFlat As Double = 0
        Dim profileRadii As Double() = Nothing
        Dim profileCutLen As Double = 0

        ' Values from a tool's cut profile override the Cut View defaults field by field. Tools
        ' without a profile use the defaults with no tip radius or flat.
        If _cutViewToolProfiles IsNot Nothing AndAlso _cutViewToolProfiles.ContainsKey(toolNum) Then
            Dim prof = _cutViewToolProfiles(toolNum)
            toolDiameter = prof.Diameter
            toolType = prof.ToolType
            vBitAngle = prof.VBitAngle
            tipRadius = prof.TipRadius
            tipFlat = prof.TipFlat
            profileRadii = prof.ProfileRadii
            profileCutLen = prof.ProfileCutLength
        End If

        ' A zero or negative diameter is drawn as 3 mm.
        If toolDiameter <= 0 Then toolDiameter = 3.0

        ' Shaft extends from the tip well past the stock so it's always visible.
        Dim shaftLen As Double = Math.Max(10, Math.Abs(_builder.MinZ) * 1.1)
        Dim radius As Double = toolDiameter / 2
        ' The cached mesh is keyed by tool number only. A new default diameter or tool type shows
        ' only after the tool number changes or SetToolProfiles clears the cache.
        If toolNum <> _toolModelToolNum OrElse _toolModelMesh Is Nothing Then
            _toolModelToolNum = toolNum
            _toolModelMesh = BuildToolMesh(radius, shaftLen, toolType, vBitAngle,
                                           tipRadius, tipFlat, profileRadii, profileCutLen)
        End If

        ' Remove old wrapper and create a new one with updated transform
        RemoveToolModel()

        Dim tg = New Transform3DGroup()
        tg.Children.Add(New TranslateTransform3D(pos.X, pos.Y, pos.Z))

        _toolModelVisual = New ModelVisual3D() With {
            .Content = _toolModelMesh,
            .Transform = tg
        }
        _toolpathGroup.Children.Add(_toolModelVisual)
    End Sub

    ''' <summary>
    ''' Build a tool mesh with the tip at local origin, shaft extending along +Z.
    ''' The caller translates this mesh to the G-Code tip position.
    ''' </summary>
    Private Function BuildToolMesh(radius As Double, shaftLength As Double,
                                   toolType As CutToolType, vBitAngle As Double,
                                   Optional tipRadius As Double = 0,
                                   Optional tipFlat As Double = 0,
                                   Optional profileRadii As Double() = Nothing,
                                   Optional profileCutLen As Double = 0) As GeometryModel3D
        Dim mb = New HelixToolkit.Wpf.MeshBuilder(False, False, False)
        Dim sides As Integer = 24

        If toolType = CutToolType.Custom Then
            ' A custom profile with fewer than two radii or a zero cut length cannot be swept, so
            ' it is drawn as a flat endmill.
            If profileRadii Is Nothing OrElse profileRadii.Length < 2 OrElse profileCutLen <= 0 Then
                toolType = CutToolType.Flat
            End If
        End If

        ' The shank is at least 2 in radius, so small tools still show a visible shaft. For
        ' example, a 1 mm tool has a 0.5 tip radius and a 2 shank.
        Dim shaftR As Double = Math.Max(radius, 2.0)

        Select Case toolType
            Case CutToolType.TaperBall
                ' Only taper angles between 0 and 60 degrees are used. Any other value is drawn as
                ' 12 degrees. The half angle is in radians, so 10 degrees gives 0.0873.
                Dim halfAngleRad As Double = If(vBitAngle > 0 AndAlso vBitAngle < 60, vBitAngle, 12.0) / 2 * Math.PI / 180.0
                ' With no tip radius given, this uses half the tool radius, with a minimum of 0.4.
                Dim tipR As Double = If(tipRadius > 0, tipRadius, Math.Max(radius * 0.5, 0.4))
                mb.AddSphere(New Point3D(0, 0, tipR), tipR, sides, sides)

                ' This is where a cone of that half angle touches the ball: height r(1 - sin θ)
                ' and radius r cos θ. For example, r = 0.5 and θ = 5 degrees give a height of
                ' 0.456 and a radius of 0.498.
                Dim rimZ As Double = tipR * (1 - Math.Sin(halfAngleRad))
                Dim rimR As Double = tipR * Math.Cos(halfAngleRad)
                ' The cone height brings the rim radius out to the shank radius. For example, (2 -
                ' 0.498) / tan 5 degrees is about 17.2. The 0.0001 floor keeps a zero angle from
                ' dividing by zero, and the height is never less than 1.
                Dim coneH As Double = (shaftR - rimR) / Math.Max(0.0001, Math.Tan(halfAngleRad))
                If coneH < 1.0 Then coneH = 1.0
                mb.AddCone(New Point3D(0, 0, rimZ), New Vector3D(0, 0, 1),
                           rimR, shaftR, coneH, False, True, sides)

                mb.AddCylinder(New Point3D(0, 0, rimZ + coneH),
                               New Point3D(0, 0, rimZ + coneH + shaftLength),
                               shaftR, sides)

            Case CutToolType.Ballnose
                ' The sphere centre sits one radius up, so the bottom of the ball is at the tip, Z
                ' = 0.
                mb.AddSphere(New Point3D(0, 0, radius), radius, sides, sides)
                Dim prevTopZ As Double = radius
                If shaftR > radius + 0.001 Then
                    mb.AddCone(New Point3D(0, 0, prevTopZ), New Vector3D(0, 0, 1),
                               radius, shaftR, 1.0, False, True, sides)
                    prevTopZ += 1.0
                End If
                mb.AddCylinder(New Point3D(0, 0, prevTopZ),
                               New Point3D(0, 0, prevTopZ + shaftLength),
                               shaftR, sides)

            Case CutToolType.VBit
                ' Angles outside 0 to 180 degrees are drawn as 90 degrees. For example, with a
                ' shank radius of 2, 90 degrees gives a cone height of 2 and 60 degrees gives
                ' 3.46.
                Dim coneAngle As Double = If(vBitAngle > 0 AndAlso vBitAngle < 180, vBitAngle, 90.0)
                Dim halfAngleRad As Double = coneAngle / 2 * Math.PI / 180.0

                Dim tipR As Double = tipFlat * 0.5
                ' A flat at the tip is used only when its radius is positive and smaller than the
                ' shank. Otherwise the cone comes to a point.
                If tipR <= 0 OrElse tipR >= shaftR Then tipR = 0

                Dim coneH As Double = (shaftR - tipR) / Math.Max(0.0001, Math.Tan(halfAngleRad))
                If coneH < 1.0 Then coneH = 1.0

                ' The bottom is capped only when there is a flat tip. A pointed cone needs no cap.
                mb.AddCone(New Point3D(0, 0, 0), New Vector3D(0, 0, 1),
                           tipR, shaftR, coneH, (tipR > 0), True, sides)

                mb.AddCylinder(New Point3D(0, 0, coneH),
                               New Point3D(0, 0, coneH + shaftLength),
                               shaftR, sides)

            Case CutToolType.Custom
                Dim steps As Integer = profileRadii.Length
                ' The radii are spaced evenly over the cut length. For example, 5 radii over 10 mm
                ' gives 2.5 mm steps. The check above guarantees at least 2 radii, so steps - 1 is
                ' never zero.
                Dim stepH As Double = profileCutLen / (steps - 1)
                For seg As Integer = 0 To steps - 2
                    Dim z0R As Double = Math.Max(0, profileRadii(seg))
                    Dim z1R As Double = Math.Max(0, profileRadii(seg + 1))
                    ' Sections where both ends have about zero radius are skipped. Only the first
                    ' section can get a bottom cap.
                    If z0R > 0.0001 OrElse z1R > 0.0001 Then
                        mb.AddCone(New Point3D(0, 0, seg * stepH), New Vector3D(0, 0, 1),
                                   z0R, z1R, stepH, seg = 0 AndAlso z0R > 0.0001, False, sides)
                    End If
                Next
                Dim topZ As Double = profileCutLen
                Dim lastR As Double = Math.Max(0, profileRadii(steps - 1))
                ' A 0.75 high flare joins a narrower cutter to the wider shank.
                If shaftR > lastR + 0.001 Then
                    mb.AddCone(New Point3D(0, 0, topZ), New Vector3D(0, 0, 1),
                               lastR, shaftR, 0.75, False, True, sides)
                    topZ += 0.75
                End If
                mb.AddCylinder(New Point3D(0, 0, topZ),
                               New Point3D(0, 0, topZ + shaftLength),
                               shaftR, sides, True, True)

            Case Else ' Flat (and fallback)
                ' The cutting part is at least 1 high, or one radius if that is larger.
                Dim minCylH As Double = Math.Max(1.0, radius)
                mb.AddCylinder(New Point3D(0, 0, 0),
                               New Point3D(0, 0, minCylH),
                               radius, sides, True, True)
                Dim prevTopZ As Double = minCylH
                If shaftR > radius + 0.001 Then
                    mb.AddCone(New Point3D(0, 0, prevTopZ), New Vector3D(0, 0, 1),
                               radius, shaftR, 0.75, False, True, sides)
                    prevTopZ += 0.75
                End If
                mb.AddCylinder(New Point3D(0, 0, prevTopZ),
                               New Point3D(0, 0, prevTopZ + shaftLength),
                               shaftR, sides, True, True)
        End Select

        Dim mesh = mb.ToMesh(False)

        ' Material: bluish-gray diffuse + specular highlights
        Dim brush = New SolidColorBrush(Color.FromRgb(180, 185, 190))
        Dim mg = New MaterialGroup()
        mg.Children.Add(New DiffuseMaterial(brush))
        mg.Children.Add(New SpecularMaterial(Brushes.White, 60))

        ' The back faces get the same material, so inside faces show where the mesh is open.
        Return New GeometryModel3D(mesh, mg) With {
            .BackMaterial = New DiffuseMaterial(brush)
        }
    End Function

    Private Sub RemoveToolModel()
        If _toolModelVisual IsNot Nothing Then
            If _toolpathGroup.Children.Contains(_toolModelVisual) Then
                _toolpathGroup.Children.Remove(_toolModelVisual)
            End If
            _toolModelVisual = Nothing
        End If
    End Sub

#End Region

#Region "Readouts"

    ''' <summary>Update the readouts for a scrubbed line.</summary>
    Public Sub UpdateScrubReadouts(lineIndex As Integer)
        UpdatePositionReadout(lineIndex)
    End Sub

    ''' <summary>Intra-line interpolated position update (readouts and
    ''' tool model).</summary>
    Public Sub UpdateSimPosition(lineIndex As Integer, fraction As Double, elapsedSeconds As Double)
        If _builder Is Nothing Then Return

        Dim found As Boolean = False
        Dim pt = _builder.GetInterpolatedPositionAtLine(lineIndex, fraction, found)
        ' When the line has no segment, the readouts use GetPositionAtLine, the last move's end
        ' position.
        If Not found Then pt = _builder.GetPositionAtLine(lineIndex)

        UpdateReadoutsAt(pt, elapsedSeconds)
        PlaceToolModelForLine(lineIndex, pt)
    End Sub

    ''' <summary>Ensure the glide timer exists.</summary>
    Private Sub EnsureGlideTimer()
        If _glideTimer Is Nothing Then
            _glideTimer = New DispatcherTimer() With {
                .Interval = TimeSpan.FromMilliseconds(33)   ' ~30 fps glide
            }
            AddHandler _glideTimer.Tick, AddressOf OnGlideTick
        End If
    End Sub

    ''' <summary>Anchor the glide to a new G-Code line and reset the animation clock.</summary>
    Private Sub AnchorGlide(lineIndex As Integer)
        If _builder Is Nothing Then Return
        ' Calling this again with the same line keeps the running clock. Only a new line restarts
        ' the glide from the line's start.
        If lineIndex = _glideLine Then Return   ' already animating this line
        _glideLine = lineIndex
        _glideStartUtc = DateTime.UtcNow
        ' Sets a floor of 0.05 s, so zero-length or unestimated lines still produce a finite
        ' fraction in OnGlideTick.
        _glideDurationSec = Math.Max(0.05, _builder.LineDurationSeconds(lineIndex))
        EnsureGlideTimer()
        If Not _glideTimer.IsEnabled Then _glideTimer.Start()
    End Sub

    Private Sub StopGlide()
        If _glideTimer IsNot Nothing Then _glideTimer.Stop()
        _glideLine = -1
    End Sub

    Private Sub OnGlideTick(ByVal sender As Object, ByVal e As EventArgs)
        If _builder Is Nothing OrElse _glideLine < 0 Then
            StopGlide()
            Return
        End If

        ' Fraction of the current line that has elapsed in real time, capped at 1 so the tool
        ' stops at the line end. For example, 0.5 s into a 2 s line gives 0.25. _glideDurationSec
        ' is at least 0.05, so this never divides by zero.
        Dim fraction = (DateTime.UtcNow - _glideStartUtc).TotalSeconds / _glideDurationSec
        If fraction > 1.0 Then fraction = 1.0

        Dim found As Boolean = False
        Dim pt = _builder.GetInterpolatedPositionAtLine(_glideLine, fraction, found)
        ' When the line has no segment, this tick leaves the readouts and
        ' the tool model where they are.
        If Not found Then Return

        ' Estimated current job time: line start time + elapsed part of the line.
        Dim elapsedSeconds = _builder.LineStartSeconds(_glideLine) +
                              fraction * _builder.LineDurationSeconds(_glideLine)

        UpdateReadoutsAt(pt, elapsedSeconds)
        PlaceToolModelForLine(_glideLine, pt)
    End Sub

    ''' <summary>
    ''' Update the top-left readouts (position + job time) at an explicit
    ''' point and elapsed time.
    ''' </summary>
    Private Sub UpdateReadoutsAt(p As Point3D, elapsedSeconds As Double)
        ' Position readout
        If _toolPosText IsNot Nothing Then
            _toolPosText.Text = FormatPositionReadout(p)
            Canvas.SetLeft(_toolPosText, 10)
            Canvas.SetTop(_toolPosText, 8)
            _toolPosText.Visibility = Windows.Visibility.Visible
        End If

        ' Job time readout
        If _jobTimeText IsNot Nothing Then
            Dim total = If(_builder IsNot Nothing, _builder.TotalEstimatedSeconds, 0.0)
            ' Totals under half a second hide the readout.
            If total < 0.5 Then
                _jobTimeText.Visibility = Windows.Visibility.Collapsed
            Else
                ' Elapsed time is capped at the total, so the percentage never goes past 100. For
                ' example, 90 s of 360 s gives 25.
                Dim pct = CInt(100 * Math.Min(elapsedSeconds, total) / total)
                _jobTimeText.Text = "Job time: " & FormatJobTime(elapsedSeconds) &
                                    " / " & FormatJobTime(total) & "  (" & pct.ToString(Globalization.CultureInfo.InvariantCulture) & "%)"
                Canvas.SetLeft(_jobTimeText, 10)
                Canvas.SetTop(_jobTimeText, 30)
                _jobTimeText.Visibility = Windows.Visibility.Visible
            End If
        End If
    End Sub

    ''' <summary>
    ''' Move the 3D tool model to the given position for a line.
    ''' No-op when the tool model is hidden or for surface marking jobs.
    ''' </summary>
    Private Sub PlaceToolModelForLine(lineIndex As Integer, p As Point3D)
        If Not _showToolModel Then Return
        If _builder Is Nothing OrElse IsSurfaceMarkingJobType() Then Return
        Dim toolNum = GetToolAtLine(lineIndex)
        PositionToolModelAt(p, toolNum)
    End Sub

    ''' <summary>
    ''' Update the position readout to show the tool's X/Y/Z at the given
    ''' G-Code line.
    ''' </summary>
    Private Sub UpdatePositionReadout(lineIndex As Integer)
        ' Keep the job-time readout in step with the position readout.
        UpdateJobTimeReadout(lineIndex)
        ' Remember the line index so unit-preference changes can re-render
        ' the readout.
        _lastReadoutLine = lineIndex
        If _toolPosText Is Nothing Then Return
        If _builder Is Nothing OrElse lineIndex < 0 Then
            _toolPosText.Visibility = Windows.Visibility.Collapsed
            Return
        End If

        Dim p = _builder.GetPositionAtLine(lineIndex)
        _toolPosText.Text = FormatPositionReadout(p)

        Canvas.SetLeft(_toolPosText, 10)
        Canvas.SetTop(_toolPosText, 8)
        _toolPosText.Visibility = Windows.Visibility.Visible
    End Sub

    ' Position readout text in the current display unit
    Private Function FormatPositionReadout(p As Point3D) As String
        If DisplayImperial() Then
            ' Uses 25.4 mm per inch and four decimals for inches, against three for mm. The
            ' invariant culture keeps '.' as the decimal point.
            Return String.Format(Globalization.CultureInfo.InvariantCulture,
                                 "X {0,9:0.0000}   Y {1,9:0.0000}   Z {2,9:0.0000}  in",
                                 p.X / 25.4, p.Y / 25.4, p.Z / 25.4)
        End If
        Return String.Format(Globalization.CultureInfo.InvariantCulture,
                             "X {0,9:0.000}   Y {1,9:0.000}   Z {2,9:0.000}  mm",
                             p.X, p.Y, p.Z)
    End Function

    ' Human-readable job-time string.  m:ss below one hour, h:mm:ss above.
    Private Shared Function FormatJobTime(seconds As Double) As String
        If seconds < 0 Then seconds = 0
        ' Rounds to whole seconds first. For example, 3599.6 s shows 1:00:00, and 59.6 s shows
        ' 1:00. Hours come from TotalHours, so 25 h shows 25:00:00, not 1:00:00.
        Dim span = TimeSpan.FromSeconds(Math.Round(seconds))
        If span.TotalHours >= 1 Then
            Return String.Format(Globalization.CultureInfo.InvariantCulture,
                                 "{0}:{1:00}:{2:00}",
                                 CInt(Math.Floor(span.TotalHours)),
                                 span.Minutes, span.Seconds)
        Else
            Return String.Format(Globalization.CultureInfo.InvariantCulture,
                                 "{0}:{1:00}",
                                 span.Minutes, span.Seconds)
        End If
    End Function

    ''' <summary>
    ''' Update the job-time readout. When lineIndex &lt; 0, shows the total
    ''' time. When &gt;= 0, shows elapsed / total plus percent.
    ''' Hidden when no usable total is available.
    ''' </summary>
    Private Sub UpdateJobTimeReadout(lineIndex As Integer)
        If _jobTimeText Is Nothing Then Return

        Dim total As Double = If(_builder IsNot Nothing, _builder.TotalEstimatedSeconds, 0.0)
        If total < 0.5 Then
            ' No useful total — hide the readout entirely.
            _jobTimeText.Visibility = Windows.Visibility.Collapsed
            Return
        End If

        If lineIndex < 0 Then
            _jobTimeText.Text = "Job time: " & FormatJobTime(total)
        Else
            Dim elapsed As Double = _builder.EstimatedSecondsAtLine(lineIndex)
            Dim pct As Integer = CInt(100 * Math.Min(elapsed, total) / total)
            _jobTimeText.Text = "Job time: " & FormatJobTime(elapsed) &
                                 " / " & FormatJobTime(total) &
                                 "  (" & pct.ToString(Globalization.CultureInfo.InvariantCulture) & "%)"
        End If

        ' Below the tool position readout while scrubbing, at the top
        ' when showing the full-program total.
        Canvas.SetLeft(_jobTimeText, 10)
        ' The total alone takes the top slot at 8 because no position readout is shown. With a
        ' line it moves down to 30, under the position.
        Canvas.SetTop(_jobTimeText, If(lineIndex < 0, 8, 30))
        _jobTimeText.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Show the click-selected segment's line number, source text, and
    ''' feed rate in the top-right overlay corner.  Hides the readout when
    ''' segIndex is out of range or the geometry builder is unavailable.
    ''' </summary>
    Private Sub ShowSelectedSegmentInfo(segIndex As Integer)
        If _selInfoText Is Nothing Then Return
        ' Line info is not shown in Cut View, where the lines are hidden.
        If _cutViewEnabled OrElse _builder Is Nothing OrElse segIndex < 0 OrElse
           segIndex >= _builder.CutSegments.Count Then
            ClearSelectedSegmentInfo()
            Return
        End If
        _selInfoSegIndex = segIndex

        Dim seg = _builder.CutSegments(segIndex)
        Dim gcodeLine As Integer = -1
        ' The line map is bounds-checked separately. Segments with no mapped line show "Line ?".
        If segIndex < _builder.CutSegmentLineMap.Count Then
            gcodeLine = _builder.CutSegmentLineMap(segIndex)
        End If

        ' Trimmed raw G-Code text of the line
        Dim srcText As String = ""
        If gcodeLine >= 0 AndAlso _builder.SourceLines IsNot Nothing AndAlso
           gcodeLine < _builder.SourceLines.Count Then
            srcText = If(_builder.SourceLines(gcodeLine), "").Trim()
        End If

        Dim feedText As String
        If seg.FeedRate > 0 Then
            If DisplayImperial() Then
                ' The feed is stored in mm/min. For example, 1270 mm/min shows as 50 in/min.
                feedText = String.Format(Globalization.CultureInfo.InvariantCulture,
                                         "Feed: {0:0.###} in/min", seg.FeedRate / 25.4)
            Else
                feedText = String.Format(Globalization.CultureInfo.InvariantCulture,
                                         "Feed: {0:0.###} mm/min", seg.FeedRate)
            End If
        Else
            feedText = "Feed: not set"
        End If

        Dim lineNumText As String = If(gcodeLine >= 0,
                                        "Line " & (gcodeLine + 1).ToString(Globalization.CultureInfo.InvariantCulture),
                                        "Line ?")
        Dim sb As New System.Text.StringBuilder()
        sb.Append(lineNumText)
        If srcText.Length > 0 Then
            sb.Append(vbLf)
            sb.Append(srcText)
        End If
        sb.Append(vbLf)
        sb.Append(feedText)

        _selInfoText.Text = sb.ToString()
        Canvas.SetRight(_selInfoText, 10)
        Canvas.SetTop(_selInfoText, 34)
        _selInfoText.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub ClearSelectedSegmentInfo()
        _selInfoSegIndex = -1
        If _selInfoText IsNot Nothing Then _selInfoText.Visibility = Windows.Visibility.Collapsed
    End Sub

#End Region

#Region "Tool Visibility"

    ''' <summary>Add child to parent if visible, else remove if present.</summary>
    Private Sub SetChildVisible(child As Visual3D, parent As ModelVisual3D, visible As Boolean)
        If visible Then
            If Not parent.Children.Contains(child) Then parent.Children.Add(child)
        Else
            If parent.Children.Contains(child) Then parent.Children.Remove(child)
        End If
    End Sub

    ''' <summary>Show/hide the gray rapid-move lines. Default: on.</summary>
    Public Property ShowRapids As Boolean
        Get
            Return _showRapids
        End Get
        Set(value As Boolean)
            _showRapids = value
            ' Cut View keeps every rapid hidden, and scrub mode redraws its own rapids.
            If _cutViewEnabled Then Return
            If _scrubMode Then
                Dim li = _scrubLineIndex
                ' ShowUpToLine returns early while scrubbing at the same index.
                _scrubMode = False
                ShowUpToLine(li)
            ElseIf _rapidLines IsNot Nothing Then
                SetChildVisible(_rapidLines, _toolpathGroup, value)
            End If
        End Set
    End Property

    ''' <summary>Show/hide cut lines for a specific tool number.</summary>
    Public Sub SetToolVisible(toolNumber As Integer, visible As Boolean)
        ' Unknown tool numbers are ignored, and no visibility entry is created for them.
        If _toolCutLines.ContainsKey(toolNumber) Then
            _toolVisibility(toolNumber) = visible
            ' The engrave lines leave out hidden tools, so they are built again on next use.
            If _engraveCutLines IsNot Nothing Then
                For Each lv In _engraveCutLines
                    If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
                Next
                _engraveCutLines = Nothing
            End If
            ' Cut View shows no full-program lines (surface marking shows engrave lines), and
            ' scrub mode redraws its own lines without hidden tools.
            If _cutViewEnabled Then
                If IsSurfaceMarkingJobType() Then ApplyEngravePaletteToCutLines()
                Return
            End If
            If _scrubMode Then
                Dim li = _scrubLineIndex
                _scrubMode = False
                ShowUpToLine(li)
                Return
            End If
            For Each lv In _toolCutLines(toolNumber)
                If visible Then
                    If Not _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Add(lv)
                Else
                    If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
                End If
            Next
        End If
    End Sub

    ''' <summary>Returns True if the last loaded G-Code was a laser job.</summary>
    Public ReadOnly Property IsLaserMode As Boolean
        Get
            Return _isLaserMode
        End Get
    End Property

    ''' <summary>The job type derived from analysis.</summary>
    Public ReadOnly Property DetectedJobType As JobType
        Get
            Return If(_builder Is Nothing, JobType.Unknown, _builder.DetectedJobType)
        End Get
    End Property

    ''' <summary>
    ''' Returns the effective job type: the header-declared job type if any,
    ''' else the manual override, else the detected job type, else Router.
    ''' </summary>
    Public ReadOnly Property EffectiveJobType As JobType
        Get
            ' The order of precedence is header declaration, then manual override, then detected
            ' type, then Router.
            If _builder IsNot Nothing AndAlso _builder.HeaderJobType <> JobType.Unknown Then
                Return _builder.HeaderJobType
            End If
            ' Manual override, if set
            If JobTypeOverride <> JobType.Unknown Then
                Return JobTypeOverride
            End If
            Dim jt = DetectedJobType
            If jt <> JobType.Unknown Then Return jt
            Return JobType.Router
        End Get
    End Property

    ''' <summary>Returns True if the job is a Surface Marking job.</summary>
    Public ReadOnly Property IsSurfaceMarking As Boolean
        Get
            Return IsSurfaceMarkingJobType()
        End Get
    End Property

    ''' <summary>Distinct tool numbers in toolpath order.</summary>
    Public ReadOnly Property ToolNumbers As List(Of Integer)
        Get
            If _builder Is Nothing Then Return New List(Of Integer)()
            Return _builder.ToolNumbers
        End Get
    End Property

    ''' <summary>
    ''' Return the tool number at a given G-Code line index.
    ''' </summary>
    Public Function GetToolAtLine(ByVal lineIndex As Integer) As Integer
        If _builder Is Nothing Then Return 0
        Return _builder.GetToolAtLine(lineIndex)
    End Function

    ' Representative color per tool, for the UI layer
    Public ReadOnly Property ToolColors As Dictionary(Of Integer, Color)
        Get
            ' This is the live dictionary. It is cleared and refilled on every LoadGeometry.
            Return _toolColors
        End Get
    End Property

    ''' <summary>
    ''' Show/hide the grid lines.
    ''' </summary>
    Public Property ShowGrid As Boolean
        Get
            Return _showGrid
        End Get
        Set(value As Boolean)
            _showGrid = value
            If _gridLines IsNot Nothing Then
                _gridLines.Visible = value
            End If
        End Set
    End Property

    ' Machine view - when True the bed outline is sized to the hardware bed;
    ' when False the grid plane matches the geometry extents instead.
    Public Property MachineViewEnabled As Boolean
        Get
            Return _machineViewEnabled
        End Get
        Set(value As Boolean)
            ' Setting the same value skips the reload, and with it the reframing zoom.
            If _machineViewEnabled = value Then Exit Property
            _machineViewEnabled = value
            ' Reload geometry so both bed outline and grid plane recalculate, keeping the scrub
            ' position. Without geometry, turning the view on draws the stored bed.
            If _builder IsNot Nothing Then
                Dim wasScrubbing = _scrubMode
                Dim prevIdx = _scrubLineIndex
                LoadGeometry(_builder)
                If wasScrubbing Then ShowUpToLine(prevIdx)
            ElseIf value Then
                SetMachineBed(_machineSizeX, _machineSizeY, _homingInvertX, _homingInvertY)
            End If
        End Set
    End Property

#End Region

#Region "Hover Tracking"

    ' Handles mouse movement to find and highlight the closest cut segment.
    Private Sub OnViewportMouseMove(sender As Object, e As MouseEventArgs)
        If _cutViewEnabled Then Return
        Dim nowUtc = DateTime.UtcNow
        ' Each test projects every cut segment, so hit tests run at most once every 50 ms, about
        ' 20 per second.
        If (nowUtc - _lastHitTestUtc).TotalMilliseconds < 50 Then Return
        _lastHitTestUtc = nowUtc

        If _builder Is Nothing OrElse _builder.CutSegments.Count = 0 Then Return

        Dim mousePos = e.GetPosition(_viewport)
        Dim closestIndex = FindClosestSegment(mousePos)

        ' The highlight is redrawn only when the hovered segment changes. Moving within the same
        ' segment does nothing.
        If closestIndex >= 0 AndAlso closestIndex <> _hoveredSegmentIndex Then
            _hoveredSegmentIndex = closestIndex
            Dim seg = _builder.CutSegments(closestIndex)
            ShowHighlight(seg.P1, seg.P2)
        ElseIf closestIndex < 0 AndAlso _hoveredSegmentIndex >= 0 Then
            _hoveredSegmentIndex = -1
            ClearHighlight()
        End If
    End Sub

    Private Sub OnViewportMouseLeave(sender As Object, e As MouseEventArgs)
        _hoveredSegmentIndex = -1
        ClearHighlight()
    End Sub

    Private Sub OnViewportMouseDown(sender As Object, e As MouseButtonEventArgs)
        ' A click away from any segment is not marked handled, so it still reaches the viewport's
        ' own rotate and pan handling.
        If _hoveredSegmentIndex < 0 OrElse _builder Is Nothing Then
            ClearSelectedSegmentInfo()
            Return
        End If
        ' LineClicked carries the zero-based line index. The overlay shows it as 1-based.
        Dim lineIdx = _builder.CutSegmentLineMap(_hoveredSegmentIndex)
        RaiseEvent LineClicked(lineIdx)
        ShowSelectedSegmentInfo(_hoveredSegmentIndex)
        ' Marking the preview event handled stops the click from also starting a camera drag.
        e.Handled = True
    End Sub

    Private Function FindClosestSegment(mousePos As Point) As Integer
        Dim viewport3d = _viewport.Viewport
        If viewport3d Is Nothing Then Return -1

        Dim bestDist As Double = Double.MaxValue
        Dim bestIndex As Integer = -1

        For i As Integer = 0 To _builder.CutSegments.Count - 1
            Dim seg = _builder.CutSegments(i)
            If _toolVisibility.ContainsKey(seg.ToolNumber) AndAlso Not _toolVisibility(seg.ToolNumber) Then
                Continue For
            End If

            ' Segments are stored in toolpath-group coordinates, but projection happens in
            ' viewport space. The work offset is therefore added by hand, matching the group's
            ' translate transform.
            Dim midPoint As New Point3D(
                (seg.P1.X + seg.P2.X) / 2 + _wcoX,
                (seg.P1.Y + seg.P2.Y) / 2 + _wcoY,
                (seg.P1.Z + seg.P2.Z) / 2 + _wcoZ)

            ' Only the segment midpoint is tested. On a long segment, the cursor must be within 8
            ' px of its middle, not of any point along it.
            Dim screenPos = HelixToolkit.Wpf.Viewport3DHelper.Point3DtoPoint2D(viewport3d, midPoint)
            Dim dx = screenPos.X - mousePos.X
            Dim dy = screenPos.Y - mousePos.Y
            Dim dist = Math.Sqrt(dx * dx + dy * dy)

            If dist < bestDist Then
                bestDist = dist
                bestIndex = i
            End If
        Next

        ' Eight-pixel threshold
        If bestDist <= 8 Then
            Return bestIndex
        End If

        Return -1
    End Function

    Private Sub ShowHighlight(p1 As Point3D, p2 As Point3D)
        If _highlightLine Is Nothing Then
            _highlightLine = New LinesVisual3D() With {
                .Color = Color.FromRgb(255, 255, 100),
                .Thickness = 4
            }
        End If

        Dim points As New Point3DCollection(2)
        points.Add(p1)
        points.Add(p2)
        _highlightLine.Points = points

        If Not _toolpathGroup.Children.Contains(_highlightLine) Then
            _toolpathGroup.Children.Add(_highlightLine)
        End If
    End Sub

    Private Sub ClearHighlight()
        ' The hovered segment goes with its highlight, so a later click cannot use a stale index.
        _hoveredSegmentIndex = -1
        If _highlightLine IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_highlightLine) Then
            _toolpathGroup.Children.Remove(_highlightLine)
        End If
    End Sub

#End Region

#Region "Cut View"

    ''' <summary>
    ''' Enable or disable the Cut View (simulated material removal).
    ''' </summary>
    Public Sub SetCutView(enabled As Boolean, endmillDiam As Double, margin As Double,
            stockColor As Color, Optional toolType As CutToolType = CutToolType.Flat,
            Optional vBitAngle As Double = 90.0,
            Optional resolution As CutViewResolution = CutViewResolution.Medium,
            Optional customCellSize As Double = 0,
            Optional z0AtBed As Boolean = False,
            Optional stockThickness As Double = 0.0)
        _cutViewEndmillDiam = endmillDiam
        _cutViewMargin = margin
        _cutViewColor = stockColor
        _cutViewEnabled = enabled
        _cutViewToolType = toolType
        _cutViewVBitAngle = vBitAngle
        _cutViewResolution = resolution
        _cutViewCustomCellSize = customCellSize
        _cutViewZ0AtBed = z0AtBed
        _cutViewStockThickness = stockThickness
        ' Clear click and hover info before toggling modes.
        ClearSelectedSegmentInfo()
        ClearHighlight()

        ' When Cut View is enabled before any geometry is loaded, only the settings are stored.
        ' The heightmap is then created in LoadGeometry.
        If enabled AndAlso _builder IsNot Nothing Then
            ' Create a new heightmap at the given resolution
            _cutViewHeightmap = New CutViewHeightmap(
                _builder.BoundsMin, _builder.BoundsMax,
                margin, endmillDiam, stockColor,
                toolType, vBitAngle,
                _cutViewToolProfiles, resolution, _cutViewCustomCellSize, _cutViewZ0AtBed, _cutViewStockThickness)
            _cutViewHeightmap.PreCarvedRegions = _preCarvedRegions

            RebuildCutViewMesh()
            ' Surface marking keeps the cut lines above the stock mesh and only hides the rapids.
            If IsSurfaceMarkingJobType() Then
                ' Surface marking: keep the cut lines, in engrave colors
                HideRapidsOnly()
                ApplyEngravePaletteToCutLines()
            Else
                HideAllLineVisuals()
            End If

            _isCutViewActive = True
            UpdateHeadLight()
        Else
            _isCutViewActive = False
            UpdateHeadLight()

            ' Restore the normal cut line colors
            RestoreMeshPaletteOnCutLines()
            If _cutViewModel IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_cutViewModel) Then
                _toolpathGroup.Children.Remove(_cutViewModel)
            End If
            _cutViewModel = Nothing
            _cutViewHeightmap = Nothing

            ' Restore line visuals
            If _scrubMode Then
                Dim li = _scrubLineIndex
                ' ShowUpToLine returns early when it is already scrubbing at the same index.
                ' Clearing the flag forces a full rebuild, and it also removes the full-program
                ' lines that were just restored.
                _scrubMode = False
                ShowUpToLine(li)
            Else
                ' This branch only adds lines back. Hidden tools stay out, as
                ' RestoreMeshPaletteOnCutLines skips them too.
                For Each kvp In _toolCutLines
                    Dim show = Not _toolVisibility.ContainsKey(kvp.Key) OrElse _toolVisibility(kvp.Key)
                    For Each lv In kvp.Value
                        If show AndAlso Not _toolpathGroup.Children.Contains(lv) Then
                            _toolpathGroup.Children.Add(lv)
                        End If
                    Next
                Next
                If _showRapids AndAlso _rapidLines IsNot Nothing AndAlso Not _toolpathGroup.Children.Contains(_rapidLines) Then
                    ' Rapids come back only if they are switched on.
                    _toolpathGroup.Children.Add(_rapidLines)
                End If
            End If
        End If
    End Sub

    Private Sub RebuildCutViewMesh()
        If _cutViewHeightmap Is Nothing OrElse _builder Is Nothing Then Return
        Dim heightmap = _cutViewHeightmap

        ' When scrubbing is active, only apply segments up to the scrub line
        Dim maxLineIdx = If(_scrubMode, _scrubLineIndex, Integer.MaxValue)

        heightmap.ApplySegments(_builder.CutSegments, _builder.CutSegmentLineMap, maxLineIdx)

        ' Build three meshes (uncut stock, cut floor, cut walls)
        Dim uncutMesh As MeshGeometry3D = Nothing
        Dim cutFloorMesh As MeshGeometry3D = Nothing
        Dim cutWallMesh As MeshGeometry3D = Nothing
        heightmap.BuildMeshes(uncutMesh, cutFloorMesh, cutWallMesh)

        Dim mg = heightmap.CreateModel(uncutMesh, cutFloorMesh, cutWallMesh)

        If _cutViewModel IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_cutViewModel) Then
            _toolpathGroup.Children.Remove(_cutViewModel)
        End If
        _cutViewModel = New ModelVisual3D() With {.Content = mg}
        ' Surface marking: drop the stock slightly so the cut lines stay visible on top
        If IsSurfaceMarkingJobType() Then
            ' Lowers the stock by 0.1 mm so the engrave lines on the surface are not hidden by its
            ' top face.
            _cutViewModel.Transform = New TranslateTransform3D(0, 0, -SURFACE_MARK_STOCK_DROP)
        End If
        _toolpathGroup.Children.Add(_cutViewModel)
    End Sub

    ''' <summary>
    ''' Set the per-tool cut profiles used by the heightmap and tool model.
    ''' </summary>
    Public Sub SetToolProfiles(profiles As Dictionary(Of Integer, ToolCutProfile))
        _cutViewToolProfiles = profiles
        ' Invalidate cached 3D tool model so it rebuilds with the new profile
        _toolModelMesh = Nothing
        _toolModelToolNum = -1

        ' The existing heightmap takes the new profiles, and its cache is cleared so earlier
        ' carving is redone with them.
        If _cutViewHeightmap IsNot Nothing Then
            _cutViewHeightmap.ToolProfiles = profiles
            _cutViewHeightmap.InvalidateCache()
        End If
        ' In Cut View the mesh is rebuilt at once. Otherwise the new profiles are first used when
        ' a heightmap is next created.
        If _cutViewEnabled Then RebuildCutViewMesh()
    End Sub

    ''' <summary>
    ''' Set the regions that are already carved before the program runs.
    ''' </summary>
    Public Sub SetPreCarvedRegions(regions As List(Of PreCarvedRegion))
        _preCarvedRegions = regions
        ' As with tool profiles, the existing heightmap is updated and its cache cleared before
        ' any rebuild.
        If _cutViewHeightmap IsNot Nothing Then
            _cutViewHeightmap.PreCarvedRegions = regions
            _cutViewHeightmap.InvalidateCache()
        End If
        If _cutViewEnabled Then RebuildCutViewMesh()
    End Sub

    ' Pre-carved regions passed to the heightmap.
    Private _preCarvedRegions As List(Of PreCarvedRegion) = Nothing
    ' Engrave-colored cut line visuals shown in Cut View for surface marking jobs
    Private _engraveCutLines As List(Of LinesVisual3D) = Nothing

    ''' <summary>
    ''' Update the heightmap stock color.
    ''' </summary>
    Public Sub UpdateCutViewColor(c As Color)
        _cutViewColor = c
        If _cutViewHeightmap IsNot Nothing Then
            _cutViewHeightmap.StockColor = c
        End If
        If _cutViewEnabled Then
            RebuildCutViewMesh()
        End If
    End Sub

    ' Replace the cut lines with engrave-colored lines.
    Private Sub ApplyEngravePaletteToCutLines()
        If _builder Is Nothing Then Return
        ' Build the engrave line visuals once
        If _engraveCutLines Is Nothing Then
            _engraveCutLines = New List(Of LinesVisual3D)()
            Dim batches As New Dictionary(Of Color, Point3DCollection)()
            For Each seg In _builder.CutSegments
                ' Skip segments whose tool is hidden.
                If _toolVisibility.ContainsKey(seg.ToolNumber) AndAlso Not _toolVisibility(seg.ToolNumber) Then
                    Continue For
                End If
                ' Skip pure vertical (plunge/retract) moves.
                If (Math.Abs(seg.P1.X - seg.P2.X) < 0.0001 AndAlso
                    Math.Abs(seg.P1.Y - seg.P2.Y) < 0.0001 AndAlso
                    Math.Abs(seg.P1.Z - seg.P2.Z) > 0.0001) Then
                    Continue For
                End If
                ' Laser jobs colour by S value. All other jobs use one fixed dark colour.
                Dim c = If(_isLaserMode, _builder.GetEngraveColor(seg.SValue), Color.FromRgb(60, 30, 20))
                If Not batches.ContainsKey(c) Then batches(c) = New Point3DCollection()
                batches(c).Add(seg.P1)
                batches(c).Add(seg.P2)
            Next
            For Each kvp In batches
                Dim lv As New LinesVisual3D() With {
                    .Color = kvp.Key,
                    .Thickness = 1.5,
                    .Points = kvp.Value
                }
                _engraveCutLines.Add(lv)
            Next
        End If

        ' Hide the normal cut lines and show the engrave-colored lines
        For Each lv In _cutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        For Each lv In _engraveCutLines
            If Not _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Add(lv)
        Next
    End Sub

    ' Remove the engrave-colored line visuals when leaving Cut View
    ' and restore the normal cut lines of the visible tools.
    Private Sub RestoreMeshPaletteOnCutLines()
        If _engraveCutLines IsNot Nothing Then
            For Each lv In _engraveCutLines
                If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
            Next
        End If
        For Each kvp In _toolCutLines
            If _toolVisibility.ContainsKey(kvp.Key) AndAlso Not _toolVisibility(kvp.Key) Then Continue For
            For Each lv In kvp.Value
                If Not _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Add(lv)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Hide only the rapid line visuals (full, scrub and dimmed).
    ''' </summary>
    Private Sub HideRapidsOnly()
        If _rapidLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_rapidLines) Then
            _toolpathGroup.Children.Remove(_rapidLines)
        End If
        If _scrubRapidLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_scrubRapidLines) Then
            _toolpathGroup.Children.Remove(_scrubRapidLines)
        End If
        If _dimmedRapidLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_dimmedRapidLines) Then
            _toolpathGroup.Children.Remove(_dimmedRapidLines)
        End If
    End Sub

    ''' <summary>
    ''' Hide all line visuals: per-tool cut lines, scrub lines, dimmed
    ''' lines, rapid lines, completed trail, highlight and work envelope.
    ''' Leaves axes, grid and bed outline intact.
    ''' </summary>
    Private Sub HideAllLineVisuals()
        For Each lv In _cutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        For Each lv In _scrubCutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        For Each lv In _dimmedCutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        If _rapidLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_rapidLines) Then
            _toolpathGroup.Children.Remove(_rapidLines)
        End If
        If _scrubRapidLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_scrubRapidLines) Then
            _toolpathGroup.Children.Remove(_scrubRapidLines)
        End If
        If _dimmedRapidLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_dimmedRapidLines) Then
            _toolpathGroup.Children.Remove(_dimmedRapidLines)
        End If
        If _completedTrailLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_completedTrailLines) Then
            _toolpathGroup.Children.Remove(_completedTrailLines)
        End If
        ClearHighlight()
        If _workEnvelope IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_workEnvelope) Then
            _toolpathGroup.Children.Remove(_workEnvelope)
        End If
    End Sub

#End Region

#Region "Overlay Scale Bar"

    ' Set while OnCameraChanged is clamping the camera distance, to prevent
    ' recursion when the clamp assigns camera.LookDirection.
    Private _clampingZoom As Boolean = False

    Private Sub OnCameraChanged(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Clamp zoom distance between 0.5 and 5000.
        If Not _clampingZoom Then
            Dim pc = TryCast(_viewport.Camera, PerspectiveCamera)
            If pc IsNot Nothing Then
                Dim curDist = pc.LookDirection.Length
                ' LookDirection's length is the distance from the camera to the point it orbits
                ' around. The clamp keeps that distance between 0.5 and 5000 and leaves the
                ' direction alone. For example, a length of 6000 becomes the unit look vector
                ' times 5000.
                If curDist < 0.5 OrElse curDist > 5000 Then
                    ' Assigning LookDirection below raises another camera change and calls this
                    ' handler again. The flag makes that nested call skip the clamp and only
                    ' redraw the scale bar.
                    _clampingZoom = True
                    Dim clamped = Math.Max(0.5, Math.Min(5000, curDist))
                    Dim look = pc.LookDirection
                    look.Normalize()
                    pc.LookDirection = New Vector3D(look.X * clamped, look.Y * clamped, look.Z * clamped)
                    _clampingZoom = False
                End If
            End If
        End If
        UpdateScaleBar()
    End Sub

    ''' <summary>
    ''' Update the scale bar to a rounded real-world length near 120 pixels.
    ''' Projects a 100 mm test vector along the screen's right direction
    ''' through Viewport3DHelper.Point3DtoPoint2D to get the screen scale.
    ''' </summary>
    Private Sub UpdateScaleBar()
        If _overlayCanvas Is Nothing OrElse _viewport Is Nothing Then Return
        Dim viewport3d = _viewport.Viewport
        If viewport3d Is Nothing Then Return

        ' Layout hasn't happened yet — hide and return.
        If Not IsFinitePositive(_overlayCanvas.ActualWidth) Then
            HideScaleBar()
            Return
        End If

        ' Anchor point: center of the geometry bounds, or the work origin.
        Dim anchor As Point3D
        ' The scale is anchored at the centre of the geometry bounds in viewport space, using the
        ' same work offset as the toolpath group.
        If _builder IsNot Nothing Then
            anchor = New Point3D(
                (_builder.BoundsMin.X + _builder.BoundsMax.X) / 2 + _wcoX,
                (_builder.BoundsMin.Y + _builder.BoundsMax.Y) / 2 + _wcoY,
                (_builder.BoundsMin.Z + _builder.BoundsMax.Z) / 2 + _wcoZ)
        Else
            anchor = New Point3D(_wcoX, _wcoY, _wcoZ)
        End If

        Dim cam = CType(_viewport.Camera, PerspectiveCamera)
        Dim camDir As Vector3D = cam.LookDirection
        camDir.Normalize()

        Dim camUpVec As Vector3D = cam.UpDirection
        camUpVec.Normalize()

        ' Screen right vector = look x up
        Dim screenRight As Vector3D = Vector3D.CrossProduct(camDir, camUpVec)
        If Not IsFinitePositive(screenRight.Length) OrElse screenRight.Length < 0.0001 Then
            HideScaleBar()
            Return
        End If
        screenRight.Normalize()

        ' Two test points: anchor and 100 mm along screen right
        Dim p0 As Point3D = anchor
        Dim p1 As Point3D = anchor + screenRight * 100.0

        ' Project test points to screen space.
        Dim sp0 As Point = HelixToolkit.Wpf.Viewport3DHelper.Point3DtoPoint2D(viewport3d, p0)
        Dim sp1 As Point = HelixToolkit.Wpf.Viewport3DHelper.Point3DtoPoint2D(viewport3d, p1)

        ' Screen-space distance between projected points = pixels per 100 mm.
        Dim pixelsPer100mm As Double = Math.Sqrt((sp1.X - sp0.X) * (sp1.X - sp0.X) +
                                                 (sp1.Y - sp0.Y) * (sp1.Y - sp0.Y))
        ' Guard against zero/NaN when camera is too close or too far
        If Not IsFinitePositive(pixelsPer100mm) OrElse pixelsPer100mm < 0.001 Then
            HideScaleBar()
            Return
        End If

        ' Pixels per mm
        Dim ppm As Double = pixelsPer100mm / 100.0

        ' Target bar width in pixels
        Dim targetPx As Double = 120.0
        Dim imperialLabel As Boolean = DisplayImperial()

        ' Pixels per display unit, and the display-unit length of the target width
        Dim pxPerUnit As Double = If(imperialLabel, ppm * 25.4, ppm)
        Dim displayValue As Double = targetPx / pxPerUnit
        If Not IsFinitePositive(displayValue) Then
            HideScaleBar()
            Return
        End If
        ' Round displayValue to a nice 1/2/5 multiple of a power of 10.
        Dim niceMag As Double = Math.Pow(10, Math.Floor(Math.Log10(displayValue)))
        Dim niceBase As Double = displayValue / niceMag
        Dim nicedValue As Double
        If niceBase < 1.5 Then
            nicedValue = niceMag
        ElseIf niceBase < 3.5 Then
            nicedValue = 2 * niceMag
        Else
            nicedValue = 5 * niceMag
        End If
        ' Pixel length of the rounded value.
        Dim worldPixels As Double = nicedValue * pxPerUnit
        If Not IsFinitePositive(worldPixels) Then
            HideScaleBar()
            Return
        End If

        ' Label of the displayed scale
        Dim widthLabel As String
        If imperialLabel Then
            widthLabel = nicedValue.ToString("G") & " in"
        ElseIf nicedValue >= 1000 Then
            ' Metric values of 1000 mm or more switch to metres. For example, 2000 becomes "2 m",
            ' while 500 stays "500 mm".
            widthLabel = (nicedValue / 1000).ToString("G") & " m"
        Else
            widthLabel = nicedValue.ToString("G") & " mm"
        End If

        ' Position the bar near the upper-right corner of the viewport.
        Dim viewportActualWidth = _overlayCanvas.ActualWidth
        Dim marginX As Double = 15
        Dim marginY As Double = 15
        Dim tickHeight As Double = 6
        Dim layoutX2 As Double = viewportActualWidth - marginX
        Dim layoutX1 As Double = layoutX2 - worldPixels
        ' Places the bar at 15 + 3 + 14 = 32 px down, under the label that starts at 15.
        Dim layoutY As Double = marginY + tickHeight / 2 + 14

        ' Final screen position check
        If Not IsFinite(layoutX1) OrElse Not IsFinite(layoutX2) OrElse Not IsFinite(layoutY) Then
            HideScaleBar()
            Return
        End If

        ' Bar line and end caps
        _scaleBarLine.X1 = layoutX1
        _scaleBarLine.Y1 = layoutY
        _scaleBarLine.X2 = layoutX2
        _scaleBarLine.Y2 = layoutY
        _scaleBarCapL.X1 = layoutX1
        _scaleBarCapL.Y1 = layoutY - tickHeight / 2
        _scaleBarCapL.X2 = layoutX1
        _scaleBarCapL.Y2 = layoutY + tickHeight / 2
        _scaleBarCapR.X1 = layoutX2
        _scaleBarCapR.Y1 = layoutY - tickHeight / 2
        _scaleBarCapR.X2 = layoutX2
        _scaleBarCapR.Y2 = layoutY + tickHeight / 2

        ' Scale Bar Text
        _scaleBarText.Text = widthLabel

        ' Show the text above the line, centered
        _scaleBarText.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Dim textWidth As Double = _scaleBarText.DesiredSize.Width
        ' Centres the label over the bar using its measured width.
        Canvas.SetLeft(_scaleBarText, layoutX1 + (worldPixels - textWidth) / 2)
        Canvas.SetTop(_scaleBarText, marginY)

        ' Show the scale bar components
        ShowScaleBar()
    End Sub

    Private Sub HideScaleBar()
        If _scaleBarLine IsNot Nothing Then _scaleBarLine.Visibility = Windows.Visibility.Collapsed
        If _scaleBarCapL IsNot Nothing Then _scaleBarCapL.Visibility = Windows.Visibility.Collapsed
        If _scaleBarCapR IsNot Nothing Then _scaleBarCapR.Visibility = Windows.Visibility.Collapsed
        If _scaleBarText IsNot Nothing Then _scaleBarText.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub ShowScaleBar()
        If _scaleBarLine IsNot Nothing Then _scaleBarLine.Visibility = Windows.Visibility.Visible
        If _scaleBarCapL IsNot Nothing Then _scaleBarCapL.Visibility = Windows.Visibility.Visible
        If _scaleBarCapR IsNot Nothing Then _scaleBarCapR.Visibility = Windows.Visibility.Visible
        If _scaleBarText IsNot Nothing Then _scaleBarText.Visibility = Windows.Visibility.Visible
    End Sub

    ' Returns True only if v is a finite Double (not NaN, Infinity).
    Private Shared Function IsFinite(v As Double) As Boolean
        Return Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v)
    End Function

    ' Returns True only if v is finite and positive.
    Private Shared Function IsFinitePositive(v As Double) As Boolean
        Return IsFinite(v) AndAlso v > 0
    End Function

#End Region

End Class
