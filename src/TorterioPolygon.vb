' Represents a polygon as a list of CurveHelper segments, built either one segment at a time or
' from a point list that is closed into a loop.
Imports Xbim.Common.Geometry

Public Class TorterioPolygon
    Public Property Segments As List(Of CurveHelper)
    Public ReadOnly Property SegmentsCount As Integer
        Get
            SegmentsCount = 0
            If Not Segments Is Nothing AndAlso Segments.Count > 0 Then
                SegmentsCount = Segments.Count
            End If
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        Segments = New List(Of CurveHelper)
    End Sub

    Public Sub AddSegment(segment As CurveHelper)
        If Segments Is Nothing Then Segments = New List(Of CurveHelper)
        Segments.Add(segment)
    End Sub

    Public Sub AddPoints(points As List(Of XbimPoint3D))
        AddPointsToPoylgon(Me, points)
    End Sub

    ''' <summary>
    ''' Connects each point to the next and the last back to the first, e.g. A, B, C gives AB, BC,
    ''' CA, while a single point gives one segment from itself to itself. Null or empty input adds
    ''' nothing, and new segments are appended after any existing ones.
    ''' </summary>
    Public Shared Sub AddPointsToPoylgon(polygon As TorterioPolygon, points As List(Of XbimPoint3D))
        If Not polygon Is Nothing AndAlso Not points Is Nothing AndAlso points.Count > 0 Then
            For i = 0 To points.Count - 1
                If i + 1 <= points.Count - 1 Then
                    polygon.AddSegment(New CurveHelper(points.Item(i), points.Item(i + 1)))
                Else
                    polygon.AddSegment(New CurveHelper(points.Item(i), points.Item(0)))
                End If
            Next
        End If
    End Sub
End Class
