Imports CadLib

Public Class OverlayClass
    Private Const Tolerance As Double = 0.000001

    ''' <summary>
    ''' Whether outline a covers outline b: every point of b lies inside a or on its sides, and no side of
    ''' b crosses a side of a. An empty b is covered by any outline; an empty a covers nothing else.
    ''' </summary>
    Public Shared Function IsOverGraphy(a As GraphicsBlock, b As GraphicsBlock) As Boolean
        If b.Points.Count = 0 Then Return True
        If a.Points.Count < 3 Then Return False
        For Each p In b.Points
            If Not IsInside(a, p.X, p.Y) Then Return False
        Next
        Dim na = a.Points.Count, nb = b.Points.Count
        For i = 0 To na - 1
            For j = 0 To nb - 1
                If IsCrossing(a.Points(i), a.Points((i + 1) Mod na), b.Points(j), b.Points((j + 1) Mod nb)) Then Return False
            Next
        Next
        Return True
    End Function

    Private Shared Function IsInside(a As GraphicsBlock, x As Double, y As Double) As Boolean
        Dim n = a.Points.Count, inside = False
        For i = 0 To n - 1
            Dim p = a.Points(i), q = a.Points((i + 1) Mod n)
            ' On a side counts as inside.
            Dim len = Math.Sqrt((q.X - p.X) ^ 2 + (q.Y - p.Y) ^ 2)
            If Math.Abs(Cross(p, q, (x, y))) <= Tolerance * Math.Max(len, 1) AndAlso
                x >= Math.Min(p.X, q.X) - Tolerance AndAlso x <= Math.Max(p.X, q.X) + Tolerance AndAlso
                y >= Math.Min(p.Y, q.Y) - Tolerance AndAlso y <= Math.Max(p.Y, q.Y) + Tolerance Then Return True
            If (p.Y > y) <> (q.Y > y) AndAlso x < p.X + (y - p.Y) * (q.X - p.X) / (q.Y - p.Y) Then inside = Not inside
        Next
        Return inside
    End Function

    ''' <summary>Whether the two sides cross at a point inside both; touching does not count.</summary>
    Private Shared Function IsCrossing(p1 As (X As Double, Y As Double), p2 As (X As Double, Y As Double), q1 As (X As Double, Y As Double), q2 As (X As Double, Y As Double)) As Boolean
        Dim d1 = Cross(p1, p2, q1), d2 = Cross(p1, p2, q2), d3 = Cross(q1, q2, p1), d4 = Cross(q1, q2, p2)
        Return ((d1 > Tolerance AndAlso d2 < -Tolerance) OrElse (d1 < -Tolerance AndAlso d2 > Tolerance)) AndAlso
            ((d3 > Tolerance AndAlso d4 < -Tolerance) OrElse (d3 < -Tolerance AndAlso d4 > Tolerance))
    End Function

    Private Shared Function Cross(o As (X As Double, Y As Double), a As (X As Double, Y As Double), b As (X As Double, Y As Double)) As Double
        Return (a.X - o.X) * (b.Y - o.Y) - (a.Y - o.Y) * (b.X - o.X)
    End Function
End Class
