' Stand-in for the BricsCAD host: points, colours, runtime classes and the boundary representation of solids.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Teigha.Runtime
    Public Class DisposableWrapper
        Implements IDisposable
        ''' <summary>
        ''' Nothing is released here, whereas the host's wrapper frees the native object behind it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class RXClass
        Public ReadOnly Property Name As String
        Public ReadOnly Property DxfName As String

        Friend Sub New(name As String, dxfName As String)
            Me.Name = name
            Me.DxfName = dxfName
        End Sub
    End Class
End Namespace

Namespace Teigha.Colors
    Public Enum ColorMethod
        ByAci
        ByBlock
        ByColor
        ByLayer
    End Enum

    Public Class Color
        ''' <summary>The first eight colours of the AutoCAD colour index.</summary>
        Private Shared ReadOnly AciRgb As Integer() = {&H0, &HFF0000, &HFFFF00, &HFF00, &HFFFF, &HFF, &HFF00FF, &HFFFFFF}

        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property Red As Byte
        Public ReadOnly Property Green As Byte
        Public ReadOnly Property Blue As Byte

        Private Sub New(method As ColorMethod, rgb As Integer)
            ColorMethod = method
            Red = CByte(rgb >> 16 And 255)
            Green = CByte(rgb >> 8 And 255)
            Blue = CByte(rgb And 255)
        End Sub

        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return New Color(ColorMethod.ByColor, (CInt(red) << 16) Or (CInt(green) << 8) Or blue)
        End Function

        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            ' An index outside the table's eight entries gives red, green and blue of 0 here; for
            ' example, the entity default (ByLayer, 256) reads as 0, 0, 0. The host's colour index
            ' has colours up to 255.
            Return New Color(method, If(index >= 0 AndAlso index < AciRgb.Length, AciRgb(index), 0))
        End Function
    End Class
End Namespace

Namespace Teigha.Geometry
    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Shared ReadOnly Property Origin As New Point3d(0, 0, 0)

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Function DistanceTo(point As Point3d) As Double
            Return New Vector3d(X - point.X, Y - point.Y, Z - point.Z).Length
        End Function

        Public Function TransformBy(matrix As Matrix3d) As Point3d
            Return matrix.Apply(Me)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        Public Function TransformBy(matrix As Matrix3d) As Vector3d
            Return matrix.Apply(Me)
        End Function
    End Structure

    Public Structure Scale3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    ''' <summary>Holds the images of the three axes and of the origin: a scaling about a centre, or a plane's coordinate system.</summary>
    Public Structure Matrix3d
        Private ReadOnly pXAxis As Vector3d
        Private ReadOnly pYAxis As Vector3d
        Private ReadOnly pZAxis As Vector3d
        Private ReadOnly pOrigin As Point3d

        Private Sub New(xAxis As Vector3d, yAxis As Vector3d, zAxis As Vector3d, origin As Point3d)
            pXAxis = xAxis
            pYAxis = yAxis
            pZAxis = zAxis
            pOrigin = origin
        End Sub

        Public Shared Function Scaling(factor As Double, centre As Point3d) As Matrix3d
            Return New Matrix3d(New Vector3d(factor, 0, 0), New Vector3d(0, factor, 0), New Vector3d(0, 0, factor),
                                New Point3d((1 - factor) * centre.X, (1 - factor) * centre.Y, (1 - factor) * centre.Z))
        End Function

        ''' <summary>From the coordinate system of the plane with this normal to the world's; its X axis is
        ''' the world's Y or Z axis crossed with the normal, Y where the normal lies within 1/64 of Z.</summary>
        Public Shared Function PlaneToWorld(normal As Vector3d) As Matrix3d
            Dim zAxis = Unit(normal)
            Dim xAxis = Unit(If(Math.Abs(zAxis.X) < 1 / 64 AndAlso Math.Abs(zAxis.Y) < 1 / 64, Cross(New Vector3d(0, 1, 0), zAxis), Cross(New Vector3d(0, 0, 1), zAxis)))
            Return New Matrix3d(xAxis, Cross(zAxis, xAxis), zAxis, Point3d.Origin)
        End Function

        Private Shared Function Cross(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function

        Private Shared Function Unit(v As Vector3d) As Vector3d
            Return New Vector3d(v.X / v.Length, v.Y / v.Length, v.Z / v.Length)
        End Function

        Friend Function Apply(v As Vector3d) As Vector3d
            Return New Vector3d(v.X * pXAxis.X + v.Y * pYAxis.X + v.Z * pZAxis.X, v.X * pXAxis.Y + v.Y * pYAxis.Y + v.Z * pZAxis.Y, v.X * pXAxis.Z + v.Y * pYAxis.Z + v.Z * pZAxis.Z)
        End Function

        Friend Function Apply(p As Point3d) As Point3d
            Dim v = Apply(New Vector3d(p.X, p.Y, p.Z))
            Return New Point3d(pOrigin.X + v.X, pOrigin.Y + v.Y, pOrigin.Z + v.Z)
        End Function
    End Structure

    Public Class Point3dCollection
        Inherits List(Of Point3d)
    End Class

    Public Class BoundBlock3d
        Public ReadOnly Property Direction1 As Vector3d
        Public ReadOnly Property Direction2 As Vector3d
        Public ReadOnly Property Direction3 As Vector3d

        Public Sub New(min As Point3d, max As Point3d)
            Direction1 = New Vector3d(max.X - min.X, 0, 0)
            Direction2 = New Vector3d(0, max.Y - min.Y, 0)
            Direction3 = New Vector3d(0, 0, max.Z - min.Z)
        End Sub
    End Class

    Public Class Surface
    End Class

    Public Class Plane
        Inherits Surface
    End Class

    ''' <summary>The curved side of a frustum.</summary>
    Public Class Cone
        Inherits Surface
    End Class

    Public Class ExternalBoundedSurface
        Inherits Surface
        Public ReadOnly Property BaseSurface As Surface

        Friend Sub New(baseSurface As Surface)
            Me.BaseSurface = baseSurface
        End Sub
    End Class
End Namespace

Namespace Teigha.BoundaryRepresentation
    Public Class BrepEntity
        Inherits Runtime.DisposableWrapper
        Public Property Brep As Brep
    End Class

    ''' <summary>The faces of a solid, each with its base surface and, when planar, one loop of its corners.</summary>
    Public Class Brep
        Inherits Runtime.DisposableWrapper
        Public ReadOnly Property Faces As New List(Of Face)
        Public ReadOnly Property BoundBlock As BoundBlock3d

        Public Sub New(solid As Solid3d)
            For Each facets In solid.FaceFacets
                Faces.Add(New Face(Me, facets))
            Next
            Dim extents = solid.GeometricExtents
            BoundBlock = New BoundBlock3d(extents.MinPoint, extents.MaxPoint)
        End Sub
    End Class

    ''' <summary>A face held as one facet when planar, as several when curved.</summary>
    Public Class Face
        Inherits BrepEntity
        Friend ReadOnly Facets As List(Of Point3dCollection)
        Public ReadOnly Property Surface As Surface
        Public ReadOnly Property Loops As New List(Of BoundaryLoop)

        Friend Sub New(owner As Brep, facets As List(Of Point3dCollection))
            Brep = owner
            Me.Facets = facets
            ' A face with several facets gets no loops here, whereas each face of a host solid has
            ' at least one boundary loop.
            If facets.Count = 1 Then
                Surface = New ExternalBoundedSurface(New Plane())
                Loops.Add(New BoundaryLoop(facets(0)))
            Else
                Surface = New ExternalBoundedSurface(New Cone())
            End If
        End Sub
    End Class

    Public Class BoundaryLoop
        Public ReadOnly Property Vertices As New List(Of Vertex)

        Friend Sub New(points As Point3dCollection)
            For Each p In points
                Vertices.Add(New Vertex With {.Point = p})
            Next
        End Sub
    End Class

    Public Class Vertex
        Public Property Point As Point3d
    End Class

    Public Class Mesh2dControl
        Inherits Runtime.DisposableWrapper
        Public Property MaxNodeSpacing As Double
        Public Property MaxSubdivisions As Integer
    End Class

    Public Class Mesh2dFilter
        Inherits Runtime.DisposableWrapper
        Friend ReadOnly Faces As New List(Of Face)

        Public Sub Insert(face As Face, control As Mesh2dControl)
            Faces.Add(face)
        End Sub
    End Class

    ''' <summary>Gives the facets of each inserted face; the control's spacing is not applied.</summary>
    Public Class Mesh2d
        Inherits Runtime.DisposableWrapper
        Public ReadOnly Property Element2ds As New List(Of Element2d)

        Public Sub New(filter As Mesh2dFilter)
            ' Each facet becomes one element as it stands, so a frustum's end cap gives a single
            ' 16-node element, whereas the host's mesher splits faces into small triangles or
            ' quadrilaterals.
            For Each facet In filter.Faces.SelectMany(Function(f) f.Facets)
                Element2ds.Add(New Element2d With {.Nodes = facet.Select(Function(p) New Node With {.Point = p}).ToList()})
            Next
        End Sub
    End Class

    Public Class Element2d
        Inherits Runtime.DisposableWrapper
        Public Property Nodes As List(Of Node)
    End Class

    Public Class Node
        Inherits Runtime.DisposableWrapper
        Public Property Point As Point3d
    End Class
End Namespace
