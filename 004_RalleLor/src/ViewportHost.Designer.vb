Partial Public Class ViewportHost
    Inherits System.Windows.Forms.UserControl

    Private _elementHost As System.Windows.Forms.Integration.ElementHost

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _positionTimer?.Stop()
            _positionTimer?.Dispose()
            _elementHost?.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
