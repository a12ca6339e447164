' Replacement for the Xbim toolkit: the IFC 4.3 entities that the plug-in creates, with the attributes it sets.
Imports System.Globalization
Imports System.Numerics
Imports Xbim.Common
Imports Xbim.Ifc4x3.GeometricConstraintResource
Imports Xbim.Ifc4x3.GeometryResource
Imports Xbim.Ifc4x3.MeasureResource
Imports Xbim.Ifc4x3.PresentationAppearanceResource
Imports Xbim.Ifc4x3.ProfileResource
Imports Xbim.Ifc4x3.PropertyResource
Imports Xbim.Ifc4x3.RepresentationResource
Imports Xbim.Ifc4x3.TopologyResource

Namespace Xbim.Ifc4x3.Kernel
    Public MustInherit Class IfcRoot
        Inherits PersistEntity
        Private Const Base64Digits As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_$"

        ''' <summary>
        ''' GlobalId is a read-only string here, fixed once by the constructor, whereas in Xbim it
        ''' is a settable property of type IfcGloballyUniqueId.
        ''' </summary>
        Public ReadOnly Property GlobalId As String
        Public Property Name As String

        ''' <summary>The GlobalId is a new GUID in 22 base-64 digits: the first holds its top 2 bits, each further one 6 bits.</summary>
        Protected Sub New()
            Dim number = BigInteger.Parse("0" & Guid.NewGuid().ToString("N"), NumberStyles.HexNumber)
            Dim digits(21) As Char
            For i = 21 To 0 Step -1
                digits(i) = Base64Digits(CInt(number Mod 64))
                number = BigInteger.Divide(number, 64)
            Next
            GlobalId = New String(digits)
        End Sub

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {GlobalId, Nothing, Name, Nothing}
        End Function
    End Class

    Public MustInherit Class IfcProduct
        Inherits IfcRoot
        Public Property ObjectPlacement As IfcLocalPlacement
        Public Property Representation As IfcProductDefinitionShape

        Friend Overrides Function StepAttributes() As Object()
            Return MyBase.StepAttributes().Concat(New Object() {Nothing, ObjectPlacement, Representation}).ToArray()
        End Function
    End Class

    Public Class IfcProject
        Inherits IfcRoot
        Public ReadOnly Property RepresentationContexts As New List(Of IfcGeometricRepresentationContext)
        Public Property UnitsInContext As IfcUnitAssignment

        ''' <summary>Sets the millimetre as length unit, the UK's SI convention, and adds a 3D model context at the origin.</summary>
        Public Sub Initialize(units As ProjectUnits)
            Dim millimetre = Model.Instances.New(Of IfcSIUnit)(Sub(u)
                                                                   u.UnitType = IfcUnitEnum.LENGTHUNIT
                                                                   u.Prefix = IfcSIPrefix.MILLI
                                                                   u.Name = IfcSIUnitName.METRE
                                                               End Sub)
            UnitsInContext = Model.Instances.New(Of IfcUnitAssignment)(Sub(a) a.Units.Add(millimetre))
            Dim origin = Model.Instances.New(Of IfcCartesianPoint)(Sub(p) p.Coordinates.AddRange(New IfcLengthMeasure() {0.0, 0.0, 0.0}))
            RepresentationContexts.Add(Model.Instances.New(Of IfcGeometricRepresentationContext)(
                Sub(c)
                    c.ContextType = "Model"
                    c.CoordinateSpaceDimension = 3
                    c.Precision = 0.00001
                    c.WorldCoordinateSystem = Model.Instances.New(Of IfcAxis2Placement3D)(Sub(a) a.Location = origin)
                End Sub))
        End Sub

        Friend Overrides Function StepAttributes() As Object()
            Return MyBase.StepAttributes().Concat(New Object() {Nothing, Nothing, Nothing, RepresentationContexts, UnitsInContext}).ToArray()
        End Function
    End Class

    Public Class IfcRelAggregates
        Inherits IfcRoot
        Public Property RelatingObject As IfcRoot
        Public ReadOnly Property RelatedObjects As New List(Of IfcRoot)

        Friend Overrides Function StepAttributes() As Object()
            Return MyBase.StepAttributes().Concat(New Object() {RelatingObject, RelatedObjects}).ToArray()
        End Function
    End Class

    Public Class IfcRelDefinesByProperties
        Inherits IfcRoot
        Public ReadOnly Property RelatedObjects As New List(Of IfcRoot)
        Public Property RelatingPropertyDefinition As IfcPropertySet

        Friend Overrides Function StepAttributes() As Object()
            Return MyBase.StepAttributes().Concat(New Object() {RelatedObjects, RelatingPropertyDefinition}).ToArray()
        End Function
    End Class

    Public Class IfcPropertySet
        Inherits IfcRoot
        Public ReadOnly Property HasProperties As New List(Of IfcPropertySingleValue)

        Friend Overrides Function StepAttributes() As Object()
            Return MyBase.StepAttributes().Concat(New Object() {HasProperties}).ToArray()
        End Function
    End Class
