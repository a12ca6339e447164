' Does the host's part: builds a drawing in the BricsCAD stand-in, runs OOCIFCEXPORT on it as the
' host would, writes the traffic sign beside it and prints both paths.
Imports System.IO
Imports System.Reflection
Imports Bricscad.ApplicationServices
Imports Bricscad.Civil
Imports Bricscad.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.IFCExport

Public Module Program

    Public Sub Main(args As String())
        Dim folder = Path.GetFullPath(If(args.Length > 0, args(0), "."))
        Directory.CreateDirectory(folder)
        Dim db As New Database(True, True) With {.Filename = Path.Combine(folder, "park.dwg")}
        Using tr = db.TransactionManager.StartTransaction()
            Dim space As BlockTableRecord = tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite)

            ' A tree: a trunk and a 3D face for its crown, inserted twice at one scale and once at another.
            Dim tree As New BlockTableRecord With {.Name = "Baum"}
            DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForWrite), BlockTable).Add(tree)
            Dim trunk As New Solid3d
            trunk.CreateFrustum(3, 0.3, 0.3, 0.2)
            tree.AppendEntity(trunk)
            tree.AppendEntity(New Face(New Point3d(-1, 0, 1.5), New Point3d(1, 0, 1.5), New Point3d(0, 0, 3), New Point3d(-1, 0, 1.5)))
            space.AppendEntity(New BlockReference(New Point3d(0, 0, 1.5), tree.ObjectId))
            space.AppendEntity(New BlockReference(New Point3d(5, 0, 1.5), tree.ObjectId) With {.Rotation = Math.PI / 2})
            space.AppendEntity(New BlockReference(New Point3d(10, 0, 1.5), tree.ObjectId) With {.ScaleFactors = New Scale3d(1.5, 1.5, 1.5)})

            ' A lawn: a region bounded by a closed outline.
            Dim outline As New Polyline
            For Each corner In {New Point3d(0, 5, 0), New Point3d(10, 5, 0), New Point3d(10, 10, 0), New Point3d(0, 10, 0)}
                outline.AddVertexAt(0, corner)
            Next
            space.AppendEntity(DirectCast(Region.CreateFromCurves(New DBObjectCollection From {outline})(0), Region))

            ' A polyface mesh with a triangle and a quad.
            Dim mesh As New PolyFaceMesh
            space.AppendEntity(mesh)
            For Each corner In {New Point3d(20, 0, 0), New Point3d(22, 0, 0), New Point3d(22, 2, 1), New Point3d(20, 2, 1), New Point3d(21, -1, 0)}
                mesh.AppendVertex(New PolyFaceMeshVertex(corner))
            Next
            mesh.AppendFaceRecord(New FaceRecord(1, 5, 2, 0))
            mesh.AppendFaceRecord(New FaceRecord(1, 2, 3, 4))

            ' A terrain whose triangles are shown.
            Dim terrain As New TinSurface With {.Style = 4}
            terrain.AddTriangle(New Point3d(30, 0, 0), New Point3d(35, 0, 1), New Point3d(30, 5, 2))
            terrain.AddTriangle(New Point3d(35, 0, 1), New Point3d(35, 5, 0), New Point3d(30, 5, 2))
            space.AppendEntity(terrain)

            ' A bench and a bollard.
            Dim bench As New Solid3d
            bench.CreateBox(2, 0.5, 0.45)
            space.AppendEntity(bench)
            Dim bollard As New Solid3d
            bollard.CreateFrustum(1, 0.1, 0.1, 0.08)
            space.AppendEntity(bollard)

            ' A path rising in Z, a type that the export does not handle.
            Dim ramp As New Polyline
            ramp.AddVertexAt(0, New Point3d(0, -5, 0))
            ramp.AddVertexAt(1, New Point3d(10, -5, 1))
            space.AppendEntity(ramp)
            tr.Commit()
        End Using

        Application.DocumentManager.MdiActiveDocument = New Document(db)
        Dim command = GetType(IFCExportCommands).GetMethods().First(Function(m) m.GetCustomAttribute(Of CommandMethodAttribute)()?.GlobalName = "OOCIFCEXPORT")
        command.Invoke(New IFCExportCommands(), Nothing)
        Dim signFile = Path.Combine(folder, "verkehrszeichen.ifc")
        IFCTrafficSign.createSign(signFile)
        Console.WriteLine(Path.ChangeExtension(db.Filename, "ifc"))
        Console.WriteLine(signFile)
    End Sub

End Module
