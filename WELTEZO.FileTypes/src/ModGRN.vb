Imports System.IO
Imports System.Drawing
Imports Crisis.Geometry

<Serializable(), System.CLSCompliant(True)> Public Class ModGRN
    Inherits GridHeader
#Region "Campos"
    ''' <summary>
    ''' Byte offset of the first cell in a file: GetZValueFromBinary seeks from here, so it has to
    ''' equal the number of bytes WriteNextGRN writes before the grid.
    ''' </summary>
    Public Shared HeaderLength As Integer = 56
    ''' <summary>
    ''' Its first byte, &amp;H44 (68), is the same value written to ID(0) for Single grids and
    ''' recognised again in ReadGRNRandomByte.
    ''' </summary>
    Public Shared IDDefault() As Byte = {&H44, &H53, &H42, &H42}
    Private mvarTipo As Enumeraciones.TipoVariable      'Guarda el tipo de GRN (Integer, Single...)

    '*********************
    'Información genérica
    Private mvarArchivo As String      'Nombre del archivo donde se encuentra el GRN

    ''' <summary>
    ''' ResizeGrid sizes only the array matching mvarTipo and leaves the rest empty, so indexing a
    ''' non-active one throws. Each is indexed (0..Nx, 0..Ny), but file reading and writing use only
    ''' indices from 1.
    ''' </summary>
    Private ZByte(,) As Byte            'Valores
    Private ZShort(,) As Short          'Valores
    Private ZInteger(,) As Integer      'Valores
    Private ZSingle(,) As Single   'Valores
    Private ZDouble(,) As Double   'Valores
    Private ZLong(,) As Long            ' Valores
#End Region
#Region "Constructores"
    ''' <summary>
    ''' Clear runs first because it resets mvarTipo to TipoVacio, so the type and its ID byte must
    ''' be set after it. The arrays stay at the single cell Clear leaves until Nx, Ny are filled and
    ''' ResizeGrid is called.
    ''' </summary>
    Public Sub New(ByVal newType As Enumeraciones.TipoVariable)
        Clear()
        mvarTipo = newType
        ' Single grids carry &H44 as their first ID byte; every other type stores its enumeration
        ' value, which ReadGRNRandomByte maps back.
        Select Case mvarTipo
            Case Enumeraciones.TipoVariable.TipoSingle
                ID(0) = &H44
            Case Else
                ID(0) = CByte(mvarTipo)
        End Select

    End Sub
    ''' <summary>
    ''' Same type setup as the first constructor, then fills the bounds and allocates the typed
    ''' array, so the instance is ready for SetZValue.
    ''' </summary>
    Public Sub New(ByVal newType As Enumeraciones.TipoVariable, ByVal newNx As Short, ByVal newNy As Short, ByVal newXlo As Double, ByVal newXhi As Double, ByVal newYlo As Double, ByVal newYhi As Double, ByVal newZlo As Double, ByVal newZhi As Double)
        Clear()
        mvarTipo = newType
        Select Case mvarTipo
            Case Enumeraciones.TipoVariable.TipoSingle
                ID(0) = &H44
            Case Else
                ID(0) = CByte(mvarTipo)
        End Select
        FillGridHeader(newNx, newNy, newXlo, newXhi, newYlo, newYhi, newZlo, newZhi)
        ResizeGrid()
    End Sub

    ''' <summary>
    ''' Copies the bounds of an existing header, giving a grid of that geometry with zeroed cells.
    ''' </summary>
    Public Sub New(ByVal newTipo As Enumeraciones.TipoVariable, ByVal header As GridHeader)
        Clear()
        mvarTipo = newTipo
        Select Case mvarTipo
            Case Enumeraciones.TipoVariable.TipoSingle
                ID(0) = &H44
            Case Else
                ID(0) = CByte(mvarTipo)
        End Select
        FillGridHeader(header.Nx, header.Ny, header.Xlo, header.Xhi, header.Ylo, header.Yhi, header.Zlo, header.Zhi)
        ResizeGrid()
    End Sub
#End Region
#Region "Métodos estáticos"
    ''' <summary>
    ''' Reads only the header through a throwaway untyped instance and returns a fresh GridHeader
    ''' copy; an empty path, a missing file or any read exception gives Nothing.
    ''' </summary>
    Public Shared Function GetHeaderFromFile(ByVal Archivo As String) As GridHeader
        If (Archivo = "") Then Return Nothing
        If (Not File.Exists(Archivo)) Then Return Nothing
        Dim fs As FileStream = New FileStream(Archivo, FileMode.Open, FileAccess.Read)
        Dim br As BinaryReader = New BinaryReader(fs)
        Dim newGRN As ModGRN = New ModGRN(Enumeraciones.TipoVariable.TipoVacio)
        Try
            newGRN.ReadGridHeader(br, True)
            fs.Close()
            br.Close()
            Return newGRN.MyGridHeader
        Catch ex As Exception
            fs.Close()
            br.Close()
            Return Nothing
        End Try
    End Function
#End Region
#Region "Métodos públicos"
    ''' <summary>
    ''' Resets header and type and shrinks every array to a single (0,0) cell, so no previous values
    ''' survive.
    ''' </summary>
    Public Sub Clear()
        ClearGridHeader()
        mvarTipo = Enumeraciones.TipoVariable.TipoVacio
        ReDim ZByte(0, 0)
        ReDim ZShort(0, 0)
        ReDim ZInteger(0, 0)
        ReDim ZSingle(0, 0)
        ReDim ZDouble(0, 0)
        ReDim ZLong(0, 0)
    End Sub

    'Lee del disco duro la cabecera de un GRN
    Public Function ReadGRNHeaderFromFile(ByVal Archivo As String) As String
        ' Loads the header fields into this instance and reports by return value: no text on
        ' success, otherwise a message. The type is not set here, so cell access still depends on
        ' the type given earlier.
        If Archivo = "" Then Return "El nombre del archivo GRN es inválido"
        If Not File.Exists(Archivo) Then Return "No existe el archivo GRN " & Archivo
        Dim fs As FileStream = New FileStream(Archivo, FileMode.Open, FileAccess.Read)
        Dim br As BinaryReader = New BinaryReader(fs)
        Try
            ReadGridHeader(br, True)
            fs.Close()
            br.Close()
            Return ""
        Catch ex As Exception
            fs.Close()
            br.Close()
            Return "Error abriendo archivo GRN: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Single point through which ReadGRNRandomByte reads the header before the cells.
    ''' </summary>
    Private Sub ReadNextGRNHeader(ByVal br As BinaryReader)
        ReadGridHeader(br, True)
    End Sub

    Public ReadOnly Property Archivo() As String
        Get
            Archivo = mvarArchivo
        End Get
    End Property
    ''' <summary>
    ''' The path set here is the file GetZValueFromBinary opens; reading or writing a grid does not
    ''' set it.
    ''' </summary>
    Public Sub SetFile(ByVal Archivo As String)
        mvarArchivo = Archivo
    End Sub

    ''' <summary>
    ''' Builds a new GridHeader holding the current bounds on every access, so changing the returned
    ''' object does not alter this grid.
    ''' </summary>
    Public ReadOnly Property MyGridHeader() As GridHeader
        Get
            Dim header As New GridHeader
            header.FillGridHeader(Nx, Ny, Xlo, Xhi, Ylo, Yhi, Zlo, Zhi)
            Return header
        End Get
    End Property

    Public ReadOnly Property Tipo() As Enumeraciones.TipoVariable
        Get
            Tipo = mvarTipo
        End Get
    End Property

    ''' <summary>
    ''' Converts Value to the active type and stores it, then widens Zlo/Zhi using the unconverted
    ''' Value, so the range only grows. Example: with Zlo 0 and Zhi 10, storing 15 moves Zhi to 15;
    ''' storing 5 changes nothing. For TipoVacio nothing is stored but the range still widens.
    ''' </summary>
    Public Sub SetZValue(ByVal I As Integer, ByVal j As Integer, ByVal Value As Object)
        Select Case mvarTipo
            Case Enumeraciones.TipoVariable.TipoByte : ZByte(I, j) = CByte(Value)
            Case Enumeraciones.TipoVariable.TipoDouble : ZDouble(I, j) = CDbl(Value)
            Case Enumeraciones.TipoVariable.TipoInteger : ZInteger(I, j) = CInt(Value)
            Case Enumeraciones.TipoVariable.TipoLong : ZLong(I, j) = CLng(Value)
            Case Enumeraciones.TipoVariable.TipoShort : ZShort(I, j) = CShort(Value)
            Case Enumeraciones.TipoVariable.TipoSingle : ZSingle(I, j) = CSng(Value)
        End Select
        'Actualiza el encabezado lógico
        Me.SetZlo(Math.Min(Me.Zlo, CDbl(Value)))
        Me.SetZhi(Math.Max(Me.Zhi, CDbl(Value)))
    End Sub

    ''' <summary>
    ''' Replaces any existing file and writes one grid from offset 0.
    ''' </summary>
    Public Sub WriteGRNToFile(ByVal ArchGRD As String)
        If File.Exists(ArchGRD) Then File.Delete(ArchGRD)
        Dim fs As New FileStream(ArchGRD, FileMode.Create, FileAccess.Write)
        fs.Position = 0
        WriteNextGRN(fs)
        fs.Close()
    End Sub

    ''' <summary>
    ''' Writes a header and the cells at the stream's current position without closing it, so
    ''' callers can append several grids to one stream. ID(0) is refreshed from the type first so
    ''' the file records the array actually written.
    ''' </summary>
    Public Sub WriteNextGRN(ByVal fs As FileStream)
        Dim bw As New BinaryWriter(fs)
        Dim I As Integer, J As Integer

        Select Case mvarTipo
            Case Enumeraciones.TipoVariable.TipoSingle
                ID(0) = &H44
            Case Else
                ID(0) = CByte(mvarTipo)
        End Select

        'Escribe la cabecera
        bw.Write(ID)
        bw.Write(Nx)
        bw.Write(Ny)
        bw.Write(Xlo)
        bw.Write(Xhi)
        bw.Write(Ylo)
        bw.Write(Yhi)
        bw.Write(Zlo)
        bw.Write(Zhi)

        'Escribe el grid
        Select Case mvarTipo
            Case Enumeraciones.TipoVariable.TipoByte
                For J = 1 To Ny
                    For I = 1 To Nx
                        bw.Write(ZByte(I, J))
                    Next
                Next
            Case Enumeraciones.TipoVariable.TipoDouble
                For J = 1 To Ny
                    For I = 1 To Nx
                        bw.Write(ZDouble(I, J))
                    Next
                Next
            Case Enumeraciones.TipoVariable.TipoInteger
                For J = 1 To Ny
                    For I = 1 To Nx
                        bw.Write(ZInteger(I, J))
                    Next
                Next
            Case Enumeraciones.TipoVariable.TipoLong
                For J = 1 To Ny
                    For I = 1 To Nx
                        bw.Write(ZLong(I, J))
                    Next
                Next
            Case Enumeraciones.TipoVariable.TipoShort
                For J = 1 To Ny
                    For I = 1 To Nx
                        bw.Write(ZShort(I, J))
                    Next
                Next
            Case Enumeraciones.TipoVariable.TipoSingle
                For J = 1 To Ny
                    For I = 1 To Nx
                        bw.Write(ZSingle(I, J))
                    Next
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Returns the cell boxed in its native type, or Nothing for TipoVacio; callers convert with
    ''' CDbl.
    ''' </summary>
    Public Function GetZ(ByVal I As Integer, ByVal J As Integer) As Object
        Select Case mvarTipo
            Case Enumeraciones.TipoVariable.TipoByte : Return ZByte(I, J)
            Case Enumeraciones.TipoVariable.TipoDouble : Return ZDouble(I, J)
            Case Enumeraciones.TipoVariable.TipoInteger : Return ZInteger(I, J)
            Case Enumeraciones.TipoVariable.TipoLong : Return ZLong(I, J)
            Case Enumeraciones.TipoVariable.TipoShort : Return ZShort(I, J)
            Case Enumeraciones.TipoVariable.TipoSingle : Return ZSingle(I, J)
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Blends the four corners z1 (I,J), z2 (I+1,J), z3 (I+1,J+1), z4 (I,J+1); tx and ty are the
    ''' fractional offsets from the lower corner in cell units. Example: tx 0.25, ty 0.5 gives
    ''' weights 0.375, 0.125, 0.125, 0.375, which sum to 1.
    ''' </summary>
    Private Function Interpola(ByVal Punto As PointType, ByVal Indices As Point, ByVal z1 As Double, ByVal z2 As Double, ByVal z3 As Double, ByVal z4 As Double) As Double
        Dim Esquina As PointType = GetCoordinates(Indices.X, Indices.Y)
        Dim tx As Double = (Punto.x - Esquina.x) / Dx
        Dim ty As Double = (Punto.y - Esquina.y) / Dy
        Return (1.0# - tx) * (1.0# - ty) * z1 + (1.0# - ty) * tx * z2 + ty * tx * z3 + (1.0# - tx) * ty * z4
    End Function


    ''' <summary>
    ''' LowerBounds and Closest return the single cell that SacaIndices picks; BiCuadratic blends
    ''' the four surrounding cells from memory. Any other method returns Nothing, which converts to
    ''' 0.
    ''' </summary>
    Public Function GetZValue(ByVal Punto As PointType, ByVal Metodo As TipoInterpolacion) As Double
        Select Case Metodo
            Case TipoInterpolacion.LowerBounds, TipoInterpolacion.Closest
                Dim Index As Point = SacaIndices(Punto, Metodo)
                Return CDbl(GetZ(Index.X, Index.Y))
            Case TipoInterpolacion.BiCuadratic
                'Usa la coordenada local
                Dim col As Double = 1.0# + (Punto.x - Xlo) * (Nx - 1) / (Xhi - Xlo)
                ' The upper clamp keeps icolumn+1 within Nx. At x=Xhi, icolumn=Nx-1 and tx=1, so all
                ' the weight goes to z2. Only the upper side is clamped.
                Dim icolumn As Integer = Math.Min(CInt(Int(col)), Nx - 1)
                ' Column position maps Xlo to 1 and Xhi to Nx. Example: Nx 5, Xlo 0, Xhi 100, x 30
                ' gives col 1 + 30*4/100 = 2.2, so icolumn 2 and tx 0.2.
                Dim tx As Double = col - icolumn
                Dim txm As Double = 1.0# - tx
                ' Rows use the same mapping and upper clamp as columns, so irow+1 never passes Ny.
                Dim row As Double = 1.0# + (Punto.y - Ylo) * (Ny - 1) / (Yhi - Ylo)
                Dim irow As Integer = Math.Min(CInt(Int(row)), Ny - 1)
                Dim ty As Double = row - irow
                Dim tym As Double = 1.0# - ty
                ' Corners follow the order Interpola uses: z1 at (i,j), z2 one column on, z3
                ' diagonal, z4 on the next row.
                Dim z1 As Double = CDbl(GetZ(icolumn, irow))
                Dim z2 As Double = CDbl(GetZ(icolumn + 1, irow))
                Dim z3 As Double = CDbl(GetZ(icolumn + 1, irow + 1))
                Dim z4 As Double = CDbl(GetZ(icolumn, irow + 1))
                Return txm * tym * z1 + tym * tx * z2 + ty * tx * z3 + txm * ty * z4
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Reads cells straight from the file set by SetFile instead of the arrays, opening and closing
    ''' it on each call, so Nx and the type must already match that file. With TipoVacio the cell
    ''' size stays 0 and no read branch runs, so the result is 0.
    ''' </summary>
    Public Function GetZValueFromBinary(ByVal Punto As PointType, ByVal Metodo As TipoInterpolacion) As Double
        Dim TamCelda As Integer
        Select Case mvarTipo
            Case Enumeraciones.TipoVariable.TipoByte : TamCelda = 1
            Case Enumeraciones.TipoVariable.TipoDouble : TamCelda = 8
            Case Enumeraciones.TipoVariable.TipoInteger : TamCelda = 4
            Case Enumeraciones.TipoVariable.TipoLong : TamCelda = 8
            Case Enumeraciones.TipoVariable.TipoShort : TamCelda = 2
            Case Enumeraciones.TipoVariable.TipoSingle : TamCelda = 4
        End Select
        Dim fsArch As FileStream = New FileStream(mvarArchivo, FileMode.Open, FileAccess.Read)
        Dim binFile As BinaryReader = New BinaryReader(fsArch)

        Try
            'Obtiene los índices de la celda del punto de interés
            Dim Indices As Point = SacaIndices(Punto, Metodo)
            ' One-based byte position of cell (I,J) in the row-major layout; subtracting 1 gives
            ' the stream offset. Example: Nx 10, Single (4 bytes), indices (3,2): pos = 1 + 56 +
            ' 4*(10 + 2) = 105, so reading starts at offset 104.
            Dim pos As Long = 1 + HeaderLength + TamCelda * ((Indices.Y - 1) * Nx + (Indices.X - 1))

            Select Case Metodo
                Case TipoInterpolacion.LowerBounds, TipoInterpolacion.Closest
                    fsArch.Position = pos - 1
                    Select Case Tipo
                        Case Enumeraciones.TipoVariable.TipoByte : GetZValueFromBinary = binFile.ReadByte()
                        Case Enumeraciones.TipoVariable.TipoDouble : GetZValueFromBinary = binFile.ReadDouble()
                        Case Enumeraciones.TipoVariable.TipoInteger : GetZValueFromBinary = binFile.ReadInt32()
                        Case Enumeraciones.TipoVariable.TipoLong : GetZValueFromBinary = binFile.ReadInt64()
                        Case Enumeraciones.TipoVariable.TipoShort : GetZValueFromBinary = binFile.ReadInt16()
                        Case Enumeraciones.TipoVariable.TipoSingle : GetZValueFromBinary = binFile.ReadSingle()
                    End Select
                Case TipoInterpolacion.BiCuadratic
                    ' Offsets of the other three corners relative to the same cell: the next
                    ' column is one cell later, the next row Nx cells later, the diagonal Nx+1
                    ' cells later. Continuing the example: pos2 108, pos4 144, pos3 148, with pos
                    ' becoming 104.
                    Dim pos2 As Long = pos + TamCelda - 1
                    Dim pos3 As Long = pos + (Nx + 1) * TamCelda - 1
                    Dim pos4 As Long = pos + Nx * TamCelda - 1
                    Dim z1 As Double, z2 As Double, z3 As Double, z4 As Double
                    pos -= 1
                    Select Case Tipo
                        Case Enumeraciones.TipoVariable.TipoByte
                            fsArch.Position = pos : z1 = binFile.ReadByte()
                            fsArch.Position = pos2 : z2 = binFile.ReadByte()
                            fsArch.Position = pos3 : z3 = binFile.ReadByte()
                            fsArch.Position = pos4 : z4 = binFile.ReadByte()
                        Case Enumeraciones.TipoVariable.TipoDouble
                            fsArch.Position = pos : z1 = binFile.ReadDouble()
                            fsArch.Position = pos2 : z2 = binFile.ReadDouble()
                            fsArch.Position = pos3 : z3 = binFile.ReadDouble()
                            fsArch.Position = pos4 : z4 = binFile.ReadDouble()
                        Case Enumeraciones.TipoVariable.TipoInteger
                            fsArch.Position = pos : z1 = binFile.ReadInt32()
                            fsArch.Position = pos2 : z2 = binFile.ReadInt32()
                            fsArch.Position = pos3 : z3 = binFile.ReadInt32()
                            fsArch.Position = pos4 : z4 = binFile.ReadInt32()
                        Case Enumeraciones.TipoVariable.TipoLong
                            fsArch.Position = pos : z1 = binFile.ReadInt64()
                            fsArch.Position = pos2 : z2 = binFile.ReadInt64()
                            fsArch.Position = pos3 : z3 = binFile.ReadInt64()
                            fsArch.Position = pos4 : z4 = binFile.ReadInt64()
                        Case Enumeraciones.TipoVariable.TipoShort
                            fsArch.Position = pos : z1 = binFile.ReadInt16()
                            fsArch.Position = pos2 : z2 = binFile.ReadInt16()
                            fsArch.Position = pos3 : z3 = binFile.ReadInt16()
                            fsArch.Position = pos4 : z4 = binFile.ReadInt16()
                        Case Enumeraciones.TipoVariable.TipoSingle
                            fsArch.Position = pos : z1 = binFile.ReadSingle()
                            fsArch.Position = pos2 : z2 = binFile.ReadSingle()
                            fsArch.Position = pos3 : z3 = binFile.ReadSingle()
                            fsArch.Position = pos4 : z4 = binFile.ReadSingle()
                    End Select
                    ' Interpola weighs the corners by the point's distance from the lower corner
                    ' of the cell at Indices.
                    GetZValueFromBinary = Interpola(Punto, Indices, z1, z2, z3, z4)
            End Select
        Finally
            ' Runs on both success and failure, so the file is released even if a seek or read
            ' throws.
            fsArch.Close()
            binFile.Close()
        End Try
    End Function

#End Region
#Region "Métodos privados"

    ''' <summary>
    ''' Exchanges two values through a temporary; the Integer overload below does the same.
    ''' </summary>
    Private Sub Swap(ByRef a As Double, ByRef b As Double)
        Dim c As Double = b
        b = a
        a = c
    End Sub
    Private Sub Swap(ByRef a As Integer, ByRef b As Integer)
        Dim c As Integer = b
        b = a
        a = c
    End Sub
    'Devuelve el punto de la posición de la seccion y del punto oportuno.
    Private Function GetValueLinealIJ(ByVal ISeccion As Integer, ByVal JPunto As Integer, ByVal NumPorSeccion As Integer) As PointType
        Dim Indice As Integer = (ISeccion - 1) * NumPorSeccion + JPunto
        Return New PointType(CDbl(GetZ(Indice, 1)), CDbl(GetZ(Indice, 2)), CDbl(GetZ(Indice, 3)))
    End Function
    'Devuelve el punto de la posición lineal
    Private Function GetPointFromLinearAME(ByVal index As Integer) As PointType
        ' Same three-column read as GetValueLinealIJ, with the linear index given directly.
        Return New PointType(CDbl(GetZ(index, 1)), CDbl(GetZ(index, 2)), CDbl(GetZ(index, 3)))
    End Function

    ' Devuelve la posición lineal
    Private Function GetIndiceLinealIJ(ByVal ISeccion As Integer, ByVal JPunto As Integer, ByVal NumPorSeccion As Integer) As Integer
        ' Same linear index formula GetValueLinealIJ uses, without reading any values.
        Return (ISeccion - 1) * NumPorSeccion + JPunto
    End Function


    'Ajusta el tamaño de las matrices al tamaño de la cuadrícula
    Public Sub ResizeGrid()
        ' Every array is emptied first so only the active type keeps storage; that array then gets
        ' (Nx+1) by (Ny+1) zeroed cells. Any stored values are lost, so call it only once Nx, Ny
        ' and the type are final.
        ZByte = New Byte(-1, -1) {}
        ZShort = New Short(-1, -1) {}
        ZInteger = New Integer(-1, -1) {}
        ZSingle = New Single(-1, -1) {}
        ZDouble = New Double(-1, -1) {}
        ZLong = New Long(-1, -1) {}

        Select Case Tipo
            Case Enumeraciones.TipoVariable.TipoByte : ReDim ZByte(Nx, Ny)
            Case Enumeraciones.TipoVariable.TipoDouble : ReDim ZDouble(Nx, Ny)
            Case Enumeraciones.TipoVariable.TipoInteger : ReDim ZInteger(Nx, Ny)
            Case Enumeraciones.TipoVariable.TipoLong : ReDim ZLong(Nx, Ny)
            Case Enumeraciones.TipoVariable.TipoShort : ReDim ZShort(Nx, Ny)
            Case Enumeraciones.TipoVariable.TipoSingle : ReDim ZSingle(Nx, Ny)
        End Select
    End Sub

    'Lee del disco duro un GRN entero
    Public Function ReadGRNFromFile(ByVal Arch As String) As String
        ' Loads header and cells from the start of the file; no text on success, otherwise a
        ' message. It does not call SetFile, so GetZValueFromBinary still uses whatever path was
        ' set before.
        If Arch = "" Then Return "El nombre del archivo GRN está en blanco"
        If Not File.Exists(Arch) Then Return "No existe el archivo " & Arch
        Dim fs As FileStream = New FileStream(Arch, FileMode.Open, FileAccess.Read)
        Try
            fs.Position = 0
            ReadGRNRandomByte(fs)
            fs.Close()
        Catch ex As Exception
            fs.Close()
            Return "Error abriendo archivo GRN: " & ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Reads one header and its cells from the stream's current position, leaving the stream after
    ''' the last cell so consecutive grids can be read.
    ''' </summary>
    Public Sub ReadGRNRandomByte(ByVal fs As FileStream)
        Dim br As BinaryReader = New BinaryReader(fs)
        'Lee la cabecera
        ReadNextGRNHeader(br)

        Dim I As Integer, J As Integer
        ' The ID byte decides the type only when none was preset; a typed instance keeps its type
        ' whatever the file says. An unrecognised byte leaves TipoVacio, so ResizeGrid allocates
        ' nothing and no cells are read.
        If mvarTipo = Enumeraciones.TipoVariable.TipoVacio Then
            Select Case ID(0)
                Case 68
                    mvarTipo = Enumeraciones.TipoVariable.TipoSingle
                Case 1, 2, 3, 5, 6
                    mvarTipo = CType(ID(0), Enumeraciones.TipoVariable)
            End Select
        End If

        'Redimensiona el GRN
        ResizeGrid()

        'Lee el grid
        Select Case mvarTipo
            ' Reads in the same J-outer, I-inner order WriteNextGRN writes.
            Case Enumeraciones.TipoVariable.TipoByte
                For J = 1 To Ny
                    For I = 1 To Nx
                        ZByte(I, J) = br.ReadByte()
                    Next
                Next
            Case Enumeraciones.TipoVariable.TipoDouble
                For J = 1 To Ny
                    For I = 1 To Nx
                        ZDouble(I, J) = br.ReadDouble()
                    Next
                Next
            Case Enumeraciones.TipoVariable.TipoInteger
                For J = 1 To Ny
                    For I = 1 To Nx
                        ZInteger(I, J) = br.ReadInt32()
                    Next
                Next
            Case Enumeraciones.TipoVariable.TipoLong
                For J = 1 To Ny
                    For I = 1 To Nx
                        ZLong(I, J) = br.ReadInt64()
                    Next
                Next
            Case Enumeraciones.TipoVariable.TipoShort
                For J = 1 To Ny
                    For I = 1 To Nx
                        ZShort(I, J) = br.ReadInt16()
                    Next
                Next
            Case Enumeraciones.TipoVariable.TipoSingle
                For J = 1 To Ny
                    For I = 1 To Nx
                        ZSingle(I, J) = br.ReadSingle()
                    Next
                Next
        End Select
    End Sub
#End Region
End Class
