' Stand-in for the BricsCAD host: the active document, the command attribute and the civil TIN surface.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Bricscad.ApplicationServices
    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database

        ''' <summary>
        ''' A document here wraps any database it is given and does not join the document
        ''' collection, unlike BricsCAD, where documents are only opened or created through the
        ''' document manager.
        ''' </summary>
        Public Sub New(database As Database)
            Me.Database = database
        End Sub
    End Class
End Namespace

Namespace Bricscad.Runtime
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class
End Namespace

Namespace Bricscad.Civil
    Public Class TinSurfaceVertex
        Public Property Location As Point3d
    End Class

    Public Class TinSurfaceTriangle
        Public Property Vertex1 As TinSurfaceVertex
        Public Property Vertex2 As TinSurfaceVertex
        Public Property Vertex3 As TinSurfaceVertex
    End Class

    ''' <summary>Style is a set of flags; 4 shows the triangles. AddTriangle is the stand-in's way to build one.</summary>
    Public Class TinSurface
        Inherits Entity
        Private ReadOnly pTriangles As New List(Of TinSurfaceTriangle)
        Public Property Style As Integer

        Public Sub New()
            MyBase.New("BsysCvDbTinSurface", "BSYSCVDBTINSURFACE")
        End Sub

        Public Sub AddTriangle(a As Point3d, b As Point3d, c As Point3d)
            pTriangles.Add(New TinSurfaceTriangle With {.Vertex1 = New TinSurfaceVertex With {.Location = a},
                           .Vertex2 = New TinSurfaceVertex With {.Location = b}, .Vertex3 = New TinSurfaceVertex With {.Location = c}})
        End Sub

        Public Function GetTriangles(visibleOnly As Boolean) As TinSurfaceTriangle()
            Return pTriangles.ToArray()
        End Function

        Friend Overrides Function Points() As IEnumerable(Of Point3d)
            Return pTriangles.SelectMany(Function(t) {t.Vertex1.Location, t.Vertex2.Location, t.Vertex3.Location})
        End Function
    End Class
End Namespace
