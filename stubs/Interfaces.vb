' Part of the stand-in for the xBIM toolkit, which no package registry here serves: the entity
' interfaces that the library tests entities against or passes them as.
Namespace Xbim.Ifc4.Interfaces

    Public Interface IIfcProduct
        Inherits IPersistEntity
        ReadOnly Property Name As IfcLabel?
        ReadOnly Property GlobalId As IfcGloballyUniqueId
        ReadOnly Property IsDefinedBy As IEnumerable(Of IfcRelDefinesByProperties)
    End Interface

    Public Interface IIfcBuildingStorey
        Inherits IIfcProduct
    End Interface

    ''' <summary>
    ''' The members here return IFC2x3 classes, where the xBIM Ifc4 interfaces return interface
    ''' types such as IIfcDirection and IIfcProfileDef.
    ''' </summary>
    Public Interface IIfcExtrudedAreaSolid
        Inherits IPersistEntity
        ReadOnly Property Depth As Double
        ReadOnly Property ExtrudedDirection As IfcDirection
        ReadOnly Property Position As IfcAxis2Placement3D
        ReadOnly Property SweptArea As IfcProfileDef
    End Interface

    Public Interface IIfcMappedItem
        Inherits IPersistEntity
    End Interface

    Public Interface IIfcPolyline
        Inherits IPersistEntity
        ReadOnly Property Points As List(Of IfcCartesianPoint)
    End Interface

    Public Interface IIfcFacetedBrep
        Inherits IPersistEntity
    End Interface

    Public Interface IIfcCartesianPoint
        Inherits IPersistEntity
    End Interface

    Public Interface IIfcClosedShell
        Inherits IPersistEntity
        ReadOnly Property CfsFaces As List(Of IfcFace)
    End Interface

    Public Interface IIfcOpenShell
        Inherits IPersistEntity
        ReadOnly Property CfsFaces As List(Of IfcFace)
    End Interface

    Public Interface IIfcFace
        Inherits IPersistEntity
    End Interface

End Namespace

Namespace Xbim.Ifc2x3.Interfaces

    Public Interface IIfcPropertySet
        Inherits IPersistEntity
        Property Name As IfcLabel?
        Property GlobalId As IfcGloballyUniqueId
        ReadOnly Property HasProperties As List(Of IIfcProperty)
    End Interface

    Public Interface IIfcProperty
        Inherits IPersistEntity
        ReadOnly Property Name As IfcLabel?
    End Interface

    Public Interface IIfcPropertySingleValue
        Inherits IIfcProperty
        ReadOnly Property NominalValue As IfcValue
    End Interface

End Namespace
