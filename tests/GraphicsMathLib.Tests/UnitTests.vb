Imports Xunit
Imports GraphicsMathLib

Public Class UnitTests
    <Fact>
    Public Sub ConvertsFeetMillimetresAndDegrees()
        ' 2 × 304.8 = 609.6, and CovertToYC takes 609.6 back to 2; each value is compared to 6
        ' decimal places.
        Assert.Equal(609.6, Unit.CovertToMilliMeters(2), 6)
        Assert.Equal(2.0, Unit.CovertToYC(609.6), 6)
        Assert.Equal(180.0, Unit.CovertToJD(Math.PI), 6)
    End Sub

    <Fact>
    Public Sub NewLayerIsVisibleAndUnbounded()
        ' A fresh layer is visible, writable and selected, with scale limits at the Integer
        ' extremes.
        Dim layer As New CadLib.GLayer()
        Assert.True(layer.Visiable AndAlso layer.Writeable AndAlso layer.Selected)
        Assert.Equal(Integer.MaxValue, layer.MaxScale)
        Assert.Equal(Integer.MinValue, layer.MinScale)
    End Sub
End Class
