Option Compare Text

Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports RalleLor

''' <summary>
''' A Gcode Viewer Form with Toolbar, Slider Control and Keyboard Commands
''' </summary>
Partial Public Class frmVisualizer

#Region " Properties "

    ''' <summary>
    ''' Accessor for the GCodeViewer instance, so that CNCPrci can set it and access it directly
    ''' </summary>
    Public Viewer As ViewportHost
    ''' <summary>Tool number → description mapping, populated externally by the host.</summary>
    Public ToolDescriptions As New Dictionary(Of Integer, String)
    Private _lastActiveToolNum As Integer = -1
    Private _initialized As Boolean = False
    ''' <summary>
    ''' True while a job is running - disables user interactions.
    ''' </summary>
    ''' <remarks></remarks>
    Private _isJobRunning As Boolean = False
    Private _suppressSliderEvent As Boolean = False

    ''' <summary>True while the user is actively scrubbing the slider (job running or paused).</summary>
    Private _userScrubbing As Boolean = False

    ''' <summary>Last gcode line reported by live tracking - used to resume follow after scrub ends.</summary>
    Private _lastLiveLine As Integer = -1

#End Region

    ''' <summary>
    ''' Ensures the embedded ViewportHost is initialized.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' ALWAYS call the initializer to the form.Show before using the embedded viewer.
    ''' Failure to call this leads to CNC.LoadFile Hanging/Causing a VM Crash
    ''' as the GPU Context has not Initialized when Loading and building a Render Model.
    ''' </remarks>
    Public Function EnsureViewer() As ViewportHost

        ' Binds to the designer-created GViewer on first use.
        If Viewer Is Nothing Then

            Viewer = GViewer

        End If

        Return Viewer

    End Function

    ''' <summary>
    ''' Hide instead of close when user clicks X, saving the cut-view inputs. Application exit,
    ''' shutdown or the owner closing close it.
    ''' </summary>
    Private Sub frmVisualizer_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' A user's close only hides the form, so this instance and its viewer survive and are
        ' reused by the next Show.
        e.Cancel = (e.CloseReason = CloseReason.UserClosing)

        If Viewer IsNot Nothing Then

            ' Don't shutdown the timer Gen Render may be in progress
            Viewer.StopTracking()

        End If

        ' A failure to save settings is ignored so the form still hides.
        Try

            My.Settings.CutViewStockMargin = txtStockWallMargin.Text
            My.Settings.CutViewEndmillDiam = txtEndmillDiam.Text
            My.Settings.CutViewCustomCellSize = txtCustomCellSize.Text
            My.Settings.CutViewStockThickness = txtStockThickness.Text
            My.Settings.Save()

        Catch

        End Try

        Me.Hide()

    End Sub

    Private Sub frmVisualizer_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Initialize()

    End Sub

    ''' <summary>
    ''' Builds the toolbar, wires the numeric and dropdown input handlers, and initializes
    ''' cut-view state from persisted settings (units, endmill diameter, stock margin, color, etc).
    ''' </summary>
    Public Sub Initialize()

        If _initialized Then Return
        ' The flag is set before the DesignMode check, so even a designer instance never runs this
        ' body twice.
        _initialized = True
        If Me.DesignMode Then Return

        Viewer = GViewer
        Viewer.Dock = DockStyle.Fill
        ' The form is shown and messages are pumped here so the hosted viewer exists on screen
        ' before any file is loaded into it. Show raises Load, which calls Initialize again;
        ' _initialized is already True by then, so that call returns at once.
        MyBase.Show()
        Application.DoEvents()
        Me.Refresh()

        tsMain.Location = New Point(3, 3)
        EnsurePlayButton()

        ' Only these two boxes are filtered to digits and one point.
        AddHandler txtEndmillDiam.TextBox.KeyPress, AddressOf NumericKeyFilter
        AddHandler txtStockWallMargin.TextBox.KeyPress, AddressOf NumericKeyFilter

        ' The focus and Enter handlers find the owning ToolStripTextBox through Tag.
        ' GetToolStripItemFromSender returns Nothing when Tag holds no item, and the handler then
        ' does nothing.
        txtEndmillDiam.TextBox.Tag = txtEndmillDiam
        txtStockWallMargin.TextBox.Tag = txtStockWallMargin
        txtCustomCellSize.TextBox.Tag = txtCustomCellSize
        txtStockThickness.TextBox.Tag = txtStockThickness

        AddHandler txtEndmillDiam.TextBox.GotFocus, AddressOf ToolStripInput_GotFocus
        AddHandler txtEndmillDiam.TextBox.LostFocus, AddressOf ToolStripInput_LostFocus
        AddHandler txtEndmillDiam.TextBox.KeyDown, AddressOf ToolStripInput_KeyDown
        AddHandler txtStockWallMargin.TextBox.GotFocus, AddressOf ToolStripInput_GotFocus
        AddHandler txtStockWallMargin.TextBox.LostFocus, AddressOf ToolStripInput_LostFocus
        AddHandler txtStockWallMargin.TextBox.KeyDown, AddressOf ToolStripInput_KeyDown
        AddHandler txtCustomCellSize.TextBox.GotFocus, AddressOf ToolStripInput_GotFocus
        AddHandler txtCustomCellSize.TextBox.LostFocus, AddressOf ToolStripInput_LostFocus
        AddHandler txtCustomCellSize.TextBox.KeyDown, AddressOf ToolStripInput_KeyDown
        AddHandler txtStockThickness.TextBox.GotFocus, AddressOf ToolStripInput_GotFocus
        AddHandler txtStockThickness.TextBox.LostFocus, AddressOf ToolStripInput_LostFocus
        AddHandler txtStockThickness.TextBox.KeyDown, AddressOf ToolStripInput_KeyDown

        ' Stored values are written into the controls below without their change handlers saving
        ' them back or rebuilding the cut view.
        _suppressCutViewEvents = True

        ' One-off cleanup: drop a Custom resolution that was stored by mistake.
        If Not My.Settings.CustomResForcedBugCleared Then
            ' The flag makes this run only once per settings store.
            If My.Settings.CutViewResolution = CutViewResolution.Custom Then My.Settings.CutViewResolution = CutViewResolution.Medium
            My.Settings.CustomResForcedBugCleared = True
            My.Settings.Save()
        End If

        txtEndmillDiam.Text = My.Settings.CutViewEndmillDiam
        txtStockWallMargin.Text = My.Settings.CutViewStockMargin
        _stockColor = My.Settings.CutViewStockColour
        _currentToolType = CType(My.Settings.CutViewToolProfile, CutToolType)
        _currentVBitAngle = My.Settings.CutViewVBitAngle
        mnuToolFlat.Checked = (_currentToolType = CutToolType.Flat)
        mnuToolBallnose.Checked = (_currentToolType = CutToolType.BallNose)
        mnuToolVBit.Checked = (_currentToolType = CutToolType.VBit)

        Dim resolution As Integer = My.Settings.CutViewResolution
        ' CutViewResolutionTrying is written before a cut view build and cleared after it, so a
        ' value of 0 or more here means the last build never returned. Stepping down one level
        ' turns Ultra (3) into High (2) and Custom (4) into Ultra (3), while Low (0) stays Low.
        Dim trying As Integer = My.Settings.CutViewResolutionTrying
        If trying >= 0 Then
            ' The last cut view build at this resolution never finished - step down one level.
            resolution = Math.Max(0, trying - 1)
            My.Settings.CutViewResolution = resolution
            My.Settings.CutViewResolutionTrying = -1
            My.Settings.Save()
        End If
        ' Any value outside 0 to 4 is clamped, and negatives map to Medium.
        If resolution < 0 Then resolution = CutViewResolution.Medium
        If resolution > CutViewResolution.Custom Then resolution = CutViewResolution.Custom
        _currentResolution = CType(resolution, CutViewResolution)
        txtCustomCellSize.Text = My.Settings.CutViewCustomCellSize
        UpdateResolutionChecks()

        mnuZ0AtBed.Checked = My.Settings.CutViewZ0AtBed
        txtStockThickness.Text = My.Settings.CutViewStockThickness

        Dim colorMode As Integer = My.Settings.CutViewMeshColorMode
        ' Values other than 0 to 3 leave no item checked and go to the viewer unchanged.
        mnuColorAuto.Checked = (colorMode = 0)
        mnuColorDepth.Checked = (colorMode = 1)
        mnuColorTool.Checked = (colorMode = 2)
        mnuColorOperation.Checked = (colorMode = 3)
        If Viewer IsNot Nothing Then Viewer.SetMeshColorMode(colorMode)

        mnuShowCutView.Checked = My.Settings.CutViewPreferredView
        ' The two view buttons are always set opposite each other.
        mnuMeshView.Checked = Not My.Settings.CutViewPreferredView
        _suppressCutViewEvents = False

        mnuStockColour.Image = CreateColorSwatch(_stockColor)

        mnuLiveFollowJob.Checked = My.Settings.LiveFollowJob
        If Viewer IsNot Nothing Then Viewer.LiveFollowEnabled = mnuLiveFollowJob.Checked

        ' Show the tool model by default once, then respect the user's choice.
        If Not My.Settings.ToolModelDefaultApplied Then
            My.Settings.ShowToolModel = True
            My.Settings.ToolModelDefaultApplied = True
            My.Settings.Save()
        End If
        mnuShowToolModel.Checked = My.Settings.ShowToolModel
        If Viewer IsNot Nothing Then Viewer.ShowToolModel = mnuShowToolModel.Checked

        mnuMachineView.Checked = My.Settings.CutViewMachineView
        If Viewer IsNot Nothing Then Viewer.SetMachineViewEnabled(mnuMachineView.Checked)

        mnuShowGrid.Checked = My.Settings.CutViewShowGrid
        If Viewer IsNot Nothing Then Viewer.ShowGrid = mnuShowGrid.Checked

        ApplyJobTypeOverrideFromSettings()
        ApplyDisplayUnitsFromSettings()

    End Sub

    Private Sub GViewer_LineClicked(gcodeLineIndex As Integer) Handles GViewer.LineClicked
        OnLineClicked(gcodeLineIndex)
    End Sub

    Private Sub GViewer_TrackingPositionUpdated(gcodeLineIndex As Integer) Handles GViewer.TrackingPositionUpdated
        OnTrackingPositionUpdated(gcodeLineIndex)
    End Sub

    Private Sub GViewer_LoadingStarted() Handles GViewer.LoadingStarted
        lblLoading.Visible = True
    End Sub

    Private Sub GViewer_LoadingCompleted(segmentCount As Integer) Handles GViewer.LoadingCompleted

        Me.lblLoading.Visible = False
        lblStatus.Visible = True

        ' Reset any running sim before we wipe and rebuild the sliding window state.
        Me.StopSimPlayback()

        ' The slider runs to the line count, and a value at the maximum means the whole program.
        ' An empty result keeps the old range.
        Dim totalLines As Integer = Me.Viewer.LineCount
        If totalLines > 0 Then
            Me.BreakPointSlider.MaxValue = totalLines
            Me.BreakPointSlider.Value = totalLines
        End If

        ' Populate per-tool toolbar menu
        PopulateToolLayers()
        ' PopulateToolLayers may apply the first tool's description, which rewrites
        ' txtEndmillDiam. Profiles are built afterwards, so that diameter becomes the default for
        ' tools whose description names none.
        BuildAndApplyToolProfiles()

        ' Status text
        If Viewer.IsLaserMode Then
            lblStatus.Text = segmentCount.ToString & " segments (Laser)"
        ElseIf Viewer.ToolNumbers.Count > 1 Then
            lblStatus.Text = segmentCount.ToString & " segments (" & Viewer.ToolNumbers.Count.ToString & " tools)"
        Else
            lblStatus.Text = segmentCount.ToString & " segments"
        End If

        ' Reset so the label update below applies the new file's tool even when its number matches
        ' the last one shown.
        _lastActiveToolNum = -1
        UpdateCurrentToolLabel(If(Viewer.LineCount > 0, Viewer.LineCount - 1, 0))

        ' Re-apply cut view with actual segment data if cut view is active.
        If mnuShowCutView.Checked Then
            ' The cut view is rebuilt from the new segments under the resolution sentinel.
            ApplyCutViewWithSentinel()
        End If

        ' Show the tool model unless the job involves surface marking
        Dim defaultShowTool = Not Viewer.IsSurfaceMarking
        ' Setting Checked raises mnuShowToolModel_CheckedChanged, which also writes this per-file
        ' default into settings.
        mnuShowToolModel.Checked = defaultShowTool
        Viewer.ShowToolModel = defaultShowTool

        ' Re-apply the user's last chosen orientation for the newly loaded file
        ApplyOrientation(My.Settings.CutViewLastOrientation)

    End Sub

    ''' <summary>
    ''' Opens a Gcode File for Review.
    ''' </summary>
    Public Sub OpenFile(fileName As String)

        If Viewer Is Nothing Then Viewer = GViewer

        ' Ensure Main File Exists
        If fileName Is Nothing OrElse Not File.Exists(fileName) Then

            Me.lblStatus.Text = "File does not exist!"
            Me.lblStatus.Visible = True
            Return

        End If

        ' show lblLoading control attached to Me.
        Me.lblLoading.Visible = True

        ' Viewer Should be Initialized AND Visible for Load to work!
        ' If not then a GPU Context Error Occurs Locking the VM
        Me.Viewer.OpenFile(fileName)

    End Sub

    ''' <summary>
    ''' Loads G-code lines directly from the host system (e.g. MDI buffer).
    ''' </summary>
    ''' <param name="lines">The G-code commands to visualize.</param>
    Public Sub LoadGCodeLines(lines As List(Of String))

        ' Null or empty input is ignored, and the loading label stays hidden.
        If lines Is Nothing OrElse lines.Count = 0 Then Return

        Me.lblLoading.Visible = True
        Me.Viewer.LoadGCode(lines, 1.0)

    End Sub

    ''' <summary>
    ''' Zooms to fit the model when the Reset button is clicked.
    ''' </summary>
    Private Sub ViewButtonClicked(sender As Object, e As EventArgs) _
    Handles tsbFit.Click

        ' Zoom Extends
        If Viewer IsNot Nothing Then

            Viewer.ZoomExtents()

        End If

    End Sub

    ''' <summary>
    ''' Sets the camera orientation to a commonly used view of the model
    ''' Performs View button orientation changes
    ''' </summary>
    Private Sub mnuViewOrient_Click(sender As Object, e As EventArgs) _
    Handles mnuIsometric.Click, mnuTop.Click, mnuFront.Click, mnuRight.Click

        If Viewer Is Nothing Then Return

        ' Tags are set in the designer to Top, Front, Right and ISO, the names ApplyOrientation
        ' matches.
        Dim viewTag As String = DirectCast(sender, ToolStripMenuItem).Tag.ToString()
        ApplyOrientation(viewTag)
        My.Settings.CutViewLastOrientation = viewTag
        My.Settings.Save()

    End Sub

    ''' <summary>Applies a view orientation by its tag string (Top/Front/Right/ISO).</summary>
    Private Sub ApplyOrientation(tag As String)

        If Viewer Is Nothing Then Return
        ' Option Compare Text makes these matches case-insensitive. An unknown tag leaves the
        ' camera as it is.
        Select Case tag
            Case "Top" : Viewer.SetView(GCodeViewport3D.ViewPreset.Top)
            Case "Front" : Viewer.SetView(GCodeViewport3D.ViewPreset.Front)
            Case "Right" : Viewer.SetView(GCodeViewport3D.ViewPreset.Right)
            Case "ISO" : Viewer.SetView(GCodeViewport3D.ViewPreset.Isometric)
        End Select

    End Sub

    Private Sub frmVisualizer_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged

    End Sub

    ''' <summary>
    ''' Set IsJobRunning to disable interactions while a job is running 
    ''' or running with break points.
    ''' </summary>
    Public Property IsJobRunning As Boolean

        Get

            Return _isJobRunning

        End Get

        Set(value As Boolean)

            _isJobRunning = value
            ' Any change of job state ends a scrub.
            _userScrubbing = False

            If value Then StopSimPlayback()

            ' Playback is disabled while a job runs and re-enabled when it ends.
            If tsbPlaySim IsNot Nothing Then tsbPlaySim.Enabled = Not value

            ' When a job ends, the form hides itself.
            If value = False Then

                If Me.Visible Then
                    Me.Hide()
                End If

            End If

        End Set

    End Property

    ''' <summary>
    ''' True while the user is actively scrubbing (mouse held or job is running and a
    ''' scroll event fired). CNCPrci -Loop suppresses RedrawCurrentLine while True, preventing
    ''' the job breakpoint cycle from stomping the user's scrub position.
    ''' </summary>
    Public ReadOnly Property UserScrubbing As Boolean
        Get
            Return _userScrubbing
        End Get
    End Property

