Imports Crisis.Geometry
Imports WELTEZO.FileTypes
Imports WELTEZO.HazardGrid
Imports Xunit

''' <summary>
''' One class, so the tests run one after another (the VB file numbers are shared). Input: storms
''' with advisories every 24 h at midnight (one 6 h apart), a coast near longitude -92 with sea to the east, and a
''' topography with sea, a low coastal plain and high ground west of -94.5.
''' </summary>
Public Class JalleBexTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test writes its bases, topography and
    ''' results into its own folder with a unique name.
    ''' </summary>
    Private ReadOnly Carpeta As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "JalleBex" & Guid.NewGuid().ToString("N"))).FullName

    ' Quadruples longitude, latitude, pressure, wind.
    Private Shared Function Huracan(ByVal Nombre As String, ByVal Fecha As Date, ByVal ParamArray D() As Single) As Ciclon
        Dim H As New Ciclon
        ' NumMed counts whole quadruples; integer division drops a trailing incomplete group of
        ' values.
        H.Cabeza.Nombre = Nombre : H.Cabeza.Fecha = Fecha : H.Cabeza.NumMed = D.Length \ 4 : H.Cabeza.Oceano = " Atlantico"
        ' The loop below fills Aviso(1) to Aviso(NumMed), so Initialize gets one more than that
        ' count.
        H.Initialize(H.Cabeza.NumMed + 1)
        For m As Integer = 1 To H.Cabeza.NumMed
            ' Quadruple m occupies D(4m − 4) to D(4m − 1); for m = 2 that is D(4) to D(7).
            H.Aviso(m).Longitud = D(4 * m - 4) : H.Aviso(m).Latitud = D(4 * m - 3) : H.Aviso(m).Presion = D(4 * m - 2) : H.Aviso(m).Velocidad = D(4 * m - 1)
            ' Advisory m falls m − 1 days after Fecha with a zero time of day, so advisories are
            ' 24 h apart at midnight unless a test rewrites them.
            H.Aviso(m).Fecha = Fecha.AddDays(m - 1) : H.Aviso(m).Hora = Date.FromOADate(0)
            ' The test is strictly greater, so the first of equal maxima wins; for Uno that is
            ' advisory 2 with 200.
            If H.Aviso(m).Velocidad > H.Cabeza.VelMax Then H.Cabeza.VelMax = H.Aviso(m).Velocidad : H.Cabeza.NumMedMax = m
        Next
        Return H
    End Function

    Private Shared Function Uno() As Ciclon
        ' Three daily advisories along latitude 19 moving 2 degrees west per day, strongest (950,
        ' 200) at -91 in the middle.
        Return Huracan("Uno", #9/1/2001#, -89, 19, 960, 180, -91, 19, 950, 200, -93, 19, 970, 150)
    End Function

    Private Sub EscribeBase(ByVal Base As String, ByVal ParamArray H() As Ciclon)
        Dim Enc As Integer = FreeFile() : FileOpen(Enc, Base & ".Enc", OpenMode.Binary)
        Dim Med As Integer = FreeFile() : FileOpen(Med, Base & ".Med", OpenMode.Binary)
        For Each f As Integer In {Enc, Med}
            ' The header of each file is a 10-character tag, 25 spaces and the hurricane count as
            ' a 4-byte Integer, 39 bytes in all.
            FilePut(f, "HURACANES ") : FilePut(f, Space(25)) : FilePut(f, H.Length)
        Next
        ' Binary positions count from 1, so the first advisory record starts at byte 40, right
        ' after the 39-byte header.
        Dim Pos As Integer = 40
        For Each C As Ciclon In H
            Dim Cab As CabezaCiclon = C.Cabeza
            ' ByteInicio points at the first advisory of this hurricane in .Med; with 32 bytes per
            ' advisory, Uno starts at 40 and a second hurricane after it at 136.
            Cab.ByteInicio = Pos
            FilePut(Enc, Cab)
            For m As Integer = 1 To Cab.NumMed
                FilePut(Med, C.Aviso(m)) : Pos += 32
            Next
        Next
        FileClose(Enc, Med)
    End Sub

    Private Shared Function LonCosta(ByVal Lat As Double) As Double
        ' The coast passes -92 at latitude 19 and leans 0.05 degrees east per degree north,
        ' reaching -91.85 at latitude 22.
        Return -92 + 0.05 * (Lat - 19)
    End Function

    ' 61 coast points from latitude 16 to 22 (index 0 unused).
    Private Shared Function Costa() As PointType()
        Dim P(61) As PointType
        For k As Integer = 1 To 61
            ' Point k lies at latitude 15.9 + 0.1k: point 1 at 16, point 31 at 19 (on Uno's
            ' track), point 61 at 22.
            P(k) = New PointType(LonCosta(15.9 + k * 0.1), 15.9 + k * 0.1, 0)
        Next
        Return P
    End Function

    Private Function Topo() As ModTopo
        Dim Bil As New MapaBIL
        Bil.LlenaHeaders("I", 17, 13, 16, -95, 23, 0.5, -0.5)
        Bil.OpenCreate(IO.Path.Combine(Carpeta, "Topo"))
        For j As Integer = 1 To 17
            For i As Integer = 1 To 13
                ' Node (i, j) lies at longitude -95.5 + 0.5i and latitude 23.5 − 0.5j; d is how
                ' far east of the coast line it is.
                Dim Lon As Double = -95.5 + i * 0.5, d As Double = Lon - LonCosta(23.5 - j * 0.5)
                ' East of the coast the sea deepens 80 per degree from 5 (d = 1 gives -85); west
                ' of it the ground is 800 at or beyond -94.5 (columns 1 and 2) and 0 on the plain.
                Bil.PutPoint(i, j, If(d > 0, -CInt(5 + 80 * d), If(Lon <= -94.5, 800, 0)))
            Next
        Next
        Bil.Escribe() : Bil.Close()
        ' The BIL is written and closed before ModTopo reads it back from the same path.
        Return New ModTopo(IO.Path.Combine(Carpeta, "Topo"))
    End Function

    Private Shared Function Malla(ByVal H As Ciclon, ByVal Delta As Single) As GridHeader
        Dim Caja As BoundingBox = H.Limites(), Cabeza As New GridHeader
        ' The same construction Calcula uses, so grid nodes in the tests match those of a full
        ' run.
        Cabeza.FillGridHeaderDeltaConstante(Caja.Xmax, Caja.Xmin, Caja.Ymax, Caja.Ymin, Delta)
        Return Cabeza
    End Function

    Private Shared Function Alturas(ByVal Cabeza As GridHeader, ByVal T As ModTopo) As Double(,)
        Dim A(Cabeza.Nx, Cabeza.Ny) As Double
        For j As Integer = 1 To Cabeza.Ny
            For i As Integer = 1 To Cabeza.Nx
                ' Mirrors the height loop of SimulaHuracan, so SimulaTrayectoria gets the same
                ' Alturas as in a full run.
                A(i, j) = T.SacaAltitud(Cabeza.GetCoordinates(i, j), TipoInterpolacion.Closest)
            Next
        Next
        Return A
    End Function

    <Fact>
    Public Sub LeeRevisaEImprimeLaBase()
        ' Dos carries pressure 0 on its second advisory, which the review must report.
        Dim Dos As Ciclon = Huracan("Dos", #8/1/2004#, -88, 21, 990, 120, -90, 20, 0, 160)
        EscribeBase(IO.Path.Combine(Carpeta, "Base"), Uno(), Dos)
        Dim H() As Ciclon = LeeHuracanes(IO.Path.Combine(Carpeta, "Base"), Carpeta)
        ' UBound 2 means the array keeps index 0 unused and the hurricanes at 1 and 2.
        Assert.Equal(2, UBound(H))
        Assert.Equal("Dos", Trim(H(2).Cabeza.Nombre))
        Assert.Equal(" Atlantico", H(2).Cabeza.Oceano)
        Assert.Equal(-93.0F, H(1).Aviso(3).Longitud)
        Assert.Equal(#9/3/2001#, H(1).Aviso(3).Fecha)
        Dim Revision() As String = IO.File.ReadAllLines(IO.Path.Combine(Carpeta, "Revision.txt"))
        Assert.Contains(Revision, Function(l) l.StartsWith("Huracán#: 2. La Presión del aviso: 2"))
        ' Uno has no bad advisory, so the review writes no line for it.
        Assert.DoesNotContain(Revision, Function(l) l.StartsWith("Huracán#: 1"))
        ' After the review the zero pressure of Dos reads 995.
        Assert.Equal(995.0F, H(2).Aviso(2).Presion)
        Dim Tray() As String = IO.File.ReadAllLines(IO.Path.Combine(Carpeta, "Trayectoria1.txt"))
        Assert.StartsWith("-91" & vbTab & "19" & vbTab & "950" & vbTab & "200", Tray(8))
        Assert.Equal("Número de Avisos: 3", Tray(2))
    End Sub

    <Fact>
    Public Sub TrayectoriaHorariaYPerturbada()
        Dim H As Ciclon = Uno()
        Dim T As ArrayList = Trayectoria(H, 1, 0.5)
        ' Three daily advisories span 48 hours, so the hourly track holds 49 entries, hours 0 to
        ' 48.
        Assert.Equal(49, T.Count)
        ' Hour 12 lies halfway between -89 and -91, so linear interpolation gives -90.
        Assert.Equal(-90.0F, CType(T(12), DATOS_AVISO).Longitud, 3)
        ' Hour 36 lies halfway between 950 and 970, giving 960 at noon of the second day.
        Assert.Equal(960.0F, CType(T(36), DATOS_AVISO).Presion, 3)
        Assert.Equal(#9/2/2001 12:00:00 PM#, CType(T(36), DATOS_AVISO).Fecha)
        Dim P As ArrayList = Trayectoria(H, 2, 0.5)
        Assert.Equal(49, P.Count)
        ' Sim 2 perturbs the track, so its last position differs from the recorded one.
        Assert.NotEqual(CType(T(48), DATOS_AVISO).Longitud, CType(P(48), DATOS_AVISO).Longitud)
        ' Uniform: the start moves at most sqrt(3) sigma.
        Dim U As Ciclon = H.Perturba_Trayectoria(0.5, 0)
        ' A uniform spread with deviation 0.5 has half-width sqrt(3) × 0.5 ≈ 0.866, hence the
        ' bound 0.87.
        Assert.InRange(U.Aviso(1).Longitud, -89 - 0.87, -89 + 0.87)
        Assert.Equal(H.Aviso(3).Presion, U.Aviso(3).Presion)
    End Sub

    <Fact>
    Public Sub TrayectoriaHorariaYSimulacionConAvisosDelMismoDia()
        ' Advisories 6 h apart: 00, 06, 12 and 18 h on the first day, 00 and 06 h on the next.
        Dim H As Ciclon = Huracan("Seis", #9/1/2001#, -89, 19, 960, 180, -89.5, 19, 955, 190, -90, 19, 950, 200, -90.5, 19, 955, 190, -91, 19, 960, 180, -91.5, 19, 970, 150)
        For m As Integer = 1 To 6
            ' (m − 1) \ 4 picks the day and ((m − 1) Mod 4) / 4 the fraction of it: m = 2 gives
            ' 0.25, that is 06 h; m = 5 gives 00 h of the next day.
            H.Aviso(m).Fecha = #9/1/2001#.AddDays((m - 1) \ 4) : H.Aviso(m).Hora = Date.FromOADate(((m - 1) Mod 4) / 4)
        Next
        Dim T As ArrayList = Trayectoria(H, 1, 0)
        ' From the first advisory to the last is 30 hours, so the hourly track has 31 entries.
        Assert.Equal(31, T.Count)
        For k As Integer = 1 To 30
            ' Each entry must be exactly one hour after the previous one, across midnight too.
            Assert.Equal(CType(T(k - 1), DATOS_AVISO).Fecha.AddHours(1), CType(T(k), DATOS_AVISO).Fecha)
        Next
        Dim Cabeza As GridHeader = Malla(H, 0.5), Topografia As ModTopo = Topo()
        Dim Viento, Lluvia, Marea As Single(,)
        SimulaTrayectoria(T, H.Cabeza, Cabeza, Alturas(Cabeza, Topografia), Topografia, Costa(), 0, Viento, Lluvia, Marea)
        For Each v As Single In Viento
            Assert.False(Single.IsNaN(v) OrElse Single.IsInfinity(v))
        Next
    End Sub

    <Fact>
    Public Sub VientoLluviaYMareaDeUnaSimulacion()
        Dim H As Ciclon = Uno(), Cabeza As GridHeader = Malla(Uno(), 0.5), T As ModTopo = Topo()
        Dim Viento, Lluvia, Marea As Single(,)
        SimulaTrayectoria(Trayectoria(H, 1, 0), H.Cabeza, Cabeza, Alturas(Cabeza, T), T, Costa(), 0, Viento, Lluvia, Marea)
        ' Nodes: (11, 7) is -91, 19 on the track; (11, 1) is 3 degrees south; (9, 7) is the coast;
        ' (4, 7) is -94.5, high ground; (13, 7) is sea; (1, 7) is off the topography.
        Assert.InRange(Viento(11, 7), 100, 300)
        Assert.InRange(Viento(11, 1), 1, Viento(11, 7) / 2)
        ' The relief factor falls from 2.0 at height 0 to 0.9 + 1.1 × e^-0.64 ≈ 1.48 at 800, and
        ' the high node also lies farther from the track.
        Assert.True(Lluvia(9, 7) > Lluvia(4, 7) AndAlso Lluvia(4, 7) > 0)
        ' Sea nodes have negative height, which takes the sea-level factor 2, so they still get
        ' rain.
        Assert.True(Lluvia(13, 7) > 0)
        ' Off the topography the height is NaN, the relief factor stays 0 and so does the rain.
        Assert.Equal(0, Lluvia(1, 7))
        ' Surge at coast points 2..60 only. At the landfall (point 31, latitude 19) the wind blows
        ' along the coast; about 1.2 degrees to either side it blows onshore and the surge peaks.
        Assert.Equal(0, Marea(1, 1))
        Assert.Equal(0, Marea(61, 1))
        Assert.InRange(Marea(19, 1), 2, 5)
        Assert.InRange(Marea(43, 1), 2, 5)
        Assert.InRange(Marea(31, 1), 0.3, Marea(19, 1) / 2)
    End Sub

    <Fact>
    Public Sub EstadisticasYProfundidadDeInundacion()
        Dim H As Ciclon = Uno(), Cabeza As GridHeader = Malla(Uno(), 0.5), T As ModTopo = Topo()
        Dim Viento, Lluvia, Marea As Single(,)
        SimulaTrayectoria(Trayectoria(H, 1, 0), H.Cabeza, Cabeza, Alturas(Cabeza, T), T, Costa(), 0, Viento, Lluvia, Marea)
        ' Two simulations of an unperturbed track: the mean is the single run, the deviation ~0.
        Dim R As ResultadoHuracan = SimulaHuracan(H, Cabeza, T, Costa(), 0, 2, 0, New CheckBox, 0.3)
        Assert.Equal(Viento(11, 7), R.VMedia(11, 7), 2)
        Assert.Equal(Lluvia(9, 7), R.LMedia(9, 7), 2)
        Assert.InRange(R.VDesv(11, 7), 0, 0.1)
        ' The coast node (-92, 19) at height 0 floods by the surge there; sea and high ground do not.
        Assert.Equal(Marea(31, 1), R.EMedia(9, 7), 2)
        Assert.Equal(0, R.EMedia(13, 7))
        Assert.Equal(0, R.EMedia(4, 7))
        ' The checked box takes the deviation from the coefficient of variation.
        Dim NoSim As New CheckBox With {.Checked = True}
        R = SimulaHuracan(H, Cabeza, T, Costa(), 0, 1, 0, NoSim, 0.3)
        ' With the box checked the deviation is COV times the mean, even with a single simulation.
        Assert.Equal(0.3F * R.VMedia(11, 7), R.VDesv(11, 7), 3)
    End Sub

    <Fact>
    Public Sub LaVentanaCalculaYEscribeLosArchivosDeAmenaza()
        ' Uno is from 2001 and Dos from 2004, so the base spans 4 years and each scenario gets
        ' frequency 0.25.
        EscribeBase(IO.Path.Combine(Carpeta, "Base"), Uno(), Huracan("Dos", #8/1/2004#, -88, 21, 990, 120, -90, 20, 960, 160))
        ' Only the BIL file it writes is needed here; the window reads it from the path.
        Topo()
        Using fs As New IO.FileStream(IO.Path.Combine(Carpeta, "Costa.pol"), IO.FileMode.Create), bw As New IO.BinaryWriter(fs)
            ' The 61 in the header equals the number of vertex pairs written below.
            bw.Write(1) : bw.Write(9) : bw.Write(61) : bw.Write(Space(20).ToCharArray()) : bw.Write(0)
            bw.Write(New Byte(15) {})
            ' Index 0 of Costa() is unused, so it is skipped and only the 61 real points are
            ' written as Single pairs.
            For Each P As PointType In Costa().Skip(1)
                bw.Write(CSng(P.x)) : bw.Write(CSng(P.y))
            Next
        End Using
        Dim F As New frmJalleBex
        ' Showing the form creates its handle, which the BeginInvoke in the paint handler needs.
        F.Show()
        Dim Salida As String = IO.Path.Combine(Carpeta, "Salida")
        F.txtHuracanes.Text = IO.Path.Combine(Carpeta, "Base") : F.txtTopo.Text = IO.Path.Combine(Carpeta, "Topo")
        F.txtCosta.Text = IO.Path.Combine(Carpeta, "Costa.pol") : F.txtSalida.Text = Salida
        ' Sigma, Zona, COV and the check box keep their defaults.
        F.txtDelta.Text = "1" : F.txtNumSim.Text = "2"
        ' PerformClick runs the click handler synchronously, so the results exist when it returns.
        F.btnCalcular.PerformClick()
        Assert.StartsWith("Terminado", F.lblEstado.Text)
        F.picMapa.Refresh()
        Dim BM As Bitmap = F.Grafica.BM
        ' Some pixel of the middle row of the map must differ from the white background.
        Assert.Contains(Enumerable.Range(0, BM.Width).Select(Function(i) BM.GetPixel(i, BM.Height \ 2).ToArgb), Function(c) c <> Color.White.ToArgb)
        F.Close()
        For Each Nombre As String In {"Viento", "Lluvia", "Marea"}
            Dim A As New AMENormal
            Assert.True(A.OpenRead(IO.Path.Combine(Salida, Nombre & ".AME")))
            ' One scenario per hurricane in the base.
            Assert.Equal(2, A.NumScenarios)
            Assert.Equal("Dos", Trim(A.ScenarioName(2)))
            Assert.Equal(0.25, A.Frequency(1), 6)
            A.ReadScenario(1)
            Dim Esc As EscenarioNormal = A.CurrentScenario
            Assert.True(Esc.mvarGrids(1, 1).Zhi > 0)
            A.Close()
        Next
        Dim Grn As New ModGRN(TipoVariable.TipoSingle)
        Grn.ReadGRNFromFile(IO.Path.Combine(Salida, "VientoMedio1.grn"))
        Assert.Equal(11, CInt(Grn.Nx))
        Assert.InRange(Grn.Zhi, 100, 300)
    End Sub

    <Fact>
    Public Sub RevisaAvisoReportaPresionYFechaFueraDeOrden()
        Dim H As Ciclon = Huracan("Tres", #9/1/2001#, -89, 19, 700, 180, -91, 19, 950, 200, -93, 19, 970, 150)
        H.Aviso(2).Hora = Date.FromOADate(0.5)
        H.Aviso(3).Fecha = #9/1/2001#
        EscribeBase(IO.Path.Combine(Carpeta, "Base"), H)
        H = LeeHuracanes(IO.Path.Combine(Carpeta, "Base"), Carpeta)(1)
        Dim L() As String = IO.File.ReadAllLines(IO.Path.Combine(Carpeta, "Revision.txt"))
        Assert.Equal(2, L.Length)
        Assert.StartsWith("Huracán#: 1. La Presión del aviso: 1", L(0))
        Assert.StartsWith("Huracán#: 1. La Fecha del aviso: 3", L(1))
        Assert.Contains("fecha Anterior", L(1))
        Assert.Equal(995.0F, H.Aviso(1).Presion)
    End Sub

    <Fact>
    Public Sub CalculaVientoCeroDentroDelRadioYDecreceConLaDistancia()
        Dim H As Ciclon = Uno()
        ' Pressure 950: radius of maximum winds 41.6 km; sites due north of the eye.
        Dim V() As Single = (From dLat In {0.2, 0.6, 1.2, 2.4} Select Calcula_Viento(H.Aviso(2), H.Aviso(1), New PointType(-91, 19 + dLat, 0), H.Cabeza)).ToArray()
        Assert.Equal(0, V(0))
        Assert.True(V(1) > V(2) AndAlso V(2) > V(3) AndAlso V(3) > 0)
    End Sub

    ''' <summary>
    ''' pressure 1013 must give no surge at all.
    ''' </summary>
    <Fact>
    Public Sub CalculaMareaCeroConPresion1013YTerminaConVientoFuerteEnAguaProfunda()
        Assert.Equal(0, Calcula_Marea(1013, 80, 150, 1, 100))
        Assert.True(Calcula_Marea(950, 80, 150, 1, 100) > 0)
        ' 320 km/h at 190 km from a 910 mb eye over 115 m: the root, 21.795, lies on a rounding step.
        Dim T As Threading.Tasks.Task(Of Single) = Threading.Tasks.Task.Run(Function() Calcula_Marea(910, 190, 320, 1, 115))
        Assert.True(T.Wait(10000))
        Assert.InRange(T.Result, 21.79, 21.8)
        ' 190 km/h at 490 km over 33 m: the root, 34.18, lies past the depth.
        Assert.InRange(Calcula_Marea(950, 490, 190, 1, 33), 34.17, 34.19)
    End Sub

    <Fact>
    Public Sub ElevacionesMareaLeeElUltimoPuntoDePico()
        ' The coast node (9, 7), -92, 19 at height 0, lies on the last of three peak points.
        Dim Cabeza As GridHeader = Malla(Uno(), 0.5), Calc(Cabeza.Nx, Cabeza.Ny) As Boolean, E, D As Single(,)
        ' Index 0 stays unused; the same peaks serve as mean and deviation.
        Dim Picos() As PointType = {Nothing, New PointType(-92, 16, 1), New PointType(-92, 17.5, 1), New PointType(-92, 19, 2.5)}
        ' Only this node is marked, so it alone gets a flood depth.
        Calc(9, 7) = True
        elevacionesMarea(Calc, Cabeza, E, D, Nothing, Topo(), Picos, Picos, 0, 0, 0, 0)
        Assert.Equal(2.5, E(9, 7))
    End Sub

    <Fact>
    Public Sub CalculaLluviaCeroMasAllaDe650KmYBajoElNivelDelMar()
        ' At 600 km the linear branch gives 6.3856 − 0.0098 × 600 ≈ 0.51, still positive.
        Assert.True(Calcula_Lluvia(600, 0, 150, 0) > 0)
        ' 651 falls in no branch, so the rain factor stays 0.
        Assert.Equal(0, Calcula_Lluvia(651, 0, 150, 0))
        ' Ground below sea level takes the sea-level relief factor.
        Assert.True(Calcula_Lluvia(100, 0, 150, 0) > 0)
        Assert.Equal(Calcula_Lluvia(100, 0, 150, 0), Calcula_Lluvia(100, -20, 150, 0))
    End Sub

    <Fact>
    Public Sub EstadisticasPrecipPorSimulacionesYPorCOV()
        Dim Cabeza As New GridHeader
        ' A 1 × 1 grid: only element (1, 1) of the 2 × 2 arrays below is read.
        Cabeza.FillGridHeader(1, 1, 0, 0, 0, 0, 0, 0)
        Dim Suma(,) As Single = {{0, 0}, {0, 30}}, Cuad(,) As Single = {{0, 0}, {0, 312}}, Var(1, 1), Desv(1, 1) As Single
        ' The sum 30 and square sum 312 over 3 simulations give mean 10 and second moment 104.
        EstadisticasPrecip(Cabeza, 3, 0.5, Suma, Cuad, New CheckBox, Var, Desv)
        Assert.Equal(10, Suma(1, 1))
        Assert.Equal(4, Var(1, 1))
        Assert.Equal(2, Desv(1, 1))
        ' The first call turned Suma into the mean, so it is reset; Var is set to -1 to show the
        ' COV path leaves it alone.
        Suma = {{0, 0}, {0, 30}} : Var(1, 1) = -1
        EstadisticasPrecip(Cabeza, 3, 0.5, Suma, Cuad, New CheckBox With {.Checked = True}, Var, Desv)
        ' COV 0.5 times the mean of 10 gives 5.
        Assert.Equal(5, Desv(1, 1))
        Assert.Equal(-1, Var(1, 1))
    End Sub
End Class
