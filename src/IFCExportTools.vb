' Converts drawing entities, read through a Teigha transaction, into IFC 4x3 faceted
' boundary-representation items inside an xBIM model. Solids, polyface meshes, 3D faces, TIN
' surfaces and regions are each broken into CADFace polygons that carry an RGB colour, and a
' CADObject holds the polygons of one entity. A block definition becomes a CADObjectSymbDef, which
' collects the CADObjects of its supported entities and builds a representation map and a
' placement from them. CADObjectSymbDefinitions keeps a shared dictionary of these definitions, so
' each block name and rounded X-scale pair is converted once until reset is called. IFC instances
' are created only when getIfcRepresentationItems or evalIfcRepresentationItems is called, and
' both cache their first result.
Imports Teigha.BoundaryRepresentation
Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports Xbim.Common
Imports Xbim.Ifc
Imports Xbim.Ifc4x3.GeometricConstraintResource
Imports Xbim.Ifc4x3.GeometricModelResource
Imports Xbim.Ifc4x3.GeometryResource
Imports Xbim.Ifc4x3.MeasureResource
Imports Xbim.Ifc4x3.PresentationAppearanceResource
Imports Xbim.Ifc4x3.RepresentationResource
Imports Xbim.Ifc4x3.TopologyResource

''' <summary>
''' The outer class has no fields of its own; it groups the colour helpers with the nested
''' conversion classes, which call getColor and createColorStyle directly.
''' </summary>
Public Class IFCExportTools

#Region "METHODE - Helper"

#Region "METHODE - Helper - getColor - Teigha Objekt"

    ''' <summary>
    ''' Returns the colour as a three-byte red, green, blue array. Every branch replaces the initial
    ''' grey. ByLayer reads the colour of the entity's layer. ByBlock with a source reference takes
    ''' the reference's colour. Every other case, including ByBlock without a reference, reads the
    ''' RGB values straight from the entity's own Color.
    ''' </summary>
    Public Shared Function getColor(ByRef TrAct As Transaction, ByRef Ent As Entity, Optional ByRef SourceBlRef As BlockReference = Nothing) As Byte()

        Dim EntColorByte As Byte() = New Byte() {128, 128, 128}
        If Ent.Color.ColorMethod = ColorMethod.ByLayer Then
            Dim TabEntLayer As LayerTableRecord = DirectCast(TrAct.GetObject(Ent.LayerId, OpenMode.ForRead), LayerTableRecord)
            EntColorByte = New Byte() {TabEntLayer.Color.Red, TabEntLayer.Color.Green, TabEntLayer.Color.Blue}
        ElseIf Ent.Color.ColorMethod = ColorMethod.ByBlock AndAlso SourceBlRef IsNot Nothing Then
            ' The recursion passes no source reference. If the reference is itself ByBlock, its
            ' own Color values are used rather than going up another level.
            EntColorByte = getColor(TrAct, SourceBlRef)
        Else
            If Ent.Color.ColorMethod = ColorMethod.ByAci Then
                EntColorByte = New Byte() {Ent.Color.Red, Ent.Color.Green, Ent.Color.Blue}
            Else
                EntColorByte = New Byte() {Ent.Color.Red, Ent.Color.Green, Ent.Color.Blue}
            End If
        End If
        Return EntColorByte
    End Function