#Region " Slider Controls "

    ''' <summary>Tracks whether the left mouse button is held on the slider.</summary>
    Private _sliderMouseHeld As Boolean = False

    ''' <summary>Detects mouse-down on the slider to enable single-shot readout while scrubbing.</summary>
    Private Sub BreakPointSlider_MouseDown(sender As Object, e As MouseEventArgs) _
        Handles BreakPointSlider.MouseDown

        Dim part As gTrackBar.eHitPart = BreakPointSlider.HitTestPart(e.Location)
        ' Only a press on the up or down arrow counts as held. While held, ValueChanged updates
        ' readouts only and MouseUp applies the full breakpoint once. Thumb drags and track clicks
        ' go through the throttle instead.
        _sliderMouseHeld = (part = gTrackBar.eHitPart.UpArrow OrElse part = gTrackBar.eHitPart.DownArrow)

        ' Any press on the slider ends playback.
        If _simActive Then StopSimPlayback()

        If _isJobRunning Then
            _userScrubbing = True
        End If

    End Sub

    ''' <summary>Mouse-wheel or keyboard arrow while the job runs suppress auto-follow during human interaction.</summary>
    Private Sub BreakPointSlider_Scroll(sender As Object, e As ScrollEventArgs) _
        Handles BreakPointSlider.Scroll

        If _isJobRunning Then
            _userScrubbing = True
        End If

    End Sub

    ''' <summary>Clears scrubbing state on mouse-up; resumes live follow if a job is running.</summary>
    Private Sub BreakPointSlider_MouseUp(sender As Object, e As MouseEventArgs) _
        Handles BreakPointSlider.MouseUp

        Dim wasHeld As Boolean = _sliderMouseHeld
        _sliderMouseHeld = False
        _userScrubbing = False

        ' During a followed job, releasing the slider snaps back to the last reported live line.
        ' Otherwise an arrow hold gets its deferred full apply here.
        If _isJobRunning AndAlso Me.mnuLiveFollowJob.Checked AndAlso _lastLiveLine >= 0 Then
            OnTrackingPositionUpdated(_lastLiveLine)
        ElseIf wasHeld Then
            ApplyBreakpoint(BreakPointSlider.Value)
        End If

    End Sub

    ''' <summary>Per-tick slider value change - throttled apply during drag.</summary>
    Private Sub BreakPoint_ValueChanged(sender As Object, e As EventArgs) _
        Handles BreakPointSlider.ValueChanged

        ' _suppressSliderEvent marks values set by code, which must not trigger another apply.
        If _suppressSliderEvent OrElse Me.Viewer Is Nothing Then Return

        Dim lineIdx As Integer = BreakPointSlider.Value

        If _simActive Then StopSimPlayback()

        If _sliderMouseHeld Then
            ' The end position is passed as -1, at the same boundary ApplyBreakpoint treats as
            ' show-all.
            Me.Viewer.UpdateScrubReadouts(If(lineIdx >= BreakPointSlider.MaxValue, -1, lineIdx))
            UpdateCurrentToolLabel(lineIdx)
        Else
            RequestThrottledApply(lineIdx)
        End If

    End Sub

    ''' <summary>Minimum ms between full ApplyBreakpoint calls during slider drag.</summary>
    Private Const HEAVY_APPLY_MIN_MS As Long = 130

    Private ReadOnly _applySw As Stopwatch = Stopwatch.StartNew()
    ''' <summary>
    ''' This starts far in the past so the first request applies immediately.
    ''' </summary>
    Private _lastHeavyApplyMs As Long = -100000L
    Private _pendingApplyIdx As Integer = -1

    Private WithEvents _applyThrottleTimer As New Timer With {.Interval = HEAVY_APPLY_MIN_MS}

    Private Sub RequestThrottledApply(lineIdx As Integer, Optional lightReadouts As Boolean = True)

        Dim elapsed As Long = _applySw.ElapsedMilliseconds - _lastHeavyApplyMs

        If elapsed >= HEAVY_APPLY_MIN_MS Then

            ' An immediate apply cancels any pending deferred one.
            _pendingApplyIdx = -1
            _applyThrottleTimer.Stop()
            ApplyBreakpoint(lineIdx)

        Else

            ' - Too soon: light readouts update now; heavy work deferred to timer
            If lightReadouts Then
                Me.Viewer.UpdateScrubReadouts(If(lineIdx >= BreakPointSlider.MaxValue, -1, lineIdx))
                UpdateCurrentToolLabel(lineIdx)
            End If

            ' Only the newest index is kept, and restarting the timer pushes the trailing apply to
            ' 130 ms after the last request. Requests at 0, 50 and 100 ms apply at 0 ms, then
            ' again near 230 ms with the value from 100 ms.
            _pendingApplyIdx = lineIdx
            _applyThrottleTimer.Stop()
            _applyThrottleTimer.Start()

        End If

    End Sub

    Private Sub ApplyThrottleTimer_Tick(sender As Object, e As EventArgs) _
        Handles _applyThrottleTimer.Tick

        _applyThrottleTimer.Stop()
        ' -1 means nothing is pending.
        If _pendingApplyIdx < 0 Then Return

        Dim idx As Integer = _pendingApplyIdx
        _pendingApplyIdx = -1
        ApplyBreakpoint(idx)

    End Sub

    Private Sub ApplyBreakpoint(lineIdx As Integer)

        If Me.Viewer Is Nothing Then Return

        If lineIdx >= BreakPointSlider.MaxValue Then
            Me.Viewer.ShowAll()   ' - Reset to full program - clears any sim overlay.
        Else
            Me.Viewer.ShowUpToLine(lineIdx)
        End If

        UpdateCurrentToolLabel(lineIdx)
        ' Timed after the apply finishes, so a slow render also delays the next one.
        _lastHeavyApplyMs = _applySw.ElapsedMilliseconds

    End Sub

#Region " Virtual Run (Play Simulation) "

    ''' <summary>
    ''' The timer ticks every 33 ms, about 30 updates a second.
    ''' </summary>
    Private WithEvents _simTimer As New Timer With {.Interval = 33}
    Private _simActive As Boolean = False
    Private _simElapsedSec As Double = 0
    Private _simSpeed As Double = 1.0
    Private _simLastTickMs As Long = 0
    Private tsbPlaySim As ToolStripSplitButton

    Private Sub EnsurePlayButton()
        If tsbPlaySim IsNot Nothing Then Return

        tsbPlaySim = New ToolStripSplitButton With {
            .Text = "▶ Play",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .ToolTipText = "Virtual run: watch the job cut in estimated real time." &
                    vbCrLf & "Dropdown picks the playback speed. Dragging the slider stops it."
        }

        ' Each item's Tag holds its speed. 1x starts checked to match _simSpeed.
        For Each sp As Double In {1.0, 2.0, 5.0, 10.0, 25.0}
            Dim mi As New ToolStripMenuItem(sp.ToString("0.#") & "x speed")
            mi.Tag = sp
            mi.Checked = (sp = 1.0)
            AddHandler mi.Click, AddressOf OnSimSpeedPicked
            tsbPlaySim.DropDownItems.Add(mi)
        Next

        AddHandler tsbPlaySim.ButtonClick, AddressOf OnPlaySimClicked

        ' Place right before the Reset button
        Dim idx As Integer = tsMain.Items.IndexOf(tsbFit)
        ' The button is appended at the end when the Reset button is missing.
        If idx < 0 Then idx = tsMain.Items.Count
        tsMain.Items.Insert(idx, tsbPlaySim)
    End Sub

    Private Sub OnPlaySimClicked(sender As Object, e As EventArgs)
        If _simActive Then
            StopSimPlayback()
        Else
            StartSimPlayback()
        End If
    End Sub

    Private Sub OnSimSpeedPicked(sender As Object, e As EventArgs)
        Dim clicked As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        _simSpeed = CDbl(clicked.Tag)

        For Each dropItem As ToolStripItem In tsbPlaySim.DropDownItems
            Dim mi As ToolStripMenuItem = TryCast(dropItem, ToolStripMenuItem)
            If mi IsNot Nothing Then
                mi.Checked = mi Is clicked
            End If
        Next
    End Sub

    Private Sub StartSimPlayback()

        If Viewer Is Nothing OrElse _isJobRunning Then Return

        Dim total As Double = Viewer.GetTotalEstimatedSeconds()
        ' Programs estimated at half a second or less are not played.
        If total <= 0.5 Then Return

        Dim startLine As Integer = BreakPointSlider.Value
        If startLine >= BreakPointSlider.MaxValue Then startLine = 0

        ' Elapsed time is seeded from the estimate at the start line, so playback resumes from the
        ' slider position.
        _simElapsedSec = Viewer.GetEstimatedSecondsAtLine(startLine)
        _simLastTickMs = _applySw.ElapsedMilliseconds
        _simActive = True
        Viewer.SimPlaybackActive = True
        tsbPlaySim.Text = "⏸ Pause"
        _simTimer.Start()
    End Sub

    Private Sub StopSimPlayback()
        ' Returns at once when idle, so callers need not check _simActive.
        If Not _simActive Then Return
        _simActive = False
        _simTimer.Stop()
        If Viewer IsNot Nothing Then Viewer.SimPlaybackActive = False
        If tsbPlaySim IsNot Nothing Then tsbPlaySim.Text = "▶ Play"
    End Sub

    Private Sub SimTimer_Tick(sender As Object, e As EventArgs) Handles _simTimer.Tick

        ' This also covers a tick already queued after playback stopped.
        If Viewer Is Nothing OrElse Not _simActive Then
            StopSimPlayback()
            Return
        End If

        Dim nowMs As Long = _applySw.ElapsedMilliseconds
        ' Sim time advances by the measured gap between ticks times the speed, not by the nominal
        ' 33 ms, so late ticks do not slow playback. At 5x speed, a tick arriving 40 ms after the
        ' last adds 0.2 s.
        Dim deltaSec As Double = Math.Max(0L, nowMs - _simLastTickMs) / 1000.0
        _simLastTickMs = nowMs
        _simElapsedSec += deltaSec * _simSpeed

        Dim total As Double = Viewer.GetTotalEstimatedSeconds()

        ' - Sim complete: snap slider to end and drop back to a full render
        If _simElapsedSec >= total Then
            StopSimPlayback()

            ' Suppressed so the assignment does not re-enter ValueChanged; the final full-program
            ' state is applied directly below.
            _suppressSliderEvent = True
            BreakPointSlider.Value = BreakPointSlider.MaxValue
            _suppressSliderEvent = False

            ' A throttled apply still pending from an earlier tick would show that line after this.
            _pendingApplyIdx = -1
            ApplyBreakpoint(BreakPointSlider.MaxValue)
            Return
        End If

        Dim line As Integer = Viewer.GetLineAtSeconds(_simElapsedSec)
        Dim lineStart As Double = Viewer.GetLineStartSeconds(line)
        Dim lineDur As Double = Viewer.GetLineDurationSeconds(line)
        ' This is the fraction of the current line already played. A near-zero duration counts as
        ' finished, which avoids dividing by it. A line starting at 10.0 s and lasting 2.0 s gives
        ' 0.25 at 10.5 s elapsed.
        Dim within As Double = If(lineDur > 0.0001, (_simElapsedSec - lineStart) / lineDur, 1.0)

        ' Suppressed because ValueChanged would otherwise stop the playback this tick is driving.
        _suppressSliderEvent = True
        BreakPointSlider.Value = Math.Min(line, BreakPointSlider.MaxValue)
        _suppressSliderEvent = False

        ' - Cheap overlay render: full geometry shows through, only chunks up to `line` get tinted.
        Viewer.UpdateSimPosition(line, within, _simElapsedSec)
        UpdateCurrentToolLabel(line)

        ' Readouts were just updated above, so only the heavy ShowUpToLine is throttled here, at
        ' most once per 130 ms.
        RequestThrottledApply(line, False)
    End Sub