End Namespace

Namespace Xbim.Ifc4x3.ProductExtension
    ''' <summary>
    ''' IfcSite has no settable attributes of its own in this stub, so the seven attributes that
    ''' follow those of IfcProduct are always written as $.
    ''' </summary>
    Public Class IfcSite
        Inherits Kernel.IfcProduct

        Friend Overrides Function StepAttributes() As Object()
            Return MyBase.StepAttributes().Concat(New Object(6) {}).ToArray()
        End Function
    End Class

    Public Class IfcRelContainedInSpatialStructure
        Inherits Kernel.IfcRoot
        Public ReadOnly Property RelatedElements As New List(Of Kernel.IfcProduct)
        Public Property RelatingStructure As Kernel.IfcProduct

        Friend Overrides Function StepAttributes() As Object()
            Return MyBase.StepAttributes().Concat(New Object() {RelatedElements, RelatingStructure}).ToArray()
        End Function
    End Class

    Public Class IfcGeographicElement
        Inherits Kernel.IfcProduct

        Friend Overrides Function StepAttributes() As Object()
            Return MyBase.StepAttributes().Concat(New Object(1) {}).ToArray()
        End Function
    End Class
End Namespace

Namespace Xbim.Ifc4x3.RoadDomain
    Public Class IfcRoad
        Inherits Kernel.IfcProduct

        Friend Overrides Function StepAttributes() As Object()
            Return MyBase.StepAttributes().Concat(New Object(2) {}).ToArray()
        End Function
    End Class
End Namespace

Namespace Xbim.Ifc4x3.SharedInfrastructureElements
    Public Class IfcSign
        Inherits Kernel.IfcProduct

        Friend Overrides Function StepAttributes() As Object()
            Return MyBase.StepAttributes().Concat(New Object(1) {}).ToArray()
        End Function
    End Class
End Namespace

Namespace Xbim.Ifc4x3.PropertyResource
    Public Class IfcPropertySingleValue
        Inherits PersistEntity
        Public Property Name As String
        Public Property NominalValue As IfcValue

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Name, Nothing, NominalValue, Nothing}
        End Function
    End Class
End Namespace

