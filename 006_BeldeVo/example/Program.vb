' The host's part: open the tool library to choose a tool, then print what it hands back.
Module Program
    <STAThread>
    Sub Main()
        Dim frm As New BeldeVo.frmToolLibrary
        frm.ShowSelect = True
        frm.ShowDialog()
        Console.WriteLine("IsCancel: " & frm.IsCancel)
        If frm.ToolData IsNot Nothing Then
            For Each col As System.Data.DataColumn In frm.ToolData.Columns
                Console.WriteLine(col.ColumnName & ": " & frm.ToolData.Rows(0)(col).ToString)
            Next
        End If
    End Sub
End Module
