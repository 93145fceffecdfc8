' Part of the stand-in for the xBIM toolkit, which no package registry here serves: the IFC2x3
' geometry, topology, profile, representation and presentation entities, and the placement matrix.
Namespace Xbim.Ifc2x3.GeometryResource

    Public Enum IfcTrimmingPreference
        CARTESIAN
        PARAMETER
        UNSPECIFIED
    End Enum

    Public Enum IfcTransitionCode
        DISCONTINUOUS
        CONTINUOUS
        CONTSAMEGRADIENT
        CONTSAMEGRADIENTSAMECURVATURE
    End Enum

    Public MustInherit Class IfcRepresentationItem
        Inherits PersistEntity
    End Class

    ''' <summary> The placement select (2D or 3D). </summary>
    Public Interface IfcAxis2Placement
        Inherits IPersistEntity
    End Interface

    Public MustInherit Class IfcPlacement
        Inherits IfcRepresentationItem
        Public Property Location As IfcCartesianPoint
    End Class

    <StepAttributes("Location,RefDirection")>
    Public Class IfcAxis2Placement2D
        Inherits IfcPlacement
        Implements IfcAxis2Placement
        Public Property RefDirection As IfcDirection

        ''' <summary> The normalised X and Y axes; X from RefDirection, +X where unset. </summary>
        Public ReadOnly Property P As List(Of XbimVector3D)
            Get
                Dim x = If(RefDirection Is Nothing, New XbimVector3D(1, 0, 0), New XbimVector3D(RefDirection.X, RefDirection.Y, 0).Normalized())
                Return New List(Of XbimVector3D) From {x, New XbimVector3D(-x.Y, x.X, 0)}
            End Get
        End Property
    End Class

    <StepAttributes("Location,Axis,RefDirection")>
    Public Class IfcAxis2Placement3D
        Inherits IfcPlacement
        Implements IfcAxis2Placement
        Public Property Axis As IfcDirection
        Public Property RefDirection As IfcDirection

        ''' <summary> The normalised X, Y and Z axes from RefDirection and Axis, +X and +Z where unset. </summary>
        Public ReadOnly Property P As List(Of XbimVector3D)
            Get
                Dim z = If(Axis Is Nothing, New XbimVector3D(0, 0, 1), Axis.Vector().Normalized())
                Dim refX = If(RefDirection Is Nothing, New XbimVector3D(1, 0, 0), RefDirection.Vector())
                Dim along = refX.X * z.X + refX.Y * z.Y + refX.Z * z.Z
                Dim x = New XbimVector3D(refX.X - along * z.X, refX.Y - along * z.Y, refX.Z - along * z.Z).Normalized()
                Return New List(Of XbimVector3D) From {x, XbimVector3D.Cross(z, x), z}
            End Get
        End Property
    End Class

    Public Module IfcAxis2PlacementExtensions
        ''' <summary> Rows are the placement's X, Y and Z axes, the offset its Location. </summary>
        Public Function ToMatrix3D(placement As IfcAxis2Placement) As XbimMatrix3D
            Dim axes As List(Of XbimVector3D)
            If TypeOf placement Is IfcAxis2Placement2D Then
                axes = CType(placement, IfcAxis2Placement2D).P
                axes.Add(New XbimVector3D(0, 0, 1))
            Else
                axes = CType(placement, IfcAxis2Placement3D).P
            End If
            Dim location = CType(placement, IfcPlacement).Location
            Dim offset = If(location Is Nothing, New XbimVector3D, location.Vector())
            Return New XbimMatrix3D(axes(0), axes(1), axes(2), offset)
        End Function
    End Module

    ''' <summary> Coordinates read as X, Y and Z; a coordinate the entity does not have is NaN. </summary>
    Public MustInherit Class IfcCoordinates
        Inherits IfcRepresentationItem

        Protected Function Coordinate(index As Integer, values As List(Of Double)) As Double
            Return If(index < values.Count, values(index), Double.NaN)
        End Function

        Protected Sub SetCoordinate(index As Integer, value As Double, values As List(Of Double))
            While values.Count <= index
                values.Add(0)
            End While
            values(index) = value
        End Sub

        Friend Function Vector() As XbimVector3D
            Dim v = Values()
            Return New XbimVector3D(If(v.Count > 0, v(0), 0), If(v.Count > 1, v(1), 0), If(v.Count > 2, v(2), 0))
        End Function

        Protected MustOverride Function Values() As List(Of Double)

        Public Property X As Double
            Get
                Return Coordinate(0, Values())
            End Get
            Set(value As Double)
                SetCoordinate(0, value, Values())
            End Set
        End Property

        Public Property Y As Double
            Get
                Return Coordinate(1, Values())
            End Get
            Set(value As Double)
                SetCoordinate(1, value, Values())
            End Set
        End Property

        Public Property Z As Double
            Get
                Return Coordinate(2, Values())
            End Get
            Set(value As Double)
                SetCoordinate(2, value, Values())
            End Set
        End Property

        Public Sub SetXYZ(x As Double, y As Double, z As Double)
            Values().Clear()
            Values().AddRange({x, y, z})
        End Sub
    End Class

    <StepAttributes("Coordinates")>
    Public Class IfcCartesianPoint
        Inherits IfcCoordinates
        Implements IIfcCartesianPoint
        Public Property Coordinates As New List(Of Double)

        Protected Overrides Function Values() As List(Of Double)
            Return Coordinates
        End Function
    End Class

    <StepAttributes("DirectionRatios")>
    Public Class IfcDirection
        Inherits IfcCoordinates
        Public Property DirectionRatios As New List(Of Double)

        Protected Overrides Function Values() As List(Of Double)
            Return DirectionRatios
        End Function
    End Class

    Public MustInherit Class IfcCurve
        Inherits IfcRepresentationItem
    End Class

    <StepAttributes("Points")>
    Public Class IfcPolyline
        Inherits IfcCurve
        Implements IIfcPolyline
        Public ReadOnly Property Points As New List(Of IfcCartesianPoint) Implements IIfcPolyline.Points
    End Class

    ''' <summary>
    ''' The segment list is the only property here; the xBIM class also has the IFC2x3 SelfIntersect
    ''' attribute, which this stub leaves out.
    ''' </summary>
    <StepAttributes("Segments,-")>
    Public Class IfcCompositeCurve
        Inherits IfcCurve
        Public ReadOnly Property Segments As New List(Of IfcCompositeCurveSegment)
    End Class

    <StepAttributes("Transition,SameSense,ParentCurve")>
    Public Class IfcCompositeCurveSegment
        Inherits IfcRepresentationItem
        Public Property Transition As IfcTransitionCode
        Public Property SameSense As Boolean
        Public Property ParentCurve As IfcCurve
    End Class

    ''' <summary>
    ''' The xBIM class has a SenseAgreement property, which this stub leaves out. Trim1 and Trim2
    ''' here hold IfcValue items, while in IFC2x3 a trim is a cartesian point or a parameter value.
    ''' </summary>
    <StepAttributes("BasisCurve,Trim1,Trim2,-,MasterRepresentation")>
    Public Class IfcTrimmedCurve
        Inherits IfcCurve
        Public Property BasisCurve As IfcCurve
        Public ReadOnly Property Trim1 As New List(Of IfcValue)
        Public ReadOnly Property Trim2 As New List(Of IfcValue)
        Public Property MasterRepresentation As IfcTrimmingPreference
    End Class

    <StepAttributes("Position,Radius")>
    Public Class IfcCircle
        Inherits IfcCurve
        Public Property Position As IfcAxis2Placement
        Public Property Radius As IfcPositiveLengthMeasure
    End Class

    <StepAttributes("MappingSource,MappingTarget")>
    Public Class IfcMappedItem
        Inherits IfcRepresentationItem
        Implements IIfcMappedItem
        Public Property MappingSource As IfcRepresentationMap
        Public Property MappingTarget As IfcCartesianTransformationOperator3D
    End Class

    <StepAttributes("Axis1,Axis2,LocalOrigin,Scale,Axis3")>
    Public Class IfcCartesianTransformationOperator3D
        Inherits IfcRepresentationItem
        Public Property Axis1 As IfcDirection
        Public Property Axis2 As IfcDirection
        Public Property LocalOrigin As IfcCartesianPoint
        Public Property Scale As Double?
        Public Property Axis3 As IfcDirection
    End Class

End Namespace

Namespace Xbim.Ifc2x3.GeometricConstraintResource

    Public MustInherit Class IfcObjectPlacement
        Inherits PersistEntity
    End Class

    <StepAttributes("PlacementRelTo,RelativePlacement")>
    Public Class IfcLocalPlacement
        Inherits IfcObjectPlacement
        Public Property PlacementRelTo As IfcObjectPlacement
        Public Property RelativePlacement As IfcAxis2Placement
    End Class

End Namespace

Namespace Xbim.Ifc2x3.GeometricModelResource

    <StepAttributes("SweptArea,Position,ExtrudedDirection,Depth")>
    Public Class IfcExtrudedAreaSolid
        Inherits IfcRepresentationItem
        Implements IIfcExtrudedAreaSolid
        Public Property SweptArea As IfcProfileDef Implements IIfcExtrudedAreaSolid.SweptArea
        Public Property Position As IfcAxis2Placement3D Implements IIfcExtrudedAreaSolid.Position
        Public Property ExtrudedDirection As IfcDirection Implements IIfcExtrudedAreaSolid.ExtrudedDirection
        Public Property Depth As Double Implements IIfcExtrudedAreaSolid.Depth
    End Class

    <StepAttributes("Outer")>
    Public Class IfcFacetedBrep
        Inherits IfcRepresentationItem
        Implements IIfcFacetedBrep
        Public Property Outer As IfcClosedShell
    End Class

    <StepAttributes("SbsmBoundary")>
    Public Class IfcShellBasedSurfaceModel
        Inherits IfcRepresentationItem
        Public ReadOnly Property SbsmBoundary As New List(Of IfcShell)
    End Class

    <StepAttributes("FbsmFaces")>
    Public Class IfcFaceBasedSurfaceModel
        Inherits IfcRepresentationItem
        Public ReadOnly Property FbsmFaces As New List(Of IfcConnectedFaceSet)
    End Class

    ''' <summary>
    ''' This stub has no Elements property, unlike the xBIM class, so a geometric set here carries
    ''' no members.
    ''' </summary>
    <StepAttributes("-")>
    Public Class IfcGeometricSet
        Inherits IfcRepresentationItem
    End Class

    ''' <summary>
    ''' This stub has none of the Operator, FirstOperand and SecondOperand properties of the xBIM
    ''' class, so no operand can be read or set here.
    ''' </summary>
    <StepAttributes("-,-,-")>
    Public Class IfcBooleanClippingResult
        Inherits IfcRepresentationItem
    End Class

End Namespace

Namespace Xbim.Ifc2x3.TopologyResource

    ''' <summary> The shell select (closed or open). </summary>
    Public Interface IfcShell
        Inherits IPersistEntity
    End Interface

    <StepAttributes("CfsFaces")>
    Public Class IfcConnectedFaceSet
        Inherits IfcRepresentationItem
        Public ReadOnly Property CfsFaces As New List(Of IfcFace)
    End Class

    <StepAttributes("CfsFaces")>
    Public Class IfcClosedShell
        Inherits IfcConnectedFaceSet
        Implements IfcShell, IIfcClosedShell

        Private ReadOnly Property IIfcClosedShell_CfsFaces As List(Of IfcFace) Implements IIfcClosedShell.CfsFaces
            Get
                Return CfsFaces
            End Get
        End Property
    End Class

    <StepAttributes("CfsFaces")>
    Public Class IfcOpenShell
        Inherits IfcConnectedFaceSet
        Implements IfcShell, IIfcOpenShell

        Private ReadOnly Property IIfcOpenShell_CfsFaces As List(Of IfcFace) Implements IIfcOpenShell.CfsFaces
            Get
                Return CfsFaces
            End Get
        End Property
    End Class

    <StepAttributes("Bounds")>
    Public Class IfcFace
        Inherits IfcRepresentationItem
        Implements IIfcFace
        Public ReadOnly Property Bounds As New List(Of IfcFaceBound)
    End Class

    ''' <summary>
    ''' Orientation has no property in this stub, unlike the xBIM class, so the sense of a bound
    ''' cannot be read here.
    ''' </summary>
    <StepAttributes("Bound,-")>
    Public Class IfcFaceBound
        Inherits IfcRepresentationItem
        Public Property Bound As IfcLoop
    End Class

    <StepAttributes("Bound,-")>
    Public Class IfcFaceOuterBound
        Inherits IfcFaceBound
    End Class

    Public MustInherit Class IfcLoop
        Inherits IfcRepresentationItem
    End Class

    <StepAttributes("Polygon")>
    Public Class IfcPolyLoop
        Inherits IfcLoop
        Public ReadOnly Property Polygon As New List(Of IfcCartesianPoint)
    End Class

