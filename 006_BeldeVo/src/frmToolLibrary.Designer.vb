Partial Class frmToolLibrary
    Inherits System.Windows.Forms.Form

    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents tvTools As System.Windows.Forms.TreeView
    Friend WithEvents imList As System.Windows.Forms.ImageList
    Friend WithEvents tcMain As System.Windows.Forms.TabControl
    Friend WithEvents tpFlat As System.Windows.Forms.TabPage
    Friend WithEvents tpBallnose As System.Windows.Forms.TabPage
    Friend WithEvents tpBowl As System.Windows.Forms.TabPage
    Friend WithEvents tpVcarving As System.Windows.Forms.TabPage
    Friend WithEvents tpTapered As System.Windows.Forms.TabPage
    Friend WithEvents tpVbit As System.Windows.Forms.TabPage
    Friend WithEvents tpCove As System.Windows.Forms.TabPage
    Friend WithEvents pbFlat As System.Windows.Forms.PictureBox
    Friend WithEvents tpToolbox As System.Windows.Forms.TabPage
    Friend WithEvents tpToolset As System.Windows.Forms.TabPage
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents PictureBox5 As System.Windows.Forms.PictureBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox6 As System.Windows.Forms.PictureBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtFlatNotes As System.Windows.Forms.TextBox
    Friend WithEvents cmdFlatURL As SButton.CButton
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtFlatURL As System.Windows.Forms.TextBox
    Friend WithEvents txtFlatDescription As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents numFlatTool As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbFlatUnits As System.Windows.Forms.ComboBox
    Friend WithEvents cmbFlatRate As System.Windows.Forms.ComboBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents numFlatDiam As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents numFlatPlunge As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents numFlatFeed As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents numFlatRPM As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents numFlatStepOver As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents numFlatStepDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents cmdFlatSave As SButton.CButton
    Friend WithEvents cmdFlatDelete As SButton.CButton
    Friend WithEvents cmdBNDelete As SButton.CButton
    Friend WithEvents cmdBNSave As SButton.CButton
    Friend WithEvents numBNPlunge As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents numBNFeed As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents numBNRPM As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents numBNStepOver As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents numBNStepDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents numBNDiam As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label29 As System.Windows.Forms.Label

    ' Lays the dialog out plainly: the tree on the left, the pages on the right, the form's
    ' buttons along the bottom, and on each page every input in a row beside its label.
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        imList = New ImageList(components)
        ' Blank placeholder images: 0 toolbox, 1 toolset, 2 tool.
        imList.Images.Add(New Bitmap(1, 1)) : imList.Images.Add(New Bitmap(1, 1)) : imList.Images.Add(New Bitmap(1, 1))
        tvTools = New TreeView With {.Dock = DockStyle.Left, .Width = 260, .ImageList = imList, .HideSelection = False}
        tcMain = New TabControl With {.Dock = DockStyle.Fill}
        pnlButtons = New Panel With {.Dock = DockStyle.Bottom, .Height = 40}
        cmdNewToolBox = Btn(pnlButtons, "New Toolbox", 12, 8)
        cmdImportToolbox = Btn(pnlButtons, "Import Toolbox", 130, 8)
        cmdSelectTool = Btn(pnlButtons, "Select Tool", 248, 8) : cmdSelectTool.Visible = False
        cmdDeleteNode = Btn(pnlButtons, "Delete Node", 366, 8) : cmdDeleteNode.Visible = False
        cmdClose = Btn(pnlButtons, "Close", 484, 8)
        ' Pages in the order the code indexes them.
        tpToolbox = New TabPage("Toolbox") : tpToolset = New TabPage("Toolset") : tpNewEndmill = New TabPage("New Tool")
        tpFlat = New TabPage("Flat") : tpBallnose = New TabPage("Ballnose") : tpBowl = New TabPage("Bowl") : tpVcarving = New TabPage("V-carving")
        tpTapered = New TabPage("Tapered ballnose") : tpVbit = New TabPage("V-engrave") : tpCove = New TabPage("Cove") : tpInfo = New TabPage("Info")
        tcMain.TabPages.AddRange({tpToolbox, tpToolset, tpNewEndmill, tpFlat, tpBallnose, tpBowl, tpVcarving, tpTapered, tpVbit, tpCove, tpInfo})

        ' Toolbox page (0)
        txtToolboxName = New TextBox : Label102 = Row(tpToolbox, 0, 0, "Name", txtToolboxName)
        txtToolboxVendor = New TextBox : Label101 = Row(tpToolbox, 0, 1, "Vendor", txtToolboxVendor)
        txtToolboxURL = New TextBox : Label103 = Row(tpToolbox, 0, 2, "URL", txtToolboxURL)
        txtToolboxPhone = New TextBox : Label104 = Row(tpToolbox, 0, 3, "Phone", txtToolboxPhone)
        txtToolboxNotes = New TextBox With {.Multiline = True, .Height = 120} : Label100 = Row(tpToolbox, 0, 4, "Notes", txtToolboxNotes)
        cmdToolbox = Btn(tpToolbox, "Create Toolbox", 12, 290) : cmdToolboxURL = Btn(tpToolbox, "Open URL", 130, 290)
        cmdNewToolset = Btn(tpToolbox, "New Toolset", 248, 290) : cmdNewToolset.Visible = False
        cmdDeleteToolbox = Btn(tpToolbox, "Delete Toolbox", 12, 325) : cmdExportToolbox = Btn(tpToolbox, "Export Toolbox", 130, 325)

        ' Toolset page (1)
        txtToolSetName = New TextBox : Label109 = Row(tpToolset, 0, 0, "Name", txtToolSetName)
        txtToolsetURL = New TextBox : Label106 = Row(tpToolset, 0, 1, "URL", txtToolsetURL)
        txtToolSetNotes = New TextBox With {.Multiline = True, .Height = 120} : Label107 = Row(tpToolset, 0, 2, "Notes", txtToolSetNotes)
        cmdToolSet = Btn(tpToolset, "Create Toolset", 12, 230) : cmdToolSetURL = Btn(tpToolset, "Open URL", 130, 230)
        cmdAddTool = Btn(tpToolset, "Add Tool", 12, 265) : cmdAddTool.Visible = False
        cmdDeleteToolset = Btn(tpToolset, "Delete Toolset", 130, 265) : cmdDeleteToolset.Visible = False

        ' Tool type chooser (2): each kind's panel, icon and label carry its Tag.
        ToolTypePanel1 = New Panel : ToolTypeIcon1 = New PictureBox : ToolTypeLabel1 = New Label : ToolTypeBox(ToolTypePanel1, ToolTypeIcon1, ToolTypeLabel1, 0, "F", "Flat")
        ToolTypePanel2 = New Panel : ToolTypeIcon2 = New PictureBox : ToolTypeLabel2 = New Label : ToolTypeBox(ToolTypePanel2, ToolTypeIcon2, ToolTypeLabel2, 1, "B", "Ballnose")
        ToolTypePanel3 = New Panel : ToolTypeIcon3 = New PictureBox : ToolTypeLabel3 = New Label : ToolTypeBox(ToolTypePanel3, ToolTypeIcon3, ToolTypeLabel3, 2, "BO", "Bowl")
        ToolTypePanel4 = New Panel : ToolTypeIcon4 = New PictureBox : ToolTypeLabel4 = New Label : ToolTypeBox(ToolTypePanel4, ToolTypeIcon4, ToolTypeLabel4, 3, "VC", "V-carving")
        ToolTypePanel5 = New Panel : ToolTypeIcon5 = New PictureBox : ToolTypeLabel5 = New Label : ToolTypeBox(ToolTypePanel5, ToolTypeIcon5, ToolTypeLabel5, 4, "TBN", "Tapered ballnose")
        ToolTypePanel6 = New Panel : ToolTypeIcon6 = New PictureBox : ToolTypeLabel6 = New Label : ToolTypeBox(ToolTypePanel6, ToolTypeIcon6, ToolTypeLabel6, 5, "VE", "V-engrave")
        ToolTypePanel7 = New Panel : ToolTypeIcon7 = New PictureBox : ToolTypeLabel7 = New Label : ToolTypeBox(ToolTypePanel7, ToolTypeIcon7, ToolTypeLabel7, 6, "CO", "Cove")
        cmdNewTool = Btn(tpNewEndmill, "Create Tool", 12, 240)

        ' One page for each tool kind (3 to 9), all with the same rows; the extra values go below the notes.
        Dim Units() As String = {"mm", "inch"}
        Dim Rates() As String = {"per minute", "per second"}
        ' tpFlat (3)
        txtFlatDescription = New TextBox : Label11 = Row(tpFlat, 0, 0, "Description", txtFlatDescription)
        numFlatTool = Num(999, 0) : Label14 = Row(tpFlat, 0, 1, "Tool number", numFlatTool)
        txtFlatURL = New TextBox : Label10 = Row(tpFlat, 0, 2, "URL", txtFlatURL)
        cmbFlatUnits = Combo(Units) : Label15 = Row(tpFlat, 0, 3, "Units", cmbFlatUnits)
        cmbFlatRate = Combo(Rates) : Label19 = Row(tpFlat, 0, 4, "Rate", cmbFlatRate)
        numFlatDiam = Num(1000, 3) : Label16 = Row(tpFlat, 0, 5, "Diameter", numFlatDiam)
        numFlatStepDown = Num(1000, 3) : Label17 = Row(tpFlat, 0, 6, "Step down", numFlatStepDown)
        numFlatStepOver = Num(1000, 3) : Label18 = Row(tpFlat, 0, 7, "Step over", numFlatStepOver)
        numFlatFeed = Num(100000, 1) : Label21 = Row(tpFlat, 0, 8, "Feed rate", numFlatFeed)
        numFlatPlunge = Num(100000, 1) : Label22 = Row(tpFlat, 0, 9, "Plunge rate", numFlatPlunge)
        numFlatRPM = Num(100000, 0) : Label20 = Row(tpFlat, 0, 10, "Spindle RPM", numFlatRPM)
        txtFlatNotes = New TextBox With {.Multiline = True, .Height = 120} : Label12 = Row(tpFlat, 1, 0, "Notes", txtFlatNotes)
        cmdFlatSave = Btn(tpFlat, "Save", 12, 350) : cmdFlatDelete = Btn(tpFlat, "Delete", 130, 350) : cmdFlatURL = Btn(tpFlat, "Open URL", 248, 350)
        ' tpBallnose (4)
        txtBNDescription = New TextBox : Label34 = Row(tpBallnose, 0, 0, "Description", txtBNDescription)
        numBNTool = Num(999, 0) : Label31 = Row(tpBallnose, 0, 1, "Tool number", numBNTool)
        txtBNURL = New TextBox : Label33 = Row(tpBallnose, 0, 2, "URL", txtBNURL)
        cmbBNUnits = Combo(Units) : Label26 = Row(tpBallnose, 0, 3, "Units", cmbBNUnits)
        cmbBNRate = Combo(Rates) : Label30 = Row(tpBallnose, 0, 4, "Rate", cmbBNRate)
        numBNDiam = Num(1000, 3) : Label29 = Row(tpBallnose, 0, 5, "Diameter", numBNDiam)
        numBNStepDown = Num(1000, 3) : Label28 = Row(tpBallnose, 0, 6, "Step down", numBNStepDown)
        numBNStepOver = Num(1000, 3) : Label27 = Row(tpBallnose, 0, 7, "Step over", numBNStepOver)
        numBNFeed = Num(100000, 1) : Label24 = Row(tpBallnose, 0, 8, "Feed rate", numBNFeed)
        numBNPlunge = Num(100000, 1) : Label23 = Row(tpBallnose, 0, 9, "Plunge rate", numBNPlunge)
        numBNRPM = Num(100000, 0) : Label25 = Row(tpBallnose, 0, 10, "Spindle RPM", numBNRPM)
        txtBNNotes = New TextBox With {.Multiline = True, .Height = 120} : Label32 = Row(tpBallnose, 1, 0, "Notes", txtBNNotes)
        cmdBNSave = Btn(tpBallnose, "Save", 12, 350) : cmdBNDelete = Btn(tpBallnose, "Delete", 130, 350) : cmdBNURL = Btn(tpBallnose, "Open URL", 248, 350)
        ' tpBowl (5)
        txtBowlDescription = New TextBox : Label47 = Row(tpBowl, 0, 0, "Description", txtBowlDescription)
        numBowlTool = Num(999, 0) : Label44 = Row(tpBowl, 0, 1, "Tool number", numBowlTool)
        txtBowlURL = New TextBox : Label46 = Row(tpBowl, 0, 2, "URL", txtBowlURL)
        cmbBowlUnits = Combo(Units) : Label39 = Row(tpBowl, 0, 3, "Units", cmbBowlUnits)
        cmbBowlRate = Combo(Rates) : Label43 = Row(tpBowl, 0, 4, "Rate", cmbBowlRate)
        numBowlDiam = Num(1000, 3) : Label42 = Row(tpBowl, 0, 5, "Diameter", numBowlDiam)
        numBowlStepDown = Num(1000, 3) : Label41 = Row(tpBowl, 0, 6, "Step down", numBowlStepDown)
        numBowlStepOver = Num(1000, 3) : Label40 = Row(tpBowl, 0, 7, "Step over", numBowlStepOver)
        numBowlFeed = Num(100000, 1) : Label37 = Row(tpBowl, 0, 8, "Feed rate", numBowlFeed)
        numBowlPlunge = Num(100000, 1) : Label36 = Row(tpBowl, 0, 9, "Plunge rate", numBowlPlunge)
        numBowlRPM = Num(100000, 0) : Label38 = Row(tpBowl, 0, 10, "Spindle RPM", numBowlRPM)
        txtBowlNotes = New TextBox With {.Multiline = True, .Height = 120} : Label45 = Row(tpBowl, 1, 0, "Notes", txtBowlNotes)
        numBowlRadius = Num(1000, 3) : Label111 = Row(tpBowl, 1, 5, "Radius", numBowlRadius)
        cmdBowlSave = Btn(tpBowl, "Save", 12, 350) : cmdBowlDelete = Btn(tpBowl, "Delete", 130, 350) : cmdBowlURL = Btn(tpBowl, "Open URL", 248, 350)
        ' tpVcarving (6)
        txtVCDescription = New TextBox : Label58 = Row(tpVcarving, 0, 0, "Description", txtVCDescription)
        numVCTool = Num(999, 0) : Label55 = Row(tpVcarving, 0, 1, "Tool number", numVCTool)
        txtVCURL = New TextBox : Label57 = Row(tpVcarving, 0, 2, "URL", txtVCURL)
        cmbVCUnits = Combo(Units) : Label50 = Row(tpVcarving, 0, 3, "Units", cmbVCUnits)
        cmbVCRate = Combo(Rates) : Label54 = Row(tpVcarving, 0, 4, "Rate", cmbVCRate)
        numVCDiam = Num(1000, 3) : Label53 = Row(tpVcarving, 0, 5, "Diameter", numVCDiam)
        numVCStepDown = Num(1000, 3) : Label52 = Row(tpVcarving, 0, 6, "Step down", numVCStepDown)
        numVCStepOver = Num(1000, 3) : Label51 = Row(tpVcarving, 0, 7, "Step over", numVCStepOver)
        numVCFeed = Num(100000, 1) : Label9 = Row(tpVcarving, 0, 8, "Feed rate", numVCFeed)
        numVCPlunge = Num(100000, 1) : Label8 = Row(tpVcarving, 0, 9, "Plunge rate", numVCPlunge)
        numVCRPM = Num(100000, 0) : Label49 = Row(tpVcarving, 0, 10, "Spindle RPM", numVCRPM)
        txtVCNotes = New TextBox With {.Multiline = True, .Height = 120} : Label56 = Row(tpVcarving, 1, 0, "Notes", txtVCNotes)
        numVCAngle = Num(180, 1) : Label105 = Row(tpVcarving, 1, 5, "Angle", numVCAngle)
        numVCHeight = Num(1000, 3) : Label108 = Row(tpVcarving, 1, 6, "Height", numVCHeight)
        cmdVCSave = Btn(tpVcarving, "Save", 12, 350) : cmdVCDelete = Btn(tpVcarving, "Delete", 130, 350) : cmdVCURL = Btn(tpVcarving, "Open URL", 248, 350)
        ' tpTapered (7)
        txtTBNDescription = New TextBox : Label71 = Row(tpTapered, 0, 0, "Description", txtTBNDescription)
        numTBNTool = Num(999, 0) : Label68 = Row(tpTapered, 0, 1, "Tool number", numTBNTool)
        txtTBNURL = New TextBox : Label70 = Row(tpTapered, 0, 2, "URL", txtTBNURL)
        cmbTBNUnits = Combo(Units) : Label63 = Row(tpTapered, 0, 3, "Units", cmbTBNUnits)
        cmbTBNRate = Combo(Rates) : Label67 = Row(tpTapered, 0, 4, "Rate", cmbTBNRate)
        numTBNDiam = Num(1000, 3) : Label66 = Row(tpTapered, 0, 5, "Diameter", numTBNDiam)
        numTBNStepDown = Num(1000, 3) : Label65 = Row(tpTapered, 0, 6, "Step down", numTBNStepDown)
        numTBNStepOver = Num(1000, 3) : Label64 = Row(tpTapered, 0, 7, "Step over", numTBNStepOver)
        numTBNFeed = Num(100000, 1) : Label61 = Row(tpTapered, 0, 8, "Feed rate", numTBNFeed)
        numTBNPlunge = Num(100000, 1) : Label60 = Row(tpTapered, 0, 9, "Plunge rate", numTBNPlunge)
        numTBNRPM = Num(100000, 0) : Label62 = Row(tpTapered, 0, 10, "Spindle RPM", numTBNRPM)
        txtTBNNotes = New TextBox With {.Multiline = True, .Height = 120} : Label69 = Row(tpTapered, 1, 0, "Notes", txtTBNNotes)
        numTBNAngle = Num(180, 1) : Label110 = Row(tpTapered, 1, 5, "Angle", numTBNAngle)
        numTBNRadius = Num(1000, 3) : Label112 = Row(tpTapered, 1, 6, "Radius", numTBNRadius)
        numTBNCutLength = Num(1000, 3) : Label113 = Row(tpTapered, 1, 7, "Cut length", numTBNCutLength)
        cmdTBNSave = Btn(tpTapered, "Save", 12, 350) : cmdTBNDelete = Btn(tpTapered, "Delete", 130, 350) : cmdTBNURL = Btn(tpTapered, "Open URL", 248, 350)
        ' tpVbit (8)
        txtVEDescription = New TextBox : Label84 = Row(tpVbit, 0, 0, "Description", txtVEDescription)
        numVETool = Num(999, 0) : Label81 = Row(tpVbit, 0, 1, "Tool number", numVETool)
        txtVEURL = New TextBox : Label83 = Row(tpVbit, 0, 2, "URL", txtVEURL)
        cmbVEUnits = Combo(Units) : Label76 = Row(tpVbit, 0, 3, "Units", cmbVEUnits)
        cmbVERate = Combo(Rates) : Label80 = Row(tpVbit, 0, 4, "Rate", cmbVERate)
        numVEDiam = Num(1000, 3) : Label79 = Row(tpVbit, 0, 5, "Diameter", numVEDiam)
        numVEStepDown = Num(1000, 3) : Label78 = Row(tpVbit, 0, 6, "Step down", numVEStepDown)
        numVEStepOver = Num(1000, 3) : Label77 = Row(tpVbit, 0, 7, "Step over", numVEStepOver)
        numVEFeed = Num(100000, 1) : Label74 = Row(tpVbit, 0, 8, "Feed rate", numVEFeed)
        numVEPlunge = Num(100000, 1) : Label73 = Row(tpVbit, 0, 9, "Plunge rate", numVEPlunge)
        numVERPM = Num(100000, 0) : Label75 = Row(tpVbit, 0, 10, "Spindle RPM", numVERPM)
        txtVENotes = New TextBox With {.Multiline = True, .Height = 120} : Label82 = Row(tpVbit, 1, 0, "Notes", txtVENotes)
        numVEAngle = Num(180, 1) : Label116 = Row(tpVbit, 1, 5, "Angle", numVEAngle)
        numVEWidth = Num(1000, 3) : Label115 = Row(tpVbit, 1, 6, "Width", numVEWidth)
        numVEHeight = Num(1000, 3) : Label114 = Row(tpVbit, 1, 7, "Height", numVEHeight)
        cmdVESave = Btn(tpVbit, "Save", 12, 350) : cmdVEDelete = Btn(tpVbit, "Delete", 130, 350) : cmdVEURL = Btn(tpVbit, "Open URL", 248, 350)
        ' tpCove (9)
        txtCoveDescription = New TextBox : Label97 = Row(tpCove, 0, 0, "Description", txtCoveDescription)
        numCoveTool = Num(999, 0) : Label94 = Row(tpCove, 0, 1, "Tool number", numCoveTool)
        txtCoveURL = New TextBox : Label96 = Row(tpCove, 0, 2, "URL", txtCoveURL)
        cmbCoveUnits = Combo(Units) : Label89 = Row(tpCove, 0, 3, "Units", cmbCoveUnits)
        cmbCoveRate = Combo(Rates) : Label93 = Row(tpCove, 0, 4, "Rate", cmbCoveRate)
        numCoveDiam = Num(1000, 3) : Label92 = Row(tpCove, 0, 5, "Diameter", numCoveDiam)
        numCoveStepDown = Num(1000, 3) : Label91 = Row(tpCove, 0, 6, "Step down", numCoveStepDown)
        numCoveStepOver = Num(1000, 3) : Label90 = Row(tpCove, 0, 7, "Step over", numCoveStepOver)
        numCoveFeed = Num(100000, 1) : Label87 = Row(tpCove, 0, 8, "Feed rate", numCoveFeed)
        numCovePlunge = Num(100000, 1) : Label86 = Row(tpCove, 0, 9, "Plunge rate", numCovePlunge)
        numCoveRPM = Num(100000, 0) : Label88 = Row(tpCove, 0, 10, "Spindle RPM", numCoveRPM)
        txtCoveNotes = New TextBox With {.Multiline = True, .Height = 120} : Label95 = Row(tpCove, 1, 0, "Notes", txtCoveNotes)
        numCoveRadius = Num(1000, 3) : Label117 = Row(tpCove, 1, 5, "Cove radius", numCoveRadius)
        cmdCoveSave = Btn(tpCove, "Save", 12, 350) : cmdCoveDelete = Btn(tpCove, "Delete", 130, 350) : cmdCoveURL = Btn(tpCove, "Open URL", 248, 350)

        Controls.Add(tcMain) : Controls.Add(tvTools) : Controls.Add(pnlButtons)
        ClientSize = New Size(960, 480)
        Text = "Tool Library"
    End Sub

    ' Puts a label naming the input at row r of column c on the page, and the input beside it.
    Private Function Row(ByVal page As TabPage, ByVal c As Integer, ByVal r As Integer, ByVal text As String, ByVal input As Control) As Label
        Dim lbl As New Label With {.Text = text, .AutoSize = True, .Location = New Point(12 + c * 330, 15 + r * 30)}
        input.Location = New Point(lbl.Left + 100, lbl.Top - 3)
        input.Width = 200
        page.Controls.Add(lbl)
        page.Controls.Add(input)
        Return lbl
    End Function

    Private Function Num(ByVal max As Decimal, ByVal places As Integer) As NumericUpDown
        Return New NumericUpDown With {.Maximum = max, .DecimalPlaces = places}
    End Function

    Private Function Combo(ByVal items() As String) As ComboBox
        Dim cmb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cmb.Items.AddRange(items)
        Return cmb
    End Function

    Private Function Btn(ByVal parent As Control, ByVal text As String, ByVal x As Integer, ByVal y As Integer) As SButton.CButton
        Dim b As New SButton.CButton With {.Text = text, .Location = New Point(x, y), .Width = 110}
        parent.Controls.Add(b)
        Return b
    End Function

    ' One tool kind on the chooser page: its panel holds the icon and the label, all three tagged with the kind.
    Private Sub ToolTypeBox(ByVal panel As Panel, ByVal icon As PictureBox, ByVal lbl As Label, ByVal i As Integer, ByVal kind As String, ByVal text As String)
        panel.SetBounds(12 + (i Mod 4) * 140, 15 + (i \ 4) * 110, 130, 100)
        panel.BorderStyle = BorderStyle.FixedSingle
        icon.SetBounds(40, 8, 48, 48)
        lbl.SetBounds(4, 70, 120, 20)
        lbl.Text = text
        lbl.ForeColor = Color.SlateBlue
        panel.Tag = kind : icon.Tag = kind : lbl.Tag = kind
        panel.Controls.Add(icon)
        panel.Controls.Add(lbl)
        tpNewEndmill.Controls.Add(panel)
    End Sub
End Class
