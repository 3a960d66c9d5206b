Imports Teigha.Geometry

''' <summary>
''' Plane geometry in XY for the readers: Z is not taken into account unless said.
''' </summary>
Public Module mMath

    ''' <summary>
    ''' Distance in 2D.
    ''' </summary>
    Public Function GetDist2d(ByVal p1 As Point3d, ByVal p2 As Point3d) As Double
        Return Math.Sqrt((p2.X - p1.X) ^ 2 + (p2.Y - p1.Y) ^ 2)
    End Function

    ''' <summary>
    ''' True when p lies on the segment a-b, within cCFG.Tol.
    ''' </summary>
    Public Function PointOnLine(ByVal a As Point3d, ByVal b As Point3d, ByVal p As Point3d) As Boolean
        Dim len2 As Double = (b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2
        Dim t As Double = 0
        If len2 > 0 Then t = Math.Max(0, Math.Min(1, ((p.X - a.X) * (b.X - a.X) + (p.Y - a.Y) * (b.Y - a.Y)) / len2))
        Return GetDist2d(p, New Point3d(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y), 0)) <= cCFG.Tol
    End Function

    ''' <summary>
    ''' Turns pt about pivot by angle (radians, counter-clockwise).
    ''' </summary>
    Public Function RotateVector(ByVal pivot As Point3d, ByVal pt As Point3d, ByVal angle As Double) As Point3d
        Dim dx As Double = pt.X - pivot.X
        Dim dy As Double = pt.Y - pivot.Y
        Return New Point3d(pivot.X + dx * Math.Cos(angle) - dy * Math.Sin(angle), pivot.Y + dx * Math.Sin(angle) + dy * Math.Cos(angle), pt.Z)
    End Function

    ''' <summary>
    ''' Where line a1-a2 crosses line b1-b2 in XY. Each line counts only between its two points
    ''' unless it is extended. With ZeroZ the result lies at Z 0, otherwise at line a's height there.
    ''' Where the lines do not cross, or are parallel, the result has NaN coordinates, which
    ''' PointOnLine rejects.
    ''' </summary>
    Public Function IntersectionVector(ByVal a1 As Point3d, ByVal a2 As Point3d, ByVal b1 As Point3d, ByVal b2 As Point3d,
                                       ByVal ExtendA As Boolean, ByVal ExtendB As Boolean, ByVal ZeroZ As Boolean) As Point3d
        Dim none As New Point3d(Double.NaN, Double.NaN, Double.NaN)
        Dim den As Double = (a2.X - a1.X) * (b2.Y - b1.Y) - (a2.Y - a1.Y) * (b2.X - b1.X)
        If den = 0 Then Return none
        Dim t As Double = ((b1.X - a1.X) * (b2.Y - b1.Y) - (b1.Y - a1.Y) * (b2.X - b1.X)) / den
        Dim u As Double = ((b1.X - a1.X) * (a2.Y - a1.Y) - (b1.Y - a1.Y) * (a2.X - a1.X)) / den
        If (Not ExtendA AndAlso (t < 0 OrElse t > 1)) OrElse (Not ExtendB AndAlso (u < 0 OrElse u > 1)) Then Return none
        Return New Point3d(a1.X + t * (a2.X - a1.X), a1.Y + t * (a2.Y - a1.Y), If(ZeroZ, 0, a1.Z + t * (a2.Z - a1.Z)))
    End Function

End Module
