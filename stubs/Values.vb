' Part of the stand-in for the xBIM toolkit, which no package registry here serves: IFC2x3 values
' (labels, GlobalIds, measures, the value select) and the unit entities.
Namespace Xbim.Ifc2x3.MeasureResource

    ''' <summary> The value select that NominalValue and the trims of a curve take. </summary>
    Public Interface IfcValue
    End Interface

    Public Structure IfcLabel
        Implements IfcValue
        Public ReadOnly Property Value As String

        Public Sub New(value As String)
            Me.Value = value
        End Sub

        Public Shared Widening Operator CType(value As String) As IfcLabel
            Return New IfcLabel(value)
        End Operator

        Public Shared Widening Operator CType(label As IfcLabel) As String
            Return label.Value
        End Operator

        Public Overrides Function ToString() As String
            Return If(Value, "")
        End Function
    End Structure

    Public Structure IfcParameterValue
        Implements IfcValue
        Public ReadOnly Property Value As Double

        Public Sub New(value As Double)
            Me.Value = value
        End Sub

        Public Shared Widening Operator CType(value As Double) As IfcParameterValue
            Return New IfcParameterValue(value)
        End Operator

        Public Overrides Function ToString() As String
            Return Value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function
    End Structure

    ''' <summary>
    ''' The IFC2x3 schema, and xBIM with it, count IfcPositiveLengthMeasure among the measures of
    ''' the IfcValue select; this stub structure does not implement IfcValue, so it cannot serve as
    ''' a NominalValue or trim here.
    ''' </summary>
    Public Structure IfcPositiveLengthMeasure
        Public ReadOnly Property Value As Double

        Public Sub New(value As Double)
            Me.Value = value
        End Sub

        Public Shared Widening Operator CType(value As Double) As IfcPositiveLengthMeasure
            Return New IfcPositiveLengthMeasure(value)
        End Operator
    End Structure

    ''' <summary>
    ''' This enum and the two below hold only a few members, where the IFC2x3 schema and xBIM define
    ''' many more unit types, SI names and prefixes.
    ''' </summary>
    Public Enum IfcUnitEnum
        LENGTHUNIT
        AREAUNIT
        VOLUMEUNIT
        PLANEANGLEUNIT
    End Enum

    Public Enum IfcSIUnitName
        METRE
        SQUARE_METRE
        CUBIC_METRE
        RADIAN
    End Enum

    Public Enum IfcSIPrefix
        MILLI
    End Enum

    <StepAttributes("*,UnitType,Prefix,Name")>
    Public Class IfcSIUnit
        Inherits PersistEntity
        Public Property UnitType As IfcUnitEnum
        Public Property Prefix As IfcSIPrefix?
        Public Property Name As IfcSIUnitName
    End Class

    <StepAttributes("Units")>
    Public Class IfcUnitAssignment
        Inherits PersistEntity
        ''' <summary>
        ''' In the schema and in xBIM, Units is a set of any IfcUnit, including derived and
        ''' conversion units; this stub takes SI units only.
        ''' </summary>
        Public Property Units As New List(Of IfcSIUnit)
    End Class

End Namespace

Namespace Xbim.Ifc2x3.UtilityResource

    Public Structure IfcGloballyUniqueId
        Private Const Digits As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_$"
        Public ReadOnly Property Value As String

        Public Sub New(value As String)
            Me.Value = value
        End Sub

        ''' <summary> The 22-character IFC form: the Guid's 128 bits, in the order of its text form, as 2 + 21 x 6 bits. </summary>
        Public Shared Function FromGuid(guid As Guid) As IfcGloballyUniqueId
            Dim hex = guid.ToString("N")
            Dim bytes(15) As Byte
            For i = 0 To 15
                bytes(i) = System.Convert.ToByte(hex.Substring(i * 2, 2), 16)
            Next
            Dim text As New Text.StringBuilder(22)
            text.Append(Digits(bytes(0) >> 6)).Append(Digits(bytes(0) And 63))
            For i = 1 To 13 Step 3
                Dim n As Integer = (CInt(bytes(i)) << 16) Or (CInt(bytes(i + 1)) << 8) Or bytes(i + 2)
                For shift = 18 To 0 Step -6
                    text.Append(Digits((n >> shift) And 63))
                Next
            Next
            Return New IfcGloballyUniqueId(text.ToString)
        End Function

        Public Shared Widening Operator CType(value As String) As IfcGloballyUniqueId
            Return New IfcGloballyUniqueId(value)
        End Operator

        Public Shared Operator =(a As IfcGloballyUniqueId, b As IfcGloballyUniqueId) As Boolean
            Return String.Equals(a.Value, b.Value)
        End Operator

        Public Shared Operator <>(a As IfcGloballyUniqueId, b As IfcGloballyUniqueId) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return If(Value, "")
        End Function
    End Structure

End Namespace
