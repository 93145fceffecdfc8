' Part of the stand-in for the xBIM toolkit, which no package registry here serves: the IFC2x3 kernel,
' product, building element and property entities, with the inverse relations and helpers the
' library calls.
Namespace Xbim.Ifc2x3.Extensions
    Public Enum ProjectUnits
        SIUnitsUK
    End Enum
End Namespace

Namespace Xbim.Ifc2x3.Kernel

    Public MustInherit Class IfcRoot
        Inherits PersistEntity
        Public Property GlobalId As IfcGloballyUniqueId
        Public Property Name As IfcLabel?
        Public Property Description As IfcLabel?

        ''' <summary> The Name where there is one, else the entity's type name. </summary>
        Public ReadOnly Property FriendlyName As String
            Get
                Return If(Name.HasValue AndAlso Name.Value.ToString <> "", Name.Value.ToString, Me.GetType().Name)
            End Get
        End Property
    End Class

    Public MustInherit Class IfcObject
        Inherits IfcRoot

        Public ReadOnly Property IsDefinedBy As IEnumerable(Of IfcRelDefinesByProperties)
            Get
                Return ModelInstances(Of IfcRelDefinesByProperties).Where(Function(r) r.RelatedObjects.Contains(Me)).ToList()
            End Get
        End Property

        Public ReadOnly Property PropertySets As List(Of IfcPropertySet)
            Get
                Return IsDefinedBy.Select(Function(r) r.RelatingPropertyDefinition).OfType(Of IfcPropertySet).ToList()
            End Get
        End Property

        ''' <summary> Puts objects under this one through its IfcRelAggregates, made on first use. </summary>
        Friend Sub AddDecomposing(child As IfcObject)
            Dim rel = ModelInstances(Of IfcRelAggregates).FirstOrDefault(Function(r) r.RelatingObject Is Me)
            If rel Is Nothing Then
                rel = CType(Model, IfcStore).Instances.New(Of IfcRelAggregates)()
                rel.RelatingObject = Me
            End If
            rel.RelatedObjects.Add(child)
        End Sub
    End Class

    Public MustInherit Class IfcProduct
        Inherits IfcObject
        Implements IIfcProduct
        Public Property ObjectPlacement As IfcObjectPlacement
        Public Property Representation As IfcProductRepresentation

        Private ReadOnly Property IIfcProduct_Name As IfcLabel? Implements IIfcProduct.Name
            Get
                Return Name
            End Get
        End Property

        Private ReadOnly Property IIfcProduct_GlobalId As IfcGloballyUniqueId Implements IIfcProduct.GlobalId
            Get
                Return GlobalId
            End Get
        End Property

        Private ReadOnly Property IIfcProduct_IsDefinedBy As IEnumerable(Of IfcRelDefinesByProperties) Implements IIfcProduct.IsDefinedBy
            Get
                Return IsDefinedBy
            End Get
        End Property
    End Class

    <StepAttributes(StepLayout.OBJECT_ & ",LongName,-,RepresentationContexts,UnitsInContext")>
    Public Class IfcProject
        Inherits IfcObject
        Public Property LongName As IfcLabel?
        Public Property RepresentationContexts As New List(Of IfcRepresentationContext)
        Public Property UnitsInContext As IfcUnitAssignment

        ''' <summary> Sets SI units (length in millimetres) and one 3D 'Model' context at the origin. </summary>
        Public Sub Initialize(units As ProjectUnits)
            Dim instances = CType(Model, IfcStore).Instances
            UnitsInContext = instances.[New](Of IfcUnitAssignment)()
            SetOrChangeSiUnit(IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE, IfcSIPrefix.MILLI)
            SetOrChangeSiUnit(IfcUnitEnum.AREAUNIT, IfcSIUnitName.SQUARE_METRE, Nothing)
            SetOrChangeSiUnit(IfcUnitEnum.VOLUMEUNIT, IfcSIUnitName.CUBIC_METRE, Nothing)
            SetOrChangeSiUnit(IfcUnitEnum.PLANEANGLEUNIT, IfcSIUnitName.RADIAN, Nothing)
            Dim origin = instances.[New](Of IfcCartesianPoint)()
            origin.SetXYZ(0, 0, 0)
            Dim context = instances.[New](Of IfcGeometricRepresentationContext)()
            context.ContextType = "Model"
            context.CoordinateSpaceDimension = 3
            context.Precision = 0.00001
            context.WorldCoordinateSystem = instances.[New](Of IfcAxis2Placement3D)()
            CType(context.WorldCoordinateSystem, IfcAxis2Placement3D).Location = origin
            RepresentationContexts.Add(context)
        End Sub

        ''' <summary> Replaces the unit of that type, or adds it. </summary>
        Public Sub SetOrChangeSiUnit(unitType As IfcUnitEnum, name As IfcSIUnitName, prefix As IfcSIPrefix?)
            If UnitsInContext Is Nothing Then UnitsInContext = CType(Model, IfcStore).Instances.New(Of IfcUnitAssignment)()
            Dim unit = UnitsInContext.Units.FirstOrDefault(Function(u) u.UnitType = unitType)
            If unit Is Nothing Then
                unit = CType(Model, IfcStore).Instances.New(Of IfcSIUnit)()
                unit.UnitType = unitType
                UnitsInContext.Units.Add(unit)
            End If
            unit.Name = name
            unit.Prefix = prefix
        End Sub

        Public Sub AddSite(site As IfcSite)
            AddDecomposing(site)
        End Sub

        Public Sub AddBuilding(building As IfcBuilding)
            AddDecomposing(building)
        End Sub

        ''' <summary> The buildings that an IfcRelAggregates puts directly under the project. </summary>
        Public ReadOnly Property Buildings As List(Of IfcBuilding)
            Get
                Return ModelInstances(Of IfcRelAggregates).Where(Function(r) r.RelatingObject Is Me).SelectMany(Function(r) r.RelatedObjects).OfType(Of IfcBuilding).ToList()
            End Get
        End Property
    End Class

    Public MustInherit Class IfcTypeObject
        Inherits IfcRoot
        Public Property HasPropertySets As New List(Of IfcPropertySetDefinition)

        Public Sub AddPropertySet(propertySet As IfcPropertySetDefinition)
            HasPropertySets.Add(propertySet)
        End Sub

        Public ReadOnly Property ObjectTypeOf As IEnumerable(Of IfcRelDefinesByType)
            Get
                Return ModelInstances(Of IfcRelDefinesByType).Where(Function(r) r.RelatingType Is Me).ToList()
            End Get
        End Property
    End Class

    Public MustInherit Class IfcPropertySetDefinition
        Inherits IfcRoot
    End Class

    <StepAttributes(StepLayout.ROOT & ",HasProperties")>
    Public Class IfcPropertySet
        Inherits IfcPropertySetDefinition
        Implements IIfcPropertySet
        Public ReadOnly Property HasProperties As New List(Of IIfcProperty) Implements IIfcPropertySet.HasProperties

        Private Property IIfcPropertySet_Name As IfcLabel? Implements IIfcPropertySet.Name
            Get
                Return Name
            End Get
            Set(value As IfcLabel?)
                Name = value
            End Set
        End Property

        Private Property IIfcPropertySet_GlobalId As IfcGloballyUniqueId Implements IIfcPropertySet.GlobalId
            Get
                Return GlobalId
            End Get
            Set(value As IfcGloballyUniqueId)
                GlobalId = value
            End Set
        End Property
    End Class

    <StepAttributes(StepLayout.ROOT & ",RelatedObjects,RelatingPropertyDefinition")>
    Public Class IfcRelDefinesByProperties
        Inherits IfcRoot
        Public Property RelatedObjects As New List(Of IfcObject)
        Public Property RelatingPropertyDefinition As IfcPropertySetDefinition
    End Class

    <StepAttributes(StepLayout.ROOT & ",RelatedObjects,RelatingType")>
    Public Class IfcRelDefinesByType
        Inherits IfcRoot
        Public Property RelatedObjects As New List(Of IfcObject)
        Public Property RelatingType As IfcTypeObject
    End Class

    <StepAttributes(StepLayout.ROOT & ",RelatingObject,RelatedObjects")>
    Public Class IfcRelAggregates
        Inherits IfcRoot
        Public Property RelatingObject As IfcObject
        Public Property RelatedObjects As New List(Of IfcObject)
    End Class

End Namespace

Namespace Xbim.Ifc2x3.ProductExtension

    Public Enum IfcElementCompositionEnum
        COMPLEX
        ELEMENT
        [PARTIAL]
    End Enum

    Public MustInherit Class IfcElement
        Inherits IfcProduct
    End Class

    Public MustInherit Class IfcSpatialStructureElement
        Inherits IfcProduct
        Public Property LongName As IfcLabel?
        Public Property CompositionType As IfcElementCompositionEnum

        ''' <summary> Contains the element in this structure through its IfcRelContainedInSpatialStructure, made on first use. </summary>
        Public Sub AddElement(element As IfcProduct)
            Dim rel = ModelInstances(Of IfcRelContainedInSpatialStructure).FirstOrDefault(Function(r) r.RelatingStructure Is Me)
            If rel Is Nothing Then
                rel = CType(Model, IfcStore).Instances.New(Of IfcRelContainedInSpatialStructure)()
                rel.RelatingStructure = Me
            End If
            rel.RelatedElements.Add(element)
        End Sub
    End Class

    <StepAttributes(StepLayout.SPATIAL & ",-,-,-,-,-")>
    Public Class IfcSite
        Inherits IfcSpatialStructureElement

        Public Sub AddBuilding(building As IfcBuilding)
            AddDecomposing(building)
        End Sub
    End Class

    <StepAttributes(StepLayout.SPATIAL & ",-,-,-")>
    Public Class IfcBuilding
        Inherits IfcSpatialStructureElement
    End Class

    ''' <summary>
    ''' Elevation, an IFC2x3 attribute that has a property in the xBIM class, is left out of this
    ''' stub.
    ''' </summary>
    <StepAttributes(StepLayout.SPATIAL & ",-")>
    Public Class IfcBuildingStorey
        Inherits IfcSpatialStructureElement
        Implements IIfcBuildingStorey
    End Class

    <StepAttributes(StepLayout.SPATIAL & ",-,-")>
    Public Class IfcSpace
        Inherits IfcSpatialStructureElement
    End Class

    <StepAttributes(StepLayout.ELEMENT & ",-")>
    Public Class IfcBuildingElementProxy
        Inherits IfcElement
    End Class

    <StepAttributes(StepLayout.TYPEPRODUCT & ",-,-")>
    Public Class IfcBuildingElementProxyType
        Inherits IfcTypeObject
    End Class

    Public MustInherit Class IfcFeatureElementSubtraction
        Inherits IfcElement
    End Class

    <StepAttributes(StepLayout.ELEMENT)>
    Public Class IfcOpeningElement
        Inherits IfcFeatureElementSubtraction
    End Class

    <StepAttributes(StepLayout.ROOT & ",RelatedElements,RelatingStructure")>
    Public Class IfcRelContainedInSpatialStructure
        Inherits IfcRoot
        Public Property RelatedElements As New List(Of IfcProduct)
        Public Property RelatingStructure As IfcSpatialStructureElement
    End Class

    <StepAttributes(StepLayout.ROOT & ",RelatingOpeningElement,RelatedBuildingElement")>
    Public Class IfcRelFillsElement
        Inherits IfcRoot
        Public Property RelatingOpeningElement As IfcOpeningElement
        Public Property RelatedBuildingElement As IfcElement
    End Class

    <StepAttributes(StepLayout.ROOT & ",RelatingBuildingElement,RelatedOpeningElement")>
    Public Class IfcRelVoidsElement
        Inherits IfcRoot
        Public Property RelatingBuildingElement As IfcElement
        Public Property RelatedOpeningElement As IfcFeatureElementSubtraction
    End Class

