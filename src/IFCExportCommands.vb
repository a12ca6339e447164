Imports Bricscad.ApplicationServices
Imports Bricscad.Runtime
Imports Teigha.DatabaseServices

''' <summary>
''' The commands that the host calls.
''' </summary>
Public Class IFCExportCommands

    ''' <summary>
    ''' Exports the objects of the current space; the .ifc file lands beside the drawing.
    ''' </summary>
    <CommandMethod("OOCIFCEXPORT")>
    Public Sub OocIfcExport()
        Dim AcadDoc As Document = Application.DocumentManager.MdiActiveDocument
        Using TrAct As Transaction = AcadDoc.Database.TransactionManager.StartTransaction()
            Dim ObjIDs As New ObjectIdCollection()
            For Each objID As ObjectId In DirectCast(TrAct.GetObject(AcadDoc.Database.CurrentSpaceId, OpenMode.ForRead), BlockTableRecord)
                ObjIDs.Add(objID)
            Next
            IFCExport_OOC.IfcExport(AcadDoc, TrAct, ObjIDs, New Dictionary(Of ObjectId, Dictionary(Of String, Object)), False, 0.0)
            TrAct.Commit()
        End Using
    End Sub

End Class