End Namespace

Namespace Xbim.Ifc2x3.ProfileResource

    Public Enum IfcProfileTypeEnum
        CURVE
        AREA
    End Enum

    Public MustInherit Class IfcProfileDef
        Inherits PersistEntity
        Public Property ProfileType As IfcProfileTypeEnum
    End Class

    <StepAttributes("ProfileType,-,OuterCurve")>
    Public Class IfcArbitraryClosedProfileDef
        Inherits IfcProfileDef
        Public Property OuterCurve As IfcCurve
    End Class

    <StepAttributes("ProfileType,-,Position,XDim,YDim")>
    Public Class IfcRectangleProfileDef
        Inherits IfcProfileDef
        Public Property Position As IfcAxis2Placement2D
        Public Property XDim As IfcPositiveLengthMeasure
        Public Property YDim As IfcPositiveLengthMeasure
    End Class

    <StepAttributes("ProfileType,-,Position,Radius")>
    Public Class IfcCircleProfileDef
        Inherits IfcProfileDef
        Public Property Position As IfcAxis2Placement2D
        Public Property Radius As IfcPositiveLengthMeasure
    End Class

    ''' <summary>
    ''' FilletRadius, which is optional in IFC2x3, has no property in this stub, unlike the xBIM
    ''' class. ProfileName is left out of every profile in this stub.
    ''' </summary>
    <StepAttributes("ProfileType,-,Position,OverallWidth,OverallDepth,WebThickness,FlangeThickness,-")>
    Public Class IfcIShapeProfileDef
        Inherits IfcProfileDef
        Public Property Position As IfcAxis2Placement2D
        Public Property OverallWidth As Double
        Public Property OverallDepth As Double
        Public Property WebThickness As Double
        Public Property FlangeThickness As Double
    End Class