#End Region

    ''' <summary>A line was clicked in the viewer - use it as the new sliding-window position.</summary>
    Private Sub OnLineClicked(gcodeLineIndex As Integer)
        ' Clicks are ignored during a job, leaving the slider to live tracking.
        If _isJobRunning Then Return
        If gcodeLineIndex < 0 Then Return
        If Me.Viewer Is Nothing Then Return
        _suppressSliderEvent = True
        BreakPointSlider.Value = Math.Min(gcodeLineIndex, BreakPointSlider.MaxValue)
        _suppressSliderEvent = False
        Me.Viewer.ShowUpToLine(gcodeLineIndex)
        UpdateCurrentToolLabel(gcodeLineIndex)
    End Sub

    ''' <summary>Live-tracking reported a new line - if live following, advance the sliding window.</summary>
    Private Sub OnTrackingPositionUpdated(gcodeLineIndex As Integer)

        If Not _isJobRunning Then Return

        If Not Me.mnuLiveFollowJob.Checked Then Return

        If gcodeLineIndex < 0 Then Return

        ' Tracking updates may arrive off the UI thread. The call is re-posted to the UI thread
        ' and runs these checks again there.
        If Me.InvokeRequired Then

            Me.BeginInvoke(Sub() Me.OnTrackingPositionUpdated(gcodeLineIndex))
            Return

        End If

        ' Recorded before the scrub check so MouseUp can jump back to the latest live line.
        _lastLiveLine = gcodeLineIndex

        ' Don't override the user's slider position while they are actively scrubbing
        If _userScrubbing Then Return

        ' Lines past the slider range are clamped to the end, which shows the whole program.
        Dim clampedLine As Integer = Math.Min(gcodeLineIndex, BreakPointSlider.MaxValue)
        _suppressSliderEvent = True
        BreakPointSlider.Value = clampedLine
        _suppressSliderEvent = False

        If clampedLine >= BreakPointSlider.MaxValue Then
            Me.Viewer.ShowAll()
        Else
            Me.Viewer.ShowUpToLine(clampedLine)
        End If

        UpdateCurrentToolLabel(clampedLine)

    End Sub

