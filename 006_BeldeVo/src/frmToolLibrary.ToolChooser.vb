' Handles the tool-chooser side of the tool library form: picking one of seven tool types, opening
' the matching edit tab for a new tool, creating or updating toolboxes, and finding nodes in the
' tvTools tree. A click on any type tile clears every highlight, highlights the clicked tile and
' stores its Tag in NewEndmillType. cmdNewTool_Click later reads that value to pick a tab, so a
' type must be chosen before New Tool does anything type-specific. The tree holds toolboxes at the
' top level, toolsets under them and tools under those, and GetNodeType tells each node's kind.
' Toolbox details are packed into a node's Tag by FormatListToString, and CurrentToolBox names the
' toolbox that an update writes to.
Partial Public Class frmToolLibrary
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so that Handles clauses on this form can attach to these buttons'
    ''' events.
    ''' </summary>
    Friend WithEvents cmdNewToolset As SButton.CButton
    Friend WithEvents cmdDeleteToolbox As SButton.CButton
    Friend WithEvents cmdToolboxURL As SButton.CButton
    Friend WithEvents cmdToolSetURL As SButton.CButton
    Friend WithEvents cmdExportToolbox As SButton.CButton
    Friend WithEvents cmdImportToolbox As SButton.CButton
    Friend WithEvents tpInfo As System.Windows.Forms.TabPage
    Friend WithEvents numVCHeight As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label108 As System.Windows.Forms.Label
    Friend WithEvents numVCAngle As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label105 As System.Windows.Forms.Label
    Friend WithEvents numBowlRadius As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label111 As System.Windows.Forms.Label
    Friend WithEvents numTBNCutLength As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label113 As System.Windows.Forms.Label
    Friend WithEvents numTBNRadius As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label112 As System.Windows.Forms.Label
    Friend WithEvents numTBNAngle As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label110 As System.Windows.Forms.Label
    Friend WithEvents numVEHeight As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label114 As System.Windows.Forms.Label
    Friend WithEvents numVEWidth As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label115 As System.Windows.Forms.Label
    Friend WithEvents numVEAngle As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label116 As System.Windows.Forms.Label
    Friend WithEvents numCoveRadius As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label117 As System.Windows.Forms.Label
    Friend WithEvents cmdDeleteToolset As SButton.CButton
    Friend WithEvents cmdDeleteNode As SButton.CButton
    Friend WithEvents cmdSelectTool As SButton.CButton

    ''' <summary>
    ''' Puts all seven type tiles back to the unselected look: slate blue text and a flat single
    ''' border. ToolTypeClicked calls it first, so at most one tile is highlighted at any time.
    ''' </summary>
    Private Sub ResetToolSelection()
        ToolTypeLabel1.ForeColor = Color.SlateBlue : ToolTypeLabel2.ForeColor = Color.SlateBlue : ToolTypeLabel3.ForeColor = Color.SlateBlue : ToolTypeLabel4.ForeColor = Color.SlateBlue
        ToolTypeLabel5.ForeColor = Color.SlateBlue : ToolTypeLabel6.ForeColor = Color.SlateBlue : ToolTypeLabel7.ForeColor = Color.SlateBlue

        ToolTypePanel1.BorderStyle = BorderStyle.FixedSingle : ToolTypePanel2.BorderStyle = BorderStyle.FixedSingle : ToolTypePanel3.BorderStyle = BorderStyle.FixedSingle : ToolTypePanel4.BorderStyle = BorderStyle.FixedSingle
        ToolTypePanel5.BorderStyle = BorderStyle.FixedSingle : ToolTypePanel6.BorderStyle = BorderStyle.FixedSingle : ToolTypePanel7.BorderStyle = BorderStyle.FixedSingle

    End Sub

    ''' <summary>
    ''' One handler serves the label, panel and icon of every tile, so a click anywhere on a tile
    ''' selects the same type.
    ''' </summary>
    Private Sub ToolTypeClicked(sender As Object, e As System.EventArgs) Handles ToolTypeLabel1.Click, _
                                                                                         ToolTypeLabel2.Click, _
                                                                                         ToolTypeLabel3.Click, _
                                                                                         ToolTypeLabel4.Click, _
                                                                                         ToolTypeLabel5.Click, _
                                                                                         ToolTypeLabel6.Click, _
                                                                                         ToolTypeLabel7.Click, _
                                                                                         ToolTypePanel1.Click, _
                                                                                         ToolTypePanel2.Click, _
                                                                                         ToolTypePanel3.Click, _
                                                                                         ToolTypePanel4.Click, _
                                                                                         ToolTypePanel5.Click, _
                                                                                         ToolTypePanel6.Click, _
                                                                                         ToolTypePanel7.Click, _
                                                                                         ToolTypeIcon1.Click, _
                                                                                         ToolTypeIcon2.Click, _
                                                                                         ToolTypeIcon3.Click, _
                                                                                         ToolTypeIcon4.Click, _
                                                                                         ToolTypeIcon5.Click, _
                                                                                         ToolTypeIcon6.Click, _
                                                                                         ToolTypeIcon7.Click

        ' The reset has to come before the Select Case, or the previously chosen tile would stay
        ' highlighted next to the new one.
        ResetToolSelection()

        ' DirectCast needs every sender to be a Control. All the labels, panels and icons listed
        ' in the Handles clause are controls.
        Dim ctl As Control = DirectCast(sender, Control)
        ' Labels, panels and icons all route here, so each must carry one of the Tags F, B, BO,
        ' VC, TBN, VE or CO. Any other Tag leaves nothing highlighted.
        Select Case ctl.Tag
            Case "F"
                ToolTypeLabel1.ForeColor = Color.DeepPink
                ToolTypePanel1.BorderStyle = BorderStyle.Fixed3D
            Case "B"
                ToolTypeLabel2.ForeColor = Color.DeepPink
                ToolTypePanel2.BorderStyle = BorderStyle.Fixed3D
            Case "BO"
                ToolTypeLabel3.ForeColor = Color.DeepPink
                ToolTypePanel3.BorderStyle = BorderStyle.Fixed3D
            Case "VC"
                ToolTypeLabel4.ForeColor = Color.DeepPink
                ToolTypePanel4.BorderStyle = BorderStyle.Fixed3D
            Case "TBN"
                ToolTypeLabel5.ForeColor = Color.DeepPink
                ToolTypePanel5.BorderStyle = BorderStyle.Fixed3D
            Case "VE"
                ToolTypeLabel6.ForeColor = Color.DeepPink
                ToolTypePanel6.BorderStyle = BorderStyle.Fixed3D
            Case "CO"
                ToolTypeLabel7.ForeColor = Color.DeepPink
                ToolTypePanel7.BorderStyle = BorderStyle.Fixed3D
        End Select

        ' The Tag is stored even if it matched no case above. In that case no branch of
        ' cmdNewTool_Click matches, and no new-tool tab is opened.
        NewEndmillType = DirectCast(sender, Control).Tag

    End Sub
    ''' <summary>
    ''' Opens the edit tab for the type in NewEndmillType and sets it up for a blank new tool. For
    ''' example, "VE" selects tab 8, shows "Save", hides Delete, enables the diameter and notes
    ''' fields, sets the units and rate lists to their first entries, and puts the cursor in the
    ''' description box.
    ''' </summary>
    Private Sub cmdNewTool_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNewTool.Click

        'Must ensure the flag is set in a new endmill situation
        NewTool = True
        ' Each type has its own tab in tcMain. Tabs 3 to 9 follow the order F, B, BO, VC, TBN, VE,
        ' CO, so changing tab order in the designer would send new tools to the wrong editor.
        Select Case NewEndmillType
            Case "F"
                'Flat
                tcMain.SelectedIndex = 3
                cmdFlatSave.Text = "Save"
                numFlatDiam.Enabled = True
                txtFlatNotes.Enabled = True
                ' Delete is hidden because a tool that has not been saved yet has nothing to
                ' delete.
                cmdFlatDelete.Visible = False
                cmbFlatUnits.SelectedIndex = 0
                cmbFlatRate.SelectedIndex = 0
                txtFlatDescription.Focus()
            Case "B"
                'Ball
                tcMain.SelectedIndex = 4
                cmdBNSave.Text = "Save"
                numBNDiam.Enabled = True
                txtBNNotes.Enabled = True
                cmdBNDelete.Visible = False
                cmbBNUnits.SelectedIndex = 0
                cmbBNRate.SelectedIndex = 0
                txtBNDescription.Focus()
            Case "BO"
                'Bowl
                tcMain.SelectedIndex = 5
                cmdBowlSave.Text = "Save"
                numBowlDiam.Enabled = True
                txtBowlNotes.Enabled = True
                cmdBowlDelete.Visible = False
                cmbBowlUnits.SelectedIndex = 0
                cmbBowlRate.SelectedIndex = 0
                txtBowlDescription.Focus()
            Case "VC"
                'VCutter
                tcMain.SelectedIndex = 6
                cmdVCSave.Text = "Save"
                numVCDiam.Enabled = True
                txtVCNotes.Enabled = True
                cmdVCDelete.Visible = False
                cmbVCUnits.SelectedIndex = 0
                cmbVCRate.SelectedIndex = 0
                txtVCDescription.Focus()
            Case "TBN"
                'T Bone
                tcMain.SelectedIndex = 7
                cmdTBNSave.Text = "Save"
                numTBNDiam.Enabled = True
                txtTBNNotes.Enabled = True
                cmdTBNDelete.Visible = False
                cmbTBNUnits.SelectedIndex = 0
                cmbTBNRate.SelectedIndex = 0
                txtTBNDescription.Focus()
            Case "VE"
                'V Engraver
                tcMain.SelectedIndex = 8
                cmdVESave.Text = "Save"
                numVEDiam.Enabled = True
                txtVENotes.Enabled = True
                cmdVEDelete.Visible = False
                cmbVEUnits.SelectedIndex = 0
                cmbVERate.SelectedIndex = 0
                txtVEDescription.Focus()
            Case "CO"
                'Cove radius
                tcMain.SelectedIndex = 9
                cmdCoveSave.Text = "Save"
                numCoveDiam.Enabled = True
                txtCoveNotes.Enabled = True
                cmdCoveDelete.Visible = False
                cmbCoveUnits.SelectedIndex = 0
                cmbCoveRate.SelectedIndex = 0
                txtCoveDescription.Focus()
        End Select
        'ensure all input boxes on all tool tabs are reset
        ResetInputBoxes(tcMain.SelectedTab)

    End Sub
    ''' <summary>
    ''' The button text sets the mode: "Create Toolbox" adds a new top-level node, and any other
    ''' text updates the node named by CurrentToolBox. After a create, the text is switched to
    ''' "Update Toolbox".
    ''' </summary>
    Private Sub cmdToolbox_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdToolbox.Click
        'Create or save a toolbox

        'Create a list for info
        Dim Temp As List(Of String)
        'ensure toolbox has a name before continuing
        If txtToolboxName.Text = "" Then
            ' An empty name is refused before anything is built, since the name is the key used to
            ' find the toolbox node later.
            MsgBox("You must enter a name for the Toolbox. Please enter a name in the field.", MsgBoxStyle.Exclamation, "Toolbox name needed")
            Exit Sub
        Else
            'build the Temp list for data wrangle
            Temp = New List(Of String)
            ' The five fields are added in a fixed order: name, vendor, URL, phone, notes.
            ' FormatListToString packs them in that order, so code that reads the Tag back depends
            ' on this order.
            Temp.Add(txtToolboxName.Text)
            Temp.Add(txtToolboxVendor.Text)
            Temp.Add(txtToolboxURL.Text)
            Temp.Add(txtToolboxPhone.Text)
            Temp.Add(txtToolboxNotes.Text)
        End If

        ' The packed string is built before the duplicate check, so a rejected create simply
        ' discards it.
        Dim TBinfo As String = FormatListToString(Temp, STRINGTYPE.Toolbox, "", "")

        If cmdToolbox.Text = "Create Toolbox" Then
            ' Toolbox names must be unique. FindToolboxNodeFromName returns the first name match,
            ' so a duplicate would hide the second toolbox from every lookup.
            If IsToolboxInList(txtToolboxName.Text) = True Then
                MsgBox("A Toolbox with this name already exists in the list. Please change the name of your new toolbox to something unique.", MsgBoxStyle.Exclamation, "Toolbox already exists")
                Exit Sub
            Else

                'Create a Treenode for this new Toolbox
                Dim NewTB As New TreeNode
                NewTB.Tag = TBinfo
                NewTB.Text = txtToolboxName.Text
                NewTB.ImageIndex = 0
                NewTB.SelectedImageIndex = 0
                'Add the node to the tree
                tvTools.Nodes.Add(NewTB)
                tvTools.SelectedNode = NewTB
                ' Later updates and toolset additions find the node through this name.
                CurrentToolBox = txtToolboxName.Text

                ' The name box is locked once the toolbox exists, which keeps CurrentToolBox and
                ' the node text the same for later updates.
                txtToolboxName.Enabled = False
                cmdNewToolset.Visible = True
                cmdToolbox.Text = "Update Toolbox"
            End If
        Else
            'for an existing toolbox it's an update so find the correct node .text item
            If CurrentToolBox = "SELRODEX TurboCut" And VendorMode = False Then
                MsgBox("This Toolbox cannot be Updated as it is part of a registered Tool vendor auto-update process." + vbCrLf + vbCrLf + "Tools data can still be be updated to your needs.", MsgBoxStyle.Exclamation, "Cannot Update Toolset")
                Exit Sub
            End If

            ' If no toplevel toolbox has this name, the lookup returns a detached empty node. The
            ' writes below then change that node and not the tree.
            Dim TempNode As TreeNode = FindToolboxNodeFromName(CurrentToolBox)
            TempNode.Tag = TBinfo
            TempNode.Text = txtToolboxName.Text
            TempNode.ImageIndex = 0
            TempNode.SelectedImageIndex = 0

            ' Gives focus back to the tree so the updated node stays selected on screen.
            tvTools.Select()

            MsgBox("Your Toolbox details have been successfully updated!", MsgBoxStyle.Information, "Update Toolbox")
        End If
    End Sub


    ''' <summary>
    ''' Searches only the top-level nodes and returns the first one whose text matches and whose
    ''' kind is Toolbox. On no match it returns a new empty node instead of Nothing, so callers can
    ''' loop over its Nodes without a null check and find nothing.
    ''' </summary>
    Private Function FindToolboxNodeFromName(ByVal Nameval As String) As TreeNode
        'Locate a node item in the master treeview of type Toolbox
        Dim Node As TreeNode
        For Each Node In tvTools.Nodes
            If Node.Text = Nameval And GetNodeType(Node) = STRINGTYPE.Toolbox Then
                Return Node
            End If
        Next
        Return New TreeNode
    End Function
    ''' <summary>
    ''' Finds the toolbox first, then searches only that toolbox's direct children for a toolset
    ''' with this name. If the toolbox is missing, the returned empty node has no children, the loop
    ''' runs zero times, and another empty node comes back.
    ''' </summary>
    Private Function FindToolSetNodeFromName(ByVal Nameval As String, ByVal ToolboxName As String) As TreeNode
        'Locate a node item in the master treeview of type Toolset
        Dim Node As TreeNode
        ' The New TreeNode here is replaced by the lookup result on the next line.
        Dim TBNode As New TreeNode
        TBNode = FindToolboxNodeFromName(ToolboxName)
        For Each Node In TBNode.Nodes
            If Node.Text = Nameval And GetNodeType(Node) = STRINGTYPE.Toolset Then
                Return Node
            End If
        Next
        Return New TreeNode
    End Function

    ''' <summary>
    ''' Walks toolbox, then toolset, then tool. At each step it takes the first child whose text and
    ''' kind both match. The toolset search is written inline rather than calling
    ''' FindToolSetNodeFromName, but it follows the same rule.
    ''' </summary>
    Private Function FindToolNodeFromName(ByVal Nameval As String, ByVal ToolboxName As String, ByVal ToolSetName As String) As TreeNode
        'Locate a node item in the master treeview of type Tool
        Dim Node As TreeNode
        Dim ToolBoxNode As New TreeNode
        ' Starting from an empty node means that when no toolset matches, the tool loop below runs
        ' zero times and the function ends with an empty node.
        Dim ToolSetNode As New TreeNode
        ToolBoxNode = FindToolboxNodeFromName(ToolboxName)
        'Now find the right toolset too
        For Each Node In ToolBoxNode.Nodes
            If Node.Text = ToolSetName And GetNodeType(Node) = STRINGTYPE.Toolset Then
                'Now find the right tool
                ToolSetNode = Node
                Exit For
            End If
        Next
        For Each tNode As TreeNode In ToolSetNode.Nodes
            If tNode.Text = Nameval And GetNodeType(tNode) = STRINGTYPE.Tool Then
                Return tNode
            End If
        Next
        Return New TreeNode
    End Function

    ''' <summary>
    ''' Returns the top-level toolbox nodes in tree order. Nodes below the top level are never
    ''' checked, and an empty tree gives an empty list, never Nothing.
    ''' </summary>
    Private Function GetListofToolboxes() As System.Collections.Generic.List(Of System.Windows.Forms.TreeNode)
        'Purpose: returns the current list of toolboxes
        Dim tbList As New System.Collections.Generic.List(Of System.Windows.Forms.TreeNode)
        'find the top level nodes as these represent the toolboxes
        'loop all nodes at level zero and test
        For Each node As TreeNode In tvTools.Nodes
            ' Top-level nodes are still checked with GetNodeType, so a top-level node of any other
            ' kind is left out of the list.
            If GetNodeType(node) = STRINGTYPE.Toolbox Then
                'Build it out
                tbList.Add(node)
            End If
        Next

        Return tbList
    End Function

End Class
