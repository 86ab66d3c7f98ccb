' The dialog keeps its library beside its own assembly, so the tests share those files and run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives frmToolLibrary through its own controls. A timer answers the dialog's message boxes (with the queued
' answers, else OK) and its file dialogs (with the queued paths), and records the captions shown.
Public Class ToolLibraryTests
    Implements IDisposable

    Private Const Vendor As String = "SELRODEX TurboCut"
    Private ReadOnly AppPath As String = Path.GetDirectoryName(GetType(frmToolLibrary).Assembly.Location)
    Private ReadOnly Temp As String = Path.Combine(Path.GetTempPath(), "beldevo-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Answers As New Queue(Of DialogResult)
    Private ReadOnly Files As New Queue(Of String)
    Private ReadOnly Captions As New List(Of String)
    Private Clock As Timer

    Public Sub New()
        ClearLibrary()
        Directory.CreateDirectory(Temp)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each frm In Application.OpenForms.Cast(Of Form)().ToList()
            frm.Close()
        Next
        If Clock IsNot Nothing Then Clock.Dispose()
        ClearLibrary()
        Directory.Delete(Temp, True)
    End Sub

    ' The paths are built as the dialog builds them.
    Private Sub ClearLibrary()
        For Each name In {"\Tools.tdat", "\" & Vendor & ".tdat", "\C3DTL.tuf"}
            File.Delete(AppPath & name)
        Next
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each frm In Application.OpenForms.Cast(Of Form)().ToList()
            If frm.GetType().Name = "MessageBoxForm" Then
                Captions.Add(frm.Text)
                frm.DialogResult = If(Answers.Count > 0, Answers.Dequeue(), DialogResult.OK)
            ElseIf frm.Modal AndAlso TypeOf frm IsNot frmToolLibrary AndAlso Files.Count > 0 Then
                ' Mono's file dialog: type the path into its file name box and press Save or Open.
                Dim ctls = frm.Controls.Cast(Of Control)()
                ctls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = Files.Dequeue()
                ctls.OfType(Of Button)().First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
            End If
        Next
    End Sub

    Private Function Open(Optional showSelect As Boolean = False) As frmToolLibrary
        If Clock Is Nothing Then
            Clock = New Timer With {.Interval = 50}
            AddHandler Clock.Tick, AddressOf Answer
            Clock.Start()
        End If
        Dim f As New frmToolLibrary With {.ShowSelect = showSelect}
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ' Clicks a node in the tree, even the one already selected.
    Private Shared Sub Pick(f As frmToolLibrary, node As TreeNode)
        f.tvTools.SelectedNode = Nothing
        f.tvTools.SelectedNode = node
    End Sub

    ' Raises a control's event as the user would; a PictureBox or a key press has no PerformClick.
    Private Shared Sub Raise(ctl As Control, method As String, arg As EventArgs)
        GetType(Control).GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ctl, {arg})
    End Sub

    Private Shared Function NewToolbox(f As frmToolLibrary, name As String) As TreeNode
        f.cmdNewToolBox.PerformClick()
        f.txtToolboxName.Text = name
        f.cmdToolbox.PerformClick()
        Return f.tvTools.SelectedNode
    End Function

    Private Shared Function NewToolset(f As frmToolLibrary, box As TreeNode, name As String) As TreeNode
        Pick(f, box)
        f.cmdNewToolset.PerformClick()
        f.txtToolSetName.Text = name
        f.cmdToolSet.PerformClick()
        Return f.tvTools.SelectedNode
    End Function

    ' Each kind's page controls, in the chooser's order F, B, BO, VC, TBN, VE, CO.
    Private Shared Function Kinds(f As frmToolLibrary) As (Icon As PictureBox, Desc As TextBox, Diam As NumericUpDown, Save As Button, Delete As Button)()
        Return {(f.ToolTypeIcon1, f.txtFlatDescription, f.numFlatDiam, f.cmdFlatSave, f.cmdFlatDelete),
                (f.ToolTypeIcon2, f.txtBNDescription, f.numBNDiam, f.cmdBNSave, f.cmdBNDelete),
                (f.ToolTypeIcon3, f.txtBowlDescription, f.numBowlDiam, f.cmdBowlSave, f.cmdBowlDelete),
                (f.ToolTypeIcon4, f.txtVCDescription, f.numVCDiam, f.cmdVCSave, f.cmdVCDelete),
                (f.ToolTypeIcon5, f.txtTBNDescription, f.numTBNDiam, f.cmdTBNSave, f.cmdTBNDelete),
                (f.ToolTypeIcon6, f.txtVEDescription, f.numVEDiam, f.cmdVESave, f.cmdVEDelete),
                (f.ToolTypeIcon7, f.txtCoveDescription, f.numCoveDiam, f.cmdCoveSave, f.cmdCoveDelete)}
    End Function

    ' Adds a tool of kind k to the toolset: Add Tool, the kind's icon on the chooser, Create Tool, then Save.
    Private Shared Function NewTool(f As frmToolLibrary, toolset As TreeNode, k As Integer, name As String) As TreeNode
        Pick(f, toolset)
        f.cmdAddTool.PerformClick()
        Dim kind = Kinds(f)(k)
        Raise(kind.Icon, "OnClick", EventArgs.Empty)
        f.cmdNewTool.PerformClick()
        kind.Desc.Text = name
        kind.Diam.Value = 6.35D
        kind.Save.PerformClick()
        Return f.tvTools.SelectedNode
    End Function

    Private Shared Function Dump(nodes As TreeNodeCollection) As String
        Return String.Join(";", nodes.Cast(Of TreeNode)().Select(Function(n) n.Text & "|" & n.Tag & "|" & n.ImageIndex & "(" & Dump(n.Nodes) & ")"))
    End Function

    Private Shared Function Names(nodes As TreeNodeCollection) As String()
        Return nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
    End Function

    <Fact>
    Public Sub ToolboxIsCreatedUpdatedAndDeleted()
        Dim f = Open()
        Dim box = NewToolbox(f, "Shop")
        f.txtToolboxVendor.Text = "Acme"
        f.cmdToolbox.PerformClick()
        NewToolbox(f, "Spare")
        Pick(f, box)
        Assert.Equal("Acme", f.txtToolboxVendor.Text)
        Answers.Enqueue(DialogResult.No)
        f.cmdDeleteToolbox.PerformClick()
        Assert.Equal({"Shop", "Spare"}, Names(f.tvTools.Nodes))
        Answers.Enqueue(DialogResult.Yes)
        f.cmdDeleteToolbox.PerformClick()
        Assert.Equal({"Spare"}, Names(f.tvTools.Nodes))
        Assert.Equal({"Update Toolbox", "Delete Toolbox", "Delete Toolbox"}, Captions)
    End Sub

    <Fact>
    Public Sub ToolsetIsCreatedUpdatedAndDeleted()
        Dim f = Open()
        Dim box = NewToolbox(f, "Shop")
        Dim ts = NewToolset(f, box, "Roughing")
        Assert.Same(box, ts.Parent)
        f.txtToolsetURL.Text = "example.com/roughing"
        f.cmdToolSet.PerformClick()
        Pick(f, ts)
        Assert.Equal("example.com/roughing", f.txtToolsetURL.Text)
        ' The updated toolset still takes new tools and can still be found to delete.
        Assert.Same(ts, NewTool(f, ts, 0, "End mill").Parent)
        Pick(f, ts)
        Answers.Enqueue(DialogResult.Yes)
        f.cmdDeleteToolset.PerformClick()
        Assert.Equal(0, box.Nodes.Count)
    End Sub

    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(3)>
    <InlineData(4)>
    <InlineData(5)>
    <InlineData(6)>
    Public Sub ToolOfEachKindIsCreatedUpdatedAndDeleted(k As Integer)
        Dim f = Open()
        Dim tool = NewTool(f, NewToolset(f, NewToolbox(f, "Shop"), "Set"), k, "Cutter")
        Assert.Equal({"Cutter"}, Names(f.tvTools.Nodes(0).Nodes(0).Nodes))
        Assert.Equal(2, tool.ImageIndex)
        f.Close()

        ' In a new dialog: select the tool, change its diameter, update, and select it again.
        Dim g = Open()
        Dim ts = g.tvTools.Nodes(0).Nodes(0)
        Pick(g, ts.Nodes(0))
        Assert.Equal(3 + k, g.tcMain.SelectedIndex)
        Dim kind = Kinds(g)(k)
        Assert.Equal(6.35D, kind.Diam.Value)
        kind.Diam.Value = 3.175D
        kind.Save.PerformClick()
        Pick(g, ts.Nodes(0))
        Assert.Equal(3 + k, g.tcMain.SelectedIndex)
        Assert.Equal(3.175D, kind.Diam.Value)
        Answers.Enqueue(DialogResult.Yes)
        kind.Delete.PerformClick()
        Assert.Equal(0, ts.Nodes.Count)
    End Sub

    <Fact>
    Public Sub LibraryIsSavedOnCloseAndLoadedBackAsTheSameTree()
        Dim f = Open()
        Dim box = NewToolbox(f, "Shop")
        NewTool(f, NewToolset(f, box, "Roughing"), 1, "Ball 6")
        NewTool(f, NewToolset(f, box, "Finishing"), 4, "Taper")
        f.cmdNewToolBox.PerformClick()
        f.txtToolboxName.Text = "Spare"
        f.txtToolboxNotes.Text = "two" & vbCrLf & "lines" & ChrW(26)
        f.cmdToolbox.PerformClick()
        Dim before = Dump(f.tvTools.Nodes)
        f.Close()

        ' One record per toolbox, each ended by Chr(27); a line break is kept as Chr(21), separators typed in are dropped.
        Dim saved = File.ReadAllText(AppPath & "\Tools.tdat")
        Assert.Equal(2, saved.Count(Function(c) c = ChrW(27)))
        Assert.Contains("two" & ChrW(21) & "lines" & ChrW(22), saved)
        Assert.Equal(before, Dump(Open().tvTools.Nodes))
    End Sub

    <Fact>
    Public Sub ToolboxIsExportedAndImported()
        Dim f = Open()
        Dim box = NewToolbox(f, "Shop")
        NewTool(f, NewToolset(f, box, "Set"), 3, "V 60")
        Dim before = Dump(f.tvTools.Nodes)
        Dim exported = Path.Combine(Temp, "shop.tbdat")
        Pick(f, box)
        Files.Enqueue(exported)
        f.cmdExportToolbox.PerformClick()
        Answers.Enqueue(DialogResult.Yes)
        f.cmdDeleteToolbox.PerformClick()
        Assert.Equal(0, f.tvTools.Nodes.Count)

        Files.Enqueue(exported)
        f.cmdImportToolbox.PerformClick()
        Assert.Equal(before, Dump(f.tvTools.Nodes))
        ' A toolbox of the same name is only replaced when the user agrees.
        Files.Enqueue(exported)
        Answers.Enqueue(DialogResult.No)
        f.cmdImportToolbox.PerformClick()
        Assert.Equal(before, Dump(f.tvTools.Nodes))
        Assert.Equal({"Imported successfully!", "Toolbox already exists"}, Captions.Skip(Captions.Count - 2))
    End Sub

    <Fact>
    Public Sub SelectedToolIsHandedToTheCaller()
        Dim f = Open(showSelect:=True)
        NewTool(f, NewToolset(f, NewToolbox(f, "Shop"), "Set"), 1, "Ball 6")
        f.cmdSelectTool.PerformClick()
        Assert.False(f.Visible)
        Assert.False(f.IsCancel)
        Dim row = f.ToolData.Rows(0)
        Assert.Equal({"Shop", "Set", "B", "Ball 6"}, {row("toolbox"), row("toolset"), row("tooltype"), row("toolname")})
        Assert.Equal(6.35D, CDec(row("diameter")))

        Dim g = Open(showSelect:=True)
        g.cmdClose.PerformClick()
        Assert.True(g.IsCancel)
        Assert.Null(g.ToolData)
    End Sub

    <Fact>
    Public Sub EmptyAndDuplicateNamesAreRefused()
        Dim f = Open()
        NewToolbox(f, "")
        Dim box = NewToolbox(f, "Shop")
        NewToolbox(f, "Shop")
        NewToolset(f, box, "")
        Dim ts = NewToolset(f, box, "Set")
        NewToolset(f, box, "Set")
        NewTool(f, ts, 2, "")
        NewTool(f, ts, 2, "Bowl")
        NewTool(f, ts, 2, "Bowl")
        Assert.Equal({"Shop"}, Names(f.tvTools.Nodes))
        Assert.Equal({"Set"}, Names(box.Nodes))
        Assert.Equal({"Bowl"}, Names(ts.Nodes))
        Assert.Equal({"Toolbox name needed", "Toolbox already exists", "Toolset name needed", "Toolset already exists in box",
                      "No Tool description", "Tool already exists"}, Captions)
    End Sub

    <Fact>
    Public Sub VendorToolboxIsLockedOutsideVendorMode()
        ' Vendor mode, entered through the name box, builds the vendor's toolbox; it is saved to its own file.
        Dim f = Open()
        f.cmdNewToolBox.PerformClick()
        f.txtToolboxName.Text = "[VENDORBYPASS]"
        Raise(f.txtToolboxName, "OnKeyDown", New KeyEventArgs(Keys.Return))
        NewTool(f, NewToolset(f, NewToolbox(f, Vendor), "Set"), 0, "Flat 6")
        f.Close()
        Assert.DoesNotContain(Vendor, File.ReadAllText(AppPath & "\Tools.tdat"))
        Captions.Clear()

        Dim g = Open()
        Dim box = g.tvTools.Nodes(0)
        Pick(g, box)
        Assert.False(g.txtToolboxVendor.Enabled)
        g.cmdToolbox.PerformClick()
        g.cmdNewToolset.PerformClick()
        g.cmdDeleteToolbox.PerformClick()
        Pick(g, box.Nodes(0))
        g.cmdToolSet.PerformClick()
        g.cmdAddTool.PerformClick()
        g.cmdDeleteToolset.PerformClick()
        Pick(g, box.Nodes(0).Nodes(0))
        g.cmdFlatDelete.PerformClick()
        Assert.Equal("Set/Flat 6", box.Nodes(0).Text & "/" & box.Nodes(0).Nodes(0).Text)
        Assert.Equal({"Cannot Update Toolset", "Cannot add new Toolset", "Delete Toolbox", "Cannot delete Toolbox",
                      "Cannot Update Toolset", "Cannot add new Tools", "Delete Toolset", "Cannot delete Toolset",
                      "Delete Tool", "Cannot delete Toolbox"}, Captions)
    End Sub

    <Fact>
    Public Sub VendorUpdateAddsOnlyNewToolsetsAndIsUsedUp()
        ' Single-toolbox files as the dialog writes them: name, tag, then each toolset with its tools.
        Dim S = Function(ts As String, tool As String) ts & ChrW(25) & "1" & ChrW(25) & tool & ChrW(24) & "2" & ChrW(25) & ChrW(26)
        File.WriteAllText(AppPath & "\" & Vendor & ".tdat", Vendor & ChrW(26) & "0" & ChrW(26) & S("Roughing", "R1"))
        File.WriteAllText(AppPath & "\C3DTL.tuf", Vendor & ChrW(26) & "0" & ChrW(26) & S("roughing", "R2") & S("Finishing", "F1"))
        Dim f = Open()
        Assert.Equal({Vendor}, Names(f.tvTools.Nodes))
        Dim box = f.tvTools.Nodes(0)
        Assert.Equal({"Roughing", "Finishing"}, Names(box.Nodes))
        Assert.Equal({"R1"}, Names(box.Nodes(0).Nodes))
        Assert.False(File.Exists(AppPath & "\C3DTL.tuf"))
    End Sub

    <Fact>
    Public Sub FlatToolUpdateKeepsItsKindAndName()
        Dim f = Open()
        Dim tool = NewTool(f, NewToolset(f, NewToolbox(f, "Shop"), "Set"), 0, "End mill")
        Assert.Equal("End mill", GetType(frmToolLibrary).GetMethod("GetNodeName", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {tool.Tag}))
        ' Ball nose clicked on the chooser, then back on the flat tool's page to update it.
        Pick(f, tool)
        Raise(f.ToolTypeIcon2, "OnClick", EventArgs.Empty)
        f.tcMain.SelectedIndex = 3
        f.numFlatStepDown.Value = 2D
        f.cmdFlatSave.PerformClick()
        Pick(f, tool)
        Assert.Equal(3, f.tcMain.SelectedIndex)
        Assert.Equal(2D, f.numFlatStepDown.Value)
    End Sub

    <Fact>
    Public Sub SavingOnCloseKeepsWhatTheFileHeld()
        ' Toolboxes and toolsets that share a name, each with its own tool; then the same with a broken record.
        File.WriteAllText(AppPath & "\" & Vendor & ".tdat", "Broken")
        Dim S = Function(ts As String, tool As String) ts & ChrW(25) & "1" & ChrW(25) & tool & ChrW(24) & "2" & ChrW(25) & ChrW(26)
        Dim data = "Shop" & ChrW(26) & "0" & ChrW(26) & S("Set", "A") & S("Set", "B") & ChrW(27) & "Shop" & ChrW(26) & "0" & ChrW(26) & S("Set", "C") & ChrW(27)
        For Each saved In {data, data & "Broken" & ChrW(27)}
            File.WriteAllText(AppPath & "\Tools.tdat", saved)
            Open().Close()
            Assert.Equal(saved, File.ReadAllText(AppPath & "\Tools.tdat"))
        Next
        Assert.Equal("Broken", File.ReadAllText(AppPath & "\" & Vendor & ".tdat"))
        Assert.Equal({"Error importing Toolbox", "Error importing Toolbox", "Error loading Tool library"}, Captions)
    End Sub

    <Fact>
    Public Sub VendorToolsAreNotChangedOutsideVendorMode()
        Dim f = Open()
        f.cmdNewToolBox.PerformClick()
        f.txtToolboxName.Text = "[VENDORBYPASS]"
        Raise(f.txtToolboxName, "OnKeyDown", New KeyEventArgs(Keys.Return))
        Dim ts = NewToolset(f, NewToolbox(f, Vendor), "Set")
        For Each k In {0, 3, 4}
            NewTool(f, ts, k, "T" & k)
        Next
        ' Delete Node with nothing selected does nothing.
        f.tvTools.SelectedNode = Nothing
        Answers.Enqueue(DialogResult.Yes)
        f.cmdDeleteNode.PerformClick()
        Assert.Equal(3, ts.Nodes.Count)
        f.Close()
        Answers.Clear()

        ' Outside vendor mode: update each built-in tool, and save a new ball nose tool into the built-in toolset.
        Dim before = File.ReadAllText(AppPath & "\" & Vendor & ".tdat")
        Dim g = Open()
        ts = g.tvTools.Nodes(0).Nodes(0)
        Dim pages = {(g.numFlatStepDown, g.cmdFlatSave), (g.numVCStepDown, g.cmdVCSave), (g.numTBNStepDown, g.cmdTBNSave)}
        For i = 0 To 2
            Pick(g, ts.Nodes(i))
            pages(i).Item1.Value = 9D
            pages(i).Item2.PerformClick()
        Next
        Pick(g, ts)
        g.tcMain.SelectedIndex = 4
        g.txtBNDescription.Text = "Mine"
        g.cmdBNSave.PerformClick()
        g.Close()
        Assert.Equal(before, File.ReadAllText(AppPath & "\" & Vendor & ".tdat"))
    End Sub
End Class
