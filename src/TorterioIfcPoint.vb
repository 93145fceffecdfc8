' A geometry point extended with an IFC class name, a height and a code; the constructors chain so
' that each sets one field more than the last.
Imports Xbim.Ifc2x3.SharedComponentElements
Imports Xbim.Ifc4.Interfaces

Public Class TorterioIfcPoint
    Inherits GeomKernel.TORTERIOPoint

    Public Property IfcClass As String
    Public Property Height As Double = 0.0
    Public Property Code As String = ""

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(code As String)
        Me.New()
        Me.Code = code
    End Sub
    Public Sub New(code As String, height As Double)
        Me.New(code)
        Me.Height = height
    End Sub
End Class