#End Region
#Region "METHODE - Helper - getColor - Ifc Style"

    ''' <summary>
    ''' A new surface style is created on every call, even for a colour that is already in the
    ''' model. Each byte is divided by 255.0 to map 0–255 onto the 0.0–1.0 range, so 128 becomes
    ''' about 0.502. Side BOTH makes the colour apply to either face side.
    ''' </summary>
    Private Shared Function createColorStyle(ByRef Model As IfcStore, ByVal RGB As Byte()) As IfcSurfaceStyle

        Dim Style As IfcSurfaceStyle = Model.Instances.New(Of IfcSurfaceStyle)()
        Style.Side = IfcSurfaceSide.BOTH
        Dim ItemRendering As IfcSurfaceStyleRendering = Model.Instances.New(Of IfcSurfaceStyleRendering)()
        ItemRendering.SurfaceColour = Model.Instances.New(Of IfcColourRgb)(Sub(col)
                                                                              col.Red = RGB(0) / 255.0
                                                                              col.Green = RGB(1) / 255.0
                                                                              col.Blue = RGB(2) / 255.0
                                                                          End Sub)
        Style.Styles.Add(ItemRendering)
        Return Style
    End Function

#End Region

#End Region

#Region "CLASSES - CADFace"
    ''' <summary>
    ''' Pairs one polygon loop, in vertex order, with the colour it is exported in. Both values are
    ''' set only by the constructor.
    ''' </summary>
    Public Class CADFace
        Private pPnts As Point3dCollection = Nothing
        Private pCol As Byte() = New Byte() {128, 128, 128}

#Region "Main"

        Public Sub New(ByRef Pnts As Point3dCollection, Col As Byte())
            pPnts = Pnts
            pCol = Col
        End Sub

#End Region

#Region "Properties"
        Public ReadOnly Property VertexPoints As Point3dCollection
            Get
                Return pPnts
            End Get
        End Property
        Public ReadOnly Property FaceColor As Byte()
            Get
                Return pCol
            End Get
        End Property
#End Region

    End Class
#End Region
#Region "CLASSES - CADObject"

    ''' <summary>
    ''' Holds the polygons of a single drawing entity. Each constructor fills pFaces from one entity
    ''' type and then sets pIsValid, which is true only when at least one face was produced. The
    ''' pIsFrom flags record which constructor ran.
    ''' </summary>
    Public Class CADObject
        Private pFaces As List(Of CADFace) = Nothing
        Private pIsValid As Boolean = False
        ''' <summary>
        ''' Filled by the first call to getIfcRepresentationItems and returned unchanged afterwards.
        ''' </summary>
        Private pIfcRepItemsCached As List(Of IfcRepresentationItem) = Nothing
        Private pIsFromSolid As Boolean = False
        Private pIsFromPMesh As Boolean = False
        Private pIsFromFace As Boolean = False
        Private pIsFromTinSurface As Boolean = False
        Private pIsFromRegion As Boolean = False

        Private pSourceEntLayerName As String = ""

#Region "Main"

        Public Sub New(ByRef TrAct As Transaction, ByRef SolidObj As Solid3d, Optional ByRef SourceBlRef As BlockReference = Nothing)
            pIsFromSolid = True
            pSourceEntLayerName = SolidObj.Layer
            getDetailsFromSolid(TrAct, SolidObj, SourceBlRef)
            pIsValid = (pFaces IsNot Nothing AndAlso pFaces.Count > 0)
        End Sub

        ''' <summary>
        ''' Reads the mesh in two passes. The first pass gives each vertex record an ordinal and
        ''' merges records at identical positions. The second pass turns face records into polygons
        ''' through those ordinals. Meshes with fewer than three vertices produce no faces and stay
        ''' invalid.
        ''' </summary>
        Public Sub New(ByRef TrAct As Transaction, ByRef PMesh As PolyFaceMesh, Optional ByRef SourceBlRef As BlockReference = Nothing)
            pIsFromPMesh = True
            pSourceEntLayerName = PMesh.Layer
            If PMesh IsNot Nothing AndAlso PMesh.NumVertices > 2 Then
                If pFaces Is Nothing Then pFaces = New List(Of CADFace)
                ' VertexImportStep maps a vertex ordinal to a merged point index, and
                ' VerticeImportStepPoint maps each distinct position to the index it first
                ' received. Example: vertices A, B, A, C give ordinals 0–3 mapped to 0, 1, 0, 2,
                ' with A→0, B→1 and C→2.
                Dim VertexImportStep As New Dictionary(Of Integer, Integer)
                Dim VertexStepNum As Integer = 0

                Dim VerticeImportStepPoint As New Dictionary(Of Point3d, Integer)
                Dim VerticeImportStepPointIndex As Integer = 0
                For Each ObjId As ObjectId In PMesh
                    If ObjId.ObjectClass.Name = "AcDbPolyFaceMeshVertex" Then
                        Dim PM As PolyFaceMeshVertex = TryCast(TrAct.GetObject(ObjId, OpenMode.ForRead), PolyFaceMeshVertex)
                        Dim Pnt As Point3d = PM.Position
                        ' Positions are compared by exact Point3d equality, so points that differ
                        ' by any amount are kept separate.
                        If Not VerticeImportStepPoint.ContainsKey(Pnt) Then
                            VerticeImportStepPoint.Add(Pnt, VerticeImportStepPointIndex)
                            VertexImportStep.Add(VertexStepNum, VerticeImportStepPointIndex)
                            VerticeImportStepPointIndex += 1
                            VertexStepNum += 1
                        Else
                            VertexImportStep.Add(VertexStepNum, VerticeImportStepPoint(Pnt))
                            VertexStepNum += 1
                        End If
                    End If
                Next

                ' Inverts the position dictionary so a merged index can be turned back into its
                ' point.
                Dim VerticeImport As New Dictionary(Of Integer, Point3d)
                For Each p As KeyValuePair(Of Point3d, Integer) In VerticeImportStepPoint
                    VerticeImport.Add(p.Value, p.Key)
                Next

                For Each ObjId As ObjectId In PMesh
                    If ObjId.ObjectClass.Name = "AcDbFaceRecord" Then
                        Dim FR As FaceRecord = TrAct.GetObject(ObjId, OpenMode.ForRead)
                        ' The sign of a face-record index carries edge visibility, not position,
                        ' so only its absolute value is used to find the vertex.
                        Dim v0 As Integer = Math.Abs(FR.GetVertexAt(0))
                        Dim v1 As Integer = Math.Abs(FR.GetVertexAt(1))
                        Dim v2 As Integer = Math.Abs(FR.GetVertexAt(2))
                        Dim v3 As Integer = Math.Abs(FR.GetVertexAt(3))

                        ' Face-record indices are 1-based, and zero marks an unused corner. A face
                        ' needs its first three corners; a zero fourth corner gives a triangle.
                        ' Example: record 1, 2, -3, 0 resolves ordinals 0, 1, 2 into a triangle.
                        If v0 > 0 AndAlso v1 > 0 AndAlso v2 > 0 Then
                            Dim Pnts As New Point3dCollection
                            Pnts.Add(VerticeImport.Item(VertexImportStep.Item(v0 - 1)))
                            Pnts.Add(VerticeImport.Item(VertexImportStep.Item(v1 - 1)))
                            Pnts.Add(VerticeImport.Item(VertexImportStep.Item(v2 - 1)))
                            If v3 > 0 Then
                                Pnts.Add(VerticeImport.Item(VertexImportStep.Item(v3 - 1)))
                            End If
                            ' The colour is resolved again for every face record, so every face of
                            ' the mesh gets the same colour.
                            pFaces.Add(New CADFace(Pnts, getColor(TrAct, PMesh, SourceBlRef)))
                        End If
                    ElseIf ObjId.ObjectClass.Name = "AcDbPolyFaceMeshVertex" Then
                    End If
                Next

            End If
            pIsValid = (pFaces IsNot Nothing AndAlso pFaces.Count > 0)
        End Sub

        ''' <summary>
        ''' Builds a single polygon from the face's four stored corners. Three-corner faces repeat a
        ''' corner, and the distance test below drops that repeat.
        ''' </summary>
        Public Sub New(ByRef TrAct As Transaction, ByRef FaceObj As Teigha.DatabaseServices.Face, Optional ByRef SourceBlRef As BlockReference = Nothing)
            pIsFromFace = True
            pSourceEntLayerName = FaceObj.Layer
            If FaceObj IsNot Nothing Then
                If pFaces Is Nothing Then pFaces = New List(Of CADFace)
                Dim Pnts As New Point3dCollection
                Pnts.Add(FaceObj.GetVertexAt(0))
                Pnts.Add(FaceObj.GetVertexAt(1))
                Pnts.Add(FaceObj.GetVertexAt(2))
                ' The fourth corner is kept only if it lies more than 0.001 from the first and
                ' from the third; otherwise the face is exported as a triangle.
                If FaceObj.GetVertexAt(0).DistanceTo(FaceObj.GetVertexAt(3)) > 0.001 AndAlso FaceObj.GetVertexAt(2).DistanceTo(FaceObj.GetVertexAt(3)) > 0.001 Then Pnts.Add(FaceObj.GetVertexAt(3))
                pFaces.Add(New CADFace(Pnts, getColor(TrAct, FaceObj, SourceBlRef)))
            End If
            pIsValid = (pFaces IsNot Nothing AndAlso pFaces.Count > 0)
        End Sub

        ''' <summary>
        ''' Turns each TIN triangle into one face. The three corners are ordered by their polar
        ''' angle around the triangle's centroid in plan, so every loop runs counterclockwise when
        ''' seen from above, whatever order the triangulation stores them in.
        ''' </summary>
        Public Sub New(ByRef TrAct As Transaction, ByRef DgmObj As Bricscad.Civil.TinSurface, Optional ByRef SourceBlRef As BlockReference = Nothing)
            pIsFromTinSurface = True
            pSourceEntLayerName = DgmObj.Layer
            If DgmObj IsNot Nothing Then
                If pFaces Is Nothing Then pFaces = New List(Of CADFace)
                For Each dtTriangle In DgmObj.GetTriangles(False)

                    Dim Pnts As New Point3dCollection
                    Dim centroidX As Double
                    Dim centroidY As Double

                    Dim listPts As List(Of Point3d) = New List(Of Point3d) From {
                            dtTriangle.Vertex1.Location, dtTriangle.Vertex2.Location, dtTriangle.Vertex3.Location
                        }

                    ' Only X and Y feed the centroid, so the ordering ignores height.
                    centroidX = listPts.Average(Function(pt) pt.X)
                    centroidY = listPts.Average(Function(pt) pt.Y)

                    Dim polarAngle As System.Func(Of Point3d, Double) = Function(pt)
                                                                            Return Math.Atan2(pt.Y - centroidY, pt.X - centroidX)
                                                                        End Function

                    ' Example: with the centroid at the origin and corners at 90°, −30° and −150°,
                    ' the descending order is 90, −30, −150; adding it reversed gives −150, −30,
                    ' 90, which is counterclockwise.
                    Dim pOrdered As List(Of Point3d) = listPts.OrderByDescending(polarAngle).ToList()

                    ' The vertices are added in reverse order, from the lowest angle to the highest.
                    Pnts.Add(pOrdered(2))
                    Pnts.Add(pOrdered(1))
                    Pnts.Add(pOrdered(0))

                    pFaces.Add(New CADFace(Pnts, getColor(TrAct, DgmObj, SourceBlRef)))
                Next
            End If
            pIsValid = (pFaces IsNot Nothing AndAlso pFaces.Count > 0)
        End Sub

        ''' <summary>
        ''' Extrudes the region 0.001 high with no taper into a temporary solid, so the export holds
        ''' a thin slab with top, bottom and side faces. The region's resolved colour is written
        ''' onto the solid as explicit RGB before conversion, and the solid is disposed once its
        ''' faces are copied.
        ''' </summary>
        Public Sub New(ByRef TrAct As Transaction, ByRef RegionObj As Region, Optional ByRef SourceBlRef As BlockReference = Nothing)
            pIsFromRegion = True
            pSourceEntLayerName = RegionObj.Layer
            Dim Solid As New Solid3d
            Solid.Extrude(RegionObj, 0.001, 0)
            Dim bc As Byte() = getColor(TrAct, RegionObj, SourceBlRef)
            Solid.Color = Color.FromRgb(bc(0), bc(1), bc(2))
            ' No source reference is passed here; the colour was already resolved from the region
            ' and set on the solid.
            getDetailsFromSolid(TrAct, Solid)
            Solid.Dispose()
            pIsValid = (pFaces IsNot Nothing AndAlso pFaces.Count > 0)
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property isValid As Boolean
            Get
                Return pIsValid
            End Get
        End Property

