' Part of the stand-in for the xBIM toolkit, which no package registry here serves: the placement
' graph, the spatial view models and the transformation-operator matrix.
Namespace Xbim.ModelGeometry.Scene

    ''' <summary> One node per product added; graph(product) is Nothing for a product not added. </summary>
    Public Class TransformGraph
        Private ReadOnly m_Model As IfcStore
        Private ReadOnly m_Nodes As New Dictionary(Of IPersistEntity, TransformNode)

        Public Sub New(model As IModel)
            m_Model = CType(model, IfcStore)
        End Sub

        Public Sub AddAllProducts()
            For Each product In m_Model.Instances.OfType(Of IfcProduct)()
                AddProduct(product)
            Next
        End Sub

        Public Function AddProduct(product As IfcProduct) As TransformNode
            If Not m_Nodes.ContainsKey(product) Then m_Nodes.Add(product, New TransformNode(product))
            Return m_Nodes(product)
        End Function

        Default Public ReadOnly Property Item(product As IPersistEntity) As TransformNode
            Get
                Dim node As TransformNode = Nothing
                m_Nodes.TryGetValue(product, node)
                Return node
            End Get
        End Property
    End Class

    Public Class TransformNode
        Private ReadOnly m_Product As IfcProduct

        Friend Sub New(product As IfcProduct)
            m_Product = product
        End Sub

        ''' <summary> The RelativePlacement matrix times the world matrix of PlacementRelTo, up the chain. </summary>
        Public Function WorldMatrix() As XbimMatrix3D
            Dim result As New XbimMatrix3D
            Dim placement = TryCast(m_Product.ObjectPlacement, IfcLocalPlacement)
            While placement IsNot Nothing
                If placement.RelativePlacement IsNot Nothing Then result = result * IfcAxis2PlacementExtensions.ToMatrix3D(placement.RelativePlacement)
                placement = TryCast(placement.PlacementRelTo, IfcLocalPlacement)
            End While
            Return result
        End Function
    End Class

End Namespace

Namespace Xbim.ModelGeometry.Scene.Extensions

    Public Module IIfcCartesianTransformExtensions
        ''' <summary> Rows Axis1, Axis2, Axis3 (+X, +Y, +Z where unset) times Scale (1 where unset), offset LocalOrigin. </summary>
        Public Function ToMatrix3D(transform As IfcCartesianTransformationOperator3D) As XbimMatrix3D
            Dim scale = If(transform.Scale, 1.0)
            Dim axis = Function(d As IfcDirection, fallback As XbimVector3D) XbimVector3D.Multiply(scale, If(d Is Nothing, fallback, d.Vector().Normalized()))
            Dim origin = If(transform.LocalOrigin Is Nothing, New XbimVector3D, transform.LocalOrigin.Vector())
            Return New XbimMatrix3D(axis(transform.Axis1, New XbimVector3D(1, 0, 0)), axis(transform.Axis2, New XbimVector3D(0, 1, 0)),
                                    axis(transform.Axis3, New XbimVector3D(0, 0, 1)), origin)
        End Function
    End Module

End Namespace

Namespace Xbim.Ifc.ViewModels

    Public Interface IXbimViewModel
        ReadOnly Property Children As IEnumerable(Of IXbimViewModel)
        ReadOnly Property Entity As IPersistEntity
    End Interface

    ''' <summary> Children: what IfcRelAggregates puts under the element and what IfcRelContainedInSpatialStructure puts in it. </summary>
    Public Class SpatialViewModel
        Implements IXbimViewModel

        Public Sub New(spatialElement As IPersistEntity, parent As IXbimViewModel)
            Entity = spatialElement
        End Sub

        Public ReadOnly Property Entity As IPersistEntity Implements IXbimViewModel.Entity

        Public ReadOnly Property Children As IEnumerable(Of IXbimViewModel) Implements IXbimViewModel.Children
            Get
                Dim instances = CType(Entity.Model, IfcStore).Instances
                Dim decomposing = instances.OfType(Of IfcRelAggregates)().Where(Function(r) r.RelatingObject Is Entity).SelectMany(Function(r) r.RelatedObjects).Cast(Of IPersistEntity)()
                Dim contained = instances.OfType(Of IfcRelContainedInSpatialStructure)().Where(Function(r) r.RelatingStructure Is Entity).SelectMany(Function(r) r.RelatedElements).Cast(Of IPersistEntity)()
                Return decomposing.Concat(contained).Select(Function(e) CType(New SpatialViewModel(e, Me), IXbimViewModel)).ToList()
            End Get
        End Property
    End Class

End Namespace
