' Builds an IFC 4x3 model in memory with one circular traffic sign disc and writes it to a file.
' createSign links a project, site and road into a spatial tree, places the sign in the road, and
' gives it a body made from an extruded circle. All entities are created inside one transaction,
' which must be committed before SaveAs writes the model.
Imports System.IO
Imports Xbim.Common
Imports Xbim.Common.Step21
Imports Xbim.Ifc
Imports Xbim.IO
Imports Xbim.Ifc4x3
Imports Xbim.Ifc4x3.Kernel
Imports Xbim.Ifc4x3.ProductExtension
Imports Xbim.Ifc4x3.ApprovalResource
Imports Xbim.Ifc4x3.GeometricModelResource
Imports Xbim.Ifc4x3.GeometryResource
Imports Xbim.Ifc4x3.MeasureResource
Imports Xbim.Ifc4x3.ProductAllocationResource
Imports Xbim.Ifc4x3.ProfileResource
Imports Xbim.Ifc4x3.QuantityResource
Imports Xbim.Ifc4x3.RepresentationResource
Imports Xbim.Ifc4x3.PresentationAppearanceResource
Imports Xbim.Ifc4x3.PresentationOrganizationResource
Imports Xbim.Ifc4x3.SharedInfrastructureElements
Imports Xbim.Ifc4x3.RoadDomain

Public Class IFCTrafficSign

    Public Shared Sub createSign(ByVal FileName As String)

        ' The store lives only in memory, so nothing reaches disk until SaveAs at the end.
        Using xbimEditor As IfcStore = IfcStore.Create(XbimSchemaVersion.Ifc4x3, XbimStoreType.InMemoryModel)

            Using txn = xbimEditor.BeginTransaction("Verkehrszeichen mit Geometrie")


                Dim project = xbimEditor.Instances.New(Of IfcProject)()
                project.Name = "Verkehrszeichen-Projekt"
                project.Initialize(ProjectUnits.SIUnitsUK)

                Dim site As IfcSite = xbimEditor.Instances.New(Of IfcSite)()
                Dim road As IfcRoad = xbimEditor.Instances.New(Of IfcRoad)()

                ' Verknüpfe Projekt, Site und Straße
                xbimEditor.Instances.New(Of IfcRelAggregates)(Sub(rel)
                                                                  ' The two aggregation relations form the chain
                                                                  ' project → site → road, so the road becomes the
                                                                  ' spatial container for the sign.
                                                                  rel.RelatingObject = project
                                                                  rel.RelatedObjects.Add(site)
                                                              End Sub)

                xbimEditor.Instances.New(Of IfcRelAggregates)(Sub(rel)
                                                                  rel.RelatingObject = site
                                                                  rel.RelatedObjects.Add(road)
                                                              End Sub)

                Dim trafficSign As IfcSign = xbimEditor.Instances.New(Of IfcSign)()
                trafficSign.Name = "Einfahrt verboten"

                ' The sign is placed in the road by spatial containment rather than aggregation,
                ' because it is an element and not a spatial part.
                xbimEditor.Instances.New(Of IfcRelContainedInSpatialStructure)(Sub(rel)
                                                                                   rel.RelatingStructure = road
                                                                                   rel.RelatedElements.Add(trafficSign)
                                                                               End Sub)

                ' Erstellen Sie das 2D-Profil des Verkehrszeichens (Kreis)
                Dim circleProfile As IfcCircleProfileDef = xbimEditor.Instances.New(Of IfcCircleProfileDef)()
                ' AREA makes the profile a filled disc, so the extrusion yields a solid plate
                ' rather than a hollow ring.
                circleProfile.ProfileType = IfcProfileTypeEnum.AREA
                circleProfile.Radius = 300.0 ' Setzen Sie den gewünschten Radius

                ' Definieren Sie die Richtung für die Extrusion (in diesem Fall Z-Achse)
                Dim extrudeDirection As IfcDirection = xbimEditor.Instances.New(Of IfcDirection)()
                ' The direction (0,0,1) is perpendicular to the circle's plane, so the depth
                ' becomes the plate thickness.
                extrudeDirection.SetXYZ(0, 0, 1)

                ' Erstellen Sie ein IfcExtrudedAreaSolid
                Dim extrudedSolid As IfcExtrudedAreaSolid = xbimEditor.Instances.New(Of IfcExtrudedAreaSolid)()
                ' The project length unit is the millimetre, so the disc is 600 mm across and 10 mm thick.
                extrudedSolid.Depth = 10.0 ' Setzen Sie die Dicke des Verkehrszeichens nach den geeigneten Einheiten
                extrudedSolid.ExtrudedDirection = extrudeDirection
                extrudedSolid.SweptArea = circleProfile

                ' Erstellen Sie eine 3D-Repräsentation
                Dim representation As IfcShapeRepresentation = xbimEditor.Instances.New(Of IfcShapeRepresentation)()
                ' FirstOrDefault takes whichever context comes first and yields Nothing if none
                ' exists.
                representation.ContextOfItems = project.RepresentationContexts.FirstOrDefault()
                representation.RepresentationIdentifier = "Body" ' Identifikator für die Repräsentation
                ' SweptSolid matches the item type, since the single item is an extruded area
                ' solid, and Body marks this as the sign's 3D shape.
                representation.RepresentationType = "SweptSolid" ' Typ der Repräsentation
                representation.Items.Add(extrudedSolid) ' Verkehrszeichen

                ' Fügen Sie die Repräsentation zum Verkehrszeichen hinzu
                Dim signShape As IfcProductDefinitionShape = xbimEditor.Instances.New(Of IfcProductDefinitionShape)()
                signShape.Representations.Add(representation)
                trafficSign.Representation = signShape

                ' Committing here keeps the edits; a transaction disposed without a commit would
                ' roll them back before SaveAs.
                txn.Commit()

            End Using

            ' The output format follows the extension of FileName.
            xbimEditor.SaveAs(FileName)

        End Using

    End Sub

End Class
