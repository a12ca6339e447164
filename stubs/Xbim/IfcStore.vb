' Replacement for the Xbim toolkit: the model, its transactions and the STEP (ISO 10303-21) writer.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Xbim.Common
Imports Xbim.Common.Step21
Imports Xbim.Ifc4x3.MeasureResource
Imports Xbim.IO

Namespace Xbim.Common
    Public Enum ProjectUnits
        SIUnitsUK
    End Enum

    Public Interface ITransaction
        Inherits IDisposable
        Sub Commit()
    End Interface

    ''' <summary>
    ''' One instance of the model. StepAttributes lists its explicit attributes in schema order,
    ''' inherited ones first.
    ''' </summary>
    Public MustInherit Class PersistEntity
        ''' <summary>Stands for a derived attribute, written as *.</summary>
        Friend Shared ReadOnly Derived As New Object
        Friend Property Model As Ifc.IfcStore
        Public Property EntityLabel As Integer
        Friend MustOverride Function StepAttributes() As Object()
    End Class

    ''' <summary>A value of a defined type, such as a measure or IfcText.</summary>
    Public MustInherit Class ExpressValue
        Protected Sub New(value As Object)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As Object
    End Class
End Namespace

Namespace Xbim.Common.Step21
    Public Enum XbimSchemaVersion
        Ifc4x3
    End Enum
End Namespace

Namespace Xbim.IO
    Public Enum XbimStoreType
        InMemoryModel
    End Enum
End Namespace

Namespace Xbim.Ifc
    Public Class IfcStore
        Implements IDisposable

        Public ReadOnly Property Instances As InstanceCollection

        Private Sub New()
            Instances = New InstanceCollection(Me)
        End Sub

        ''' <summary>
        ''' Both arguments are ignored: the model always lives in memory, and SaveAs always declares
        ''' the IFC4X3_ADD2 schema.
        ''' </summary>
        Public Shared Function Create(schema As XbimSchemaVersion, storeType As XbimStoreType) As IfcStore
            Return New IfcStore()
        End Function

        Public Function BeginTransaction(Optional name As String = Nothing) As ITransaction
            Return New StoreTransaction(Instances.Items)
        End Function

        ''' <summary>Writes every instance that the model holds, one line each in creation order.</summary>
        Public Sub SaveAs(fileName As String)
            ' Labels are assigned only here, numbering instances 1 to n in creation order, whereas
            ' Xbim labels each instance when it is created.
            For i = 0 To Instances.Items.Count - 1
                Instances.Items(i).EntityLabel = i + 1
            Next
            ' The output is always STEP text, whatever the extension, whereas Xbim picks ifcXML or
            ' a zipped file from the extension.
            Dim text As New StringBuilder()
            text.AppendLine("ISO-10303-21;")
            text.AppendLine("HEADER;")
            text.AppendLine("FILE_DESCRIPTION(('ViewDefinition [ReferenceView]'),'2;1');")
            text.AppendLine("FILE_NAME(" & StepValue(Path.GetFileName(fileName)) & "," & StepValue(Date.Now.ToString("s")) & ",(''),(''),'','','');")
            text.AppendLine("FILE_SCHEMA(('IFC4X3_ADD2'));")
            text.AppendLine("ENDSEC;")
            text.AppendLine("DATA;")
            For Each entity In Instances.Items
                text.AppendLine("#" & entity.EntityLabel & "=" & entity.GetType().Name.ToUpperInvariant() & "(" &
                                String.Join(",", entity.StepAttributes().Select(AddressOf StepValue)) & ");")
            Next
            text.AppendLine("ENDSEC;")
            text.AppendLine("END-ISO-10303-21;")
            File.WriteAllText(fileName, text.ToString())
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Instances.Items.Clear()
        End Sub

        Private Shared Function StepValue(value As Object) As String
            Select Case True
                Case value Is Nothing
                    Return "$"
                Case value Is PersistEntity.Derived
                    Return "*"
                Case TypeOf value Is PersistEntity
                    Return "#" & DirectCast(value, PersistEntity).EntityLabel
                Case TypeOf value Is IfcValue
                    ' A select's value names its type.
                    Return value.GetType().Name.ToUpperInvariant() & "(" & StepValue(DirectCast(value, ExpressValue).Value) & ")"
                Case TypeOf value Is ExpressValue
                    Return StepValue(DirectCast(value, ExpressValue).Value)
                Case TypeOf value Is String
                    Dim text As New StringBuilder("'")
                    For Each c As Char In CStr(value)
                        If c = "'"c OrElse c = "\"c Then
                            text.Append(c, 2)
                        ElseIf AscW(c) < 32 OrElse AscW(c) > 126 Then
                            text.Append("\X2\").Append(AscW(c).ToString("X4")).Append("\X0\")
                        Else
                            text.Append(c)
                        End If
                    Next
                    Return text.Append("'"c).ToString()
                Case TypeOf value Is Boolean
                    Return If(CBool(value), ".T.", ".F.")
                Case TypeOf value Is Double
                    Dim real = CDbl(value).ToString("R", CultureInfo.InvariantCulture)
                    Dim exponent = real.IndexOf("E"c)
                    Dim mantissa = If(exponent < 0, real, real.Substring(0, exponent))
                    Return If(mantissa.Contains("."c), real, mantissa & "." & real.Substring(mantissa.Length))
                Case TypeOf value Is [Enum]
                    Return "." & value.ToString() & "."
                Case TypeOf value Is IEnumerable
                    Return "(" & String.Join(",", DirectCast(value, IEnumerable).Cast(Of Object)().Select(AddressOf StepValue)) & ")"
                Case Else
                    Return Convert.ToString(value, CultureInfo.InvariantCulture)
            End Select
        End Function

        Public Class InstanceCollection
            Friend ReadOnly Items As New List(Of PersistEntity)
            Private ReadOnly pModel As IfcStore

            Friend Sub New(model As IfcStore)
                pModel = model
            End Sub

            ''' <summary>
            ''' Instances can be created here without an open transaction, whereas Xbim's in-memory
            ''' model throws outside one.
            ''' </summary>
            Public Function [New](Of T As {PersistEntity, New})() As T
                Dim entity As New T With {.Model = pModel}
                Items.Add(entity)
                Return entity
            End Function

            Public Function [New](Of T As {PersistEntity, New})(initialiser As Action(Of T)) As T
                Dim entity = [New](Of T)()
                initialiser(entity)
                Return entity
            End Function

            Public Function OfType(Of T)() As IEnumerable(Of T)
                Return Items.OfType(Of T)()
            End Function
        End Class

        ''' <summary>Disposed without Commit, it takes the instances made since it began out of the model.</summary>
        Private Class StoreTransaction
            Implements ITransaction
            Private ReadOnly pItems As List(Of PersistEntity)
            Private ReadOnly pCountAtBegin As Integer
            Private pClosed As Boolean

            Friend Sub New(items As List(Of PersistEntity))
                pItems = items
                pCountAtBegin = items.Count
            End Sub

            Public Sub Commit() Implements ITransaction.Commit
                pClosed = True
            End Sub

            ''' <summary>
            ''' Only instances added since the transaction began are dropped, and changed attributes
            ''' of older instances stay, whereas Xbim's rollback undoes those changes too.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                If Not pClosed AndAlso pItems.Count > pCountAtBegin Then
                    pItems.RemoveRange(pCountAtBegin, pItems.Count - pCountAtBegin)
                End If
                pClosed = True
            End Sub
        End Class
    End Class
End Namespace
