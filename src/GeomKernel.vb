Namespace GeomKernel

    ''' <summary> A point of the calling CAD program. </summary>
    Public Class TORTERIOPoint
        Public Property x As Double
        Public Property y As Double
        Public Property z As Double

        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    ''' <summary> A polygon of the calling CAD program, by its points, with the polygons inside it. </summary>
    Public Class TORTERIOPolygon
        Public Property Points As New List(Of TORTERIOPoint)
        Public Property ChildPolygons As New List(Of TORTERIOPolygon)
    End Class

End Namespace
