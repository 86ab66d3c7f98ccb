''' <summary>
''' Cut profile of one tool, as the host builds it from the tool description. Read by the cut
''' view heightmap and by the 3D tool model; nothing changes it after construction.
''' </summary>
Public Class ToolCutProfile

    ''' <summary>Tool diameter in mm.</summary>
    Public ReadOnly Property Diameter As Double
    Public ReadOnly Property ToolType As CutToolType
    ''' <summary>Included angle in degrees (V-bits and taper balls).</summary>
    Public ReadOnly Property VBitAngle As Double
    ''' <summary>Tip ball radius in mm (taper balls).</summary>
    Public ReadOnly Property TipRadius As Double
    ''' <summary>Width of the flat at the tip in mm (V-bits).</summary>
    Public ReadOnly Property TipFlat As Double
    ''' <summary>Radii from the tip up, evenly spaced up to ProfileCutLength (custom tools).</summary>
    Public ReadOnly Property ProfileRadii As Double()
    ''' <summary>Height in mm over which ProfileRadii are spaced.</summary>
    Public ReadOnly Property ProfileCutLength As Double

    Public Sub New(diameter As Double, toolType As CutToolType, vBitAngle As Double, tipRadius As Double,
                   tipFlat As Double, profileRadii As Double(), profileCutLength As Double)
        Me.Diameter = diameter
        Me.ToolType = toolType
        Me.VBitAngle = vBitAngle
        Me.TipRadius = tipRadius
        Me.TipFlat = tipFlat
        Me.ProfileRadii = profileRadii
        Me.ProfileCutLength = profileCutLength
    End Sub

End Class
