Imports Xbim.Common.Geometry

''' <summary>
''' One polyline segment, straight unless a center is given, in which case it is an arc with angles
''' in radians.
''' </summary>
Public Class CurveHelper
    ''' <summary>
    ''' Koordinate startpunkt Polylinie
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StartPoint As XbimPoint3D
    ''' <summary>
    ''' Koordinate Endpunkt Polylinie
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EndPoint As XbimPoint3D
    ''' <summary>
    ''' Stellt eine Berechnungsvariable da, ob die Information über den Bulgefaktor erfolgt.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Bulge As Double
    ''' <summary>
    ''' true=Arc linie
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsArc As Boolean
    ''' <summary>
    ''' Mittelpunkt des Kreises für die Arclinie
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Center As XbimPoint3D
    ''' <summary>
    ''' Startwinkel der Linie [Radiant]
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StartAngle As Double
    ''' <summary>
    ''' Ende Winkel der Line [Radiant]
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EndAngle As Double
    ''' <summary>
    ''' Radius des Kreises für eine Arcline
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Radius As Double


    Public Sub New()
        Me.IsArc = False
    End Sub

    Public Sub New(ByVal startPoint As XbimPoint3D,
                   ByVal endPoint As XbimPoint3D)
        Me.New()
        Me.StartPoint = startPoint
        Me.EndPoint = endPoint
    End Sub

    ''' <summary>
    ''' The bulge is only stored here, and IsArc stays False.
    ''' </summary>
    Public Sub New(ByVal startPoint As XbimPoint3D,
                   ByVal endPoint As XbimPoint3D,
                   ByVal bulge As Double)
        Me.New(startPoint, endPoint)
        Me.Bulge = bulge
    End Sub

    ''' <summary>
    ''' Every constructor that takes a center marks the segment as an arc.
    ''' </summary>
    Public Sub New(ByVal startPoint As XbimPoint3D,
                   ByVal endPoint As XbimPoint3D,
                   ByVal center As XbimPoint3D)
        Me.New(startPoint, endPoint)
        Me.Center = center
        Me.IsArc = True
    End Sub

    Public Sub New(ByVal startPoint As XbimPoint3D,
                   ByVal endPoint As XbimPoint3D,
                   ByVal center As XbimPoint3D,
                   ByVal startAngle As Double,
                   ByVal endAngle As Double)
        Me.New(startPoint, endPoint, center)
        Me.StartAngle = startAngle
        Me.EndAngle = endAngle
    End Sub

    Public Sub New(ByVal startPoint As XbimPoint3D,
                   ByVal endPoint As XbimPoint3D,
                   ByVal center As XbimPoint3D,
                   ByVal startAngle As Double,
                   ByVal endAngle As Double,
                   ByVal radius As Double)
        Me.New(startPoint, endPoint, center, startAngle, endAngle)
        Me.Radius = radius
    End Sub

    Public Function Copy(Optional ByVal invert As Boolean = False) As CurveHelper
        Dim temp = New CurveHelper(Me.StartPoint,
                                   Me.EndPoint,
                                   Me.Center,
                                   Me.StartAngle,
                                   Me.EndAngle,
                                   Me.Radius)

        ' Needed because the six-argument constructor always sets IsArc True. Without this line a
        ' straight segment would be copied as an arc.
        temp.IsArc = Me.IsArc
        temp.Bulge = Me.Bulge
        ' Only the endpoints are swapped. Center, angles, Radius and Bulge are copied as they are.
        If invert Then
            Dim buffer = temp.StartPoint
            temp.StartPoint = temp.EndPoint
            temp.EndPoint = buffer
        End If
        Return temp
    End Function
End Class
