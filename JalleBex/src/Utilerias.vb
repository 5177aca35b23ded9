' Provides grid and hurricane-track utilities. It allocates zeroed 2-D arrays sized from a
' GridHeader, copies Single and Double arrays into ModGRN grids and an EscenarioNormal, and builds
' per-node height and deviation grids above ground from the nearest of a set of points. Ciclon
' loads tracks from a paired .Enc/.Med binary file set, interpolates advisories to hourly steps,
' perturbs tracks at random, pads a bounding box and writes advisories as text. Grid and advisory
' loops run from index 1, so element 0 of every array is allocated but never filled here.
Imports WELTEZO.FileTypes
Imports WELTEZO.FileTypes.Enumeraciones
Imports Microsoft.VisualBasic.ControlChars
Imports Crisis.Geometry
Imports WELTEZO.HazardGrid
Imports System.Runtime.InteropServices

Friend Module modArreglos

    ''' <summary>
    ''' Allocates a fresh array for the header's extent and zeroes cells 1..Nx by 1..Ny. The Short,
    ''' Single and Double versions below do the same for their types.
    ''' </summary>
    Public Sub iniciaArregloByte(ByVal Cabeza As GridHeader, ByRef arreglo(,) As Byte)
        Dim i, j As Integer

        ' Upper bounds Nx and Ny give indices 0..Nx and 0..Ny. ReDim without Preserve replaces the
        ' caller's array, so earlier contents are lost.
        ReDim arreglo(Cabeza.Nx, Cabeza.Ny)
        For j = 1 To Cabeza.Ny
            For i = 1 To Cabeza.Nx
                arreglo(i, j) = 0
            Next
        Next
    End Sub
    Public Sub iniciaArregloShort(ByVal Cabeza As GridHeader, ByRef arreglo(,) As Short)
        Dim i, j As Integer

        ReDim arreglo(Cabeza.Nx, Cabeza.Ny)
        For j = 1 To Cabeza.Ny
            For i = 1 To Cabeza.Nx
                arreglo(i, j) = 0
            Next
        Next
    End Sub

    Public Sub iniciaArregloSingle(ByVal Cabeza As GridHeader, ByRef arreglo(,) As Single)
        Dim i, j As Integer

        ReDim arreglo(Cabeza.Nx, Cabeza.Ny)
        For j = 1 To Cabeza.Ny
            For i = 1 To Cabeza.Nx
                arreglo(i, j) = 0
            Next
        Next
    End Sub
    Public Sub iniciaArregloDouble(ByVal Cabeza As GridHeader, ByRef arreglo(,) As Double)
        Dim i, j As Integer

        ReDim arreglo(Cabeza.Nx, Cabeza.Ny)
        For j = 1 To Cabeza.Ny
            For i = 1 To Cabeza.Nx
                arreglo(i, j) = 0
            Next
        Next
    End Sub

    ''' <summary>
    ''' Copies cells 1..Nx by 1..Ny into a new Single ModGRN that takes its extent and z range from
    ''' the header. The array must have at least those bounds.
    ''' </summary>
    Public Function DeMallaAGRN(ByVal malla(,) As Single, ByVal cabeza As GridHeader) As ModGRN

        Dim i, j As Integer
        Dim ModGrid As New ModGRN(TipoVariable.TipoSingle, cabeza.Nx, cabeza.Ny, cabeza.Xlo, cabeza.Xhi, cabeza.Ylo, cabeza.Yhi, cabeza.Zlo, cabeza.Zhi)

        For j = 1 To cabeza.Ny
            For i = 1 To cabeza.Nx
                ModGrid.SetZValue(i, j, malla(i, j))
            Next
        Next

        Return ModGrid
    End Function

    ''' <summary>
    ''' Builds a scenario whose grid slot (1,1) holds Media and slot (1,2) holds Sigma. Both grids
    ''' share the header's x/y extent, and their z arguments are fixed values rather than the
    ''' header's.
    ''' </summary>
    Public Function DeMallasAEscenarioNormal(Media(,) As Double, Sigma(,) As Double, cabeza As GridHeader, nombre As String, frecuencia As Double) As EscenarioNormal
        Dim k As New EscenarioNormal(1, 2, frecuencia, nombre)

        k.mvarGrids(1, 1) = New ModGRN(TipoVariable.TipoSingle, cabeza.Nx, cabeza.Ny, cabeza.Xlo, cabeza.Xhi, cabeza.Ylo, cabeza.Yhi, 1.0E+20, -1.0E+20)
        k.mvarGrids(1, 2) = New ModGRN(TipoVariable.TipoSingle, cabeza.Nx, cabeza.Ny, cabeza.Xlo, cabeza.Xhi, cabeza.Ylo, cabeza.Yhi, 1.0E+20, -1.0E+20)

        ' Here i walks rows and j walks columns, the reverse of the other loops. The calls still
        ' pass (column, row), matching DeMallaAGRN.
        For i As Integer = 1 To cabeza.Ny
            For j As Integer = 1 To cabeza.Nx
                k.mvarGrids(1, 1).SetZValue(j, i, Media(j, i))
                k.mvarGrids(1, 2).SetZValue(j, i, Sigma(j, i))
            Next
        Next

        Return k
    End Function

End Module


Friend Module modElevMarea

    ''' <summary>
    ''' For each node flagged in MallaPuntosCalc whose altitude is below 15, it finds the nearest
    ''' point in amaxSuma and stores that point's z minus the altitude in MallaE. The same index
    ''' into amaxDesv feeds MallaD, so both arrays must be parallel. Emax, Emin, DesvMax and DesvMin
    ''' are not reset, so the caller's values are the starting extremes.
    ''' </summary>
    Public Sub elevacionesMarea(ByVal MallaPuntosCalc(,) As Boolean, ByVal cabeza As GridHeader, ByRef MallaE(,) As Single, ByRef MallaD(,) As Single, ByVal Topo As ModGRN, ByVal Topography As ModTopo, ByVal amaxSuma() As PointType, ByVal amaxDesv() As PointType, ByRef Emax As Single, ByRef Emin As Single, ByRef DesvMax As Single, ByRef DesvMin As Single)
        Dim cabezaAux As GridHeader

        Dim dist, MinDist As Double
        Dim MaxAlt As Short
        Dim elevaciones, desviaciones As Single
        Dim k, h, r As Integer

        Dim uNodo As New PointType
        Dim uCoord As New PointType
        cabezaAux = New GridHeader
        cabezaAux.IgualaGridHeaderCon(cabeza)

        ' Freshly allocated cells are 0, so unflagged nodes stay 0 and still feed the extremes
        ' below.
        ReDim MallaE(cabeza.Nx, cabeza.Ny)
        ReDim MallaD(cabeza.Nx, cabeza.Ny)

        For j As Integer = 1 To cabeza.Ny
            For i As Integer = 1 To cabeza.Nx
                If MallaPuntosCalc(i, j) Then
                    uNodo = New PointType(i, j, 0)
                    uCoord = cabezaAux.GetCoordinates(uNodo.x, uNodo.y)

                    MaxAlt = Topography.SacaAltitud(uCoord, TipoInterpolacion.Closest)
                    If MaxAlt < 15 Then


                        '... Distancia punto por punto
                        k = UBound(amaxSuma)
                        ' Starts above any real distance, so the first point examined becomes the
                        ' nearest.
                        MinDist = 1.0E+50
                        r = 0
                        ' Points are scanned from index 1 to UBound, so element 0 is never a
                        ' candidate. If none is scanned, r stays 0.
                        For h = 1 To k
                            dist = Math.Sqrt((uCoord.x - amaxSuma(h).x) ^ 2 + (uCoord.y - amaxSuma(h).y) ^ 2)
                            If dist < MinDist Then
                                MinDist = dist
                                r = h
                            End If
                        Next

                        ' A match must lie within 0.1 coordinate units and have positive z, or the
                        ' node is set to 0. Or does not short-circuit, so amaxSuma(r) is read even
                        ' when r is still 0.
                        If (MinDist > 0.1) Or (amaxSuma(r).z <= 0) Then  ' Punto perdido
                            MallaE(i, j) = 0
                            MallaD(i, j) = 0
                        Else  'Punto ubicado dentro del Fine Grid
                            ' Example: altitude 3, nearest z 5.2 and deviation z 2.5 give E = 2.2
                            ' and D = -0.5, which is clipped to 0.
                            elevaciones = amaxSuma(r).z - MaxAlt
                            desviaciones = amaxDesv(r).z - MaxAlt
                            If elevaciones < 0 Then elevaciones = 0
                            If desviaciones < 0 Then desviaciones = 0
                            MallaE(i, j) = elevaciones
                            MallaD(i, j) = desviaciones
                        End If
                    Else
                        MallaE(i, j) = 0
                        MallaD(i, j) = 0
                    End If
                End If
                If MallaE(i, j) > Emax Then Emax = MallaE(i, j)
                If MallaE(i, j) < Emin Then Emin = MallaE(i, j)
                If MallaD(i, j) > DesvMax Then DesvMax = MallaD(i, j)
                If MallaD(i, j) < DesvMin Then DesvMin = MallaD(i, j)
            Next
        Next
    End Sub
End Module


#Region "########### Estructura Ciclon #############"
''' <summary>
''' Holds one hurricane: its header and its advisories in Aviso(1)..Aviso(NumMed).
''' </summary>
Public Structure Ciclon
    Dim Cabeza As CabezaCiclon
    Dim Aviso() As DATOS_AVISO
    ''' <summary>
    ''' Header record at the start of both the .Enc and .Med files: two fixed strings of 10 and 25
    ''' characters and a record count.
    ''' </summary>
    Private Structure Tipo_Encabezado_Archivo
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=10), VBFixedString(10)> Dim ClvFormato As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=25), VBFixedString(25)> Dim Descripcion As String
        Dim Numero_Datos As Integer
    End Structure
    ''' <summary>
    ''' Takes the min and max latitude and longitude over advisories 1..NumMed, each widened by 3.
    ''' Seeding from Aviso(1) unpadded is harmless because the loop pads Aviso(1) too. For example,
    ''' latitudes 15 and 20 give 12..23. The box is built as (lon min, lon max, lat min, lat max).
    ''' </summary>
    Public Function Limites() As BoundingBox
        Dim VLat1, VLat2, VLon1, VLon2 As Double

        VLat1 = Aviso(1).Latitud
        VLat2 = Aviso(1).Latitud
        VLon1 = Aviso(1).Longitud
        VLon2 = Aviso(1).Longitud

        For i = 1 To Cabeza.NumMed
            If Aviso(i).Latitud + 3 > VLat2 Then VLat2 = Aviso(i).Latitud + 3
            If Aviso(i).Latitud - 3 < VLat1 Then VLat1 = Aviso(i).Latitud - 3
            If Aviso(i).Longitud + 3 > VLon2 Then VLon2 = Aviso(i).Longitud + 3
            If Aviso(i).Longitud - 3 < VLon1 Then VLon1 = Aviso(i).Longitud - 3
        Next

        Return New BoundingBox(VLon1, VLon2, VLat1, VLat2)
    End Function

    ''' <summary>
    ''' Gives indices 0..N-1. Callers pass NumMed + 1 so that advisories 1..NumMed fit.
    ''' </summary>
    Public Sub Initialize(ByVal N As Integer)
        ReDim Aviso(N - 1)
    End Sub
    ''' <summary>
    ''' Linearly interpolates longitude, latitude, speed and pressure between each pair of
    ''' consecutive advisories at one-hour steps. Each point's Fecha is the earlier advisory's date
    ''' and time plus j hours, and Hora is left unset.
    ''' </summary>
    Public Function NormalizaDuracion1Hora() As ArrayList
        Dim avisosNormalizados As New ArrayList
        Dim Long0, VelMax0, Lat0, Pres0 As Double
        Dim Dura0 As Integer
        Dim Fecha1, Fecha2 As Date
        Dim Duracion As Long

        For m = 1 To Cabeza.NumMed - 1
            Fecha1 = Aviso(m).Fecha + Aviso(m).Hora.TimeOfDay
            Fecha2 = Aviso(m + 1).Fecha + Aviso(m + 1).Hora.TimeOfDay
            Duracion = DateDiff(DateInterval.Hour, Fecha1, Fecha2)
            ' An hour difference of zero or less becomes 1, so that pair yields only the earlier
            ' advisory.
            Dura0 = Math.Max(CInt(Fix(Duracion)), 1)
            Long0 = (Aviso(m + 1).Longitud - Aviso(m).Longitud) / Dura0
            Lat0 = (Aviso(m + 1).Latitud - Aviso(m).Latitud) / Dura0
            VelMax0 = (Aviso(m + 1).Velocidad - Aviso(m).Velocidad) / Dura0
            Pres0 = (Aviso(m + 1).Presion - Aviso(m).Presion) / Dura0
            ' Steps run 0..Dura0-1, so the later advisory is not emitted twice. Example: 6 hours
            ' from longitude -90 to -87 gives -90, -89.5, …, -87.5.
            For j = 0 To Dura0 - 1
                Dim x As New DATOS_AVISO
                x.Longitud = Aviso(m).Longitud + Long0 * j
                x.Latitud = Aviso(m).Latitud + Lat0 * j
                x.Velocidad = Aviso(m).Velocidad + VelMax0 * j
                ' Interpolated pressures are capped at 1013.
                x.Presion = Math.Min(Aviso(m).Presion + Pres0 * j, 1013)
                x.Fecha = DateAdd(DateInterval.Hour, j, Fecha1)
                avisosNormalizados.Add(x)
            Next
        Next
        ' The last advisory is appended with no pressure cap, its Fecha carrying the time of day
        ' of its Hora like the hourly points. The returned list is 0-based, unlike Aviso.
        Dim ultimo As DATOS_AVISO = Aviso(Cabeza.NumMed)
        ultimo.Fecha = ultimo.Fecha + ultimo.Hora.TimeOfDay
        avisosNormalizados.Add(ultimo)
        Return avisosNormalizados
    End Function
    ''' <summary>
    ''' Reads the .Enc header for the hurricane count, then that many CabezaCiclon records one after
    ''' another. Each record's NumMed advisories are read from the .Med starting at its ByteInicio.
    ''' The returned array runs 0..Numero_Datos, with element 0 left default.
    ''' </summary>
    Public Shared Function CargaHuracanes(ByVal ArchivoHuracanes As String) As Ciclon()
        Dim Enc_Archivo As New Tipo_Encabezado_Archivo
        Dim EncHuracan As New Tipo_Encabezado_Archivo
        Dim ArchEncHuracanes, ArchMedHuracanes, i, j, Pos As Integer

        Dim Cabeza As New CabezaCiclon
        Dim Datos As New DATOS_AVISO


        ArchEncHuracanes = FreeFile()
        FileOpen(ArchEncHuracanes, ArchivoHuracanes & ".Enc", OpenMode.Binary)
        Try
            FileGet(ArchEncHuracanes, Enc_Archivo)
            Dim Huracan(Enc_Archivo.Numero_Datos) As Ciclon

            ArchMedHuracanes = FreeFile()
            FileOpen(ArchMedHuracanes, ArchivoHuracanes & ".Med", OpenMode.Binary)
            ' Reads the .Med file header at byte 1. Advisory reads then use absolute positions
            ' from ByteInicio.
            FileGet(ArchMedHuracanes, EncHuracan, 1)

            For i = 1 To Enc_Archivo.Numero_Datos
                FileGet(ArchEncHuracanes, Cabeza)
                Huracan(i).Cabeza = Cabeza
                Huracan(i).Initialize(Cabeza.NumMed + 1)
                Pos = Cabeza.ByteInicio
                For j = 1 To Cabeza.NumMed
                    FileGet(ArchMedHuracanes, Datos, Pos)
                    ' Advances by the advisory record size, so a hurricane's advisories must be
                    ' stored contiguously.
                    Pos = Pos + Len(Datos)
                    Huracan(i).Aviso(j) = Datos
                Next
            Next

            Return Huracan
        Finally
            ' A missing or short file still closes the files already opened.
            FileClose(ArchEncHuracanes)
            FileClose(ArchMedHuracanes)
        End Try
    End Function
    ''' <summary>
    ''' Offsets the first position directly, then perturbs each original step between consecutive
    ''' advisories independently and accumulates them. Deviations therefore build up along the track
    ''' like a random walk. Times, pressure, speed and the header are copied unchanged. TipoDist 0
    ''' means uniform and 1 means normal; any other value leaves positions unchanged.
    ''' </summary>
    Public Function Perturba_Trayectoria(ByVal IntPert As Single, ByVal TipoDist As Single) As Ciclon
        Dim i As Long
        Dim dLon1, dLat1 As Single
        Dim dLon2, dLat2 As Single
        Dim Lon, Lat As Single
        Dim HuracanPert As New Ciclon

        Lon = Aviso(1).Longitud
        Lat = Aviso(1).Latitud

        HuracanPert.Initialize(Cabeza.NumMed + 1)
        HuracanPert.Cabeza = Me.Cabeza

        Lon = Perturba_valor(Lon, IntPert, TipoDist)
        Lat = Perturba_valor(Lat, IntPert, TipoDist)
        HuracanPert.Aviso(1).Longitud = Lon
        HuracanPert.Aviso(1).Latitud = Lat
        HuracanPert.Aviso(1).Fecha = Aviso(1).Fecha
        HuracanPert.Aviso(1).Hora = Aviso(1).Hora
        HuracanPert.Aviso(1).Presion = Aviso(1).Presion
        HuracanPert.Aviso(1).Velocidad = Aviso(1).Velocidad

        For i = 2 To Cabeza.NumMed
            dLon1 = Aviso(i).Longitud - Aviso(i - 1).Longitud
            dLat1 = Aviso(i).Latitud - Aviso(i - 1).Latitud

            dLon2 = Perturba_valor(dLon1, IntPert, TipoDist)
            dLat2 = Perturba_valor(dLat1, IntPert, TipoDist)

            Lon += dLon2
            Lat += dLat2
            HuracanPert.Aviso(i).Longitud = Lon
            HuracanPert.Aviso(i).Latitud = Lat
            HuracanPert.Aviso(i).Fecha = Aviso(i).Fecha
            HuracanPert.Aviso(i).Hora = Aviso(i).Hora
            HuracanPert.Aviso(i).Presion = Aviso(i).Presion
            HuracanPert.Aviso(i).Velocidad = Aviso(i).Velocidad
        Next
        Return HuracanPert
    End Function
    ''' <summary>
    ''' Writes a tab-separated text file, replacing any existing one. Numbers and dates are
    ''' formatted through string concatenation, so they follow the current culture.
    ''' </summary>
    Public Sub ImprimeAvisos(ByVal NomArch As String)
        Dim ArchTrayCiclon As Short
        Dim i As Integer

        ArchTrayCiclon = FreeFile()
        FileOpen(ArchTrayCiclon, NomArch, OpenMode.Output)

        ' The summary and the column-title line come first, then the advisory rows.
        PrintLine(ArchTrayCiclon, "Nombre del Huracán: " & Cabeza.Nombre)
        PrintLine(ArchTrayCiclon, "Fecha: " & Cabeza.Fecha)
        PrintLine(ArchTrayCiclon, "Número de Avisos: " & Cabeza.NumMed)
        PrintLine(ArchTrayCiclon, "Velocidad Máxima (km/h): " & Cabeza.VelMax)
        PrintLine(ArchTrayCiclon, "Aviso de velocidad Máxima: " & Cabeza.NumMedMax)
        PrintLine(ArchTrayCiclon, " ")
        PrintLine(ArchTrayCiclon, "Longitud" & vbTab & "Latitud" & vbTab & "Presion (mb)" & vbTab & "Velocidad (km/h)" & vbTab & "Fecha" & vbTab & "Hora")
        For i = 1 To Cabeza.NumMed
            PrintLine(ArchTrayCiclon, Aviso(i).Longitud & vbTab & Aviso(i).Latitud & vbTab & Aviso(i).Presion & vbTab & Aviso(i).Velocidad & vbTab & Aviso(i).Fecha & vbTab & Aviso(i).Hora)
        Next
        FileClose(ArchTrayCiclon)
    End Sub
    ''' <summary>
    ''' Returns X plus a random offset whose standard deviation is sigma.
    ''' </summary>
    Private Function Perturba_valor(ByVal X As Single, ByVal sigma As Single, Optional ByVal TipoDistribucion As Long = 0) As Single
        Dim U As Single
        Dim Lij As Single
        Dim z1, z2 As Single

        Select Case TipoDistribucion
            Case 0 '* Distribución Uniforme
                ' A uniform offset on [-√3σ, √3σ] has variance σ². For example, sigma 0.1 gives
                ' offsets up to about ±0.173.
                Lij = Math.Sqrt(3) * sigma
                U = 1 - 2 * Rnd()
                X = X + U * Lij
            Case 1 '* Distribución Normal
                z1 = Rnd()
                z2 = Rnd()
                ' Box–Muller transform: two uniform Rnd values yield one standard normal value.
                U = Math.Sqrt(-2 * Math.Log(z1)) * Math.Sin(6.283185308 * z2)
                X = X + U * sigma
        End Select
        Perturba_valor = X
    End Function
End Structure

''' <summary>
''' Header of one hurricane in the .Enc, read with FileGet right after the file header; the fixed
''' string lengths set the record size (54 bytes). ByteInicio is the 1-based byte position of its
''' first advisory in the .Med.
''' </summary>
Public Structure CabezaCiclon
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=20), VBFixedString(20)> Dim Nombre As String
    ''' <summary>
    ''' Date, Integer and Single fields, with the fixed-length strings, make up the 54-byte record
    ''' that FileGet reads.
    ''' </summary>
    Dim Fecha As Date
    Dim NumMed As Integer
    Dim VelMax As Single
    Dim NumMedMax As Integer
    Dim ByteInicio As Integer
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=10), VBFixedString(10)> Dim Oceano As String
End Structure

''' <summary>
''' One advisory record of the .Med file. Its Len is the stride used when loading.
''' </summary>
Public Structure DATOS_AVISO
    Dim Latitud, Longitud, Velocidad, Presion As Single
    Dim Fecha, Hora As Date
    Public Sub Lee(ByVal ifile As Integer)
        Input(ifile, Latitud)
    End Sub
End Structure
#End Region
