Imports SButton
Imports System.Windows.Forms
Imports System

Partial Public Class frmToolLibrary
    Inherits System.Windows.Forms.Form

    'Code to run on startup of the tool library, this includes:
    ' - Checking to ensure AppDat resources exist
    ' - Loading data to the tree view, such as custom toolsets
    Private Sub frmToolLibrary_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'Make sure first panel we see is the information page
        tcMain.SelectedTab = tpInfo

        'Get path of application
        AppPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

        'Check files exist before doing anything
        If System.IO.File.Exists(AppPath & "\SELRODEX TurboCut.tdat") = False Then System.IO.File.Create(AppPath & "\SELRODEX TurboCut.tdat").Dispose()
        ' File.Create returns an open stream, so it is disposed at once to release the handle
        ' before the loaders below open the same file. A missing file is created empty, which
        ' means the built-in and custom loaders always have a file to read on first run.
        If System.IO.File.Exists(AppPath & "\Tools.tdat") = False Then System.IO.File.Create(AppPath & "\Tools.tdat").Dispose()

        'Before loading anything, if we have a new toolset file from our vendors' library, merge it with our original data
        If System.IO.File.Exists(AppPath & "\C3DTL.tuf") = True Then UpdateOriginalToolBox(AppPath & "\SELRODEX TurboCut.tdat", AppPath & "\C3DTL.tuf")

        'Load in our original toolboxes first
        LoadToolboxToTreeview(AppPath & "\SELRODEX TurboCut.tdat", True)

        'Load our custom toolboxes
        LoadDataFileToTreeview(AppPath & "\Tools.tdat", False)
    End Sub

    'Code to run when the delete toolbox button is clicked
    Private Sub cmdDeleteToolbox_Click(sender As Object, e As EventArgs) Handles cmdDeleteToolbox.Click
        'Ask for confirmation before deleting anything
        Dim Answer = MsgBox("Warning: Deleting this Toolbox WILL delete all Toolsets and Tools in the Toolbox!!! This action CANNOT be undone." & vbNewLine & vbNewLine & "Are you sure you want to delete this Toolbox?", MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question, "Delete Toolbox")

        'Do nothing if user clicks no
        If Answer = MsgBoxResult.No Then Exit Sub

        'Start by getting the node and items from our treeview
        Dim SelectedNode = New TreeNode
        ' This check compares the found node's Text, whereas the toolset and tool delete handlers
        ' compare the CurrentToolBox string.
        SelectedNode = FindToolboxNodeFromName(CurrentToolBox)

        'Remove the node from our treeview if we're not the built in toolbox (only we are allowed to delete this) or if we're in vendor mode (full access to delete anything)
        If SelectedNode.Text <> "SELRODEX TurboCut" Or VendorMode = True Then
            ' Only the tree node is detached here, taking its child toolsets and tools with it.
            ' This handler writes no file.
            SelectedNode.Remove()
            ' Clearing the selection stops the tree from still reporting the removed node as
            ' selected.
            tvTools.SelectedNode = Nothing
        Else
            ' The early exit skips the switch back to the info tab, so the user stays on the page
            ' they were editing.
            MsgBox("This Toolbox cannot be deleted as it is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot delete Toolbox")
            Exit Sub
        End If

        'Refocus on info tab
        tcMain.SelectedTab = tpInfo
    End Sub

    'Code to run when the delete toolset button is clicked
    Private Sub cmdDeleteToolset_Click(sender As Object, e As EventArgs) Handles cmdDeleteToolset.Click
        'Ask for confirmation before deleting anything
        Dim Answer = MsgBox("Warning: Deleting this Toolset WILL delete all Tools in the Toolset!!! This action CANNOT be undone." & vbNewLine & vbNewLine & "Are you sure you want to delete this Toolset?", MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question, "Delete Toolset")

        'Do nothing if user clicks no
        If Answer = MsgBoxResult.No Then Exit Sub

        'Start by getting the node and items from our treeview
        Dim SelectedNode = New TreeNode
        ' The toolset is looked up by name within the current toolbox, so toolsets with the same
        ' name in other toolboxes are not affected.
        SelectedNode = FindToolSetNodeFromName(CurrentToolSet, CurrentToolBox)

        'Remove the node from our treeview if we're not the built in toolbox (only we are allowed to delete this) or if we're in vendor mode (full access to delete anything)
        If CurrentToolBox <> "SELRODEX TurboCut" Or VendorMode = True Then
            ' Only the tree node is detached, along with every tool under it. This handler writes
            ' no file.
            SelectedNode.Remove()
            tvTools.SelectedNode = Nothing
        Else
            ' The early exit skips the switch back to the info tab.
            MsgBox("This Toolset cannot be deleted as it is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot delete Toolset")
            Exit Sub
        End If

        'Refocus on info tab
        tcMain.SelectedTab = tpInfo
    End Sub

    'Delete individual tool item
    Private Sub cmdToolDelete_Click(sender As Object, e As EventArgs) Handles cmdFlatDelete.Click, cmdBNDelete.Click, cmdBowlDelete.Click, cmdVCDelete.Click, cmdTBNDelete.Click, cmdVEDelete.Click, cmdCoveDelete.Click
        'Ask for confirmation before deleting anything
        Dim Answer = MsgBox("Are you sure you want to delete this Tool?", MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question, "Delete Tool")

        'Do nothing if user clicks no
        If Answer = MsgBoxResult.No Then Exit Sub

        'Start by getting the node and items from our treeview
        Dim SelectedNode = New TreeNode
        ' The tool is looked up by CurrentTool within the current toolbox and toolset. This one
        ' handler serves the delete button of every tool shape.
        SelectedNode = FindToolNodeFromName(CurrentTool, CurrentToolBox, CurrentToolSet)

        'Remove the node from our treeview if we're not the built in toolbox (only we are allowed to delete this) or if we're in vendor mode (full access to delete anything)
        If CurrentToolBox <> "SELRODEX TurboCut" Or VendorMode = True Then
            ' Only the tree node is detached. This handler writes no file.
            SelectedNode.Remove()
            tvTools.SelectedNode = Nothing
        Else
            ' Unlike the toolbox and toolset handlers, this one never switches back to the info
            ' tab, whichever branch runs.
            MsgBox("This Tool cannot be deleted as it is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot delete Toolbox")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Only the page's direct child controls are visited. Boxes nested inside a GroupBox or Panel
    ''' on the page are left untouched.
    ''' </summary>
    Private Sub ResetInputBoxes(TPage As TabPage)
        'Enumerate through our elements and reset our boxes
        For Each CurCon As Control In TPage.Controls
            If TypeOf CurCon Is TextBox Then
                CType(CurCon, TextBox).Enabled = True
                CType(CurCon, TextBox).ReadOnly = False
                CType(CurCon, TextBox).Text = ""
            ElseIf TypeOf CurCon Is ComboBox Then
                ' Index 1 is the second entry, so every ComboBox placed directly on the page needs
                ' at least two items. Otherwise setting the index throws
                ' ArgumentOutOfRangeException.
                CType(CurCon, ComboBox).SelectedIndex = 1
                CType(CurCon, ComboBox).Enabled = True
            ElseIf TypeOf CurCon Is NumericUpDown Then
                ' Resetting to Minimum rather than zero keeps the value inside the allowed range
                ' for controls whose Minimum is above zero.
                CType(CurCon, NumericUpDown).Value = CType(CurCon, NumericUpDown).Minimum
                CType(CurCon, NumericUpDown).Enabled = True
            End If
        Next
    End Sub


    Private Sub cmdBNSave_Click(sender As Object, e As EventArgs) Handles cmdBNSave.Click

        'Don't let us add tools to the SELRODEX TurboCut toolbox unless we're in Vendor mode
        If CurrentToolBox = "SELRODEX TurboCut" And VendorMode = False Then
            MsgBox("Custom Tools cannot be added as this Toolbox is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot add Tool Toolbox")
            Exit Sub
        End If

        'Create a list to hold our tool data in before we add to our treeview
        Dim ToolStringList = New List(Of String)
        ' The field order here is the record layout handed to AddNewTool and FormatListToString:
        ' type, description, tool number, URL, units index, rate index, diameter, step down, step
        ' over, feed, plunge, RPM, notes. Every save handler writes these thirteen fields in this
        ' order, and shape-specific values are appended after the notes.
        ToolStringList.Add("B")
        ToolStringList.Add(txtBNDescription.Text)
        ' Decimal.ToString follows the current culture, so a value of 6.35 is written as "6,35" on
        ' a machine that uses a comma as the decimal separator.
        ToolStringList.Add(numBNTool.Value.ToString)
        ToolStringList.Add(txtBNURL.Text)
        ' The combo's index is stored, not its text, and it is -1 when nothing is selected, so
        ' reordering the combo's items changes what saved indexes mean.
        ToolStringList.Add(cmbBNUnits.SelectedIndex.ToString)
        ToolStringList.Add(cmbBNRate.SelectedIndex.ToString)
        ToolStringList.Add(numBNDiam.Value.ToString)
        ToolStringList.Add(numBNStepDown.Value.ToString)
        ToolStringList.Add(numBNStepOver.Value.ToString)
        ToolStringList.Add(numBNFeed.Value.ToString)
        ToolStringList.Add(numBNPlunge.Value.ToString)
        ToolStringList.Add(numBNRPM.Value.ToString)
        ToolStringList.Add(txtBNNotes.Text)

        'Add our tool to the selected toolset
        If cmdBNSave.Text = "Save" Then

            'If cmdSave.text=Save, we want to check for errors in our input data before adding our toolset as 
            'cmdSave.Text will be changed to update after a successful save.

            'Check if newly added Toolset can actually be added before adding anything and display an error if no name is specified
            If txtBNDescription.Text = "" Then
                MsgBox("You must enter a value for the description of your tool. Please enter a description and try again.", MsgBoxStyle.Exclamation, "No Tool description")
                Exit Sub
            ElseIf IsToolInToolSet(txtBNDescription.Text, CurrentToolSet, CurrentToolBox) = True Then
                MsgBox("A Tool with this name already exists in this Toolbox, please rename your Tool and try again.", MsgBoxStyle.Exclamation, "Tool already exists")
                Exit Sub
            Else
                'Add our tool to the currently selected toolset
                AddNewTool(txtBNDescription.Text, CurrentToolsetToolbox, CurrentToolSet, NewEndmillType, ToolStringList)

                'Change our save button to update To allow us to overwrite this item later
                cmdBNSave.Text = "Update"

                'Show our delete button
                cmdBNDelete.Visible = True
            End If
        Else
            Dim UpdateNode As New TreeNode
            ' In update mode the node is found by the description currently in the box.
            UpdateNode = FindToolNodeFromName(txtBNDescription.Text, CurrentToolBox, CurrentToolSet)

            'Update our treeview node
            UpdateNode.Name = txtBNDescription.Text
            ' The serialised tool record is kept in the node's Tag. An update replaces the whole
            ' record, and the node's Text is not changed here.
            UpdateNode.Tag = FormatListToString(ToolStringList, STRINGTYPE.Tool, CurrentToolBox, CurrentToolSet)
        End If

        'Inform our user that the tool has been updated successfully
        MsgBox("You tool has been added/updated successfully!", MsgBoxStyle.Information, "Successful")
    End Sub

    Private Sub cmdBowlSave_Click(sender As Object, e As EventArgs) Handles cmdBowlSave.Click

        'Don't let us add tools to the SELRODEX TurboCut toolbox unless we're in Vendor mode
        If CurrentToolBox = "SELRODEX TurboCut" And VendorMode = False Then
            MsgBox("Custom Tools cannot be added as this Toolbox is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot add Tool Toolbox")
            Exit Sub
        End If

        'Create a list to hold our tool data in before we add to our treeview
        Dim ToolStringList = New List(Of String)
        ToolStringList.Add("BO")
        ToolStringList.Add(txtBowlDescription.Text)
        ToolStringList.Add(numBowlTool.Value.ToString)
        ToolStringList.Add(txtBowlURL.Text)
        ToolStringList.Add(cmbBowlUnits.SelectedIndex.ToString)
        ToolStringList.Add(cmbBowlRate.SelectedIndex.ToString)
        ToolStringList.Add(numBowlDiam.Value.ToString)
        ToolStringList.Add(numBowlStepDown.Value.ToString)
        ToolStringList.Add(numBowlStepOver.Value.ToString)
        ToolStringList.Add(numBowlFeed.Value.ToString)
        ToolStringList.Add(numBowlPlunge.Value.ToString)
        ToolStringList.Add(numBowlRPM.Value.ToString)
        ToolStringList.Add(txtBowlNotes.Text)
        ' Bowl tools add one extra field after the notes, the radius, making fourteen fields in
        ' all.
        ToolStringList.Add(numBowlRadius.Value.ToString)

        'Add our tool to the selected toolset
        If cmdBowlSave.Text = "Save" Then

            'If cmdSave.text=Save, we want to check for errors in our input data before adding our toolset as 
            'cmdSave.Text will be changed to update after a successful save.

            'Check if newly added Toolset can actually be added before adding anything and display an error if no name is specified
            If txtBowlDescription.Text = "" Then
                MsgBox("You must enter a value for the description of your tool. Please enter a description and try again.", MsgBoxStyle.Exclamation, "No Tool description")
                Exit Sub
            ElseIf IsToolInToolSet(txtBowlDescription.Text, CurrentToolSet, CurrentToolBox) = True Then
                MsgBox("A Tool with this name already exists in this Toolbox, please rename your Tool and try again.", MsgBoxStyle.Exclamation, "Tool already exists")
                Exit Sub
            Else
                'Add our tool to the currently selected toolset
                AddNewTool(txtBowlDescription.Text, CurrentToolsetToolbox, CurrentToolSet, NewEndmillType, ToolStringList)

                'Change our save button to update To allow us to overwrite this item later
                cmdBowlSave.Text = "Update"

                'Show our delete button
                cmdBowlDelete.Visible = True
            End If
        Else
            Dim UpdateNode As New TreeNode
            UpdateNode = FindToolNodeFromName(txtBowlDescription.Text, CurrentToolBox, CurrentToolSet)

            'Update our treeview node
            UpdateNode.Name = txtBowlDescription.Text
            UpdateNode.Tag = FormatListToString(ToolStringList, STRINGTYPE.Tool, CurrentToolBox, CurrentToolSet)
        End If
    End Sub


    Private Sub cmdVCSave_Click(sender As Object, e As EventArgs) Handles cmdVCSave.Click

        'Don't let us add tools to the SELRODEX TurboCut toolbox unless we're in Vendor mode
        If CurrentToolBox = "SELRODEX TurboCut" And VendorMode = False Then
            MsgBox("Custom Tools cannot be added as this Toolbox is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot add Tool Toolbox")
            Exit Sub
        End If

        'Create a list to hold our tool data in before we add to our treeview
        Dim ToolStringList = New List(Of String)
        ToolStringList.Add("VC")
        ToolStringList.Add(txtVCDescription.Text)
        ToolStringList.Add(numVCTool.Value.ToString)
        ToolStringList.Add(txtVCURL.Text)
        ToolStringList.Add(cmbVCUnits.SelectedIndex.ToString)
        ToolStringList.Add(cmbVCRate.SelectedIndex.ToString)
        ToolStringList.Add(numVCDiam.Value.ToString)
        ToolStringList.Add(numVCStepDown.Value.ToString)
        ToolStringList.Add(numVCStepOver.Value.ToString)
        ToolStringList.Add(numVCFeed.Value.ToString)
        ToolStringList.Add(numVCPlunge.Value.ToString)
        ToolStringList.Add(numVCRPM.Value.ToString)
        ToolStringList.Add(txtVCNotes.Text)
        ' V-carve tools add the angle and then the height after the notes, making fifteen fields
        ' in all.
        ToolStringList.Add(numVCAngle.Value.ToString)
        ToolStringList.Add(numVCHeight.Value.ToString)

        'Add our tool to the selected toolset
        If cmdVCSave.Text = "Save" Then

            'If cmdSave.text=Save, we want to check for errors in our input data before adding our toolset as 
            'cmdSave.Text will be changed to update after a successful save.

            'Don't let us add tools to the SELRODEX TurboCut toolbox unless we're in Vendor mode
            If CurrentToolBox = "SELRODEX TurboCut" And VendorMode = False Then
                MsgBox("Custom Tools cannot be added as this Toolbox is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot add Tool Toolbox")
                Exit Sub

                'Check if newly added Toolset can actually be added before adding anything and display an error if no name is specified
            ElseIf txtVCDescription.Text = "" Then
                MsgBox("You must enter a value for the description of your tool. Please enter a description and try again.", MsgBoxStyle.Exclamation, "No Tool description")
                Exit Sub
            ElseIf IsToolInToolSet(txtVCDescription.Text, CurrentToolSet, CurrentToolBox) = True Then
                MsgBox("A Tool with this name already exists in this Toolbox, please rename your Tool and try again.", MsgBoxStyle.Exclamation, "Tool already exists")
                Exit Sub
            Else
                'Add our tool to the currently selected toolset
                AddNewTool(txtVCDescription.Text, CurrentToolsetToolbox, CurrentToolSet, NewEndmillType, ToolStringList)

                'Change our save button to update To allow us to overwrite this item later
                cmdVCSave.Text = "Update"

                'Show our delete button
                cmdVCDelete.Visible = True
            End If
        Else
            Dim UpdateNode As New TreeNode
            UpdateNode = FindToolNodeFromName(txtVCDescription.Text, CurrentToolBox, CurrentToolSet)

            'Update our treeview node
            UpdateNode.Name = txtVCDescription.Text
            UpdateNode.Tag = FormatListToString(ToolStringList, STRINGTYPE.Tool, CurrentToolBox, CurrentToolSet)
        End If

        'Inform our user that the tool has been updated successfully
        MsgBox("You tool has been added/updated successfully!", MsgBoxStyle.Information, "Successful")
    End Sub

    Private Sub cmdTBNSave_Click(sender As Object, e As EventArgs) Handles cmdTBNSave.Click

        'Don't let us add tools to the SELRODEX TurboCut toolbox unless we're in Vendor mode
        If CurrentToolBox = "SELRODEX TurboCut" And VendorMode = False Then
            MsgBox("Custom Tools cannot be added as this Toolbox is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot add Tool Toolbox")
            Exit Sub
        End If

        'Create a list to hold our tool data in before we add to our treeview
        Dim ToolStringList = New List(Of String)
        ToolStringList.Add("TBN")
        ToolStringList.Add(txtTBNDescription.Text)
        ToolStringList.Add(numTBNTool.Value.ToString)
        ToolStringList.Add(txtTBNURL.Text)
        ToolStringList.Add(cmbTBNUnits.SelectedIndex.ToString)
        ToolStringList.Add(cmbTBNRate.SelectedIndex.ToString)
        ToolStringList.Add(numTBNDiam.Value.ToString)
        ToolStringList.Add(numTBNStepDown.Value.ToString)
        ToolStringList.Add(numTBNStepOver.Value.ToString)
        ToolStringList.Add(numTBNFeed.Value.ToString)
        ToolStringList.Add(numTBNPlunge.Value.ToString)
        ToolStringList.Add(numTBNRPM.Value.ToString)
        ToolStringList.Add(txtTBNNotes.Text)
        ' This shape adds the angle, the radius and the cut length after the notes, in that order,
        ' making sixteen fields in all.
        ToolStringList.Add(numTBNAngle.Value.ToString)
        ToolStringList.Add(numTBNRadius.Value.ToString)
        ToolStringList.Add(numTBNCutLength.Value.ToString)

        'Add our tool to the selected toolset
        If cmdTBNSave.Text = "Save" Then

            'If cmdSave.text=Save, we want to check for errors in our input data before adding our toolset as 
            'cmdSave.Text will be changed to update after a successful save.

            'Don't let us add tools to the SELRODEX TurboCut toolbox unless we're in Vendor mode
            If CurrentToolBox = "SELRODEX TurboCut" And VendorMode = False Then
                MsgBox("Custom Tools cannot be added as this Toolbox is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot add Tool Toolbox")
                Exit Sub

                'Check if newly added Toolset can actually be added before adding anything and display an error if no name is specified
            ElseIf txtTBNDescription.Text = "" Then
                MsgBox("You must enter a value for the description of your tool. Please enter a description and try again.", MsgBoxStyle.Exclamation, "No Tool description")
                Exit Sub
            ElseIf IsToolInToolSet(txtTBNDescription.Text, CurrentToolSet, CurrentToolBox) = True Then
                MsgBox("A Tool with this name already exists in this Toolbox, please rename your Tool and try again.", MsgBoxStyle.Exclamation, "Tool already exists")
                Exit Sub
            Else
                'Add our tool to the currently selected toolset
                AddNewTool(txtTBNDescription.Text, CurrentToolsetToolbox, CurrentToolSet, NewEndmillType, ToolStringList)

                'Change our save button to update To allow us to overwrite this item later
                cmdTBNSave.Text = "Update"

                'Show our delete button
                cmdTBNDelete.Visible = True
            End If
        Else
            Dim UpdateNode As New TreeNode
            UpdateNode = FindToolNodeFromName(txtTBNDescription.Text, CurrentToolBox, CurrentToolSet)

            'Update our treeview node
            UpdateNode.Name = txtTBNDescription.Text
            UpdateNode.Tag = FormatListToString(ToolStringList, STRINGTYPE.Tool, CurrentToolBox, CurrentToolSet)
        End If

        'Inform our user that the tool has been updated successfully
        MsgBox("You tool has been added/updated successfully!", MsgBoxStyle.Information, "Successful")
    End Sub


    Private Sub cmdVESave_Click(sender As Object, e As EventArgs) Handles cmdVESave.Click

        'Don't let us add tools to the SELRODEX TurboCut toolbox unless we're in Vendor mode
        If CurrentToolBox = "SELRODEX TurboCut" And VendorMode = False Then
            MsgBox("Custom Tools cannot be added as this Toolbox is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot add Tool Toolbox")
            Exit Sub
        End If
        'Create a list to hold our tool data in before we add to our treeview
        Dim ToolStringList = New List(Of String)
        ToolStringList.Add("VE")
        ToolStringList.Add(txtVEDescription.Text)
        ToolStringList.Add(numVETool.Value.ToString)
        ToolStringList.Add(txtVEURL.Text)
        ToolStringList.Add(cmbVEUnits.SelectedIndex.ToString)
        ToolStringList.Add(cmbVERate.SelectedIndex.ToString)
        ToolStringList.Add(numVEDiam.Value.ToString)
        ToolStringList.Add(numVEStepDown.Value.ToString)
        ToolStringList.Add(numVEStepOver.Value.ToString)
        ToolStringList.Add(numVEFeed.Value.ToString)
        ToolStringList.Add(numVEPlunge.Value.ToString)
        ToolStringList.Add(numVERPM.Value.ToString)
        ToolStringList.Add(txtVENotes.Text)
        ' This shape adds the angle, the width and the height after the notes, in that order,
        ' making sixteen fields in all.
        ToolStringList.Add(numVEAngle.Value.ToString)
        ToolStringList.Add(numVEWidth.Value.ToString)
        ToolStringList.Add(numVEHeight.Value.ToString)

        'Add our tool to the selected toolset
        If cmdVESave.Text = "Save" Then

            'If cmdSave.text=Save, we want to check for errors in our input data before adding our toolset as 
            'cmdSave.Text will be changed to update after a successful save.

            'Don't let us add tools to the SELRODEX TurboCut toolbox unless we're in Vendor mode
            If CurrentToolBox = "SELRODEX TurboCut" And VendorMode = False Then
                MsgBox("Custom Tools cannot be added as this Toolbox is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot add Tool Toolbox")
                Exit Sub

                'Check if newly added Toolset can actually be added before adding anything and display an error if no name is specified
            ElseIf txtVEDescription.Text = "" Then
                MsgBox("You must enter a value for the description of your tool. Please enter a description and try again.", MsgBoxStyle.Exclamation, "No Tool description")
                Exit Sub
            ElseIf IsToolInToolSet(txtVEDescription.Text, CurrentToolSet, CurrentToolBox) = True Then
                MsgBox("A Tool with this name already exists in this Toolbox, please rename your Tool and try again.", MsgBoxStyle.Exclamation, "Tool already exists")
                Exit Sub
            Else
                'Add our tool to the currently selected toolset
                AddNewTool(txtVEDescription.Text, CurrentToolsetToolbox, CurrentToolSet, NewEndmillType, ToolStringList)

                'Change our save button to update To allow us to overwrite this item later
                cmdVESave.Text = "Update"

                'Show our delete button
                cmdVEDelete.Visible = True
            End If
        Else
            Dim UpdateNode As New TreeNode
            UpdateNode = FindToolNodeFromName(txtVEDescription.Text, CurrentToolBox, CurrentToolSet)

            'Update our treeview node
            UpdateNode.Name = txtVEDescription.Text
            UpdateNode.Tag = FormatListToString(ToolStringList, STRINGTYPE.Tool, CurrentToolBox, CurrentToolSet)
        End If

        'Inform our user that the tool has been updated successfully
        MsgBox("You tool has been added/updated successfully!", MsgBoxStyle.Information, "Successful")
    End Sub

    Private Sub cmdCoveSave_Click(sender As Object, e As EventArgs) Handles cmdCoveSave.Click

        'Don't let us add tools to the SELRODEX TurboCut toolbox unless we're in Vendor mode
        If CurrentToolBox = "SELRODEX TurboCut" And VendorMode = False Then
            MsgBox("Custom Tools cannot be added as this Toolbox is part of a registered Tool vendor auto-update process.", MsgBoxStyle.Exclamation, "Cannot add Tool Toolbox")
            Exit Sub
        End If

        'Create a list to hold our tool data in before we add to our treeview
        Dim ToolStringList = New List(Of String)
        ToolStringList.Add("CO")
        ToolStringList.Add(txtCoveDescription.Text)
        ToolStringList.Add(numCoveTool.Value.ToString)
        ToolStringList.Add(txtCoveURL.Text)
        ToolStringList.Add(cmbCoveUnits.SelectedIndex.ToString)
        ToolStringList.Add(cmbCoveRate.SelectedIndex.ToString)
        ToolStringList.Add(numCoveDiam.Value.ToString)
        ToolStringList.Add(numCoveStepDown.Value.ToString)
        ToolStringList.Add(numCoveStepOver.Value.ToString)
        ToolStringList.Add(numCoveFeed.Value.ToString)
        ToolStringList.Add(numCovePlunge.Value.ToString)
        ToolStringList.Add(numCoveRPM.Value.ToString)
        ToolStringList.Add(txtCoveNotes.Text)
        ' Cove tools add the numCoveRadius value after the notes, making fourteen fields in all.
        ToolStringList.Add(numCoveRadius.Value.ToString)

        'Add our tool to the selected toolset
        If cmdCoveSave.Text = "Save" Then

            'If cmdSave.text=Save, we want to check for errors in our input data before adding our toolset as 
            'cmdSave.Text will be changed to update after a successful save.

            'Check if newly added Toolset can actually be added before adding anything and display an error if no name is specified
            If txtCoveDescription.Text = "" Then
                MsgBox("You must enter a value for the description of your tool. Please enter a description and try again.", MsgBoxStyle.Exclamation, "No Tool description")
                Exit Sub
            ElseIf IsToolInToolSet(txtCoveDescription.Text, CurrentToolSet, CurrentToolBox) = True Then
                MsgBox("A Tool with this name already exists in this Toolbox, please rename your Tool and try again.", MsgBoxStyle.Exclamation, "Tool already exists")
                Exit Sub
            Else
                'Add our tool to the currently selected toolset
                AddNewTool(txtCoveDescription.Text, CurrentToolsetToolbox, CurrentToolSet, NewEndmillType, ToolStringList)

                'Change our save button to update To allow us to overwrite this item later
                cmdCoveSave.Text = "Update"

                'Show our delete button
                cmdCoveDelete.Visible = True
            End If
        Else
            Dim UpdateNode As New TreeNode
            UpdateNode = FindToolNodeFromName(txtCoveDescription.Text, CurrentToolBox, CurrentToolSet)

            'Update our treeview node
            UpdateNode.Name = txtCoveDescription.Text
            UpdateNode.Tag = FormatListToString(ToolStringList, STRINGTYPE.Tool, CurrentToolBox, CurrentToolSet)
        End If

        'Inform our user that the tool has been updated successfully
        MsgBox("You tool has been added/updated successfully!", MsgBoxStyle.Information, "Successful")
    End Sub

    Private Sub cmdToolboxURL_Click(sender As Object, e As EventArgs) Handles cmdToolboxURL.Click
        Process.Start("https://" & txtToolboxURL.Text.Replace("https://", "").Replace("http://", ""))
    End Sub

    Private Sub cmdToolSetURL_Click(sender As Object, e As EventArgs) Handles cmdToolSetURL.Click
        Process.Start("https://" & txtToolsetURL.Text.Replace("https://", "").Replace("http://", ""))
    End Sub

    Private Sub cmdFlatURL_Click(sender As Object, e As EventArgs) Handles cmdFlatURL.Click
        Process.Start("https://" & txtFlatURL.Text.Replace("https://", "").Replace("http://", ""))
    End Sub

    Private Sub cmdBNURL_Click(sender As Object, e As EventArgs) Handles cmdBNURL.Click
        Process.Start("https://" & txtBNURL.Text.Replace("https://", "").Replace("http://", ""))
    End Sub

    Private Sub cmdBowlURL_Click(sender As Object, e As EventArgs) Handles cmdBowlURL.Click
        Process.Start("https://" & txtBowlURL.Text.Replace("https://", "").Replace("http://", ""))
    End Sub

    Private Sub cmdVCURL_Click(sender As Object, e As EventArgs) Handles cmdVCURL.Click
        Process.Start("https://" & txtVCURL.Text.Replace("https://", "").Replace("http://", ""))
    End Sub

    Private Sub cmdTBNURL_Click(sender As Object, e As EventArgs) Handles cmdTBNURL.Click
        Process.Start("https://" & txtTBNURL.Text.Replace("https://", "").Replace("http://", ""))
    End Sub

    Private Sub cmdVEURL_Click(sender As Object, e As EventArgs) Handles cmdVEURL.Click
        Process.Start("https://" & txtVEURL.Text.Replace("https://", "").Replace("http://", ""))
    End Sub

    Private Sub cmdCoveURL_Click(sender As Object, e As EventArgs) Handles cmdCoveURL.Click
        Process.Start("https://" & txtCoveURL.Text.Replace("https://", "").Replace("http://", ""))
    End Sub

    Private Sub cmdExportToolbox_Click(sender As Object, e As EventArgs) Handles cmdExportToolbox.Click

        'Write our toolbox & toolset data to file
        ExportToolbox(CurrentToolBox, False)
    End Sub

    Private Sub ExportToolbox(ToolBoxName As String, isSELRODEXLibrary As Boolean)
        Dim ExportDialog As New SaveFileDialog

        'Get list of toolbox data
        Dim ToolBoxData = CompileToolboxToString(False, ToolBoxName)

        'If we're not compiling the SELRODEX library file, prompt user for where to save our file
        If isSELRODEXLibrary = False Then
            'Set a default filename for our data file
            ExportDialog.FileName = CurrentToolBox & ".tbdat"

            'Send our user straight to the save box for convenience
            ExportDialog.Filter = "SELRODEX Tool Data file|*.tbdat|All files (*.*)|*.*"
            ExportDialog.AddExtension = True

            'Set a title and open the file dialog
            ExportDialog.Title = "Export Toolbox data file"
            'Save our file
            Dim DialogAnswer = ExportDialog.ShowDialog()
            'Only write the file if we've selected a file!
            If DialogAnswer = DialogResult.OK AndAlso ExportDialog.FileName <> "" Then System.IO.File.WriteAllText(ExportDialog.FileName, ToolBoxData)
        Else
            'Write our file without bothering to open a file picker
            System.IO.File.WriteAllText(ExportDialog.FileName, ToolBoxData)
        End If
    End Sub

    Private Sub cmdImportToolbox_Click(sender As Object, e As EventArgs) Handles cmdImportToolbox.Click
        Dim ImportDialog As New OpenFileDialog

        'Send our user straight to the open box for convenience
        ImportDialog.Filter = "SELRODEX Tool Data file|*.tbdat|All files (*.*)|*.*"
        ' AddExtension lets the dialog append an extension when the user types a name without one.
        ImportDialog.AddExtension = True

        'Set a title and open the file dialog
        ImportDialog.Title = "Load Toolbox data file"
        ' The dialog result is not checked. On a freshly created dialog, Cancel leaves FileName
        ' empty, so the test on the next line is what stops a load after Cancel.
        ImportDialog.ShowDialog()

        'Now we have what we need to load, call the load toolbox function
        If ImportDialog.FileName <> "" Then LoadToolboxToTreeview(ImportDialog.FileName, False)
    End Sub

    Private Sub txtToolboxName_KeyDown(sender As Object, e As KeyEventArgs) Handles txtToolboxName.KeyDown
        'Listen for our special case keystrokes
        If e.KeyCode = Keys.Return Then

            ' The text is compared exactly and case-sensitively, and only when Return is pressed
            ' in the toolbox name box. VendorMode lifts the built-in toolbox checks in the delete
            ' and save handlers for the rest of this form's life.
            If txtToolboxName.Text = "[VENDORBYPASS]" Then
                'This is completely unsupported, so let's nudge access into vendor access mode
                VendorMode = True
                MsgBox("Vendor mode activated. You can now manipulate vendor toolboxes completely.")
                ' In vendor mode the raw node delete button is shown and tool selection is hidden,
                ' so the form cannot both edit vendor data and hand a tool back to its caller.
                cmdDeleteNode.Visible = True
                cmdSelectTool.Visible = False
            End If
        End If

    End Sub

    Private Sub txtToolboxName_TextChanged(sender As Object, e As EventArgs) Handles txtToolboxName.TextChanged

    End Sub

    Private Sub cmdDeleteNode_Click(sender As Object, e As EventArgs) Handles cmdDeleteNode.Click
        If tvTools.SelectedNode IsNot Nothing AndAlso MsgBox("WARNING! This action cannot be undone and will immediately affect output of libraries permanantly." & vbNewLine & vbNewLine & "Are you sure you want to do this?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Delete Node") = MsgBoxResult.Yes Then
            ' This removes whatever node is selected, at any level of the tree, with no built-in
            ' toolbox check. With no node selected the handler does nothing.
            tvTools.SelectedNode.Remove()
        End If

    End Sub

    ''' <summary>
    ''' IsCancel and ToolData are set before Close, so both hold the chosen tool by the time the
    ''' form has closed.
    ''' </summary>
    Private Sub cmdSelectTool_Click(sender As Object, e As EventArgs) Handles cmdSelectTool.Click
        IsCancel = False
        ' CreateToolData is called while the form is still open, so it can still read the form's
        ' controls.
        ToolData = CreateToolData()
        Me.Close()
    End Sub
End Class
