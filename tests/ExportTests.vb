Imports System.IO
Imports System.Text.RegularExpressions
Imports Bricscad.ApplicationServices
Imports Bricscad.Civil
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.IFCExport
Imports Xunit

' The export's symbol definitions and the console are shared by all tests.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ExportTests

    <Fact>
    Public Sub CommandExportsEachHandledObjectOfTheActiveDrawing()
        Dim folder = Directory.CreateTempSubdirectory().FullName
        ' Main writes park.ifc into the given folder; three mapped items over two representation
        ' maps means at least one map is reused by more than one mapped item.
        Example.Program.Main({folder})
        Dim text = File.ReadAllText(Path.Combine(folder, "park.ifc"))
        Assert.Equal(8, Regex.Matches(text, "=IFCGEOGRAPHICELEMENT\(").Count)
        Assert.Equal(3, Regex.Matches(text, "=IFCMAPPEDITEM\(").Count)
        Assert.Equal(2, Regex.Matches(text, "=IFCREPRESENTATIONMAP\(").Count)
        ' Each face once: 18 for each frustum (two trunks, the bollard), 6 for each box (bench, lawn),
        ' 2 for the crowns, 2 for the mesh and 2 for the terrain.
        Assert.Equal(72, Regex.Matches(text, "=IFCFACE\(").Count)
    End Sub

    <Fact>
    Public Sub ExportSortsObjectsIntoThemeSitesWithTheirAttributes()
        Dim drawing As New Drawing()
        ' The first box carries a theme and a depth of "5" given as text, while the second has no
        ' attributes, which must send it to the site named Global with no property relation of its
        ' own.
        drawing.Attributes.Add(drawing.Add(Drawing.Box(1)), New Dictionary(Of String, Object) From {{"OOCIFCThemeDesc", "Wasser"}, {"Tiefe", "5"}})
        drawing.Add(Drawing.Box(1))
        Assert.True(drawing.Export())
        Dim text = File.ReadAllText(drawing.IfcFile)
        For Each theme In {"Wasser", "Global"}
            ' The site's label is found through its Name, and the next pattern then requires a
            ' containment relation whose element list holds exactly one label and whose structure
            ' is that site.
            Dim site = Regex.Match(text, "#(\d+)=IFCSITE\('[^']+',\$,'OoC Infrastruktur - " & theme & "'").Groups(1).Value
            Assert.Matches("=IFCRELCONTAINEDINSPATIALSTRUCTURE\([^(]*\(#\d+\),#" & site & "\);", text)
        Next
        ' The set must list exactly two properties, and the text "5" must be written as the
        ' integer IFCINTEGER(5).
        Assert.Matches("=IFCPROPERTYSET\('[^']+',\$,'OoC PropertySet',\$,\(#\d+,#\d+\)\);", text)
        Assert.Contains("=IFCPROPERTYSINGLEVALUE('Tiefe',$,IFCINTEGER(5),$);", text)
        Assert.Equal(1, drawing.Count("IFCRELDEFINESBYPROPERTIES"))
    End Sub

    <Fact>
    Public Sub CreateSignWritesTheSign()
        Dim file = Path.Combine(Directory.CreateTempSubdirectory().FullName, "sign.ifc")
        IFCTrafficSign.createSign(file)
        Dim text = IO.File.ReadAllText(file)
        Assert.Matches("=IFCSIGN\('[^']+',\$,'Einfahrt verboten',\$,\$,\$,#\d+,\$,\$\);", text)
        ' 300 and 10 appear as "300." and "10." because the writer always gives a real a decimal
        ' point.
        Assert.Matches("=IFCCIRCLEPROFILEDEF\(\.AREA\.,\$,\$,300\.\);", text)
        Assert.Matches("=IFCEXTRUDEDAREASOLID\(#\d+,\$,#\d+,10\.\);", text)
        Assert.Contains("=IFCDIRECTION((0.,0.,1.));", text)
        Assert.Equal(2, Regex.Matches(text, "=IFCRELAGGREGATES\(").Count)
    End Sub

    <Fact>
    Public Sub TiltedBlockReferenceIsMappedInThePlaneOfItsNormal()
        Dim drawing As New Drawing()
        Dim tree = drawing.Block("Baum", Drawing.Box(1))
        drawing.Add(New BlockReference(New Point3d(2, 0, 0), tree.ObjectId) With {.Normal = New Vector3d(1, 0, 0)})
        Assert.True(drawing.Export())
        Dim text = File.ReadAllText(drawing.IfcFile)
        ' The three groups pick Axis1, Axis2 and Axis3 out of the operator, skipping LocalOrigin
        ' and the $ of Scale.
        Dim axes = Regex.Match(text, "=IFCCARTESIANTRANSFORMATIONOPERATOR3D\(#(\d+),#(\d+),#\d+,\$,#(\d+)\);").Groups
        ' With the normal along world X, the expected Axis3 is that normal, (1,0,0), while the
        ' block's own X and Y axes map to world Y (0,1,0) and world Z (0,0,1).
        Assert.Equal({"(0.,1.,0.)", "(0.,0.,1.)", "(1.,0.,0.)"}, {1, 2, 3}.Select(Function(i) Regex.Match(text, "#" & axes(i).Value & "=IFCDIRECTION\((\(.*\))\);").Groups(1).Value))
    End Sub

    <Fact>
    Public Sub FlatErasedAndUnshownObjectsAreLeftOut()
        Dim drawing As New Drawing()
        Dim slab = drawing.Block("Platte", New Face(New Point3d(0, 0, 0), New Point3d(1, 0, 0), New Point3d(1, 1, 0), New Point3d(0, 1, 0)))
        drawing.Add(New BlockReference(Point3d.Origin, slab.ObjectId))
        drawing.Add(Drawing.Line(1, 1))
        Dim erased = Drawing.Box(1)
        drawing.Add(erased)
        erased.Erase()
        Dim terrain As New TinSurface
        terrain.AddTriangle(New Point3d(0, 0, 0), New Point3d(1, 0, 1), New Point3d(0, 1, 0))
        drawing.Add(terrain)
        ' Of the five objects added, only this last box is expected to become a geographic
        ' element.
        drawing.Add(Drawing.Box(1))
        Assert.True(drawing.Export())
        Assert.Equal(1, drawing.Count("IFCGEOGRAPHICELEMENT"))
    End Sub

    <Fact>
    Public Sub MinHeightKeepsObjectsWhoseTopReachesIt()
        Dim drawing As New Drawing()
        ' Box(2) has its top at 1 and reaches minHeight 1, while Box(1) tops out at 0.5, so
        ' exactly one element remains.
        drawing.Add(Drawing.Box(2))
        drawing.Add(Drawing.Box(1))
        Assert.True(drawing.Export(minHeight:=1))
        Assert.Equal(1, drawing.Count("IFCGEOGRAPHICELEMENT"))
    End Sub

    <Fact>
    Public Sub UnsupportedTypeIsReportedAndTheExportGoesOn()
        Dim drawing As New Drawing()
        drawing.Add(Drawing.Line(0, 1))
        drawing.Add(Drawing.Box(1))
        Dim original = Console.Out
        Dim output As New StringWriter()
        ' Output is captured so the message can be checked, and Finally restores the console even
        ' if the export throws, because later tests use it too.
        Console.SetOut(output)
        Try
            Assert.True(drawing.Export())
        Finally
            Console.SetOut(original)
        End Try
        ' The sloped line is reported by its type name, Polyline, and the box after it is still
        ' exported.
        Assert.Contains("Nicht unterstützter Objekttyp für IFC-Export: Polyline", output.ToString())
        Assert.Equal(1, drawing.Count("IFCGEOGRAPHICELEMENT"))
    End Sub

    <Fact>
    Public Sub NothingToExportNoDatabaseOrAFailedSaveGivesFalse()
        Dim drawing As New Drawing()
        drawing.Add(Drawing.Line(1, 1))
        ' A drawing with only a level line has nothing to export, so the result is False and no
        ' IFC file is written.
        Assert.False(drawing.Export())
        Assert.False(File.Exists(drawing.IfcFile))
        ' A document without a database must also give False rather than throw.
        Assert.False(IFCExport_OOC.IfcExport(New Document(Nothing), drawing.Transaction, drawing.Ids, drawing.Attributes, False, 0.0))
        Dim blocked As New Drawing()
        blocked.Add(Drawing.Box(1))
        ' A folder at the IFC file's path makes the save fail, which must also come out as False.
        Directory.CreateDirectory(blocked.IfcFile)
        Assert.False(blocked.Export())
    End Sub

End Class
