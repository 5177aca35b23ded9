Imports WELTEZO.FileTypes
Imports WELTEZO.RandomFunctions
Imports Crisis.GeneralClasses.Clases
Imports Crisis.GeneralFunctions
Imports Crisis.Attenuation.Attenuation
Imports Crisis.Geometry
Imports Crisis.Graph2
Imports System.IO
Imports WELTEZO.MetadatosCAPRA



Partial Public Class HazardGridAntiguo
    ''' <summary>
    ''' Fixed width of every scenario name in the file header.
    ''' </summary>
    Public Const NumBytesNombre As Integer = 40
    Const Rmax As Double = 10#

    Private mvarVariableType As Enumeraciones.TipoVariable
    Private mvarHazardType As TipoAmenaza
    Private mvarModo As TipoAME
    Private mvarRandomType As TipoDistribucion
    Private mvarNumIntensities As Integer
    Private mvarNumScenarios As Integer
    Private mvarNumMoments As Integer
    Private mvarFrequency() As Double
    Private mvarScenarioName() As String
    ''' <summary>
    ''' File offsets of each scenario, counted from 1.
    ''' </summary>
    Private mvarPointers() As Long
    Private mvarFile As String
    Private mvarActive As Boolean
    Private mvarFs As FileStream

    ''' <summary>
    ''' Zero means no scenario is loaded, so the first request for any valid scenario always reads
    ''' from disk.
    ''' </summary>
    Private mvarCurrentScenario As Integer
    ''' <summary>
    ''' Indexed (intensity, moment) from 1, with index 0 unused. Holds only the grids of
    ''' mvarCurrentScenario and is replaced on every scenario change.
    ''' </summary>
    Private ScenarioGrids(,) As ModGRN

    'Parámetros del AME paramétrico
    Private Parametros(,) As Double
    Private mvarAtMod() As ModeloAtenuacion
    Private mvarPeriodo() As Double
    Private mvarSismoPar As New SismoParametrico

    Public MetaDatos As New MetadatosCAPRA.MetaDatosCAPRA()