#End Region

#Region "Methodes"

        ''' <summary>
        ''' Makes one IfcFacetedBrep per face, each with its own closed shell and its own colour
        ''' style. Points are scaled uniformly about the origin by Scale.X only, so with X = 2 the
        ''' point (1, 2, 3) becomes (2, 4, 6). The first result is cached, and later calls return it
        ''' whatever Model, DoubleSided or Scale they pass.
        ''' </summary>
        Public Function getIfcRepresentationItems(ByRef Model As IfcStore, DoubleSided As Boolean, Scale As Scale3d) As List(Of IfcRepresentationItem)
            If pIfcRepItemsCached IsNot Nothing Then Return pIfcRepItemsCached

            Dim Items As New List(Of IfcRepresentationItem)
            If pFaces IsNot Nothing AndAlso pFaces.Count > 0 Then
                Dim M As Matrix3d = Matrix3d.Scaling(Scale.X, Point3d.Origin)
                For Each Fc As CADFace In pFaces

                    ' A separate shell per face means a box-shaped solid of six planar faces
                    ' yields six breps, not one.
                    Dim ifcShell As IfcClosedShell = Model.Instances.New(Of IfcClosedShell)()
                    Dim ifcPolygon As IfcPolyLoop = Model.Instances.New(Of IfcPolyLoop)()
                    For Each ptf As Point3d In Fc.VertexPoints
                        Dim ptfs As Point3d = ptf.TransformBy(M)
                        ifcPolygon.Polygon.Add(Model.Instances.New(Of IfcCartesianPoint)(Sub(p1)
                                                                                             p1.SetXYZ(ptfs.X, ptfs.Y, ptfs.Z)
                                                                                         End Sub))
                    Next

                    Dim ifcOuterBound As IfcFaceOuterBound = Model.Instances.New(Of IfcFaceOuterBound)()
                    ifcOuterBound.Bound = ifcPolygon
                    ' Orientation True makes the loop's vertex order define the face normal.
                    ifcOuterBound.Orientation = True

                    Dim ifcFace As IfcFace = Model.Instances.New(Of IfcFace)()
                    ifcFace.Bounds.Add(ifcOuterBound)
                    ifcShell.CfsFaces.Add(ifcFace)

                    ' The second face repeats the loop in reverse, so its normal points the other
                    ' way and the polygon is visible from both sides.
                    If DoubleSided Then
                        Dim ifcPolygonDB As IfcPolyLoop = Model.Instances.New(Of IfcPolyLoop)()
                        For id As Integer = Fc.VertexPoints.Count - 1 To 0 Step -1
                            Dim ptf = Fc.VertexPoints(id)
                            Dim ptfs As Point3d = ptf.TransformBy(M)
                            ifcPolygonDB.Polygon.Add(Model.Instances.New(Of IfcCartesianPoint)(Sub(p1)
                                                                                                   p1.SetXYZ(ptfs.X, ptfs.Y, ptfs.Z)
                                                                                               End Sub))
                        Next

                        Dim ifcOuterBoundDB As IfcFaceOuterBound = Model.Instances.New(Of IfcFaceOuterBound)()
                        ifcOuterBoundDB.Bound = ifcPolygonDB
                        ifcOuterBoundDB.Orientation = True

                        Dim ifcFaceDB = Model.Instances.New(Of IfcFace)()
                        ifcFaceDB.Bounds.Add(ifcOuterBoundDB)
                        ifcShell.CfsFaces.Add(ifcFaceDB)
                    End If

                    Dim Brep As IfcFacetedBrep = Model.Instances.New(Of IfcFacetedBrep)()
                    Brep.Outer = ifcShell

                    ' The styled item is not added to Items. It exists in the model from
                    ' Instances.New and links the brep to its colour.
                    Dim Style As IfcStyledItem = Model.Instances.New(Of IfcStyledItem)
                    Style.Item = Brep
                    Style.Styles.Add(createColorStyle(Model, Fc.FaceColor))
                    Items.Add(Brep)
                Next
            End If

            pIfcRepItemsCached = Items

            Return Items
        End Function

