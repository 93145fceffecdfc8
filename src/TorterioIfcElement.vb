' Holds one element's geometry and metadata: polygons, a string property map, an element type,
' storey offsets and names. Every constructor chains to the parameterless one, which sets
' ElementType to None and creates an empty Polygons list.
Imports Xbim.Ifc4.Interfaces

Public Class TorterioIfcElement
    Public Property Polygons As List(Of TORTERIO.TorterioPolygon)
    Public Property Properties As Dictionary(Of String, String)
    Public Property ElementType As IFCHelper.ElementType
    Public Property StoreyXOffset As Double = 0.0
    Public Property StoreyYOffset As Double = 0.0
    Public Property Friendlyname As String = ""
    Public Property IFCID As String = ""
    Public Property IFCTypename As String = ""

    Public Sub New()
        MyBase.New()
        ElementType = IFCHelper.ElementType.None
        Polygons = New List(Of TORTERIO.TorterioPolygon)
    End Sub

    Public Sub New(elementType As IFCHelper.ElementType)
        Me.New()
        Me.ElementType = elementType
    End Sub

    ''' <summary>
    ''' Properties stays Nothing unless one of the dictionary constructors supplies it, and the
    ''' dictionary passed in is stored by reference.
    ''' </summary>
    Public Sub New(properties As Dictionary(Of String, String))
        Me.New()
        Me.Properties = properties
    End Sub

    Public Sub New(ElementType As IFCHelper.ElementType, properties As Dictionary(Of String, String))
        Me.New(ElementType)
        Me.Properties = properties
    End Sub
End Class
