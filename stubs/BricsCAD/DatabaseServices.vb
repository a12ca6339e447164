' Stand-in for the BricsCAD host: a drawing database held in memory, whose objects are built in code.
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.Runtime

Namespace Teigha.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    ''' <summary>Leads to its object; two ids of one object are equal.</summary>
    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Target IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return IsValid AndAlso Target.IsErased
            End Get
        End Property

        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return Target.ObjectClass
            End Get
        End Property
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    Public Class DBObjectCollection
        Inherits List(Of DBObject)
    End Class

    Public MustInherit Class DBObject
        Inherits DisposableWrapper
        Friend ReadOnly ObjectClass As RXClass
        Friend Owner As DBObject
        Friend OwnerDatabase As Database

        Protected Sub New(className As String, dxfName As String)
            ObjectClass = New RXClass(className, dxfName)
        End Sub

        Public ReadOnly Property IsErased As Boolean

        ''' <summary>The database it was added to, directly or through its owner.</summary>
        Public ReadOnly Property Database As Database
            Get
                Return If(OwnerDatabase, Owner?.Database)
            End Get
        End Property

        ''' <summary>Null until the object is in a database.</summary>
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(If(Database Is Nothing, Nothing, Me))
            End Get
        End Property

        Public Sub [Erase]()
            _IsErased = True
        End Sub
    End Class

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d

        Public Sub New(minPoint As Point3d, maxPoint As Point3d)
            Me.MinPoint = minPoint
            Me.MaxPoint = maxPoint
        End Sub
    End Structure

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        Public Property Layer As String = "0"

        Protected Sub New(className As String, dxfName As String)
            MyBase.New(className, dxfName)
        End Sub

        Public ReadOnly Property LayerId As ObjectId
            Get
                Return Database.LayerId(Layer)
            End Get
        End Property

        ''' <summary>The box around the entity's points; an entity without points throws, as the host does.</summary>
        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim pts = Points().ToList()
                If pts.Count = 0 Then Throw New InvalidOperationException("eInvalidExtents")
                Return New Extents3d(New Point3d(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z)),
                                     New Point3d(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z)))
            End Get
        End Property

        Friend MustOverride Function Points() As IEnumerable(Of Point3d)
    End Class

    ''' <summary>Holds its colour only; a layer is made on its first use.</summary>
    Public Class LayerTableRecord
        Inherits DBObject
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByAci, 7)

        Public Sub New()
            MyBase.New("AcDbLayerTableRecord", "LAYER")
        End Sub
    End Class

    Public Class BlockTable
        Inherits DBObject

        Public Sub New()
            MyBase.New("AcDbBlockTable", "TABLE")
        End Sub

        ''' <summary>
        ''' The record's name is not checked, so a duplicate or empty name is accepted here, whereas
        ''' the host throws for a name already in the block table.
        ''' </summary>
        Public Function Add(record As BlockTableRecord) As ObjectId
            record.Owner = Me
            Return record.ObjectId
        End Function
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable
        Friend ReadOnly Entities As New List(Of Entity)
        Public Property Name As String

        Public Sub New()
            MyBase.New("AcDbBlockTableRecord", "BLOCK_RECORD")
        End Sub

        ''' <summary>
        ''' An entity that already has an owner is still taken here and listed again, unlike the
        ''' host, which refuses an object already in a database.
        ''' </summary>
        Public Function AppendEntity(entity As Entity) As ObjectId
            entity.Owner = Me
            Entities.Add(entity)
            Return entity.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' Erased entities are enumerated too, unlike the host, whose record enumeration skips
            ' erased objects.
            Return Entities.Select(Function(e) e.ObjectId).GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public Property Normal As New Vector3d(0, 0, 1)
        Public ReadOnly Property BlockTableRecord As ObjectId

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            MyBase.New("AcDbBlockReference", "INSERT")
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Block.Name
            End Get
        End Property

        Private ReadOnly Property Block As BlockTableRecord
            Get
                Return DirectCast(BlockTableRecord.Target, BlockTableRecord)
            End Get
        End Property

        ''' <summary>The corners of the block entities' extents, scaled, turned about the normal and moved to Position.</summary>
        Friend Overrides Function Points() As IEnumerable(Of Point3d)
            Dim cos = Math.Cos(Rotation), sin = Math.Sin(Rotation), ocs = Matrix3d.PlaneToWorld(Normal)
            Return From e In Block.Entities
                   Let ext = e.GeometricExtents
                   From x In {ext.MinPoint.X, ext.MaxPoint.X}
                   From y In {ext.MinPoint.Y, ext.MaxPoint.Y}
                   From z In {ext.MinPoint.Z, ext.MaxPoint.Z}
                   Let sx = x * ScaleFactors.X, sy = y * ScaleFactors.Y
                   Let v = New Vector3d(sx * cos - sy * sin, sx * sin + sy * cos, z * ScaleFactors.Z).TransformBy(ocs)
                   Select New Point3d(Position.X + v.X, Position.Y + v.Y, Position.Z + v.Z)
        End Function
    End Class

    ''' <summary>Its vertices are given in 3D here, so that it may rise in Z.</summary>
    Public Class Polyline
        Inherits Entity
        Private ReadOnly pVertices As New List(Of Point3d)

        Public Sub New()
            MyBase.New("AcDbPolyline", "LWPOLYLINE")
        End Sub

        Public Sub AddVertexAt(index As Integer, point As Point3d)
            pVertices.Insert(index, point)
        End Sub

        Friend Overrides Function Points() As IEnumerable(Of Point3d)
            Return pVertices
        End Function
    End Class

    Public Class Region
        Inherits Entity
        Friend ReadOnly Boundary As New List(Of Point3d)

        Public Sub New()
            MyBase.New("AcDbRegion", "REGION")
        End Sub

        ''' <summary>One region for each polyline, bounded by its vertices.</summary>
        Public Shared Function CreateFromCurves(curves As DBObjectCollection) As DBObjectCollection
            Dim regions As New DBObjectCollection
            ' Only polylines are taken here, and an open outline still yields a region, whereas
            ' the host also accepts lines and arcs and builds regions only from closed loops.
            For Each curve As Polyline In curves
                Dim region As New Region
                region.Boundary.AddRange(curve.Points())
                regions.Add(region)
            Next
            Return regions
        End Function

        Friend Overrides Function Points() As IEnumerable(Of Point3d)
            Return Boundary
        End Function
    End Class

    ''' <summary>Enumerates the ids of its vertices and face records in the order they were appended.</summary>
    Public Class PolyFaceMesh
        Inherits Entity
        Implements IEnumerable
        Private ReadOnly pRecords As New List(Of DBObject)

        Public Sub New()
            MyBase.New("AcDbPolyFaceMesh", "POLYLINE")
        End Sub

        Public ReadOnly Property NumVertices As Integer
            Get
                Return pRecords.OfType(Of PolyFaceMeshVertex)().Count()
            End Get
        End Property

        Public Function AppendVertex(vertex As PolyFaceMeshVertex) As ObjectId
            Return Append(vertex)
        End Function

        Public Function AppendFaceRecord(record As FaceRecord) As ObjectId
            Return Append(record)
        End Function

        Private Function Append(record As DBObject) As ObjectId
            record.Owner = Me
            pRecords.Add(record)
            Return record.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pRecords.Select(Function(r) r.ObjectId).GetEnumerator()
        End Function

        Friend Overrides Function Points() As IEnumerable(Of Point3d)
            Return pRecords.OfType(Of PolyFaceMeshVertex)().Select(Function(v) v.Position)
        End Function
    End Class

    Public Class PolyFaceMeshVertex
        Inherits DBObject
        Public ReadOnly Property Position As Point3d

        Public Sub New(position As Point3d)
            MyBase.New("AcDbPolyFaceMeshVertex", "VERTEX")
            Me.Position = position
        End Sub
    End Class

    ''' <summary>One-based vertex numbers, negative before an invisible edge, 0 for an unused corner.</summary>
    Public Class FaceRecord
        Inherits DBObject
        Private ReadOnly pVertices As Short()

        Public Sub New(vertexIndex0 As Short, vertexIndex1 As Short, vertexIndex2 As Short, vertexIndex3 As Short)
            MyBase.New("AcDbFaceRecord", "VERTEX")
            pVertices = {vertexIndex0, vertexIndex1, vertexIndex2, vertexIndex3}
        End Sub

        Public Function GetVertexAt(index As Integer) As Short
            Return pVertices(index)
        End Function
    End Class

    ''' <summary>A 3D face with four corners; a triangle repeats one.</summary>
    Public Class Face
        Inherits Entity
        Private ReadOnly pCorners As Point3d()

        Public Sub New(pointA As Point3d, pointB As Point3d, pointC As Point3d, pointD As Point3d)
            MyBase.New("AcDbFace", "3DFACE")
            pCorners = {pointA, pointB, pointC, pointD}
        End Sub

        Public Function GetVertexAt(index As Integer) As Point3d
            Return pCorners(index)
        End Function

        Friend Overrides Function Points() As IEnumerable(Of Point3d)
            Return pCorners
        End Function
    End Class

    ''' <summary>Held as faces, each a list of facets: one for a planar face, several for a curved one.</summary>
    Public Class Solid3d
        Inherits Entity
        Friend ReadOnly FaceFacets As New List(Of List(Of Point3dCollection))

        Public Sub New()
            MyBase.New("AcDb3dSolid", "3DSOLID")
        End Sub

        ''' <summary>A box centred on the origin.</summary>
        Public Sub CreateBox(lengthAlongX As Double, lengthAlongY As Double, lengthAlongZ As Double)
            Dim x = lengthAlongX / 2, y = lengthAlongY / 2, z = lengthAlongZ / 2
            Dim bottom = {New Point3d(-x, -y, -z), New Point3d(x, -y, -z), New Point3d(x, y, -z), New Point3d(-x, y, -z)}
            MakePrism(bottom, bottom.Select(Function(p) New Point3d(p.X, p.Y, z)).ToArray(), False)
        End Sub

        ''' <summary>A frustum centred on the origin along Z, its curved side held as 16 facets.</summary>
        Public Sub CreateFrustum(height As Double, xRadius As Double, yRadius As Double, topXRadius As Double)
            Dim angles = Enumerable.Range(0, 16).Select(Function(i) i * Math.PI / 8).ToArray()
            Dim topRatio = topXRadius / xRadius
            MakePrism(angles.Select(Function(a) New Point3d(xRadius * Math.Cos(a), yRadius * Math.Sin(a), -height / 2)).ToArray(),
                      angles.Select(Function(a) New Point3d(topRatio * xRadius * Math.Cos(a), topRatio * yRadius * Math.Sin(a), height / 2)).ToArray(), True)
        End Sub

        ''' <summary>A prism over the region's boundary, along Z; the taper is not applied.</summary>
        Public Sub Extrude(region As Region, height As Double, taperAngle As Double)
            MakePrism(region.Boundary.ToArray(), region.Boundary.Select(Function(p) New Point3d(p.X, p.Y, p.Z + height)).ToArray(), False)
        End Sub

        Private Sub MakePrism(bottom As Point3d(), top As Point3d(), curvedSide As Boolean)
            FaceFacets.Clear()
            Dim bottomFace As New Point3dCollection
            bottomFace.AddRange(bottom.Reverse())
            Dim topFace As New Point3dCollection
            topFace.AddRange(top)
            FaceFacets.Add(New List(Of Point3dCollection) From {bottomFace})
            FaceFacets.Add(New List(Of Point3dCollection) From {topFace})
            Dim side As New List(Of Point3dCollection)
            For i = 0 To bottom.Length - 1
                Dim j = (i + 1) Mod bottom.Length
                side.Add(New Point3dCollection From {bottom(i), bottom(j), top(j), top(i)})
            Next
            If curvedSide Then
                FaceFacets.Add(side)
            Else
                FaceFacets.AddRange(side.Select(Function(facet) New List(Of Point3dCollection) From {facet}))
            End If
        End Sub

        Friend Overrides Function Points() As IEnumerable(Of Point3d)
            Return FaceFacets.SelectMany(Function(face) face.SelectMany(Function(facet) facet))
        End Function
    End Class

    Public Class Transaction
        Inherits DisposableWrapper

        ''' <summary>
        ''' The mode is ignored and a null id gives Nothing here, where the host opens the object
        ''' read-only or for write and throws for a null or erased id.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.Target
        End Function

        ''' <summary>
        ''' Changes are made straight to the objects, so leaving a transaction without Commit keeps
        ''' them here, whereas the host rolls them back.
        ''' </summary>
        Public Sub Commit()
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction()
        End Function
    End Class

    Public Class Database
        Inherits DisposableWrapper
        Private ReadOnly pLayers As New Dictionary(Of String, LayerTableRecord)

        ''' <summary>The drawing's file; the stand-in writes none, so it is set directly.</summary>
        Public Property Filename As String = ""
        Public ReadOnly Property TransactionManager As New TransactionManager
        Public ReadOnly Property BlockTableId As ObjectId
        ''' <summary>The model space's BlockTableRecord.</summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId

        ''' <summary>
        ''' Both arguments are ignored and only a block table and model space are made, whereas the
        ''' host's default drawing also holds layer 0, paper space and the other tables.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            Dim blockTable As New BlockTable With {.OwnerDatabase = Me}
            BlockTableId = blockTable.ObjectId
            CurrentSpaceId = blockTable.Add(New BlockTableRecord With {.Name = "*Model_Space"})
        End Sub

        Friend Function LayerId(name As String) As ObjectId
            If Not pLayers.ContainsKey(name) Then pLayers.Add(name, New LayerTableRecord With {.OwnerDatabase = Me})
            Return pLayers(name).ObjectId
        End Function
    End Class
End Namespace
