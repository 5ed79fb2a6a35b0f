Imports Autodesk.Revit.DB

Namespace Global.RevitGeometryLib
    ''' <summary>
    ''' Tolerant comparison and face queries.
    ''' </summary>
    Public Class GeometryGraphy
        ''' <summary>
        ''' An absolute tolerance in model units, so a gap of 1e-6 counts the same however large the
        ''' compared values are.
        ''' </summary>
        Public Const Tolerance As Double = 0.000001

        ''' <summary>
        ''' The comparison is strictly below the tolerance: 1 and 1.0000005 compare equal, while
        ''' values exactly 1e-6 apart do not.
        ''' </summary>
        Public Shared Function double_equals(a As Double, b As Double) As Boolean
            Return Math.Abs(a - b) < Tolerance
        End Function

        ''' <summary>
        ''' The planar faces of the element's solids whose normal points straight up.
        ''' </summary>
        Public Shared Function GetTopFaceFromInstance(doc As Document, app As Autodesk.Revit.ApplicationServices.Application, elem As Element) As List(Of PlanarFace)
            Dim result As New List(Of PlanarFace)
            Dim opt As Options = app.Create.NewGeometryOptions()
            ' Asks Revit to fill in geometry references, so the faces returned carry references
            ' that other API calls can take.
            opt.ComputeReferences = True
            ' Only solids at the top level are searched; a GeometryInstance is not a Solid, so
            ' faces nested in one are passed over.
            For Each obj As GeometryObject In elem.Geometry(opt)
                Dim sld = TryCast(obj, Solid)
                If sld Is Nothing Then Continue For
                For Each f As Face In sld.Faces
                    Dim pf = TryCast(f, PlanarFace)
                    ' With unit normals, this admits only horizontal faces facing up; a face
                    ' tilted by 0.1 degree has Z about 0.9999985, which is 1.5e-6 off, so it is
                    ' left out.
                    If pf IsNot Nothing AndAlso double_equals(pf.FaceNormal.Z, 1) Then result.Add(pf)
                Next
            Next
            Return result
        End Function
    End Class

    Public Class GeometryOperation
        ''' <summary>
        ''' The curves moved vertically onto the plane at height z.
        ''' </summary>
        Public Shared Function CurveArrVerticalToZ(curves As CurveArray, z As Double) As CurveArray
            Dim result As New CurveArray
            For Each c As Curve In curves
                Dim p0 = c.GetEndPoint(0), p1 = c.GetEndPoint(1)
                p0 = New XYZ(p0.X, p0.Y, z)
                p1 = New XYZ(p1.X, p1.Y, z)
                ' Arcs are rebuilt through their midpoint, taken at normalised parameter 0.5 and
                ' dropped to z; every other curve type becomes a straight line between its moved
                ' ends.
                If TypeOf c Is Arc Then
                    Dim pm = c.Evaluate(0.5, True)
                    result.Append(Arc.Create(p0, p1, New XYZ(pm.X, pm.Y, z)))
                Else
                    result.Append(Line.CreateBound(p0, p1))
                End If
            Next
            Return result
        End Function
    End Class

    Public Class MeMatrix
        ''' <summary>
        ''' The vector turned by angle (radians) about the Z axis.
        ''' </summary>
        Public Shared Function MatrixRotationOnZ(v As XYZ, angle As Double) As XYZ
            ' For a positive angle the turn is anticlockwise seen from +Z: (1, 0, 0) by π/2 gives
            ' (0, 1, 0) up to rounding.
            Dim c = Math.Cos(angle), s = Math.Sin(angle)
            Return New XYZ(v.X * c - v.Y * s, v.X * s + v.Y * c, v.Z)
        End Function
    End Class
End Namespace