#End Region

#Region " Tool Layers "

    ''' <summary>
    ''' Rebuilds the per-tool show/hide menu from the current ToolColors dictionary.
    ''' </summary>
    Private Sub PopulateToolLayers()

        ' Cleared first, so with no viewer the menu stays empty.
        tsbToolsFilter.DropDownItems.Clear()

        If Viewer Is Nothing Then Return

        ' Laser jobs get one disabled entry instead of per-tool toggles.
        If Viewer.IsLaserMode Then
            Dim laserItem As New ToolStripMenuItem("Laser Mode (S-value colouring)") With {.Enabled = False}
            tsbToolsFilter.DropDownItems.Add(laserItem)
            Return
        End If

        Dim colors = Viewer.ToolColors
        ' Copied before sorting so the viewer's collection is not reordered.
        Dim sortedTools As New List(Of Integer)(Viewer.ToolNumbers)
        sortedTools.Sort()

        For Each t As Integer In sortedTools

            ' Build a human-readable menu label
            Dim desc As String = Nothing
            If ToolDescriptions.ContainsKey(t) AndAlso
               Not String.IsNullOrWhiteSpace(ToolDescriptions(t)) Then
                desc = ToolDescriptions(t)
            End If

            Dim label As String
            If desc IsNot Nothing Then
                label = "T" & t.ToString & " - " & desc & "  [" & DetectToolProfileTag(desc) & "]"
            ElseIf t = 0 Then
                label = "T0 - Default Tool  [Flat]"
            Else
                label = "T" & t.ToString & "  [Flat]"
            End If

            Dim item As New ToolStripMenuItem(label)
            item.CheckOnClick = True
            item.Checked = True
            item.Tag = t

            ' Color swatch from the 3D view palette
            If colors.ContainsKey(t) Then
                Dim wc = colors(t)
                ' Alpha is forced opaque for the menu swatch.
                Dim drawingColor = Drawing.Color.FromArgb(255, wc.R, wc.G, wc.B)
                item.Image = CreateColorSwatch(drawingColor)
            End If

            ' Loop variables are copied so each handler keeps its own tool and description.
            Dim capturedTool As Integer = t
            Dim capturedDesc As String = desc
            ' With CheckOnClick, a click both toggles visibility through CheckedChanged and
            ' applies the description through Click.
            AddHandler item.CheckedChanged,
                Sub(s, ev)
                    If Me.Viewer IsNot Nothing Then
                        Me.Viewer.SetToolVisible(capturedTool, DirectCast(s, ToolStripMenuItem).Checked)
                    End If
                End Sub
            AddHandler item.Click,
                Sub(s, ev)
                    If capturedDesc IsNot Nothing Then ApplyToolInfo(capturedDesc)
                End Sub

            tsbToolsFilter.DropDownItems.Add(item)

        Next

        ' Apply the first tool's description to the cut-view settings
        If sortedTools.Count > 0 AndAlso ToolDescriptions.ContainsKey(sortedTools(0)) Then
            Dim firstDesc = ToolDescriptions(sortedTools(0))
            If Not String.IsNullOrWhiteSpace(firstDesc) Then ApplyToolInfo(firstDesc)
        End If

    End Sub

    ''' <summary>
    ''' Matches the embedded custom tool-profile token (U prefix followed by the encoded profile).
    ''' </summary>
    Private Shared ReadOnly CustomTokenRx As New Regex(
        "\bU([0-9A-HJ-LN-TV-Z]{4,}M\d+\.?\d*)\b",
        RegexOptions.IgnoreCase)

    ''' <summary>Extracts the custom tool-profile token from a description; empty when absent.</summary>
    Private Shared Function ExtractProfileToken(description As String) As String

        If String.IsNullOrWhiteSpace(description) Then Return ""

        ' The input is upper-cased first. The code part takes four or more letters or digits other
        ' than I, M and U, so the first M ends it and the number after it follows. UAB12M6 gives
        ' AB12M6.
        Dim m = CustomTokenRx.Match(description.ToUpperInvariant())
        Return If(m.Success, m.Groups(1).Value, "")

    End Function

    ''' <summary>Returns a short human-readable profile label for a toolpath description.</summary>
    Private Shared Function DetectToolProfileTag(description As String) As String

        If String.IsNullOrWhiteSpace(description) Then Return "Flat"
        Dim d = description.ToUpperInvariant()

        ' Order matters here. The custom token is tested first, and taper ball comes before ball
        ' nose because TAPERED BALL NOSE contains BALL NOSE. CARV and ENGRAV are prefixes, so
        ' CARVING and ENGRAVING match. ApplyToolInfo uses its own keyword checks, so the same text
        ' can get a different type there: TAPER BALL 10° is Taper Ball here and V-bit there.
        If CustomTokenRx.IsMatch(d) Then Return "Custom"
        If d.Contains("TAPER BALL") OrElse d.Contains("TAPERBALL") OrElse
           d.Contains("TAPER-BALL") OrElse d.Contains("TAPERED BALL") OrElse
           Regex.IsMatch(d, "\bTBN\b") Then Return "Taper Ball"
        If d.Contains("BALL NOSE") OrElse d.Contains("BALLNOSE") OrElse
           d.Contains("BALL-NOSE") Then Return "Ball Nose"
        If d.Contains("°") OrElse d.Contains("CHAMFER") OrElse d.Contains("CARV") OrElse
           d.Contains("ENGRAV") OrElse Regex.IsMatch(d, "\bV[\s\-]?(BIT|CUT)") OrElse
           Regex.IsMatch(d, "['""]\s*V\s*['""]") OrElse
           Regex.IsMatch(d, "\b\d+\s*DEG") Then Return "V-Bit"
        ' A plain CUSTOM word is checked last, so a description that also names a V-bit reads as
        ' V-Bit.
        If Regex.IsMatch(d, "\bCUSTOM\b") Then Return "Custom"
        Return "Flat"

    End Function

    ''' <summary>Detects cutting-bit shape from a controller description.</summary>
    Private Shared Function DetectToolType(description As String) As CutToolType

        ' These cases must match the strings DetectToolProfileTag returns; any other string falls
        ' back to Flat.
        Select Case DetectToolProfileTag(description)
            Case "Taper Ball" : Return CutToolType.TaperBall
            Case "Ball Nose" : Return CutToolType.BallNose
            Case "V-Bit" : Return CutToolType.VBit
            Case "Custom" : Return CutToolType.Custom
            Case Else : Return CutToolType.Flat
        End Select

    End Function

    ''' <summary>Extracts Rnn.nn tip-radius token; returns 0 when absent.</summary>
    Private Shared Function ExtractTipRadius(description As String) As Double

        If String.IsNullOrWhiteSpace(description) Then Return 0
        ' The token must end at a non-word character. A number run straight into letters
        ' backtracks: R1.5MM yields 1, and R2MM does not match at all, so it gives 0.
        Dim m = Regex.Match(
            description.ToUpperInvariant(), "\bR(\d+\.?\d*)\b")
        If m.Success Then
            Dim val As Double = 0
            Double.TryParse(m.Groups(1).Value,
                System.Globalization.NumberStyles.Any,
                System.Globalization.CultureInfo.InvariantCulture, val)
            Return val
        End If
        Return 0

    End Function

    ''' <summary>Extracts Fnn.nn tip-flat token; returns 0 when absent.</summary>
    Private Shared Function ExtractTipFlat(description As String) As Double

        If String.IsNullOrWhiteSpace(description) Then Return 0
        ' The same boundary rule as the tip radius applies: F0.2 yields 0.2, and F0.2MM yields 0.
        Dim m = Regex.Match(
            description.ToUpperInvariant(), "\bF(\d+\.?\d*)\b")
        If m.Success Then
            Dim val As Double = 0
            Double.TryParse(m.Groups(1).Value,
                System.Globalization.NumberStyles.Any,
                System.Globalization.CultureInfo.InvariantCulture, val)
            Return val
        End If
        Return 0

    End Function

    ''' <summary>Extracts the first "digits + MM" size token; 0 = no match.</summary>
    Private Shared Function ExtractDiameter(description As String) As Double

        If String.IsNullOrWhiteSpace(description) Then Return 0
        Dim d = description.ToUpperInvariant()
        ' There is no word boundary, so the first number followed by MM wins. Both 6.35 MM and 6MM
        ' match, and a description without MM gives 0.
        Dim m = Regex.Match(d, "(\d+\.?\d*)\s*MM")
        If m.Success Then
            Dim val As Double = 0
            Double.TryParse(m.Groups(1).Value, System.Globalization.NumberStyles.Any,
                            System.Globalization.CultureInfo.InvariantCulture, val)
            Return val
        End If
        Return 0

    End Function

    ''' <summary>Extracts the included angle (degrees) from a V-bit controller description.</summary>
    Private Shared Function ExtractVBitAngle(description As String) As Double

        If String.IsNullOrWhiteSpace(description) Then Return 90.0
        Dim d = description.ToUpperInvariant()

        ' Decimal angles are read whole, so 22.5° gives 22.5. Values outside 0 to 180,
        ' exclusive, fall back to 90.
        Dim m = Regex.Match(d, "(\d+\.?\d*)\s*°")
        If Not m.Success Then m = Regex.Match(d, "(\d+\.?\d*)\s*DEG")
        If m.Success Then
            Dim val As Double = 0
            If Double.TryParse(m.Groups(1).Value, System.Globalization.NumberStyles.Any,
                               System.Globalization.CultureInfo.InvariantCulture, val) Then
                If val > 0 AndAlso val < 180 Then Return val
            End If
        End If

        Return 90.0

    End Function

    ''' <summary>
    ''' Scans session tool descriptions , detects cutting-bit type, extracts the effective
    ''' diameter, V-bit angle, and ball-nose radius, then calls SetToolProfiles on the viewer.
    ''' </summary>
    Public Sub BuildAndApplyToolProfiles()

        If Viewer Is Nothing Then Return

        Dim defaultDiam As Double = 4.0
        Double.TryParse(Me.txtEndmillDiam.Text,
                        System.Globalization.NumberStyles.Any,
                        System.Globalization.CultureInfo.InvariantCulture,
                        defaultDiam)
        ' TryParse writes 0 on failure, and this check restores 4 for an empty or unparsable box.
        If defaultDiam <= 0 Then defaultDiam = 4.0

        Dim profiles As New Dictionary(Of Integer, ToolCutProfile)
        ' Only tools that have a description get a profile.
        For Each kvp In ToolDescriptions
            Dim toolType As CutToolType = DetectToolType(kvp.Value)
            Dim diam As Double = ExtractDiameter(kvp.Value)
            If diam <= 0 Then diam = defaultDiam
            ' The angle matters only for V-bits and taper balls; other shapes get 90.
            Dim angle As Double = If(toolType = CutToolType.VBit OrElse toolType = CutToolType.TaperBall,
                                     ExtractVBitAngle(kvp.Value), 90.0)
            Dim tipRad As Double = If(toolType = CutToolType.TaperBall,
                                      ExtractTipRadius(kvp.Value), 0.0)
            Dim tipFlat As Double = If(toolType = CutToolType.VBit,
                                       ExtractTipFlat(kvp.Value), 0.0)

            Dim customR As Double() = Nothing
            Dim customBase As Double = 0
            If toolType = CutToolType.Custom Then
                Dim token As String = ExtractProfileToken(kvp.Value)
                ' Custom profiles decode with half the diameter as the radius.
                If token.Length = 0 OrElse Not ToolProfileCodec.TryDecodeHeaderToken(
                        token, diam / 2.0, customR, customBase) Then
                    ' - Undecodable custom tool - degrade to flat so geometry still cuts.
                    toolType = CutToolType.Flat
                    customR = Nothing
                    customBase = 0
                End If
            End If

            profiles(kvp.Key) = New ToolCutProfile(diam, toolType, angle, tipRad, tipFlat,
                                                   customR, customBase)
        Next
        ' With no descriptions, the viewer keeps whatever profiles it had.
        If profiles.Count > 0 Then Viewer.SetToolProfiles(profiles)

    End Sub

    ''' <summary>
    ''' Sets the endmill diameter box from the host without triggering a cut view rebuild.
    ''' </summary>
    Public Sub SetHostEndmillDiameter(diam As Double)

        ' Zero or negative diameters are ignored.
        If diam <= 0 Then Return
        ' Suppress so the assignment doesn't re-enter the change handler.
        _suppressCutViewEvents = True
        Try
            Me.txtEndmillDiam.Text = diam.ToString("0.###",
                System.Globalization.CultureInfo.InvariantCulture)
        Finally
            _suppressCutViewEvents = False
        End Try

    End Sub

    ''' <summary>Forwards host-computed pre-carved regions to the viewer.</summary>
    Public Sub SetHostPreCarvedRegions(regions As List(Of PreCarvedRegion))

        ' Binds the viewer field to GViewer so this works before Initialize.
        If Viewer Is Nothing Then Viewer = GViewer
        If Viewer IsNot Nothing Then Viewer.SetPreCarvedRegions(regions)

    End Sub

    ''' <summary>
    ''' Host-assigned tool descriptor, used when tool descriptions come only from an
    ''' external source (a generated tool library) rather than being parsed from T-comments.
    ''' Builds a description from the supplied facts and stores it in ToolDescriptions.
    ''' </summary>
    Public Sub SetHostToolInfo(toolNum As Integer, diameter As Double,
                               typeText As String, toolName As String)

        Dim ci = System.Globalization.CultureInfo.InvariantCulture
        Dim haystack = (typeText & " " & toolName).Trim()

        ' Reconstruct the menu label from parsed facts so the displayed description carries
        ' the effectively used size and shape.
        Dim profile = DetectToolProfileTag(haystack)
        ' The label is read back later by DetectToolProfileTag and the Extract functions, so it is
        ' built in their formats. The diameter comes first, where ExtractDiameter finds it before
        ' any size in the name. Diameter 6, type V-Bit 60° and name Chamfer give "6mm V-Bit 60° -
        ' Chamfer".
        Dim parts As New List(Of String)()
        If diameter > 0 Then parts.Add(diameter.ToString("0.###", ci) & "mm")

        Select Case profile
            Case "Taper Ball"
                parts.Add("Taper Ball " & ExtractVBitAngle(haystack).ToString("0.#", ci) & "°")
                Dim tipRad = ExtractTipRadius(haystack)
                If tipRad > 0 Then parts.Add("R" & tipRad.ToString("0.###", ci))
            Case "Ball Nose"
                ' The ball radius is half the tool diameter.
                parts.Add("Ball Nose")
                ' A 6 mm ball nose is labelled R3.
                If diameter > 0 Then parts.Add("R" & (diameter / 2).ToString("0.###", ci))
            Case "V-Bit"
                parts.Add("V-Bit " & ExtractVBitAngle(haystack).ToString("0.#", ci) & "°")
                Dim tipFlat = ExtractTipFlat(haystack)
                If tipFlat > 0 Then parts.Add("F" & tipFlat.ToString("0.###", ci))
            Case "Custom"
                parts.Add("Custom")
                Dim token = ExtractProfileToken(haystack)
                If token.Length > 0 Then parts.Add("U" & token)
            Case Else
                parts.Add("Flat")
        End Select

        Dim label = String.Join(" ", parts)
        Dim nm = If(toolName, "").Trim()
        If nm <> "" Then label = label & " - " & nm

        ToolDescriptions(toolNum) = label

    End Sub

    ''' <summary>Updates the status bar label for the current tool at the given line index.</summary>
    Private Sub UpdateCurrentToolLabel(lineIdx As Integer)

        If Viewer Is Nothing Then Return
        Dim toolNum As Integer = Viewer.GetToolAtLine(lineIdx)

        Me.lblCurrentTool.Visible = True

        If ToolDescriptions.ContainsKey(toolNum) AndAlso
           Not String.IsNullOrWhiteSpace(ToolDescriptions(toolNum)) Then

            Dim desc As String = ToolDescriptions(toolNum)
            Dim profile As String = DetectToolProfileTag(desc)
            Me.lblCurrentTool.Text = "Current Tool: T" & toolNum.ToString & " - " & desc & "  [" & profile & "]"

        ElseIf toolNum = 0 AndAlso (Viewer.ToolNumbers Is Nothing OrElse Viewer.ToolNumbers.Count <= 1) Then
            Me.lblCurrentTool.Text = "Current Tool: Not specified"
        Else
            Me.lblCurrentTool.Text = "Current Tool: T" & toolNum.ToString
        End If

        ' ApplyToolInfo can rebuild the cut view, so it runs only when the tool changes, not on
        ' every line while scrubbing.
        If toolNum = _lastActiveToolNum Then Return
        _lastActiveToolNum = toolNum

        If ToolDescriptions.ContainsKey(toolNum) Then ApplyToolInfo(ToolDescriptions(toolNum))

    End Sub

    ''' <summary>Creates a 16x16 color swatch bitmap for menu item icons.</summary>
    Private Shared Function CreateColorSwatch(c As Drawing.Color) As Drawing.Image

        ' DrawRectangle covers width plus one pixels, so 15 keeps the border inside the 16-pixel
        ' bitmap.
        Dim bmp As New Drawing.Bitmap(16, 16)

        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)

            Using fill As New Drawing.SolidBrush(c)

                g.FillRectangle(fill, 0, 0, 16, 16)

            End Using

            ' Alpha 120 gives a semi-transparent black outline.
            Using border As New Drawing.Pen(Drawing.Color.FromArgb(120, 0, 0, 0), 1.0F)

                g.DrawRectangle(border, 0, 0, 15, 15)

            End Using

        End Using

        Return bmp

    End Function

    ''' <summary>Clicking the Tool Layers label opens the full dropdown (ToolStripSplitButton).</summary>
    Private Sub tsbToolsFilter_Click(sender As Object, e As EventArgs) Handles tsbToolsFilter.Click

        Me.tsbToolsFilter.ShowDropDown()

    End Sub

#End Region

#Region " Options "

    Private Sub mnuShowGrid_CheckedChanged(sender As Object, e As EventArgs) Handles mnuShowGrid.CheckedChanged

        ' The designer checks the item before Initialize has read the saved choice.
        If Not _initialized Then Return
        My.Settings.CutViewShowGrid = mnuShowGrid.Checked
        My.Settings.Save()
        If Viewer IsNot Nothing Then Viewer.ShowGrid = mnuShowGrid.Checked

    End Sub

    Private Sub mnuShowToolModel_CheckedChanged(sender As Object, e As EventArgs) Handles mnuShowToolModel.CheckedChanged

        My.Settings.ShowToolModel = mnuShowToolModel.Checked
        My.Settings.Save()
        If Viewer IsNot Nothing Then Viewer.ShowToolModel = mnuShowToolModel.Checked

    End Sub

    Private Sub mnuMachineView_CheckedChanged(sender As Object, e As EventArgs) Handles mnuMachineView.CheckedChanged

        My.Settings.CutViewMachineView = mnuMachineView.Checked
        My.Settings.Save()
        If Viewer IsNot Nothing Then Viewer.SetMachineViewEnabled(mnuMachineView.Checked)

    End Sub

    Private Sub mnuLiveFollowJob_CheckedChanged(sender As Object, e As EventArgs) Handles mnuLiveFollowJob.CheckedChanged

        ' The designer checks the item before Initialize has read the saved choice.
        If Not _initialized Then Return
        My.Settings.LiveFollowJob = mnuLiveFollowJob.Checked
        My.Settings.Save()
        If Viewer IsNot Nothing Then Viewer.LiveFollowEnabled = mnuLiveFollowJob.Checked

    End Sub

    ''' <summary>Applies the display unit mode 0=Auto, 1=mm, 2=inches from settings.</summary>
    Private Sub ApplyDisplayUnitsFromSettings()

        ' Out-of-range stored values fall back to Auto (0).
        Dim mode As Integer = My.Settings.DisplayUnitsMode
        If mode < 0 OrElse mode > 2 Then mode = 0
        mnuUnitsAuto.Checked = (mode = 0)
        mnuUnitsMm.Checked = (mode = 1)
        mnuUnitsInches.Checked = (mode = 2)
        If Viewer IsNot Nothing Then Viewer.SetDisplayUnitMode(mode)

    End Sub

    Private Sub mnuUnitsAuto_Click(sender As Object, e As EventArgs) Handles mnuUnitsAuto.Click
        My.Settings.DisplayUnitsMode = 0
        My.Settings.Save()
        ApplyDisplayUnitsFromSettings()
    End Sub

    Private Sub mnuUnitsMm_Click(sender As Object, e As EventArgs) Handles mnuUnitsMm.Click
        My.Settings.DisplayUnitsMode = 1
        My.Settings.Save()
        ApplyDisplayUnitsFromSettings()
    End Sub

    Private Sub mnuUnitsInches_Click(sender As Object, e As EventArgs) Handles mnuUnitsInches.Click
        My.Settings.DisplayUnitsMode = 2
        My.Settings.Save()
        ApplyDisplayUnitsFromSettings()
    End Sub

    ''' <summary>Tells the viewer whether the machine works in inches.</summary>
    Public Sub SetMachineUnitsFromHost(imperial As Boolean)

        ' Binds the viewer field to GViewer so a host can call this before Initialize.
        If Viewer Is Nothing Then Viewer = GViewer
        Viewer.SetMachineImperial(imperial)

    End Sub

    ''' <summary>Applies the stored job type override to the menu and the viewer.</summary>
    Private Sub ApplyJobTypeOverrideFromSettings()

        Dim stored As Integer = My.Settings.JobTypeOverride
        Dim jt As JobType
        ' An unknown stored value falls back to Auto. The click handlers below store 0 to 4, which
        ' must match JobType's numeric values.
        If [Enum].IsDefined(GetType(JobType), stored) Then
            jt = CType(stored, JobType)
        Else
            jt = JobType.Unknown
        End If

        mnuJobTypeAuto.Checked = (jt = JobType.Unknown)
        mnuJobTypeRouter.Checked = (jt = JobType.Router)
        mnuJobTypeLaser.Checked = (jt = JobType.Laser)
        mnuJobTypePlasma.Checked = (jt = JobType.Plasma)
        mnuJobTypePenKnife.Checked = (jt = JobType.PenKnife)
        If Viewer IsNot Nothing Then Viewer.JobTypeOverride = jt

    End Sub

    ''' <summary>
    ''' Only the viewer changes. The menu checks and the stored override stay as they are, and the
    ''' next ApplyJobTypeOverrideFromSettings replaces this value.
    ''' </summary>
    Public Sub SetJobTypeFromHost(jt As JobType)

        If Viewer Is Nothing Then Viewer = GViewer
        Viewer.JobTypeOverride = jt

    End Sub

    ''' <summary>Maps a host job type name to a job type; anything unrecognised is a router job.</summary>
    Public Sub SetJobTypeFromHost(jobTypeName As String)

        ' Checks run in order, so a name containing both laser and pen is Laser. Null or unmatched
        ' names are Router.
        Dim name As String = If(jobTypeName, "").ToLowerInvariant()
        Dim jt As JobType = JobType.Router
        If name.Contains("laser") Then
            jt = JobType.Laser
        ElseIf name.Contains("plasma") Then
            jt = JobType.Plasma
        ElseIf name.Contains("pen") OrElse name.Contains("knife") Then
            jt = JobType.PenKnife
        End If
        SetJobTypeFromHost(jt)

    End Sub

    Private Sub mnuJobTypeAuto_Click(sender As Object, e As EventArgs) Handles mnuJobTypeAuto.Click
        My.Settings.JobTypeOverride = JobType.Unknown
        My.Settings.Save()
        ApplyJobTypeOverrideFromSettings()
    End Sub

    Private Sub mnuJobTypeRouter_Click(sender As Object, e As EventArgs) Handles mnuJobTypeRouter.Click
        My.Settings.JobTypeOverride = JobType.Router
        My.Settings.Save()
        ApplyJobTypeOverrideFromSettings()
    End Sub

    Private Sub mnuJobTypeLaser_Click(sender As Object, e As EventArgs) Handles mnuJobTypeLaser.Click
        My.Settings.JobTypeOverride = JobType.Laser
        My.Settings.Save()
        ApplyJobTypeOverrideFromSettings()
    End Sub

    Private Sub mnuJobTypePlasma_Click(sender As Object, e As EventArgs) Handles mnuJobTypePlasma.Click
        My.Settings.JobTypeOverride = JobType.Plasma
        My.Settings.Save()
        ApplyJobTypeOverrideFromSettings()
    End Sub

    Private Sub mnuJobTypePenKnife_Click(sender As Object, e As EventArgs) Handles mnuJobTypePenKnife.Click
        My.Settings.JobTypeOverride = JobType.PenKnife
        My.Settings.Save()
        ApplyJobTypeOverrideFromSettings()
    End Sub

    Public Event HomingCornerChanged(corner As Integer)

    Public Sub ShowHomingCornerMenu(corner As Integer)

        ' The menu stays hidden until a host calls this.
        Me.mnuHomingCorner.Visible = True
        SetHomingCornerChecks(corner)

    End Sub

    Private Sub SetHomingCornerChecks(corner As Integer)

        Me.mnuHomingCornerAuto.Checked = (corner = 0)
        Me.mnuHomingCornerBR.Checked = (corner = 1)
        Me.mnuHomingCornerBL.Checked = (corner = 2)
        Me.mnuHomingCornerFR.Checked = (corner = 3)
        Me.mnuHomingCornerFL.Checked = (corner = 4)

    End Sub

    Private Sub HomingCornerItem_Click(sender As Object, e As EventArgs) _
        Handles mnuHomingCornerAuto.Click, mnuHomingCornerBR.Click,
        mnuHomingCornerBL.Click, mnuHomingCornerFR.Click, mnuHomingCornerFL.Click

        ' Codes 0 to 4 must stay in step with SetHomingCornerChecks. The choice is not stored
        ' here; the host gets it through HomingCornerChanged.
        Dim corner As Integer = 0
        If sender Is Me.mnuHomingCornerBR Then corner = 1
        If sender Is Me.mnuHomingCornerBL Then corner = 2
        If sender Is Me.mnuHomingCornerFR Then corner = 3
        If sender Is Me.mnuHomingCornerFL Then corner = 4

        SetHomingCornerChecks(corner)
        RaiseEvent HomingCornerChanged(corner)

    End Sub

    ''' <summary>Host-driven setter - flips the Mesh/Cutting view without raising handlers.</summary>
    Public Sub SetCutViewFromHost(enabled As Boolean)

        mnuShowCutView.Checked = enabled
        mnuMeshView.Checked = Not enabled

        ' For a program that is already loaded, rebuild the cutting view or remove it.
        If Me.Viewer IsNot Nothing AndAlso Me.Viewer.LineCount > 0 Then
            ' Changing Checked in code raises no Click, so nothing is saved to settings. Only an
            ' already loaded program is rebuilt or cleared.
            If enabled Then ApplyCutViewWithSentinel() Else ApplyCutView()
        End If

    End Sub

