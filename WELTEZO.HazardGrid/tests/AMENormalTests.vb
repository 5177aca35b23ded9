Public Class AMENormalTests
    ' Two scenarios written, read back, looked up and turned into hazard maps for two return periods.
    <Fact>
    Public Sub EscenariosEscritosLeidosYMapasDeAmenaza()
        Dim arch As String = Path.Combine(Carpeta(), "normal.ame")
        EscribeNormal(arch)

        Dim ame As New AMENormal
        Assert.True(ame.OpenRead(arch))
        Assert.Equal(2, ame.NumScenarios)
        Assert.Equal(TipoAmenaza.Viento, ame.HazardType)
        Assert.Equal("Dos", ame.ScenarioName(2))
        Assert.Equal(0.01, ame.Frequency(1))
        Assert.Equal(500.0, ame.GetIntensidad(2, 1, 1, New PointType(-99.7, 19.5, 0)), 4)
        Assert.True(Double.IsNaN(ame.GetIntensidad(2, 1, 1, New PointType(-99.2, 19.5, 0))))

        Dim g(,) As Double = Nothing
        ame.GetIntensityGrid(g, 1, 2, 1)
        Assert.Equal(11, UBound(g, 1))
        Assert.Equal(30.0, g(3, 5))

        ' Bounds over both scenarios; the metadata took the grid extents while writing.
        Dim b As GridHeader = ame.GetBoundsXYZ(2, 1)
        Assert.Equal(-99.0, b.Xhi, 6)
        Assert.Equal(10.0, b.Zlo)
        Assert.Equal(110.0, b.Zhi)
        Dim bb As BoundingBox = ame.BoundsXY
        Assert.Equal({-100.0, -99.0, 19.0, 20.0}, {bb.Xmin, bb.Xmax, bb.Ymin, bb.Ymax})

        ' Nodes at -100 and -99.5 see both scenarios, the node at -99 only the first (NaN adds nothing).
        Dim mapas() As ModGRN = ame.ComputeHazardMaps(New MallaCalculo(3, 2, -100, -99, 19, 20), 1, {0, 200, 1000}, 9, 0, 500, Nothing)
        For j As Integer = 1 To 2
            For i As Integer = 1 To 2
                Cerca(10 ^ (1.5 + 0.5 * F200), CDbl(mapas(1).GetZ(i, j)), 0.0001)
                Cerca(10 ^ 2.75, CDbl(mapas(2).GetZ(i, j)), 0.0001)
            Next
            Cerca(10 ^ 1.75, CDbl(mapas(1).GetZ(3, j)), 0.0001)
            Cerca(10 ^ 1.95, CDbl(mapas(2).GetZ(3, j)), 0.0001)
        Next
        Assert.Equal(10 ^ 1.75, mapas(1).Zhi, 3)
        ame.Close()
    End Sub

    ' The bitmap of scenario 1, intensity 2, coloured over that grid's own Z range (10 to 110).
    <Fact>
    Public Sub DrawPureBitMapPintaLaMallaPedida()
        Dim arch As String = Path.Combine(Carpeta(), "normal.ame")
        EscribeNormal(arch)
        Dim ame As New AMENormal
        ame.OpenRead(arch)
        Dim ce As ColorStructure = ColorStructure.DefaultStructure()
        ' 40 pixels over -101..-99: pixel 20 is -100 (value 10), pixel 39 is -99.05 (value 105).
        Dim bm As Drawing.Bitmap = ame.DrawPureBitMap(40, 20, New BoundingBox(-101, -99, 19, 20), 1, 2, 1, ce)
        Assert.Equal(0, bm.GetPixel(5, 10).A)
        Assert.Equal(ce.GetColor(10, 110, 10).ToArgb, bm.GetPixel(20, 10).ToArgb)
        Assert.Equal(ce.GetColor(105, 110, 10).ToArgb, bm.GetPixel(39, 10).ToArgb)
        Assert.NotEqual(bm.GetPixel(20, 10).ToArgb, bm.GetPixel(39, 10).ToArgb)
        ame.Close()
    End Sub

    ' The registry finds both hazard classes beside the libraries and opens each file by its class name.
    <Fact>
    Public Sub AMEFactoryAbreCadaClase()
        Dim dir As String = Carpeta()
        EscribeNormal(Path.Combine(dir, "normal.ame"))
        EscribeParametrico(Path.Combine(dir, "param.ame"))

        Dim a As IAME = AMEFactory.getAME(Path.Combine(dir, "normal.ame"))
        Assert.IsType(Of AMENormal)(a)
        Assert.True(a.OpenRead(Path.Combine(dir, "normal.ame")))
        Assert.Equal(0.002, a.Frequency(2))
        a.Close()
        Dim p As IAME = AMEFactory.getAME(Path.Combine(dir, "param.ame"))
        Assert.IsType(Of AMEParametrico)(p)
        Assert.True(p.OpenRead(Path.Combine(dir, "param.ame")))
        Assert.Equal("M7", p.ScenarioName(1))
        Assert.Throws(Of InvalidCastException)(Function() AMEFactory.getAME(Path.Combine(dir, "no.ame")))
    End Sub
End Class
