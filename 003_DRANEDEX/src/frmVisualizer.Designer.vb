<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmVisualizer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmVisualizer))
        Dim ColorPack5 As CSTrackBar.ColorPack = New CSTrackBar.ColorPack()
        Dim ColorLinearGradient9 As CSTrackBar.ColorLinearGradient = New CSTrackBar.ColorLinearGradient()
        Dim ColorLinearGradient10 As CSTrackBar.ColorLinearGradient = New CSTrackBar.ColorLinearGradient()
        Me.tsMain = New System.Windows.Forms.ToolStrip()
        Me.mnuMeshView = New System.Windows.Forms.ToolStripButton()
        Me.mnuShowCutView = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbToolsFilter = New System.Windows.Forms.ToolStripSplitButton()
        Me.tsbView = New System.Windows.Forms.ToolStripDropDownButton()
        Me.mnuTop = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFront = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRight = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIsometric = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsbOptions = New System.Windows.Forms.ToolStripDropDownButton()
        Me.mnuShowToolModel = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMachineView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHomingCorner = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHomingCornerAuto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHomingCornerBR = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHomingCornerBL = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHomingCornerFR = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHomingCornerFL = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMeshColorMode = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuColorAuto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuColorDepth = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuColorTool = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuColorOperation = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCuttingView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEndmillDiam = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtEndmillDiam = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuEndmillDiamMm = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuToolProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuToolFlat = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuToolBallnose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuToolVBit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStockWallMargin = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtStockWallMargin = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuStockWallMarginMm = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStockColour = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCutViewResolution = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResLow = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResMedium = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResHigh = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResUltra = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResCustom = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtCustomCellSize = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuResCustomMm = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuZ0AtBed = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStockThickness = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtStockThickness = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuStockThicknessMm = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuJobType = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuJobTypeAuto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuJobTypeRouter = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuJobTypeLaser = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuJobTypePlasma = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuJobTypePenKnife = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDisplayUnits = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUnitsAuto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUnitsMm = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUnitsInches = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbFit = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuShowGrid = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLiveFollowJob = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.lblLoading = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblCurrentTool = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.BreakPointSlider = New CSTrackBar.gTrackBar()
        Me.GViewer = New RalleLor.ViewportHost()
        Me.tsMain.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsMain
        '
        Me.tsMain.BackgroundImage = CType(resources.GetObject("tsMain.BackgroundImage"), System.Drawing.Image)
        Me.tsMain.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsMain.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsMain.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMeshView, Me.mnuShowCutView, Me.ToolStripSeparator2, Me.tsbToolsFilter, Me.tsbView, Me.ToolStripSeparator4, Me.tsbFit, Me.ToolStripSeparator1, Me.tsbOptions})
        Me.tsMain.Location = New System.Drawing.Point(0, 0)
        Me.tsMain.Name = "tsMain"
        Me.tsMain.Size = New System.Drawing.Size(977, 31)
        Me.tsMain.TabIndex = 6
        '
        'mnuMeshView
        '
        Me.mnuMeshView.Checked = True
        Me.mnuMeshView.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuMeshView.Image = CType(resources.GetObject("mnuMeshView.Image"), System.Drawing.Image)
        Me.mnuMeshView.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuMeshView.Name = "mnuMeshView"
        Me.mnuMeshView.Size = New System.Drawing.Size(97, 28)
        Me.mnuMeshView.Text = "Mesh View"
        '
        'mnuShowCutView
        '
        Me.mnuShowCutView.Image = CType(resources.GetObject("mnuShowCutView.Image"), System.Drawing.Image)
        Me.mnuShowCutView.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.mnuShowCutView.Name = "mnuShowCutView"
        Me.mnuShowCutView.Size = New System.Drawing.Size(106, 28)
        Me.mnuShowCutView.Text = "Cutting View"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 31)
        '
        'tsbToolsFilter
        '
        Me.tsbToolsFilter.Image = CType(resources.GetObject("tsbToolsFilter.Image"), System.Drawing.Image)
        Me.tsbToolsFilter.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.tsbToolsFilter.Name = "tsbToolsFilter"
        Me.tsbToolsFilter.Size = New System.Drawing.Size(112, 28)
        Me.tsbToolsFilter.Text = "Tool Layers"
        '
        'tsbView
        '
        Me.tsbView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTop, Me.mnuFront, Me.mnuRight, Me.mnuIsometric})
        Me.tsbView.Image = CType(resources.GetObject("tsbView.Image"), System.Drawing.Image)
        Me.tsbView.ImageTransparentColor = System.Drawing.Color.Fuchsia
        Me.tsbView.Name = "tsbView"
        Me.tsbView.Size = New System.Drawing.Size(72, 28)
        Me.tsbView.Text = "&View"
        '
        'mnuTop
        '
        Me.mnuTop.Image = CType(resources.GetObject("mnuTop.Image"), System.Drawing.Image)
        Me.mnuTop.ImageTransparentColor = System.Drawing.Color.Fuchsia
        Me.mnuTop.Name = "mnuTop"
        Me.mnuTop.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.T), System.Windows.Forms.Keys)
        Me.mnuTop.Size = New System.Drawing.Size(173, 30)
        Me.mnuTop.Tag = "Top"
        Me.mnuTop.Text = "&Top"
        '
        'mnuFront
        '
        Me.mnuFront.Image = CType(resources.GetObject("mnuFront.Image"), System.Drawing.Image)
        Me.mnuFront.ImageTransparentColor = System.Drawing.Color.Fuchsia
        Me.mnuFront.Name = "mnuFront"
        Me.mnuFront.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.mnuFront.Size = New System.Drawing.Size(173, 30)
        Me.mnuFront.Tag = "Front"
        Me.mnuFront.Text = "&Front"
        '
        'mnuRight
        '
        Me.mnuRight.Image = CType(resources.GetObject("mnuRight.Image"), System.Drawing.Image)
        Me.mnuRight.ImageTransparentColor = System.Drawing.Color.Fuchsia
        Me.mnuRight.Name = "mnuRight"
        Me.mnuRight.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.R), System.Windows.Forms.Keys)
        Me.mnuRight.Size = New System.Drawing.Size(173, 30)
        Me.mnuRight.Tag = "Right"
        Me.mnuRight.Text = "&Right"
        '
        'mnuIsometric
        '
        Me.mnuIsometric.Image = CType(resources.GetObject("mnuIsometric.Image"), System.Drawing.Image)
        Me.mnuIsometric.ImageTransparentColor = System.Drawing.Color.Fuchsia
        Me.mnuIsometric.Name = "mnuIsometric"
        Me.mnuIsometric.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.I), System.Windows.Forms.Keys)
        Me.mnuIsometric.Size = New System.Drawing.Size(173, 30)
        Me.mnuIsometric.Tag = "ISO"
        Me.mnuIsometric.Text = "&Isometric"
        '
        'tsbOptions
        '
        Me.tsbOptions.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tsbOptions.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuShowToolModel, Me.mnuMachineView, Me.mnuHomingCorner, Me.mnuMeshColorMode, Me.mnuCuttingView, Me.mnuJobType, Me.mnuDisplayUnits, Me.mnuShowGrid, Me.mnuLiveFollowJob})
        Me.tsbOptions.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.tsbOptions.Name = "tsbOptions"
        Me.tsbOptions.Size = New System.Drawing.Size(64, 28)
        Me.tsbOptions.Text = "Options"
        '
        'mnuShowToolModel
        '
        Me.mnuShowToolModel.CheckOnClick = True
        Me.mnuShowToolModel.Name = "mnuShowToolModel"
        Me.mnuShowToolModel.Size = New System.Drawing.Size(217, 22)
        Me.mnuShowToolModel.Text = "Show Tool Model"
        '
        'mnuMachineView
        '
        Me.mnuMachineView.CheckOnClick = True
        Me.mnuMachineView.Name = "mnuMachineView"
        Me.mnuMachineView.Size = New System.Drawing.Size(217, 22)
        Me.mnuMachineView.Text = "Machine view (show bed)"
        '
        'mnuHomingCorner
        '
        Me.mnuHomingCorner.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHomingCornerAuto, Me.mnuHomingCornerBR, Me.mnuHomingCornerBL, Me.mnuHomingCornerFR, Me.mnuHomingCornerFL})
        Me.mnuHomingCorner.Name = "mnuHomingCorner"
        Me.mnuHomingCorner.Size = New System.Drawing.Size(217, 22)
        Me.mnuHomingCorner.Text = "Homing corner"
        Me.mnuHomingCorner.Visible = False
        '
        'mnuHomingCornerAuto
        '
        Me.mnuHomingCornerAuto.Name = "mnuHomingCornerAuto"
        Me.mnuHomingCornerAuto.Size = New System.Drawing.Size(209, 22)
        Me.mnuHomingCornerAuto.Text = "Auto (machine settings)"
        '
        'mnuHomingCornerBR
        '
        Me.mnuHomingCornerBR.Name = "mnuHomingCornerBR"
        Me.mnuHomingCornerBR.Size = New System.Drawing.Size(209, 22)
        Me.mnuHomingCornerBR.Text = "Back right (X+, Y+)"
        '
        'mnuHomingCornerBL
        '
        Me.mnuHomingCornerBL.Name = "mnuHomingCornerBL"
        Me.mnuHomingCornerBL.Size = New System.Drawing.Size(209, 22)
        Me.mnuHomingCornerBL.Text = "Back left (X-, Y+)"
        '
        'mnuHomingCornerFR
        '
        Me.mnuHomingCornerFR.Name = "mnuHomingCornerFR"
        Me.mnuHomingCornerFR.Size = New System.Drawing.Size(209, 22)
        Me.mnuHomingCornerFR.Text = "Front right (X+, Y-)"
        '
        'mnuHomingCornerFL
        '
        Me.mnuHomingCornerFL.Name = "mnuHomingCornerFL"
        Me.mnuHomingCornerFL.Size = New System.Drawing.Size(209, 22)
        Me.mnuHomingCornerFL.Text = "Front left (X-, Y-)"
        '
        'mnuMeshColorMode
        '
        Me.mnuMeshColorMode.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuColorAuto, Me.mnuColorDepth, Me.mnuColorTool, Me.mnuColorOperation})
        Me.mnuMeshColorMode.Name = "mnuMeshColorMode"
        Me.mnuMeshColorMode.Size = New System.Drawing.Size(217, 22)
        Me.mnuMeshColorMode.Text = "Mesh colours"
        '
        'mnuColorAuto
        '
        Me.mnuColorAuto.Name = "mnuColorAuto"
        Me.mnuColorAuto.Size = New System.Drawing.Size(145, 22)
        Me.mnuColorAuto.Text = "Auto"
        '
        'mnuColorDepth
        '
        Me.mnuColorDepth.Name = "mnuColorDepth"
        Me.mnuColorDepth.Size = New System.Drawing.Size(145, 22)
        Me.mnuColorDepth.Text = "By depth"
        '
        'mnuColorTool
        '
        Me.mnuColorTool.Name = "mnuColorTool"
        Me.mnuColorTool.Size = New System.Drawing.Size(145, 22)
        Me.mnuColorTool.Text = "By tool"
        '
        'mnuColorOperation
        '
        Me.mnuColorOperation.Name = "mnuColorOperation"
        Me.mnuColorOperation.Size = New System.Drawing.Size(145, 22)
        Me.mnuColorOperation.Text = "By operation"
        '
        'mnuCuttingView
        '
        Me.mnuCuttingView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEndmillDiam, Me.mnuToolProfile, Me.mnuStockWallMargin, Me.mnuStockColour, Me.mnuCutViewResolution, Me.mnuZ0AtBed, Me.mnuStockThickness})
        Me.mnuCuttingView.Name = "mnuCuttingView"
        Me.mnuCuttingView.Size = New System.Drawing.Size(217, 22)
        Me.mnuCuttingView.Text = "Cutting View"
        '
        'mnuEndmillDiam
        '
        Me.mnuEndmillDiam.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtEndmillDiam, Me.mnuEndmillDiamMm})
        Me.mnuEndmillDiam.Name = "mnuEndmillDiam"
        Me.mnuEndmillDiam.Size = New System.Drawing.Size(229, 22)
        Me.mnuEndmillDiam.Text = "Endmill diameter"
        '
        'txtEndmillDiam
        '
        Me.txtEndmillDiam.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtEndmillDiam.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtEndmillDiam.Name = "txtEndmillDiam"
        Me.txtEndmillDiam.Size = New System.Drawing.Size(100, 23)
        Me.txtEndmillDiam.Text = "4"
        '
        'mnuEndmillDiamMm
        '
        Me.mnuEndmillDiamMm.Name = "mnuEndmillDiamMm"
        Me.mnuEndmillDiamMm.Size = New System.Drawing.Size(160, 22)
        Me.mnuEndmillDiamMm.Text = "mm"
        '
        'mnuToolProfile
        '
        Me.mnuToolProfile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuToolFlat, Me.mnuToolBallnose, Me.mnuToolVBit})
        Me.mnuToolProfile.Name = "mnuToolProfile"
        Me.mnuToolProfile.Size = New System.Drawing.Size(229, 22)
        Me.mnuToolProfile.Text = "Tool Profile"
        '
        'mnuToolFlat
        '
        Me.mnuToolFlat.Checked = True
        Me.mnuToolFlat.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuToolFlat.Name = "mnuToolFlat"
        Me.mnuToolFlat.Size = New System.Drawing.Size(138, 22)
        Me.mnuToolFlat.Text = "Flat Endmill"
        '
        'mnuToolBallnose
        '
        Me.mnuToolBallnose.Name = "mnuToolBallnose"
        Me.mnuToolBallnose.Size = New System.Drawing.Size(138, 22)
        Me.mnuToolBallnose.Text = "Ballnose"
        '
        'mnuToolVBit
        '
        Me.mnuToolVBit.Name = "mnuToolVBit"
        Me.mnuToolVBit.Size = New System.Drawing.Size(138, 22)
        Me.mnuToolVBit.Text = "V-Bit"
        '
        'mnuStockWallMargin
        '
        Me.mnuStockWallMargin.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtStockWallMargin, Me.mnuStockWallMarginMm})
        Me.mnuStockWallMargin.Name = "mnuStockWallMargin"
        Me.mnuStockWallMargin.Size = New System.Drawing.Size(229, 22)
        Me.mnuStockWallMargin.Text = "Stock wall margin"
        '
        'txtStockWallMargin
        '
        Me.txtStockWallMargin.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtStockWallMargin.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtStockWallMargin.Name = "txtStockWallMargin"
        Me.txtStockWallMargin.Size = New System.Drawing.Size(100, 23)
        Me.txtStockWallMargin.Text = "5"
        '
        'mnuStockWallMarginMm
        '
        Me.mnuStockWallMarginMm.Name = "mnuStockWallMarginMm"
        Me.mnuStockWallMarginMm.Size = New System.Drawing.Size(160, 22)
        Me.mnuStockWallMarginMm.Text = "mm"
        '
        'mnuStockColour
        '
        Me.mnuStockColour.Name = "mnuStockColour"
        Me.mnuStockColour.Size = New System.Drawing.Size(229, 22)
        Me.mnuStockColour.Text = "Stock Colour"
        '
        'mnuCutViewResolution
        '
        Me.mnuCutViewResolution.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuResLow, Me.mnuResMedium, Me.mnuResHigh, Me.mnuResUltra, Me.mnuResCustom})
        Me.mnuCutViewResolution.Name = "mnuCutViewResolution"
        Me.mnuCutViewResolution.Size = New System.Drawing.Size(229, 22)
        Me.mnuCutViewResolution.Text = "Resolution"
        '
        'mnuResLow
        '
        Me.mnuResLow.Name = "mnuResLow"
        Me.mnuResLow.Size = New System.Drawing.Size(167, 22)
        Me.mnuResLow.Text = "Low"
        '
        'mnuResMedium
        '
        Me.mnuResMedium.Checked = True
        Me.mnuResMedium.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuResMedium.Name = "mnuResMedium"
        Me.mnuResMedium.Size = New System.Drawing.Size(167, 22)
        Me.mnuResMedium.Text = "Medium"
        '
        'mnuResHigh
        '
        Me.mnuResHigh.Name = "mnuResHigh"
        Me.mnuResHigh.Size = New System.Drawing.Size(167, 22)
        Me.mnuResHigh.Text = "High"
        '
        'mnuResUltra
        '
        Me.mnuResUltra.Name = "mnuResUltra"
        Me.mnuResUltra.Size = New System.Drawing.Size(167, 22)
        Me.mnuResUltra.Text = "Ultra"
        '
        'mnuResCustom
        '
        Me.mnuResCustom.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtCustomCellSize, Me.mnuResCustomMm})
        Me.mnuResCustom.Name = "mnuResCustom"
        Me.mnuResCustom.Size = New System.Drawing.Size(167, 22)
        Me.mnuResCustom.Text = "Custom cell size"
        '
        'txtCustomCellSize
        '
        Me.txtCustomCellSize.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtCustomCellSize.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtCustomCellSize.Name = "txtCustomCellSize"
        Me.txtCustomCellSize.Size = New System.Drawing.Size(100, 23)
        Me.txtCustomCellSize.Text = "0.1"
        '
        'mnuResCustomMm
        '
        Me.mnuResCustomMm.Name = "mnuResCustomMm"
        Me.mnuResCustomMm.Size = New System.Drawing.Size(188, 22)
        Me.mnuResCustomMm.Text = "mm  (finer = slower)"
        '
        'mnuZ0AtBed
        '
        Me.mnuZ0AtBed.CheckOnClick = True
        Me.mnuZ0AtBed.Name = "mnuZ0AtBed"
        Me.mnuZ0AtBed.Size = New System.Drawing.Size(229, 22)
        Me.mnuZ0AtBed.Text = "Z0 at stock bottom (bed)"
        '
        'mnuStockThickness
        '
        Me.mnuStockThickness.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtStockThickness, Me.mnuStockThicknessMm})
        Me.mnuStockThickness.Name = "mnuStockThickness"
        Me.mnuStockThickness.Size = New System.Drawing.Size(229, 22)
        Me.mnuStockThickness.Text = "Stock thickness (Z0 at bed)"
        '
        'txtStockThickness
        '
        Me.txtStockThickness.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtStockThickness.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtStockThickness.Name = "txtStockThickness"
        Me.txtStockThickness.Size = New System.Drawing.Size(100, 23)
        Me.txtStockThickness.Text = "20"
        '
        'mnuStockThicknessMm
        '
        Me.mnuStockThicknessMm.Name = "mnuStockThicknessMm"
        Me.mnuStockThicknessMm.Size = New System.Drawing.Size(160, 22)
        Me.mnuStockThicknessMm.Text = "mm"
        '
        'mnuJobType
        '
        Me.mnuJobType.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuJobTypeAuto, Me.mnuJobTypeRouter, Me.mnuJobTypeLaser, Me.mnuJobTypePlasma, Me.mnuJobTypePenKnife})
        Me.mnuJobType.Name = "mnuJobType"
        Me.mnuJobType.Size = New System.Drawing.Size(217, 22)
        Me.mnuJobType.Text = "Job Type"
        '
        'mnuJobTypeAuto
        '
        Me.mnuJobTypeAuto.Name = "mnuJobTypeAuto"
        Me.mnuJobTypeAuto.Size = New System.Drawing.Size(180, 22)
        Me.mnuJobTypeAuto.Text = "Auto-Detect"
        '
        'mnuJobTypeRouter
        '
        Me.mnuJobTypeRouter.Name = "mnuJobTypeRouter"
        Me.mnuJobTypeRouter.Size = New System.Drawing.Size(180, 22)
        Me.mnuJobTypeRouter.Text = "Router"
        '
        'mnuJobTypeLaser
        '
        Me.mnuJobTypeLaser.Name = "mnuJobTypeLaser"
        Me.mnuJobTypeLaser.Size = New System.Drawing.Size(180, 22)
        Me.mnuJobTypeLaser.Text = "Laser"
        '
        'mnuJobTypePlasma
        '
        Me.mnuJobTypePlasma.Name = "mnuJobTypePlasma"
        Me.mnuJobTypePlasma.Size = New System.Drawing.Size(180, 22)
        Me.mnuJobTypePlasma.Text = "Plasma"
        '
        'mnuJobTypePenKnife
        '
        Me.mnuJobTypePenKnife.Name = "mnuJobTypePenKnife"
        Me.mnuJobTypePenKnife.Size = New System.Drawing.Size(180, 22)
        Me.mnuJobTypePenKnife.Text = "Pen / Knife"
        '
        'mnuDisplayUnits
        '
        Me.mnuDisplayUnits.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuUnitsAuto, Me.mnuUnitsMm, Me.mnuUnitsInches})
        Me.mnuDisplayUnits.Name = "mnuDisplayUnits"
        Me.mnuDisplayUnits.Size = New System.Drawing.Size(217, 22)
        Me.mnuDisplayUnits.Text = "Display Units"
        '
        'mnuUnitsAuto
        '
        Me.mnuUnitsAuto.Name = "mnuUnitsAuto"
        Me.mnuUnitsAuto.Size = New System.Drawing.Size(180, 22)
        Me.mnuUnitsAuto.Text = "Automatic"
        '
        'mnuUnitsMm
        '
        Me.mnuUnitsMm.Name = "mnuUnitsMm"
        Me.mnuUnitsMm.Size = New System.Drawing.Size(180, 22)
        Me.mnuUnitsMm.Text = "Millimetres"
        '
        'mnuUnitsInches
        '
        Me.mnuUnitsInches.Name = "mnuUnitsInches"
        Me.mnuUnitsInches.Size = New System.Drawing.Size(180, 22)
        Me.mnuUnitsInches.Text = "Inches"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(6, 31)
        '
        'tsbFit
        '
        Me.tsbFit.Image = CType(resources.GetObject("tsbFit.Image"), System.Drawing.Image)
        Me.tsbFit.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsbFit.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.tsbFit.Name = "tsbFit"
        Me.tsbFit.Size = New System.Drawing.Size(60, 28)
        Me.tsbFit.Tag = "Fit"
        Me.tsbFit.Text = "Reset"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 31)
        '
        'mnuShowGrid
        '
        Me.mnuShowGrid.Checked = True
        Me.mnuShowGrid.CheckOnClick = True
        Me.mnuShowGrid.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuShowGrid.Name = "mnuShowGrid"
        Me.mnuShowGrid.Size = New System.Drawing.Size(180, 22)
        Me.mnuShowGrid.Text = "Show Grid"
        '
        'mnuLiveFollowJob
        '
        Me.mnuLiveFollowJob.Checked = True
        Me.mnuLiveFollowJob.CheckOnClick = True
        Me.mnuLiveFollowJob.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuLiveFollowJob.Name = "mnuLiveFollowJob"
        Me.mnuLiveFollowJob.Size = New System.Drawing.Size(180, 22)
        Me.mnuLiveFollowJob.Text = "Live Follow Job"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblLoading, Me.lblStatus, Me.lblCurrentTool})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 617)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(977, 22)
        Me.StatusStrip1.TabIndex = 9
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'lblLoading
        '
        Me.lblLoading.Name = "lblLoading"
        Me.lblLoading.Size = New System.Drawing.Size(167, 17)
        Me.lblLoading.Text = "Loading preview, please wait..."
        Me.lblLoading.Visible = False
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 17)
        Me.lblStatus.Visible = False
        '
        'lblCurrentTool
        '
        Me.lblCurrentTool.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.lblCurrentTool.Name = "lblCurrentTool"
        Me.lblCurrentTool.Size = New System.Drawing.Size(149, 17)
        Me.lblCurrentTool.Text = "Current Tool: Not specified"
        Me.lblCurrentTool.Visible = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Gray
        Me.Panel1.Controls.Add(Me.BreakPointSlider)
        Me.Panel1.Controls.Add(Me.tsMain)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(977, 78)
        Me.Panel1.TabIndex = 10
        '
        'BreakPointSlider
        '
        ColorPack5.Border = System.Drawing.Color.Aqua
        ColorPack5.Face = System.Drawing.Color.DodgerBlue
        ColorPack5.Highlight = System.Drawing.Color.RoyalBlue
        Me.BreakPointSlider.AButColor = ColorPack5
        Me.BreakPointSlider.BackColor = System.Drawing.Color.Transparent
        Me.BreakPointSlider.BrushStyle = CSTrackBar.gTrackBar.eBrushStyle.Solid
        Me.BreakPointSlider.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BreakPointSlider.JumpToMouse = True
        Me.BreakPointSlider.Label = Nothing
        Me.BreakPointSlider.Location = New System.Drawing.Point(0, 31)
        Me.BreakPointSlider.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BreakPointSlider.Name = "BreakPointSlider"
        Me.BreakPointSlider.Size = New System.Drawing.Size(977, 47)
        ColorLinearGradient9.ColorA = System.Drawing.Color.FromArgb(CType(CType(184, Byte), Integer), CType(CType(191, Byte), Integer), CType(CType(239, Byte), Integer))
        ColorLinearGradient9.ColorB = System.Drawing.Color.CornflowerBlue
        Me.BreakPointSlider.SliderColorHigh = ColorLinearGradient9
        ColorLinearGradient10.ColorA = System.Drawing.Color.CornflowerBlue
        ColorLinearGradient10.ColorB = System.Drawing.Color.FromArgb(CType(CType(184, Byte), Integer), CType(CType(191, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.BreakPointSlider.SliderColorLow = ColorLinearGradient10
        Me.BreakPointSlider.SliderImage = CType(resources.GetObject("BreakPointSlider.SliderImage"), System.Drawing.Bitmap)
        Me.BreakPointSlider.SliderSize = New System.Drawing.Size(24, 24)
        Me.BreakPointSlider.SliderWidthHigh = 10.0!
        Me.BreakPointSlider.SliderWidthLow = 10.0!
        Me.BreakPointSlider.TabIndex = 0
        Me.BreakPointSlider.TickThickness = 1.0!
        Me.BreakPointSlider.Value = 0
        Me.BreakPointSlider.ValueAdjusted = 0.0!
        Me.BreakPointSlider.ValueBox = CType(2, CSTrackBar.gTrackBar.eValueBox)
        Me.BreakPointSlider.ValueBoxBorder = System.Drawing.Color.DodgerBlue
        Me.BreakPointSlider.ValueBoxFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BreakPointSlider.ValueBoxFontColor = System.Drawing.Color.Black
        Me.BreakPointSlider.ValueBoxSize = New System.Drawing.Size(80, 20)
        Me.BreakPointSlider.ValueDivisor = CType(1, CSTrackBar.gTrackBar.eValueDivisor)
        Me.BreakPointSlider.ValueStrFormat = Nothing
        '
        'GViewer
        '
        Me.GViewer.BackColor = System.Drawing.Color.FromArgb(CType(CType(43, Byte), Integer), CType(CType(34, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.GViewer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GViewer.GetToolPosition = Nothing
        Me.GViewer.LiveFollowEnabled = True
        Me.GViewer.Location = New System.Drawing.Point(0, 78)
        Me.GViewer.Name = "GViewer"
        Me.GViewer.ShowToolModel = False
        Me.GViewer.Size = New System.Drawing.Size(977, 539)
        Me.GViewer.TabIndex = 8
        '
        'frmVisualizer
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(977, 639)
        Me.Controls.Add(Me.GViewer)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.Panel1)
        Me.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmVisualizer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Job Visualizer"
        Me.tsMain.ResumeLayout(False)
        Me.tsMain.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents tsMain As ToolStrip
    Friend WithEvents tsbFit As ToolStripButton
    Friend WithEvents tsbView As ToolStripDropDownButton
    Friend WithEvents mnuTop As ToolStripMenuItem
    Friend WithEvents mnuFront As ToolStripMenuItem
    Friend WithEvents mnuRight As ToolStripMenuItem
    Friend WithEvents mnuIsometric As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Public WithEvents GViewer As RalleLor.ViewportHost
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents lblLoading As ToolStripStatusLabel
    Friend WithEvents lblStatus As ToolStripStatusLabel
    Friend WithEvents lblCurrentTool As ToolStripStatusLabel
    Friend WithEvents Panel1 As Panel
    Public WithEvents BreakPointSlider As CSTrackBar.gTrackBar
    Friend WithEvents tsbToolsFilter As ToolStripSplitButton
    Friend WithEvents tsbOptions As ToolStripDropDownButton
    Friend WithEvents mnuShowGrid As ToolStripMenuItem
    Friend WithEvents mnuLiveFollowJob As ToolStripMenuItem
    Friend WithEvents mnuShowToolModel As ToolStripMenuItem
    Friend WithEvents mnuCuttingView As ToolStripMenuItem
    Friend WithEvents mnuJobType As ToolStripMenuItem
    Friend WithEvents mnuDisplayUnits As ToolStripMenuItem
    Friend WithEvents mnuUnitsAuto As ToolStripMenuItem
    Friend WithEvents mnuUnitsMm As ToolStripMenuItem
    Friend WithEvents mnuUnitsInches As ToolStripMenuItem
    Friend WithEvents mnuJobTypeAuto As ToolStripMenuItem
    Friend WithEvents mnuJobTypeRouter As ToolStripMenuItem
    Friend WithEvents mnuJobTypeLaser As ToolStripMenuItem
    Friend WithEvents mnuJobTypePlasma As ToolStripMenuItem
    Friend WithEvents mnuJobTypePenKnife As ToolStripMenuItem
    Friend WithEvents mnuEndmillDiam As ToolStripMenuItem
    Friend WithEvents txtEndmillDiam As ToolStripTextBox
    Friend WithEvents mnuEndmillDiamMm As ToolStripMenuItem
    Friend WithEvents mnuStockWallMargin As ToolStripMenuItem
    Friend WithEvents txtStockWallMargin As ToolStripTextBox
    Friend WithEvents mnuStockWallMarginMm As ToolStripMenuItem
    Friend WithEvents mnuStockColour As ToolStripMenuItem
    Friend WithEvents mnuCutViewResolution As ToolStripMenuItem
    Friend WithEvents mnuResLow As ToolStripMenuItem
    Friend WithEvents mnuResMedium As ToolStripMenuItem
    Friend WithEvents mnuResHigh As ToolStripMenuItem
    Friend WithEvents mnuResUltra As ToolStripMenuItem
    Friend WithEvents mnuResCustom As ToolStripMenuItem
    Friend WithEvents txtCustomCellSize As ToolStripTextBox
    Friend WithEvents mnuResCustomMm As ToolStripMenuItem
    Friend WithEvents mnuZ0AtBed As ToolStripMenuItem
    Friend WithEvents mnuStockThickness As ToolStripMenuItem
    Friend WithEvents txtStockThickness As ToolStripTextBox
    Friend WithEvents mnuStockThicknessMm As ToolStripMenuItem
    Friend WithEvents mnuMeshColorMode As ToolStripMenuItem
    Friend WithEvents mnuColorAuto As ToolStripMenuItem
    Friend WithEvents mnuColorDepth As ToolStripMenuItem
    Friend WithEvents mnuColorTool As ToolStripMenuItem
    Friend WithEvents mnuColorOperation As ToolStripMenuItem
    Friend WithEvents mnuMachineView As ToolStripMenuItem
    Friend WithEvents mnuHomingCorner As ToolStripMenuItem
    Friend WithEvents mnuHomingCornerAuto As ToolStripMenuItem
    Friend WithEvents mnuHomingCornerBR As ToolStripMenuItem
    Friend WithEvents mnuHomingCornerBL As ToolStripMenuItem
    Friend WithEvents mnuHomingCornerFR As ToolStripMenuItem
    Friend WithEvents mnuHomingCornerFL As ToolStripMenuItem
    Friend WithEvents mnuToolProfile As ToolStripMenuItem
    Friend WithEvents mnuToolFlat As ToolStripMenuItem
    Friend WithEvents mnuToolBallnose As ToolStripMenuItem
    Friend WithEvents mnuToolVBit As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents mnuMeshView As ToolStripButton
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents mnuShowCutView As ToolStripButton
End Class