Namespace Xbim.Ifc4x3.MeasureResource
    ''' <summary>A value that is written with its type's name, as IFCINTEGER(5).</summary>
    Public Interface IfcValue
    End Interface

    ''' <summary>
    ''' Only IfcInteger, IfcReal, IfcBoolean and IfcText implement IfcValue in this stub, while in
    ''' Xbim many more defined types belong to this select.
    ''' </summary>
    Public Class IfcInteger
        Inherits ExpressValue
        Implements IfcValue
        Public Sub New(value As Integer)
            MyBase.New(value)
        End Sub
    End Class

    Public Class IfcReal
        Inherits ExpressValue
        Implements IfcValue
        Public Sub New(value As Double)
            MyBase.New(value)
        End Sub
    End Class

    Public Class IfcBoolean
        Inherits ExpressValue
        Implements IfcValue
        Public Sub New(value As Boolean)
            MyBase.New(value)
        End Sub
    End Class

    Public Class IfcText
        Inherits ExpressValue
        Implements IfcValue
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class

    Public Class IfcLengthMeasure
        Inherits ExpressValue
        Public Sub New(value As Double)
            MyBase.New(value)
        End Sub
        Public Shared Widening Operator CType(value As Double) As IfcLengthMeasure
            Return New IfcLengthMeasure(value)
        End Operator
    End Class

    Public Class IfcNormalisedRatioMeasure
        Inherits ExpressValue
        Public Sub New(value As Double)
            MyBase.New(value)
        End Sub
        Public Shared Widening Operator CType(value As Double) As IfcNormalisedRatioMeasure
            Return New IfcNormalisedRatioMeasure(value)
        End Operator
    End Class

    ''' <summary>
    ''' Each enumeration in this file holds only the one member the plug-in uses, whereas Xbim's
    ''' enumerations hold every value the schema defines.
    ''' </summary>
    Public Enum IfcUnitEnum
        LENGTHUNIT
    End Enum

    Public Enum IfcSIPrefix
        MILLI
    End Enum

    Public Enum IfcSIUnitName
        METRE
    End Enum

    Public Class IfcSIUnit
        Inherits PersistEntity
        Public Property UnitType As IfcUnitEnum
        Public Property Prefix As IfcSIPrefix?
        Public Property Name As IfcSIUnitName

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Derived, UnitType, Prefix, Name}
        End Function
    End Class

    Public Class IfcUnitAssignment
        Inherits PersistEntity
        Public ReadOnly Property Units As New List(Of IfcSIUnit)

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Units}
        End Function
    End Class
End Namespace

Namespace Xbim.Ifc4x3.RepresentationResource
    Public Class IfcGeometricRepresentationContext
        Inherits PersistEntity
        Public Property ContextType As String
        Public Property CoordinateSpaceDimension As Integer
        Public Property Precision As Double
        Public Property WorldCoordinateSystem As IfcAxis2Placement3D

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Nothing, ContextType, CoordinateSpaceDimension, Precision, WorldCoordinateSystem, Nothing}
        End Function
    End Class

    Public Class IfcShapeRepresentation
        Inherits PersistEntity
        Public Property ContextOfItems As IfcGeometricRepresentationContext
        Public Property RepresentationIdentifier As String
        Public Property RepresentationType As String
        Public ReadOnly Property Items As New List(Of IfcRepresentationItem)

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {ContextOfItems, RepresentationIdentifier, RepresentationType, Items}
        End Function
    End Class

    Public Class IfcProductDefinitionShape
        Inherits PersistEntity
        Public ReadOnly Property Representations As New List(Of IfcShapeRepresentation)

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Nothing, Nothing, Representations}
        End Function
    End Class
End Namespace

Namespace Xbim.Ifc4x3.GeometryResource
    Public MustInherit Class IfcRepresentationItem
        Inherits PersistEntity
    End Class

    Public Class IfcCartesianPoint
        Inherits PersistEntity
        Public ReadOnly Property Coordinates As New List(Of IfcLengthMeasure)

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Coordinates}
        End Function
    End Class

    Public Class IfcDirection
        Inherits PersistEntity
        Public ReadOnly Property DirectionRatios As New List(Of Double)

        Public Sub SetXYZ(x As Double, y As Double, z As Double)
            DirectionRatios.Clear()
            DirectionRatios.AddRange({x, y, z})
        End Sub

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {DirectionRatios}
        End Function
    End Class

    Public Class IfcAxis2Placement3D
        Inherits PersistEntity
        ''' <summary>
        ''' Axis and RefDirection cannot be set here and are always written as $, though Xbim's
        ''' IfcAxis2Placement3D has both.
        ''' </summary>
        Public Property Location As IfcCartesianPoint

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Location, Nothing, Nothing}
        End Function
    End Class

    Public Class IfcCartesianTransformationOperator3D
        Inherits PersistEntity
        Public Property Axis1 As IfcDirection
        Public Property Axis2 As IfcDirection
        Public Property LocalOrigin As IfcCartesianPoint
        Public Property Axis3 As IfcDirection

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Axis1, Axis2, LocalOrigin, Nothing, Axis3}
        End Function
    End Class

    Public Class IfcRepresentationMap
        Inherits PersistEntity
        Public Property MappingOrigin As IfcAxis2Placement3D
        Public Property MappedRepresentation As IfcShapeRepresentation

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {MappingOrigin, MappedRepresentation}
        End Function
    End Class

    Public Class IfcMappedItem
        Inherits IfcRepresentationItem
        Public Property MappingSource As IfcRepresentationMap
        Public Property MappingTarget As IfcCartesianTransformationOperator3D

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {MappingSource, MappingTarget}
        End Function
    End Class
End Namespace

Namespace Xbim.Ifc4x3.GeometricConstraintResource
    Public Class IfcLocalPlacement
        Inherits PersistEntity
        ''' <summary>
        ''' PlacementRelTo cannot be set in this stub and is always written as $, unlike in Xbim's
        ''' IfcLocalPlacement.
        ''' </summary>
        Public Property RelativePlacement As IfcAxis2Placement3D

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Nothing, RelativePlacement}
        End Function
    End Class
End Namespace

Namespace Xbim.Ifc4x3.ProfileResource
    Public Enum IfcProfileTypeEnum
        AREA
    End Enum

    Public Class IfcCircleProfileDef
        Inherits PersistEntity
        Public Property ProfileType As IfcProfileTypeEnum
        Public Property Radius As Double

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {ProfileType, Nothing, Nothing, Radius}
        End Function
    End Class
End Namespace

Namespace Xbim.Ifc4x3.GeometricModelResource
    Public Class IfcExtrudedAreaSolid
        Inherits IfcRepresentationItem
        ''' <summary>
        ''' SweptArea takes only a circle profile here, while Xbim's accepts any IfcProfileDef.
        ''' </summary>
        Public Property SweptArea As IfcCircleProfileDef
        Public Property ExtrudedDirection As IfcDirection
        Public Property Depth As Double

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {SweptArea, Nothing, ExtrudedDirection, Depth}
        End Function
    End Class

    Public Class IfcFacetedBrep
        Inherits IfcRepresentationItem
        Public Property Outer As IfcClosedShell

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Outer}
        End Function
    End Class