End Namespace

Namespace Xbim.Ifc2x3.SharedBldgElements

    ''' <summary>
    ''' This enum has only one member, where the xBIM enum lists every IFC2x3 door operation type.
    ''' The other single-member enums below are cut down in the same way.
    ''' </summary>
    Public Enum IfcDoorStyleOperationEnum
        SINGLE_SWING_LEFT
    End Enum

    Public Enum IfcDoorStyleConstructionEnum
        NOTDEFINED
    End Enum

    Public Enum IfcWindowStyleConstructionEnum
        NOTDEFINED
    End Enum

    Public Enum IfcWindowStyleOperationEnum
        SINGLE_PANEL
    End Enum

    Public Enum IfcDoorPanelOperationEnum
        SWINGING
    End Enum

    Public Enum IfcDoorPanelPositionEnum
        MIDDLE
    End Enum

    <StepAttributes(StepLayout.ELEMENT)>
    Public Class IfcWall
        Inherits IfcElement
    End Class

    <StepAttributes(StepLayout.ELEMENT)>
    Public Class IfcWallStandardCase
        Inherits IfcWall
    End Class

    <StepAttributes(StepLayout.ELEMENT & ",-,-")>
    Public Class IfcDoor
        Inherits IfcElement
    End Class

    <StepAttributes(StepLayout.ELEMENT & ",-,-")>
    Public Class IfcWindow
        Inherits IfcElement
    End Class

    <StepAttributes(StepLayout.ELEMENT & ",-")>
    Public Class IfcSlab
        Inherits IfcElement
    End Class

    <StepAttributes(StepLayout.TYPEPRODUCT & ",-,-")>
    Public Class IfcWallType
        Inherits IfcTypeObject
    End Class

    <StepAttributes(StepLayout.TYPEPRODUCT & ",OperationType,ConstructionType,ParameterTakesPrecedence,-")>
    Public Class IfcDoorStyle
        Inherits IfcTypeObject
        Public Property OperationType As IfcDoorStyleOperationEnum
        Public Property ConstructionType As IfcDoorStyleConstructionEnum
        Public Property ParameterTakesPrecedence As Boolean
    End Class

    <StepAttributes(StepLayout.TYPEPRODUCT & ",ConstructionType,OperationType,ParameterTakesPrecedence,-")>
    Public Class IfcWindowStyle
        Inherits IfcTypeObject
        Public Property ConstructionType As IfcWindowStyleConstructionEnum
        Public Property OperationType As IfcWindowStyleOperationEnum
        Public Property ParameterTakesPrecedence As Boolean
    End Class

    <StepAttributes(StepLayout.ROOT & ",PanelDepth,PanelOperation,PanelWidth,PanelPosition,-")>
    Public Class IfcDoorPanelProperties
        Inherits IfcPropertySetDefinition
        Public Property PanelDepth As Double?
        Public Property PanelOperation As IfcDoorPanelOperationEnum
        Public Property PanelWidth As Double?
        Public Property PanelPosition As IfcDoorPanelPositionEnum
    End Class

    ''' <summary>
    ''' LiningThickness and LiningOffset are the only properties here; the xBIM class also has the
    ''' lining depth, threshold, transom and casing attributes.
    ''' </summary>
    <StepAttributes(StepLayout.ROOT & ",-,LiningThickness,-,-,-,-,LiningOffset,-,-,-,-")>
    Public Class IfcDoorLiningProperties
        Inherits IfcPropertySetDefinition
        Public Property LiningThickness As Double?
        Public Property LiningOffset As Double?
    End Class

End Namespace

Namespace Xbim.Ifc2x3.PropertyResource

    ''' <summary>
    ''' This class derives straight from PersistEntity here. In xBIM it derives from
    ''' IfcSimpleProperty, which in turn derives from IfcProperty.
    ''' </summary>
    <StepAttributes("Name,Description,NominalValue,-")>
    Public Class IfcPropertySingleValue
        Inherits PersistEntity
        Implements IIfcPropertySingleValue
        Public Property Name As IfcLabel? Implements IIfcProperty.Name
        Public Property Description As IfcLabel?
        Public Property NominalValue As IfcValue Implements IIfcPropertySingleValue.NominalValue
    End Class

End Namespace