#End Region

#Region "Helper"

        ''' <summary>
        ''' Resolves the colour once for all faces of the solid. A planar face with exactly one loop
        ''' of three or more vertices is copied as a polygon in loop vertex order. Any other face,
        ''' curved or with holes, is meshed into small elements that each become a face.
        ''' </summary>
        Private Sub getDetailsFromSolid(ByRef TrAct As Transaction,
                                        ByRef SolidObj As Solid3d,
                                        Optional ByRef SourceBlRef As BlockReference = Nothing)

            Dim ColB() As Byte = getColor(TrAct, SolidObj, SourceBlRef)

            Dim CADSol As New Brep(SolidObj)
            If pFaces Is Nothing Then pFaces = New List(Of CADFace)
            For Each Fc As Teigha.BoundaryRepresentation.Face In CADSol.Faces
                If TypeName(DirectCast(Fc.Surface, ExternalBoundedSurface).BaseSurface).ToUpper = "PLANE" AndAlso Fc.Loops.Count = 1 AndAlso Fc.Loops(0).Vertices.Count >= 3 Then
                    Dim Pnts = New Point3dCollection
                    For Each V As Teigha.BoundaryRepresentation.Vertex In Fc.Loops(0).Vertices
                        Pnts.Add(V.Point)
                    Next
                    pFaces.Add(New CADFace(Pnts, ColB))
                Else

                    Dim B As Brep = Fc.Brep
                    ' The mesh spacing comes from the bounding block of the Brep reached through
                    ' the face: one component from each direction, and a twentieth of that
                    ' vector's length. Example: components 10, 0 and 0 give a spacing of 0.5.
                    Dim MeshImportDensity As Vector3d = New Vector3d(B.BoundBlock.Direction1.X, B.BoundBlock.Direction2.Y, B.BoundBlock.Direction3.Z)
                    Using m2c As Mesh2dControl = New Mesh2dControl
                        m2c.MaxNodeSpacing = MeshImportDensity.Length / 20.0
                        m2c.MaxSubdivisions = 100
                        Using m2f As Mesh2dFilter = New Mesh2dFilter
                            m2f.Insert(Fc, m2c)
                            Using m2d As Mesh2d = New Mesh2d(m2f)
                                For Each el2d As Element2d In m2d.Element2ds
                                    Dim Pnts As Point3dCollection = New Point3dCollection
                                    For Each n As Node In el2d.Nodes
                                        Pnts.Add(n.Point)
                                        ' Nodes and elements are disposed as soon as their points
                                        ' are copied; only the Point3d values are kept.
                                        n.Dispose()
                                    Next
                                    pFaces.Add(New CADFace(Pnts, ColB))
                                    el2d.Dispose()
                                Next
                            End Using
                        End Using
                    End Using
                End If
            Next
            ' The Brep wrapper is released after all faces are read; the collected points do not
            ' depend on it.
            CADSol.Dispose()
        End Sub

#End Region
    End Class

#End Region

#Region "CLASSES - CADObjectSymbDef"

    ''' <summary>
    ''' Converts one block definition, at one scale of a source reference, into a set of CADObjects
    ''' that can be placed as a shared IFC representation map.
    ''' </summary>
    Public Class CADObjectSymbDef
        Private pKey As String = ""
        ''' <summary>
        ''' Shared across all instances and never reset, so indexes keep rising from 1 in creation
        ''' order across exports.
        ''' </summary>
        Private Shared pSymbDefNextIndex As Integer = 1
        Private pSymbDefIndex As Integer = -1
        ''' <summary>
        ''' Stays at its default value when no source reference is given, and is later passed to
        ''' every sub-object's scaling.
        ''' </summary>
        Private pScale As Scale3d
        Private pSubObjects As New List(Of CADObject)
        Private pIfcRepItemsCached As List(Of IfcRepresentationItem) = Nothing
        Private pIsValid As Boolean = False

        Private pRepMap As IfcRepresentationMap = Nothing
        Private pPlacement As IfcLocalPlacement = Nothing

        Private pIsFromTinSurface As Boolean = False
#Region "Main"

        ''' <summary>
        ''' Builds the key the same way as CADObjectSymbDefinitions, so the registry lookup matches
        ''' the stored entry. Valid, non-erased entities are dispatched by their class name. Only
        ''' solids, polyface meshes, 3D faces and qualifying TIN surfaces produce sub-objects;
        ''' nested block references and other classes add no geometry.
        ''' </summary>
        Public Sub New(ByRef TrAct As Transaction, ByRef BlDef As BlockTableRecord, ByRef SourceBlRef As BlockReference)
            pSymbDefIndex = pSymbDefNextIndex
            pSymbDefNextIndex += 1

            pKey = CADObjectSymbDefinitions.getKey(BlDef.Name, SourceBlRef)
            If SourceBlRef IsNot Nothing Then
                pScale = SourceBlRef.ScaleFactors
            End If
            For Each Ent As ObjectId In BlDef
                If Ent.IsValid AndAlso Ent.IsErased = False Then
                    Dim subObj As CADObject = Nothing
                    Select Case Ent.ObjectClass.Name
                        Case "AcDb3dSolid"
                            Dim Obj = TryCast(TrAct.GetObject(Ent, OpenMode.ForRead), Solid3d)
                            subObj = New CADObject(TrAct, Obj, SourceBlRef)
                        Case "AcDbPolyFaceMesh"
                            Dim Obj As PolyFaceMesh = TryCast(TrAct.GetObject(Ent, OpenMode.ForRead), PolyFaceMesh)
                            subObj = New CADObject(TrAct, Obj, SourceBlRef)
                        Case "AcDbFace"
                            Dim Obj As Teigha.DatabaseServices.Face = TryCast(TrAct.GetObject(Ent, OpenMode.ForRead), Teigha.DatabaseServices.Face)
                            subObj = New CADObject(TrAct, Obj, SourceBlRef)
                        Case "BsysCvDbTinSurface"
                            Dim Obj As Bricscad.Civil.TinSurface = TryCast(TrAct.GetObject(Ent, OpenMode.ForRead), Bricscad.Civil.TinSurface)
                            ' A TIN surface is used only when its Style value includes the bit 4.
                            ' The flag is set only when such a surface is added.
                            If (Obj.Style And 4) = 4 Then
                                subObj = New CADObject(TrAct, Obj, SourceBlRef)
                                pIsFromTinSurface = True
                            End If
                        Case "AcDbBlockReference"
                            Dim Obj As BlockReference = TryCast(TrAct.GetObject(Ent, OpenMode.ForRead), BlockReference)
                            If Not Obj.Layer.ToUpper = "ASHADE" AndAlso Obj.Name = "RM_SDB" Then
                                Debug.Print("XXXXXXXXXXXXX")
                            End If
                        Case Else
                            Debug.Print("XXXXXXXXXXXXX")
                    End Select
                    If subObj IsNot Nothing Then
                        pSubObjects.Add(subObj)
                    End If
                End If
            Next

            ' The definition counts as valid only when at least one supported entity produced a
            ' sub-object.
            pIsValid = (pSubObjects IsNot Nothing AndAlso pSubObjects.Count > 0)
        End Sub
#End Region

#Region "Properties"
        Public ReadOnly Property Key As String
            Get
                Return pKey
            End Get
        End Property
        Public ReadOnly Property SubObjects As List(Of CADObject)
            Get
                Return pSubObjects
            End Get
        End Property
        Public ReadOnly Property isValid As Boolean
            Get
                Return pIsValid
            End Get
        End Property
        Public ReadOnly Property RepMap As IfcRepresentationMap
            Get
                Return pRepMap
            End Get
        End Property
        Public ReadOnly Property Placement As IfcLocalPlacement
            Get
                Return pPlacement
            End Get
        End Property
        Public ReadOnly Property isFromTinSurface As Boolean
            Get
                Return pIsFromTinSurface
            End Get
        End Property

#End Region

#Region "Methodes"
        ''' <summary>
        ''' Collects the items of every sub-object at this definition's scale, puts them into one
        ''' "Brep" shape representation in the given context, and wraps that in a representation map
        ''' with its origin at (0, 0, 0). It also creates a separate local placement at the origin
        ''' with no parent. RepMap and Placement stay Nothing until this has run once. A cached call
        ''' returns the items without rebuilding either of them.
        ''' </summary>
        Public Function evalIfcRepresentationItems(ByRef Model As IfcStore, ByRef Context As IfcGeometricRepresentationContext, DoubleSided As Boolean) As List(Of IfcRepresentationItem)
            If pIfcRepItemsCached IsNot Nothing Then Return pIfcRepItemsCached

            Dim Items As New List(Of IfcRepresentationItem)
            If pSubObjects IsNot Nothing AndAlso pSubObjects.Count > 0 Then
                For Each SO As CADObject In pSubObjects
                    ' Each sub-object caches its own items, so the DoubleSided flag and scale from
                    ' its first call decide its geometry.
                    For Each Itm As IfcRepresentationItem In SO.getIfcRepresentationItems(Model, DoubleSided, pScale)
                        Items.Add(Itm)
                    Next
                Next
            End If
            pIfcRepItemsCached = Items

            Dim Placement3D As IfcAxis2Placement3D = Model.Instances.New(Of IfcAxis2Placement3D)()
            Placement3D.Location = Model.Instances.New(Of IfcCartesianPoint)(Sub(p) p.SetXYZ(0.0, 0.0, 0.0))
            Dim rep As IfcShapeRepresentation = Model.Instances.New(Of IfcShapeRepresentation)()
            rep.ContextOfItems = Context
            rep.RepresentationType = "Brep"
            rep.Items.AddRange(pIfcRepItemsCached)
            pRepMap = Model.Instances.New(Of IfcRepresentationMap)()
            pRepMap.MappingOrigin = Placement3D
            pRepMap.MappedRepresentation = rep

            pPlacement = Model.Instances.New(Of IfcLocalPlacement)()
            Dim ifcPlacement3DGp As IfcAxis2Placement3D = Model.Instances.New(Of IfcAxis2Placement3D)()
            ifcPlacement3DGp.Location = Model.Instances.New(Of IfcCartesianPoint)(Sub(p) p.SetXYZ(0.0, 0.0, 0.0))
            pPlacement.RelativePlacement = ifcPlacement3DGp

            Return pIfcRepItemsCached
        End Function