#End Region

#Region " Cut View Settings "

    Private _stockColor As System.Drawing.Color = Drawing.Color.FromArgb(210, 190, 160)
    Private _cutViewDebounceTimer As Timer
    ''' <summary>
    ''' This starts True so designer-set texts and checks are ignored until Initialize has loaded
    ''' settings.
    ''' </summary>
    Private _suppressCutViewEvents As Boolean = True

    Private _currentToolType As CutToolType = CutToolType.Flat
    Private _currentVBitAngle As Double = 90.0
    Private _currentResolution As CutViewResolution = CutViewResolution.Medium

    ''' <summary>Pushes the current cut view settings to the viewer.</summary>
    Private Sub ApplyCutView()

        If Viewer Is Nothing Then Return

        ' ApplyCutView also turns the cut view off when the button is unchecked.
        Dim enabled As Boolean = mnuShowCutView.Checked

        Dim diam As Double = 4.0
        Double.TryParse(txtEndmillDiam.Text, NumberStyles.Any, CultureInfo.InvariantCulture, diam)
        If diam <= 0 Then diam = 4.0

        Dim margin As Double = 5.0
        ' Double.TryParse sets its output to 0 on failure, so an unparsable margin becomes 0, not
        ' 5. The diameter above gets its 4 back only through the <= 0 check.
        Double.TryParse(txtStockWallMargin.Text, NumberStyles.Any, CultureInfo.InvariantCulture, margin)
        If margin < 0 Then margin = 0

        ' Converted to a WPF colour without alpha.
        Dim stock As System.Windows.Media.Color = System.Windows.Media.Color.FromRgb(_stockColor.R, _stockColor.G, _stockColor.B)

        Dim cellSize As Double = 0
        ' An unparsable cell size or thickness is passed as 0.
        Double.TryParse(txtCustomCellSize.Text, NumberStyles.Any, CultureInfo.InvariantCulture, cellSize)

        Dim z0AtBed As Boolean = mnuZ0AtBed.Checked

        Dim thickness As Double = 0
        Double.TryParse(txtStockThickness.Text, NumberStyles.Any, CultureInfo.InvariantCulture, thickness)

        Viewer.SetCutView(enabled, diam, margin, stock, _currentToolType, _currentVBitAngle,
                          _currentResolution, cellSize, z0AtBed, thickness)

    End Sub

    ''' <summary>
    ''' Applies the cut view while recording the resolution being tried, so that a build
    ''' that never completes makes the next start fall back to a lower resolution.
    ''' </summary>
    Private Sub ApplyCutViewWithSentinel()

        If Not mnuShowCutView.Checked Then
            ApplyCutView()
        Else
            ' This is saved to disk before the build starts, so a hang or crash inside
            ' ApplyCutView leaves the value behind for the next Initialize to find. The Finally
            ' clears it even when ApplyCutView throws, so only a build that never returns counts.
            My.Settings.CutViewResolutionTrying = CInt(_currentResolution)
            My.Settings.Save()
            Try
                ApplyCutView()
            Finally
                My.Settings.CutViewResolutionTrying = -1
                My.Settings.Save()
            End Try
        End If

    End Sub

    Private Sub mnuResLow_Click(sender As Object, e As EventArgs) Handles mnuResLow.Click
        SetResolution(CutViewResolution.Low)
    End Sub
    Private Sub mnuResMedium_Click(sender As Object, e As EventArgs) Handles mnuResMedium.Click
        SetResolution(CutViewResolution.Medium)
    End Sub
    Private Sub mnuResHigh_Click(sender As Object, e As EventArgs) Handles mnuResHigh.Click
        SetResolution(CutViewResolution.High)
    End Sub
    Private Sub mnuResUltra_Click(sender As Object, e As EventArgs) Handles mnuResUltra.Click
        SetResolution(CutViewResolution.Ultra)
    End Sub

    Private Sub SetResolution(res As CutViewResolution)

        ' While suppressed, nothing changes, not even the menu checks.
        If _suppressCutViewEvents Then Return
        _currentResolution = res
        UpdateResolutionChecks()
        My.Settings.CutViewResolution = CInt(res)
        My.Settings.Save()
        ApplyCutViewWithSentinel()

    End Sub

    Private Sub UpdateResolutionChecks()

        mnuResLow.Checked = (_currentResolution = CutViewResolution.Low)
        mnuResMedium.Checked = (_currentResolution = CutViewResolution.Medium)
        mnuResHigh.Checked = (_currentResolution = CutViewResolution.High)
        mnuResUltra.Checked = (_currentResolution = CutViewResolution.Ultra)
        mnuResCustom.Checked = (_currentResolution = CutViewResolution.Custom)

    End Sub

    ''' <summary>Typing a custom cell size switches the resolution to Custom.</summary>
    Private Sub txtCustomCellSize_TextChanged(sender As Object, e As EventArgs) _
        Handles txtCustomCellSize.TextChanged

        ' Ignored until Initialize has finished. Typing any value switches the resolution to
        ' Custom (4) and saves it.
        If _suppressCutViewEvents OrElse Not _initialized Then Return
        My.Settings.CutViewCustomCellSize = txtCustomCellSize.Text
        _currentResolution = CutViewResolution.Custom
        UpdateResolutionChecks()
        My.Settings.CutViewResolution = CutViewResolution.Custom
        My.Settings.Save()
        DebounceCutViewUpdate()

    End Sub

    Private Sub mnuStockColour_Click(sender As Object, e As EventArgs) Handles mnuStockColour.Click

        Using dlg As New ColorDialog()
            dlg.Color = _stockColor
            ' Cancel leaves the colour and settings unchanged.
            If dlg.ShowDialog() = DialogResult.OK Then
                _stockColor = dlg.Color
                My.Settings.CutViewStockColour = _stockColor
                My.Settings.Save()
                mnuStockColour.Image = CreateColorSwatch(_stockColor)
                ' Only the colour is changed in the shown cut view, without a rebuild. When the
                ' view is hidden, the next ApplyCutView picks the colour up from _stockColor.
                If mnuShowCutView.Checked AndAlso Viewer IsNot Nothing Then
                    Viewer.UpdateCutViewColor(System.Windows.Media.Color.FromRgb(_stockColor.R, _stockColor.G, _stockColor.B))
                End If
            End If
        End Using

    End Sub

    ''' <summary>Allows only digits, backspace and a single decimal point.</summary>
    Private Sub NumericKeyFilter(sender As Object, e As KeyPressEventArgs)

        ' Only '.' is accepted as the separator, matching the
        ' invariant-culture parsing in ApplyCutView.
        If Char.IsDigit(e.KeyChar) OrElse e.KeyChar = ControlChars.Back Then Return
        If e.KeyChar = "."c Then
            Dim tb As TextBox = TryCast(sender, TextBox)
            ' A second point is refused.
            If tb IsNot Nothing AndAlso Not tb.Text.Contains(".") Then Return
        End If
        e.Handled = True

    End Sub

    ''' <summary>Returns the full ToolStripItem bound to a TextBox's Tag, or Nothing.</summary>
    Private Function GetToolStripItemFromSender(sender As Object) As ToolStripItem

        Dim c As Control = TryCast(sender, Control)
        If c Is Nothing Then Return Nothing
        Return TryCast(c.Tag, ToolStripItem)

    End Function

    ''' <summary>Locks every dropdown in the chain so mouse-leave cannot collapse it while typing.</summary>
    Private Sub ToolStripInput_GotFocus(sender As Object, e As EventArgs)

        Dim item = GetToolStripItemFromSender(sender)
        If item IsNot Nothing Then SetAncestorAutoClose(item, False)

    End Sub

    Private Sub ToolStripInput_LostFocus(sender As Object, e As EventArgs)

        Dim item = GetToolStripItemFromSender(sender)
        If item IsNot Nothing Then SetAncestorAutoClose(item, True)

    End Sub

    Private Sub ToolStripInput_KeyDown(sender As Object, e As KeyEventArgs)

        If e.KeyCode <> Keys.Enter Then Return
        Dim item = GetToolStripItemFromSender(sender)
        If item IsNot Nothing Then

            ' AutoClose is restored first so the chain can close again later. The walk stops at
            ' the dropdown whose owner item sits on a strip that is not a dropdown, such as
            ' tsMain.
            SetAncestorAutoClose(item, True)
            Dim ddb As ToolStrip = item.Owner

            While ddb IsNot Nothing AndAlso TypeOf ddb Is ToolStripDropDown

                Dim dd = DirectCast(ddb, ToolStripDropDown)
                Dim owner = dd.OwnerItem

                If owner Is Nothing OrElse owner.Owner Is Nothing OrElse Not TypeOf owner.Owner Is ToolStripDropDown Then

                    ' Topmost dropdown - closing it collapses the whole chain.
                    dd.Close()
                    Exit While

                End If

                ddb = owner.Owner

            End While

        End If

        ' Suppress the TextBox's DING.
        e.SuppressKeyPress = True

    End Sub

    ''' <summary>Walks the owner chain setting AutoClose on each ToolStripDropDown.</summary>
    Private Sub SetAncestorAutoClose(item As ToolStripItem, autoClose As Boolean)

        Dim strip As ToolStrip = item.Owner

        While strip IsNot Nothing AndAlso TypeOf strip Is ToolStripDropDown

            Dim dd As ToolStripDropDown = DirectCast(strip, ToolStripDropDown)
            dd.AutoClose = autoClose
            Dim owner = dd.OwnerItem
            If owner Is Nothing Then Exit Sub
            strip = owner.Owner

        End While
    End Sub

    Private Sub txtEndmillDiam_TextChanged(sender As Object, e As EventArgs) _
        Handles txtEndmillDiam.TextChanged

        If _suppressCutViewEvents Then Return
        My.Settings.CutViewEndmillDiam = txtEndmillDiam.Text
        My.Settings.Save()
        DebounceCutViewUpdate()

    End Sub

    Private Sub txtStockWallMargin_TextChanged(sender As Object, e As EventArgs) _
        Handles txtStockWallMargin.TextChanged

        If _suppressCutViewEvents Then Return
        My.Settings.CutViewStockMargin = txtStockWallMargin.Text
        My.Settings.Save()
        DebounceCutViewUpdate()

    End Sub

    ''' <summary>Toggles whether Z0 represents the stock bottom (bed) or the stock top.</summary>
    Private Sub mnuZ0AtBed_CheckedChanged(sender As Object, e As EventArgs) _
        Handles mnuZ0AtBed.CheckedChanged

        If _suppressCutViewEvents Then Return
        My.Settings.CutViewZ0AtBed = mnuZ0AtBed.Checked
        My.Settings.Save()
        DebounceCutViewUpdate()

    End Sub

    ''' <summary>Stock thickness in mm; used when Z0 is at the bed.</summary>
    Private Sub txtStockThickness_TextChanged(sender As Object, e As EventArgs) _
        Handles txtStockThickness.TextChanged

        If _suppressCutViewEvents Then Return
        My.Settings.CutViewStockThickness = txtStockThickness.Text
        My.Settings.Save()
        DebounceCutViewUpdate()

    End Sub

    ''' <summary>Sets mesh color mode 0=Auto, 1=Depth, 2=Tool, 3=Operation and refreshes the view.</summary>
    Private Sub SetColorMode(mode As Integer)

        If _suppressCutViewEvents Then Return
        mnuColorAuto.Checked = (mode = 0)
        mnuColorDepth.Checked = (mode = 1)
        mnuColorTool.Checked = (mode = 2)
        mnuColorOperation.Checked = (mode = 3)
        My.Settings.CutViewMeshColorMode = mode
        My.Settings.Save()
        If Viewer IsNot Nothing Then Viewer.SetMeshColorMode(mode)

    End Sub

    Private Sub mnuColorAuto_Click(sender As Object, e As EventArgs) Handles mnuColorAuto.Click
        SetColorMode(0)
    End Sub
    Private Sub mnuColorDepth_Click(sender As Object, e As EventArgs) Handles mnuColorDepth.Click
        SetColorMode(1)
    End Sub
    Private Sub mnuColorTool_Click(sender As Object, e As EventArgs) Handles mnuColorTool.Click
        SetColorMode(2)
    End Sub
    Private Sub mnuColorOperation_Click(sender As Object, e As EventArgs) Handles mnuColorOperation.Click
        SetColorMode(3)
    End Sub

    Private Sub DebounceCutViewUpdate()

        ' With the cut view hidden, the value is only saved; the next ApplyCutView reads it from
        ' the text box.
        If mnuShowCutView.Checked = False Then Return
        ' The timer is created once. Each call restarts the 500 ms countdown, so four keystrokes
        ' 100 ms apart produce one rebuild, 500 ms after the last.
        If _cutViewDebounceTimer Is Nothing Then

            _cutViewDebounceTimer = New Timer With {.Interval = 500}
            AddHandler _cutViewDebounceTimer.Tick,
                Sub(s, ev)
                    _cutViewDebounceTimer.Stop()
                    ApplyCutViewWithSentinel()
                End Sub

        End If

        _cutViewDebounceTimer.Stop()
        _cutViewDebounceTimer.Start()

    End Sub

    Private Sub mnuShowCutView_Click(sender As Object, e As EventArgs) Handles mnuShowCutView.Click

        ' These buttons have no CheckOnClick. Checks are set by hand so the pair acts like radio
        ' buttons, and clicking the checked one still rebuilds.
        mnuShowCutView.Checked = True
        mnuMeshView.Checked = False
        If _suppressCutViewEvents Then Return
        My.Settings.CutViewPreferredView = mnuShowCutView.Checked
        My.Settings.Save()
        ApplyCutViewWithSentinel()

    End Sub

    Private Sub mnuMeshView_Click(sender As Object, e As EventArgs) Handles mnuMeshView.Click

        mnuMeshView.Checked = True
        mnuShowCutView.Checked = False
        If _suppressCutViewEvents Then Return
        My.Settings.CutViewPreferredView = False
        My.Settings.Save()
        ' ApplyCutView reads the unchecked button and turns the cut view off. No sentinel is used
        ' since nothing is built.
        ApplyCutView()

    End Sub

#Region " Tool ToolProfile "

    Private Sub mnuToolFlat_Click(sender As Object, e As EventArgs) Handles mnuToolFlat.Click
        SetToolProfile(CutToolType.Flat)
    End Sub
    Private Sub mnuToolBallnose_Click(sender As Object, e As EventArgs) Handles mnuToolBallnose.Click
        SetToolProfile(CutToolType.BallNose)
    End Sub
    Private Sub mnuToolVBit_Click(sender As Object, e As EventArgs) Handles mnuToolVBit.Click
        ' Cancel returns an empty string, which fails to parse, so the previous angle is kept but
        ' the profile still switches to V-bit.
        Dim angleStr As String = InputBox("Enter V-bit included angle (degrees):", "V-Bit Angle", _currentVBitAngle.ToString())
        Dim angle As Double = 90.0
        If Double.TryParse(angleStr, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, angle) Then
            If angle > 0 AndAlso angle < 180 Then _currentVBitAngle = angle
        End If
        SetToolProfile(CutToolType.VBit)
    End Sub

    ''' <summary>
    ''' Switches the cut-tool profile, enforcing the single-check rule on top
    ''' of CheckOnClick, and stores the profile and V-bit angle in settings.
    ''' </summary>
    Private Sub SetToolProfile(toolType As CutToolType)

        ' There is no suppression check here, so calls from ApplyToolInfo always save to settings.
        ' Taper ball and custom types leave all three items unchecked.
        _currentToolType = toolType
        mnuToolFlat.Checked = (toolType = CutToolType.Flat)
        mnuToolBallnose.Checked = (toolType = CutToolType.BallNose)
        mnuToolVBit.Checked = (toolType = CutToolType.VBit)
        My.Settings.CutViewToolProfile = CInt(toolType)
        My.Settings.CutViewVBitAngle = _currentVBitAngle
        My.Settings.Save()

        If mnuShowCutView.Checked Then ApplyCutViewWithSentinel()

    End Sub

    ''' <summary>Public entry point to set the cut tool from a G-code tool description.
    ''' Detects ball nose and V-bit angle automatically, and takes the diameter from
    ''' the description when none is given.</summary>
    Public Sub ApplyToolInfo(toolDescription As String, Optional toolDiameter As Double = 0)

        If String.IsNullOrWhiteSpace(toolDescription) Then Return
        Dim desc As String = toolDescription.ToUpper()

        ' Ball nose is tested before the V-bit keywords; taper balls and custom tokens are not
        ' recognised here.
        If desc.Contains("BALL NOSE") OrElse desc.Contains("BALLNOSE") OrElse desc.Contains("BALL-NOSE") Then
            SetToolProfile(CutToolType.BallNose)
        ElseIf desc.Contains("°") OrElse desc.Contains("CHAMFER") OrElse
               Regex.IsMatch(desc, "\bV[\s\-]?(BIT|CARV|ENGRAV|CUT)") OrElse
               Regex.IsMatch(desc, "\b\d+\s*DEG") Then
            SetToolProfile(CutToolType.VBit)
            ' Take the angle from the description when it names one, e.g. "60°" or "60 DEG".
            Dim m = Regex.Match(desc, "(\d+\.?\d*)\s*°")
            If Not m.Success Then m = Regex.Match(desc, "(\d+\.?\d*)\s*DEG")
            If m.Success Then
                Dim angle As Double = 0
                If Double.TryParse(m.Groups(1).Value, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, angle) Then
                    If angle > 0 AndAlso angle < 180 Then _currentVBitAngle = angle
                End If
            End If
        Else
            SetToolProfile(CutToolType.Flat)
        End If

        ' Take the diameter from the description when it contains "XXmm".
        If toolDiameter <= 0 Then
            Dim m = Regex.Match(desc, "(\d+\.?\d*)\s*MM")
            If m.Success Then Double.TryParse(m.Groups(1).Value, Globalization.NumberStyles.Any,
                                           Globalization.CultureInfo.InvariantCulture, toolDiameter)
        End If
        If toolDiameter > 0 Then
            ' Suppressed so the new diameter neither saves to settings nor starts a debounced
            ' rebuild. F2 shows 6 as 6.00.
            _suppressCutViewEvents = True
            txtEndmillDiam.Text = toolDiameter.ToString("F2", Globalization.CultureInfo.InvariantCulture)
            _suppressCutViewEvents = False
        End If

        ' SetToolProfile ran before the angle and diameter were read, so this call is what applies
        ' them to the view.
        If mnuShowCutView.Checked Then ApplyCutViewWithSentinel()

    End Sub

#End Region

#End Region

End Class
