Imports System.IO
Imports Crisis.Geometry
Imports Crisis.Attenuation.Attenuation
Imports Crisis.GeneralClasses.Clases
Imports Crisis.GeneralFunctions
Imports Crisis.Graph2
Imports WELTEZO.FileTypes
Imports WELTEZO.HazardGrid
Imports WELTEZO.SiteEffects

''' <summary>
''' Ejemplo corto de las bibliotecas: escribe un archivo de amenaza sísmica paramétrica con un
''' escenario, lo abre de nuevo por AMEFactory, calcula el mapa de 475 años de periodo de retorno
''' con una malla de efectos de sitio y lo escribe como malla GRN y como imagen PNG.
''' Uso: HazardExample.exe [carpeta de salida, por omisión la actual]
''' </summary>
Module Principal
    ' Región del ejemplo, en grados de longitud y latitud.
    Const Oeste As Double = -101, Este As Double = -98, Sur As Double = 15.5, Norte As Double = 18.5

    Sub Main(ByVal args() As String)
        Dim carpeta As String = If(args.Length > 0, args(0), Directory.GetCurrentDirectory())
        Directory.CreateDirectory(carpeta)
        Dim archivo As String = Path.Combine(carpeta, "sismo.ame")

        ' 1. Archivo de amenaza con el modelo interconstruido 1 (aceleración máxima del terreno en
        '    gal) para una intensidad (periodo 0) y un escenario: magnitud 7.2 en una falla vertical
        '    de rumbo N55E con centro en (-99.5, 17) a 15 km de profundidad, que ocurre en promedio
        '    una vez cada 100 años. La ruptura mide L = 0.0036 exp(1.36 M) km, 64 km para M 7.2.
        Dim modelos(1) As ModeloAtenuacion
        modelos(1).Initialize(1)
        Dim periodos() As Double = {0, 0}
        Dim origen As New PointType(-99.5, 17, 0)
        Dim rumbo As Double = 35 * Math.PI / 180
        Dim ejes As Triangulo = Triangulo.LlenaConVertices(New PointType(Math.Cos(rumbo), Math.Sin(rumbo), 0),
                                                           New PointType(0, 0, 1), New PointType(-Math.Sin(rumbo), Math.Cos(rumbo), 0))
        Dim foco As New ParamJB(ejes, New PointType(0, 0, 15), 0, 0, 1, 0.3)
        Dim malla As New GridHeader
        malla.FillGridHeader(31, 31, Oeste, Este, Sur, Norte, 0, 0)
        Dim ame As New AMEParametrico(New WELTEZO.MetadatosCAPRA.MetaDatosCAPRA, modelos, periodos)
        ame.OpenWrite(archivo)
        ame.AddScenario(New EscenarioParametrico(malla, foco, origen, 7.2, TipoSource.Areal, 0.0036, 1.36, 0, New Short() {1},
                                                 New Poligono() {Nothing}, New DatosExtraParametrico(modelos, periodos), 0.01, "M7.2 N55E"))
        ame.Close()

        ' 2. Malla de efectos de sitio (sitio.grd con el periodo del sitio y sitio.ft con las funciones
        '    de transferencia, nodo por nodo y renglón por renglón): una cuenca de suelo blando
        '    (periodo 1 s) de 0.26° de radio al noreste de la falla amplifica al doble la aceleración;
        '    el resto es terreno firme (periodo 0, sin amplificación).
        Dim baseSitio As String = Path.Combine(carpeta, "sitio")
        Dim niveles() As Double = {0, 1, 10000}, periodosFT() As Double = {0, 0, 2}
        Dim blando As New FTSitioSismo(1, niveles, periodosFT), firme As New FTSitioSismo(1, niveles, periodosFT)
        firme.HazUnitaria()
        For n As Integer = 1 To 2
            For p As Integer = 1 To 2
                blando.SetFTValue(1, n, p, 2)
            Next
        Next
        Dim ts As New ModGRN(Enumeraciones.TipoVariable.TipoSingle, 61, 61, Oeste, Este, Sur, Norte, 1.0E+20, -1.0E+20)
        Dim sitio As New MallaEfectosSitioSismo
        sitio.OpenCreate(baseSitio, 1, niveles, periodosFT)
        For j As Integer = 1 To ts.Ny
            For i As Integer = 1 To ts.Nx
                Dim nodo As PointType = ts.GetCoordinates(i, j)
                Dim enCuenca As Boolean = (nodo.x + 98.9) ^ 2 + (nodo.y - 17.6) ^ 2 <= 0.26 ^ 2
                ts.SetZValue(i, j, If(enCuenca, 1.0, 0.0))
                sitio.AddEfectosPunto(If(enCuenca, blando, firme))
            Next
        Next
        ts.WriteGRNToFile(baseSitio & ".grd")
        sitio.Close()
        sitio.OpenRead(baseSitio)

        ' 3. El archivo se abre de nuevo por la fábrica, que halla la clase por el nombre que lo encabeza.
        Dim amenaza As IAME = AMEFactory.getAME(archivo)
        amenaza.OpenRead(archivo)
        Console.WriteLine("{0}: {1} escenario ({2})", amenaza.MyClassName, amenaza.NumScenarios, amenaza.ScenarioName(1))

        ' 4. Mapa de 475 años en 121 x 121 nodos, con 40 niveles de intensidad de 1 a 10000 gal.
        Dim calculo As New MallaCalculo(121, 121, Oeste, Este, Sur, Norte)
        Dim mapa As ModGRN = amenaza.ComputeHazardMaps(calculo, 1, New Double() {0, 475}, 40, 0, 1000, {Nothing, sitio})(1)
        amenaza.Close()
        sitio.Close()
        mapa.WriteGRNToFile(Path.Combine(carpeta, "mapa475.grn"))

        ' 5. Imagen: la escala de colores por omisión, la traza de la falla y las coordenadas.
        Dim g As New GraficaWELTEZO(New BoundingBox(Oeste, Este, Sur, Norte), 600, 600, Color.White, New Font(FontFamily.GenericSansSerif, 9))
        g.BM = New Bitmap(600, 600)
        g.ClearBM()
        g.DibujaGRN(mapa, ColorStructure.DefaultStructure())
        Dim semiL As Double = 0.0036 * Math.Exp(1.36 * 7.2) / 2
        Dim a As PointType = New PointType(semiL * Math.Cos(rumbo), semiL * Math.Sin(rumbo), 0).DesKiloNormaliza(origen)
        Dim b As PointType = New PointType(-semiL * Math.Cos(rumbo), -semiL * Math.Sin(rumbo), 0).DesKiloNormaliza(origen)
        g.DibujaLinea(a.x, a.y, b.x, b.y, Color.Black, 3, Drawing2D.DashStyle.Solid)
        Dim xi, xf, yi, yf As Double, nx, ny As Integer
        g.DibujaEscalaHor(Oeste, Este, xi, xf, nx)
        g.DibujaEscalaVer(Sur, Norte, yi, yf, ny)
        g.DibujaLetrero(String.Format("Aceleración de 475 años: {0:0} a {1:0} gal", mapa.Zlo, mapa.Zhi), 40, 6)
        g.BM.Save(Path.Combine(carpeta, "mapa475.png"), Imaging.ImageFormat.Png)
        Console.WriteLine("mapa475.grn y mapa475.png en {0}: {1:0} a {2:0} gal", carpeta, mapa.Zlo, mapa.Zhi)
    End Sub
End Module
