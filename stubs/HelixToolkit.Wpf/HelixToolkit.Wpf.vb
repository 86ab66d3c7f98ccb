' Compile-only stand-in for HelixToolkit.Wpf, the WPF 3D rendering library that
' RalleLor's GCodeViewport3D draws with (NuGet here does not serve it). It holds
' only the types and members GCodeViewport3D uses. WPF does not run under Mono, so
' this is never run here: properties hold their values, methods return empty results.

''' <summary>Stand-in for the orbit/pan/zoom 3D viewport control.</summary>
Public Class HelixViewport3D
    Inherits Control

    Public Property Camera As ProjectionCamera
    Public ReadOnly Property Children As New Collection(Of Visual3D)
    Public ReadOnly Property Viewport As New Viewport3D
    Public Property ShowViewCube As Boolean
    Public Property ViewCubeOpacity As Double
    Public Property ViewCubeWidth As Double
    Public Property ViewCubeHeight As Double
    Public Property ZoomExtentsWhenLoaded As Boolean
    Public Property ShowCoordinateSystem As Boolean
    Public Property IsInertiaEnabled As Boolean
    Public Property InfiniteSpin As Boolean
    Public Property RotateAroundMouseDownPoint As Boolean
    Public Property ZoomAroundMouseDownPoint As Boolean

    Public Event CameraChanged As RoutedEventHandler

    Public Sub ZoomExtents(animationTime As Double)
    End Sub
End Class

''' <summary>Stand-in for a polyline visual: each consecutive pair of Points is one segment.</summary>
Public Class LinesVisual3D
    Inherits ModelVisual3D

    Public Property Color As Color
    Public Property Thickness As Double
    Public Property Points As New Point3DCollection
End Class

''' <summary>Stand-in for the wireframe of a bounding box.</summary>
Public Class BoundingBoxWireFrameVisual3D
    Inherits LinesVisual3D

    Public Property BoundingBox As Rect3D
End Class

''' <summary>Stand-in for a planar grid of minor and major lines.</summary>
Public Class GridLinesVisual3D
    Inherits ModelVisual3D

    Public Property Width As Double
    Public Property Length As Double
    Public Property MinorDistance As Double
    Public Property MajorDistance As Double
    Public Property Thickness As Double
    Public Property Fill As Brush
    Public Property Normal As Vector3D
    Public Property Center As Point3D
    Public Property Visible As Boolean = True
End Class

''' <summary>Stand-in for an arrow from Point1 to Point2.</summary>
Public Class ArrowVisual3D
    Inherits ModelVisual3D

    Public Property Point1 As Point3D
    Public Property Point2 As Point3D
    Public Property Diameter As Double
    Public Property HeadLength As Double
    Public Property Fill As Brush
End Class

''' <summary>Stand-in for a text label that always faces the camera.</summary>
Public Class BillboardTextVisual3D
    Inherits ModelVisual3D

    Public Property Text As String
    Public Property Position As Point3D
    Public Property Foreground As Brush
    Public Property FontSize As Double
End Class

''' <summary>Stand-in for the mesh builder: adds nothing, ToMesh returns an empty mesh.</summary>
Public Class MeshBuilder
    Public Sub New(generateNormals As Boolean, generateTextureCoordinates As Boolean, generateTangents As Boolean)
    End Sub

    Public Sub AddSphere(center As Point3D, radius As Double, thetaDiv As Integer, phiDiv As Integer)
    End Sub

    Public Sub AddCone(origin As Point3D, direction As Vector3D, baseRadius As Double, topRadius As Double,
                       height As Double, baseCap As Boolean, topCap As Boolean, thetaDiv As Integer)
    End Sub

    Public Sub AddCylinder(p1 As Point3D, p2 As Point3D, radius As Double, thetaDiv As Integer)
    End Sub

    Public Sub AddCylinder(p1 As Point3D, p2 As Point3D, radius As Double, thetaDiv As Integer,
                           cap1 As Boolean, cap2 As Boolean)
    End Sub

    Public Function ToMesh(freeze As Boolean) As MeshGeometry3D
        Return New MeshGeometry3D()
    End Function
End Class

''' <summary>Stand-in for the viewport projection helpers.</summary>
Public Module Viewport3DHelper
    Public Function Point3DtoPoint2D(viewport As Viewport3D, point As Point3D) As Point
        Return New Point()
    End Function
End Module
