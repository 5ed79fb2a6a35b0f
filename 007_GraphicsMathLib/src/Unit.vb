' Holds length scale constants and shared conversion helpers that multiply or divide by 304.8,
' plus a radians-to-degrees conversion.
Imports CadLib.Math.ListExtensions
Imports CadLib.WinMsg
Imports CadLib

Imports MxDrawXLib

Public Class Unit

    Public Const UnitConst As Double = 304.8
    Public Const METERS As Double = 0.3048
    Public Const MILLIMETERS As Double = UnitConst
    Public Const PRECISION As Double = 1.0E-05

    ''' <summary>
    ''' Multiplies by 304.8, so 2.0 gives 609.6; CovertToYC divides by the same factor and undoes
    ''' it.
    ''' </summary>
    Public Shared Function CovertToMilliMeters(value As Double) As Double
        Return value * MILLIMETERS
    End Function

    Public Shared Function CovertToYC(value As Double) As Double
        Return value / MILLIMETERS
    End Function

    ''' <summary>
    ''' Reads the input as radians and returns degrees, so Math.PI gives 180.
    ''' </summary>
    Public Shared Function CovertToJD(value As Double) As Double
        Return value * 180 / Math.PI
    End Function
End Class
