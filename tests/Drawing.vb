Imports System.IO
Imports System.Text.RegularExpressions
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports TORTERIO.IFCExport

''' <summary>A drawing in the BricsCAD stand-in, exported by IfcExport and read back as text.</summary>
Public Class Drawing
    Public ReadOnly Database As New Database(True, True)
    Public ReadOnly Transaction As Transaction
    Public ReadOnly Space As BlockTableRecord
    Public ReadOnly Ids As New ObjectIdCollection
    Public ReadOnly Attributes As New Dictionary(Of ObjectId, Dictionary(Of String, Object))

    Public Sub New()
        ' A fresh temporary folder per drawing gives each test its own test.dwg, and IfcFile puts
        ' test.ifc beside it, so no test can see or block another test's output.
        Database.Filename = Path.Combine(Directory.CreateTempSubdirectory().FullName, "test.dwg")
        ' The transaction stays open for the object's whole life and is handed to IfcExport;
        ' nothing here commits or disposes it.
        Transaction = Database.TransactionManager.StartTransaction()
        Space = Transaction.GetObject(Database.CurrentSpaceId, OpenMode.ForWrite)
    End Sub

    ''' <summary>
    ''' Only entities added through Add land in Ids, the collection passed to IfcExport, so entities
    ''' that Block puts into a block definition are not in it.
    ''' </summary>
    Public Function Add(entity As Entity) As ObjectId
        Dim id = Space.AppendEntity(entity)
        Ids.Add(id)
        Return id
    End Function

    Public Function Block(name As String, ParamArray entities As Entity()) As BlockTableRecord
        Dim record As New BlockTableRecord With {.Name = name}
        DirectCast(Transaction.GetObject(Database.BlockTableId, OpenMode.ForWrite), BlockTable).Add(record)
        For Each entity In entities
            record.AppendEntity(entity)
        Next
        Return record
    End Function

    ''' <summary>A box centred on the origin, so its top lies at half its height.</summary>
    Public Shared Function Box(height As Double) As Solid3d
        Dim solid As New Solid3d
        solid.CreateBox(1, 1, height)
        Return solid
    End Function

    ''' <summary>
    ''' Two vertices, from (0,0,startZ) to (5,0,endZ): equal arguments such as Line(1,1) give a
    ''' level line, and different ones such as Line(0,1) give a sloped one.
    ''' </summary>
    Public Shared Function Line(startZ As Double, endZ As Double) As Polyline
        Dim result As New Polyline
        result.AddVertexAt(0, New Teigha.Geometry.Point3d(0, 0, startZ))
        result.AddVertexAt(1, New Teigha.Geometry.Point3d(5, 0, endZ))
        Return result
    End Function

    Public Function Export(Optional minHeight As Double = 0) As Boolean
        Return IFCExport_OOC.IfcExport(New Document(Database), Transaction, Ids, Attributes, False, minHeight)
    End Function

    Public ReadOnly Property IfcFile As String
        Get
            Return Path.ChangeExtension(Database.Filename, "ifc")
        End Get
    End Property

    ''' <summary>
    ''' The "=" before the type and "\(" after it count only entity lines of exactly that type, so
    ''' Count("IFCFACE") does not also count "=IFCFACEOUTERBOUND(".
    ''' </summary>
    Public Function Count(ifcType As String) As Integer
        Return Regex.Matches(File.ReadAllText(IfcFile), "=" & ifcType & "\(").Count
    End Function
End Class