#End Region

    End Class

    ''' <summary>
    ''' A process-wide registry of block definitions, so identical block and scale pairs are
    ''' converted once and then reused.
    ''' </summary>
    Public Class CADObjectSymbDefinitions
        ''' <summary>
        ''' Shared by all callers and kept between exports until reset replaces it with an empty
        ''' dictionary.
        ''' </summary>
        Private Shared pCADObjectSymbDefList As New Dictionary(Of String, CADObjectSymbDef)
        Public Shared Sub reset()
            pCADObjectSymbDefList = New Dictionary(Of String, CADObjectSymbDef)
        End Sub
        Public Shared ReadOnly Property SymbDefList As Dictionary(Of String, CADObjectSymbDef)
            Get
                Return pCADObjectSymbDefList
            End Get
        End Property
        ''' <summary>
        ''' Returns the stored definition for the key, or builds one. An invalid definition is not
        ''' stored, so the result is Nothing and the block is converted again on every later call
        ''' with the same key.
        ''' </summary>
        Public Shared Function getCreateSymbol(ByRef TrAct As Transaction, ByRef BlDef As BlockTableRecord, ByRef SourceBlRef As BlockReference) As CADObjectSymbDef
            getCreateSymbol = Nothing
            Dim Key As String = getKey(BlDef.Name, SourceBlRef)
            If pCADObjectSymbDefList Is Nothing OrElse Not pCADObjectSymbDefList.ContainsKey(Key) Then
                Dim DefTmp As New CADObjectSymbDef(TrAct, BlDef, SourceBlRef)
                If DefTmp IsNot Nothing AndAlso DefTmp.isValid Then
                    If pCADObjectSymbDefList Is Nothing Then pCADObjectSymbDefList = New Dictionary(Of String, CADObjectSymbDef)
                    ' DefTmp.Key equals Key because both come from getKey with the same arguments.
                    pCADObjectSymbDefList.Add(DefTmp.Key, DefTmp)
                    getCreateSymbol = DefTmp
                End If
            Else
                getCreateSymbol = pCADObjectSymbDefList(Key)
            End If

        End Function
        ''' <summary>
        ''' Combines the block name with the reference's X scale, rounded to two decimals, with the
        ''' point replaced by an underscore. Example: "Tree" at X scale 2.347 gives "Tree
        ''' (Scale:2_35)", and at 1.0 gives "Tree (Scale:1)". References that differ only in Y or Z
        ''' scale share one key.
        ''' </summary>
        Public Shared Function getKey(BlockName As String, ByRef SourceBlRef As BlockReference) As String
            getKey = BlockName & " (Scale:" & Math.Round(SourceBlRef.ScaleFactors.X, 2).ToString.Replace(".", "_") & ")"
        End Function
    End Class

#End Region

End Class
