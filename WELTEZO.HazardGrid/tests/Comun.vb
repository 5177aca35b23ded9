''' <summary>
''' Input files the tests write. The scenario sets hold two scenarios without dispersion: 50 with
''' frequency 0.01 on -100..-99 and 500 with frequency 0.002 on -100..-99.5 (lat 19..20). With
''' levels 10^((k-1)/2), k = 1..9 (Zini 0, Zfin 500), the rate is 0.012 up to 31.6, 0.002 at 100
''' and 316, 0 from 1000; where only the first scenario reaches it is 0.01 up to 31.6 and 0 after.
''' </summary>
Public Module Comun
    ''' <summary>Share between 31.6 and 100 (in logs) where the rate 0.012 to 0.002 falls to 1/200.</summary>
    Public ReadOnly F200 As Double = Math.Log(0.012 / 0.005) / Math.Log(0.012 / 0.002)

    Public Function Carpeta() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "whg" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Public Sub Cerca(ByVal esperado As Double, ByVal valor As Double, ByVal tolRel As Double)
        Assert.InRange(valor, esperado - Math.Abs(esperado) * tolRel, esperado + Math.Abs(esperado) * tolRel)
    End Sub

    ''' <summary>Nx by 11 single grid on -100..xhi, 19..20 holding v + dv * column.</summary>
    Public Function Malla(ByVal nx As Short, ByVal xhi As Double, ByVal v As Double, Optional ByVal dv As Double = 0) As ModGRN
        Dim g As New ModGRN(TipoVariable.TipoSingle, nx, 11, -100, xhi, 19, 20, 1.0E+20, -1.0E+20)
        For i As Integer = 1 To nx
            For j As Integer = 1 To 11
                g.SetZValue(i, j, v + dv * i)
            Next
        Next
        Return g
    End Function

    ''' <summary>AMENormal with the two scenarios; intensity 2 is 10 per column (10 to 110 in the first).</summary>
    Public Sub EscribeNormal(ByVal arch As String)
        Dim ame As New AMENormal(TipoAmenaza.Viento, 2, 2, TipoDistribucion.LogNormal, TipoVariable.TipoSingle, New MetadatosCAPRA.MetaDatosCAPRA)
        ame.OpenWrite(arch)
        For Each e As EscenarioNormal In {New EscenarioNormal(2, 2, 0.01, "Uno"), New EscenarioNormal(2, 2, 0.002, "Dos")}
            Dim nx As Short = If(e.mvarName = "Uno", 11S, 6S)
            Dim xhi As Double = -100 + (nx - 1) / 10
            e.mvarGrids(1, 1) = Malla(nx, xhi, If(nx = 11, 50, 500))
            e.mvarGrids(1, 2) = Malla(nx, xhi, 0)
            e.mvarGrids(2, 1) = Malla(nx, xhi, 0, 10)
            e.mvarGrids(2, 2) = Malla(nx, xhi, 0)
            ame.AddScenario(e)
        Next
        ame.Close()
    End Sub

    ''' <summary>Unit axes and a point source 10 km deep under Origen.</summary>
    Public Function Foco() As ParamJB
        Return New ParamJB(Triangulo.LlenaConVertices(New PointType(1, 0, 0), New PointType(0, 1, 0), New PointType(0, 0, 1)), New PointType(0, 0, 10), 0, 0, 1, 1)
    End Function

    Public ReadOnly Origen As New PointType(-99.5, 19.5, 0)

    ''' <summary>Built-in model 1 (Joyner and Boore 1981, gal) as the only model.</summary>
    Public Function Modelos() As ModeloAtenuacion()
        Dim m(1) As ModeloAtenuacion
        m(1).Initialize(1)
        Return m
    End Function

    ''' <summary>Joyner and Boore (1981) PGA in gal for M7 at the epicentre (d 0, r 7.3 km).</summary>
    Public ReadOnly PgaEpicentro As Double = 981 * 10 ^ (-1.02 + 0.249 * 7 - Math.Log10(7.3) - 0.00255 * 7.3)

    Public Function Cabeza() As GridHeader
        Dim gh As New GridHeader
        gh.FillGridHeader(11, 11, -100, -99, 19, 20, 0, 0)
        Return gh
    End Function

    ''' <summary>AMEParametrico, one PGA intensity, one M7 scenario of frequency 0.01.</summary>
    Public Sub EscribeParametrico(ByVal arch As String)
        Dim periodos() As Double = {0, 0}
        Dim esc As New EscenarioParametrico(Cabeza(), Foco(), Origen, 7, Enumerations.TipoSource.Puntual, 0, 0, 0, New Short() {1},
                                            New Poligono() {Nothing}, New DatosExtraParametrico(Modelos(), periodos), 0.01, "M7")
        Dim ame As New AMEParametrico(New MetadatosCAPRA.MetaDatosCAPRA, Modelos(), periodos)
        ame.OpenWrite(arch)
        ame.AddScenario(esc)
        ame.Close()
    End Sub
End Module
