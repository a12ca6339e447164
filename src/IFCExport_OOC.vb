Imports System.Collections.Generic
Imports System.Linq
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Reflection.Assembly

Imports Bricscad
Imports Bricscad.Civil
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Runtime

Imports Teigha
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.Colors
Imports Teigha.Runtime

Imports Xbim
Imports Xbim.Common
Imports Xbim.Ifc
Imports Xbim.Ifc4x3
Imports Xbim.Ifc4x3.Kernel
Imports Xbim.Ifc4x3.RepresentationResource
Imports Xbim.Ifc4x3.ProductExtension
Imports Xbim.Ifc4x3.MeasureResource
Imports Xbim.Ifc4x3.GeometryResource

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOCadTools

Public Class IFCExport_OOC

    ''' <summary>
    ''' This is the Z-extent threshold in drawing units that separates flat objects from 3D objects
    ''' during filtering.
    ''' </summary>
    Private Const Tolerance As Double = 0.0001  ' tolerance for >flat< stuff ;)
    Private Const SiteNameSurfaces As String = "TORTERIO OoC Geländeoberflächen"
    Private Const SiteNameSurfaceSingle As String = "TORTERIO OoC Geländeoberfläche"
    Private Const SiteNamePlants As String = "TORTERIO OoC Bepflanzung"

    ''' <summary>
    ''' bricscad dxf (runtime) classes to be exported to ifc
    ''' </summary>
    Public Shared ReadOnly Property DXFNamesToUse As List(Of String) = New List(Of String) From {
            "AcDbBlockReference",
            "AcDbPolyline",
            "BsysCvDbTinSurface",
            "AcDbPolyFaceMesh",
            "AcDbRegion",
            "AcDbModelerGeometry",
            "AcDb3dSolid"}

    ''' <summary>
    ''' main ifcexport for ooc/cbe
    ''' </summary>
    ''' <param name="AcadDoc">active bricscad document</param>
    ''' <param name="TrAct">open transaction</param>
    ''' <param name="ObjIDs">all objects to consider</param>
    ''' <param name="ObjAttributes">attributes attached to objects</param>
    ''' <param name="doubleSidedGeom">generate additional integral geometry for nearly planar faces</param>
    ''' <returns>export success?</returns>
    Public Shared Function IfcExport(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                     ByRef ObjIDs As Teigha.DatabaseServices.ObjectIdCollection,
                                     ByRef ObjAttributes As Dictionary(Of Teigha.DatabaseServices.ObjectId, Dictionary(Of String, Object)),
                                     ByVal doubleSidedGeom As Boolean, ByVal minHeight As Double) As Boolean
        ' The result is True even when single objects are reported as unsupported or skipped. It
        ' is False only when no database is given, when there is nothing to export, when the file
        ' cannot be written, or when an exception occurs.
        Dim retVal As Boolean = True
        Dim ccDb As Teigha.DatabaseServices.Database = AcadDoc.Database
        ' ifc file path
        Dim ifcFilePath As String
        ' ifc model
        Dim ifcModel As IFCExport_Base4x3 = Nothing

        'vanished objects
        Dim skippedMissingGeom As New List(Of String)

        If Not (ccDb Is Nothing) Then
            Try
                'evaluate input collection
                Dim ocToExport As ObjectIdCollection = getObjectsToExport(TrAct, ObjIDs, False)

                'continue processing if something meaningfull is there
                If Not (ocToExport Is Nothing) AndAlso (ocToExport.Count > 0) Then

                    'always clear Reps collection before new processing ;)
                    IFCExportTools.CADObjectSymbDefinitions.reset()

                    'init ifc model
                    ifcModel = New IFCExport_Base4x3(True)

                    'go through all collected class names
                    For Each objID As Teigha.DatabaseServices.ObjectId In ocToExport
                        Dim ObjAttr As Dictionary(Of String, Object) = Nothing
                        ' Objects without an attribute entry get Nothing. They then land in the
                        ' Global site and receive no property set.
                        If (ObjAttributes.ContainsKey(objID)) Then
                            ObjAttr = ObjAttributes(objID)
                        End If
                        Dim entCAD As Teigha.DatabaseServices.Entity = TrAct.GetObject(objID, OpenMode.ForRead)

                        ' if height criteria is selected: check, if entity exists within boundary
                        Dim inBounds As Boolean = False
                        ' A minimum height of zero or below turns the filter off. Otherwise only
                        ' the top of the extents is compared, so an object spanning Z 0.5 to 2.3
                        ' passes a minimum of 2.0.
                        If minHeight <= 0.0 Then
                            inBounds = True
                        Else
                            ' An object whose extents cannot be computed is skipped silently
                            ' through the empty Catch, as in getObjectsToExport.
                            Try
                                If entCAD.GeometricExtents.MaxPoint.Z >= minHeight Then
                                    inBounds = True
                                End If
                            Catch ex As System.Exception

                            End Try
                        End If

                        'export stuff only if condition described above is true
                        If inBounds Then
                            Select Case True
                                Case TypeOf entCAD Is Teigha.DatabaseServices.BlockReference
                                    Dim blRef As Teigha.DatabaseServices.BlockReference = entCAD
                                    IFCExport_OOC.placeIfcGeomFromBlockRef(ifcModel, TrAct, blRef, doubleSidedGeom, ObjAttr)
                                Case TypeOf entCAD Is Teigha.DatabaseServices.Region
                                    Dim region_ As Teigha.DatabaseServices.Region = entCAD
                                    IFCExport_OOC.placeIfcGeomFromEnt(ifcModel, TrAct, entCAD, New IFCExportTools.CADObject(TrAct, region_, Nothing), doubleSidedGeom, ObjAttr)
                                Case TypeOf entCAD Is Teigha.DatabaseServices.PolyFaceMesh
                                    Dim MeshEnt As Teigha.DatabaseServices.PolyFaceMesh = entCAD
                                    IFCExport_OOC.placeIfcGeomFromEnt(ifcModel, TrAct, entCAD, New IFCExportTools.CADObject(TrAct, MeshEnt, Nothing), doubleSidedGeom, ObjAttr)
                                Case TypeOf entCAD Is Bricscad.Civil.TinSurface
                                    Dim surf As Bricscad.Civil.TinSurface = entCAD
                                    'Is it a single surface...?!?
                                    If (surf.Style And 4) = 4 Then
                                        IFCExport_OOC.placeIfcGeomFromEnt(ifcModel, TrAct, entCAD, New IFCExportTools.CADObject(TrAct, surf, Nothing),
                                                                          doubleSidedGeom, ObjAttr)
                                    End If

                                Case Else
                                    ' Solids match none of the TypeOf cases above, so they are
                                    ' recognised by runtime class name and reopened as Solid3d
                                    ' from the same id.
                                    If (objID.ObjectClass.Name = "AcDb3dSolid") Then
                                        Dim solid_ As Teigha.DatabaseServices.Solid3d = TrAct.GetObject(objID, OpenMode.ForRead)
                                        IFCExport_OOC.placeIfcGeomFromEnt(ifcModel, TrAct, entCAD, New IFCExportTools.CADObject(TrAct, solid_, Nothing),
                                                                          doubleSidedGeom, ObjAttr)
                                    Else
                                        ' An unsupported type produces one message per object, and
                                        ' the loop carries on with the next object.
                                        TORTERIOMessaging.MessageAdd2("Nicht unterstützter Objekttyp für IFC-Export: " & entCAD.GetType().Name, Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                                        Debug.Print("xxxxxxxxxxxxxxxxx")
                                    End If
                            End Select
                        End If

                    Next

                    ' The output path is the drawing path with its last three characters replaced
                    ' by "ifc", so "D:\Plans\park.dwg" becomes "D:\Plans\park.ifc" and an existing
                    ' file of that name is the target. This relies on the drawing name ending in a
                    ' three-letter extension.
                    ifcFilePath = Mid(AcadDoc.Database.Filename, 1, AcadDoc.Database.Filename.Length - 3) & "ifc"
                    retVal = ifcModel.closeAndSave(ifcFilePath, True)

                Else
                    TORTERIOMessaging.MessageAdd2("Keine Objekte zum Exportieren auffindbar.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    retVal = False
                End If ' valid content in collection of objects to export

            Catch ex As System.Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei IfcExport.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                retVal = False
            Finally
                ' The model is released in every case. After an exception before closeAndSave, no
                ' file is written.
                If Not (ifcModel Is Nothing) Then
                    ifcModel.myFinalize()
                    ifcModel = Nothing
                End If
            End Try
        Else
            TORTERIOMessaging.MessageAdd2("Kein gültiges Doc/Dwg an IfcExport-Routine übergeben.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            retVal = False
        End If 'valid database to handle

        Return retVal
    End Function

    ''' <summary>
    ''' get / filter all objects to export
    ''' </summary>
    Friend Shared Function getObjectsToExport(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef ObjIDs As Teigha.DatabaseServices.ObjectIdCollection, ByVal exportUnknown As Boolean) As Teigha.DatabaseServices.ObjectIdCollection
        ' The result keeps the order of the input ids. No id is added twice unless it appears
        ' twice in the input.
        Dim retVal As New Teigha.DatabaseServices.ObjectIdCollection()

        Dim nogoList As New Teigha.DatabaseServices.ObjectIdCollection()

        'Loop through all objects
        For Each objID As Teigha.DatabaseServices.ObjectId In ObjIDs
            ' Invalid or erased ids are dropped without a message.
            If objID.IsValid AndAlso (Not objID.IsErased) Then
                'go through all valid class names
                If IFCExport_OOC.DXFNamesToUse.Contains(objID.ObjectClass.Name) Then
                    Select Case objID.ObjectClass.Name
                        Case "AcDbBlockReference" ' baumscheiben, einzelne elemente ....
                            Dim blRef As Teigha.DatabaseServices.BlockReference = TrAct.GetObject(objID, OpenMode.ForRead)
                            Try
                                Dim extents As Teigha.DatabaseServices.Extents3d = blRef.GeometricExtents
                                ' Block references count only when their Z extent exceeds
                                ' Tolerance, so flat inserts are dropped. Inserts whose extents
                                ' cannot be computed are skipped silently through the empty Catch.
                                If Math.Abs(extents.MaxPoint.Z - extents.MinPoint.Z) > Tolerance Then
                                    retVal.Add(objID)
                                End If
                            Catch ex As System.Exception

                            End Try
                        Case "AcDbPolyline"
                            Dim polyLn As Teigha.DatabaseServices.Polyline = TrAct.GetObject(objID, OpenMode.ForRead)
                            Dim extents As Teigha.DatabaseServices.Extents3d = polyLn.GeometricExtents
                            ' Polylines are kept by the same Z-extent rule, but here without a
                            ' Try. IfcExport has no case for them, so they end up in the
                            ' unsupported-type message.
                            If Math.Abs(extents.MaxPoint.Z - extents.MinPoint.Z) > Tolerance Then
                                retVal.Add(objID)
                            End If
                        Case "AcDb3dSolid"
                            retVal.Add(objID)
                        Case "BsysCvDbTinSurface"
                            retVal.Add(objID)
                        Case "AcDbPolyFaceMesh", "AcDbRegion"
                            retVal.Add(objID)
                        Case "AcDbHatch"
                            ' skip!
                    End Select
                Else
                    'ignore class names not expected
                    If exportUnknown Then
                        Select Case objID.ObjectClass.Name
                            Case "AcDbHatch"
                                ' skip!
                            Case Else
                                Dim ent As Teigha.DatabaseServices.Entity = TrAct.GetObject(objID, OpenMode.ForRead)
                                Dim extents As Teigha.DatabaseServices.Extents3d = ent.GeometricExtents
                                If Math.Abs(extents.MaxPoint.Z - extents.MinPoint.Z) > Tolerance Then
                                    Debug.Print("ObjType is 3D, but will not be exported as type is not implemented: " & objID.ObjectClass.DxfName)
                                    nogoList.Add(objID)
                                End If
                        End Select

                    End If
                End If
            End If
        Next

        Return retVal
    End Function

    Private Shared Function placeIfcGeomFromEnt(ByRef IfcProj As IFCExport_Base4x3, ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                         ByRef Ent As Teigha.DatabaseServices.Entity, ByRef CADObj As IFCExportTools.CADObject, doubleSided As Boolean,
                                         ByRef ObjAttributes As Dictionary(Of String, Object)) As Boolean
        'Return value
        Dim retVal As Boolean = True
        ' Identity scale, so the representation items stay in drawing units.
        Dim scaleToUse As New Teigha.Geometry.Scale3d(1.0, 1.0, 1.0)

        'check on valid CAD object
        If ((Not CADObj Is Nothing) AndAlso CADObj.isValid) Then
            'get site from IfcProj
            Dim siteName As String = "OoC Infrastruktur - "
            ' Objects without an OOCIFCThemeDesc attribute go to the site "OoC Infrastruktur -
            ' Global". Otherwise the site name is the prefix plus the theme text, e.g. "OoC
            ' Infrastruktur - Wasser". Equal theme texts therefore request the same site name.
            Dim theme As String = "Global"
            If Not (ObjAttributes Is Nothing) AndAlso ObjAttributes.ContainsKey("OOCIFCThemeDesc") Then
                theme = ObjAttributes("OOCIFCThemeDesc").ToString()
            End If
            Dim ifcSite = IfcProj.getCreateSite(siteName & theme)

            'Get geom and add to Body representation
            Dim ifcRepItems As List(Of IfcRepresentationItem) = CADObj.getIfcRepresentationItems(IfcProj.IfcModel, doubleSided, scaleToUse)

            'add "normal" Geometry as Body representation
            Dim ifcRepresentation As IfcShapeRepresentation = IfcProj.IfcModel.Instances.New(Of IfcShapeRepresentation)
            ' The body representation uses the project's first context, while the block path uses
            ' the first IfcGeometricRepresentationContext found in the model instances.
            ifcRepresentation.ContextOfItems = IfcProj.IfcProject.RepresentationContexts.FirstOrDefault()
            ifcRepresentation.RepresentationIdentifier = "Body"
            ifcRepresentation.RepresentationType = "Brep"
            ifcRepresentation.Items.AddRange(ifcRepItems)

            'create theme element
            Dim ifcElement As IfcGeographicElement = IfcProj.IfcModel.Instances.New(Of IfcGeographicElement)
            ifcElement.Name = "CAD Region"
            ' The element shares the site's placement, so its geometry is placed relative to the
            ' site.
            ifcElement.ObjectPlacement = ifcSite.ObjectPlacement
            ifcElement.Representation = IfcProj.IfcModel.Instances.New(Of IfcProductDefinitionShape)
            ifcElement.Representation.Representations.Add(ifcRepresentation)

            'relate theme to site
            Dim ifcRelation As IfcRelContainedInSpatialStructure = IfcProj.IfcModel.Instances.New(Of IfcRelContainedInSpatialStructure)
            ' Each entity gets its own containment relation. Block elements, by contrast, are
            ' added to the shared site relation returned by getSiteRelation.
            ifcRelation.RelatingStructure = ifcSite
            ifcRelation.RelatedElements.Add(ifcElement)

            'attach custom attributes to Products
            'define and add an (custom) IfcPropertySet to element
            If Not (ObjAttributes Is Nothing) AndAlso (ObjAttributes.Count > 0) Then
                ' Every element gets its own property set built from all of its attributes,
                ' including the theme key.
                Dim ifcPropertySet = IfcProj.getPropertiesAsIfcPropertySet("OoC PropertySet", ObjAttributes)
                'assign to element
                Dim ifcRelDef As IfcRelDefinesByProperties = IfcProj.IfcModel.Instances.New(Of IfcRelDefinesByProperties)
                ifcRelDef.RelatingPropertyDefinition = ifcPropertySet 'Add this pset to the relationship.
                ifcRelDef.RelatedObjects.Add(ifcElement)  'Add the element to the relationship, i.e. tell the element it uses this pset
            End If
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' create ifc representation for given blockref
    ''' </summary>
    Private Shared Function placeIfcGeomFromBlockRef(ByRef IfcProj As IFCExport_Base4x3, ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                         ByRef BlRef As Teigha.DatabaseServices.BlockReference, doubleSided As Boolean,
                                         ByRef ObjAttributes As Dictionary(Of String, Object)) As Boolean
        'Return value
        Dim retVal As Boolean = True

        'get site from IfcProj and geom context
        Dim context = IfcProj.IfcModel.Instances.OfType(Of Xbim.Ifc4x3.RepresentationResource.IfcGeometricRepresentationContext)().FirstOrDefault()
        Dim siteName As String = "OoC Infrastruktur - "
        ' The site name is built by the same rule as in placeIfcGeomFromEnt. Both must stay
        ' identical so blocks and other entities of one theme share a site name.
        Dim theme As String = "Global"
        If Not (ObjAttributes Is Nothing) AndAlso ObjAttributes.ContainsKey("OOCIFCThemeDesc") Then
            theme = ObjAttributes("OOCIFCThemeDesc").ToString()
        End If
        Dim ifcSite = IfcProj.getCreateSite(siteName & theme)
        'spatial structure relating site to project
        Dim ifcSiteRel = IfcProj.getSiteRelation(siteName & theme)

        'retrieve BlockRef BlockTableRecord
        Dim blockRefBlTbRec As Teigha.DatabaseServices.BlockTableRecord = TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead)

        'again: if BlockRef is not null: Get Ifc version of Rep
        Dim pBlockRepresentation As IFCExportTools.CADObjectSymbDef = IFCExportTools.CADObjectSymbDefinitions.getCreateSymbol(TrAct, blockRefBlTbRec, BlRef)

        If Not (pBlockRepresentation Is Nothing) AndAlso pBlockRepresentation.isValid Then
            ' The symbol's representation items are evaluated in the block's context before RepMap
            ' is used as the mapping source below.
            pBlockRepresentation.evalIfcRepresentationItems(IfcProj.IfcModel, context, doubleSided)

            'create element 
            Dim ifcElement As IfcGeographicElement = IfcProj.IfcModel.Instances.New(Of IfcGeographicElement)
            ' The element name comes from the symbol key, not from the block reference itself.
            ifcElement.Name = pBlockRepresentation.Key

            'add representation via MappedItem as shape rep items of element
            Dim mappedItem As Xbim.Ifc4x3.GeometryResource.IfcMappedItem = IfcProj.IfcModel.Instances.New(Of Xbim.Ifc4x3.GeometryResource.IfcMappedItem)
            mappedItem.MappingSource = pBlockRepresentation.RepMap
            'define Cartesian(!) Map Transformation Operator
            Dim pos As Double() = {BlRef.Position.X, BlRef.Position.Y, BlRef.Position.Z}
            Dim MapTrans As Xbim.Ifc4x3.GeometryResource.IfcCartesianTransformationOperator3D =
                    IfcProj.IfcModel.Instances.New(Of Xbim.Ifc4x3.GeometryResource.IfcCartesianTransformationOperator3D)
            ' Basis Coord. System calculation
            MapTrans.LocalOrigin = IfcProj.IfcModel.Instances.New(Of Xbim.Ifc4x3.GeometryResource.IfcCartesianPoint)(Sub(p)
                                                                                                                        p.SetXYZ(pos(0), pos(1), pos(2))
                                                                                                                    End Sub)
            ' The rotation (in radians) turns Axis1 and Axis2 in the plane of the block normal
            ' (its OCS), and Axis3 is the normal. Scale is not set, as the symbol's geometry is
            ' already scaled. Axis2 is Axis1 turned by +90° about the normal: for rot = π/2 and
            ' the normal (0,0,1), Axis1 is (0,1,0) and Axis2 is (-1,0,0).
            Dim rot = BlRef.Rotation
            Dim nrm As Teigha.Geometry.Vector3d = BlRef.Normal
            Dim ocs As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.PlaneToWorld(nrm)
            Dim ax1 As Teigha.Geometry.Vector3d = New Teigha.Geometry.Vector3d(Math.Cos(rot), Math.Sin(rot), 0.0).TransformBy(ocs)
            Dim ax2 As Teigha.Geometry.Vector3d = New Teigha.Geometry.Vector3d(-Math.Sin(rot), Math.Cos(rot), 0.0).TransformBy(ocs)
            MapTrans.Axis1 = IfcProj.IfcModel.Instances.New(Of Xbim.Ifc4x3.GeometryResource.IfcDirection)(Sub(p)
                                                                                                              p.SetXYZ(ax1.X, ax1.Y, ax1.Z)
                                                                                                          End Sub)
            MapTrans.Axis2 = IfcProj.IfcModel.Instances.New(Of Xbim.Ifc4x3.GeometryResource.IfcDirection)(Sub(p)
                                                                                                              p.SetXYZ(ax2.X, ax2.Y, ax2.Z)
                                                                                                          End Sub)
            MapTrans.Axis3 = IfcProj.IfcModel.Instances.New(Of Xbim.Ifc4x3.GeometryResource.IfcDirection)(Sub(p)
                                                                                                              p.SetXYZ(nrm.X, nrm.Y, nrm.Z)
                                                                                                          End Sub)
            mappedItem.MappingTarget = MapTrans

            ' set representation of element with MapTransformationOperator
            Dim mappedRepresentation As IfcShapeRepresentation = IfcProj.IfcModel.Instances.New(Of IfcShapeRepresentation)()
            mappedRepresentation.ContextOfItems = context
            'body
            mappedRepresentation.RepresentationType = "MappedRepresentation"
            mappedRepresentation.Items.Add(mappedItem)
            Dim productShape As IfcProductDefinitionShape = IfcProj.IfcModel.Instances.New(Of IfcProductDefinitionShape)()
            productShape.Representations.Add(mappedRepresentation)
            ifcElement.Representation = productShape

            ' Block elements use the symbol's placement instead of the site placement.
            ifcElement.ObjectPlacement = pBlockRepresentation.Placement

            'relate spatially to Site
            ifcSiteRel.RelatedElements.Add(ifcElement)

            ' here also: add custom propsets if defined for this element!
            If Not (ObjAttributes Is Nothing) AndAlso (ObjAttributes.Count > 0) Then
                Dim ifcPropertySet = IfcProj.getPropertiesAsIfcPropertySet("OoC PropertySet", ObjAttributes)
                Dim ifcRelDef As IfcRelDefinesByProperties = IfcProj.IfcModel.Instances.New(Of IfcRelDefinesByProperties)
                'Add this pset to the relationship.
                ifcRelDef.RelatingPropertyDefinition = ifcPropertySet

                'Add the element to the relationship, i.e. tell the element it uses this pset
                ifcRelDef.RelatedObjects.Add(ifcElement)
            End If

        End If

        Return retVal
    End Function

End Class
