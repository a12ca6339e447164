' Builds an IFC 4x3 model in memory with the xbim toolkit and writes it to a file. initialize
' creates the store, opens one transaction that stays open for all later edits, and sets up the
' project with metre length units. getCreateSite and getPropertiesAsIfcPropertySet then add
' entities inside that transaction. Sites are cached by name together with a containment relation,
' so repeated calls reuse the same objects. closeAndSave commits and writes the file,
' closeAndDiscard drops the model, and after either one initialize must run again before more
' entities are added.
Imports Xbim.Common
Imports Xbim.Common.Step21
Imports Xbim.Ifc
Imports Xbim.Ifc4x3.Kernel
Imports Xbim.Ifc4x3.MeasureResource
Imports Xbim.Ifc4x3.PropertyResource
Imports XbimExchanger.IfcHelpers
Imports XbimExchanger.SegmentedPathHelpers

Imports TORTERIO.TORTERIOTools
Imports Xbim.Ifc4
Imports Xbim.Ifc4x3.GeometricModelResource
Imports Xbim.Ifc4x3.GeometryResource
Imports Xbim.Ifc4x3.ProductExtension
Imports Xbim.Ifc4x3.SharedBldgElements

Public Class IFCExport_Base4x3
    ''' <summary>
    ''' Single transaction opened in initialize and held until closeAndSave commits it or
    ''' closeAndDiscard disposes it uncommitted; every Instances.New call relies on it being open.
    ''' </summary>
    Private pIfcTrAct As Xbim.Common.ITransaction = Nothing
    Private pIfcModel As IfcStore = Nothing                 ' Pointer to the model, used for all I/O in the project.'
    Private pIfcProject As Xbim.Ifc4x3.Kernel.IfcProject = Nothing
    Private pIsInitialized As Boolean = False

    ''' <summary>
    ''' Both dictionaries use the site name as key and are filled together in getCreateSite, so a
    ''' name present in one is present in the other.
    ''' </summary>
    Private pIfcSites As Dictionary(Of String, Xbim.Ifc4x3.ProductExtension.IfcSite) = Nothing
    Private pIfcSiteRelations As Dictionary(Of String, Xbim.Ifc4x3.ProductExtension.IfcRelContainedInSpatialStructure) = Nothing

    ''' <summary>
    ''' With Init False the fields stay Nothing, and initialize must be called before any other
    ''' member.
    ''' </summary>
    Sub New(ByVal Init As Boolean)
        If Init Then
            initialize()
        End If
    End Sub

    'private Variable setzen und ifc-datei initialisieren
    Public Function initialize() As Boolean
        Dim aRet As Boolean = True
        Try
            'create IFC-Model
            pIfcModel = IfcStore.Create(XbimSchemaVersion.Ifc4x3, Xbim.IO.XbimStoreType.InMemoryModel)
            pIfcTrAct = pIfcModel.BeginTransaction

            pIfcProject = pIfcModel.Instances.New(Of Xbim.Ifc4x3.Kernel.IfcProject)
            pIfcProject.Initialize(ProjectUnits.SIUnitsUK)

            pIfcSites = New Dictionary(Of String, Xbim.Ifc4x3.ProductExtension.IfcSite)
            pIfcSiteRelations = New Dictionary(Of String, Xbim.Ifc4x3.ProductExtension.IfcRelContainedInSpatialStructure)

            'Units
            Dim aUnitAssignment As IfcUnitAssignment = pIfcModel.Instances.New(Of IfcUnitAssignment)()
            Dim aSIUnit As IfcSIUnit = pIfcModel.Instances.New(Of IfcSIUnit)()
            aSIUnit.UnitType = IfcUnitEnum.LENGTHUNIT
            aSIUnit.Name = IfcSIUnitName.METRE
            aUnitAssignment.Units.Add(aSIUnit)
            ' Assigning UnitsInContext replaces whatever units Initialize set, leaving only the
            ' metre length unit.
            pIfcProject.UnitsInContext = aUnitAssignment

            pIsInitialized = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei IFC-Instanz-Initialisierung", ex, TORTERIOMessaging.MsgTypes.Exception__Error__Warning__Info__Success, False, Nothing)
            aRet = False
        End Try

        Return aRet
    End Function

    Public Function closeAndSave(ByVal FileName As String, ByVal Overwrite As Boolean) As Boolean
        Dim aRet As Boolean = True
        Try
            ' Without Overwrite, an existing file is kept and the save fails.
            If Not Overwrite AndAlso System.IO.File.Exists(FileName) Then Throw New System.IO.IOException("Die Datei existiert bereits.")
            'transaction commit
            pIfcTrAct.Commit()
            'model speichern
            pIfcModel.SaveAs(FileName)
            ' After a successful save the transaction and model are released, so the instance
            ' cannot add entities until initialize runs again.
            pIfcTrAct.Dispose()
            pIfcTrAct = Nothing
            pIfcModel.Dispose()
            pIfcModel = Nothing
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler beim Schreiben der IFC-Datei '" + FileName + ".", ex, TORTERIOMessaging.MsgTypes.Exception__Error__Warning__Info__Success, False, Nothing)
            aRet = False
            ' Any failure, including an existing file when Overwrite is False, releases whatever
            ' is still held; the caller sees it only through the message and the False result.
            myFinalize()
        End Try
        pIsInitialized = False
        Return aRet
    End Function

    Public Function closeAndDiscard() As Boolean
        closeAndDiscard = True
        Try
            ' The transaction is disposed without Commit before the model is released. A second
            ' call finds pIfcTrAct Nothing, lands in the Catch and returns False.
            pIfcTrAct.Dispose()
            pIfcTrAct = Nothing
            pIfcModel.Dispose()
            pIfcModel = Nothing
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler beim Auflösen des IFC-Modells.", ex, TORTERIOMessaging.MsgTypes.Exception__Error__Warning__Info__Success, False, Nothing)
            closeAndDiscard = False
        End Try
        pIsInitialized = False
    End Function

    ''' <summary>
    ''' Releases the transaction and model only if they are still held, so it can follow a close
    ''' call without throwing.
    ''' </summary>
    Public Sub myFinalize()
        If Not (pIfcTrAct Is Nothing) Then
            pIfcTrAct.Dispose()
            pIfcTrAct = Nothing
        End If
        If Not (pIfcModel Is Nothing) Then
            pIfcModel.Dispose()
            pIfcModel = Nothing
        End If
        If Not (pIfcSites Is Nothing) Then
            pIfcSites.Clear()
            pIfcSites = Nothing
        End If
    End Sub

    Public ReadOnly Property IfcModel As IfcStore
        Get
            Return pIfcModel
        End Get
    End Property

    Public ReadOnly Property IfcProject As Xbim.Ifc4x3.Kernel.IfcProject
        Get
            Return pIfcProject
        End Get
    End Property

    Public Function getCreateSite(ByVal SiteName As String) As Xbim.Ifc4x3.ProductExtension.IfcSite
        Dim aSite As Xbim.Ifc4x3.ProductExtension.IfcSite = Nothing
        ' Lookup is by exact name: getCreateSite("A") twice returns the same IfcSite, while "a"
        ' creates a second one.
        If pIfcSites.ContainsKey(SiteName) Then
            aSite = pIfcSites.Item(SiteName)
        Else

            aSite = pIfcModel.Instances.New(Of Xbim.Ifc4x3.ProductExtension.IfcSite)
            aSite.Name = SiteName
            ' IfcRelAggregates places the new site directly under the project in the spatial
            ' hierarchy.
            Dim aRelAggr As Xbim.Ifc4x3.Kernel.IfcRelAggregates = pIfcModel.Instances.New(Of Xbim.Ifc4x3.Kernel.IfcRelAggregates)
            aRelAggr.RelatingObject = pIfcProject
            aRelAggr.RelatedObjects.Add(aSite)

            pIfcSites.Add(SiteName, aSite)

            'Site-to-Bauteil-Relation anlegen
            Dim aRel As IfcRelContainedInSpatialStructure = pIfcModel.Instances.New(Of IfcRelContainedInSpatialStructure)()
            aRel.RelatingStructure = aSite
            pIfcSiteRelations.Add(SiteName, aRel)
        End If
        Return aSite
    End Function

    Public Function getSiteRelation(ByVal SiteName As String) As Xbim.Ifc4x3.ProductExtension.IfcRelContainedInSpatialStructure
        ' Throws KeyNotFoundException unless getCreateSite was called with the same name first.
        Return pIfcSiteRelations.Item(SiteName)
    End Function

    Public Function getPropertiesAsIfcPropertySet(ByVal PropSetName As String, ByRef ObjAtts As Dictionary(Of String, Object)) As Xbim.Ifc4x3.Kernel.IfcPropertySet
        Dim aRet As Xbim.Ifc4x3.Kernel.IfcPropertySet = Nothing
        Try
            ' A Nothing or empty dictionary yields Nothing, not an empty property set.
            If Not ObjAtts Is Nothing AndAlso ObjAtts.Count > 0 Then
                aRet = pIfcModel.Instances.New(Of Xbim.Ifc4x3.Kernel.IfcPropertySet)(
                    Function(ps)
                        ps.Name = PropSetName
                        Return ps
                    End Function
                )

                For Each aPropEintrag As KeyValuePair(Of String, Object) In ObjAtts
                    aRet.HasProperties.Add(pIfcModel.Instances.New(Of IfcPropertySingleValue)(
                        Function(p)
                            p.Name = aPropEintrag.Key
                            'Use NominalValue implicitly setting in IfcValue of type
                            'see https://github.com/xBimTeam/XbimEssentials/wiki/BasicWalkthroughIFC4 (Section Using Guid)
                            Dim aPropErgInt As Integer = 0
                            ' Each value is tried as Integer, then Double, then Boolean, with text
                            ' as the fallback. "42" becomes IfcInteger, and so does "1" rather
                            ' than a Boolean; "True" becomes IfcBoolean and "abc" IfcText. Parsing
                            ' uses the current culture, so whether "3.5" becomes an IfcReal
                            ' depends on its decimal separator.
                            If Integer.TryParse(aPropEintrag.Value.ToString, aPropErgInt) Then
                                p.NominalValue = New IfcInteger(Integer.Parse(aPropEintrag.Value.ToString))
                            Else
                                Dim aPropErgReal As Double = 0.0
                                If Double.TryParse(aPropEintrag.Value.ToString, aPropErgReal) Then
                                    p.NominalValue = New IfcReal(Double.Parse(aPropEintrag.Value.ToString))
                                Else
                                    Dim aPropErgBool As Boolean = False
                                    If Boolean.TryParse(aPropEintrag.Value.ToString, aPropErgBool) Then
                                        p.NominalValue = New IfcBoolean(Boolean.Parse(aPropEintrag.Value.ToString))
                                    Else
                                        p.NominalValue = New IfcText(aPropEintrag.Value.ToString)
                                    End If
                                End If
                            End If
                            Return p
                        End Function
                    ))
                Next
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Attributauswertung (Attribute zu IFCProp", ex, TORTERIOMessaging.MsgTypes.Exception__Error__Warning__Info__Success, False, Nothing)
            ' A Nothing value in ObjAtts makes ToString throw, so Nothing is returned, while
            ' entities already created stay in the model.
            aRet = Nothing
        End Try
        Return aRet
    End Function


End Class
