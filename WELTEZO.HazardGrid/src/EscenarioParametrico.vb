' Models a parametric earthquake scenario: from a magnitude, a focal geometry, an origin and
' polygons that pick an attenuation model, it computes the mean or dispersion of intensity at any
' point and can fill grids or bitmaps with it. EscenarioParametrico holds the scenario, and
' DatosExtraParametrico holds the attenuation models and periods it evaluates with. Either the
' full constructor or Read fills the fields and then calls GeneraCabezas, which builds one grid
' header per intensity and moment. GetIntensity reads those headers first, so they must exist
' before any evaluation. Write emits name, frequency, grid header and a byte count, and
' GetLengthNextScenario reads back that prefix.
Option Explicit On
Option Strict On

Imports Crisis.Attenuation
Imports WELTEZO.RandomFunctions
Imports WELTEZO.FileTypes
Imports Crisis.Geometry
Imports Crisis.Graph2
Imports Crisis.GeneralFunctions
Imports Crisis.GeneralClasses
Imports Crisis.GeneralClasses.Clases

''' <summary>
''' Arrays here are 1-based: headers are indexed (intensity 1..NumIntensities, moment 1..2), and
''' polygons 1..NumPolate. mvarImo(0) is the default model index for points outside every polygon.
''' </summary>
Public Class EscenarioParametrico
    ''' <summary>
    ''' One header per (intensity, moment); its Zhi/Zlo give the value range used for coloring.
    ''' </summary>
    Private mvarCabeza(,) As GridHeader
    Private mvarFoco As ParamJB
    Private mvarOrigen As PointType
    Private mvarMagnitud As Double
    Private mvarTipoFuente As Enumerations.TipoSource
    Private mvarK1 As Double
    Private mvarK2 As Double
    Private mvarImo() As Short
    Private mvarPolate() As Poligono
    Private Atenua As New DatosExtraParametrico
    Dim mvarNumIntensities As Integer
    Dim mvarFrequency As Double = 0
    Dim mvarName As String = ""

    Public Sub Close()
        ReDim mvarImo(0)
        ReDim mvarCabeza(0, 0)
        Atenua.Close()
    End Sub

    Public Sub New(ByVal newExtraData As DatosExtraParametrico)
        ' Periods are filled from index 1, so the upper bound equals the intensity count; a period
        ' array dimensioned to 5 gives 5 intensities.
        mvarNumIntensities = UBound(newExtraData.mvarPeriodo)
        ' An upper bound of -1 leaves no headers, so GetIntensity and the grid methods only work
        ' after Read has run GeneraCabezas.
        ReDim mvarCabeza(-1, -1)
        mvarFoco = New ParamJB
        mvarOrigen = New PointType
        mvarMagnitud = 0
        mvarTipoFuente = Enumerations.TipoSource.Puntual
        mvarK1 = 0
        mvarK2 = 0
        Atenua = newExtraData
        ReDim mvarImo(0), mvarPolate(0)
        ' Slot 0 gets an empty polygon so NumPolate reports 0 and index 0 is never a real polygon.
        mvarPolate(0) = New Poligono(0)
    End Sub

    Public Sub New(ByVal grdHeader As GridHeader, ByVal foco As ParamJB, ByVal newOrigen As PointType, ByVal newMag As Double, ByVal newTipo As Enumerations.TipoSource, ByVal newK1 As Double,
                   ByVal newK2 As Double, ByVal NPolAte As Integer, ByVal Imo() As Short, ByVal PolAte() As Poligono, ByVal newExtraData As DatosExtraParametrico, ByVal newFrecuency As Double, ByVal newName As String)
        mvarFrequency = newFrecuency
        mvarName = newName
        mvarNumIntensities = UBound(newExtraData.mvarPeriodo)
        mvarFoco = New ParamJB
        mvarFoco.IgualaCon(foco)
        mvarOrigen = New PointType(newOrigen)
        mvarMagnitud = newMag
        mvarTipoFuente = newTipo
        mvarK1 = newK1
        mvarK2 = newK2
        Atenua = newExtraData
        ' Imo is copied from index 0, so the caller must pass NPolAte+1 entries; polygons are
        ' copied only from 1, because slot 0 is not a polygon.
        ReDim mvarPolate(NPolAte), mvarImo(NPolAte)
        For i As Integer = 0 To NPolAte
            mvarImo(i) = Imo(i)
        Next
        For i As Integer = 1 To NPolAte
            mvarPolate(i) = New Poligono(PolAte(i))
        Next
        ' Must come last: GeneraCabezas evaluates GetIntensity, which needs the focus, origin,
        ' models and polygons already set.
        GeneraCabezas(grdHeader)
    End Sub

    Public ReadOnly Property Frequency As Double
        Get
            Frequency = mvarFrequency
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Name = mvarName
        End Get
    End Property

    Public Function CurrentScenarioHeader(ByVal numIntensity As Integer, ByVal numMoment As Integer) As GridHeader
        CurrentScenarioHeader = mvarCabeza(numIntensity, numMoment)
    End Function

    ''' <summary>
    ''' Evaluates the scenario once per pixel, so the cost grows with width times height. An
    ''' existing bitmap is reused and overwritten. Otherwise one is created at the pixel size of the
    ''' scale.
    ''' </summary>
    Public Sub DrawBitMap(ByRef g As GraficaWELTEZO, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal clr As ColorStructure)
        Dim clrPixel As Drawing.Color
        Dim depth As Double
        Dim lc As PointType
        If g.BM Is Nothing Then
            g.BM = New Drawing.Bitmap(g.EscalaPixels.Width, g.EscalaPixels.Height)
        End If
        With CurrentScenarioHeader(numIntensity, numMoment)
            lc = New PointType
            For i As Integer = 0 To g.EscalaPixels.Width - 1
                For j As Integer = 0 To g.EscalaPixels.Height - 1
                    lc.x = g.PixToLogX(i)
                    lc.y = g.PixToLogY(j)
                    depth = Me.GetIntensity(lc, numIntensity, numMoment)
                    ' The header's Zlo..Zhi range, taken from the corner and center values in
                    ' GeneraCabezas, maps each value to a color.
                    clrPixel = clr.GetColor(depth, .Zhi, .Zlo)
                    g.BM.SetPixel(i, j, clrPixel)
                Next
            Next
        End With
    End Sub

    ''' <summary>
    ''' Picks an attenuation model from the polygon containing the point, gets source distance and
    ''' depth from the focus, and evaluates the model at the period for numIntensity. Points outside
    ''' the header's grid give 0 without evaluation.
    ''' </summary>
    Public Function GetIntensity(ByVal Position As PointType, ByVal numIntensity As Integer, ByVal numMoment As Integer) As Double
        Dim ROProyectadaAlSQ As Double
        Dim modelIndex As Integer
        Dim RODisc As Double
        Dim Intensity As VariableAleatoria
        Dim ROCalaca As PointType

        If Me.mvarCabeza(numIntensity, numMoment).InsideGrid(Position) = False Then Return 0
        ' Position normalized to kilometers from the origin.
        ROCalaca = New PointType(Position.KiloNormaliza(Me.mvarOrigen))
        ' A non-positive index is treated as outside every polygon, which falls back to the
        ' default model in mvarImo(0).
        Dim indexPoligono As Integer = Poligono.InsideArrayOfPolygons(Position, Me.mvarPolate, False)
        If indexPoligono <= 0 Then
            modelIndex = Me.mvarImo(0)
        Else
            modelIndex = Me.mvarImo(indexPoligono)
        End If
        ' Distance is measured from the point's kilometer offset to the focus, using the distance
        ' type the chosen model asks for.
        RODisc = Me.mvarFoco.SacaRDCalaca(Me.mvarTipoFuente, Me.mvarK1, Me.mvarK2, Atenua.mvarAtMod(modelIndex).TipoDis, ROCalaca, Me.mvarMagnitud, Enumerations.TipoDistancia.RoEpicentral, True)
        ROProyectadaAlSQ = Me.mvarFoco.SacaProf(ROCalaca)
        Intensity = Atenua.mvarAtMod(modelIndex).Calaca(Atenua.mvarPeriodo(numIntensity), Me.mvarMagnitud, RODisc, ROProyectadaAlSQ)
        ' The moment is only checked after the model is evaluated; only 1 (central value) and 2
        ' (dispersion) are valid.
        Select Case numMoment
            Case 1
                Return Intensity.Central
            Case 2
                Return Intensity.Dispersion
            Case Else
                Throw New IndexOutOfRangeException("No hay momento mayor que 2 en sismo paramétrico")
        End Select

    End Function

    ''' <summary>
    ''' Redimensions the caller's array to (Nx, Ny) and fills only indices 1..Nx and 1..Ny, so row
    ''' and column 0 stay 0. Each cell takes the value at the coordinates the header gives for (i,
    ''' j).
    ''' </summary>
    Public Sub GetIntensityGrid(ByRef grid(,) As Double, ByVal numIntensity As Integer, ByVal numMoment As Integer)
        Dim Location As PointType
        Dim hd As GridHeader
        hd = Me.mvarCabeza(numIntensity, numMoment)
        ReDim grid(hd.Nx, hd.Ny)
        For i As Integer = 1 To hd.Nx
            For j As Integer = 1 To hd.Ny
                Location = hd.GetCoordinates(i, j)
                grid(i, j) = Me.GetIntensity(Location, numIntensity, numMoment)
            Next
        Next
    End Sub

    Public ReadOnly Property NumIntensities() As Integer
        Get
            Return mvarNumIntensities
        End Get
    End Property

    Public ReadOnly Property NumMoments As Integer
        Get
            Return 2 '1==Mean; 2==stand.dev.
        End Get
    End Property

    ''' <summary>
    ''' Reads fields in a fixed order and leaves the stream just past the last polygon. The caller
    ''' supplies the intensity count because the record does not hold it.
    ''' </summary>
    Public Sub Read(ByRef fs As System.IO.FileStream, ByVal numIntensities As Integer)
        Dim FocalCenter As New PointType
        Dim CabezaGrid As GridHeader
        Dim numImos As Integer
        Dim sizeBlockTot As Integer
        Dim NumPolAteKonst As Integer
        Dim nver As Integer
        Dim Triangle As Triangulo
        Dim v1 As New PointType
        Dim v2 As New PointType
        Dim v3 As New PointType

        mvarNumIntensities = numIntensities
        Dim br As New System.IO.BinaryReader(fs)
        mvarName = br.ReadString
        mvarFrequency = br.ReadDouble
        CabezaGrid = New GridHeader
        ' Reads the grid header; the Int32 after it is the record's byte count written by Write.
        CabezaGrid.ReadGridHeader(br, True)
        sizeBlockTot = br.ReadInt32
        mvarMagnitud = br.ReadDouble
        FocalCenter.x = br.ReadDouble
        FocalCenter.y = br.ReadDouble
        FocalCenter.z = br.ReadDouble
        ' Three 3-D points follow and are used as triangle vertices to rebuild the focus with the
        ' centre read above.
        v1.x = br.ReadDouble
        v1.y = br.ReadDouble
        v1.z = br.ReadDouble
        v2.x = br.ReadDouble
        v2.y = br.ReadDouble
        v2.z = br.ReadDouble
        v3.x = br.ReadDouble
        v3.y = br.ReadDouble
        v3.z = br.ReadDouble
        Triangle = Triangulo.LlenaConVertices(v1, v2, v3)
        mvarFoco = New ParamJB(Triangle, FocalCenter, 0, 0, 1, 1)
        mvarOrigen.x = br.ReadDouble
        mvarOrigen.y = br.ReadDouble
        mvarOrigen.z = br.ReadDouble
        mvarTipoFuente = CType(br.ReadInt32, Enumerations.TipoSource)
        mvarK1 = br.ReadDouble
        mvarK2 = br.ReadDouble
        numImos = br.ReadInt32
        NumPolAteKonst = br.ReadInt32
        ReDim mvarPolate(0 To NumPolAteKonst)
        ReDim mvarImo(0 To NumPolAteKonst)
        ' The default model index is stored before the polygon list, so it goes into slot 0 of
        ' mvarImo.
        mvarImo(0) = CShort(numImos)
        For i As Integer = 1 To NumPolAteKonst
            Dim cx As Double
            Dim cy As Double
            ' Each polygon is a vertex count, that many (x, y) pairs with z set to 0, then its
            ' model index.
            nver = br.ReadInt32
            mvarPolate(i) = New Poligono(nver)
            For j As Integer = 1 To nver
                cx = br.ReadDouble
                cy = br.ReadDouble
                mvarPolate(i).AddVertice(j, New PointType(cx, cy, 0))
            Next
            mvarImo(i) = CShort(br.ReadInt32)
        Next
        ' Generates Headers
        GeneraCabezas(CabezaGrid)
    End Sub

    ''' <summary>
    ''' Every header copies the same grid extent. Zhi is the value at the grid center, and Zlo is
    ''' the value at the (Xlo, Yhi) corner. For a grid spanning x 0..10 and y 0..20, the center is
    ''' (5, 10) and the corner is (0, 20).
    ''' </summary>
    Public Sub GeneraCabezas(ByVal gh As GridHeader)
        Dim cz As New PointType
        cz.x = (gh.Xhi + gh.Xlo) / 2
        cz.y = (gh.Yhi + gh.Ylo) / 2
        cz.z = 0
        ReDim mvarCabeza(Me.NumIntensities, NumMoments)

        For IntensityIndex As Integer = 1 To NumIntensities
            For Moment As Integer = 1 To NumMoments
                mvarCabeza(IntensityIndex, Moment) = New GridHeader
                ' The header must be copied before the GetIntensity calls below, because
                ' GetIntensity checks the point against this same header.
                mvarCabeza(IntensityIndex, Moment).IgualaGridHeaderCon(gh)
                Dim Center As Double = GetIntensity(cz, IntensityIndex, Moment)
                Dim Corner As New PointType(gh.Xlo, gh.Yhi, 0)
                Dim Border As Double = GetIntensity(Corner, IntensityIndex, Moment)
                mvarCabeza(IntensityIndex, Moment).SetZhi(Center)
                mvarCabeza(IntensityIndex, Moment).SetZlo(Border)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The header written is that of intensity 1 and moment 1, so at least one intensity must
    ''' exist. Its Zlo/Zhi are the mean-value range for the first period.
    ''' </summary>
    Public Sub Write(ByRef fs As System.IO.FileStream)
        Dim bw As New System.IO.BinaryWriter(fs)
        Dim currentPos As Long = fs.Position
        bw.Write(mvarName)
        bw.Write(Frequency)
        ' The bytes taken by the name (length-prefixed) and the frequency; the name "A" gives 2 +
        ' 8 = 10.
        Dim LengthHeaderInterfase As Long = fs.Position - currentPos

        bw.Write(ModGRN.IDDefault)
        bw.Write(mvarCabeza(1, 1).Nx)      'Nx
        bw.Write(mvarCabeza(1, 1).Ny)      'Ny
        bw.Write(mvarCabeza(1, 1).Xlo)     'Xlo
        bw.Write(mvarCabeza(1, 1).Xhi)     'Xhi
        bw.Write(mvarCabeza(1, 1).Ylo)     'Ylo
        bw.Write(mvarCabeza(1, 1).Yhi)     'Yhi
        bw.Write(mvarCabeza(1, 1).Zlo)     'Zlo
        bw.Write(mvarCabeza(1, 1).Zhi)     'Zhi
        'Create sizeblock
        Dim sizeBlockTot As Integer = CInt(LengthHeaderInterfase + ModGRN.HeaderLength)
        sizeBlockTot += 4
        sizeBlockTot += 8
        sizeBlockTot += 24
        sizeBlockTot += 72
        sizeBlockTot += 24
        sizeBlockTot += 4
        sizeBlockTot += 16
        sizeBlockTot += 4
        sizeBlockTot += 4
        ' Each polygon adds 4 + 16 per vertex + 4, so a four-vertex polygon adds 72 bytes. The
        ' loop must mirror the polygon writes below so the stored count matches.
        For i As Integer = 1 To Me.NumPolate
            sizeBlockTot += 4 'Vertices Number
            For Vertex As Integer = 1 To Me(i)
                sizeBlockTot += 16 'Two eight-byte reals
            Next
            sizeBlockTot += 4 'Imo integer
        Next
        bw.Write(sizeBlockTot)
        bw.Write(mvarMagnitud)
        bw.Write(mvarFoco.Centro.x)
        bw.Write(mvarFoco.Centro.y)
        bw.Write(mvarFoco.Centro.z)
        For i As Integer = 1 To 3
            bw.Write(mvarFoco.VectorUnitario(i).x)
            bw.Write(mvarFoco.VectorUnitario(i).y)
            bw.Write(mvarFoco.VectorUnitario(i).z)
        Next
        bw.Write(mvarOrigen.x)
        bw.Write(mvarOrigen.y)
        bw.Write(mvarOrigen.z)
        bw.Write(CInt(Me.mvarTipoFuente))
        bw.Write(Me.mvarK1)
        bw.Write(Me.mvarK2)
        bw.Write(CInt(Me.mvarImo(0)))
        bw.Write(Me.NumPolate)
        For PolygonIndex As Integer = 1 To Me.NumPolate
            bw.Write(Me(PolygonIndex))
            For vertex As Integer = 1 To Me(PolygonIndex)
                bw.Write(Me.mvarPolate(PolygonIndex).Vertice(vertex).x)
                bw.Write(Me.mvarPolate(PolygonIndex).Vertice(vertex).y)
            Next
            bw.Write(CInt(Me.mvarImo(PolygonIndex)))
        Next
    End Sub

    ''' <summary>
    ''' Slot 0 is not a polygon, so the upper bound is the polygon count; a missing array counts as
    ''' none.
    ''' </summary>
    Public ReadOnly Property NumPolate As Integer
        Get
            If mvarPolate Is Nothing Then
                Return 0
            Else
                Return UBound(mvarPolate)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Default property, so Me(i) gives the vertex count of polygon i; an index past the end, or no
    ''' polygons at all, gives 0.
    ''' </summary>
    Default Public ReadOnly Property NumVertices(ByVal polygonIndex As Integer) As Integer
        Get
            If NumPolate <= 0 Or polygonIndex > NumPolate Then
                Return 0
            Else
                Return mvarPolate(polygonIndex).Nver
            End If
        End Get
    End Property


    ReadOnly Property Magnitud As Double
        Get
            Return mvarMagnitud
        End Get
    End Property

    ReadOnly Property Foco As ParamJB
        Get
            Return mvarFoco
        End Get
    End Property

    ReadOnly Property Origen As PointType
        Get
            Return mvarOrigen
        End Get
    End Property

    ReadOnly Property TipoFuente As Enumerations.TipoSource
        Get
            Return mvarTipoFuente
        End Get
    End Property

    ReadOnly Property K1 As Double
        Get
            Return mvarK1
        End Get
    End Property

    ReadOnly Property K2 As Double
        Get
            Return mvarK2
        End Get
    End Property

    ''' <summary>
    ''' Index 0 returns the default model used outside all polygons.
    ''' </summary>
    ReadOnly Property Imo(ByVal index As Integer) As Integer
        Get
            Return mvarImo(index)
        End Get
    End Property

    ''' <summary>
    ''' Advances the stream past name, frequency and grid header, and returns the stored byte count.
    ''' The stream is not rewound, so the caller must reposition it.
    ''' </summary>
    Public Function GetLengthNextScenario(ByRef fs As System.IO.FileStream) As Long
        Dim br As New System.IO.BinaryReader(fs)
        Dim frequency As Double
        Dim CabezaGrid As New GridHeader
        Dim name As String = br.ReadString
        frequency = br.ReadDouble
        CabezaGrid.ReadGridHeader(br, True)
        Dim SizeData As Integer = br.ReadInt32  'Size of the data
        Return SizeData
    End Function

End Class

''' <summary>
''' Holds the attenuation models (1..n) and the period for each intensity (1..n) that a scenario
''' evaluates with.
''' </summary>
Public Class DatosExtraParametrico
    Friend Parametros(,) As Double
    Friend mvarAtMod() As Attenuation.ModeloAtenuacion
    Friend mvarPeriodo() As Double

    Public Sub New()
        ReDim mvarAtMod(0), mvarPeriodo(0)
    End Sub

    ''' <summary>
    ''' Copies from index 1 only; slot 0 of both arrays keeps its default value.
    ''' </summary>
    Public Sub New(ByVal atMod() As Attenuation.ModeloAtenuacion, ByVal newPeriodos() As Double)
        Dim n As Integer = UBound(atMod)
        ReDim mvarAtMod(n)
        For i As Integer = 1 To n
            mvarAtMod(i) = atMod(i)
        Next
        Dim NumPer As Integer = UBound(newPeriodos)
        ReDim mvarPeriodo(NumPer)
        For i As Integer = 1 To NumPer
            mvarPeriodo(i) = newPeriodos(i)
        Next
    End Sub


    Public Sub Close()
        ReDim Parametros(0, 0), mvarAtMod(0), mvarPeriodo(0)
    End Sub

    ''' <summary>
    ''' Returns False as soon as any model reports a warning, without reading the periods. On
    ''' success, exactly numIntensities periods follow the models in the stream.
    ''' </summary>
    Public Function Read(ByVal br As System.IO.BinaryReader, ByVal numIntensities As Integer) As Boolean
        Dim avisosModAtt As System.Collections.ArrayList
        avisosModAtt = LeeModelos(br)
        If avisosModAtt.Count > 0 Then Return False
        ReDim mvarPeriodo(numIntensities)
        For i As Integer = 1 To numIntensities
            mvarPeriodo(i) = br.ReadDouble
        Next
        Return True
    End Function

    ''' <summary>
    ''' No period count is written, so a reader must already know how many intensities there are.
    ''' </summary>
    Public Sub Write(ByVal bw As System.IO.BinaryWriter)
        WriteModelos(bw)
        WritePeriodos(bw)
    End Sub
    Private Sub WriteModelos(ByVal bw As System.IO.BinaryWriter)
        Dim numModelos As Integer = UBound(mvarAtMod)
        Dim ip As Integer
        bw.Write(numModelos)
        For i As Integer = 1 To numModelos
            bw.Write(CInt(mvarAtMod(i).TipoBuiltIn))
            For ip = 0 To 3
                bw.Write(mvarAtMod(i).Parametros(ip))
            Next
            bw.Write(mvarAtMod(i).WAmaxBI)
            bw.Write(mvarAtMod(i).CoefUnidades)
            bw.Write(Crisis.GeneralFunctions.Text.QuitaPath(mvarAtMod(i).NombreModelo))  '24 bytes largo
            ' Only models with TipoBuiltIn 0 carry a table.
            If mvarAtMod(i).TipoBuiltIn = 0 Then mvarAtMod(i).WriteTablaBinaria(bw)
        Next
    End Sub

    Private Function LeeModelos(ByVal br As System.IO.BinaryReader) As System.Collections.ArrayList
        ' A single reference ordinate set (1 to 1000, 0.3) is built once and passed to every
        ' model's table read.
        Dim rp(1) As Attenuation.Ordenadas
        rp(1).Llena(1.0#, 1000.0#, 0.3, "nada")
        Dim avisos As New System.Collections.ArrayList
        Dim avisoNuevo As System.Collections.ArrayList
        Dim numModelos As Integer = br.ReadInt32
        Dim nombreMod As String
        ReDim mvarAtMod(numModelos)
        For i As Integer = 1 To numModelos
            ' Each entry is reset to its default before being initialized and filled from the
            ' stream.
            mvarAtMod(i) = Nothing
            mvarAtMod(i).Initialize(0, 0, 0)
            mvarAtMod(i).TipoBuiltIn = CShort(br.ReadInt32)
            mvarAtMod(i).Parametros(0) = br.ReadDouble
            mvarAtMod(i).Parametros(1) = br.ReadDouble
            mvarAtMod(i).Parametros(2) = br.ReadDouble
            mvarAtMod(i).Parametros(3) = br.ReadDouble
            mvarAtMod(i).WAmaxBI = br.ReadDouble
            mvarAtMod(i).CoefUnidades = br.ReadDouble
            nombreMod = br.ReadString
            mvarAtMod(i).NombreModelo = nombreMod
            ' Warnings from every model are gathered, so one bad model does not stop the rest from
            ' being read.
            avisoNuevo = mvarAtMod(i).LlenaTablaAtenuacionBinaria(br, rp)
            If avisoNuevo.Count > 0 Then
                For ip As Integer = 0 To avisoNuevo.Count - 1
                    avisos.Add(avisoNuevo(ip))
                Next
            End If
        Next i
        Return avisos
    End Function

    Private Sub WritePeriodos(ByVal bw As System.IO.BinaryWriter)
        For i As Integer = 1 To UBound(mvarPeriodo)
            bw.Write(mvarPeriodo(i))
        Next
    End Sub

End Class
