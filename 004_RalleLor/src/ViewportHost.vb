Imports System.Windows.Forms.Integration
Imports System.Windows.Media

''' <summary>
''' WinForms-hostable G-code viewport. Drop into any WinForms form or
''' container as a single control. All WPF complexity
''' is hidden — consumers only see standard WinForms types.
''' 
''' Usage:
'''   Dim vp As New ViewportHost()
'''   vp.Dock = DockStyle.Fill
'''   panel.Controls.Add(vp)
'''   vp.LoadGCode(lines)
''' </summary>
Partial Public Class ViewportHost
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Nothing when construction failed. Every public member checks this first.
    ''' </summary>
    Private _viewport As GCodeViewport3D
    ''' <summary>
    ''' Replaced when a LoadGCode build completes. All timing queries return 0 until the first load.
    ''' </summary>
    Private _builder As GCodeGeometryBuilder
    ''' <summary>
    ''' The builder of the newest LoadGCode call. An older build that finishes later is dropped.
    ''' </summary>
    Private _loadingBuilder As GCodeGeometryBuilder

    ' ── Live position tracking ─────────────────────────────────────────────────
    Private _positionTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Checked in each tick as well as the timer's Enabled state.
    ''' </summary>
    Private _isTracking As Boolean = False

    ''' <summary>
    ''' Set by the parent form — should return the current (workX, workY, workZ)
    ''' in WORK coordinates together with the G-code line and the trail flag.
    ''' Called on the UI thread at ~10 Hz when tracking is active.
    ''' </summary>
    Public Property GetToolPosition As PositionProvider

    ''' <summary>
    ''' When False the trail is not advanced from the position provider.
    ''' </summary>
    Public Property LiveFollowEnabled As Boolean = True

    ''' <summary>
    ''' True while a simulation scrub is running. When True the live tracking
    ''' timer skips writing to the tool position so the playback is not
    ''' clobbered by the provided position.
    ''' </summary>
    Public Property SimPlaybackActive As Boolean = False

    ''' <summary>
    ''' inPocket picks trail mode (uses gcodeLine) or free positioning (uses x, y, z).
    ''' </summary>
    Public Delegate Function PositionProvider() As (x As Double, y As Double, z As Double, gcodeLine As Integer, inPocket As Boolean)

    Public Event LoadingStarted()
    Public Event LoadingCompleted(segmentCount As Integer)

    ''' <summary>Fired when the user clicks a rapid or cut segment. gcodeLineIndex = 0-based line index.</summary>
    Public Event LineClicked(gcodeLineIndex As Integer)

    ''' <summary>Fired on every timer tick with the G-code line index at the current tool position.</summary>
    Public Event TrackingPositionUpdated(gcodeLineIndex As Integer)

    Public Sub New()
        MyBase.New()
        Me.Dock = System.Windows.Forms.DockStyle.Fill
        ' This background is all that shows if the 3D host cannot be created.
        Me.BackColor = System.Drawing.Color.FromArgb(43, 34, 51)

        ' If anything here throws, _viewport stays Nothing. Every member then does nothing and
        ' returns its default (False, 0, Unknown or an empty collection).
        Try
            _viewport = New GCodeViewport3D()
            _elementHost = New ElementHost() With {
                .Dock = System.Windows.Forms.DockStyle.Fill
            }
            _elementHost.Child = _viewport
            Me.Controls.Add(_elementHost)

            ' Created disabled. Only StartTracking enables it.
            _positionTimer = New System.Windows.Forms.Timer() With {
                .Interval = 100,   ' 10 Hz
                .Enabled = False
            }
            AddHandler _positionTimer.Tick, AddressOf OnPositionTimerTick

            AddHandler _viewport.LineClicked,
                Sub(gcLine As Integer)
                    ' The viewport may raise clicks off this control's thread. BeginInvoke posts
                    ' the event to the UI thread without waiting.
                    If Me.InvokeRequired Then
                        Me.BeginInvoke(New System.Action(
                            Sub() RaiseEvent LineClicked(gcLine)))
                    Else
                        RaiseEvent LineClicked(gcLine)
                    End If
                End Sub
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs the action at once when already on the viewport's dispatcher thread. Otherwise
    ''' Dispatcher.Invoke blocks the caller until the action has run, and any exception it throws
    ''' reaches the caller. When construction failed, the action is dropped.
    ''' </summary>
    Private Sub RunOnWpf(action As System.Action)
        If _viewport Is Nothing Then Return
        Dim d As System.Windows.Threading.Dispatcher = _viewport.Dispatcher
        If d.CheckAccess() Then
            action.Invoke()
        Else
            d.Invoke(action)
        End If
    End Sub

    Public Sub OpenFile(filePath As String)
        ' A null, empty or missing path returns without raising LoadingStarted. Read errors such
        ' as denied access reach the caller.
        If String.IsNullOrEmpty(filePath) OrElse Not System.IO.File.Exists(filePath) Then Return
        Dim lines As List(Of String) = System.IO.File.ReadAllLines(filePath).ToList()
        LoadGCode(lines)
    End Sub

    ''' <summary>True when the viewport rendered the current file as a continuous laser path.</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsLaserMode As Boolean
        Get
            Return If(_viewport Is Nothing, False, _viewport.IsLaserMode)
        End Get
    End Property

    ''' <summary>The job type detected by the viewport from the last LoadGCode call.</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property DetectedJobType As JobType
        Get
            Return If(_viewport Is Nothing, JobType.Unknown, _viewport.DetectedJobType)
        End Get
    End Property

    ''' <summary>
    ''' Manual job type override — Unknown means use auto-detection.
    ''' Mirrors GCodeViewport3D.JobTypeOverride.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property JobTypeOverride As JobType
        Get
            Return If(_viewport Is Nothing, JobType.Unknown, _viewport.JobTypeOverride)
        End Get
        Set(value As JobType)
            ' Unknown hands detection back to the viewport.
            If _viewport IsNot Nothing Then _viewport.JobTypeOverride = value
        End Set
    End Property

    ''' <summary>The effective job type as reported by the viewport.</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property EffectiveJobType As JobType
        Get
            Return If(_viewport Is Nothing, JobType.Unknown, _viewport.EffectiveJobType)
        End Get
    End Property

    ''' <summary>True when the viewport rendered the file as surface marking.</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsSurfaceMarking As Boolean
        Get
            Return If(_viewport Is Nothing, False, _viewport.IsSurfaceMarking)
        End Get
    End Property

    ''' <summary>List of T-numbers parsed from the loaded file. Empty before LoadGCode.</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ToolNumbers As List(Of Integer)
        Get
            ' Before the viewport exists, a fresh empty list is returned on each call, so changes
            ' to it are not kept.
            Return If(_viewport Is Nothing, New List(Of Integer), _viewport.ToolNumbers)
        End Get
    End Property

    ''' <summary>Tool number → WPF Color map. Empty before LoadGCode.</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ToolColors As Dictionary(Of Integer, Color)
        Get
            ' Before the viewport exists, a fresh empty map is returned on each call.
            Return If(_viewport Is Nothing, New Dictionary(Of Integer, Color), _viewport.ToolColors)
        End Get
    End Property

    ''' <summary>Show or hide geometry belonging to toolNumber in the 3D viewport.</summary>
    Public Sub SetToolVisible(toolNumber As Integer, visible As Boolean)
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.SetToolVisible(toolNumber, visible))
    End Sub

    ''' <summary>Returns the tool number active at the given 0-based G-code line. Returns 0 if none.</summary>
    Public Function GetToolAtLine(lineIndex As Integer) As Integer
        ' Returns 0 when no tool applies or the viewport does not exist.
        Return If(_viewport Is Nothing, 0, _viewport.GetToolAtLine(lineIndex))
    End Function

    ''' <summary>Total number of G-code lines in the loaded file (0 if nothing loaded).</summary>
    Public ReadOnly Property LineCount As Integer
        Get
            Return If(_viewport Is Nothing, 0, _viewport.TotalLines)
        End Get
    End Property

    ''' <summary>Show all geometry up to and including lineIndex, hiding the rest.</summary>
    Public Sub ShowUpToLine(lineIndex As Integer)
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.ShowUpToLine(lineIndex))
    End Sub

    ''' <summary>Show all geometry (clear any line‐limit hiding).</summary>
    Public Sub ShowAll()
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.ShowAll())
    End Sub

    ''' <summary>
    ''' Pass machine bed dimensions and homing direction to the viewport.
    ''' </summary>
    Public Sub SetMachineBed(sizeX As Double, sizeY As Double, homingInvertX As Boolean, homingInvertY As Boolean)
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.SetMachineBed(sizeX, sizeY, homingInvertX, homingInvertY))
    End Sub

    ''' <summary>
    ''' Pass the current work coordinate offset to the viewport.
    ''' </summary>
    Public Sub SetWorkOffset(wcoX As Double, wcoY As Double, wcoZ As Double)
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.SetWorkOffset(wcoX, wcoY, wcoZ))
    End Sub

    ''' <summary>Set camera to a standard view.</summary>
    Public Sub SetView(preset As GCodeViewport3D.ViewPreset)
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.SetView(preset))
    End Sub

    ''' <summary>Zoom extents — fit camera distance so all geometry is visible.</summary>
    Public Sub ZoomExtents()
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.ZoomExtents())
    End Sub

    ''' <summary>Toggle rapid-move line visibility.</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property ShowRapids As Boolean
        Get
            ' Getters read the viewport on the calling thread. Setters go through RunOnWpf.
            Return If(_viewport Is Nothing, False, _viewport.ShowRapids)
        End Get
        Set(value As Boolean)
            If _viewport Is Nothing Then Return
            RunOnWpf(Sub() _viewport.ShowRapids = value)
        End Set
    End Property

    ''' <summary>Toggle grid visibility.</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property ShowGrid As Boolean
        Get
            Return If(_viewport Is Nothing, False, _viewport.ShowGrid)
        End Get
        Set(value As Boolean)
            If _viewport Is Nothing Then Return
            RunOnWpf(Sub() _viewport.ShowGrid = value)
        End Set
    End Property

    ''' <summary>Enable or disable carve-view surface marking.</summary>
    Public Sub SetCutView(enabled As Boolean, endmillDiam As Double, margin As Double,
                          stockColor As Color,
                          Optional toolType As CutToolType = CutToolType.Flat,
                          Optional vBitAngle As Double = 90.0,
                          Optional resolution As CutViewResolution = CutViewResolution.Medium,
                          Optional customCellSize As Double = 0.0,
                          Optional z0AtBed As Boolean = False,
                          Optional stockThickness As Double = 0.0)
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.SetCutView(enabled, endmillDiam, margin, stockColor, toolType, vBitAngle, resolution, customCellSize, z0AtBed, stockThickness))
    End Sub

    ''' <summary>
    ''' Sets the viewport's mesh color mode.
    ''' </summary>
    Public Sub SetMeshColorMode(mode As Integer)
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.MeshColorMode = mode)
    End Sub

    ''' <summary>
    ''' Updates the floating scrub readout labels to show the
    ''' state at <paramref name="lineIndex"/>.
    ''' </summary>
    Public Sub UpdateScrubReadouts(lineIndex As Integer)
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.UpdateScrubReadouts(lineIndex))
    End Sub

    ''' <summary>Total estimated job time in seconds.</summary>
    Public Function GetTotalEstimatedSeconds() As Double
        ' Returns 0 until a LoadGCode build has completed.
        Return If(_builder Is Nothing, 0.0, _builder.TotalEstimatedSeconds)
    End Function

    ''' <summary>Cumulative estimated seconds at line <paramref name="lineIndex"/>.</summary>
    Public Function GetEstimatedSecondsAtLine(lineIndex As Integer) As Double
        Return If(_builder Is Nothing, 0.0, _builder.EstimatedSecondsAtLine(lineIndex))
    End Function

    ''' <summary>Returns the cumulative estimated seconds at the START of line <paramref name="lineIndex"/>.</summary>
    Public Function GetLineStartSeconds(lineIndex As Integer) As Double
        Return If(_builder Is Nothing, 0.0, _builder.LineStartSeconds(lineIndex))
    End Function

    ''' <summary>Returns the duration (seconds) for a single G-code line.</summary>
    Public Function GetLineDurationSeconds(lineIndex As Integer) As Double
        Return If(_builder Is Nothing, 0.0, _builder.LineDurationSeconds(lineIndex))
    End Function

    ''' <summary>Returns the G-code line index at the given elapsed time in seconds.</summary>
    Public Function GetLineAtSeconds(seconds As Double) As Integer
        Return If(_builder Is Nothing, 0, _builder.LineAtSeconds(seconds))
    End Function

    ''' <summary>
    ''' Drives the 3D view to the given G-line, fraction within that line and
    ''' total elapsed simulation time.
    ''' </summary>
    Public Sub UpdateSimPosition(lineIndex As Integer, fraction As Double, elapsedSeconds As Double)
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.UpdateSimPosition(lineIndex, fraction, elapsedSeconds))
    End Sub

    ''' <summary>
    ''' Enables or disables Machine View mode.
    ''' </summary>
    Public Sub SetMachineViewEnabled(enabled As Boolean)
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.MachineViewEnabled = enabled)
    End Sub

    ''' <summary>
    ''' Passes the current display unit mode to the viewport.
    ''' </summary>
    Public Sub SetDisplayUnitMode(mode As Integer)

        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.DisplayUnitMode = mode)
    End Sub

    ''' <summary>
    ''' Passes the machine's configured unit system to the viewport.
    ''' True = Imperial (inches), False = Metric (mm).
    ''' </summary>
    Public Sub SetMachineImperial(imperial As Boolean)
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.MachineImperial = imperial)
    End Sub

    ''' <summary>
    ''' Sets the per-tool cut profiles.
    ''' </summary>
    Public Sub SetToolProfiles(profiles As Dictionary(Of Integer, ToolCutProfile))
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.SetToolProfiles(profiles))
    End Sub

    ''' <summary>
    ''' Passes the set of pre-carved regions to the viewport. Call again with the
    ''' full current set to update.
    ''' </summary>
    Public Sub SetPreCarvedRegions(regions As System.Collections.Generic.List(Of PreCarvedRegion))
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.SetPreCarvedRegions(regions))
    End Sub

    ''' <summary>
    ''' Enables or disables the tool model visualization.
    ''' </summary>
    Public Property ShowToolModel As Boolean
        Get
            Return If(_viewport Is Nothing, False, _viewport.ShowToolModel)
        End Get
        Set(value As Boolean)
            If _viewport Is Nothing Then Return
            RunOnWpf(Sub() _viewport.ShowToolModel = value)
        End Set
    End Property

    ''' <summary>Updates the live carve-view material color without reloading geometry.</summary>
    Public Sub UpdateCutViewColor(c As Color)
        If _viewport Is Nothing Then Return
        RunOnWpf(Sub() _viewport.UpdateCutViewColor(c))
    End Sub

    ''' <summary>Start live tool position tracking. Set GetToolPosition first.</summary>
    Public Sub StartTracking()
        ' The trail is cleared before the timer starts, so the first tick draws on an empty trail.
        If _viewport IsNot Nothing Then RunOnWpf(Sub() _viewport.ClearTracking())
        _isTracking = True
        If _positionTimer IsNot Nothing Then _positionTimer.Enabled = True
    End Sub

    ''' <summary>Stop live tool position tracking.</summary>
    Public Sub StopTracking()
        ' The flag and timer are turned off before the trail is cleared, so no later tick draws it
        ' again.
        _isTracking = False
        If _positionTimer IsNot Nothing Then _positionTimer.Enabled = False
        If _viewport IsNot Nothing Then RunOnWpf(Sub() _viewport.ClearTracking())
    End Sub

    ''' <summary>
    ''' A tick does nothing unless tracking is on, a provider is set and the viewport exists.
    ''' </summary>
    Private Sub OnPositionTimerTick(sender As Object, e As EventArgs)
        If Not _isTracking OrElse GetToolPosition Is Nothing Then Return
        If _viewport Is Nothing Then Return
        Try
            Dim pos = GetToolPosition.Invoke()
            ' Only write the live tool position to the viewport when not
            ' actively driving a simulation scrub.
            If Not SimPlaybackActive Then
                ' inPocket moves the trail forward by G-code line, and only when LiveFollowEnabled
                ' is set. Otherwise the tool is placed at the raw x, y, z. During simulation
                ' playback neither happens.
                If pos.inPocket Then
                    If LiveFollowEnabled Then
                        RunOnWpf(Sub() _viewport.UpdateTrail(pos.gcodeLine))
                    End If
                Else
                    RunOnWpf(Sub() _viewport.SetLiveToolPosition(pos.x, pos.y, pos.z))
                End If
            End If
            ' Raised on every successful tick, even during playback or with follow disabled. An
            ' exception from the provider, the viewport or a handler skips the rest of that tick,
            ' and the timer keeps running.
            RaiseEvent TrackingPositionUpdated(pos.gcodeLine)
        Catch
            ' Swallow
        End Try
    End Sub

    ''' <summary>Parse a G-code file and display it. Runs parsing/tessellation off the UI thread.</summary>
    Public Async Sub LoadGCode(gcodeLines As List(Of String), Optional arcSegmentLength As Double = 1.0)
        If _viewport Is Nothing Then Return
        RaiseEvent LoadingStarted()
        Dim builder = New GCodeGeometryBuilder()
        ' The timing getters keep reading the previous builder until this one is fully built.
        _loadingBuilder = builder
        ' Snapshot before crossing the thread boundary
        Dim linesSnapshot As List(Of String) = New List(Of String)(gcodeLines)
        Dim segLen As Double = arcSegmentLength

        ' Scale segment length based on file size
        Dim lineCount = linesSnapshot.Count
        ' Large files get coarser arc segments to limit tessellation work. For example, with the
        ' default 1.0, 60,000 lines use 3.0 and 250,000 lines use 5.0. A larger caller value is
        ' kept because of Math.Max. Both thresholds are strict, so exactly 50,000 lines keeps the
        ' caller value.
        If lineCount > 200000 Then
            segLen = Math.Max(arcSegmentLength, 5.0)
        ElseIf lineCount > 50000 Then
            segLen = Math.Max(arcSegmentLength, 3.0)
        End If

        ' When called on the UI thread, the code after this await resumes on the UI thread, so the
        ' events and StartTracking below run there.
        Try
            Await Task.Run(Sub() builder.Build(linesSnapshot, segLen))
        Catch
            ' A file the builder cannot read keeps the previous view and reports no segments.
            If builder Is _loadingBuilder Then RaiseEvent LoadingCompleted(0)
            Return
        End Try
        ' A newer load started meanwhile, and its result is shown instead.
        If builder IsNot _loadingBuilder Then Return
        _builder = builder

        ' Hand completed object to the 3D view
        RunOnWpf(Sub() _viewport.LoadGeometry(builder))
        ' Reports the number of cut segments plus the number of rapid segments.
        RaiseEvent LoadingCompleted(builder.CutSegments.Count + builder.RapidSegments.Count)

        ' If a position provider is set, restart tracking
        If GetToolPosition IsNot Nothing Then StartTracking()
    End Sub

End Class   ' ViewportHost
