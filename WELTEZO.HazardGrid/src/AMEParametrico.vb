' Keeps a set of parametric hazard scenarios in one binary file, loads one scenario at a time, and
' turns them into hazard maps for given return periods. To write, call OpenWrite, which writes a
' header and the attenuation data, then AddScenario for each scenario, then Close, which rewrites
' the header with the final scenario count. To read, call OpenRead, which reads the header and
' attenuation data, records where each scenario starts in mvarPointers and loads scenario 1;
' ReadScenario then seeks to any other scenario. Atenua is shared by every scenario object built
' here, and mvarCurrentScenario tracks which scenario mvarEscPar holds. ComputeHazardMaps adds up
' exceedance rates over all scenarios at each grid point and interpolates one map per return
' period.
Option Explicit On

Imports System.IO
Imports System.Drawing
Imports WELTEZO.FileTypes

Public Class AMEParametrico
    Implements IAME

    ''' <summary>
    ''' Raised with the percentage of scenarios processed so far, in ComputeHazardMaps and
    ''' GetBoundsXYZ.
    ''' </summary>
    Public Event TerminoEscenarioAmenaza(ByVal porcentaje As Double) Implements IAMEEspecifico.TerminoEscenarioAmenaza

    ''' <summary>
    ''' Count of intensity measures, taken from the upper bound of the 1-based periods array, so
    ''' element 0 is not counted; it is stored in the file header.
    ''' </summary>
    Private mvarNumIntensities As Integer
    ''' <summary>
    ''' Raised by AddScenario and written to the file by Close through WriteHead; OpenRead restores
    ''' it from the header.
    ''' </summary>
    Private mvarNumScenarios As Integer
    ''' <summary>
    ''' Passed to every EscenarioParametrico created here, so models and periods must be filled
    ''' before a scenario object is built.
    ''' </summary>
    Private Atenua As New DatosExtraParametrico

    ''' <summary>
    ''' The scenario currently in memory; ReadScenario replaces it with a new object for each load.
    ''' </summary>
    Private mvarEscPar As EscenarioParametrico

    Private mvarFile As String

    Private mvarActive As Boolean

    ''' <summary>
    ''' The single stream for this file: read-only after OpenRead, write-only after OpenWrite.
    ''' </summary>
    Private mvarFs As FileStream

    ''' <summary>
    ''' 1-based index of the scenario in mvarEscPar; 0 means none is loaded, so the next request for
    ''' any valid scenario reads it from the file.
    ''' </summary>
    Private mvarCurrentScenario As Integer

    Private mvarMetaDatos As New WELTEZO.MetadatosCAPRA.MetaDatosCAPRA 'metadata for the AME

    ''' <summary>
    ''' Arrays are used from index 1, so a Periodos with upper bound 3 gives three intensities at
    ''' indices 1 to 3.
    ''' </summary>
    Public Sub New(ByVal newMetadatos As WELTEZO.MetadatosCAPRA.MetaDatosCAPRA, ByVal Atmod() As Crisis.Attenuation.Attenuation.ModeloAtenuacion, ByVal Periodos() As Double)
        mvarMetaDatos.IgualaCon(newMetadatos)
        mvarNumIntensities = UBound(Periodos)
        mvarCurrentScenario = 0

        Dim NumModAt As Integer
        Dim iPer, j As Integer

        NumModAt = UBound(Atmod)

        ReDim Atenua.mvarAtMod(NumModAt)

        ' After each iteration the slot holds Atmod(j); the freshly initialised model is replaced
        ' by it.
        For j = 1 To NumModAt 'we dimension the vector of modesl
            Atenua.mvarAtMod(j) = New Crisis.Attenuation.Attenuation.ModeloAtenuacion
            Atenua.mvarAtMod(j).Initialize(0, 0, 0)
            Atenua.mvarAtMod(j) = Atmod(j)
        Next j

        ReDim Atenua.mvarPeriodo(UBound(Periodos))

        For iPer = 1 To UBound(Periodos)
            Atenua.mvarPeriodo(iPer) = Periodos(iPer)
        Next iPer

        ' Created only after Atenua is filled, so the scenario object sees the final models and
        ' periods.
        mvarEscPar = New EscenarioParametrico(Atenua)

    End Sub

    ''' <summary>
    ''' Leaves Atenua empty; OpenRead later fills Atenua and rebuilds mvarEscPar.
    ''' </summary>
    Public Sub New()
        mvarEscPar = New EscenarioParametrico(Atenua)
    End Sub

    Public ReadOnly Property Periodos() As Double()
        Get
            Return Atenua.mvarPeriodo
        End Get
    End Property

    Public ReadOnly Property ModelosAtenuacion() As Crisis.Attenuation.Attenuation.ModeloAtenuacion()
        Get
            Return Atenua.mvarAtMod
        End Get
    End Property

    Public ReadOnly Property MyClassName() As String Implements IAME.MyClassName
        Get
            Return "WELTEZO.HazardGrid.AMEParametrico"
        End Get
    End Property

    Public ReadOnly Property CurrentScenario() As Object Implements IAME.CurrentScenario
        Get
            Return mvarEscPar
        End Get
    End Property

    ''' <summary>
    ''' Needs OpenWrite first so that mvarFs is open for writing; the scenario writes itself at the
    ''' current stream position, after the ones already added. Any exception inside, whatever its
    ''' cause, surfaces as InvalidCastException.
    ''' </summary>
    Public Sub AddScenario(ByVal Esc As EscenarioParametrico)
        'we will add a new scenario. This should be of EscenarioParametrico type. 
        Try

            Esc.Write(mvarFs)
            mvarNumScenarios += 1

            Dim mvarGH As New GridHeader
            ' Only the header of intensity 1, moment 1 is used; the min/max steps widen the
            ' metadata bounds so they cover every scenario added, starting from the bounds given
            ' to the constructor.
            mvarGH.IgualaGridHeaderCon(Esc.CurrentScenarioHeader(1, 1))

            mvarMetaDatos.WestBound = Math.Min(mvarMetaDatos.WestBound, mvarGH.Xlo)
            mvarMetaDatos.EastBound = Math.Max(mvarMetaDatos.EastBound, mvarGH.Xhi)
            mvarMetaDatos.NorthBound = Math.Max(mvarMetaDatos.NorthBound, mvarGH.Yhi)
            mvarMetaDatos.SouthBound = Math.Min(mvarMetaDatos.SouthBound, mvarGH.Ylo)
        Catch ex As Exception

            Throw New InvalidCastException("Trying to add a parametric scenario of the wrong type")

        End Try
    End Sub

    ''' <summary>
    ''' In write mode the header is rewritten in place at position 0 with the final counts and
    ''' bounds, which relies on it taking the same number of bytes as when OpenWrite wrote it.
    ''' </summary>
    Public Sub Close() Implements IAME.Close

        If (Not (mvarFs Is Nothing)) AndAlso mvarFs.CanWrite Then
            mvarFs.Position = 0

            Dim bw As New BinaryWriter(mvarFs)

            WriteHead(bw)
        End If
        If Not (mvarFs Is Nothing) Then mvarFs.Close()

        mvarFile = ""

        ' The scenario is closed and the pointers and counts are reset, so the instance can be
        ' opened again.
        mvarEscPar.Close()

        ReDim mvarPointers(-1)

        mvarNumScenarios = 0
        mvarNumIntensities = 0

    End Sub

    ''' <summary>
    ''' For each scenario whose grid overlaps the computation grid, each grid point gets a lognormal
    ''' intensity (median from moment 1, dispersion from moment 2 of NumIntensity). Its exceedance
    ''' probability at every intensity level, times the scenario frequency, is added into mImrs.
    ''' Each positive return period T then gets a map interpolated at rate 1/T. The result is
    ''' 1-based.
    ''' </summary>
    Public Function ComputeHazardMaps(ByVal ComputationGrid As Crisis.GeneralClasses.Clases.MallaCalculo, ByVal NumIntensity As Integer, ByVal ReturnPeriod() As Double, ByVal NumIntensityPoints As Integer, ByVal Zini As Double, ByVal Zfin As Double, ByVal SiteEffects() As WELTEZO.SiteEffects.MallaEfectosSitioSismo) As FileTypes.ModGRN() Implements IAME.ComputeHazardMaps 'calculates hazard maps

        Dim loga, vExcedencias(), mPosiciones() As Double
        Dim NumGrNew As Integer
        Dim point As Crisis.Geometry.PointType
        Dim ModAm As Boolean
        Dim Ident As Integer
        Dim mImrs(,,) As Double
        Dim Ordenada As Crisis.Attenuation.Attenuation.Ordenadas
        Dim GrBound As Crisis.Geometry.BoundingBox
        Dim VarAleat As WELTEZO.RandomFunctions.VariableAleatoria
        Dim Zmax As Double
        Dim indice As Integer
        Dim efSit As Boolean
        Dim NumPoint As Long
        Dim iLong, iLat, iCorr As Integer
        Dim FactAmpl As Double


        'sets the site effects flag
        'and initializes the amplification vars and the objects and grids

        'defines if the associated site effects are on or not

        If SiteEffects Is Nothing Then
            ' Site effects apply only when the array has an element at index 1 or above, because
            ' index 0 is never read.
            efSit = False
        ElseIf UBound(SiteEffects) <= 0 Then
            efSit = False
        Else
            efSit = True
        End If


        ReDim vExcedencias(NumIntensityPoints)
        ReDim mPosiciones(NumIntensityPoints)

        Ordenada = New Crisis.Attenuation.Attenuation.Ordenadas

        ' Accumulated annual exceedance rate per (longitude, latitude, intensity level), 1-based
        ' and starting at zero.
        ReDim mImrs(ComputationGrid.Nlo, ComputationGrid.Nla, NumIntensityPoints)
        Array.Clear(mImrs, 0, mImrs.Length)

        NumGrNew = UBound(ReturnPeriod)

        ' With no return period at index 1 or above there is nothing to build.
        If NumGrNew <= 0 Then Return Nothing

        GrBound = New Crisis.Geometry.BoundingBox(ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf)

        ' One decade above Zfin after rounding its log: Zfin = 500 gives log10 2.7, rounded to 3,
        ' so Zmax = 10^4. Zini = 0 gives Zmax/10000; otherwise one decade below, so Zini = 0.03
        ' gives log10 -1.52, rounded to -2, so Zini = 10^-3.
        Zmax = 10 ^ (CInt(Math.Round(Math.Log10(Zfin))) + 1)

        If Zini = 0 Then
            Zini = Zmax / 10000
        Else
            Zini = 10 ^ (CInt(Math.Round(Math.Log10(Zini))) - 1)
        End If

        Call Ordenada.Llena(Zini, Zmax, 1, "Nothing")
        ' Called on the type, so it sets a shared count of intensity levels for every Ordenadas
        ' user.
        Call Crisis.Attenuation.Attenuation.Ordenadas.SetNA(NumIntensityPoints)

        point = New Crisis.Geometry.PointType
        VarAleat = New WELTEZO.RandomFunctions.VariableAleatoria
        VarAleat.Tipo = RandomVariableType

        For Ident = 1 To NumScenarios

            Call ReadScenario(Ident) 'We read the parametric scenario

            ' A scenario contributes only if the header of NumIntensity overlaps the grid and the
            ' Zhi of intensity 1 exceeds 20.
            ModAm = GrBound.Intersects(Me.CurrentScenarioGridHeader(NumIntensity, 1).ToBoundingBox) And Me.CurrentScenarioGridHeader(1, 1).Zhi > 20

            If ModAm Then
                NumPoint = 0
                For iLong = 1 To ComputationGrid.Nlo

                    For iLat = 1 To ComputationGrid.Nla

                        point = ComputationGrid.LongLat(iLong, iLat)
                        ' Points outside the scenario grid return NaN, and NaN > 0 is False, so
                        ' they add nothing.
                        VarAleat.Central = Me.GetIntensidad(Ident, NumIntensity, 1, point)

                        If VarAleat.Central > 0 Then

                            VarAleat.Dispersion = Me.GetIntensidad(Ident, NumIntensity, 2, point)

                            If Me.HazardType = TipoAmenaza.Sismo And efSit Then

                                FactAmpl = 1

                                ' The first site-effects grid that contains the point decides the
                                ' factor. The factor depends on the median of intensity 1 and on
                                ' the period of NumIntensity. Only the median is scaled, never the
                                ' dispersion. HazardType always returns Sismo, so only efSit
                                ' matters here.
                                For iCorr = 1 To UBound(SiteEffects)

                                    If SiteEffects(iCorr).ContainsSite(point) Then

                                        Dim VarAleat2 As New WELTEZO.RandomFunctions.VariableAleatoria 'aleatory variable
                                        VarAleat2.Central = Me.GetIntensidad(Ident, 1, 1, point)
                                        FactAmpl = SiteEffects(iCorr).GetAmplification(point, 1, VarAleat2.Central, Periodos(NumIntensity))
                                        VarAleat.Central = VarAleat.Central * FactAmpl

                                        Exit For

                                    End If

                                Next

                            End If

                            For indice = 1 To NumIntensityPoints


                                loga = Ordenada.IntensityLevel(indice)
                                ' With frequency 0.01 and an exceedance probability of 0.3, this
                                ' adds 0.003 to the rate at this level.
                                mImrs(iLong, iLat, indice) = mImrs(iLong, iLat, indice) + VarAleat.ProbEx(loga) * Me.mvarEscPar.Frequency

                            Next indice
                        End If

                    Next
                Next

            End If

            ' Floating division: scenario 3 of 4 reports 75.
            RaiseEvent TerminoEscenarioAmenaza((Ident / NumScenarios) * 100)

        Next

        Dim indice1 As Integer
        Dim HazInterp As Double
        Dim returnedModulo() As ModGRN
        Dim iNlo, jNla, ilog As Integer

        'building grids of return periods up
        'values are passed to logs
        ReDim returnedModulo(NumGrNew)

        For indice = 1 To NumGrNew

            ' A non-positive return period leaves Nothing in that slot of the result.
            If ReturnPeriod(indice) > 0 Then
                returnedModulo(indice) = New ModGRN(Enumeraciones.TipoVariable.TipoSingle, ComputationGrid.Nlo, ComputationGrid.Nla, ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf, 0.0#, 0.0#)
                ' Zini and Zmax are reused here as the running minimum and maximum of this map,
                ' which are written into its header.
                Zini = 1.0E+20
                ' Starting extremes that the first grid value replaces.
                Zmax = -1.0E+20
                For iNlo = 1 To ComputationGrid.Nlo
                    For jNla = 1 To ComputationGrid.Nla
                        'we build the function of the probabilities
                        'alculated in each grid point
                        For ilog = 1 To NumIntensityPoints
                            vExcedencias(ilog) = mImrs(iNlo, jNla, ilog)
                            ' Positions are natural logs of the intensity levels; they are the
                            ' same for every point.
                            mPosiciones(ilog) = Math.Log(Ordenada.IntensityLevel(ilog))  'logs
                        Next
                        'we interpolate and get the value
                        HazInterp = Crisis.GeneralFunctions.Interpolation.AInterpola(mPosiciones, vExcedencias, NumIntensityPoints, 1.0# / ReturnPeriod(indice), indice1)

                        returnedModulo(indice).SetZValue(iNlo, jNla, HazInterp)

                        Zini = Math.Min(Zini, HazInterp)
                        Zmax = Math.Max(Zmax, HazInterp)
                    Next
                Next

                ' The map header takes the extremes found over its own cells.
                returnedModulo(indice).SetZlo(Zini)
                returnedModulo(indice).SetZhi(Zmax)
            Else
                returnedModulo(indice) = Nothing

            End If


        Next

        Return returnedModulo


    End Function

    ''' <summary>
    ''' Reads the header of the loaded scenario only; load another one first with ReadScenario.
    ''' </summary>
    Public ReadOnly Property CurrentScenarioGridHeader(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As FileTypes.GridHeader Implements IAME.CurrentScenarioGridHeader
        Get
            Return Me.mvarEscPar.CurrentScenarioHeader(NumIntensity, NumMoment)
        End Get
    End Property

    Public Sub DrawBitMap(ByRef grafWELTEZO As Crisis.Graph2.GraficaWELTEZO, ByVal numEscenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As Crisis.Graph2.ColorStructure) Implements IAME.DrawBitMap
        ' ReadScenario ignores numbers out of range, so such a number draws whatever scenario is
        ' already loaded.
        If numEscenario <> Me.mvarCurrentScenario Then
            Me.ReadScenario(numEscenario)
        End If
        Me.mvarEscPar.DrawBitMap(grafWELTEZO, numIntensity, numMoment, ce)
    End Sub

    Public Function DrawPureBitMap(ByVal width As Integer, ByVal height As Integer, ByVal zoom As Crisis.Geometry.BoundingBox, ByVal numEscenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As Crisis.Graph2.ColorStructure) As System.Drawing.Bitmap Implements IAME.DrawPureBitMap
        If numEscenario <> Me.mvarCurrentScenario Then
            Me.ReadScenario(numEscenario)
        End If
        ' Draws on a fresh white canvas with an 8-point sans-serif font and returns only its
        ' bitmap.
        Dim GraficaTemp As New Crisis.Graph2.GraficaWELTEZO(zoom, width, height, Color.White, New Font(FontFamily.GenericSansSerif, 8, FontStyle.Regular, GraphicsUnit.Point))
        Me.mvarEscPar.DrawBitMap(GraficaTemp, numIntensity, numMoment, ce)
        Return GraficaTemp.BM
    End Function

    ''' <summary>
    ''' Loads every scenario in turn to take the union of their headers; Nx and Ny are maximised
    ''' separately. It then reloads the scenario that was current, but if none was (index 0) the
    ''' last scenario stays loaded.
    ''' </summary>
    Public Function GetBoundsXYZ(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader Implements IAME.GetBoundsXYZ 'not tested, complex related

        Dim GrRet As GridHeader
        Dim mvarGH As New GridHeader
        Dim nEsc As Integer
        Dim nX0 As Short
        Dim nY0 As Short

        Dim cScenario As Integer = mvarCurrentScenario

        Dim mXlo, mXhi, mYlo, mYhi, mZlo, mZhi As Double
        mXlo = 1.0E+20
        mXhi = -1.0E+20
        mYlo = 1.0E+20
        mYhi = -1.0E+20
        mZlo = 1.0E+20
        mZhi = -1.0E+20

        nY0 = 0
        nX0 = 0

        'computes the bounding grid for XYZ. Iterates along scenarios, by reading attributes but leaving the current scenario NumScenario unchanged, and their associated GH's
        For nEsc = 1 To NumScenarios
            Call ReadScenario(nEsc)
            mvarGH = CurrentScenarioGridHeader(NumIntensity, NumMoment)

            mXlo = Math.Min(mXlo, mvarGH.Xlo)
            mYlo = Math.Min(mYlo, mvarGH.Ylo)

            mXhi = Math.Max(mXhi, mvarGH.Xhi)
            mYhi = Math.Max(mYhi, mvarGH.Yhi)

            mZlo = Math.Min(mZlo, mvarGH.Zlo)
            mZhi = Math.Max(mZhi, mvarGH.Zhi)

            nX0 = Math.Max(nX0, mvarGH.Nx)
            nY0 = Math.Max(nY0, mvarGH.Ny)

            RaiseEvent TerminoEscenarioAmenaza((nEsc / NumScenarios) * 100)

        Next

        ReadScenario(cScenario)

        GrRet = New GridHeader
        GrRet.FillGridHeader(nX0, nY0, mXlo, mXhi, mYlo, mYhi, mZlo, mZhi)

        Return GrRet

    End Function

    ''' <summary>
    ''' Built from the metadata bounds that AddScenario widens and ReadHead restores.
    ''' </summary>
    Public ReadOnly Property BoundsXY() As Crisis.Geometry.BoundingBox Implements IAME.BoundsXY
        Get
            Return New Crisis.Geometry.BoundingBox(mvarMetaDatos.WestBound, mvarMetaDatos.EastBound, mvarMetaDatos.SouthBound, mvarMetaDatos.NorthBound)
        End Get
    End Property


    ''' <summary>
    ''' Out-of-range scenario, intensity or moment gives -10000; a point outside the scenario grid
    ''' gives NaN. Asking for another scenario loads it, changing the current scenario.
    ''' </summary>
    Public Function GetIntensidad(ByVal NumScenario As Integer, ByVal NumInt As Integer, ByVal NumMoment As Integer, ByVal Posicion As Crisis.Geometry.PointType, Optional ByVal Argumentos() As Double = Nothing) As Double Implements IAME.GetIntensidad

        If (NumScenario <= 0) Or (NumScenario > Me.NumScenarios) Then Return -10000.0#
        If (NumInt <= 0) Or (NumInt > Me.NumIntensities) Then Return -10000.0#
        If (NumMoment <= 0) Or (NumMoment > Me.NumMoments) Then Return -10000.0#

        If NumScenario <> mvarCurrentScenario Then
            Call ReadScenario(NumScenario)
        End If

        If Not Me.CurrentScenarioGridHeader(NumInt, NumMoment).InsideGrid(Posicion) Then
            Return Double.NaN
        Else

            Return mvarEscPar.GetIntensity(Posicion, NumInt, NumMoment)

        End If

    End Function

    ''' <summary>
    ''' Grid is resized 1-based to the header's Nx by Ny, and each cell is filled from the intensity
    ''' at that cell's coordinates.
    ''' </summary>
    Public Sub GetIntensityGrid(ByRef Grid(,) As Double, ByVal numScenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer) Implements IAME.GetIntensityGrid 'gets a complete intensity grid

        If numScenario <> mvarCurrentScenario Then Me.ReadScenario(numScenario)

        Dim mvarGH As GridHeader = Me.CurrentScenarioGridHeader(numIntensity, numMoment)

        ReDim Grid(mvarGH.Nx, mvarGH.Ny)
        Dim x, y As Integer
        Dim point As Crisis.Geometry.PointType

        For x = 1 To mvarGH.Nx

            For y = 1 To mvarGH.Ny

                point = mvarGH.GetCoordinates(x, y)
                Grid(x, y) = Me.GetIntensidad(numScenario, numIntensity, numMoment, point)

            Next
        Next

    End Sub

    ''' <summary>
    ''' Reads a grid header and then an Int32 from the current stream position, leaving the stream
    ''' after them.
    ''' </summary>
    Private Function GetLengthNextScenario() As Long

        Dim br As New BinaryReader(Me.mvarFs)
        Dim mHead As New GridHeader

        mHead.ReadGridHeader(br, True)

        GetLengthNextScenario = br.ReadInt32

    End Function

    ''' <summary>
    ''' Layout: class name as a length-prefixed string, metadata, intensity count, scenario count.
    ''' ReadHead must read the same fields in the same order.
    ''' </summary>
    Public Sub WriteHead(ByVal bw As BinaryWriter)

        bw.Write(Me.MyClassName)
        mvarMetaDatos.escribirBinario(bw)
        bw.Write(mvarNumIntensities)
        bw.Write(mvarNumScenarios)

    End Sub

    Public Sub ReadHead(ByVal br As BinaryReader)

        Dim Clase As String = br.ReadString
        ' Rejects files whose header names a different class.
        If Clase <> Me.MyClassName Then
            Throw New System.InvalidCastException("Trying to read an AME of the wrong type: " & Clase)
        End If

        mvarMetaDatos.leerBinario(br)
        mvarNumIntensities = br.ReadInt32
        mvarNumScenarios = br.ReadInt32
    End Sub

    ''' <summary>
    ''' Returns False when the file is missing; if the header cannot be read, the stream is closed
    ''' and the exception passed on.
    ''' </summary>
    Public Function OpenRead(ByVal Archivo As String) As Boolean Implements IAME.OpenRead

        Dim PCad As Integer

        If Not File.Exists(Archivo) Then Return False

        mvarFile = Archivo

        If Not (mvarFs Is Nothing) Then mvarFs.Close()
        mvarFs = New FileStream(Archivo, FileMode.Open, FileAccess.Read)

        Dim br As New BinaryReader(mvarFs)

        Try
            ReadHead(br)
        Catch
            mvarFs.Close()
            Throw
        End Try

        'We initialize the Attenuation and Modification objects

        For PCad = 1 To Crisis.Attenuation.Attenuation.ModeloAtenuacion.NUM_MODBI
            Call Crisis.Attenuation.Attenuation.ModeloAtenuacion.MODBI(PCad).Initialize(PCad)
        Next PCad

        ' Needs the intensity count from ReadHead, so it must come after it.
        Me.Atenua.Read(br, mvarNumIntensities)
        mvarEscPar = New EscenarioParametrico(Atenua)
        ' The new scenario is empty, so no scenario is loaded until ReadScenario(1) below.
        mvarCurrentScenario = 0


        ' Each pointer is a byte offset plus one, and the extra slot holds the end of the last
        ' scenario. If the stream stands at 1200 here, pointer 1 is 1201; a first scenario of 5000
        ' bytes makes pointer 2 6201, so scenario 2 starts at byte 6200.
        ReDim mvarPointers(mvarNumScenarios + 1)
        mvarPointers(1) = mvarFs.Position + 1

        Dim Salto As Long

        For PCad = 1 To mvarNumScenarios
            mvarFs.Position = mvarPointers(PCad) - 1
            Salto = mvarEscPar.GetLengthNextScenario(mvarFs)
            mvarPointers(PCad + 1) = mvarPointers(PCad) + Salto
        Next PCad

        ' With zero scenarios the range check in ReadScenario leaves none loaded.
        Call ReadScenario(1)

        OpenRead = True

    End Function

    ''' <summary>
    ''' Creates or truncates the file. The header holds the counts as they are now; Close rewrites
    ''' it later. Must come before AddScenario.
    ''' </summary>
    Public Sub OpenWrite(ByVal Archivo As String) Implements IAME.OpenWrite

        mvarFile = Archivo
        Me.mvarCurrentScenario = 0

        Me.mvarFs = New FileStream(Archivo, FileMode.Create, FileAccess.Write)

        Dim bw As New BinaryWriter(mvarFs)

        Me.WriteHead(bw)
        Me.Atenua.Write(bw)
    End Sub


    ''' <summary>
    ''' Does nothing for the current scenario or a number out of range; otherwise builds a new
    ''' scenario object and reads it from its recorded offset.
    ''' </summary>
    Public Sub ReadScenario(ByVal NumScenario As Integer) Implements IAME.ReadScenario

        If NumScenario = mvarCurrentScenario Then Exit Sub
        If (NumScenario <= 0) Or (NumScenario > NumScenarios) Then Exit Sub

        mvarEscPar = New EscenarioParametrico(Atenua) 'resets de SceneHazData
        mvarFs.Position = mvarPointers(NumScenario) - 1  'setting file's pointer (mvarFs.Position = 0)

        Call mvarEscPar.Read(mvarFs, NumIntensities)

        mvarCurrentScenario = NumScenario

    End Sub

#Region "Interface properties and methods "

    ''' <summary>
    ''' Start offsets of the scenarios plus one, filled by OpenRead; only valid while a file is open
    ''' for reading.
    ''' </summary>
    Private mvarPointers() As Long

    Public Property Active() As Boolean Implements IAME.Active
        Get
            Return mvarActive
        End Get
        Set(ByVal Value As Boolean)
            mvarActive = Value
        End Set
    End Property

    Public ReadOnly Property CurrentScenarioNumber() As Integer Implements IAME.CurrentScenarioNumber
        Get
            Return mvarCurrentScenario
        End Get
    End Property

    Public ReadOnly Property currentScenarioFrequency() As Double Implements IAME.currentScenarioFrequency
        Get
            Return mvarEscPar.Frequency
        End Get
    End Property

    Public ReadOnly Property currentScenarioName() As String Implements IAME.currentScenarioName
        Get
            Return mvarEscPar.Name
        End Get
    End Property

    Public Sub DisplayMetadata(Optional ByVal allowEdit As Boolean = False) Implements IAME.DisplayMetadata
        Call mvarMetaDatos.Display(allowEdit)
    End Sub

    Public ReadOnly Property FileName() As String Implements IAME.FileName
        Get
            Return mvarFile
        End Get
    End Property

    ''' <summary>
    ''' Reads the scenario's leading name string and the Double after it straight from the file,
    ''' moving the stream position without changing the loaded scenario.
    ''' </summary>
    Public ReadOnly Property Frequency(ByVal index As Integer) As Double Implements IAME.Frequency
        Get
            If index > 0 And index <= mvarNumScenarios Then
                mvarFs.Position = mvarPointers(index) - 1
                Dim br As New BinaryReader(mvarFs)
                Dim Nombre As String = br.ReadString
                Return br.ReadDouble
            Else
                Throw New IndexOutOfRangeException("An attempt has been made to retrieve an unexistent scenario name, number " & index)
            End If
        End Get
    End Property

    Public ReadOnly Property HazardType() As TipoAmenaza Implements IAME.HazardType
        Get
            Return TipoAmenaza.Sismo
        End Get
    End Property

    Public ReadOnly Property Metadata() As MetadatosCAPRA.MetaDatosCAPRA Implements IAME.Metadata
        Get
            Return mvarMetaDatos
        End Get
    End Property


    Public ReadOnly Property NumIntensities() As Integer Implements IAME.NumIntensities
        Get
            Return mvarNumIntensities
        End Get
    End Property

    ''' <summary>
    ''' Moment 1 is the median and moment 2 the dispersion, as ComputeHazardMaps uses them.
    ''' </summary>
    Public ReadOnly Property NumMoments() As Integer Implements IAME.NumMoments
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property NumScenarios() As Integer Implements IAME.NumScenarios
        Get
            Return mvarNumScenarios
        End Get
    End Property

    Public ReadOnly Property RandomVariableType() As RandomFunctions.TipoDistribucion Implements IAME.RandomVariableType
        Get
            Return WELTEZO.RandomFunctions.TipoDistribucion.LOGNORMAL
        End Get
    End Property


    ''' <summary>
    ''' Reads the string at the start of the scenario's record without loading the scenario.
    ''' </summary>
    Public ReadOnly Property ScenarioName(ByVal index As Integer) As String Implements IAME.ScenarioName
        Get
            If index > 0 And index <= mvarNumScenarios Then
                mvarFs.Position = mvarPointers(index) - 1
                Dim br As New BinaryReader(mvarFs)
                Return br.ReadString
            Else
                Throw New IndexOutOfRangeException("An attempt has been made to retrieve an unexistent scenario name, number " & index)
            End If

        End Get
    End Property
#End Region

End Class
