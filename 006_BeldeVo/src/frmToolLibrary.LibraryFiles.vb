' Saves the tool library tree view to text files and loads it back, nesting each level with its
' own separator: Chr(26) for toolbox fields and toolsets, Chr(25) for toolset fields and tools,
' and Chr(24) between a tool's text and tag. Tools.tdat holds every toolbox except "SELRODEX
' TurboCut", each ending in Chr(27), while single-toolbox files (the SELRODEX file and imports)
' have no Chr(27) level. Each node's Tag holds a record built by FormatListToString, and
' GetNodeType reads that record's first field to tell toolboxes, toolsets and tools apart. A
' failed load is recorded in UnloadedFiles, and both SaveFile calls made on closing check that
' list so they do not overwrite that file.
Imports System.IO
Partial Public Class frmToolLibrary
    Inherits System.Windows.Forms.Form
#Region "Variables"
    ' Library files that failed to load; closing does not write the partial tree over them.
    Dim UnloadedFiles As New List(Of String)
#End Region
#Region "Treeview load"
    ''' <summary>
    ''' Looks only at direct children and keeps those whose Tag type field marks them as toolsets,
    ''' in tree order.
    ''' </summary>
    Private Function GetListOfToolsets(ByVal ToolboxNode As TreeNode) As List(Of TreeNode)
        Dim ToolSetList As New List(Of TreeNode)
        For Each tn As TreeNode In ToolboxNode.Nodes
            If GetNodeType(tn) = STRINGTYPE.Toolset Then
                ToolSetList.Add(tn)
            End If
        Next
        Return ToolSetList
    End Function
    ''' <summary>
    ''' Returns the tool-type children of one toolset node, in tree order; children of any other
    ''' type are dropped, so they are never serialized.
    ''' </summary>
    Private Function GetListOfTools(ByVal ToolSetNode As TreeNode) As List(Of TreeNode)
        Dim ToolList As New List(Of TreeNode)
        ' The toolset node itself is given, so toolsets or toolboxes that share a name keep their own tools.
        For Each t As TreeNode In ToolSetNode.Nodes
            If GetNodeType(t) = STRINGTYPE.Tool Then
                ToolList.Add(t)
            End If
        Next
        Return ToolList
    End Function
    ''' <summary>
    ''' Builds the single-toolbox text for the first top-level node whose Text matches ToolBoxName
    ''' exactly, in the same layout LoadToolboxToTreeview parses, and returns "" when no toolbox
    ''' matches.
    ''' </summary>
    Private Function CompileToolboxToString(ByVal SELRODEXLibrary As Boolean, Optional ToolBoxName As String = "") As String
        Dim OutputString As String = ""
        Dim ToolBoxList As New List(Of TreeNode)
        Dim ToolSetList As New List(Of TreeNode)
        Dim ToolList As New List(Of TreeNode)
        'Get all the toolboxes in the current library
        ToolBoxList = GetListofToolboxes()
        For Each tbox In ToolBoxList
            If tbox.Text = ToolBoxName Then
                ' Name and tag each end in Chr(26), so a reader splitting on Chr(26) finds the
                ' name at index 0, the tag at index 1 and toolsets from index 2.
                OutputString += tbox.Text & Chr(26) & tbox.Tag & Chr(26)
                Dim ToolboxEndString As String = ""
                'Now get all the toolsets for each of these toolboxes
                ToolSetList = GetListOfToolsets(tbox)
                For Each ts In ToolSetList
                    'Now get all the tools for each of these toolsets
                    ToolList = GetListOfTools(ts)
                    Dim ItemEndString As String = ""
                    'Now we process each tool and its technology data
                    For Each Tool In ToolList
                        ' Each tool ends in Chr(25), which puts it in the same Chr(25) split as
                        ' its toolset's name and tag.
                        ItemEndString += Tool.Text & Chr(24) & Tool.Tag & Chr(25)
                    Next
                    'Finally we are at the toolset level, so add string results from the tools
                    ToolboxEndString += ts.Text & Chr(25) & ts.Tag & Chr(25) & ItemEndString & Chr(26)
                Next
                OutputString += ToolboxEndString
                ' Returns without Chr(27), which appears only between toolboxes in Tools.tdat.
                Return OutputString
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Serializes every toolbox except "SELRODEX TurboCut" into the Tools.tdat layout that
    ''' LoadDataFileToTreeview parses; SaveFile calls it with False.
    ''' </summary>
    Private Function CompileTreeviewToString(ByVal SELRODEXLibrary As Boolean) As String
        Dim OutputString As String = ""
        Dim CNCLibString As String = ""
        Dim ToolBoxList As New List(Of TreeNode)
        Dim ToolSetList As New List(Of TreeNode)
        Dim ToolList As New List(Of TreeNode)
        'Get all the toolboxes in the current library
        ToolBoxList = GetListofToolboxes()
        For Each tbox In ToolBoxList
            ' The SELRODEX TurboCut toolbox is left out of Tools.tdat because SaveFile(True) writes
            ' it to its own file.
            If tbox.Text <> "SELRODEX TurboCut" Then
                OutputString += tbox.Text & Chr(26) & tbox.Tag & Chr(26)
                Dim ToolboxEndString As String = ""
                'Now get all the toolsets for each of these toolboxes
                ToolSetList = GetListOfToolsets(tbox)
                For Each ts In ToolSetList
                    'Now get all the tools for each of these toolsets
                    ToolList = GetListOfTools(ts)
                    Dim ItemEndString As String = ""
                    'Now we process each tool and its technology data
                    For Each Tool In ToolList
                        ItemEndString += Tool.Text & Chr(24) & Tool.Tag & Chr(25)
                    Next
                    'Finally we are at the toolset level, so add string results from the tools
                    ToolboxEndString += ts.Text & Chr(25) & ts.Tag & Chr(25) & ItemEndString & Chr(26)
                Next
                ' Chr(27) ends each toolbox. For example, toolbox A (tag T) with toolset S (tag U)
                ' holding tool X (tag V) becomes A,26,T,26,S,25,U,25,X,24,V,25,26,27.
                OutputString += ToolboxEndString + Chr(27)
            End If

        Next
        If SELRODEXLibrary Then
            Return CNCLibString
        Else
            Return OutputString
        End If
    End Function
    ''' <summary>
    ''' Builds the tree from a multi-toolbox file such as Tools.tdat. Clearing happens before the
    ''' existence check, so a missing file leaves an empty tree rather than the old one.
    ''' </summary>
    Private Sub LoadDataFileToTreeview(ByVal FilePath As String, ByVal ClearTreeView As Boolean)
        Dim s As String
        Try
            If ClearTreeView Then tvTools.Nodes.Clear()
            If IO.File.Exists(FilePath) = False Then
                Exit Sub
            End If
            Dim MyReader As StreamReader
            MyReader = My.Computer.FileSystem.OpenTextFileReader(FilePath)
            s = MyReader.ReadToEnd
            MyReader.Close()
            If s = "" Then Exit Sub
            ' The trailing Chr(27) leaves an empty last element, which is why the loop stops at
            ' Count - 2; the Chr(26) and Chr(25) loops below skip their trailing empty element the
            ' same way.
            Dim Setupstring() As String = Split(s, Chr(27))
            For counter1 = 0 To Setupstring.Count - 2
                Dim StrArr() As String = Split(Setupstring(counter1), Chr(26))
                Dim n1 As New TreeNode
                n1.Text = StrArr(0)
                n1.Tag = StrArr(1)
                ' Image indexes follow the tree level: 0 for toolboxes, 1 for toolsets and 2 for
                ' tools.
                n1.ImageIndex = 0
                n1.SelectedImageIndex = 0
                For counter = 2 To StrArr.Count - 2
                    Dim StrArr2() As String = Split(StrArr(counter), Chr(25))
                    Dim n2 As New TreeNode
                    n2.Text = StrArr2(0)
                    n2.Tag = StrArr2(1)
                    n2.SelectedImageIndex = 1
                    n2.ImageIndex = 1
                    For counter0 = 2 To StrArr2.Count - 2
                        Dim StrArr3() As String = Split(StrArr2(counter0), Chr(24))
                        Dim n3 As New TreeNode
                        n3.Text = StrArr3(0)
                        n3.Tag = StrArr3(1)
                        n3.SelectedImageIndex = 2
                        n3.ImageIndex = 2
                        n2.Nodes.Add(n3)
                    Next
                    n1.Nodes.Add(n2)
                Next
                tvTools.Nodes.Add(n1)
            Next

        Catch ex As Exception
            ' Nodes added before the failure stay in the tree; listing the path makes SaveFile
            ' skip writing that file, but only when the path equals the one SaveFile builds from
            ' AppPath.
            UnloadedFiles.Add(FilePath)
            MsgBox("Error occured loading your Tool library, either the file is not in the right format, may be corrupted or is in use. It will not be saved when the Tool library closes." + ControlChars.CrLf + ControlChars.CrLf + _
                   "Actual error:" + ControlChars.CrLf + ControlChars.CrLf + _
                   ex.Message, MsgBoxStyle.Exclamation, "Error loading Tool library")
        End Try
    End Sub

    ''' <summary>
    ''' Imports a single-toolbox file, which has no Chr(27) level, so index 0 is the toolbox name,
    ''' index 1 its tag and indexes 2 to Count - 2 its toolsets.
    ''' </summary>
    Private Sub LoadToolboxToTreeview(ByVal FilePath As String, ByVal isSELRODEXLibrary As Boolean)
        Try
            If IO.File.Exists(FilePath) = False Then
                Exit Sub
            End If
            Dim MyReader As StreamReader
            Dim s As String
            MyReader = My.Computer.FileSystem.OpenTextFileReader(FilePath)
            s = MyReader.ReadToEnd
            MyReader.Close()
            If s = "" Then Exit Sub
            Dim StrArr() As String = Split(s, Chr(26))
            Dim ReplaceToolbox As Boolean = False
            Dim ReplaceToolboxIndex As Integer = 0
            ' Every top-level node with the same name triggers its own prompt, and the last one
            ' chosen for replacement sets the index.
            For Each n As TreeNode In tvTools.Nodes
                If n.Text = StrArr(0) Then
                    Select Case MsgBox("A Toolbox with this name already exists in the Tool library. Choosing to overwrite this Toolbox will remove all Tool sets and tools the old Toolbox." + ControlChars.CrLf + ControlChars.CrLf + _
                           "Do you want to overwrite this Toolbox?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Toolbox already exists")
                        Case MsgBoxResult.Yes
                            ReplaceToolbox = True
                            ReplaceToolboxIndex = n.Index
                        Case Else
                            ' For the SELRODEX library a No answer still replaces the existing
                            ' toolbox; for other imports it cancels the whole import with nothing
                            ' changed.
                            If isSELRODEXLibrary Then
                                ReplaceToolbox = True
                                ReplaceToolboxIndex = n.Index
                            Else
                                Exit Sub
                            End If
                    End Select
                End If
            Next
            Dim NewTreeNode As New TreeNode
            NewTreeNode.Text = StrArr(0)
            NewTreeNode.Tag = StrArr(1)
            NewTreeNode.ImageIndex = 0
            NewTreeNode.SelectedImageIndex = 0
            For counter = 2 To StrArr.Count - 2
                Dim StrArr2() As String = Split(StrArr(counter), Chr(25))
                Dim n2 As New TreeNode
                n2.Text = StrArr2(0)
                n2.Tag = StrArr2(1)
                n2.SelectedImageIndex = 1
                n2.ImageIndex = 1
                For counter0 = 2 To StrArr2.Count - 2
                    Dim StrArr3() As String = Split(StrArr2(counter0), Chr(24))
                    Dim n3 As New TreeNode
                    n3.Text = StrArr3(0)
                    n3.Tag = StrArr3(1)
                    n3.SelectedImageIndex = 2
                    n3.ImageIndex = 2
                    n2.Nodes.Add(n3)
                Next
                NewTreeNode.Nodes.Add(n2)
            Next
            If ReplaceToolbox = False Then
                tvTools.Nodes.Add(NewTreeNode)
            Else
                ' Removing and then inserting at the same index keeps the replaced toolbox in its
                ' old position in the list.
                tvTools.Nodes.RemoveAt(ReplaceToolboxIndex)
                tvTools.Nodes.Insert(ReplaceToolboxIndex, NewTreeNode)
            End If
            If isSELRODEXLibrary = False Then
                MsgBox("Your Toolbox has been successfully imported into the Tool database. It will appear at the bottom of the Toolbox list.", MsgBoxStyle.Information, "Imported successfully!")
            End If
        Catch ex As Exception
            ' Only a failed SELRODEX load blocks saving its file; a failed ordinary import leaves
            ' Tools.tdat free to be saved on close.
            If isSELRODEXLibrary Then UnloadedFiles.Add(FilePath)
            MsgBox("Error occured loading file, either the file is not in the right format, may be corrupted or is in use." + ControlChars.CrLf + ControlChars.CrLf + _
                   "Actual error:" + ControlChars.CrLf + ControlChars.CrLf + _
                   ex.Message, MsgBoxStyle.Exclamation, "Error importing Toolbox")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Merges an import file into an existing single-toolbox file: toolsets from the import whose
    ''' names are not already in the original are appended, and the merged toolbox is written back
    ''' over the original. Returns True only after the write and the deletion of the import file;
    ''' any exception returns False.
    ''' </summary>
    Private Function UpdateOriginalToolBox(ByVal OriginalFilePath As String, ByVal NewFilePath As String) As Boolean
        Try
            If IO.File.Exists(OriginalFilePath) = False Then
                Return False
            End If
            Dim MyReader As StreamReader
            Dim s As String
            MyReader = My.Computer.FileSystem.OpenTextFileReader(OriginalFilePath)
            s = MyReader.ReadToEnd
            MyReader.Close()
            ' An empty or missing original file returns False without reading the import file. A
            ' missing import file also returns False.
            If s = "" Then Return False
            Dim StrArr() As String = Split(s, Chr(26))
            Dim OriginalTreeNode As New TreeNode
            Dim NewTreeNode As New TreeNode
            Dim ToolSetList As New List(Of TreeNode)
            Dim ToolList As New List(Of TreeNode)
            OriginalTreeNode.Text = StrArr(0)
            OriginalTreeNode.Tag = StrArr(1)
            For counter = 2 To StrArr.Count - 2
                Dim StrArr2() As String = Split(StrArr(counter), Chr(25))
                Dim n2 As New TreeNode
                n2.Text = StrArr2(0)
                n2.Tag = StrArr2(1)
                n2.SelectedImageIndex = 1
                n2.ImageIndex = 1
                For counter0 = 2 To StrArr2.Count - 2
                    Dim StrArr3() As String = Split(StrArr2(counter0), Chr(24))
                    Dim n3 As New TreeNode
                    n3.Text = StrArr3(0)
                    n3.Tag = StrArr3(1)
                    n3.SelectedImageIndex = 2
                    n3.ImageIndex = 2
                    n2.Nodes.Add(n3)
                Next
                OriginalTreeNode.Nodes.Add(n2)
            Next
            ' The original has already been parsed when a missing import file returns False, but
            ' nothing has been written.
            If IO.File.Exists(NewFilePath) = False Then
                Return False
            End If
            MyReader = My.Computer.FileSystem.OpenTextFileReader(NewFilePath)
            s = MyReader.ReadToEnd
            MyReader.Close()
            StrArr = Split(s, Chr(26))
            If s = "" Then Return False
            ' The imported toolbox's own name and tag are read but never written out; the
            ' original's name and tag are kept.
            NewTreeNode.Text = StrArr(0)
            NewTreeNode.Tag = StrArr(1)
            For counter = 2 To StrArr.Count - 2
                Dim StrArr2() As String = Split(StrArr(counter), Chr(25))
                Dim n2 As New TreeNode
                n2.Text = StrArr2(0)
                n2.Tag = StrArr2(1)
                n2.SelectedImageIndex = 1
                n2.ImageIndex = 1
                For counter0 = 2 To StrArr2.Count - 2
                    Dim StrArr3() As String = Split(StrArr2(counter0), Chr(24))
                    Dim n3 As New TreeNode
                    n3.Text = StrArr3(0)
                    n3.Tag = StrArr3(1)
                    n3.SelectedImageIndex = 2
                    n3.ImageIndex = 2
                    n2.Nodes.Add(n3)
                Next
                NewTreeNode.Nodes.Add(n2)
            Next
            'If the toolset name exists, do not add toolset, if it does not exist then add toolset
            For Each n As TreeNode In NewTreeNode.Nodes
                Dim NodeExists As Boolean = False
                For Each n2 As TreeNode In OriginalTreeNode.Nodes
                    ' Matching ignores case, so an imported toolset "Drills" is skipped when the
                    ' original has "DRILLS", and the tools inside it are not merged.
                    If n.Text.ToLower = n2.Text.ToLower Then
                        NodeExists = True
                        Exit For
                    End If
                Next
                'Node did not exist so add to original node list
                If NodeExists = False Then
                    ' A copy with its child tools is added, which leaves NewTreeNode.Nodes
                    ' unchanged while it is being enumerated.
                    OriginalTreeNode.Nodes.Add(n.Clone)
                End If
            Next
            Dim ToolboxInfoString As String = ""
            ' The merged text uses the same layout as CompileToolboxToString, with no Chr(27), so
            ' LoadToolboxToTreeview can read the file.
            ToolboxInfoString += OriginalTreeNode.Text & Chr(26) & OriginalTreeNode.Tag & Chr(26)
            Dim NewToolboxInfoString As String = ""
            ToolSetList.Clear()
            For Each n As TreeNode In OriginalTreeNode.Nodes
                If GetNodeType(n) = STRINGTYPE.Toolset Then
                    ToolSetList.Add(n)
                End If
            Next
            For Each n As TreeNode In ToolSetList
                ToolList.Clear()
                For Each n2 As TreeNode In n.Nodes
                    If GetNodeType(n2) = STRINGTYPE.Tool Then
                        ToolList.Add(n2)
                    End If
                Next
                Dim NewInfoString As String = ""
                For Each n2 As TreeNode In ToolList
                    NewInfoString += n2.Text & Chr(24) & n2.Tag & Chr(25)
                Next
                NewToolboxInfoString += n.Text & Chr(25) & n.Tag & Chr(25) & NewInfoString & Chr(26)
            Next
            ToolboxInfoString += NewToolboxInfoString
            'Save updated toolbox
            IO.File.WriteAllText(OriginalFilePath, ToolboxInfoString)
            Application.DoEvents()
            'Delete original import file
            IO.File.Delete(NewFilePath)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Saves on every close without cancelling it; save errors are shown by SaveFile and the form
    ''' still closes.
    ''' </summary>
    Private Sub frmToolLibrary_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The title change and the refresh are shown before the file writes below begin.
        Me.Text = "Saving library..."
        Me.Refresh()
        SaveFile(True)
        SaveFile(False)
    End Sub
    ''' <summary>
    ''' True writes only the "SELRODEX TurboCut" toolbox to its own file; False writes every other
    ''' toolbox to Tools.tdat. Either write is skipped when that file failed to load.
    ''' </summary>
    Private Sub SaveFile(ByVal SELRODEXLib As Boolean)
        'Get the string to be saved
        Try
            Dim OutString As String = ""
            If SELRODEXLib Then
                ' When no toolbox has that name this is "", and writing it leaves an empty file,
                ' which LoadToolboxToTreeview later treats as nothing to load.
                OutString = CompileToolboxToString(SELRODEXLib, "SELRODEX TurboCut")
                If UnloadedFiles.Contains(AppPath + "\SELRODEX TurboCut.tdat") Then Exit Sub
                IO.File.WriteAllText(AppPath + "\SELRODEX TurboCut.tdat", OutString)
            Else
                If UnloadedFiles.Contains(AppPath + "\Tools.tdat") Then Exit Sub
                If IO.File.Exists(AppPath + "\Tools.tdat") = False Then
                    IO.File.Create(AppPath + "\Tools.tdat").Dispose()
                End If
                OutString = CompileTreeviewToString(False)
                IO.File.WriteAllText(AppPath + "\Tools.tdat", OutString)
            End If
        Catch ex As Exception
            MsgBox("An error occurred saving your Tool data." + ControlChars.CrLf + ControlChars.CrLf + _
                   "Error message:" + ControlChars.CrLf + ControlChars.CrLf + _
                   ex.Message, MsgBoxStyle.Exclamation, "Error saving file")
        End Try

    End Sub
    ''' <summary>
    ''' Adds a toolset under the named toolbox, then expands that toolbox and selects the new node
    ''' so it is visible.
    ''' </summary>
    Private Sub AddNewToolSet(ByVal Toolbox As String, ByVal ToolSetName As String, ByVal ToolSetData As List(Of String))
        Dim NewToolSetNode As New TreeNode
        NewToolSetNode.Text = ToolSetName
        ' The Tag carries the toolset type plus the toolbox and toolset names, so GetNodeType can
        ' later recognise the node as a toolset.
        NewToolSetNode.Tag = FormatListToString(ToolSetData, STRINGTYPE.Toolset, Toolbox, ToolSetName)
        NewToolSetNode.ImageIndex = 1
        NewToolSetNode.SelectedImageIndex = 1
        Dim TargetNode = FindToolboxNodeFromName(Toolbox)
        TargetNode.Nodes.Add(NewToolSetNode)
        TargetNode.Expand()
        tvTools.SelectedNode = NewToolSetNode
    End Sub
    ''' <summary>
    ''' Builds a node Tag: type, toolbox name and toolset name, each followed by Chr(23), then every
    ''' data item followed by Chr(22).
    ''' </summary>
    Private Function FormatListToString(ByVal DataList As List(Of String), ByVal DataType As STRINGTYPE, ByVal ToolboxName As String, ByVal ToolSetName As String) As String
        Dim OutputString As String = DataType & Chr(23) & ToolboxName & Chr(23) & ToolSetName & Chr(23)
        For counter = 0 To DataList.Count - 1
            'First we have to remove any invalid string combinations from the data
            Dim DataString As String = DataList(counter)
            ' Chr(21) through Chr(27) are stripped from item data because they act as separators
            ' at the record and file levels, and a stray one would split the item when it is read
            ' back.
            DataString = DataString.Replace(Chr(21), "")
            DataString = DataString.Replace(Chr(22), "")
            DataString = DataString.Replace(Chr(23), "")
            DataString = DataString.Replace(Chr(24), "")
            DataString = DataString.Replace(Chr(25), "")
            DataString = DataString.Replace(Chr(26), "")
            DataString = DataString.Replace(Chr(27), "")
            ' This runs after Chr(21) is stripped, so every Chr(21) left in the item marks a line
            ' break, which FormatStringToList turns back into a newline; a lone CR or LF is left
            ' as it is.
            DataString = DataString.Replace(ControlChars.CrLf, Chr(21))
            OutputString += DataString + Chr(22)
        Next
        Return OutputString
    End Function
    ''' <summary>
    ''' Reverses FormatListToString: the list holds type, toolbox and toolset, then the data items.
    ''' For example, "2",23,"Box",23,"Set",23,"a",22,"b",22 gives 2, Box, Set, a, b and a final ""
    ''' left by the trailing Chr(22).
    ''' </summary>
    Private Function FormatStringToList(ByVal DataString As String) As List(Of String)
        Try
            Dim OutputList As New List(Of String)
            Dim StrArr() As String = Split(DataString, Chr(23))
            Dim StrArr2() As String = Split(StrArr(3), Chr(22))
            'Type --- Toolbox --- Toolset --- Date --- Tool name (manufacturer) --- Tool Model# --- material type --- diameter --- flute count ---Flute length --- Rpm range --- Drill type --- hole diameter --- hole length
            OutputList.Add(StrArr(0))
            OutputList.Add(StrArr(1))
            OutputList.Add(StrArr(2))
            For counter = 0 To StrArr2.Count - 1
                OutputList.Add(StrArr2(counter).Replace(Chr(21), ControlChars.NewLine))
            Next
            Return OutputList
        Catch ex As Exception
            MsgBox("An error occured loading a Tool in your library. Likely cause is Data corruption." + ControlChars.CrLf + ControlChars.CrLf + _
                   "Actual error:" + ControlChars.CrLf + ControlChars.CrLf + _
                   ex.Message, MsgBoxStyle.Exclamation, "Error occured loading Tool Data")
            ' A malformed tag produces an empty list after the message, so callers must handle a
            ' list of length zero.
            Return New List(Of String)
        End Try
    End Function
    ''' <summary>
    ''' Reads the first Chr(23) field of the Tag: "0" is a toolbox, "1" a toolset and "2" a tool,
    ''' and any other value is treated as a toolbox.
    ''' </summary>
    Private Function GetNodeType(ByVal nodeval As TreeNode) As STRINGTYPE
        'Here we know that this is a string type from a specific tree level
        Dim NodeStringData() As String = Split(nodeval.Tag, Chr(23))
        Dim DatastringType As String = NodeStringData(0)
        Select Case DatastringType
            Case "0"
                Return STRINGTYPE.Toolbox
            Case "1"
                Return STRINGTYPE.Toolset
            Case "2"
                Return STRINGTYPE.Tool
            Case Else
                Return STRINGTYPE.Toolbox
        End Select
    End Function
    ''' <summary>
    ''' Returns the second Chr(22) data item. For example, data "EndMill",22,"X1",22 gives "X1".
    ''' </summary>
    Private Function GetNodeName(ByVal strval As String) As String
        'If we know that this is a tool, then the string should be in the format
        '@Type@Toolbox@Toolset@Data
        Dim StrArr() As String = Split(strval, Chr(23))
        'Data begins with the tool type, then the name of the tool (manufacturer), so we use this as the name of the tool node
        Dim StrArr2() As String = Split(StrArr(3), Chr(22))
        Return StrArr2(1)
    End Function
#End Region
End Class
