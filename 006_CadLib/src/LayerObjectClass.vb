Public Class LayerObjectClass
    ''' <summary>
    ''' Offsets the outline of block by distance, outward, or inward when inside is set: each side moves
    ''' parallel to itself and the corners are where the moved sides meet. The result is Nothing for an
    ''' outline of fewer than three points, and empty when an inward offset closes the outline up.
    ''' The layer is where the result is drawn; the outline does not depend on it.
    ''' </summary>
    Public Shared Sub GetExtenGraphy(layer As GLayer, block As GraphicsBlock, distance As Double, ByRef result As GraphicsBlock, inside As Boolean)
        result = Nothing
        Dim pts = block.Points
        Dim n = pts.Count
        If n < 3 Then Return
        ' Twice the signed area: positive when the points run anticlockwise, where the outward normal
        ' of a side (dx, dy) is (dy, -dx).
        Dim area = 0.0
        For i = 0 To n - 1
            Dim q = pts((i + 1) Mod n)
            area += pts(i).X * q.Y - q.X * pts(i).Y
        Next
        Dim d = If(inside, -distance, distance) * If(area < 0, -1, 1)
        result = New GraphicsBlock()
        For i = 0 To n - 1
            Dim p0 = pts((i + n - 1) Mod n), p1 = pts(i), p2 = pts((i + 1) Mod n)
            Dim l1 = Math.Sqrt((p1.X - p0.X) ^ 2 + (p1.Y - p0.Y) ^ 2), l2 = Math.Sqrt((p2.X - p1.X) ^ 2 + (p2.Y - p1.Y) ^ 2)
            Dim n1x = (p1.Y - p0.Y) / l1, n1y = -(p1.X - p0.X) / l1
            Dim n2x = (p2.Y - p1.Y) / l2, n2y = -(p2.X - p1.X) / l2
            Dim k = 1 + n1x * n2x + n1y * n2y
            ' A side that turns straight back has no meeting point; the corner moves along its side's normal.
            If k < 0.000001 Then
                result.Points.Add((p1.X + d * n2x, p1.Y + d * n2y))
            Else
                result.Points.Add((p1.X + d * (n1x + n2x) / k, p1.Y + d * (n1y + n2y) / k))
            End If
        Next
        ' An inward offset wider than the outline turns its sides round: nothing is left of it.
        For i = 0 To n - 1
            Dim a = pts(i), b = pts((i + 1) Mod n), c = result.Points(i), e = result.Points((i + 1) Mod n)
            If inside AndAlso (b.X - a.X) * (e.X - c.X) + (b.Y - a.Y) * (e.Y - c.Y) <= 0 Then
                result.Points.Clear()
                Exit For
            End If
        Next
    End Sub
End Class