#Region "Funciones de lectura"
    ReadOnly Property Modo() As TipoAME
        Get
            Modo = mvarModo
        End Get
    End Property

    ReadOnly Property FileName() As String
        Get
            FileName = mvarFile
        End Get
    End Property

    ReadOnly Property HazardType() As TipoAmenaza
        Get
            HazardType = mvarHazardType
        End Get
    End Property

    ReadOnly Property NumIntensities() As Integer
        Get
            NumIntensities = mvarNumIntensities
        End Get
    End Property

    ReadOnly Property NumScenarios() As Integer
        Get
            NumScenarios = mvarNumScenarios
        End Get
    End Property

    ReadOnly Property NumMoments() As Integer
        Get
            NumMoments = mvarNumMoments
        End Get
    End Property

    ''' <summary>
    ''' An index outside 1..NumScenarios returns 0, so a scenario weighted by this frequency adds
    ''' nothing.
    ''' </summary>
    Default ReadOnly Property Frequency(ByVal index As Integer) As Double
        Get
            If index > 0 And index <= NumScenarios Then
                Frequency = mvarFrequency(index)
            Else
                Return 0
            End If
        End Get
    End Property

    ReadOnly Property ScenarioName(ByVal index As Integer) As String
        Get
            If index > 0 And index <= NumScenarios Then
                ScenarioName = mvarScenarioName(index)
            Else
                ScenarioName = Nothing
            End If
        End Get
    End Property

    ReadOnly Property RandomVariableType() As TipoDistribucion
        Get
            RandomVariableType = mvarRandomType
        End Get
    End Property

    ReadOnly Property CurrentScenario() As Integer
        Get
            CurrentScenario = mvarCurrentScenario
        End Get
    End Property

    ''' <summary>
    ''' For parametric sets the indices are ignored; every intensity and moment shares one header.
    ''' </summary>
    ReadOnly Property CurrentScenarioGridHeader(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader
        Get
            Select Case mvarModo
                Case TipoAME.Parametrico
                    Return mvarSismoPar.Encabezado
                Case TipoAME.Normal, TipoAME.Lineal
                    Return ScenarioGrids(NumIntensity, NumMoment).MyGridHeader
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property
    Property Active() As Boolean
        Get
            Active = mvarActive
        End Get
        Set(ByVal Value As Boolean)
            mvarActive = Value
        End Set
    End Property

    'Parámetros para el modo paramétrico
    ReadOnly Property AttenuationModels() As ModeloAtenuacion()
        Get
            If mvarModo <> TipoAME.Parametrico Then Return Nothing
            Return mvarAtMod
        End Get
    End Property

    ReadOnly Property Periodos() As Double()
        Get
            If mvarModo <> TipoAME.Parametrico Then Return Nothing
            Return mvarPeriodo
        End Get
    End Property

    ReadOnly Property EscenarioParametrico() As SismoParametrico
        Get
            If mvarModo <> TipoAME.Parametrico Then Return Nothing
            Return mvarSismoPar
        End Get

    End Property

#End Region

    ReadOnly Property VariableType() As Enumeraciones.TipoVariable
        Get
            Return mvarVariableType
        End Get
    End Property


    ''' <summary>
    ''' Invalid indices return -10000, while a point outside the grid returns 0; callers must tell
    ''' the two apart. Asking for a different scenario reloads ScenarioGrids as a side effect.
    ''' </summary>
    Function GetIntensidad(ByVal NumScenario As Integer, ByVal NumInt As Integer, ByVal NumMoment As Integer, ByVal Posicion As PointType, ByVal Argumentos() As Double) As Double
        'si los índices no son válidos sale de la función
        If NumScenario <= 0 Or NumScenario > NumScenarios Then Return -10000
        If NumInt <= 0 Or NumInt > NumIntensities Then Return -10000
        If NumMoment <= 0 Or NumMoment > NumMoments Then Return -10000


        ' The grids must be loaded before InsideGrid is tested. Alternating between scenarios
        ' rereads the file on every call, so loop over points inside one scenario.
        If NumScenario <> mvarCurrentScenario Then ReadScenario(NumScenario, True)

        'si el punto no está en la malla sale con intensidad  = 0
        If Not ScenarioGrids(NumInt, NumMoment).InsideGrid(Posicion) Then
            Return 0
        End If

        Select Case mvarModo
            Case TipoAME.Normal, TipoAME.Parametrico
                Return ScenarioGrids(NumInt, NumMoment).GetZValue(Posicion, TipoInterpolacion.BiCuadratic)
            Case TipoAME.Lineal
                'Valor del punto más cercano: el renglón 1 guarda X, el 2 Y y el 3 el valor
                Dim k As Integer, kCerca As Integer = 1
                Dim d As Double, dCerca As Double = Double.MaxValue
                For k = 1 To ScenarioGrids(NumInt, NumMoment).Nx
                    d = (GetIntensidadIJ(NumScenario, NumInt, NumMoment, k, 1) - Posicion.x) ^ 2 + (GetIntensidadIJ(NumScenario, NumInt, NumMoment, k, 2) - Posicion.y) ^ 2
                    If d < dCerca Then dCerca = d : kCerca = k
                Next
                Return GetIntensidadIJ(NumScenario, NumInt, NumMoment, kCerca, 3)
        End Select
    End Function

    ''' <summary>
    ''' Unlike the lookup functions, this raises on invalid indices. Grid is resized to (Nx, Ny)
    ''' with row and column 0 unused.
    ''' </summary>
    Sub GetIntensityGrid(ByRef Grid(,) As Double, ByVal numScenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer)
        Dim ip As Integer, jp As Integer

        If numScenario <= 0 Or numScenario > NumScenarios Then
            Throw New IndexOutOfRangeException("An invalid scenario number was requested")
        End If
        If numIntensity <= 0 Or numIntensity > NumIntensities Then
            Throw New IndexOutOfRangeException("An invalid intensity measure was requested")
        End If
        If numMoment <= 0 Or numMoment > NumMoments Then
            Throw New IndexOutOfRangeException("An invalid moment number was requested")
        End If

        If numScenario <> mvarCurrentScenario Then ReadScenario(numScenario, True)
        Dim GH As GridHeader = CurrentScenarioGridHeader(numIntensity, numMoment)

        ReDim Grid(GH.Nx, GH.Ny)
        For ip = 1 To GH.Nx
            For jp = 1 To GH.Ny
                Grid(ip, jp) = GetIntensidadIJ(numScenario, numIntensity, numMoment, ip, jp)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Column and row are 1-based. Out-of-grid indices return 0 and invalid scenario, intensity or
    ''' moment numbers return -10000, the same as GetIntensidad.
    ''' </summary>
    Function GetIntensidadIJ(ByVal NumScenario As Integer, ByVal NumInt As Integer, ByVal NumMoment As Integer, ByVal IXColumn As Integer, ByVal JYRow As Integer) As Double
        'si los índices no son válidos sale de la función
        If NumScenario <= 0 Or NumScenario > NumScenarios Then Return -10000
        If NumInt <= 0 Or NumInt > NumIntensities Then Return -10000
        If NumMoment <= 0 Or NumMoment > NumMoments Then Return -10000


        If NumScenario <> mvarCurrentScenario Then ReadScenario(NumScenario, True)

        'si el punto está fuera de la malla sale con intensidad = 0.
        If IXColumn <= 0 Or IXColumn > ScenarioGrids(NumInt, NumMoment).Nx Then
            Return 0
        End If
        If JYRow <= 0 Or JYRow > ScenarioGrids(NumInt, NumMoment).Ny Then
            Return 0
        End If

        Select Case mvarModo
            Case TipoAME.Normal, TipoAME.Parametrico, TipoAME.Lineal
                Return ScenarioGrids(NumInt, NumMoment).GetZ(IXColumn, JYRow)
        End Select
    End Function


    ''' <summary>
    ''' mvarFs is shared by reference, not reopened, so calling Close on either copy closes the
    ''' stream for both.
    ''' </summary>
    Sub IgualaCon(ByVal newHG As HazardGridAntiguo)

        Dim i As Integer, j As Integer, nIntensities As Integer, nScenarios As Integer

        ' Copia los parámetros del AME
        mvarVariableType = newHG.mvarVariableType
        mvarHazardType = newHG.mvarHazardType
        mvarRandomType = newHG.mvarRandomType
        mvarNumIntensities = newHG.mvarNumIntensities
        mvarNumScenarios = newHG.mvarNumScenarios
        mvarNumMoments = newHG.mvarNumMoments
        mvarModo = newHG.mvarModo

        ' Copia las frecuencias, nombres y punteros.
        nScenarios = UBound(newHG.mvarFrequency)
        ReDim mvarFrequency(nScenarios)
        ReDim mvarScenarioName(nScenarios)
        ReDim mvarPointers(nScenarios)

        For i = 1 To nScenarios
            mvarFrequency(i) = newHG.mvarFrequency(i)
            mvarScenarioName(i) = newHG.mvarScenarioName(i)
            mvarPointers(i) = newHG.mvarPointers(i)
        Next

        mvarFile = newHG.mvarFile
        mvarFs = newHG.mvarFs
        mvarCurrentScenario = newHG.mvarCurrentScenario

        'Igualamos los modelos de atenuación sólo si el modo es paramétrico
        If mvarModo = TipoAME.Parametrico Then
            ReDim mvarAtMod(UBound(newHG.mvarAtMod))

            For i = 1 To UBound(mvarAtMod)
                ' The new model is replaced at once by the source's object, so both hazard sets
                ' share the same ModeloAtenuacion instances.
                mvarAtMod(i) = New ModeloAtenuacion
                mvarAtMod(i) = newHG.mvarAtMod(i)
            Next

            ReDim mvarPeriodo(UBound(newHG.mvarPeriodo))

            For i = 1 To UBound(newHG.mvarPeriodo)
                mvarPeriodo(i) = newHG.mvarPeriodo(i)
            Next

            'Se iguala el objeto del sismo paramétrico
            mvarSismoPar.IgualaCon(newHG.mvarSismoPar)
        End If

        ' Si los grids no existen salimos
        If newHG.ScenarioGrids Is Nothing Then Exit Sub

        ' Copia el array de grids
        nIntensities = UBound(newHG.ScenarioGrids, 1)
        nScenarios = UBound(newHG.ScenarioGrids, 2)
        ReDim ScenarioGrids(nIntensities, nScenarios)

        For i = 1 To nIntensities
            For j = 1 To nScenarios
                ' The loaded grids are shared: ReadScenario builds new ones and never changes them.
                ScenarioGrids(i, j) = newHG.ScenarioGrids(i, j)
            Next j
        Next i

    End Sub

    ''' <summary>
    ''' Lee lo que escriben WriteBase, WriteModelos, WritePeriodos y los métodos Add*: los
    ''' metadatos, el encabezado, las frecuencias y nombres, los modelos y periodos del formato
    ''' paramétrico, y coloca los apuntadores a cada escenario. Devuelve False si el archivo no
    ''' existe o si sus modelos de atenuación no se pueden leer.
    ''' </summary>
    Function OpenRead(ByVal Archivo As String) As Boolean
        Dim i As Integer, k As Integer
        Dim Nombre() As Byte
        Dim Longitud As Long
        Dim Cabeza As New GridHeader

        If Not File.Exists(Archivo) Then Return False

        mvarFile = Archivo
        mvarFs = New FileStream(Archivo, FileMode.Open, FileAccess.Read)
        Dim br As New BinaryReader(mvarFs)

        MetaDatos.leerBinario(br)
        mvarVariableType = br.ReadInt32
        mvarHazardType = br.ReadInt16
        mvarModo = br.ReadInt16
        mvarRandomType = br.ReadInt32
        mvarNumIntensities = br.ReadInt32
        mvarNumScenarios = br.ReadInt32
        mvarNumMoments = br.ReadInt32

        'Frecuencia y nombre de cada escenario; el nombre termina en el primer byte nulo
        ReDim mvarFrequency(mvarNumScenarios)
        ReDim mvarScenarioName(mvarNumScenarios)
        For i = 1 To mvarNumScenarios
            mvarFrequency(i) = br.ReadDouble
            Nombre = br.ReadBytes(NumBytesNombre)
            mvarScenarioName(i) = ""
            For k = 0 To NumBytesNombre - 1
                If Nombre(k) = 0 Then Exit For
                mvarScenarioName(i) = mvarScenarioName(i) & Chr(Nombre(k))
            Next
        Next

        'Modelos de atenuación y periodos del formato paramétrico
        If mvarModo = TipoAME.Parametrico Then
            If LeeModelos().Count > 0 Then
                mvarFs.Close()
                Return False
            End If
            ReDim mvarPeriodo(mvarNumIntensities)
            For i = 1 To mvarNumIntensities
                mvarPeriodo(i) = br.ReadDouble
            Next
        End If

        'Apuntadores a cada escenario, contados desde 1 como en ReadScenario
        ReDim mvarPointers(mvarNumScenarios + 1)
        mvarPointers(1) = mvarFs.Position + 1
        For i = 1 To mvarNumScenarios
            Longitud = 0
            If mvarModo = TipoAME.Parametrico Then
                'El escenario paramétrico guarda su longitud después del encabezado
                mvarFs.Position = mvarPointers(i) - 1
                Cabeza.ReadGridHeader(br, True)
                Longitud = br.ReadInt32
            Else
                'Un grid por intensidad y momento, cada uno con su propio encabezado
                For k = 1 To mvarNumIntensities * mvarNumMoments
                    mvarFs.Position = mvarPointers(i) - 1 + Longitud
                    Cabeza.ReadGridHeader(br, True)
                    Longitud = Longitud + ModGRN.HeaderLength + CLng(Cabeza.Nx) * CLng(Cabeza.Ny) * Enumeraciones.TamañoEnBytes(mvarVariableType)
                Next
            End If
            mvarPointers(i + 1) = mvarPointers(i) + Longitud
        Next

        mvarCurrentScenario = 0
        Return True
    End Function

    ''' <summary>
    ''' newFrec and newName are read from index 1 to newNumScenarios. Grids must then be added with
    ''' AddGRN per scenario, intensity by intensity and moment by moment, the order ReadScenario
    ''' reads them.
    ''' </summary>
    Sub OpenWrite(ByVal Archivo As String, ByVal newVariableType As Enumeraciones.TipoVariable, ByVal newHazardtype As TipoAmenaza, ByVal newRandomType As TipoDistribucion, ByVal newNumIntensities As Integer, ByVal newNumScenarios As Integer, ByVal newNumMoments As Integer, ByVal newFrec() As Double, ByVal newName() As String, ByVal newMetadatos As MetadatosCAPRA.MetaDatosCAPRA)
        Dim i As Integer
        MetaDatos.IgualaCon(newMetadatos)

        mvarVariableType = newVariableType
        mvarModo = TipoAME.Normal
        mvarHazardType = newHazardtype
        mvarRandomType = newRandomType
        mvarNumIntensities = newNumIntensities
        mvarNumScenarios = newNumScenarios
        mvarNumMoments = newNumMoments
        ReDim mvarFrequency(mvarNumScenarios)
        ReDim mvarScenarioName(mvarNumScenarios)
        For i = 1 To mvarNumScenarios
            mvarFrequency(i) = newFrec(i)
            mvarScenarioName(i) = newName(i)
        Next
        mvarCurrentScenario = 0

        WriteBase(Archivo)
    End Sub

    Sub OpenWriteLineal(ByVal Archivo As String, ByVal newVariableType As Enumeraciones.TipoVariable, ByVal newHazardtype As TipoAmenaza, ByVal newRandomType As TipoDistribucion, ByVal newNumIntensities As Integer, ByVal newNumScenarios As Integer, ByVal newNumMoments As Integer, ByVal newFrec() As Double, ByVal newName() As String, ByVal newMetadatos As MetadatosCAPRA.MetaDatosCAPRA)

        Dim i As Integer

        MetaDatos.IgualaCon(newMetadatos)

        mvarVariableType = newVariableType
        mvarModo = TipoAME.Lineal
        mvarHazardType = newHazardtype
        mvarRandomType = newRandomType
        mvarNumIntensities = newNumIntensities
        mvarNumScenarios = newNumScenarios
        mvarNumMoments = newNumMoments
        ReDim mvarFrequency(mvarNumScenarios)
        ReDim mvarScenarioName(mvarNumScenarios)
        For i = 1 To mvarNumScenarios
            mvarFrequency(i) = newFrec(i)
            mvarScenarioName(i) = newName(i)
        Next
        mvarCurrentScenario = 0

        WriteBase(Archivo)
    End Sub

    ''' <summary>
    ''' One intensity per period, numbered from 1. File order is header, attenuation models,
    ''' periods, then the scenarios added with AddSismoPar or AddSismoParFromCRISIS.
    ''' </summary>
    Sub OpenWriteParametrico(ByVal Archivo As String, ByVal newVariableType As Enumeraciones.TipoVariable, ByVal newHazardtype As TipoAmenaza, ByVal newRandomType As TipoDistribucion, ByVal newNumScenarios As Integer, ByVal newNumMoments As Integer, ByVal newFrec() As Double, ByVal newName() As String, ByVal AtMod() As ModeloAtenuacion, ByVal Periodos() As Double, ByVal newMetadatos As MetadatosCAPRA.MetaDatosCAPRA)
        Dim i As Integer, j As Integer, n As Integer

        'Sólo tiene sentido el paramétrico para sismos
        If newHazardtype <> TipoAmenaza.Sismo Then Throw New InvalidCastException("La amenaza paramétrica sólo se ha definido para sismo")
        MetaDatos.IgualaCon(newMetadatos)

        mvarVariableType = newVariableType
        mvarModo = TipoAME.Parametrico
        mvarHazardType = newHazardtype
        mvarRandomType = newRandomType
        mvarNumIntensities = UBound(Periodos)
        mvarNumScenarios = newNumScenarios
        mvarNumMoments = newNumMoments
        ReDim mvarFrequency(mvarNumScenarios)
        ReDim mvarScenarioName(mvarNumScenarios)
        For i = 1 To mvarNumScenarios
            mvarFrequency(i) = newFrec(i)
            mvarScenarioName(i) = newName(i)
        Next
        mvarCurrentScenario = 0

        WriteBase(Archivo)

        'Dimensiona y copia los modelos de atenuación
        n = UBound(AtMod)
        ReDim mvarAtMod(n)
        For i = 1 To n
            mvarAtMod(i) = New ModeloAtenuacion
            mvarAtMod(i).Initialize(0, 0, 0)
            ' The initialized model is replaced by the caller's object, so mvarAtMod holds the
            ' same instances as AtMod.
            mvarAtMod(i) = AtMod(i)
        Next

        WriteModelos()

        'Dimensiona y copia los periodos
        ReDim mvarPeriodo(UBound(Periodos))
        For j = 1 To UBound(Periodos)
            mvarPeriodo(j) = Periodos(j)
        Next

        WritePeriodos()

    End Sub

    Sub AddGRN(ByVal G As ModGRN)

        If mvarModo = TipoAME.Parametrico Then Throw New InvalidCastException("Método no implementado para amenaza paramétrica")

        ' Linear grids need exactly three rows: X, Y and value.
        If mvarModo = TipoAME.Lineal And Not G.Ny = 3 Then
            Throw New InvalidCastException("Tratando de escribir un AME lineal con Ny<>3")
        End If

        ' Appends at the current stream position, so call order defines the file layout.
        G.WriteNextGRN(mvarFs)

    End Sub

    ''' <summary>
    ''' Writes the grid ID, a grid header, the size field and then the parametric data, all at the
    ''' current stream position.
    ''' </summary>
    Sub AddSismoParFromCRISIS(ByVal Cabeza As GridHeader, ByVal Magnitud As Double, ByVal Foco As ParamJB, ByVal Origen As PointType, ByVal Region As RegionSismo)
        'Computa el tamaño que ocupará el ScenarioPar y lo graba en binario
        Dim i As Integer, j As Integer

        If Not (mvarModo = TipoAME.Parametrico And mvarHazardType = TipoAmenaza.Sismo) Then
            Throw New InvalidCastException("Método implementado solamente para sismo paramétrico")
        End If

        ' The writer is left open on purpose: closing a BinaryWriter also closes mvarFs, and later
        ' scenarios are still appended to that same stream.
        Dim bw As New BinaryWriter(mvarFs)

        bw.Write(ModGRN.IDDefault)

        'escribe los bordes de la malla como si verdaderamente hubiera un grid
        bw.Write(Cabeza.Nx)
        bw.Write(Cabeza.Ny)
        bw.Write(Cabeza.Xlo)
        bw.Write(Cabeza.Xhi)
        bw.Write(Cabeza.Ylo)
        bw.Write(Cabeza.Yhi)
        bw.Write(Cabeza.Zlo)
        bw.Write(Cabeza.Zhi)

        'computa el tamaño del escenario paramétrico
        Dim SizeEscPar As Integer = ModGRN.HeaderLength

        ' Example: one polygon of 4 vertices gives HeaderLength + 160 fixed bytes + (4 + 4*16 + 4)
        ' = HeaderLength + 232.
        SizeEscPar = SizeEscPar + 4 'Este tamaño (Integer)
        SizeEscPar = SizeEscPar + 8 'Magnitud (Double)
        SizeEscPar = SizeEscPar + 24 'Coordenadas foco, 3 Double
        SizeEscPar = SizeEscPar + 72 '3 vectores unitarios de 3 coordenadas Double c/u
        SizeEscPar = SizeEscPar + 24 'Origen sismo 3 coordenadas double
        SizeEscPar = SizeEscPar + 4 'tipo de fuente sísmica (Enumeración)
        SizeEscPar = SizeEscPar + 16 'Cuatro coeficientes para la distancia de ruptura
        SizeEscPar = SizeEscPar + 4 'Npintensidades (es fijo en 2 pero se preve por si se requiere algo más general)
        SizeEscPar = SizeEscPar + 4 'Npolate
        For i = 1 To Region.Npolate
            SizeEscPar = SizeEscPar + 4 'Cada polígono de decaimiento requiere un integer para indicar cuántos vértices tiene
            For j = 1 To Region.PolAte(i).Nver
                SizeEscPar = SizeEscPar + 16 'Cada vértice del polígono requiere dos doubles
            Next

            SizeEscPar = SizeEscPar + 4 'Cada polígono de decaimiento requiere un integer para indicar el mecanismo de focal al cual se refiere
        Next

        'Escribe el tamaño del escenario paramétrico
        bw.Write(SizeEscPar)

        'escribe la magnitud
        bw.Write(Magnitud)

        'escribe los parámetros geométricos del foco
        'Centro
        bw.Write(Foco.Centro.x)
        bw.Write(Foco.Centro.y)
        bw.Write(Foco.Centro.z)

        'Vectores unitarios
        For i = 1 To 3
            bw.Write(Foco.VectorUnitario(i).x)
            bw.Write(Foco.VectorUnitario(i).y)
            bw.Write(Foco.VectorUnitario(i).z)
        Next

        'Origen del sismo
        bw.Write(Origen.x)
        bw.Write(Origen.y)
        bw.Write(Origen.z)

        'escribe las constantes para la determinación de Rrup
        bw.Write(Region.TipoFuente)
        bw.Write(Region.Rrup_K1)
        bw.Write(Region.Rrup_K2)

        'Número de intensidades calculadas (es siempre 2 por lo menos en este proyecto)
        bw.Write(Region.Imo(0))

        'Parámetros de las regiones paramétricas
        bw.Write(Region.Npolate)
        ' Imo(0) is written as the intensity count; each polygon is then followed by its own
        ' Imo(i).
        For i = 1 To Region.Npolate
            bw.Write(Region.PolAte(i).Nver)
            For j = 1 To Region.PolAte(i).Nver
                ' CDbl fixes each coordinate at 8 bytes, matching the 16 bytes per vertex counted
                ' above.
                bw.Write(CDbl(Region.PolAte(i).Vertice(j).x))
                bw.Write(CDbl(Region.PolAte(i).Vertice(j).y))
            Next
            bw.Write(Region.Imo(i))
        Next

   End Sub

    Sub AddSismoPar(ByVal newSismoPar As SismoParametrico)
        'Computa el tamaño que ocupará el ScenarioPar y lo graba en binario
        If Not (mvarModo = TipoAME.Parametrico And mvarHazardType = TipoAmenaza.Sismo) Then
            Throw New InvalidCastException("Método implementado solamente para sismo paramétrico")
        End If

        newSismoPar.Write(mvarFs)
    End Sub

    ''' <summary>
    ''' After this, Frequency returns 0 and ScenarioName returns Nothing for every index.
    ''' </summary>
    Sub Close()
        mvarVariableType = Nothing
        mvarHazardType = Nothing
        mvarRandomType = Nothing
        mvarNumIntensities = 0
        mvarNumScenarios = 0
        mvarNumMoments = 0
        ReDim mvarFrequency(0)
        ReDim mvarScenarioName(0)
        ReDim mvarPointers(0)
        mvarFile = ""

        mvarFs.Close()
        mvarSismoPar.Close()
    End Sub

    ''' <summary>
    ''' Min and Max put the corners right even when the box comes with them swapped: Xmin = -90 and
    ''' Xmax = -100 give West -100 and East -90.
    ''' </summary>
    Sub UpdateBounds(ByVal newBounds As BoundingBox)
        'Updates the bounds contained in the hazard file
        'so that the hazard grid can be referenced to the GIS
        'coordinates
        If mvarFs Is Nothing Then Throw New InvalidCastException("Error trying to update bounds of an AME not opened for writing")
        If Not mvarFs.CanWrite Then Throw New InvalidCastException("Error trying to update bounds of an AME not opened for writing")

        MetaDatos.WestBound = Math.Min(newBounds.Xmax, newBounds.Xmin)
        MetaDatos.EastBound = Math.Max(newBounds.Xmax, newBounds.Xmin)
        MetaDatos.SouthBound = Math.Min(newBounds.Ymax, newBounds.Ymin)
        MetaDatos.NorthBound = Math.Max(newBounds.Ymax, newBounds.Ymin)

        'Go back to the beginning of the stream and overwrite the
        'metadata, if the file is open for reading this would raise an
        'exception. Variable Pointers will have to be corrected.
        mvarFs.Position = 0
        Dim bw As New BinaryWriter(mvarFs)
        MetaDatos.escribirBinario(bw)
        ' Closing this writer also closes mvarFs, so nothing more can be written to the file after
        ' UpdateBounds.
        bw.Close()
    End Sub

    ''' <summary>
    ''' Returns silently when the scenario is already loaded or out of range. Callers pass 0 and 1
    ''' for the Boolean.
    ''' </summary>
    Sub ReadScenario(ByVal NumScenario As Integer, Optional ByVal preparaKriging As Boolean = True)
        'modo escenario
        Dim i, j As Integer
        Dim br As BinaryReader

        If NumScenario = mvarCurrentScenario Then Exit Sub

        If NumScenario <= 0 Or NumScenario > NumScenarios Then Exit Sub

        Select Case mvarModo
            Case TipoAME.Parametrico

                Dim Nx As Short
                Dim Ny As Short
                Dim zmax As Double, zmin As Double
                Dim IX As Integer, JY As Integer
                Dim P As Double
                Dim IXG As PointType

                'Realiza la lectura del amenaza en formato paramétrico
                br = New BinaryReader(mvarFs)

                'Genera un scenario equivalente a lo que hace el amenaza con formato normal

                ReDim ScenarioGrids(mvarNumIntensities, mvarNumMoments)
                ' Pointers are stored 1-based, while stream positions start at 0.
                mvarFs.Position = mvarPointers(NumScenario) - 1
                mvarSismoPar.Lee(br)

                'Prepara el mapa de intensidades en formato no paramétrico
                For i = 1 To mvarNumIntensities
                    For j = 1 To mvarNumMoments
                        'Lee los parámetros del grid y crea el grid
                        ScenarioGrids(i, j) = New ModGRN(Enumeraciones.TipoVariable.TipoDouble)
                        ' In parametric mode the header always comes from mvarSismoPar, so every
                        ' intensity and moment grid of the scenario has the same extent.
                        Nx = CurrentScenarioGridHeader(i, j).Nx
                        Ny = CurrentScenarioGridHeader(i, j).Ny
                        ScenarioGrids(i, j).FillGridHeader(Nx, Ny, mvarSismoPar.Encabezado.Xlo, mvarSismoPar.Encabezado.Xhi, mvarSismoPar.Encabezado.Ylo, mvarSismoPar.Encabezado.Yhi, 0.0#, 0.0#)
                        ScenarioGrids(i, j).ResizeGrid()

                        'Calcula el mapa de intensidades
                        zmin = 1.0E+20
                        zmax = -zmin
                        ' Every cell is evaluated through the attenuation models:
                        ' Nx*Ny*intensities*moments evaluations each time a parametric scenario is
                        ' loaded.
                        For IX = 1 To ScenarioGrids(i, j).Nx
                            For JY = 1 To ScenarioGrids(i, j).Ny
                                'Obtiene las coordenadas en el sistema global
                                IXG = ScenarioGrids(i, j).GetCoordinates(IX, JY)
                                'Obtiene la intensidad
                                P = mvarSismoPar.GetIntensidad(IXG, i, j, mvarAtMod, mvarPeriodo)
                                'Guarda la intensidad en IXJY
                                ScenarioGrids(i, j).SetZValue(IX, JY, P)
                                zmin = Math.Min(P, zmin)
                                zmax = Math.Max(P, zmax)
                            Next
                        Next
                        'ajusta zmax, zmin
                        ScenarioGrids(i, j).SetZhi(zmax)
                        ScenarioGrids(i, j).SetZlo(zmin)
                    Next
                Next
            Case TipoAME.Normal
                'Realiza la lectura del amenaza en formato normal
                br = New BinaryReader(mvarFs)
                ReDim ScenarioGrids(mvarNumIntensities, mvarNumMoments)
                mvarFs.Position = mvarPointers(NumScenario) - 1
                For i = 1 To mvarNumIntensities
                    For j = 1 To mvarNumMoments
                        ScenarioGrids(i, j) = New ModGRN(mvarVariableType)
                        ScenarioGrids(i, j).ReadGRNRandomByte(mvarFs)
                    Next
                Next
            Case TipoAME.Lineal
                'Realiza la lectura del amenaza en formato normal
                ReDim ScenarioGrids(mvarNumIntensities, mvarNumMoments)
                br = New BinaryReader(mvarFs)
                mvarFs.Position = mvarPointers(NumScenario) - 1
                For i = 1 To mvarNumIntensities
                    For j = 1 To mvarNumMoments
                        ScenarioGrids(i, j) = New ModGRN(mvarVariableType)
                        ScenarioGrids(i, j).ReadGRNRandomByte(mvarFs)
                    Next
                Next

        End Select

        ' Set last, so the loaded-scenario cache only names a scenario once its grids are built.
        mvarCurrentScenario = NumScenario

    End Sub

    Function ComputeHazardMaps(ByVal ComputationGrid As MallaCalculo, ByVal NumIntensity As Integer, ByVal ReturnPeriod() As Double, ByVal NumIntensityPoints As Integer, ByVal Zini As Double, ByVal Zfin As Double) As ModGRN()
        Select Case mvarModo
            Case TipoAME.Normal, TipoAME.Parametrico
                Return ComputeHazardMapsNormal(ComputationGrid, NumIntensity, ReturnPeriod, NumIntensityPoints, Zini, Zfin)
            Case TipoAME.Lineal
                Return ComputeHazardMapsLineal(ComputationGrid, NumIntensity, ReturnPeriod, NumIntensityPoints, Zini, Zfin)
            Case Else
                Throw New InvalidCastException("No se reconoce el mode del AME")
        End Select
    End Function

    ''' <summary>
    ''' Reads every scenario and returns the union of extents and Z ranges, with the largest Nx and
    ''' Ny found. Cost grows with NumScenarios.
    ''' </summary>
    Function GetBoundsXYZ(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader
        Dim i As Integer, cs As Integer

        cs = mvarCurrentScenario

        Dim zmin As Double, zmax As Double, xmin As Double, ymin As Double, xmax As Double, ymax As Double
        Dim HeadTemp As New GridHeader

        Dim nxmax As Short, nymax As Short

        xmin = 1.0E+20 : xmax = -xmin
        ymin = xmin : ymax = -ymin
        zmin = xmin : zmax = -xmin

        nymax = 0 : nxmax = 0

        For i = 1 To NumScenarios

            ReadScenario(i, 0)

            HeadTemp = CurrentScenarioGridHeader(NumIntensity, NumMoment)

            xmin = Math.Min(xmin, HeadTemp.Xlo)
            xmax = Math.Max(xmax, HeadTemp.Xhi)
            ymin = Math.Min(ymin, HeadTemp.Ylo)
            ymax = Math.Max(ymax, HeadTemp.Yhi)

            zmin = Math.Min(zmin, HeadTemp.Zlo)
            zmax = Math.Max(zmax, HeadTemp.Zhi)

            nxmax = Math.Max(nxmax, HeadTemp.Nx)
            nymax = Math.Max(nymax, HeadTemp.Ny)
        Next

        ' Restores the scenario that was loaded before. If none was loaded (cs = 0), ReadScenario
        ' exits and the last scenario stays in memory.
        ReadScenario(cs)

        GetBoundsXYZ = New GridHeader
        GetBoundsXYZ.FillGridHeader(nxmax, nymax, xmin, xmax, ymin, ymax, zmin, zmax)

    End Function

    Sub DrawBitMap(ByRef grafWELTEZO As GraficaWELTEZO, ByVal numEscenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer)
        'Dibuja el Bitmap del escenario solicitado

        If CurrentScenario <> numEscenario Then ReadScenario(numEscenario, True)

        Select Case mvarModo
            Case TipoAME.Normal, TipoAME.Parametrico
                grafWELTEZO.DibujaGRN(ScenarioGrids(numIntensity, numMoment), ColorStructure.DefaultStructure(), 0)
            Case TipoAME.Lineal
                Dim tipoMalla As Integer
                Dim anchoElemento As Double, anchoEquivalenteEnPixels As Double
                anchoElemento = ScenarioGrids(numIntensity, numMoment).Ancho
                anchoEquivalenteEnPixels = grafWELTEZO.EscalaLogica.Width
                If anchoEquivalenteEnPixels / anchoElemento > 0.25 Then
                    'Menos de 4 Pixels de ancho
                    tipoMalla = 1
                Else
                    'Poner linea gruesa
                    tipoMalla = 2
                End If
                'Cada valor se dibuja de su punto a los puntos medios con sus vecinos, en la escala de los valores (renglón 3)
                Dim k As Integer, xm As Double, ym As Double, Zmin As Double = 1.0E+20, Zmax As Double = -1.0E+20
                Dim grosor As Integer = If(tipoMalla = 1, 1, 3)
                Dim colorStr As ColorStructure = ColorStructure.DefaultStructure()
                If grafWELTEZO.BM Is Nothing Then grafWELTEZO.BM = New Drawing.Bitmap(grafWELTEZO.EscalaPixels.Width, grafWELTEZO.EscalaPixels.Height)
                With ScenarioGrids(numIntensity, numMoment)
                    For k = 1 To .Nx
                        Zmin = Math.Min(Zmin, CDbl(.GetZ(k, 3))) : Zmax = Math.Max(Zmax, CDbl(.GetZ(k, 3)))
                    Next
                    For k = 1 To .Nx - 1
                        xm = (.GetZ(k, 1) + .GetZ(k + 1, 1)) / 2 : ym = (.GetZ(k, 2) + .GetZ(k + 1, 2)) / 2
                        grafWELTEZO.DibujaLinea(.GetZ(k, 1), .GetZ(k, 2), xm, ym, colorStr.GetColor(.GetZ(k, 3), Zmax, Zmin), grosor, Drawing.Drawing2D.DashStyle.Solid)
                        grafWELTEZO.DibujaLinea(xm, ym, .GetZ(k + 1, 1), .GetZ(k + 1, 2), colorStr.GetColor(.GetZ(k + 1, 3), Zmax, Zmin), grosor, Drawing.Drawing2D.DashStyle.Solid)
                    Next
                End With
        End Select
    End Sub

    ''' <summary>
    ''' Linear format: row 1 holds X, row 2 holds Y, and row 3 holds the value per column. Moment 1
    ''' row 3 is the central value and moment 2 row 3 is the dispersion. X and Y are taken from
    ''' scenario 1 only.
    ''' </summary>
    Private Function ComputeHazardMapsLineal(ByVal ComputationGrid As MallaCalculo, ByVal NumIntensity As Integer, ByVal ReturnPeriod() As Double, ByVal NumIntensityPoints As Integer, ByVal Zini As Double, ByVal Zfin As Double) As ModGRN()
        'Calcula los mapas de amenaza y los devuelve en un array de grids
        Dim RetPeriodCount As Integer
        Dim i As Integer, j As Integer
        Dim NumLongitudesSpecialInt As Integer, IxIntSpecial As Integer
        Dim z As Double
        Dim ii, jj, iii As Integer
        Dim t() As Double
        Dim IndexBound As Integer
        Dim Min() As Double, Max() As Double
        Dim MinMat As Double, MaxMat As Double
        Dim Hazard(,) As Double
        Dim IntSpecial() As Double
        Dim NewScen As HazardGridAntiguo  'temporal
        Dim nombreTemporal As String
        Dim NumGrid As Integer
        Dim Gx As Integer
        Dim jpolate As Integer
        Dim IY, IX As Integer
        Dim PMalla As PointType
        Dim PGrid As Double
        Dim Prob(,) As Double
        Dim Mapas() As ModGRN


        'número de períodos de retorno que el usuario requiere
        RetPeriodCount = UBound(ReturnPeriod)

        'Chequea que existan períodos de retorno
        If RetPeriodCount <= 0 Then
            ComputeHazardMapsLineal = Nothing
            Exit Function
        End If

        Dim GridTemporal As ModGRN
        Dim PlantillaGRN As GridHeader

        Dim Xarray() As Double
        Dim Yarray() As Double

        'Se deja K en mG/G y D en mG/G
        Dim MiniIntensidad As New Ordenadas

        'Obtiene lso niveles de intensidad espaciados en forma
        'logarítmica
        Dim z0 As Double
        Dim fac As Double

        ' Example: Zfin = 500 gives a top level of 1500. Zini = 0 then gives z0 = 1.5, while Zini
        ' = 30 gives z0 = 10.
        fac = 3 * Zfin 'Exceso sobre la amenaza máxima

        z0 = Zini
        If z0 <= 0 Then
            z0 = fac / 1000
        Else
            z0 = Zini / 3
        End If 'Factor para que no queden unos muy pequeños
        MiniIntensidad.Llena(z0, fac, 1, "Nothing")

        'Se prepara para calcular la amenaza extrayendo el grid del
        'primer escenrario
        Ordenadas.SetNA(NumIntensityPoints)

        ' Scenario 1 serves as the template for the column count and the coordinates.
        ReadScenario(1, 1)

        PlantillaGRN = CurrentScenarioGridHeader(NumIntensity, 1)

        NumLongitudesSpecialInt = PlantillaGRN.Nx

        'Empieza a extraer información por punto para realizar las
        'interpolaciones

        ReDim Xarray(NumLongitudesSpecialInt)
        ReDim Yarray(NumLongitudesSpecialInt)

        For IxIntSpecial = 1 To NumLongitudesSpecialInt
            Xarray(IxIntSpecial) = GetIntensidadIJ(1, NumIntensity, 1, IxIntSpecial, 1)
            Yarray(IxIntSpecial) = GetIntensidadIJ(1, NumIntensity, 1, IxIntSpecial, 2)
        Next

        ReDim Prob(NumLongitudesSpecialInt, NumIntensityPoints)

        Dim Vinit As New VariableAleatoria(RandomVariableType)
        For jj = 1 To NumScenarios
            For j = 1 To NumLongitudesSpecialInt
                'Las intensidades generadas son logaritmicas en mG/G
                Vinit.Central = GetIntensidadIJ(jj, NumIntensity, 1, j, 3)
                Vinit.Dispersion = GetIntensidadIJ(jj, NumIntensity, 2, j, 3)
                For i = 1 To NumIntensityPoints
                    z = MiniIntensidad.IntensityLevel(i)
                    ' Prob accumulates an annual exceedance rate (probability times scenario
                    ' frequency), not a probability, so it can exceed 1.
                    Prob(j, i) = Prob(j, i) + Vinit.ProbEx(z) * Frequency(jj)
                Next
            Next
        Next

        ReDim Hazard(NumLongitudesSpecialInt, RetPeriodCount)
        ReDim IntSpecial(NumIntensityPoints)
        ReDim t(NumIntensityPoints)
        ReDim Max(RetPeriodCount)
        ReDim Min(RetPeriodCount)
        For ii = 1 To RetPeriodCount
            Max(ii) = -1.0E+20 : Min(ii) = 1.0E+20
            ' For a return period of zero or less, its Hazard column stays 0 and Min/Max keep
            ' their ±1e20 seeds.
            If ReturnPeriod(ii) > 0 Then
                For j = 1 To NumLongitudesSpecialInt
                    For iii = 1 To NumIntensityPoints
                        IntSpecial(iii) = Prob(j, iii)
                        t(iii) = Math.Log(MiniIntensidad.IntensityLevel(iii))
                    Next
                    ' The target rate is 1/T; T = 475 gives about 0.0021, read from the curve of
                    ' rate against log intensity.
                    Hazard(j, ii) = Interpolation.AInterpola(t, IntSpecial, NumIntensityPoints, 1 / ReturnPeriod(ii), IndexBound)
                    'Actualiza Max y Min
                    Max(ii) = Math.Max(Max(ii), Hazard(j, ii))
                    Min(ii) = Math.Min(Min(ii), Hazard(j, ii))
                Next
            End If
        Next

        'Crea una grilla nueva y la escribe en disco las grillas

        Dim Periodo() As Double
        Dim Bloques() As String
        ReDim Periodo(RetPeriodCount)
        ReDim Bloques(RetPeriodCount)
        For jj = 1 To RetPeriodCount
            Periodo(jj) = ReturnPeriod(jj)
            ' The return period is stored as the frequency and converted to text as the scenario
            ' name of the temporary set.
            Bloques(jj) = ReturnPeriod(jj)
        Next

        NewScen = New HazardGridAntiguo
        ' Fixed file name in the application folder, overwritten on every call.
        nombreTemporal = My.Application.Info.DirectoryPath & "\" & "temporal.ame"
        NewScen.OpenWriteLineal(nombreTemporal, mvarVariableType, mvarHazardType, mvarRandomType, 1, RetPeriodCount, 1, Periodo, Bloques, New MetadatosCAPRA.MetaDatosCAPRA())
        For NumGrid = 1 To RetPeriodCount
            GridTemporal = New ModGRN(mvarVariableType, PlantillaGRN.Nx, PlantillaGRN.Ny, PlantillaGRN.Xlo, PlantillaGRN.Xhi, PlantillaGRN.Ylo, PlantillaGRN.Yhi, Min(NumGrid), Max(NumGrid))
            For jpolate = 1 To NumLongitudesSpecialInt
                GridTemporal.SetZValue(jpolate, 1, Xarray(jpolate))
                GridTemporal.SetZValue(jpolate, 2, Yarray(jpolate))
                GridTemporal.SetZValue(jpolate, 3, Hazard(jpolate, NumGrid))
            Next
            NewScen.AddGRN(GridTemporal)
        Next
        NewScen.Close()

        'Ahora extrae los grids de intensidad con orden
        'y los guarda en disco o en la lista de archivos residentes segúne lo solicite el usuario

        NewScen = New HazardGridAntiguo
        NewScen.OpenRead(nombreTemporal)

        ReDim Mapas(RetPeriodCount)

        For Gx = 1 To RetPeriodCount
            If ReturnPeriod(Gx) > 0 Then

                Mapas(Gx) = New ModGRN(Enumeraciones.TipoVariable.TipoSingle, ComputationGrid.Nlo, ComputationGrid.Nla, ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf, 0, 0)
                'Iterar GetIntensidadIJ y meterlo en el grid
                MinMat = 1E+20 : MaxMat = -MinMat
                For IX = 1 To ComputationGrid.Nlo
                    For IY = 1 To ComputationGrid.Nla

                        PMalla = ComputationGrid.LongLat(IX, IY)
                        PGrid = NewScen.GetIntensidad(Gx, 1, 1, PMalla, Nothing)

                        'Coloca la intensidad calculada en el grid
                        Mapas(Gx).SetZValue(IX, IY, PGrid)

                        'mantiene el registro de máximos y mínimos
                        MinMat = Math.Min(MinMat, PGrid)
                        MaxMat = Math.Max(MaxMat, PGrid)
                    Next
                Next
                Mapas(Gx).SetZlo(MinMat)
                Mapas(Gx).SetZhi(MaxMat)

            Else
                Mapas(Gx) = Nothing
            End If
        Next
        NewScen.Close()

        Return Mapas
    End Function

    Private Function ComputeHazardMapsNormal(ByVal ComputationGrid As MallaCalculo, ByVal NumIntensity As Integer, ByVal ReturnPeriod() As Double, ByVal NumIntensityPoints As Integer, ByVal Zini As Double, ByVal Zfin As Double) As ModGRN()
        'Calcula los mapas de amenaza y los devuelve en un array de grids
        Dim ReturnPeriodcount As Integer
        Dim i As Integer, j As Integer
        Dim z As Double
        Dim ii, jj As Integer
        Dim ProbExc(NumIntensityPoints) As Double
        Dim AnInt(NumIntensityPoints) As Double
        Dim HazInterp As Double
        Dim IndexBound As Integer
        Dim MinMat As Double, MaxMat As Double
        Dim c, k As Integer
        Dim Pos As PointType
        Dim Prob(,,) As Double
        Dim Vinit As VariableAleatoria
        Dim Grid As New Ordenadas()
        Dim mcMaxScenarios As Integer
        Dim Mapas() As ModGRN

        ReDim Prob(ComputationGrid.Nlo, ComputationGrid.Nla, NumIntensityPoints)
        System.Array.Clear(Prob, 0, Prob.Length)
        ReturnPeriodcount = UBound(ReturnPeriod)

        'Chequea que existan períodos de retorno
        If ReturnPeriodcount <= 0 Then
            ComputeHazardMapsNormal = Nothing
            Exit Function
        End If
        Dim z0 As Double
        Dim fac As Double

        ' Zfin must be positive and Zini zero or positive. CInt rounds to the nearest integer:
        ' Zfin = 500 gives log10 2.7, rounded to 3, so fac = 10^4. Zini = 30 gives 1.48, rounded
        ' to 1, so z0 = 10^0 = 1. Zini = 0 gives z0 = 10^4/10^4 = 1.
        fac = Math.Pow(Rmax, CInt(Math.Log10(Zfin)) + 1)
        z0 = Zini
        If z0 = 0 Then
            'Si Zini = 0 se utiliza una extensión calculada como fac/10000
            z0 = fac / 10000
        Else
            z0 = Math.Pow(Rmax, CInt(Math.Log10(Zini)) - 1)
        End If 'Factor para que no queden unos muy pequeños
        Grid.Llena(z0, fac, 1, "Nothing")

        Ordenadas.SetNA(NumIntensityPoints)

        'Puede reducirse el número de escenarios utilizado si la macro
        'tiene un valor definido para mcMaxScenarios
        mcMaxScenarios = NumScenarios

        Pos = New PointType()
        Vinit.Tipo = RandomVariableType
        For jj = 1 To mcMaxScenarios 'NumScenarios
            ' Loaded once per scenario, before the cell loops, so GetIntensidad does not reread
            ' the file for every point.
            ReadScenario(jj, 1)
            For i = 1 To ComputationGrid.Nlo
                For j = 1 To ComputationGrid.Nla
                    Pos = ComputationGrid.LongLat(i, j)
                    Vinit.Central = GetIntensidad(jj, NumIntensity, 1, Pos, Nothing)
                    ' Cells outside the scenario grid (0) or with invalid indices (-10000) add
                    ' nothing, and their dispersion is not read.
                    If Vinit.Central > 0 Then
                        Vinit.Dispersion = GetIntensidad(jj, NumIntensity, 2, Pos, Nothing)
                        For k = 1 To NumIntensityPoints
                            z = Grid.IntensityLevel(k)
                            Prob(i, j, k) = Prob(i, j, k) + Vinit.ProbEx(z) * Frequency(jj)
                        Next
                    End If
                Next
            Next
        Next

        ReDim Mapas(ReturnPeriodcount)

        For ii = 1 To ReturnPeriodcount
            ' Nonpositive return periods leave Nothing in the result array, so callers must check
            ' each entry.
            If ReturnPeriod(ii) > 0 Then

                Mapas(ii) = New ModGRN(Enumeraciones.TipoVariable.TipoSingle, ComputationGrid.Nlo, ComputationGrid.Nla, ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf, 0, 0)
                MinMat = 1.0E+20 : MaxMat = -MinMat

                For j = 1 To ComputationGrid.Nlo
                    For jj = 1 To ComputationGrid.Nla
                        For c = 1 To NumIntensityPoints
                            ProbExc(c) = Prob(j, jj, c)
                            AnInt(c) = Math.Log(Grid.IntensityLevel(c))
                        Next
                        HazInterp = Interpolation.AInterpola(AnInt, ProbExc, NumIntensityPoints, 1 / ReturnPeriod(ii), IndexBound)
                        'Escribe el valor computado en el grid
                        Mapas(ii).SetZValue(j, jj, HazInterp)

                        MinMat = Math.Min(MinMat, HazInterp)
                        MaxMat = Math.Max(MaxMat, HazInterp)
                    Next
                Next
                Mapas(ii).SetZlo(MinMat)
                Mapas(ii).SetZhi(MaxMat)

            Else

                Mapas(ii) = Nothing

            End If

        Next

        Return Mapas
    End Function

    ''' <summary>
    ''' Header layout: the metadata (32 bytes, rewritten in place by UpdateBounds), Int32 variable
    ''' type, Int16 hazard type, Int16 mode, Int32 random type, then Int32 intensities, scenarios and
    ''' moments (24 bytes). Each scenario adds a Double frequency and a 40-byte name, so 3 scenarios
    ''' give 32 + 24 + 3*48 = 200 bytes.
    ''' </summary>
    Private Sub WriteBase(ByVal Archivo As String)
        Dim i As Integer, j As Integer
        Dim Nombre() As Byte

        mvarFile = Archivo
        ' FileMode.Create truncates an existing file. The stream stays open for the AddGRN or
        ' AddSismoPar calls that follow.
        mvarFs = New FileStream(Archivo, FileMode.Create, FileAccess.Write)

        Dim bw As New BinaryWriter(mvarFs)
        MetaDatos.escribirBinario(bw)
        bw.Write(CInt(mvarVariableType))
        bw.Write(CShort(mvarHazardType))
        bw.Write(CShort(mvarModo))
        bw.Write(CInt(mvarRandomType))
        bw.Write(mvarNumIntensities)
        bw.Write(mvarNumScenarios)
        bw.Write(mvarNumMoments)

        'Frecuencia y nombre de cada escenario
        For i = 1 To mvarNumScenarios
            bw.Write(mvarFrequency(i))
            ' The array is rebuilt for every name, so bytes past the name's length are zero and
            ' names longer than 40 characters are cut.
            ReDim Nombre(NumBytesNombre - 1)
            For j = 1 To Math.Min(NumBytesNombre, mvarScenarioName(i).Length)
                ' Each character becomes a single byte through Asc.
                Nombre(j - 1) = CByte(Asc(Mid(mvarScenarioName(i), j, 1)))
            Next
            bw.Write(Nombre)
        Next
    End Sub

