Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.IFCExport
Imports Xbim.Ifc4x3.GeometricModelResource
Imports Xbim.Ifc4x3.PresentationAppearanceResource
Imports Xunit

Public Class RuleTests

    <Fact>
    Public Sub DiscardedModelWritesNoFileAndAnExistingFileIsKept()
        ' The file goes in a new temporary directory, so it cannot exist before the first save
        ' attempt.
        Dim file = IO.Path.Combine(IO.Directory.CreateTempSubdirectory().FullName, "discarded.ifc")
        Dim model As New IFCExport_Base4x3(True)
        model.getCreateSite("Park")
        ' Once closeAndDiscard has returned True, a later closeAndSave on the same model returns
        ' False and writes no file.
        Assert.True(model.closeAndDiscard())
        Assert.False(model.closeAndSave(file, True))
        Assert.False(IO.File.Exists(file))
        ' This file already exists, so the next call checks that closeAndSave with False as its
        ' second argument returns False and leaves the old content unchanged.
        IO.File.WriteAllText(file, "kept")
        Assert.False(New IFCExport_Base4x3(True).closeAndSave(file, False))
        Assert.Equal("kept", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub PropertyValuesAreTypedAndEmptyOrNothingGivesNoSet()
        Dim model As New IFCExport_Base4x3(True)
        ' String values are typed by their text: "5" gives IfcInteger, "2.5" IfcReal, "True"
        ' IfcBoolean and anything else IfcText, in the dictionary's order.
        Dim props = model.getPropertiesAsIfcPropertySet("P", New Dictionary(Of String, Object) From {{"a", "5"}, {"b", "2.5"}, {"c", "True"}, {"d", "abc"}})
        Assert.Equal({"IfcInteger", "IfcReal", "IfcBoolean", "IfcText"}, props.HasProperties.Select(Function(p) p.NominalValue.GetType().Name))
        ' An empty dictionary gives Nothing, not an empty set, and so does one whose only value is
        ' Nothing.
        Assert.Null(model.getPropertiesAsIfcPropertySet("P", New Dictionary(Of String, Object)))
        Assert.Null(model.getPropertiesAsIfcPropertySet("P", New Dictionary(Of String, Object) From {{"a", Nothing}}))
    End Sub

    <Fact>
    Public Sub SitesAreMadeOncePerNameWithTheirRelation()
        Dim model As New IFCExport_Base4x3(True)
        ' Until a site of that name is created, asking for its relation throws
        ' KeyNotFoundException.
        Assert.Throws(Of KeyNotFoundException)(Function() model.getSiteRelation("Park"))
        Dim site = model.getCreateSite("Park")
        ' A second call with the same name returns the same site object, and the relation found by
        ' that name points to it.
        Assert.Same(site, model.getCreateSite("Park"))
        Assert.Same(site, model.getSiteRelation("Park").RelatingStructure)
    End Sub

    ''' <summary>The outer loop of each face that the object gives, as its points "(x,y,z)" one after another.</summary>
    Private Shared Function Polygons(cadObject As IFCExportTools.CADObject, doubleSided As Boolean) As String()
        ' Cast throws if any item is not an IfcFacetedBrep, and a unit scale leaves the
        ' coordinates as they were drawn.
        Dim items = cadObject.getIfcRepresentationItems(New IFCExport_Base4x3(True).IfcModel, doubleSided, New Scale3d(1, 1, 1))
        ' Only the first bound of each face is read, and each point's coordinates are joined by
        ' commas.
        Return items.Cast(Of IfcFacetedBrep)().SelectMany(Function(b) b.Outer.CfsFaces).Select(
            Function(f) String.Concat(f.Bounds(0).Bound.Polygon.Select(Function(p) "(" & String.Join(",", p.Coordinates.Select(Function(c) c.Value)) & ")"))).ToArray()
    End Function

    <Fact>
    Public Sub PolyFaceMeshSharesVerticesAndReadsTrianglesAndInvisibleEdges()
        Dim drawing As New Drawing()
        Dim mesh As New PolyFaceMesh
        drawing.Add(mesh)
        ' The fourth vertex repeats the first corner as a separate vertex, so index 4 and index 1
        ' give the same point.
        For Each corner In {New Point3d(0, 0, 0), New Point3d(1, 0, 0), New Point3d(1, 1, 0), New Point3d(0, 0, 0), New Point3d(0, 1, 1)}
            mesh.AppendVertex(New PolyFaceMeshVertex(corner))
        Next
        ' Face record indices start at 1, and a trailing 0 makes a triangle: vertices 1, 2 and 3
        ' give (0,0,0)(1,0,0)(1,1,0).
        mesh.AppendFaceRecord(New FaceRecord(1, 2, 3, 0))
        ' The negative index -3 still names vertex 3, so the record 2, -3, 5, 4 gives
        ' (1,0,0)(1,1,0)(0,1,1)(0,0,0).
        mesh.AppendFaceRecord(New FaceRecord(2, -3, 5, 4))
        Assert.Equal({"(0,0,0)(1,0,0)(1,1,0)", "(1,0,0)(1,1,0)(0,1,1)(0,0,0)"}, Polygons(New IFCExportTools.CADObject(drawing.Transaction, mesh), False))
    End Sub

    <Fact>
    Public Sub FaceWithRepeatedCornerIsATriangleAndDoubleSidedAddsItReversed()
        Dim drawing As New Drawing()
        Dim face As New Face(New Point3d(0, 0, 0), New Point3d(1, 0, 0), New Point3d(0, 1, 0), New Point3d(0, 0, 0))
        drawing.Add(face)
        ' The fourth corner equals the first, so the face is read as a triangle, and doubleSided
        ' True adds a second polygon with the points reversed.
        Assert.Equal({"(0,0,0)(1,0,0)(0,1,0)", "(0,1,0)(1,0,0)(0,0,0)"}, Polygons(New IFCExportTools.CADObject(drawing.Transaction, face), True))
        ' A fourth corner equal to the third is dropped too, and doubleSided False gives only one
        ' polygon.
        Dim repeatsThird As New Face(New Point3d(0, 0, 0), New Point3d(1, 0, 0), New Point3d(0, 1, 0), New Point3d(0, 1, 0))
        drawing.Add(repeatsThird)
        Assert.Equal({"(0,0,0)(1,0,0)(0,1,0)"}, Polygons(New IFCExportTools.CADObject(drawing.Transaction, repeatsThird), False))
    End Sub

    <Fact>
    Public Sub ColourComesFromTheLayerOrTheBlockReference()
        Dim drawing As New Drawing()
        Dim solid = Drawing.Box(1)
        drawing.Add(solid)
        DirectCast(drawing.Transaction.GetObject(solid.LayerId, OpenMode.ForWrite), LayerTableRecord).Color = Color.FromRgb(10, 20, 30)
        ' This test leaves the solid's own colour as created, and getColor returns the layer's RGB
        ' 10, 20, 30.
        Assert.Equal(New Byte() {10, 20, 30}, IFCExportTools.getColor(drawing.Transaction, solid))

        ' ByBlock makes the colour come from the block reference passed as the third argument,
        ' giving 1, 2, 3.
        solid.Color = Color.FromColorIndex(ColorMethod.ByBlock, 0)
        Dim reference As New BlockReference(Point3d.Origin, Nothing) With {.Color = Color.FromRgb(1, 2, 3)}
        Assert.Equal(New Byte() {1, 2, 3}, IFCExportTools.getColor(drawing.Transaction, solid, reference))
        Dim model As New IFCExport_Base4x3(True)
        Call New IFCExportTools.CADObject(drawing.Transaction, solid, reference).getIfcRepresentationItems(model.IfcModel, False, New Scale3d(1, 1, 1))
        ' Each IfcColourRgb created holds the byte divided by 255, so a blue byte of 3 becomes
        ' 3/255.
        Assert.All(model.IfcModel.Instances.OfType(Of IfcColourRgb)(), Sub(c) Assert.Equal(3 / 255.0, c.Blue.Value))
    End Sub

    <Fact>
    Public Sub BlockSymbolsAreSharedPerScaleAndKeptOnlyWithGeometry()
        Dim drawing As New Drawing()
        Dim tree = drawing.Block("Baum", Drawing.Box(1))
        Dim outline = drawing.Block("Umriss", Drawing.Line(0, 1))
        ' The symbol list is shared between calls, so it is reset first to keep the count checked
        ' at the end from counting earlier symbols.
        IFCExportTools.CADObjectSymbDefinitions.reset()
        Dim symbol = IFCExportTools.CADObjectSymbDefinitions.getCreateSymbol(drawing.Transaction, tree, New BlockReference(Point3d.Origin, tree.ObjectId))
        ' A reference at another insertion point with the same scale gives the same symbol.
        Assert.Same(symbol, IFCExportTools.CADObjectSymbDefinitions.getCreateSymbol(drawing.Transaction, tree, New BlockReference(New Point3d(5, 0, 0), tree.ObjectId)))
        Dim larger As New BlockReference(Point3d.Origin, tree.ObjectId) With {.ScaleFactors = New Scale3d(1.456, 1.456, 1.456)}
        ' A scale of 1.456 gives a key with the scale rounded to two decimals and an underscore
        ' for the point: 1_46.
        Assert.Equal("Baum (Scale:1_46)", IFCExportTools.CADObjectSymbDefinitions.getCreateSymbol(drawing.Transaction, tree, larger).Key)
        ' A block holding only a line gives Nothing and no list entry, so the two entries are the
        ' unscaled "Baum" and the one at scale 1.456.
        Assert.Null(IFCExportTools.CADObjectSymbDefinitions.getCreateSymbol(drawing.Transaction, outline, New BlockReference(Point3d.Origin, outline.ObjectId)))
        Assert.Equal(2, IFCExportTools.CADObjectSymbDefinitions.SymbDefList.Count)
    End Sub

End Class
