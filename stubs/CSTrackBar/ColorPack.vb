' Part of the stand-in for the third-party CSTrackBar slider (see gTrackBar.vb): the colours of
' the thumb and the arrow buttons.
Public Class ColorPack
    Public Property Border As Color = Color.DimGray
    Public Property Face As Color = Color.Silver
    Public Property Highlight As Color = Color.White
End Class

' The two colours of one part of the track; a solid brush paints with ColorA.
Public Class ColorLinearGradient
    Public Property ColorA As Color = Color.CornflowerBlue
    Public Property ColorB As Color = Color.White
End Class
