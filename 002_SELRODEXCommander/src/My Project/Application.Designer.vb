Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SELRODEXCommander.frmMain
        End Sub
    End Class
End Namespace
