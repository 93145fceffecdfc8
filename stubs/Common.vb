' Part of the stand-in for the xBIM toolkit, which no package registry here serves: the model's base
' types (entities, transactions, the instance handle map) and the geometry structures.
Namespace Xbim.Common

    Public Interface IPersistEntity
        ReadOnly Property EntityLabel As Integer
        ReadOnly Property Model As IModel
    End Interface

    Public Interface IInstantiableEntity
        Inherits IPersistEntity
    End Interface

    Public Interface IModel
    End Interface

    Public Interface ITransaction
        Inherits IDisposable
        Sub Commit()
        Sub RollBack()
    End Interface

    ''' <summary> Names an entity's STEP attributes in their IFC2x3 order; "-" is a position that is not modelled, "*" a derived one. </summary>
    <AttributeUsage(AttributeTargets.Class)>
    Friend Class StepAttributesAttribute
        Inherits Attribute
        Public ReadOnly Names As String()
        Public Sub New(names As String)
            Me.Names = names.Split(","c)
        End Sub
    End Class

    Friend NotInheritable Class StepLayout
        Public Const ROOT As String = "GlobalId,-,Name,Description"
        Public Const OBJECT_ As String = ROOT & ",-"
        Public Const PRODUCT As String = OBJECT_ & ",ObjectPlacement,Representation"
        Public Const ELEMENT As String = PRODUCT & ",-"
        Public Const SPATIAL As String = PRODUCT & ",LongName,CompositionType"
        Public Const TYPEPRODUCT As String = ROOT & ",-,HasPropertySets,-,-"
    End Class

    Public MustInherit Class PersistEntity
        Implements IInstantiableEntity

        Public Property EntityLabel As Integer Implements IPersistEntity.EntityLabel
        Public Property Model As IModel Implements IPersistEntity.Model

        ''' <summary> The entities of the model that are a T, in label order (inverse relations are looked up this way). </summary>
        Friend Function ModelInstances(Of T)() As IEnumerable(Of T)
            Return CType(Model, Xbim.Ifc.IfcStore).Instances.OfType(Of T)()
        End Function
    End Class

    Public Class ExpressMetaProperty
        Public Property PropertyInfo As Reflection.PropertyInfo
    End Class

    Public Delegate Function PropertyTranformDelegate(property_ As ExpressMetaProperty, parentObject As Object) As Object

    ''' <summary> Maps the labels of one model's entities to their copies in another model. </summary>
    Public Class XbimInstanceHandleMap
        Friend ReadOnly FromModel As IModel
        Friend ReadOnly ToModel As IModel
        Friend ReadOnly Copies As New Dictionary(Of Integer, IPersistEntity)

        Public Sub New(fromModel As IModel, toModel As IModel)
            Me.FromModel = fromModel
            Me.ToModel = toModel
        End Sub
    End Class

End Namespace

Namespace Xbim.Common.Step21
    Public Enum XbimSchemaVersion
        Ifc2X3
    End Enum
End Namespace

Namespace Xbim.IO
    Public Enum StorageType
        Ifc
    End Enum
    Public Enum IfcStorageType
        Ifc
    End Enum
    Public Enum XbimStoreType
        InMemoryModel
    End Enum
End Namespace

Namespace Xbim.Common.Geometry

    Public Structure XbimPoint3D
        Public X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    Public Structure XbimVector3D
        Public X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Function Multiply(d As Double, v As XbimVector3D) As XbimVector3D
            Return New XbimVector3D(d * v.X, d * v.Y, d * v.Z)
        End Function

        Friend Function Normalized() As XbimVector3D
            Dim l = Math.Sqrt(X * X + Y * Y + Z * Z)
            Return If(l = 0, Me, New XbimVector3D(X / l, Y / l, Z / l))
        End Function

        Friend Shared Function Cross(a As XbimVector3D, b As XbimVector3D) As XbimVector3D
            Return New XbimVector3D(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function
    End Structure

    ''' <summary>
    ''' An affine matrix in row-vector form: a point p maps to p x M plus the offset, and a * b applies a,
    ''' then b. The linear part is kept less the identity, so a new (zeroed) matrix is the identity.
    ''' </summary>
    Public Structure XbimMatrix3D
        Private m_Delta(,) As Double
        Public Property OffsetX As Double
        Public Property OffsetY As Double
        Public Property OffsetZ As Double

        ''' <summary> Rows are the images of the X, Y and Z unit vectors. </summary>
        Friend Sub New(xRow As XbimVector3D, yRow As XbimVector3D, zRow As XbimVector3D, offset As XbimVector3D)
            SetRows({{xRow.X, xRow.Y, xRow.Z}, {yRow.X, yRow.Y, yRow.Z}, {zRow.X, zRow.Y, zRow.Z}})
            OffsetX = offset.X
            OffsetY = offset.Y
            OffsetZ = offset.Z
        End Sub

        Private Function Rows() As Double(,)
            Dim r(2, 2) As Double
            For i = 0 To 2
                For j = 0 To 2
                    r(i, j) = If(i = j, 1.0, 0.0) + If(m_Delta Is Nothing, 0.0, m_Delta(i, j))
                Next
            Next
            Return r
        End Function

        Private Sub SetRows(r As Double(,))
            Dim d(2, 2) As Double
            For i = 0 To 2
                For j = 0 To 2
                    d(i, j) = r(i, j) - If(i = j, 1.0, 0.0)
                Next
            Next
            m_Delta = d
        End Sub

        Public Function Transform(p As XbimPoint3D) As XbimPoint3D
            Dim v = Transform(New XbimVector3D(p.X, p.Y, p.Z))
            Return New XbimPoint3D(v.X + OffsetX, v.Y + OffsetY, v.Z + OffsetZ)
        End Function

        Public Function Transform(v As XbimVector3D) As XbimVector3D
            Dim r = Rows()
            Return New XbimVector3D(v.X * r(0, 0) + v.Y * r(1, 0) + v.Z * r(2, 0),
                                    v.X * r(0, 1) + v.Y * r(1, 1) + v.Z * r(2, 1),
                                    v.X * r(0, 2) + v.Y * r(1, 2) + v.Z * r(2, 2))
        End Function

        Public Shared Operator *(a As XbimMatrix3D, b As XbimMatrix3D) As XbimMatrix3D
            Dim ra = a.Rows()
            Dim rows(2) As XbimVector3D
            For i = 0 To 2
                rows(i) = b.Transform(New XbimVector3D(ra(i, 0), ra(i, 1), ra(i, 2)))
            Next
            Dim o = b.Transform(New XbimPoint3D(a.OffsetX, a.OffsetY, a.OffsetZ))
            Return New XbimMatrix3D(rows(0), rows(1), rows(2), New XbimVector3D(o.X, o.Y, o.Z))
        End Operator

        ''' <summary> Turns the matrix counter-clockwise about Z by angle (radians). </summary>
        Public Sub RotateAroundZAxis(angle As Double)
            Dim c = Math.Cos(angle), s = Math.Sin(angle)
            Dim turned = Me * New XbimMatrix3D(New XbimVector3D(c, s, 0), New XbimVector3D(-s, c, 0), New XbimVector3D(0, 0, 1), New XbimVector3D)
            m_Delta = turned.m_Delta
            OffsetX = turned.OffsetX
            OffsetY = turned.OffsetY
            OffsetZ = turned.OffsetZ
        End Sub
    End Structure

End Namespace
