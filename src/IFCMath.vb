Imports Xbim.Common.Geometry
Imports Xbim.Ifc2x3.GeometryResource

Public Class IFCMath
    ''' <summary>
    ''' Shared and writable, so changing it alters CmpVal, CmpBE and PointOnLine for every caller.
    ''' CmpPoint does not use it and takes its own tol argument.
    ''' </summary>
    Public Shared Tolerance As Double = 0.01


    ''' <summary>
    ''' Rotate a Pointaround a centerpoint in the 2D Area
    ''' </summary>
    ''' <param name="pointToRotate">Point wich should be rotated Around the Center Point</param>
    ''' <param name="centerPoint">Point used als Center</param>
    ''' <param name="angle">Angle in Degree</param>
    ''' <returns>roated Point in 3D</returns>
    ''' <remarks>http://www.i-programmer.info/programming/84-theory/1427-image-processing-rotating-an-image-algorithm.html?start=2</remarks>
    Public Shared Function RotatePoint(ByVal pointToRotate As XbimPoint3D, ByVal centerPoint As XbimPoint3D, ByVal angle As Double) As XbimPoint3D
        Dim rotatedPoint As XbimPoint3D = Nothing

        ' The angle is in degrees, and a positive angle turns counter-clockwise in the X-Y plane
        ' while Z is kept. Example: (1,0) about (0,0) by 90 gives about (0,1), with X near zero
        ' only through rounding.
        Dim radAngle As Double = DegreeToRad(angle)
        ' Calculate the rotation transformation.
        Dim cosTheta As Double = Math.Cos(radAngle)
        Dim sinTheta As Double = Math.Sin(radAngle)

        'Derivation from the internet link above. Rot = {cos -sin \\ sin cos} *(Point-Center)

        rotatedPoint = New XbimPoint3D(cosTheta * (pointToRotate.X - centerPoint.X) -
                        sinTheta * (pointToRotate.Y - centerPoint.Y) + centerPoint.X,
                 sinTheta * (pointToRotate.X - centerPoint.X) +
                        cosTheta * (pointToRotate.Y - centerPoint.Y) + centerPoint.Y,
                        pointToRotate.Z)

        Return rotatedPoint
    End Function

    ''' <summary>
    ''' Convert Radiant into Degree
    ''' </summary>
    ''' <param name="rad"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RadToDegree(ByVal rad As Double) As Double
        Return rad * (180 / Math.PI)
    End Function

    ''' <summary>
    ''' Convert Degree into radiant
    ''' </summary>
    ''' <param name="degree"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DegreeToRad(ByVal degree As Double) As Double
        Return degree * (Math.PI / 180)
    End Function

    ''' <summary>
    ''' Compare if the two Points are the Same
    ''' </summary>
    ''' <param name="Pnt1"></param>
    ''' <param name="Pnt2"></param>
    ''' <param name="tol">Tolerance formaximum deviation</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CmpPoint(ByVal Pnt1 As XbimPoint3D, ByVal Pnt2 As XbimPoint3D, Optional ByVal tol As Double = 0.001) As Boolean
        ' This is a per-axis box test with inclusive bounds, not a distance. Points 0.001 apart on
        ' each axis match although they are about 0.0017 apart.
        If Pnt1.X - tol <= Pnt2.X AndAlso Pnt1.X + tol >= Pnt2.X AndAlso
           Pnt1.Y - tol <= Pnt2.Y AndAlso Pnt1.Y + tol >= Pnt2.Y AndAlso
           Pnt1.Z - tol <= Pnt2.Z AndAlso Pnt1.Z + tol >= Pnt2.Z Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Compare if the two Points are the Same
    ''' </summary>
    ''' <param name="Pnt1"></param>
    ''' <param name="Pnt2"></param>
    ''' <param name="tol">Tolerance formaximum deviation</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CmpPoint(ByVal Pnt1 As IfcCartesianPoint, ByVal Pnt2 As IfcCartesianPoint, Optional ByVal tol As Double = 0.001) As Boolean
        If Pnt1.X - tol <= Pnt2.X AndAlso Pnt1.X + tol >= Pnt2.X AndAlso
           Pnt1.Y - tol <= Pnt2.Y AndAlso Pnt1.Y + tol >= Pnt2.Y AndAlso
           Pnt1.Z - tol <= Pnt2.Z AndAlso Pnt1.Z + tol >= Pnt2.Z Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Check if Point is on Line
    ''' </summary>
    ''' <param name="g1">Start of the Line</param>
    ''' <param name="g2">End of the Line</param>
    ''' <param name="Pnt">Point to check</param>
    ''' <returns></returns>
    Public Shared Function PointOnLine(ByVal g1 As XbimPoint3D, ByVal g2 As XbimPoint3D, ByVal Pnt As XbimPoint3D) As Boolean
        ' Only X and Y are tested and Z is ignored. A point outside the segment's box, widened by
        ' Tolerance, is rejected here.
        If Not CmpBE(g1.X, g2.X, Pnt.X) OrElse Not CmpBE(g1.Y, g2.Y, Pnt.Y) Then
            Return False
        End If
        ' A vertical segment, or a point straight above g1, divides by zero and gives infinity. A
        ' point equal to g1 gives NaN.
        Dim a As Double = ((g2.Y - g1.Y) / (g2.X - g1.X))
        Dim b As Double = ((Pnt.Y - g1.Y) / (Pnt.X - g1.X))
        ' CmpVal is false for infinities, so two vertical slopes are matched separately, whatever
        ' their sign. The slope tolerance is absolute, not a distance.
        If CmpVal(a, b) OrElse (Double.IsInfinity(a) AndAlso Double.IsInfinity(b)) Then
            Return True 'point on Line
        ElseIf CmpVal(g1.X, g2.X) AndAlso CmpVal(Pnt.X, g2.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
            Return True
        ElseIf CmpVal(g1.Y, g2.Y) AndAlso CmpVal(Pnt.Y, g2.Y) AndAlso CmpBE(g1.X, g2.X, Pnt.X) Then
            Return True
        End If
        ' An endpoint gives a NaN slope, so it is matched here.
        Return CmpPoint(g1, Pnt) OrElse CmpPoint(g2, Pnt)
    End Function

    ''' <summary>
    ''' Compare two values within the tolerance
    ''' </summary>
    ''' <param name="Val1"></param>
    ''' <param name="Val2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CmpVal(ByVal Val1 As Double, ByVal Val2 As Double) As Boolean
        ' The bounds are exclusive, so a difference of exactly Tolerance is not equal. NaN always
        ' gives False.
        If Val1 > Val2 - Tolerance AndAlso Val1 < Val2 + Tolerance Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Compare an value if is between
    ''' </summary>
    ''' <param name="Val1"></param>
    ''' <param name="Val2"></param>
    ''' <param name="CheckVal"></param>
    ''' <returns></returns>
    Public Shared Function CmpBE(ByVal Val1 As Double, ByVal Val2 As Double, ByVal CheckVal As Double) As Boolean
        ' The bounds may come in either order and are widened by Tolerance. Example: 5 and 2 with
        ' 0.01 accept values strictly between 1.99 and 5.01.
        If Val1 < Val2 AndAlso CheckVal > Val1 - Tolerance AndAlso CheckVal < Val2 + Tolerance Then
            Return True
        ElseIf Val1 >= Val2 AndAlso CheckVal < Val1 + Tolerance AndAlso CheckVal > Val2 - Tolerance Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Calculate 2D Distance Ignore Z-Value
    ''' </summary>
    ''' <param name="P1"></param>
    ''' <param name="P2"></param>
    ''' <returns></returns>
    Public Shared Function GetDist2d(ByVal P1 As XbimPoint3D, ByVal P2 As XbimPoint3D) As Double
        ' Example: (0,0) to (3,4) gives 5 whatever the Z values are.
        Return Math.Sqrt((P2.X - P1.X) * (P2.X - P1.X) + (P2.Y - P1.Y) * (P2.Y - P1.Y))
    End Function

    ''' <summary>
    ''' Calculate Angle to X-Axes
    ''' </summary>
    ''' <param name="p1">Start Point</param>
    ''' <param name="p2">End Point</param>
    ''' <returns>Angle IN RAD</returns>
    Public Shared Function AngleFromXAxis(ByVal p1 As XbimPoint3D, p2 As XbimPoint3D) As Double
        Dim a As Double = p2.X - p1.X
        Dim b As Double = p2.Y - p1.Y
        Dim c As Double
        ' Atan is only taken when a is nonzero. Otherwise c stays 0 and the vertical branches
        ' below set the angle.
        If a <> 0 Then c = Math.Atan(b / a)
        Dim Angle As Double
        ' The result lies in [0, 2π), counted counter-clockwise. A positive a with b = 0, and
        ' identical points, match no branch and return 0. Example: a = -1, b = -1 gives π/4 + π =
        ' 5π/4.
        If a < 0 AndAlso b > 0 Then
            'Angle=0 is the vector has the same coordinates
            'between 90 and 180°
            Angle = c + Math.PI
        ElseIf a < 0 AndAlso b < 0 Then
            'between 180 and 270°
            Angle = c + Math.PI
        ElseIf a > 0 AndAlso b < 0 Then
            'between 270 and 360°
            Angle = c + 2 * Math.PI
        ElseIf a > 0 AndAlso b > 0 Then
            'between 0 and 90°
            Angle = c
        ElseIf a = 0 AndAlso b > 0 Then
            Angle = Math.PI / 2
        ElseIf a = 0 AndAlso b < 0 Then
            Angle = 3 * Math.PI / 2
        ElseIf b = 0 AndAlso a < 0 Then
            Angle = Math.PI
        End If
        Return Angle
    End Function

End Class