End Namespace

Namespace Xbim.Ifc2x3.RepresentationResource

    Public MustInherit Class IfcRepresentationContext
        Inherits PersistEntity
        Public Property ContextIdentifier As IfcLabel?
        Public Property ContextType As IfcLabel?
    End Class

    <StepAttributes("ContextIdentifier,ContextType,CoordinateSpaceDimension,Precision,WorldCoordinateSystem,-")>
    Public Class IfcGeometricRepresentationContext
        Inherits IfcRepresentationContext
        Public Property CoordinateSpaceDimension As Integer
        Public Property Precision As Double?
        Public Property WorldCoordinateSystem As IfcAxis2Placement
    End Class

    Public MustInherit Class IfcRepresentation
        Inherits PersistEntity
        Public Property ContextOfItems As IfcRepresentationContext
        Public Property RepresentationIdentifier As IfcLabel?
        Public Property RepresentationType As IfcLabel?
        Public ReadOnly Property Items As New List(Of IfcRepresentationItem)
    End Class

    <StepAttributes("ContextOfItems,RepresentationIdentifier,RepresentationType,Items")>
    Public Class IfcShapeRepresentation
        Inherits IfcRepresentation
    End Class

    Public MustInherit Class IfcProductRepresentation
        Inherits PersistEntity
        Public ReadOnly Property Representations As New List(Of IfcRepresentation)
    End Class

    <StepAttributes("-,-,Representations")>
    Public Class IfcProductDefinitionShape
        Inherits IfcProductRepresentation
    End Class

    <StepAttributes("MappingOrigin,MappedRepresentation")>
    Public Class IfcRepresentationMap
        Inherits PersistEntity
        Public Property MappingOrigin As IfcAxis2Placement
        Public Property MappedRepresentation As IfcRepresentation
    End Class

