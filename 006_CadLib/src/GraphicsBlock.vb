''' <summary>
''' A closed plan outline: its corner points in order, the last joined back to the first.
''' </summary>
Public Class GraphicsBlock
    Public ReadOnly Points As New List(Of (X As Double, Y As Double))
End Class
