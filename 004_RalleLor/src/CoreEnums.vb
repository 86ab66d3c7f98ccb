''' <summary>
''' Enumerations naming cutter shapes, view resolution levels and job kinds; members take implicit
''' values from zero in declared order.
''' </summary>
Public Enum CutToolType
    Flat        ' Flat nose drill
    Ballnose
    VBit        ' Also known as Conical
    TaperBall
    Custom
End Enum

Public Enum CutViewResolution
    Low
    Medium
    High
    Ultra
    Custom
End Enum

Public Enum JobType
    ''' <summary>
    ''' Being zero, Unknown is the default value of an unset JobType.
    ''' </summary>
    Unknown
    Router
    Laser
    Plasma
    PenKnife
    SurfaceMarkingSeamed
    SurfaceMarkingNoSeam
    SurfaceMarkingStencil
End Enum