End Namespace

Namespace Xbim.Ifc4x3.TopologyResource
    Public Class IfcClosedShell
        Inherits PersistEntity
        Public ReadOnly Property CfsFaces As New List(Of IfcFace)

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {CfsFaces}
        End Function
    End Class

    Public Class IfcFace
        Inherits PersistEntity
        ''' <summary>
        ''' Bounds holds only outer bounds here, while Xbim's IfcFace.Bounds takes any IfcFaceBound.
        ''' </summary>
        Public ReadOnly Property Bounds As New List(Of IfcFaceOuterBound)

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Bounds}
        End Function
    End Class

    Public Class IfcFaceOuterBound
        Inherits PersistEntity
        Public Property Bound As IfcPolyLoop
        Public Property Orientation As Boolean

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Bound, Orientation}
        End Function
    End Class

    Public Class IfcPolyLoop
        Inherits PersistEntity
        Public ReadOnly Property Polygon As New List(Of IfcCartesianPoint)

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Polygon}
        End Function
    End Class
End Namespace

Namespace Xbim.Ifc4x3.PresentationAppearanceResource
    Public Enum IfcSurfaceSide
        BOTH
    End Enum

    Public Class IfcStyledItem
        Inherits PersistEntity
        Public Property Item As IfcRepresentationItem
        ''' <summary>
        ''' Styles accepts only surface styles here, while Xbim's takes any presentation style.
        ''' </summary>
        Public ReadOnly Property Styles As New List(Of IfcSurfaceStyle)

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Item, Styles, Nothing}
        End Function
    End Class

    Public Class IfcSurfaceStyle
        Inherits PersistEntity
        Public Property Side As IfcSurfaceSide
        Public ReadOnly Property Styles As New List(Of IfcSurfaceStyleRendering)

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Nothing, Side, Styles}
        End Function
    End Class

    Public Class IfcSurfaceStyleRendering
        Inherits PersistEntity
        Public Property SurfaceColour As IfcColourRgb

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {SurfaceColour}.Concat(New Object(7) {}).ToArray()
        End Function
    End Class

    Public Class IfcColourRgb
        Inherits PersistEntity
        Public Property Red As IfcNormalisedRatioMeasure
        Public Property Green As IfcNormalisedRatioMeasure
        Public Property Blue As IfcNormalisedRatioMeasure

        Friend Overrides Function StepAttributes() As Object()
            Return New Object() {Nothing, Red, Green, Blue}
        End Function
    End Class
End Namespace
