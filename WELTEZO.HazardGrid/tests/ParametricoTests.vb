''' <summary>
''' Writes a one-scenario parametric file with EscribeParametrico, reads it back and checks its
''' frequency, built-in model, epicentral intensity and dispersion, then its 200-year maps: the
''' median without site effects and twice the median with the grid from EfectosSitio, whose
''' amplification is 2. After Close the file must open exclusively, and it then reopens to the same
''' epicentral value.
''' </summary>
Public Class ParametricoTests
    ''' <summary>Site-effect grid over the scenario grid: period 1 s everywhere and amplification 2.</summary>
    Private Shared Function EfectosSitio(ByVal dir As String) As MallaEfectosSitioSismo
        Dim base As String = Path.Combine(dir, "sitio")
        ' Site periods of 1 s on the same 11 by 11 nodes, -100..-99 by 19..20, that Cabeza gives
        ' the scenario.
        Malla(11, -99, 1).WriteGRNToFile(base & ".grd")
        ' After the leading 0 come two acceleration levels and two periods, the ones the loops
        ' below fill.
        Dim acel() As Double = {0, 1, 100000}, per() As Double = {0, 0, 1}
        Dim ft As New FTSitioSismo(1, acel, per)
        For nivel As Integer = 1 To 2
            For periodo As Integer = 1 To 2
                ft.SetFTValue(1, nivel, periodo, 2)
            Next
        Next
        Dim m As New MallaEfectosSitioSismo
        m.OpenCreate(base, 1, acel, per)
        ' One transfer function per node of the period grid: 11 × 11 = 121.
        For k As Integer = 1 To 121
            m.AddEfectosPunto(ft)
        Next
        m.Close()
        Dim s As New MallaEfectosSitioSismo
        Assert.Empty(s.OpenRead(base))
        Return s
    End Function

    ' Written with a built-in model, read back; with frequency 0.01 the 200-year map is the
    ' median (rate 0.01 * 0.5) and twice it with an amplification of 2.
    <Fact>
    Public Sub AMEParametricoEscritoLeidoYMapas()
        Dim dir As String = Carpeta()
        Dim arch As String = Path.Combine(dir, "param.ame")
        EscribeParametrico(arch)

        Dim ame As New AMEParametrico
        Assert.True(ame.OpenRead(arch))
        Assert.Equal(1, ame.NumScenarios)
        Assert.Equal(1, ame.NumIntensities)
        Assert.Equal(0.01, ame.Frequency(1))
        Assert.Equal(1S, ame.ModelosAtenuacion(1).TipoBuiltIn)
        Cerca(PgaEpicentro, ame.GetIntensidad(1, 1, 1, Origen), 0.02)
        Cerca(0.26 * Math.Log(10), ame.GetIntensidad(1, 1, 2, Origen), 0.001)
        Assert.True(Double.IsNaN(ame.GetIntensidad(1, 1, 1, New PointType(-98, 19.5, 0))))

        Dim malla As New MallaCalculo(3, 3, -100, -99, 19, 20)
        ' Frequency 0.01 makes the 200-year rate 0.005 an exceedance probability of 0.5 for the
        ' scenario, so each node gets the median.
        Dim sin() As ModGRN = ame.ComputeHazardMaps(malla, 1, {0, 200}, 41, 0, 1000, Nothing)
        Dim con() As ModGRN = ame.ComputeHazardMaps(malla, 1, {0, 200}, 41, 0, 1000, {Nothing, EfectosSitio(dir)})
        For i As Integer = 1 To 3
            For j As Integer = 1 To 3
                Dim mediana As Double = ame.GetIntensidad(1, 1, 1, malla.LongLat(i, j))
                Cerca(mediana, CDbl(sin(1).GetZ(i, j)), 0.02)
                Cerca(2 * mediana, CDbl(con(1).GetZ(i, j)), 0.02)
            Next
        Next
        ame.Close()

        ' Close lets the file go, and opening it again loads scenario 1 afresh.
        Using fs As New FileStream(arch, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
        Assert.True(ame.OpenRead(arch))
        Cerca(PgaEpicentro, ame.GetIntensidad(1, 1, 1, Origen), 0.02)
        ame.Close()
    End Sub
End Class
