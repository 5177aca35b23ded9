Imports WELTEZO.FileTypes
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions
Imports Crisis.Geometry

''' <summary>
''' The computation the main window runs. Every hurricane of the database gets its own grid
''' (Limites() at the chosen spacing) and NumSim simulations of its track, the recorded one first
''' and then perturbed ones. Each simulation keeps, over the hours of its track, the maximum wind
''' and rain at the nodes and the maximum surge at the coast points; their mean and deviation over
''' the simulations make one scenario per hurricane in the hazard files.
''' </summary>
Friend Module modCalculo

    ''' <summary>
    ''' Mean and deviation grids of one hurricane, indexed (column, row) from 1: wind, rain and flood
    ''' depth.
    ''' </summary>
    Friend Class ResultadoHuracan
        Public VMedia, VDesv, LMedia, LDesv, EMedia, EDesv As Single(,)
    End Class

    ''' <summary>
    ''' Loads the .Enc/.Med pair, writes the advisory problems to Revision.txt and each track to
    ''' TrayectoriaK.txt in Carpeta.
    ''' </summary>
    Public Function LeeHuracanes(ByVal ArchHuracanes As String, ByVal Carpeta As String) As Ciclon()
        Dim Huracanes() As Ciclon = Ciclon.CargaHuracanes(ArchHuracanes)
        Dim NArchErr As Integer = FreeFile()
        FileOpen(NArchErr, IO.Path.Combine(Carpeta, "Revision.txt"), OpenMode.Output)
        For k As Integer = 1 To UBound(Huracanes)
            RevisaAviso(Huracanes(k), NArchErr, k)
            Huracanes(k).ImprimeAvisos(IO.Path.Combine(Carpeta, "Trayectoria" & k & ".txt"))
        Next
        FileClose(NArchErr)
        Return Huracanes
    End Function

    ''' <summary>
    ''' Hourly track of simulation Sim: the recorded track for Sim 1, a normally perturbed one after.
    ''' </summary>
    Public Function Trayectoria(ByVal Huracan As Ciclon, ByVal Sim As Integer, ByVal Sigma As Single) As ArrayList
        If Sim > 1 Then Huracan = Huracan.Perturba_Trayectoria(Sigma, 1)
        Return Huracan.NormalizaDuracion1Hora()
    End Function

    ''' <summary>
    ''' One simulation. Every hour that has a previous one gives the wind and the rain at every node
    ''' and the surge at the coast points 2..N-1 (Normal_Costa reads a neighbour on each side); each
    ''' keeps its maximum. Alturas is the ground height at the nodes; the depth for the surge is the
    ''' one under the eye, 0 off the topography. Marea is indexed (point, 1).
    ''' </summary>
    Public Sub SimulaTrayectoria(ByVal Avisos As ArrayList, ByVal CabezaHuracan As CabezaCiclon, ByVal Cabeza As GridHeader, ByVal Alturas(,) As Double, ByVal Topo As ModTopo, ByVal Costa() As PointType, ByVal Zona As Integer, ByRef Viento(,) As Single, ByRef Lluvia(,) As Single, ByRef Marea(,) As Single)
        iniciaArregloSingle(Cabeza, Viento)
        iniciaArregloSingle(Cabeza, Lluvia)
        ReDim Marea(UBound(Costa), 1)
        For h As Integer = 1 To Avisos.Count - 1
            Dim Aviso As DATOS_AVISO = Avisos(h), Anterior As DATOS_AVISO = Avisos(h - 1)
            Dim Ojo As New PointType(Aviso.Longitud, Aviso.Latitud, 0)
            For j As Integer = 1 To Cabeza.Ny
                For i As Integer = 1 To Cabeza.Nx
                    Dim Nodo As PointType = Cabeza.GetCoordinates(i, j)
                    Dim V As Single = Calcula_Viento(Aviso, Anterior, Nodo, CabezaHuracan)
                    Viento(i, j) = Math.Max(Viento(i, j), V)
                    Lluvia(i, j) = Math.Max(Lluvia(i, j), CSng(Calcula_Lluvia(Nodo.DistGeo(Nodo, Ojo), Alturas(i, j), V, Zona)))
                Next
            Next
            Dim Prof As Double = -Topo.SacaAltitud(Ojo, TipoInterpolacion.Closest)
            If Double.IsNaN(Prof) Then Prof = 0
            For K As Integer = 2 To UBound(Costa) - 1
                Dim VK As Single = Calcula_Viento(Aviso, Anterior, Costa(K), CabezaHuracan)
                Dim FNormal As Single = Normal_Costa(Aviso.Longitud, Aviso.Latitud, Costa(K).x, Costa(K).y, Costa, K)
                Marea(K, 1) = Math.Max(Marea(K, 1), Calcula_Marea(Aviso.Presion, Costa(K).DistGeo(Costa(K), Ojo), VK, FNormal, Prof))
            Next
        Next
    End Sub

    ''' <summary>
    ''' NumSim simulations of one hurricane on its grid: mean and deviation of the wind and rain at
    ''' the nodes and of the surge at the coast points, then the flood depth that surge gives over
    ''' the land nodes of the topography (height 0 or more).
    ''' </summary>
    Public Function SimulaHuracan(ByVal Huracan As Ciclon, ByVal Cabeza As GridHeader, ByVal Topo As ModTopo, ByVal Costa() As PointType, ByVal Zona As Integer, ByVal NumSim As Integer, ByVal Sigma As Single, ByVal chkNOsim As CheckBox, ByVal COV As Single) As ResultadoHuracan
        Dim R As New ResultadoHuracan
        Dim Alturas(Cabeza.Nx, Cabeza.Ny) As Double, EnTierra(Cabeza.Nx, Cabeza.Ny) As Boolean
        For j As Integer = 1 To Cabeza.Ny
            For i As Integer = 1 To Cabeza.Nx
                Alturas(i, j) = Topo.SacaAltitud(Cabeza.GetCoordinates(i, j), TipoInterpolacion.Closest)
                EnTierra(i, j) = Alturas(i, j) >= 0
            Next
        Next
        Dim CabezaCosta As New GridHeader
        CabezaCosta.FillGridHeader(UBound(Costa), 1, 0, 0, 0, 0, 0, 0)

        Dim VSuma, VCuad, VVar, LSuma, LCuad, LVar, Viento, Lluvia, Marea As Single(,)
        Dim MSuma(UBound(Costa), 1), MCuad(UBound(Costa), 1), MVar(UBound(Costa), 1), MDesv(UBound(Costa), 1) As Single
        iniciaArregloSingle(Cabeza, VSuma) : iniciaArregloSingle(Cabeza, VCuad) : iniciaArregloSingle(Cabeza, VVar) : iniciaArregloSingle(Cabeza, R.VDesv)
        iniciaArregloSingle(Cabeza, LSuma) : iniciaArregloSingle(Cabeza, LCuad) : iniciaArregloSingle(Cabeza, LVar) : iniciaArregloSingle(Cabeza, R.LDesv)
        For Sim As Integer = 1 To NumSim
            SimulaTrayectoria(Trayectoria(Huracan, Sim, Sigma), Huracan.Cabeza, Cabeza, Alturas, Topo, Costa, Zona, Viento, Lluvia, Marea)
            SumaValSimulaPre(Cabeza, VSuma, VCuad, Viento)
            SumaValSimulaPre(Cabeza, LSuma, LCuad, Lluvia)
            SumaValSimulaPre(CabezaCosta, MSuma, MCuad, Marea)
        Next
        EstadisticasPrecip(Cabeza, NumSim, COV, VSuma, VCuad, chkNOsim, VVar, R.VDesv)
        EstadisticasPrecip(Cabeza, NumSim, COV, LSuma, LCuad, chkNOsim, LVar, R.LDesv)
        EstadisticasPrecip(CabezaCosta, NumSim, COV, MSuma, MCuad, chkNOsim, MVar, MDesv)
        R.VMedia = VSuma
        R.LMedia = LSuma

        Dim MaxSuma(UBound(Costa)), MaxDesv(UBound(Costa)) As PointType
        For K As Integer = 1 To UBound(Costa)
            MaxSuma(K) = New PointType(Costa(K).x, Costa(K).y, MSuma(K, 1))
            MaxDesv(K) = New PointType(Costa(K).x, Costa(K).y, MDesv(K, 1))
        Next
        Dim Emax, Emin, DesvMax, DesvMin As Single
        elevacionesMarea(EnTierra, Cabeza, R.EMedia, R.EDesv, Nothing, Topo, MaxSuma, MaxDesv, Emax, Emin, DesvMax, DesvMin)
        Return R
    End Function

    ''' <summary>
    ''' The whole computation. Writes in Carpeta Revision.txt, the tracks, Viento.AME, Lluvia.AME and
    ''' Marea.AME (one scenario per hurricane, frequency 1 / years the database spans) and
    ''' VientoMedioK.grn per hurricane; returns the mean wind grids.
    ''' </summary>
    Public Function Calcula(ByVal ArchHuracanes As String, ByVal ArchTopo As String, ByVal ArchCosta As String, ByVal Carpeta As String, ByVal Delta As Single, ByVal NumSim As Integer, ByVal Sigma As Single, ByVal Zona As Integer, ByVal chkNOsim As CheckBox, ByVal COV As Single) As List(Of ModGRN)
        IO.Directory.CreateDirectory(Carpeta)
        Dim Huracanes() As Ciclon = LeeHuracanes(ArchHuracanes, Carpeta)
        Dim Topo As New ModTopo(ArchTopo)
        Dim Pol As Poligono = Poligono.LeeVariosPoligonos2D(ArchCosta)(1)
        Dim Costa(Pol.Nver) As PointType
        For K As Integer = 1 To Pol.Nver
            Costa(K) = Pol(K)
        Next
        Dim Anio1 As Integer = Integer.MaxValue, Anio2 As Integer = Integer.MinValue
        For k As Integer = 1 To UBound(Huracanes)
            Anio1 = Math.Min(Anio1, Huracanes(k).Cabeza.Fecha.Year)
            Anio2 = Math.Max(Anio2, Huracanes(k).Cabeza.Fecha.Year)
        Next
        Dim Frecuencia As Double = 1 / (Anio2 - Anio1 + 1)

        Dim Tipos() As TipoAmenaza = {TipoAmenaza.Viento, TipoAmenaza.LluviaHuracanada, TipoAmenaza.MareaDeTormenta}
        Dim Nombres() As String = {"Viento", "Lluvia", "Marea"}
        Dim AMEs(2) As AMENormal
        For a As Integer = 0 To 2
            AMEs(a) = New AMENormal(Tipos(a), 1, 2, TipoDistribucion.LogNormal, TipoVariable.TipoSingle, New WELTEZO.MetadatosCAPRA.MetaDatosCAPRA)
            AMEs(a).OpenWrite(IO.Path.Combine(Carpeta, Nombres(a) & ".AME"))
        Next
        Dim Mallas As New List(Of ModGRN)
        For k As Integer = 1 To UBound(Huracanes)
            Dim Caja As BoundingBox = Huracanes(k).Limites()
            Dim Cabeza As New GridHeader
            Cabeza.FillGridHeaderDeltaConstante(Caja.Xmax, Caja.Xmin, Caja.Ymax, Caja.Ymin, Delta)
            Dim R As ResultadoHuracan = SimulaHuracan(Huracanes(k), Cabeza, Topo, Costa, Zona, NumSim, Sigma, chkNOsim, COV)
            Dim Nombre As String = Trim(Huracanes(k).Cabeza.Nombre)
            AMEs(0).AddScenario(DeMallasAEscenarioNormal(ADoble(R.VMedia), ADoble(R.VDesv), Cabeza, Nombre, Frecuencia))
            AMEs(1).AddScenario(DeMallasAEscenarioNormal(ADoble(R.LMedia), ADoble(R.LDesv), Cabeza, Nombre, Frecuencia))
            AMEs(2).AddScenario(DeMallasAEscenarioNormal(ADoble(R.EMedia), ADoble(R.EDesv), Cabeza, Nombre, Frecuencia))
            Dim Malla As ModGRN = DeMallaAGRN(R.VMedia, Cabeza)
            Malla.WriteGRNToFile(IO.Path.Combine(Carpeta, "VientoMedio" & k & ".grn"))
            Mallas.Add(Malla)
        Next
        For Each A As AMENormal In AMEs
            A.Close()
        Next
        Return Mallas
    End Function

    Private Function ADoble(ByVal M(,) As Single) As Double(,)
        Dim D(UBound(M, 1), UBound(M, 2)) As Double
        For i As Integer = 0 To UBound(M, 1)
            For j As Integer = 0 To UBound(M, 2)
                D(i, j) = M(i, j)
            Next
        Next
        Return D
    End Function
End Module
