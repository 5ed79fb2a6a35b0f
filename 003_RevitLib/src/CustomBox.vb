''' <summary>
''' Holds an integer ID and two public coordinate values for each axis.
''' </summary>
Public Class CustomBox
    Public ID As Integer
    Public X1 As Double
    Public X2 As Double
    Public Y1 As Double
    Public Y2 As Double
    Public Z1 As Double
    Public Z2 As Double
End Class
