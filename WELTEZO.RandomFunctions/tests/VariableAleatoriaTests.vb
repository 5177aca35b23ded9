Imports WELTEZO.RandomFunctions
Imports Xunit

''' <summary>
''' Checks ProbEx against standard normal tail values for both distributions and against the step it
''' takes with zero dispersion.
''' </summary>
Public Class VariableAleatoriaTests
    <Fact>
    Public Sub ProbExNormal()
        Dim v As New VariableAleatoria(TipoDistribucion.Normal)
        v.Central = 10 : v.Dispersion = 2
        Assert.Equal(0.5, v.ProbEx(10), 6)
        ' z = 12 is one deviation above 10, so 0.5 × erfc(1/√2) ≈ 0.1586553.
        Assert.Equal(0.1586553, v.ProbEx(12), 0.000001)
        Assert.Equal(0.8413447, v.ProbEx(8), 0.000001)
        Assert.Equal(0.0013499, v.ProbEx(16), 0.000001)
    End Sub

    <Fact>
    Public Sub ProbExLogNormal()
        ' Mediana 0.2 y desviación 0.5 del logaritmo: una desviación arriba es 0.2·e^0.5.
        Dim v As New VariableAleatoria(TipoDistribucion.LogNormal)
        v.Central = 0.2 : v.Dispersion = 0.5
        Assert.Equal(0.5, v.ProbEx(0.2), 6)
        Assert.Equal(0.1586553, v.ProbEx(0.2 * Math.Exp(0.5)), 0.000001)
        ' The log of this point is two deviations below the median's, so the result is 1 −
        ' 0.0227501.
        Assert.Equal(0.9772499, v.ProbEx(0.2 * Math.Exp(-1.0)), 0.000001)
    End Sub

    <Fact>
    Public Sub ProbExZeroDispersionIsAStep()
        For Each t In {TipoDistribucion.Normal, TipoDistribucion.LogNormal}
            Dim v As New VariableAleatoria(t)
            v.Central = 5
            Assert.Equal(1.0, v.ProbEx(4.99))
            ' At Central itself the step already gives 0, since z < Central is false.
            Assert.Equal(0.0, v.ProbEx(5))
            Assert.Equal(0.0, v.ProbEx(6))
        Next
    End Sub
End Class
