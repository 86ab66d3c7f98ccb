' Edits a three-level tree in tvTools: toolboxes at the root, toolsets beneath them and tools
' beneath those, each node keeping its record as a formatted string in its Tag. Selecting a node
' parses that string into the matching tab and sets the shared CurrentToolBox,
' CurrentToolsetToolbox, CurrentToolSet, CurrentTool and ToolType fields. The save handlers
' rebuild a field list from the tab, then either add a node or rewrite the Tag of the node found
' through those fields. Button captions serve as the flag that picks adding or updating. The
' reserved vendor toolbox is locked against edits unless VendorMode is on.
Imports System.Windows.Forms.ListView
Imports System.Windows.Forms.TabControl
Imports System.Threading

Partial Public Class frmToolLibrary
    Inherits System.Windows.Forms.Form
    '***********************************************************************************
#Region " SUPPORT FUNCTIONS "

    ''' <summary>
    ''' Finds a parent tool box from the tool set name 
    ''' </summary>
    ''' <param name="strval"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetNodeParent(ByVal strval As String) As TreeNode

        ' The string is split on character code 23, and its second field (index 1) is taken as the
        ' toolbox name, so the string must hold at least two fields.
        Dim dval() As String = Split(strval, Chr(23))

        ' Only root-level nodes are searched, so a toolset or tool whose text happens to match is
        ' never returned.
        For Each itm As TreeNode In tvTools.Nodes
            If itm.Text = dval(1) Then
                Return itm
            End If
        Next
        ' No root node carries that text, so the caller receives Nothing.
        Return Nothing

    End Function

    ''' <summary>
    ''' Checks if Toolbox name is already used or not
    ''' </summary>
    ''' <param name="Toolboxname"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsToolboxInList(ByVal Toolboxname As String) As Boolean
        ' A root node counts only if both its text matches and GetNodeType reports it as a
        ' toolbox; because And is used rather than AndAlso, GetNodeType runs for every root node,
        ' not only for name matches.
        For Each itm As TreeNode In tvTools.Nodes
            'check the toolboxes 
            If itm.Text = Toolboxname And GetNodeType(itm) = STRINGTYPE.Toolbox Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Checks if a toolset is already in a toolbox or not
    ''' </summary>
    ''' <param name="ToolsetName"></param>
    ''' <param name="Toolboxname"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsToolSetInToolbox(ByVal ToolsetName As String, ByVal Toolboxname As String) As Boolean
        Dim MyNode As TreeNode
        ' The lookup receives both the toolset and toolbox names, and its result is then checked
        ' again for both name and node type.
        MyNode = FindToolSetNodeFromName(ToolsetName, Toolboxname)

        ' If the lookup yields no node, reading its Text throws and the Catch reports False, so
        ' any failure here reads as not present.
        Try
            If MyNode.Text = ToolsetName And GetNodeType(MyNode) = STRINGTYPE.Toolset Then
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Checks if a tool is already in the toolset or not
    ''' </summary>
    ''' <param name="ToolName"></param>
    ''' <param name="ToolSetName"></param>
    ''' <param name="ToolBoxName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsToolInToolSet(ByVal ToolName As String, ByVal ToolSetName As String, ByVal ToolBoxName As String) As Boolean
        Dim MyNode As TreeNode
        MyNode = FindToolNodeFromName(ToolName, ToolBoxName, ToolSetName)
        ' A node with empty Text from the lookup is taken as no match; otherwise both the text and
        ' the tool node type must agree.
        If MyNode.Text = "" Then
            Return False
        ElseIf MyNode.Text = ToolName And GetNodeType(MyNode) = STRINGTYPE.Tool Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tree point list selection changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub tvTools_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvTools.AfterSelect

        ' Each branch parses the selected node's Tag with FormatStringToList. The indices line up
        ' with the lists built by the save handlers in this file: item k of a saved list is read
        ' back as CNote(k + 3), after the toolbox at index 1 and the toolset at index 2. For
        ' example, the Flat save adds "F" and then the description, which return as CNote(3) and
        ' CNote(4).
        Select Case GetNodeType(e.Node)

            Case STRINGTYPE.Toolbox

                ' The select-tool button is offered only for tool nodes, so it is hidden for
                ' toolboxes and toolsets.
                cmdSelectTool.Visible = False
                ' Selecting a toolbox clears the toolset, tool and type, so later handlers treat
                ' the toolbox itself as the target. CurrentToolsetToolbox is left unchanged here;
                ' cmdNewToolset_Click copies it from CurrentToolBox before a toolset is created.
                CurrentToolBox = tvTools.SelectedNode.Text
                CurrentToolSet = ""
                CurrentTool = ""
                ToolType = ""


                'get the notes and display them.
                Dim CNote As New List(Of String)

                ' Toolbox records are read from indices 3 to 7 as name, vendor, URL, phone and
                ' notes; a tag with fewer fields makes these reads throw.
                CNote = FormatStringToList(tvTools.SelectedNode.Tag)

                ' The name box is disabled so an existing toolbox is updated rather than renamed;
                ' cmdNewToolBox_Click enables it again for a new toolbox.
                txtToolboxName.Enabled = False
                txtToolboxName.Text = CNote(3)
                txtToolboxVendor.Text = CNote(4)
                txtToolboxURL.Text = CNote(5)
                txtToolboxPhone.Text = CNote(6)
                txtToolboxNotes.Text = CNote(7)

                ' Toolsets can be added only beneath a selected toolbox, so the new-toolset button
                ' appears here, and cmdNewToolBox_Click hides it again.
                cmdNewToolset.Visible = True
                cmdToolbox.Text = "Update Toolbox"
                ' Tab 0 is the toolbox page, tab 1 the toolset page and tab 2 the tool type
                ' picker, while tabs 3 to 9 hold one page per tool type.
                tcMain.SelectedIndex = 0

                'check if is the registered user toolbox or the default box, then lock it if neccessary:
                Dim Editable As Boolean = True

                ' The fields stay editable except for the registered default toolbox when vendor
                ' mode is off.
                If CurrentToolBox = "SELRODEX TurboCut" And Not VendorMode Then Editable = False
                ' In the locked case only URL, vendor and phone are disabled and the notes are
                ' made read-only; the name box is already disabled above.
                txtToolboxURL.Enabled = Editable
                txtToolboxNotes.ReadOnly = Not Editable
                txtToolboxVendor.Enabled = Editable
                txtToolboxPhone.Enabled = Editable

            Case STRINGTYPE.Toolset

                cmdSelectTool.Visible = False
                'display the notes for the current group
                Dim CNote As New List(Of String)

                ' Toolset tags hold the owning toolbox at index 1 and the toolset at index 2,
                ' followed by the name, URL and notes saved by cmdToolSet_Click at indices 3 to 5.
                CNote = FormatStringToList(tvTools.SelectedNode.Tag)
                ' Both toolbox fields take the tag's toolbox, so an update in cmdToolSet_Click,
                ' which looks the node up through CurrentToolsetToolbox and CurrentToolSet, finds
                ' this node.
                CurrentToolBox = CNote(1)
                CurrentToolsetToolbox = CNote(1)
                CurrentToolSet = CNote(2)
                CurrentTool = ""
                ToolType = ""


                txtToolSetName.Text = CNote(3)
                txtToolsetURL.Text = CNote(4)
                txtToolSetNotes.Text = CNote(5)

                cmdToolSet.Text = "Update Toolset"
                cmdDeleteToolset.Visible = True

                ' Keeping the name disabled prevents renames, because cmdToolSet_Click writes the
                ' name box back into the node text on update.
                txtToolSetName.Enabled = False

                cmdAddTool.Visible = True
                tcMain.SelectedIndex = 1
                'check if is the registered user toolset or the default set, then lock it if neccessary:
                Dim Editable As Boolean = True

                ' The lock tests CurrentToolsetToolbox, which comes from this node's own tag
                ' rather than from any earlier selection.
                If CurrentToolsetToolbox = "SELRODEX TurboCut" And Not VendorMode Then Editable = False

                txtToolsetURL.Enabled = Editable
                txtToolSetNotes.ReadOnly = Not Editable


            Case STRINGTYPE.Tool

                ' ShowSelect decides whether the select-tool button is offered at all; this
                ' handler only reads it.
                If ShowSelect Then cmdSelectTool.Visible = True

                Dim CNote As New List(Of String)
                ' Tool tags hold the toolbox at 1, toolset at 2, type code at 3, description at 4,
                ' tool number at 5 and URL at 6. Indices 7 and 8 are the unit and rate list
                ' positions, 9 to 14 the six cutting values, 15 the notes, and type-specific
                ' extras start at 16.
                CNote = FormatStringToList(tvTools.SelectedNode.Tag)
                CurrentToolBox = CNote(1)
                CurrentToolsetToolbox = CNote(1)
                CurrentToolSet = CNote(2)
                CurrentTool = CNote(4)
                ToolType = CNote(3)
                ' Copying the type into NewEndmillType makes a later Save use this tool's type;
                ' cmdAddTool_Click otherwise presets it to "F".
                NewEndmillType = ToolType

                'this populates the data to show customers what their tool details are.
                'now to update the right pane to show the different values.

                'first select the right tab
                Select Case CNote(3)

                    ' Type codes choose the tab: F goes to 3, B to 4, BO to 5, VC to 6, TBN to 7,
                    ' VE to 8 and CO to 9. An unrecognised code changes no tab, although the
                    ' Current fields above have already been set.
                    Case "F"

                        'Flat Endmill
                        txtFlatDescription.Enabled = False
                        txtFlatDescription.Text = CNote(4)
                        ' Each number passes through CDbl and then CDec into the NumericUpDown. A
                        ' non-numeric field makes CDbl throw, and a value outside the control's
                        ' Minimum to Maximum range makes the assignment throw
                        ' ArgumentOutOfRangeException.
                        numFlatTool.Value = CDec(CDbl(CNote(5)))
                        txtFlatURL.Text = CNote(6)
                        ' The stored index string is converted implicitly to Integer, and it must
                        ' be -1 or a valid position in the combo box list.
                        cmbFlatUnits.SelectedIndex = CNote(7)
                        cmbFlatRate.SelectedIndex = CNote(8)

                        numFlatDiam.Value = CDec(CDbl(CNote(9)))
                        numFlatStepDown.Value = CDec(CDbl(CNote(10)))
                        numFlatStepOver.Value = CDec(CDbl(CNote(11)))
                        numFlatFeed.Value = CDec(CDbl(CNote(12)))
                        numFlatPlunge.Value = CDec(CDbl(CNote(13)))
                        numFlatRPM.Value = CDec(CDbl(CNote(14)))
                        txtFlatNotes.Text = CNote(15)
                        ' The caption "Update" makes the next click of the save button rewrite
                        ' this node instead of adding a new one.
                        tcMain.SelectedIndex = 3
                        cmdFlatSave.Text = "Update"

                        Dim Editable As Boolean = True

                        If CurrentToolsetToolbox = "SELRODEX TurboCut" And Not VendorMode Then Editable = False

                        ' Only the notes, URL and diameter follow the lock, and the other numeric
                        ' fields stay editable; cmdFlatSave_Click still refuses any save in that
                        ' toolbox without VendorMode.
                        txtFlatNotes.ReadOnly = Not Editable
                        txtFlatURL.Enabled = Editable
                        numFlatDiam.Enabled = Editable

                    ' Bullnose reads the same shared fields as Flat and has no type-specific
                    ' extras.
                    Case "B"

                        'Bullnose Endmill

                        txtBNDescription.Enabled = False
                        txtBNDescription.Text = CNote(4)
                        numBNTool.Value = CDec(CDbl(CNote(5)))
                        txtBNURL.Text = CNote(6)
                        cmbBNUnits.SelectedIndex = CNote(7)
                        cmbBNRate.SelectedIndex = CNote(8)

                        numBNDiam.Value = CDec(CDbl(CNote(9)))
                        numBNStepDown.Value = CDec(CDbl(CNote(10)))
                        numBNStepOver.Value = CDec(CDbl(CNote(11)))
                        numBNFeed.Value = CDec(CDbl(CNote(12)))
                        numBNPlunge.Value = CDec(CDbl(CNote(13)))
                        numBNRPM.Value = CDec(CDbl(CNote(14)))
                        txtBNNotes.Text = CNote(15)
                        tcMain.SelectedIndex = 4
                        cmdBNSave.Text = "Update"

                        Dim Editable As Boolean = True

                        If CurrentToolsetToolbox = "SELRODEX TurboCut" And Not VendorMode Then Editable = False

                        txtBNNotes.Enabled = Editable
                        txtBNURL.Enabled = Editable
                        numBNDiam.Enabled = Editable

                    ' Bowl reads the shared fields and adds a radius further down.
                    Case "BO"

                        'Bowl Endmill
                        txtBowlDescription.Enabled = False
                        txtBowlDescription.Text = CNote(4)
                        numBowlTool.Value = CDec(CDbl(CNote(5)))
                        txtBowlURL.Text = CNote(6)
                        cmbBowlUnits.SelectedIndex = CNote(7)
                        cmbBowlRate.SelectedIndex = CNote(8)

                        numBowlDiam.Value = CDec(CDbl(CNote(9)))
                        numBowlStepDown.Value = CDec(CDbl(CNote(10)))
                        numBowlStepOver.Value = CDec(CDbl(CNote(11)))
                        numBowlFeed.Value = CDec(CDbl(CNote(12)))
                        numBowlPlunge.Value = CDec(CDbl(CNote(13)))
                        numBowlRPM.Value = CDec(CDbl(CNote(14)))
                        txtBowlNotes.Text = CNote(15)
                        tcMain.SelectedIndex = 5
                        cmdBowlSave.Text = "Update"
                        ' Bowl's one extra, the radius, sits at index 16, so a bowl tag needs at
                        ' least seventeen fields.
                        numBowlRadius.Value = CDec(CDbl(CNote(16)))

                        Dim Editable As Boolean = True

                        If CurrentToolsetToolbox = "SELRODEX TurboCut" And Not VendorMode Then Editable = False

                        txtBowlNotes.Enabled = Editable
                        txtBowlURL.Enabled = Editable
                        numBowlDiam.Enabled = Editable

                    ' V-carve reads the shared fields and adds an angle and a height further down.
                    Case "VC"

                        'V Carve
                        txtVCDescription.Enabled = False
                        txtVCDescription.Text = CNote(4)
                        numVCTool.Value = CDec(CDbl(CNote(5)))
                        txtVCURL.Text = CNote(6)
                        cmbVCUnits.SelectedIndex = CNote(7)
                        cmbVCRate.SelectedIndex = CNote(8)

                        numVCDiam.Value = CDec(CDbl(CNote(9)))
                        numVCStepDown.Value = CDec(CDbl(CNote(10)))
                        numVCStepOver.Value = CDec(CDbl(CNote(11)))
                        numVCFeed.Value = CDec(CDbl(CNote(12)))
                        numVCPlunge.Value = CDec(CDbl(CNote(13)))
                        numVCRPM.Value = CDec(CDbl(CNote(14)))
                        txtVCNotes.Text = CNote(15)
                        tcMain.SelectedIndex = 6
                        cmdVCSave.Text = "Update"

                        ' V-carve stores the angle at 16 and the height at 17.
                        numVCAngle.Value = CDec(CDbl(CNote(16)))
                        numVCHeight.Value = CDec(CDbl(CNote(17)))

                        Dim Editable As Boolean = True

                        If CurrentToolsetToolbox = "SELRODEX TurboCut" And Not VendorMode Then Editable = False

                        txtVCNotes.Enabled = Editable
                        txtVCURL.Enabled = Editable
                        numVCDiam.Enabled = Editable

                    ' Tailed bullnose reads the shared fields and then three extras.
                    Case "TBN"

                        'Tailed Bullnose
                        txtTBNDescription.Enabled = False

                        txtTBNDescription.Text = CNote(4)
                        numTBNTool.Value = CDec(CDbl(CNote(5)))
                        txtTBNURL.Text = CNote(6)
                        cmbTBNUnits.SelectedIndex = CNote(7)
                        cmbTBNRate.SelectedIndex = CNote(8)

                        numTBNDiam.Value = CDec(CDbl(CNote(9)))
                        numTBNStepDown.Value = CDec(CDbl(CNote(10)))
                        numTBNStepOver.Value = CDec(CDbl(CNote(11)))
                        numTBNFeed.Value = CDec(CDbl(CNote(12)))
                        numTBNPlunge.Value = CDec(CDbl(CNote(13)))
                        numTBNRPM.Value = CDec(CDbl(CNote(14)))
                        txtTBNNotes.Text = CNote(15)
                        tcMain.SelectedIndex = 7
                        cmdTBNSave.Text = "Update"

                        ' Tailed bullnose stores the angle at 16, the radius at 17 and the cut
                        ' length at 18, so its tag needs at least nineteen fields.
                        numTBNAngle.Value = CDec(CDbl(CNote(16)))
                        numTBNRadius.Value = CDec(CDbl(CNote(17)))
                        numTBNCutLength.Value = CDec(CDbl(CNote(18)))

                        Dim Editable As Boolean = True

                        If CurrentToolsetToolbox = "SELRODEX TurboCut" And Not VendorMode Then Editable = False

                        txtTBNNotes.Enabled = Editable
                        txtTBNURL.Enabled = Editable
                        numTBNDiam.Enabled = Editable


                    ' Vee reads the shared fields and then three extras.
                    Case "VE"


                        'VEE Endmill
                        txtVEDescription.Enabled = False
                        txtVEDescription.Text = CNote(4)
                        numVETool.Value = CDec(CDbl(CNote(5)))
                        txtVEURL.Text = CNote(6)
                        cmbVEUnits.SelectedIndex = CNote(7)
                        cmbVERate.SelectedIndex = CNote(8)

                        numVEDiam.Value = CDec(CDbl(CNote(9)))
                        numVEStepDown.Value = CDec(CDbl(CNote(10)))
                        numVEStepOver.Value = CDec(CDbl(CNote(11)))
                        numVEFeed.Value = CDec(CDbl(CNote(12)))
                        numVEPlunge.Value = CDec(CDbl(CNote(13)))
                        numVERPM.Value = CDec(CDbl(CNote(14)))
                        txtVENotes.Text = CNote(15)
                        tcMain.SelectedIndex = 8
                        cmdVESave.Text = "Update"

                        ' Vee stores the angle at 16, the width at 17 and the height at 18.
                        numVEAngle.Value = CDec(CDbl(CNote(16)))
                        numVEWidth.Value = CDec(CDbl(CNote(17)))
                        numVEHeight.Value = CDec(CDbl(CNote(18)))

                        Dim Editable As Boolean = True

                        If CurrentToolsetToolbox = "SELRODEX TurboCut" And Not VendorMode Then Editable = False

                        txtVENotes.Enabled = Editable
                        txtVEURL.Enabled = Editable
                        numVEDiam.Enabled = Editable

                    ' Cove reads the shared fields and then one extra.
                    Case "CO"

                        'COVE Endmill
                        txtCoveDescription.Enabled = False
                        txtCoveDescription.Text = CNote(4)
                        numCoveTool.Value = CDec(CDbl(CNote(5)))
                        txtCoveURL.Text = CNote(6)
                        cmbCoveUnits.SelectedIndex = CNote(7)
                        cmbCoveRate.SelectedIndex = CNote(8)

                        numCoveDiam.Value = CDec(CDbl(CNote(9)))
                        numCoveStepDown.Value = CDec(CDbl(CNote(10)))
                        numCoveStepOver.Value = CDec(CDbl(CNote(11)))
                        numCoveFeed.Value = CDec(CDbl(CNote(12)))
                        numCovePlunge.Value = CDec(CDbl(CNote(13)))
                        numCoveRPM.Value = CDec(CDbl(CNote(14)))
                        txtCoveNotes.Text = CNote(15)
                        tcMain.SelectedIndex = 9
                        cmdCoveSave.Text = "Update"

                        ' Cove's extra radius sits at index 16, the same position as Bowl's.
                        numCoveRadius.Value = CDec(CDbl(CNote(16)))

                        Dim Editable As Boolean = True

                        If CurrentToolsetToolbox = "SELRODEX TurboCut" And Not VendorMode Then Editable = False

                        txtCoveNotes.Enabled = Editable
                        txtCoveURL.Enabled = Editable
                        numCoveDiam.Enabled = Editable

                End Select
        End Select
    End Sub

#End Region
    '***********************************************************************************
#Region "Form Action Controls"
    '***********************************************************************************
    Private Sub cmdNewToolBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdNewToolBox.Click


        CurrentToolBox = "" 'selected toolsetbox is cleared as we are adding a new one.

        'open the group tab
        txtToolboxName.Enabled = True
        ' Tab 0 is selected first so that ResetInputBoxes clears the toolbox page now showing, and
        ' the name box is enabled so a new name can be typed.
        tcMain.SelectedIndex = 0
        ResetInputBoxes(tcMain.SelectedTab)


        ' With CurrentToolBox cleared there is no toolbox to hold a toolset, so the toolset
        ' buttons stay hidden until a toolbox is selected again.
        cmdNewToolset.Visible = False
        cmdDeleteToolset.Visible = False
        cmdToolbox.Text = "Create Toolbox"
        txtToolboxNotes.ReadOnly = False
    End Sub

    ''' <summary>
    ''' Refuses the locked toolbox and packs the Flat tab into a thirteen-item list that starts with
    ''' the type code "F". When the button reads "Save" it adds a tool node; otherwise it rewrites
    ''' the Tag of the existing node.
    ''' </summary>
    Private Sub cmdFlatSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdFlatSave.Click

        'Don't let us add tools to the SELRODEX TurboCut toolbox unless we're in Vendor mode
        If (CurrentToolBox = "SELRODEX TurboCut" And Not VendorMode) Then
            MsgBox("Custom Tools cannot be added as this Toolbox is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot add Tool Toolbox")
            Exit Sub
        End If


        '***************************
        ' FIRST: Capture all the data values from the form and save as a list

        Dim myData As New List(Of String)
        ' The order of these items is the tag layout that tvTools_AfterSelect reads back, with
        ' item 0 becoming CNote(3); reordering them shifts every field on reload.
        myData.Add("F")
        myData.Add(txtFlatDescription.Text)
        myData.Add(numFlatTool.Value.ToString)
        myData.Add(txtFlatURL.Text)
        ' Units and rate are stored as list positions rather than text, so they reload correctly
        ' only while the combo box items keep their order.
        myData.Add(cmbFlatUnits.SelectedIndex.ToString)
        myData.Add(cmbFlatRate.SelectedIndex.ToString)
        myData.Add(numFlatDiam.Value.ToString)
        myData.Add(numFlatStepDown.Value.ToString)
        myData.Add(numFlatStepOver.Value.ToString)
        myData.Add(numFlatFeed.Value.ToString)
        myData.Add(numFlatPlunge.Value.ToString)
        myData.Add(numFlatRPM.Value.ToString)
        myData.Add(txtFlatNotes.Text)


        '**************************
        ' SECOND: Either save or update tool data.


        If cmdFlatSave.Text = "Save" Then
            'checks to see if the toolbox back updated.

            If (CurrentToolBox = "SELRODEX TurboCut" And Not VendorMode) Then
                MsgBox("Custom Tools cannot be added as this Toolbox is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot add Tool Toolbox")
                Exit Sub
            End If

            ' The description serves both as the node text and as the lookup key for
            ' FindToolNodeFromName, so it cannot be empty.
            If txtFlatDescription.Text = "" Then
                MsgBox("You must enter a value for the description of your tool. Please enter a description and try again.", MsgBoxStyle.Exclamation, "No Tool description")
                Exit Sub
            End If

            'Saves without duplicating a Toolset:
            If IsToolInToolSet(txtFlatDescription.Text, CurrentToolSet, CurrentToolBox) Then
                MsgBox("A Tool with this name already exists in this Toolbox, please rename your Tool and try again.", MsgBoxStyle.Exclamation, "Tool already exists")
                Exit Sub
            End If

            ' AddNewTool selects the new node, which raises AfterSelect and reloads this tab from
            ' the freshly built tag; the caption and delete button are then set for update mode.
            AddNewTool(txtFlatDescription.Text, CurrentToolsetToolbox, CurrentToolSet, NewEndmillType, myData)
            cmdFlatSave.Text = "Update"
            cmdFlatDelete.Visible = True
        Else
            Dim tvNode1 As New TreeNode
            ' In update mode the description box is disabled, so the node is found by its
            ' unchanged name, and only its Name and Tag are rewritten.
            tvNode1 = FindToolNodeFromName(txtFlatDescription.Text, CurrentToolBox, CurrentToolSet)
            tvNode1.Name = txtFlatDescription.Text
            tvNode1.Tag = FormatListToString(myData, STRINGTYPE.Tool, CurrentToolBox, CurrentToolSet)

        End If

        ' The confirmation is shown on both the add and the update paths.
        MsgBox("You tool has been added/updated successfully!", MsgBoxStyle.Information, "Successful")

    End Sub

    ''' <summary>
    ''' Creates or updates a toolset depending on the button caption; its three items of name, URL
    ''' and notes come back as CNote(3) to CNote(5) when the node is selected again.
    ''' </summary>
    Private Sub cmdToolSet_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdToolSet.Click

        If (txtToolSetName.Text = "") Then
            MsgBox("You must enter a name for the Toolset. Please enter a name in the field.", MsgBoxStyle.Exclamation, "Toolset name needed")
            txtToolSetName.Focus()
            Exit Sub
        End If

        Dim myData As New List(Of String)
        myData.Add(txtToolSetName.Text) 'name of tool group
        myData.Add(txtToolsetURL.Text)
        myData.Add(txtToolSetNotes.Text)

        ' The tag is built before the mode is checked, but only the update path uses it; the
        ' create path passes myData to AddNewToolSet instead.
        Dim ToolSetTag As String = FormatListToString(myData, STRINGTYPE.Toolset, CurrentToolsetToolbox, txtToolSetName.Text)

        If (cmdToolSet.Text = "Create Toolset") Then

            ' The duplicate check uses CurrentToolBox while the add uses CurrentToolsetToolbox;
            ' cmdNewToolset_Click copies one into the other before create mode is entered.
            If IsToolSetInToolbox(txtToolSetName.Text, CurrentToolBox) Then
                MsgBox("A Toolset with this name already exists in this Toolbox. Please change the name of your new Toolset to something unique.", MsgBoxStyle.Exclamation, "Toolset already exists in box")
                Exit Sub
            End If

            AddNewToolSet(CurrentToolsetToolbox, txtToolSetName.Text, myData)
            ' After a successful create, the form switches to update mode for the new toolset and
            ' records its name in CurrentToolSet, so tools saved afterwards and later updates
            ' target it.
            cmdToolSet.Text = "Update Toolset"
            CurrentToolSet = txtToolSetName.Text
            cmdAddTool.Visible = True
            cmdDeleteToolset.Visible = True
            txtToolSetName.Enabled = False
        Else
            ' updates the toolset data without renaming toolsets

            'First make sure the toolbox is not registered
            If (CurrentToolsetToolbox = "SELRODEX TurboCut" And Not VendorMode) Then
                MsgBox("This Toolset cannot be Updated as it is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot Update Toolset")
                Exit Sub
            End If

            ' The node is found through CurrentToolSet, the name recorded at selection or
            ' creation, which is why the name box stays disabled in this mode.
            Dim ToolSetNode As TreeNode = FindToolSetNodeFromName(CurrentToolSet, CurrentToolsetToolbox)
            ToolSetNode.Tag = ToolSetTag
            ToolSetNode.Text = txtToolSetName.Text

            MsgBox("Your Toolset details have been successfully updated!", MsgBoxStyle.Information, "Update Toolset")

        End If

    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only enters toolset-create mode under the selected toolbox; the node itself is added by
    ''' cmdToolSet_Click while its caption reads "Create Toolset".
    ''' </summary>
    Private Sub cmdNewToolset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdNewToolset.Click
        'Checks if currently selected toolbox can be modified here
        'We cannot add new group to the registered toolbox anymore due to potential auto update process
        If (CurrentToolBox = "SELRODEX TurboCut" And Not VendorMode) Then
            MsgBox("New Toolsets cannot be created as this Toolbox is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot add new Toolset")
            Exit Sub
        End If

        ' This check also covers the state right after cmdNewToolBox_Click, which clears
        ' CurrentToolBox.
        If CurrentToolBox = "" Then
            MsgBox("Please choose a Toolset to add a new tool into. Simply click on the Toolbox in the list you want to add it to.", MsgBoxStyle.Exclamation, "No Toolbox selected")
            Exit Sub
        End If

        'copy the current toolbox to a new toolsetbox variable
        CurrentToolsetToolbox = CurrentToolBox

        ' Selecting a toolbox sets only CurrentToolBox, so the copy above is what points
        ' cmdToolSet_Click and AddNewToolSet at the right toolbox; the caption then marks create
        ' mode.
        cmdToolSet.Text = "Create Toolset"
        cmdAddTool.Visible = False
        cmdDeleteToolset.Visible = False

        ' The name box is enabled and the tab's inputs are cleared, so the new toolset starts
        ' blank.
        txtToolSetName.Enabled = True

        tcMain.SelectedIndex = 1
        ResetInputBoxes(tcMain.SelectedTab)
        txtToolSetNotes.ReadOnly = False

    End Sub

    'Add new Tool
    Private Sub AddNewTool(ByVal Toolname As String, ByVal Toolbox As String, ByVal ToolSet As String, ByVal ToolType As String, ByVal ToolData As List(Of String))

        ' The tag is built from the given list under the given toolbox and toolset, in the same
        ' layout that tvTools_AfterSelect parses.
        Dim MyNode As New TreeNode
        MyNode.Text = Toolname
        MyNode.Tag = FormatListToString(ToolData, STRINGTYPE.Tool, Toolbox, ToolSet)
        ' Image index 2 is used for both the normal and selected states, so the icon does not
        ' change when the node is selected.
        MyNode.ImageIndex = 2
        MyNode.SelectedImageIndex = 2

        ' The toolset must already exist under the toolbox. Nodes.Add appends the tool after its
        ' siblings, and selecting it raises AfterSelect, which loads the new record into its tab.
        Dim PNode As TreeNode = FindToolSetNodeFromName(ToolSet, Toolbox)
        PNode.Nodes.Add(MyNode)
        PNode.Expand()
        tvTools.SelectedNode = MyNode

    End Sub

    ''' <summary>
    ''' Refuses the locked toolbox without VendorMode, then opens the tool type picker on tab 2 with
    ''' Flat preselected.
    ''' </summary>
    Private Sub cmdAddTool_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddTool.Click

        'checks to see if the toolbox back updated.
        If (CurrentToolBox = "SELRODEX TurboCut" And Not VendorMode) Then
            MsgBox("New Tools cannot be added to the Toolset as this Toolbox is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot add new Tools")
            Exit Sub
        End If

        'reset selected tool screen, bring images to front
        ResetToolSelection()
        'preselects the flat endmill tool type
        NewEndmillType = "F"
        ' The pink label and sunken border mark panel 1 as the chosen type, matching the
        ' NewEndmillType of "F" set above.
        ToolTypeLabel1.ForeColor = Color.DeepPink
        ToolTypePanel1.BorderStyle = BorderStyle.Fixed3D
        tcMain.SelectedIndex = 2
        ' ResetInputBoxes runs after the tab switch, so it clears the picker tab that is now
        ' selected.
        ResetInputBoxes(tcMain.SelectedTab)

    End Sub

#End Region

End Class
