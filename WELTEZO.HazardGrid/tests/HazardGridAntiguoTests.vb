Public Class HazardGridAntiguoTests
    Private Shared ReadOnly Frecuencias() As Double = {0, 0.01, 0.002}
    Private Shared ReadOnly Nombres() As String = {"", "Uno", "Dos"}

    ' A normal file (the two scenarios of Comun) with its bounds updated, read with OpenRead, and its hazard maps.
    <Fact>
    Public Sub NormalEscritoLeidoYMapas()
        Dim arch As String = Path.Combine(Carpeta(), "normal.hg")
        Dim hg As New HazardGridAntiguo
        hg.OpenWrite(arch, TipoVariable.TipoSingle, TipoAmenaza.Viento, TipoDistribucion.LogNormal, 1, 2, 2, Frecuencias, Nombres, New MetadatosCAPRA.MetaDatosCAPRA)
        For Each g As ModGRN In {Malla(11, -99, 50), Malla(11, -99, 0), Malla(6, -99.5, 500), Malla(6, -99.5, 0)}
            hg.AddGRN(g)
        Next
        hg.UpdateBounds(New BoundingBox(-99, -100, 19, 20))
        hg.Close()

        Dim r As New HazardGridAntiguo
        Assert.True(r.OpenRead(arch))
        Assert.Equal(TipoAME.Normal, r.Modo)
        Assert.Equal({-100.0, -99.0}, {r.MetaDatos.WestBound, r.MetaDatos.EastBound})
        Assert.Equal("Dos", r.ScenarioName(2))
        Assert.Equal(0.002, r(2))
        Assert.Equal(500.0, r.GetIntensidad(2, 1, 1, New PointType(-99.7, 19.5, 0), Nothing), 4)
        Assert.Equal(0.0, r.GetIntensidad(2, 1, 1, New PointType(-99.2, 19.5, 0), Nothing))
        Dim b As GridHeader = r.GetBoundsXYZ(1, 1)
        Assert.Equal({-99.0, 50.0, 500.0}, {b.Xhi, b.Zlo, b.Zhi})

        Dim mapas() As ModGRN = r.ComputeHazardMaps(New MallaCalculo(3, 2, -100, -99, 19, 20), 1, {0, 200, 1000}, 9, 0, 500)
        For j As Integer = 1 To 2
            Cerca(10 ^ (1.5 + 0.5 * F200), CDbl(mapas(1).GetZ(2, j)), 0.0001)
            Cerca(10 ^ 2.75, CDbl(mapas(2).GetZ(1, j)), 0.0001)
            Cerca(10 ^ 1.75, CDbl(mapas(1).GetZ(3, j)), 0.0001)
            Cerca(10 ^ 1.95, CDbl(mapas(2).GetZ(3, j)), 0.0001)
        Next

        ' A copy shares the open file and reads any scenario from it.
        Dim c As New HazardGridAntiguo
        c.IgualaCon(r)
        Assert.Equal("Uno", c.ScenarioName(1))
        Assert.Equal(50.0, c.GetIntensidad(1, 1, 1, New PointType(-99.2, 19.5, 0), Nothing), 4)
        r.Close()
    End Sub

    ' A linear file (points in row 1 X, row 2 Y, row 3 value) and its hazard map; each node takes
    ' the nearest point, and the third point has no second scenario.
    <Fact>
    Public Sub LinealEscritoLeidoYMapas()
        Dim arch As String = Path.Combine(Carpeta(), "lineal.hg")
        Dim hg As New HazardGridAntiguo
        hg.OpenWriteLineal(arch, TipoVariable.TipoSingle, TipoAmenaza.Viento, TipoDistribucion.LogNormal, 1, 2, 2, Frecuencias, Nombres, New MetadatosCAPRA.MetaDatosCAPRA)
        For Each v() As Double In {New Double() {50, 50, 50}, New Double() {0, 0, 0}, New Double() {500, 500, 0}, New Double() {0, 0, 0}}
            Dim g As New ModGRN(TipoVariable.TipoSingle, 3, 3, -100, -99, 19, 20, 0, 0)
            For k As Integer = 1 To 3
                g.SetZValue(k, 1, -100.5 + 0.5 * k)
                g.SetZValue(k, 2, 18.5 + 0.5 * k)
                g.SetZValue(k, 3, v(k - 1))
            Next
            hg.AddGRN(g)
        Next
        hg.Close()

        Dim r As New HazardGridAntiguo
        Assert.True(r.OpenRead(arch))
        Assert.Equal(TipoAME.Lineal, r.Modo)
        Assert.Equal(500.0, r.GetIntensidad(2, 1, 1, New PointType(-99.45, 19.5, 0), Nothing))
        ' Levels 1.5 * 1000^((k-1)/3): rate 0.012 to level 2, 0.002 at 3, 0 at 4 (0.01, 0, 0 at the third point).
        Dim L(4) As Double
        For k As Integer = 1 To 4
            L(k) = Math.Log(1.5 * 1000 ^ ((k - 1) / 3))
        Next
        Dim mapas() As ModGRN = r.ComputeHazardMaps(New MallaCalculo(2, 2, -100, -99, 19, 20), 1, {0, 200, 1000}, 4, 0, 500)
        Cerca(Math.Exp(L(2) + F200 * (L(3) - L(2))), CDbl(mapas(1).GetZ(1, 1)), 0.0001)
        Cerca(Math.Exp(L(3) + 0.5 * (L(4) - L(3))), CDbl(mapas(2).GetZ(2, 1)), 0.0001)
        Cerca(Math.Exp(L(2) + 0.5 * (L(3) - L(2))), CDbl(mapas(1).GetZ(2, 2)), 0.0001)
        ' A second computation writes its temporary set again.
        Assert.Equal(mapas(1).GetZ(1, 1), r.ComputeHazardMaps(New MallaCalculo(2, 2, -100, -99, 19, 20), 1, {0, 200, 1000}, 4, 0, 500)(1).GetZ(1, 1))
        r.Close()
    End Sub

    ' A parametric file written with AddSismoParFromCRISIS, its 200-year map (the median,
    ' frequency 0.01), its scenario written again and read with Lee, and one built from its parts.
    <Fact>
    Public Sub ParametricoEscritoLeidoYSismoParametrico()
        Dim dir As String = Carpeta()
        Dim arch As String = Path.Combine(dir, "param.hg")
        Dim hg As New HazardGridAntiguo
        hg.OpenWriteParametrico(arch, TipoVariable.TipoDouble, TipoAmenaza.Sismo, TipoDistribucion.LogNormal, 1, 2, {0, 0.01}, {"", "M7"}, Modelos(), {0, 0.0}, New MetadatosCAPRA.MetaDatosCAPRA)
        Dim region As New RegionSismo With {.Npolate = 0, .Imo = {1}, .TipoFuente = Enumerations.TipoSource.Puntual}
        hg.AddSismoParFromCRISIS(Cabeza(), 7, Foco(), Origen, region)
        hg.Close()

        Dim r As New HazardGridAntiguo
        Assert.True(r.OpenRead(arch))
        Assert.Equal(TipoAME.Parametrico, r.Modo)
        Assert.Equal("M7", r.ScenarioName(1))
        Assert.Equal(1S, r.AttenuationModels(1).TipoBuiltIn)
        Dim malla As New MallaCalculo(3, 3, -100, -99, 19, 20)
        Dim mapas() As ModGRN = r.ComputeHazardMaps(malla, 1, {0, 200}, 41, 0, 1000)
        For i As Integer = 1 To 3
            For j As Integer = 1 To 3
                Cerca(r.GetIntensidad(1, 1, 1, malla.LongLat(i, j), Nothing), CDbl(mapas(1).GetZ(i, j)), 0.02)
            Next
        Next
        Cerca(PgaEpicentro, r.GetIntensidad(1, 1, 1, Origen, Nothing), 0.02)

        Dim otro As String = Path.Combine(dir, "sismo.bin")
        Using fs As New FileStream(otro, FileMode.Create)
            r.EscenarioParametrico.Write(fs)
        End Using
        Dim sp As New SismoParametrico
        Using fs As FileStream = File.OpenRead(otro)
            sp.Lee(New BinaryReader(fs))
        End Using
        Assert.Equal(7.0, sp.Magnitud)
        Assert.Equal(1, sp.Imo(0))
        Assert.Equal(-99.5, sp.Origen.x)
        Assert.Equal(10.0, sp.Foco.Centro.z)
        Cerca(PgaEpicentro, sp.GetIntensidad(Origen, 1, 1, r.AttenuationModels, r.Periodos), 0.02)
        Assert.Equal(0.0, sp.GetIntensidad(New PointType(-98, 19.5, 0), 1, 1, r.AttenuationModels, r.Periodos))

        ' A scenario built from its parts and model, queried, then added with AddSismoPar and read.
        Dim nuevo As New SismoParametrico(Cabeza(), Foco(), Origen, r.AttenuationModels(1), 7, Enumerations.TipoSource.Puntual, 0, 0)
        Cerca(PgaEpicentro, nuevo.GetIntensidad(Origen, 1, 1, r.AttenuationModels, r.Periodos), 0.02)
        r.Close()
        hg.OpenWriteParametrico(Path.Combine(dir, "nuevo.hg"), TipoVariable.TipoDouble, TipoAmenaza.Sismo, TipoDistribucion.LogNormal, 1, 2, {0, 0.01}, {"", "M7"}, Modelos(), {0, 0.0}, New MetadatosCAPRA.MetaDatosCAPRA)
        hg.AddSismoPar(nuevo)
        hg.Close()
        Assert.True(r.OpenRead(Path.Combine(dir, "nuevo.hg")))
        Cerca(PgaEpicentro, r.GetIntensidad(1, 1, 1, Origen, Nothing), 0.02)
        r.Close()
    End Sub

    ' Two sections of three points carrying the plane z = x + 2y, interpolated, written and read.
    <Fact>
    Public Sub EscenarioLinealInterpolaEscribeYLee()
        Dim X() As Double = {0, 0, 0, 0, 1, 1, 1}, Y() As Double = {0, 0, 1, 2, 0, 1, 2}
        Dim Z(6, 1, 1) As Double
        For k As Integer = 1 To 6
            Z(k, 1, 1) = X(k) + 2 * Y(k)
        Next
        Dim e As New EscenarioLineal(X, Y, Z, 3, 0.05, "Seccion")
        Assert.Equal(2.3, e.GetZValueTriangular(New PointType(0.3, 1.0, 0), 1, 1), 9)
        Assert.Equal(3.6, e.GetZValueTriangular(New PointType(0.8, 1.4, 0), 1, 1), 9)
        Assert.True(Double.IsNaN(e.GetZValueTriangular(New PointType(2, 1, 0), 1, 1)))

        Dim arch As String = Path.Combine(Carpeta(), "lineal.esc")
        Using fs As New FileStream(arch, FileMode.Create)
            e.Write(fs)
        End Using
        Dim r As New EscenarioLineal(1, 1)
        Using fs As New FileStream(arch, FileMode.Open)
            r.Read(fs, 1, 1)
        End Using
        Assert.Equal("Seccion", r.Name)
        Assert.Equal(3, r.NumPuntosPorSeccion)
        Assert.Equal(5.0, r.CurrentScenarioHeader(1, 1).Zhi)
        Assert.Equal(3.6, r.GetZValueTriangular(New PointType(0.8, 1.4, 0), 1, 1), 9)
    End Sub

    ' A linear file drawn along its points in the ramp's colour for their values (0, 60 and
    ' 100 at -100, -99.5 and -99), a cross-section scenario drawn in a view wider than its mesh, and
    ' copies by IgualaCon of a file with a loaded scenario, linear (as normal files) and parametric.
    <Fact>
    Public Sub LinealDibujadoYCopiasDeEscenarioCargado()
        Dim dir As String = Carpeta()
        Dim hg As New HazardGridAntiguo
        hg.OpenWriteLineal(Path.Combine(dir, "lineal.hg"), TipoVariable.TipoSingle, TipoAmenaza.Viento, TipoDistribucion.LogNormal, 1, 1, 1, {0, 0.01}, {"", "L"}, New MetadatosCAPRA.MetaDatosCAPRA)
        Dim g As New ModGRN(TipoVariable.TipoSingle, 3, 3, -100, -99, 19, 20, 0, 0)
        For k As Integer = 1 To 3
            g.SetZValue(k, 1, -100.5 + 0.5 * k) : g.SetZValue(k, 2, 19.5) : g.SetZValue(k, 3, {0, 60, 100}(k - 1))
        Next
        hg.AddGRN(g) : hg.Close()
        Dim r As New HazardGridAntiguo
        r.OpenRead(Path.Combine(dir, "lineal.hg"))
        ' 20 pixels a degree: the points fall on pixels 10, 20 and 30 of row 10, each value drawn to the midpoints.
        Dim gr As New GraficaWELTEZO(New BoundingBox(-100.5, -98.5, 19, 20), 40, 20, Drawing.Color.White, Nothing)
        r.DrawBitMap(gr, 1, 1, 1)
        Dim ce As ColorStructure = ColorStructure.DefaultStructure()
        ' Drawing on a transparent bitmap may round each channel by one.
        For Each p() As Integer In {New Integer() {12, 0}, New Integer() {18, 60}, New Integer() {23, 60}, New Integer() {28, 100}}
            Dim esperado As Drawing.Color = ce.GetColor(p(1), 100, 0), hay As Drawing.Color = gr.BM.GetPixel(p(0), 10)
            Assert.InRange(Math.Abs(CInt(esperado.R) - hay.R) + Math.Abs(CInt(esperado.G) - hay.G) + Math.Abs(CInt(esperado.B) - hay.B) + Math.Abs(CInt(esperado.A) - hay.A), 0, 4)
        Next

        ' Two sections of two points; pixels off the unit square are left undrawn.
        Dim Z(4, 1, 1) As Double
        Z(4, 1, 1) = 1
        Dim e As New EscenarioLineal({0, 0, 0, 1, 1}, {0, 0, 1, 0, 1}, Z, 2, 0.05, "S")
        Dim gl As New GraficaWELTEZO(New BoundingBox(-1, 2, -1, 2), 30, 30, Drawing.Color.White, Nothing)
        e.DrawBitMap(gl, 1, 1, ce)
        Assert.Equal(0, gl.BM.GetPixel(2, 2).A)
        Assert.Equal(200, gl.BM.GetPixel(13, 17).A)

        Dim c As New HazardGridAntiguo
        c.IgualaCon(r)
        Assert.Equal(60.0, c.GetIntensidad(1, 1, 1, New PointType(-99.45, 19.5, 0), Nothing))
        hg = New HazardGridAntiguo
        hg.OpenWriteParametrico(Path.Combine(dir, "param.hg"), TipoVariable.TipoDouble, TipoAmenaza.Sismo, TipoDistribucion.LogNormal, 1, 2, {0, 0.01}, {"", "M7"}, Modelos(), {0, 0.0}, New MetadatosCAPRA.MetaDatosCAPRA)
        hg.AddSismoParFromCRISIS(Cabeza(), 7, Foco(), Origen, New RegionSismo With {.Npolate = 0, .Imo = {1}, .TipoFuente = Enumerations.TipoSource.Puntual})
        hg.Close()
        r.OpenRead(Path.Combine(dir, "param.hg"))
        Dim pga As Double = r.GetIntensidad(1, 1, 1, Origen, Nothing)
        c.IgualaCon(r)
        Assert.Equal(pga, c.GetIntensidad(1, 1, 1, Origen, Nothing))
        r.Close()
    End Sub
End Class