End Namespace

Namespace Xbim.Ifc2x3.PresentationResource

    <StepAttributes("-,Red,Green,Blue")>
    Public Class IfcColourRgb
        Inherits PersistEntity
        Public Property Red As Double
        Public Property Green As Double
        Public Property Blue As Double
    End Class

End Namespace

Namespace Xbim.Ifc2x3.PresentationAppearanceResource

    ''' <summary>
    ''' SurfaceColour is the only property here; the xBIM class also exposes Transparency and the
    ''' other rendering colours and factors.
    ''' </summary>
    <StepAttributes("SurfaceColour,-,-,-,-,-,-,-,-")>
    Public Class IfcSurfaceStyleRendering
        Inherits PersistEntity
        Public Property SurfaceColour As IfcColourRgb
    End Class

    <StepAttributes("-,-,Styles")>
    Public Class IfcSurfaceStyle
        Inherits PersistEntity
        Public ReadOnly Property Styles As New List(Of PersistEntity)
    End Class

    <StepAttributes("Styles")>
    Public Class IfcPresentationStyleAssignment
        Inherits PersistEntity
        Public ReadOnly Property Styles As New List(Of PersistEntity)
    End Class

    <StepAttributes("Item,Styles,-")>
    Public Class IfcStyledItem
        Inherits IfcRepresentationItem
        Public Property Item As IfcRepresentationItem
        Public ReadOnly Property Styles As New List(Of IfcPresentationStyleAssignment)
    End Class

End Namespace
