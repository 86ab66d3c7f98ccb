''' <summary>
''' A rectangle of stock the host has already carved, given as a height grid. The cut view
''' stamps it after replaying the toolpath. Region Y runs opposite to grid Y (see CanvasH).
''' </summary>
Public Class PreCarvedRegion

    ''' <summary>Carved heights, indexed (col, row); row 0 lies at the RectY + RectH edge.</summary>
    Public Property Z As Double(,)
    Public Property Cols As Integer
    Public Property Rows As Integer
    Public Property RectX As Double
    Public Property RectY As Double
    Public Property RectW As Double
    Public Property RectH As Double
    ''' <summary>Rotation of the rectangle about (PivotX, PivotY), in degrees.</summary>
    Public Property AngleDeg As Double
    Public Property PivotX As Double
    Public Property PivotY As Double
    ''' <summary>Height of the host canvas; grid Y is CanvasH minus region Y.</summary>
    Public Property CanvasH As Double

End Class
