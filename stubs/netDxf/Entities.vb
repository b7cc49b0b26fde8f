' Stand-in for the netDxf library, which no registry here serves: the drawing entities, layer and
' colour types with only the members Form1 uses. DxfDocument.vb reads and writes them.

''' <summary>
''' X and Y are properties, since Form1 reads ellipse and spline points by property name.
''' </summary>
Public Structure Vector2
    Public Property X As Double
    Public Property Y As Double

    Public Sub New(xv As Double, yv As Double)
        X = xv
        Y = yv
    End Sub
End Structure

''' <summary>
''' A true colour (DXF code 420).
''' </summary>
Public Class AciColor
    Friend Rgb As Integer

    Public Shared Function FromTrueColor(argb As Integer) As AciColor
        Return New AciColor() With {.Rgb = argb And &HFFFFFF}
    End Function
End Class

Namespace Tables

    Public Class Layer
        Public ReadOnly Property Name As String

        Public Sub New(layerName As String)
            Name = layerName
        End Sub
    End Class

End Namespace

Namespace Entities

    Public MustInherit Class EntityObject
        Public Property Layer As Layer
        Public Property Color As AciColor
    End Class

    Public Class Line
        Inherits EntityObject
        Public Property StartPoint As Vector2
        Public Property EndPoint As Vector2
    End Class

    Public Class Polyline2DVertex
        Public Property Position As Vector2

        Public Sub New(x As Double, y As Double)
            Position = New Vector2(x, y)
        End Sub
    End Class

    Public Class Polyline2D
        Inherits EntityObject
        Public Property IsClosed As Boolean
        Public ReadOnly Property Vertexes As New List(Of Polyline2DVertex)
    End Class

    Public Class Circle
        Inherits EntityObject
        Public Property Center As Vector2
        Public Property Radius As Double
    End Class

    ''' <summary>
    ''' Angles in degrees, counter-clockwise from StartAngle to EndAngle.
    ''' </summary>
    Public Class Arc
        Inherits EntityObject
        Public Property Center As Vector2
        Public Property Radius As Double
        Public Property StartAngle As Double
        Public Property EndAngle As Double
    End Class

    ''' <summary>
    ''' MajorAxis and MinorAxis are the full axis lengths; Rotation is the major axis angle in degrees.
    ''' </summary>
    Public Class Ellipse
        Inherits EntityObject
        Public Property Center As Vector2
        Public Property MajorAxis As Double
        Public Property MinorAxis As Double
        Public Property Rotation As Double
    End Class

    Public Class Spline
        Inherits EntityObject
        Public ReadOnly Property ControlPoints As New List(Of Vector2)
        Public ReadOnly Property FitPoints As New List(Of Vector2)
    End Class

    Public Class HatchPattern
        Public ReadOnly Property Name As String
        Public Shared ReadOnly Property Solid As New HatchPattern("SOLID")

        Private Sub New(patternName As String)
            Name = patternName
        End Sub
    End Class

    ''' <summary>
    ''' One boundary loop; its closed Polyline2D edges are written as polyline paths.
    ''' </summary>
    Public Class HatchBoundaryPath
        Public ReadOnly Property Edges As List(Of EntityObject)

        Public Sub New(edgeObjects As List(Of EntityObject))
            Edges = edgeObjects
        End Sub
    End Class

    Public Class Hatch
        Inherits EntityObject
        Public ReadOnly Property Pattern As HatchPattern
        Public ReadOnly Property Associative As Boolean
        Public ReadOnly Property BoundaryPaths As New List(Of HatchBoundaryPath)

        Public Sub New(hatchPattern As HatchPattern, isAssociative As Boolean)
            Pattern = hatchPattern
            Associative = isAssociative
        End Sub
    End Class

End Namespace
