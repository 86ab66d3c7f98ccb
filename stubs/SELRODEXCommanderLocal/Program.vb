' Stand-in for SELRODEXCommanderLocal.exe, the rest of the commander that the start-up window
' starts, which is not in this repository: a window that says what it stands for, and nothing more.
Module Program
    Sub Main()
        Dim frm As New Form With {.Text = "SELRODEXCommanderLocal (stand-in)", .Width = 480, .Height = 120}
        frm.Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
            .Text = "Stand-in for the rest of the commander, which is not in this repository."})
        Application.Run(frm)
    End Sub
End Module
