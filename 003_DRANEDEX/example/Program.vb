' The host's part for the viewer window: create it, initialize it, describe the two tools of the
' program and open the G-code file named on the command line (sample.nc beside this file).
' Closing the window only hides it, so the program ends when the window is hidden.
Module Program
    <STAThread>
    Sub Main(args As String())
        Dim viewer As New DRANEDEX.frmVisualizer
        viewer.Initialize()
        viewer.ToolDescriptions(1) = "6mm Flat Endmill"
        viewer.ToolDescriptions(2) = "6mm V-Bit 22.5°"
        viewer.OpenFile(If(args.Length > 0, args(0), Nothing))
        AddHandler viewer.VisibleChanged, Sub() If Not viewer.Visible Then Application.ExitThread()
        Application.Run()
    End Sub
End Module
