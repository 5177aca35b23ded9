Imports Crisis.GeneralFunctions
Imports Xunit

Public Class GeneralFunctionsTests
    ' Curva como la arman los llamadores: índices desde 1, X = ln(intensidad), Y = tasa = 0.1/intensidad.
    Private ReadOnly X() As Double = {0, Math.Log(1), Math.Log(10), Math.Log(100)}
    Private ReadOnly Y() As Double = {0, 0.1, 0.01, 0.001}

    <Fact>
    Public Sub AInterpolaInsideTheCurve()
        Dim k As Integer
        ' Entre los niveles 1 y 10: la tasa 0.1/sqrt(10) corresponde a la intensidad sqrt(10).
        Assert.Equal(Math.Sqrt(10), Interpolation.AInterpola(X, Y, 3, 0.1 / Math.Sqrt(10), k), 6)
        Assert.Equal(1, k)
        Assert.Equal(50.0, Interpolation.AInterpola(X, Y, 3, 0.002, k), 6)
        Assert.Equal(2, k)
        ' Tasa nula en el nivel superior: interpolación lineal en la tasa.
        Dim Y0() As Double = {0, 0.1, 0.01, 0}
        Assert.Equal(Math.Sqrt(1000), Interpolation.AInterpola(X, Y0, 3, 0.005, k), 6)
        Assert.Equal(2, k)
    End Sub

    <Fact>
    Public Sub AInterpolaBeyondTheCurve()
        Dim k As Integer
        ' Más frecuente que el primer nivel: 0. Menos frecuente que el último: el último nivel.
        Assert.Equal(0.0, Interpolation.AInterpola(X, Y, 3, 0.5, k))
        Assert.Equal(0, k)
        Assert.Equal(100.0, Interpolation.AInterpola(X, Y, 3, 0.0001, k), 6)
        Assert.Equal(3, k)
        ' Una celda sin excedencias (todas las tasas 0) da 0.
        Assert.Equal(0.0, Interpolation.AInterpola(X, {0, 0, 0, 0}, 3, 1 / 475.0, k))
    End Sub

    <Fact>
    Public Sub QuitaPathDropsFolders()
        Assert.Equal("modelo.atn", Text.QuitaPath("C:\datos\atenuacion\modelo.atn"))
        Assert.Equal("modelo.atn", Text.QuitaPath("/home/u/atn/modelo.atn"))
        Assert.Equal("modelo.atn", Text.QuitaPath("modelo.atn"))
    End Sub
End Class