#Region "Funciones para el dibujo del HazardGridAntiguo en modo paramétrico"
    Private Sub FillParametros(ByVal newParametros(,) As Double)
        Dim i, j, m, n As Integer

        m = UBound(newParametros, 1)
        n = UBound(newParametros, 2)

        ReDim Parametros(m, n)
        For i = 1 To m
            For j = 1 To n
                Parametros(i, j) = newParametros(i, j)
            Next j
        Next i
    End Sub
    ''' <summary>
    ''' Maps Z onto a piecewise-linear ramp through six colors at fractions 0, 0.1, 0.3, 0.6, 0.8
    ''' and 1, with alpha 200. Example: D = 0.45 falls between 0.3 and 0.6, halfway from (0,128,64)
    ''' to (255,255,0), giving (128,192,32).
    ''' </summary>
    Private Function SacaColor(ByVal Z As Double, ByVal Zmax As Double, ByVal Zmin As Double) As Drawing.Color
        'Alpha
        Dim Alfa As Byte = 200
        Dim Rojo, Verde, Azul As Byte
        Dim j1 As Integer
        'Las intensidades van de 0 a 255, los odos vectores(0), (1,1,1), (0,128,64), y (255,0,0)}
        Dim Color(6, 3) As Integer
        Dim dr, dg, db As Double
        Dim Fase As Integer
        Dim D As Double
        Dim Vf(6) As Double

        'Inicializa algunas constantes
        'Color Base 1
        Color(1, 1) = 255 : Color(1, 2) = 255 : Color(1, 3) = 255
        'Color Base 2
        Color(2, 1) = 0 : Color(2, 2) = 200 : Color(2, 3) = 200
        Color(3, 1) = 0 : Color(3, 2) = 128 : Color(3, 3) = 64
        'Color Base 3
        Color(4, 1) = 255 : Color(4, 2) = 255 : Color(4, 3) = 0
        'Color Base 4
        Color(5, 1) = 255 : Color(5, 2) = 128 : Color(5, 3) = 0
        'Color Base 5
        Color(6, 1) = 255 : Color(6, 2) = 0 : Color(6, 3) = 0

        'Vf() es un vector con las diferentes fases del color
        Vf(1) = 0
        Vf(2) = 0.1
        Vf(3) = 0.3
        Vf(4) = 0.6
        Vf(5) = 0.8
        Vf(6) = 1

        Fase = 5 'Para amenaza

        'Calcula la dirección

        D = (Z - Zmin) / (Zmax - Zmin)
        If D < 0 Then D = 0
        If D > 1 Then D = 1

        ' Vf(6) is 1 and D is clamped to [0,1], so the loop always stops on a segment between 2
        ' and 6.
        For j1 = 2 To Fase + 1
            If D <= Vf(j1) Then Exit For
        Next

        dr = (Color(j1, 1) - Color(j1 - 1, 1)) / (Vf(j1) - Vf(j1 - 1))
        dg = (Color(j1, 2) - Color(j1 - 1, 2)) / (Vf(j1) - Vf(j1 - 1))
        db = (Color(j1, 3) - Color(j1 - 1, 3)) / (Vf(j1) - Vf(j1 - 1))

        Rojo = Color(j1 - 1, 1) + dr * (D - Vf(j1 - 1))
        Verde = Color(j1 - 1, 2) + dg * (D - Vf(j1 - 1))
        Azul = Color(j1 - 1, 3) + db * (D - Vf(j1 - 1))

        'solamente regresa un color RGB
        SacaColor = Drawing.Color.FromArgb(Alfa, Rojo, Verde, Azul)

    End Function

    ''' <summary>
    ''' Draws the scenario already loaded; pixels outside the grid header keep their previous color.
    ''' An existing bitmap is reused.
    ''' </summary>
    Private Sub DibujaSismoParametrico(ByVal g As GraficaWELTEZO, ByVal numIntensity As Integer, ByVal numMoment As Integer)
        Dim pix, piy As Integer
        Dim Z As Double
        Dim Zmax As Double = -1.0E+20, Zmin As Double = 1.0E+20
        Dim color As Drawing.Color
        Dim Point As New PointType
        Dim ix, Iy As Integer
        Dim HGEscPar As GridHeader

        'Obtiene el Grid Header del Escenario paramétrico para el periodo especificado
        HGEscPar = CurrentScenarioGridHeader(numIntensity, numMoment)

        'Obtiene los máximos y mínimos del grid paramétrico sísmico
        Dim A As Double

        If mvarModo = TipoAME.Parametrico Then

            For ix = 1 To HGEscPar.Nx
                For Iy = 1 To HGEscPar.Ny
                    A = GetIntensidadIJ(mvarCurrentScenario, numIntensity, numMoment, ix, Iy)
                    Zmin = Math.Min(A, Zmin)
                    Zmax = Math.Max(A, Zmax)
                Next
            Next
        Else
            'Tomas los máximos y mínimos del grid paramétrico
            Zmin = HGEscPar.Zlo
            Zmax = HGEscPar.Zhi
        End If

        'Si no hay grid lo construye
        If g.BM Is Nothing Then
            g.BM = New Drawing.Bitmap(g.EscalaPixels.Width, g.EscalaPixels.Height)
        End If

        'Recorre el grid calculando y coloreando los puntos
        'The key is convert pixels to global coordinates
        For pix = 0 To g.EscalaPixels.Width - 1
            For piy = 0 To g.EscalaPixels.Height - 1
                'Obtiene las coordenadas en el sistema global
                'Pasar de X pixel a X lógico
                Point.x = g.PixToLogX(pix)
                'Pasar de Y pixel a Y lógico
                Point.y = g.PixToLogY(piy)
                If HGEscPar.InsideGrid(Point) Then
                    Z = GetIntensidad(mvarCurrentScenario, numIntensity, numMoment, Point, Nothing)
                    color = SacaColor(Z, Zmax, Zmin)
                    g.BM.SetPixel(pix, piy, color)
                End If
            Next
        Next
    End Sub
#End Region

#Region "Métodos para escritura y lectura de datos del formato paramétrico"
    ''' <summary>
    ''' Layout per model: Int32 type, four Doubles, WAmaxBI, CoefUnidades, a length-prefixed name,
    ''' and the table only when TipoBuiltIn is 0. LeeModelos reads in this order.
    ''' </summary>
    Private Sub WriteModelos()
        'Formato
        '4 bytes    Numero de modelos de atenuación
        Dim BW As New BinaryWriter(mvarFs)
        Dim Numero As Integer, i As Integer, j As Integer

        'Número de modelos de atenuación
        Numero = UBound(mvarAtMod)
        BW.Write(Numero)

        'Para cada modelo de atenuación
        For i = 1 To Numero
            BW.Write(CInt(mvarAtMod(i).TipoBuiltIn))

            'Valores de parámetros
            For j = 0 To 3
                BW.Write(mvarAtMod(i).Parametros(j))
            Next j

            'Frecuencia Predominante y PGA
            BW.Write(mvarAtMod(i).WAmaxBI)
            BW.Write(mvarAtMod(i).CoefUnidades)

            ' BinaryWriter stores the string with a length prefix, which BinaryReader.ReadString
            ' in LeeModelos expects.
            BW.Write(Crisis.GeneralFunctions.Text.QuitaPath(mvarAtMod(i).NombreModelo))

            'Escribe la tabla de atenuación sólo para los modelos no
            'built in
            If mvarAtMod(i).TipoBuiltIn = 0 Then mvarAtMod(i).WriteTablaBinaria(BW)
        Next
    End Sub

    ''' <summary>
    ''' Never raises: exceptions become messages in the returned list, and mvarAtMod may be left
    ''' partly filled. An empty list means every model was read.
    ''' </summary>
    Private Function LeeModelos() As ArrayList
        'Lee los modelos de atenuación y los incluye en una colección. Si hay
        'errores sólo los coloca en la colección de errores
        Dim ErroresModelos As New ArrayList, Errores As ArrayList, _
        i As Integer, Str As String, j As Integer

        Try
            Dim FV(1) As Ordenadas
            'Crea una tabla de atenuación Dummy para superar el bug
            FV(1).Llena(1, 1000, 0.3, "nada")
            Dim Br As New BinaryReader(mvarFs)
            Dim NModelos As Integer

            'Lee el número de modelos de atenuación
            NModelos = Br.ReadInt32

            ReDim mvarAtMod(NModelos)

            'Lee cada modelo de atenuación
            For i = 1 To NModelos
                'Inicializa y coloca ceros en la tabla de atenuación
                mvarAtMod(i) = New ModeloAtenuacion
                mvarAtMod(i).Initialize(0, 0, 0)

                'Lee el tipo de modelo de atenuación
                mvarAtMod(i).TipoBuiltIn = Br.ReadInt32

                'Lee los parámetros del modelo de atenuación
                mvarAtMod(i).Parametros(0) = Br.ReadDouble
                mvarAtMod(i).Parametros(1) = Br.ReadDouble
                mvarAtMod(i).Parametros(2) = Br.ReadDouble
                mvarAtMod(i).Parametros(3) = Br.ReadDouble

                mvarAtMod(i).WAmaxBI = Br.ReadDouble
                mvarAtMod(i).CoefUnidades = Br.ReadDouble

                'Lee el nombre del modelo de atenuación
                Str = Br.ReadString()
                mvarAtMod(i).NombreModelo = Str

                Errores = mvarAtMod(i).LlenaTablaAtenuacionBinaria(Br, FV)
                If Errores.Count > 0 Then
                    For j = 0 To Errores.Count - 1
                        ErroresModelos.Add(Errores.Item(j))
                    Next
                End If
            Next
            Return ErroresModelos
        Catch ex As Exception
            ErroresModelos.Add(ex.Message)
            Return ErroresModelos
        End Try
    End Function

    ''' <summary>
    ''' No count is written; the reader takes the number of periods from NumIntensities.
    ''' </summary>
    Private Sub WritePeriodos()
        '8*N    Valores de los períodos

        Dim BW As New BinaryWriter(mvarFs)
        Dim j As Integer

        'Valores de los períodos
        For j = 1 To UBound(mvarPeriodo)
            BW.Write(mvarPeriodo(j))
        Next j
    End Sub

#End Region
    ''' <summary>
    ''' The only inconsistent case is a parametric set whose hazard is not an earthquake.
    ''' </summary>
    Private Function AMECoherente() As Boolean
        'Revisa que el formato sea el indicado para el tipo de amenaza
        'Hay incoherencia cuando
        ' el modo es paramétrico pero no es sísmico

        Select Case mvarModo
            Case TipoAME.Parametrico
                If mvarHazardType = TipoAmenaza.Sismo Then
                    AMECoherente = True
                Else
                    AMECoherente = False
                End If
            Case Else
                AMECoherente = True
        End Select
    End Function

End Class
