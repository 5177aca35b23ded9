' Reads and writes a single-band raster stored as a .HDR text header, a .BLW world file holding
' cell steps and origin, and a raw .BIL grid of 8-, 16- or 32-bit cells. OpenRead loads both
' headers and opens the grid. LeeMalla can then load the whole grid into memory, or GetPointRandom
' can read single cells from disk. For output, LlenaHeaders sets dimensions and allocates the
' grid, PutPoint or AddToPoint fill it, and OpenCreate followed by Escribe writes everything.
' NBITS picks which of the three arrays is live, and the BLW origin and steps drive SacaIndices,
' Inside and GetZ.
Option Strict On

Imports System.Drawing
Imports System.IO

<Serializable()>
<CLSCompliant(True)>
Public Class MapaBIL
    ''' <summary>
    ''' Geometry comes from the world-file half, not the .HDR, so the steps carry the sign stored
    ''' there and X0/Y0 are the centre of the first cell.
    ''' </summary>
    Public ReadOnly Property DX() As Double
        Get
            Return CabezaBLW.DX
        End Get
    End Property
    Public ReadOnly Property DY() As Double
        Get
            Return CabezaBLW.DY
        End Get
    End Property
    Public ReadOnly Property X0() As Double
        Get
            Return CabezaBLW.X0
        End Get
    End Property
    Public ReadOnly Property Y0() As Double
        Get
            Return CabezaBLW.Y0
        End Get
    End Property
    ''' <summary>
    ''' Path without extension; .HDR, .BLW and .BIL are appended to it. OpenRead and OpenCreate set
    ''' it, and Close clears it.
    ''' </summary>
    Private ArchivoBase As String
    ''' <summary>
    ''' Until a header is read or filled, these defaults describe an empty 16-bit grid with zero
    ''' steps.
    ''' </summary>
    Private CabezaBIL As BIL_HDR = New BIL_HDR
    Private CabezaBLW As BIL_BLW = New BIL_BLW
    ''' <summary>
    ''' Input after OpenRead, Output after OpenCreate, 0 after Close; Escribe and GetPointRandom
    ''' test it before using fsBIL.
    ''' </summary>
    Private OpenMode As OpenMode


    Public ReadOnly Property Nbits() As Byte
        Get
            Return CabezaBIL.NBITS
        End Get
    End Property
    Public ReadOnly Property NRows() As Integer
        Get
            Return CabezaBIL.NROWS
        End Get
    End Property
    Public ReadOnly Property NCols() As Integer
        Get
            Return CabezaBIL.NCOLS
        End Get
    End Property


    ''' <summary>
    ''' Replaces both headers and allocates only the array matching newNBITS, discarding any grid
    ''' held before. For any NBITS other than 8, 16 or 32, no array is allocated and the point
    ''' accessors do nothing.
    ''' </summary>
    Public Sub LlenaHeaders(ByVal newBYTEORDER As String, ByVal newNROWS As Integer, ByVal newNCOLS As Integer, ByVal newNBITS As Byte, ByVal newX0 As Double, ByVal newY0 As Double, ByVal newXDIM As Double, ByVal newYDIM As Double)
        CabezaBIL = New BIL_HDR(newBYTEORDER, newNROWS, newNCOLS, newNBITS, newX0, newY0, newXDIM, newYDIM)
        CabezaBLW = New BIL_BLW(newXDIM, newYDIM, newX0, newY0)
        Select Case CabezaBIL.NBITS
            Case 8
                ' Arrays run 0..N but all loops use 1..N, so index 0 in each dimension is never
                ' written to disk.
                Me.ZByte = New Byte(0 To newNCOLS, 0 To newNROWS) {}
            Case 16
                Me.ZShort = New Short(0 To newNCOLS, 0 To newNROWS) {}
            Case 32
                Me.ZInt = New Integer(0 To newNCOLS, 0 To newNROWS) {}
        End Select
    End Sub
    ''' <summary>
    ''' ArchivoBase must already be set by OpenCreate, or the files are named from an empty base.
    ''' </summary>
    Private Sub EscribeHeaders()
        CabezaBIL.Escribe(ArchivoBase)
        CabezaBLW.Escribe(ArchivoBase)
    End Sub

    ''' <summary>
    ''' Builds the grid extent from the first cell plus (n-1) steps. With NCOLS 896, DX 15 and X0
    ''' 330007.5, XFin = 330007.5 + 895*15 = 343432.5.
    ''' </summary>
    Public Function GenerateSurferHead() As GridHeader
        Dim Cabeza As New GridHeader
        ' CShort throws OverflowException for grids wider or taller than 32767 cells.
        Dim NX As Short = CShort(CabezaBIL.NCOLS)
        Dim NY As Short = CShort(CabezaBIL.NROWS)
        Dim XFin As Double
        Dim XIni As Double = CabezaBLW.X0
        Dim YIni As Double = CabezaBLW.Y0
        XFin = XIni + (CabezaBIL.NCOLS - 1) * CabezaBLW.DX
        Dim YFin As Double = YIni + (CabezaBIL.NROWS - 1) * CabezaBLW.DY
        ' The Y extremes are passed last-row value first, then the first-row value.
        Cabeza.FillGridHeader(NX, NY, XIni, XFin, YFin, YIni, 0.0, 0.0)
        Return Cabeza
    End Function

    ''' <summary>
    ''' Text header written to and parsed from the .HDR file as "KEY value" lines. Only BYTEORDER,
    ''' NROWS, NCOLS and NBITS are reachable from the outer class.
    ''' </summary>
    Private Class BIL_HDR
        Public BYTEORDER As String 'broken
        Private LAYOUT As String 'broken
        Public NROWS As Integer
        Public NCOLS As Integer
        Private NBANDS As Integer 'ignored
        Public NBITS As Byte
        Private BANDROWBYTES As Integer 'read, ignored
        Private TOTALROWBYTES As Integer 'read, broken
        Private ULXMAP As Double  'to be forced
        Private ULYMAP As Double  'to be forced
        Private XDIM As Double    'to be forced
        Private YDIM As Double    'to be forced
        Private BANDGAPBYTES As Integer 'ignored
        Private SKIPBYTES As Integer  'ignored
        Private NODATA As Double  'ignored

        Public Sub New()
            Me.BYTEORDER = "I"
            Me.LAYOUT = "BIL"
            Me.NROWS = 0
            Me.NCOLS = 0
            Me.NBANDS = 1
            Me.NBITS = 16
            ' Multiplication happens before the integer division, so 896 columns at 16 bits give
            ' 14336 \ 8 = 1792 bytes per row.
            Me.BANDROWBYTES = Me.NCOLS * Me.NBITS \ 8
            Me.TOTALROWBYTES = Me.BANDROWBYTES
            Me.ULXMAP = 0.0
            Me.ULYMAP = 0.0
            Me.XDIM = 0.0
            Me.YDIM = 0.0
            Me.BANDGAPBYTES = 0
            Me.SKIPBYTES = 0
            Me.NODATA = 0.0
        End Sub
        Public Sub New(ByVal newBYTEORDER As String, ByVal newNROWS As Integer, ByVal newNCOLS As Integer, ByVal newNBITS As Byte, ByVal newULXMAP As Double, ByVal newULYMAP As Double, ByVal newXDIM As Double, ByVal newYDIM As Double)
            Me.BYTEORDER = newBYTEORDER
            Me.LAYOUT = "BIL"
            Me.NROWS = newNROWS
            Me.NCOLS = newNCOLS
            Me.NBANDS = 1
            Me.NBITS = newNBITS
            Me.BANDROWBYTES = Me.NCOLS * Me.NBITS \ 8
            Me.TOTALROWBYTES = Me.BANDROWBYTES
            Me.ULXMAP = newULXMAP
            Me.ULYMAP = newULYMAP
            Me.XDIM = newXDIM
            ' The header stores the opposite sign of the DY kept in the world file, so a negative
            ' step passed to LlenaHeaders gives a positive YDIM here.
            Me.YDIM = -newYDIM          '<--- So much pain for this line!
            Me.BANDGAPBYTES = 0
            Me.SKIPBYTES = 0
            Me.NODATA = 0.0
        End Sub

        ''' <summary>
        ''' Output mode truncates any existing .HDR. Padding keeps the values in one column, which
        ''' Lee tolerates because it takes the last token.
        ''' </summary>
        Public Sub Escribe(ByVal ArchivoBase As String)
            Dim ArchivoNombre As String = ArchivoBase + ".HDR"
            Dim file As Integer = FreeFile()
            FileOpen(file, ArchivoNombre, Microsoft.VisualBasic.OpenMode.Output)
            PrintLine(file, "BYTEORDER     " & Me.BYTEORDER)
            PrintLine(file, "LAYOUT        " & Me.LAYOUT)
            PrintLine(file, "NROWS         " & CStr(Me.NROWS))
            PrintLine(file, "NCOLS         " & CStr(Me.NCOLS))
            PrintLine(file, "NBANDS        " & CStr(Me.NBANDS))
            PrintLine(file, "NBITS         " & CStr(Me.NBITS))
            PrintLine(file, "BANDROWBYTES  " & CStr(Me.BANDROWBYTES))
            PrintLine(file, "TOTALROWBYTES " & CStr(Me.TOTALROWBYTES))
            PrintLine(file, "ULXMAP        " & CStr(Me.ULXMAP))
            PrintLine(file, "ULYMAP        " & CStr(Me.ULYMAP))
            PrintLine(file, "XDIM          " & CStr(Me.XDIM))
            PrintLine(file, "YDIM          " & CStr(Me.YDIM))
            PrintLine(file, "BANDGAPBYTES  " & CStr(Me.BANDGAPBYTES))
            PrintLine(file, "SKIPBYTES     " & CStr(Me.SKIPBYTES))
            PrintLine(file, "NODATA        " & CStr(Me.NODATA))
            FileClose(file)
        End Sub
        Public Function Lee(ByVal ArchivoBase As String) As Boolean
            Dim ArchivoNombre As String = ArchivoBase + ".HDR"
            Dim token() As String

            ' A missing header returns False before any field changes; a present but partial file
            ' leaves unlisted keys at their previous values.
            If Not IO.File.Exists(ArchivoNombre) Then Return False
            Dim n As Integer
            Dim file As Integer = FreeFile()
            Dim Buffer As String
            Dim Cual As String
            FileOpen(file, ArchivoNombre, Microsoft.VisualBasic.OpenMode.Input)
            Try
                Do
                    Buffer = LineInput(file)
                    If Trim(Buffer) <> "" Then
                        ' Splitting on single spaces yields empty tokens between padded words, so
                        ' "NROWS     907" becomes "NROWS", several empty strings, then "907";
                        ' token(n) is the last one. Unknown keys and lines starting with a space
                        ' fall through the Select.
                        token = Split(Buffer, " ")
                        n = UBound(token)
                        Cual = token(0)
                        Select Case Cual
                            Case "BYTEORDER"
                                ' BYTEORDER I
                                ' LAYOUT    BIL
                                ' NROWS     907
                                ' NCOLS     896
                                ' NBANDS    1
                                ' NBITS     16
                                ' BANDROWBYTES  1792
                                ' TOTALROWBYTES 1792
                                ' ULXMAP        330007.5
                                ' ULYMAP        6110992.5
                                ' XDIM          15.0
                                ' YDIM          15.0
                                ' BANDGAPBYTES  0
                                ' SKIPBYTES     0
                                ' NODATA        -32768
                                BYTEORDER = token(n)
                            Case "NROWS"
                                NROWS = CInt(token(n))
                            Case "NCOLS"
                                NCOLS = CInt(token(n))
                            Case "NBANDS"
                                NBANDS = CInt(token(n))
                            Case "NBITS"
                                ' Val reads the leading number without culture rules before
                                ' narrowing to a byte.
                                NBITS = CByte(Val(token(n)))
                            Case "ULXMAP"
                                ULXMAP = CDbl(token(n))
                            Case "ULYMAP"
                                ULYMAP = CDbl(token(n))
                            Case "XDIM"
                                XDIM = CDbl(token(n))
                            Case "YDIM"
                                YDIM = Val(token(n))
                            Case "LAYOUT"
                                LAYOUT = token(n)
                            Case "SKIPBYTES"
                                SKIPBYTES = CInt(token(n))
                            Case "NODATA"
                                NODATA = CDbl(token(n))
                            Case "BANDROWBYTES"
                                BANDROWBYTES = CInt(token(n))
                            Case "TOTALROWBYTES"
                                TOTALROWBYTES = CInt(token(n))
                            Case "BANDGAPBYTES"
                                BANDGAPBYTES = CInt(token(n))
                        End Select
                    End If
                Loop Until EOF(file)
            Finally
                ' The file is closed even when a conversion throws; the exception still reaches
                ' the caller.
                FileClose(file)
            End Try
            Return True
        End Function
    End Class


    ''' <summary>
    ''' Six-value world file: X step, two rotation terms, Y step, then the X and Y of the first
    ''' cell.
    ''' </summary>
    Private Class BIL_BLW
        Public DX As Double
        Private Rot1 As Double
        Private Rot2 As Double
        Public DY As Double
        Public X0 As Double
        Public Y0 As Double

        Public Sub New(ByVal newDX As Double, ByVal newDY As Double, ByVal newX0 As Double, ByVal newY0 As Double)
            Me.DX = newDX
            Me.Rot1 = 0.0
            Me.Rot2 = 0.0
            Me.DY = newDY
            Me.X0 = newX0
            Me.Y0 = newY0
        End Sub
        Public Sub New()
            Me.DX = 0.0
            Me.Rot1 = 0.0
            Me.Rot2 = 0.0
            Me.DY = 0.0
            Me.X0 = 0.0
            Me.Y0 = 0.0
        End Sub

        ''' <summary>
        ''' The write order must match the order Lee reads back.
        ''' </summary>
        Public Sub Escribe(ByVal ArchivoBase As String)
            Dim ArchivoNombre As String = ArchivoBase + ".BLW"
            Dim file As Integer = FreeFile()
            FileOpen(file, ArchivoNombre, Microsoft.VisualBasic.OpenMode.Output)
            PrintLine(file, Me.DX)
            PrintLine(file, Me.Rot1)
            PrintLine(file, Me.Rot2)
            ' DY is written with its own sign, as Lee reads it back: negative for north-up.
            PrintLine(file, Me.DY)
            PrintLine(file, Me.X0)
            PrintLine(file, Me.Y0)
            FileClose(file)
        End Sub
        ''' <summary>
        ''' Input reads six values in fixed order; a file with fewer values throws at end of file.
        ''' </summary>
        Public Function Lee(ByVal ArchivoBase As String) As Boolean
            Dim ArchivoNombre As String = ArchivoBase + ".BLW"
            If Not IO.File.Exists(ArchivoNombre) Then Return False
            Dim file As Integer = FreeFile()
            FileOpen(file, ArchivoNombre, Microsoft.VisualBasic.OpenMode.Input)
            Input(file, Me.DX)
            Input(file, Me.Rot1)
            Input(file, Me.Rot2)
            Input(file, Me.DY)
            Input(file, Me.X0)
            Input(file, Me.Y0)
            FileClose(file)
            Return True
        End Function
        End Class

    ''' <summary>
    ''' Open stream to the .BIL grid; opened by OpenRead or OpenCreate and closed by Close.
    ''' </summary>
    Private fsBIL As IO.FileStream
    ''' <summary>
    ''' Only the array matching NBITS is allocated; the other two stay Nothing until reallocated.
    ''' </summary>
    Private ZByte(,) As Byte
    Private ZShort(,) As Short
    Private ZInt(,) As Integer





    ''' <summary>
    ''' Both headers are read before the grid opens because DimensionesCaben needs NROWS, NCOLS and
    ''' NBITS. A failed second header still leaves the first one loaded.
    ''' </summary>
    Public Function OpenRead(ByVal ArchBase As String) As Boolean
        Dim ArchBIL As String = ArchBase + ".BIL"

        ' leer primero los headers
        If Not CabezaBIL.Lee(ArchBase) Then Return False
        If Not CabezaBLW.Lee(ArchBase) Then Return False
        If Not File.Exists(ArchBIL) Then Return False
        Me.OpenMode = Microsoft.VisualBasic.OpenMode.Input
        fsBIL = New FileStream(ArchBIL, FileMode.Open, FileAccess.Read)
        ' The stream is closed here so a rejected file does not stay open.
        If Not DimensionesCaben(fsBIL.Length) Then
            fsBIL.Close()
            Return False
        End If
        Me.ArchivoBase = ArchBase
        Return True
    End Function
    ''' <summary>
    ''' Rejects negative dimensions, then any single dimension longer than the file, before the
    ''' product is taken in Long.
    ''' </summary>
    Private Function DimensionesCaben(ByVal Longitud As Long) As Boolean
        If CabezaBIL.NROWS < 0 OrElse CabezaBIL.NCOLS < 0 Then Return False
        If CabezaBIL.NROWS > Longitud OrElse CabezaBIL.NCOLS > Longitud Then Return False
        Dim BytesCelda As Long = CabezaBIL.NBITS \ 8
        ' Example: 907 rows by 896 columns at 16 bits need 907*896*2 = 1,625,344 bytes, and the
        ' file must be at least that long. Extra trailing bytes are accepted.
        Return CLng(CabezaBIL.NROWS) * CLng(CabezaBIL.NCOLS) * BytesCelda <= Longitud
    End Function
    ''' <summary>
    ''' Only opens the grid file; the headers and grid must already be filled by LlenaHeaders before
    ''' Escribe.
    ''' </summary>
    Public Sub OpenCreate(ByVal ArchBase As String)
        Dim ArchBIL As String = ArchBase + ".BIL"
        Me.OpenMode = Microsoft.VisualBasic.OpenMode.Output
        If File.Exists(ArchBIL) Then File.Delete(ArchBIL)
        fsBIL = New FileStream(ArchBIL, FileMode.Create, FileAccess.Write)
        Me.ArchivoBase = ArchBase
    End Sub
    ''' <summary>
    ''' Writes both headers, then the grid selected by NBITS. Any other NBITS writes only the
    ''' headers.
    ''' </summary>
    Public Sub Escribe()
        If OpenMode <> Microsoft.VisualBasic.OpenMode.Output Then
            MsgBox("Trying to write in a BIL Map opened in read mode")
            Exit Sub
        End If
        Me.EscribeHeaders()
        Select Case CabezaBIL.NBITS
            Case 8S
                Me.EscribeMallaByte()
            Case 16S
                Me.EscribeMallaShort()
            Case 32S
                Me.EscribeMallaInt()
        End Select
    End Sub

#Region " Escritura "
    ''' <summary>
    ''' Cells go row by row with the column index changing fastest, matching the BIL row order the
    ''' readers expect. BinaryWriter emits little-endian values whatever BYTEORDER says.
    ''' </summary>
    Private Sub EscribeMallaInt()
        Dim binWriter As New BinaryWriter(fsBIL)
        Dim Icol As Integer
        Dim JRow As Integer

        ' Rewinding makes a repeated Escribe overwrite the grid instead of appending after it.
        fsBIL.Position = 0
        For JRow = 1 To CabezaBIL.NROWS
            For Icol = 1 To CabezaBIL.NCOLS
                binWriter.Write(ZInt(Icol, JRow))
            Next
        Next
    End Sub
    Private Sub EscribeMallaByte()
        Dim binWriter As New BinaryWriter(fsBIL)
        Dim Icol As Integer
        Dim JRow As Integer
        fsBIL.Position = 0
        For JRow = 1 To CabezaBIL.NROWS
            For Icol = 1 To CabezaBIL.NCOLS
                binWriter.Write(ZByte(Icol, JRow))
            Next
        Next

    End Sub
    Private Sub EscribeMallaShort()
        Dim binWriter As New BinaryWriter(fsBIL)
        Dim Icol As Integer
        Dim JRow As Integer
        fsBIL.Position = 0
        For JRow = 1 To CabezaBIL.NROWS
            For Icol = 1 To CabezaBIL.NCOLS
                binWriter.Write(ZShort(Icol, JRow))
            Next
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Needs OpenRead first so fsBIL and the header are set. Any NBITS other than 8, 16 or 32 loads
    ''' nothing.
    ''' </summary>
    Public Sub LeeMalla()
        Select Case CabezaBIL.NBITS
            Case 8S
                Me.LeeMallaByte()
            Case 16S
                Me.LeeMallaShort()
            Case 32S
                Me.LeeMallaInt()
        End Select
    End Sub

#Region " Lectura "


    Private Sub LeeMallaInt()
        Dim binReader As New BinaryReader(fsBIL)
        Dim Icol As Integer
        Dim JRow As Integer
        ' A fresh array is allocated on every load, so earlier edits in memory are lost.
        Me.ZInt = New Integer(0 To CabezaBIL.NCOLS, 0 To CabezaBIL.NROWS) {}
        fsBIL.Position = 0
        For JRow = 1 To CabezaBIL.NROWS
            For Icol = 1 To CabezaBIL.NCOLS
                ZInt(Icol, JRow) = binReader.ReadInt32
                ' BinaryReader reads little-endian; for "M" order the value is byte-swapped by
                ' NetworkToHostOrder.
                If CabezaBIL.BYTEORDER = "M" Then ZInt(Icol, JRow) = Net.IPAddress.NetworkToHostOrder(ZInt(Icol, JRow))
            Next
        Next
    End Sub
    Private Sub LeeMallaShort()
        Dim binReader As New BinaryReader(fsBIL)
        Dim Icol As Integer
        Dim JRow As Integer
        Me.ZShort = New Short(0 To CabezaBIL.NCOLS, 0 To CabezaBIL.NROWS) {}
        fsBIL.Position = 0
        For JRow = 1 To CabezaBIL.NROWS
            For Icol = 1 To CabezaBIL.NCOLS
                ZShort(Icol, JRow) = binReader.ReadInt16
                If CabezaBIL.BYTEORDER = "M" Then ZShort(Icol, JRow) = Net.IPAddress.NetworkToHostOrder(ZShort(Icol, JRow))
            Next
        Next

    End Sub
    ''' <summary>
    ''' Single bytes have no byte order, so no swap is applied.
    ''' </summary>
    Private Sub LeeMallaByte()
        Dim binReader As New BinaryReader(fsBIL)
        Dim Icol As Integer
        Dim JRow As Integer
        Me.ZByte = New Byte(0 To CabezaBIL.NCOLS, 0 To CabezaBIL.NROWS) {}
        fsBIL.Position = 0
        For JRow = 1 To CabezaBIL.NROWS
            For Icol = 1 To CabezaBIL.NCOLS
                ZByte(Icol, JRow) = binReader.ReadByte
            Next
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Resetting OpenMode to 0 makes both the write and random-read guards refuse until the map is
    ''' reopened.
    ''' </summary>
    Public Sub Close()
        fsBIL.Close()
        ArchivoBase = ""
        Me.OpenMode = CType(0, Microsoft.VisualBasic.OpenMode)
        ReDim ZByte(-1, 1)
        ReDim ZShort(-1, -1)
        ReDim ZInt(-1, -1)
    End Sub
    ''' <summary>
    ''' Adds to the live array for the current NBITS. The Object is converted with CByte, CShort or
    ''' CInt, which throw when the value falls outside that type's range.
    ''' </summary>
    Public Sub AddToPoint(ByVal Icol As Integer, ByVal JRow As Integer, ByVal Valor As Object)
        Select Case CabezaBIL.NBITS
            Case 8
                ZByte(Icol, JRow) += CByte(Valor)
            Case 16
                ZShort(Icol, JRow) += CShort(Valor)
            Case 32
                ZInt(Icol, JRow) += CInt(Valor)
        End Select
    End Sub
    ''' <summary>
    ''' Returns the boxed cell from the in-memory grid; any NBITS other than 8, 16 or 32 gives
    ''' Nothing, which CDbl in GetZ turns into 0.
    ''' </summary>
    Public Function GetPoint(ByVal ICol As Integer, ByVal JRow As Integer) As Object
        Select Case CabezaBIL.NBITS
            Case 8
                Return ZByte(ICol, JRow)
            Case 16
                Return ZShort(ICol, JRow)
            Case 32
                Return ZInt(ICol, JRow)
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads one cell straight from disk without LeeMalla, so it works right after OpenRead.
    ''' </summary>
    Public Function GetPointRandom(ByVal ICol As Integer, ByVal JRow As Integer) As Object
        If OpenMode <> Microsoft.VisualBasic.OpenMode.Input Then
            MsgBox("Trying to read from a BIL file that has not been opened", MsgBoxStyle.Critical)
            Return Nothing
        End If
        If ICol > CabezaBIL.NCOLS Or JRow > CabezaBIL.NROWS Then
            MsgBox("Given point is out of bounds", MsgBoxStyle.Critical)
            Return Nothing
        End If

        ' Only little-endian grids are served here, since no swap is applied after reading.
        If CabezaBIL.BYTEORDER <> "I" Then
            MsgBox("Not prepared to read BigEndian order", MsgBoxStyle.Critical)
            Return Nothing
        End If

        Dim binReader As New BinaryReader(fsBIL)
        Dim Indice As Integer
        Dim Pos As Integer
        Dim R As New Object
        ' Example: NCOLS 896, row 2, column 3 at 16 bits gives Indice = 896 + 3 = 899 and Pos =
        ' 898*2 = 1796.
        Indice = (JRow - 1) * CabezaBIL.NCOLS + ICol
        Pos = (Indice - 1) * (CabezaBIL.NBITS \ 8)
        fsBIL.Position = Pos
        Select Case CabezaBIL.NBITS
            Case 8
                R = binReader.ReadByte()
            Case 16
                R = binReader.ReadInt16()
            Case 32
                R = binReader.ReadInt32()
        End Select

        Return R
    End Function
    ''' <summary>
    ''' Returns -100000 for points outside the grid. Closest and LowerBounds return one cell, while
    ''' BiCuadratic blends the cell found with its right, lower and diagonal neighbours.
    ''' </summary>
    Public Function GetZ(ByVal X As Double, ByVal Y As Double, ByVal Tipo As TipoInterpolacion) As Double
        Dim Indices As Point = Me.SacaIndices(X, Y, Tipo)
        Dim DX, DY, DXm, DYm, W1, W2, W3, W4 As Double
        Dim P2, P3, P4 As Point
        Dim Z1, Z2, Z3, Z4 As Double
        Dim XCelda, YCelda As Double
        If Indices.X = 0 Or Indices.Y = 0 Then Return -100000
        Select Case Tipo
            Case TipoInterpolacion.Closest, TipoInterpolacion.LowerBounds
                Return CDbl(GetPoint(Indices.X, Indices.Y))

            Case TipoInterpolacion.BiCuadratic
                '
                ' creamos cuerpos
                '
                XCelda = Me.CabezaBLW.X0 + (Indices.X - 1) * Me.CabezaBLW.DX
                YCelda = Me.CabezaBLW.Y0 + (Indices.Y - 1) * Me.CabezaBLW.DY
                ' Fractions are divided by the signed steps, so with a negative DY a point south
                ' of the cell centre still gets a positive fraction.
                DX = (X - XCelda) / Me.CabezaBLW.DX
                DY = (Y - YCelda) / Me.CabezaBLW.DY
                DXm = 1 - DX
                DYm = 1 - DY
                P2.X = Indices.X + 1
                P2.Y = Indices.Y
                P3.X = Indices.X + 1
                P3.Y = Indices.Y + 1
                P4.X = Indices.X
                P4.Y = Indices.Y + 1
                Z1 = CDbl(GetPoint(Indices.X, Indices.Y))
                Z2 = CDbl(GetPoint(P2.X, P2.Y))
                Z3 = CDbl(GetPoint(P3.X, P3.Y))
                Z4 = CDbl(GetPoint(P4.X, P4.Y))
                ' The four weights sum to 1. With DX 0.25 and DY 0.5: W1 0.375, W2 0.125, W3
                ' 0.125, W4 0.375.
                W1 = DXm * DYm
                W2 = DX * DYm
                W3 = DX * DY
                W4 = DXm * DY
                Return Z1 * W1 + Z2 * W2 + Z3 * W3 + Z4 * W4

        End Select
    End Function
    ''' <summary>
    ''' Writes into the in-memory array only; nothing reaches disk until Escribe.
    ''' </summary>
    Public Sub PutPoint(ByVal Icol As Integer, ByVal Jrow As Integer, ByVal Value As Object)
        Select Case CabezaBIL.NBITS
            Case 8S
                ZByte(Icol, Jrow) = CByte(Value)
            Case 16S
                ZShort(Icol, Jrow) = CShort(Value)
            Case 32S
                ZInt(Icol, Jrow) = CInt(Value)
        End Select
    End Sub
    ''' <summary>
    ''' Maps world coordinates to 1-based column and row. It returns (0,0) when the point is
    ''' outside, and also for a Tipo other than the three handled, since R stays at its default.
    ''' </summary>
    Public Function SacaIndices(ByVal X As Double, ByVal Y As Double, ByVal Tipo As TipoInterpolacion) As Point
        Dim X0, Y0, DX, DY As Double
        Dim ICol, JRow As Integer
        Dim R As Point
        DX = Me.CabezaBLW.DX
        DY = Me.CabezaBLW.DY
        X0 = Me.CabezaBLW.X0
        Y0 = Me.CabezaBLW.Y0
        If Not Me.Inside(X, Y) Then
            R = New Point(0, 0)
            Return R
        End If
        Select Case Tipo
            Case TipoInterpolacion.BiCuadratic, TipoInterpolacion.LowerBounds
                ' Example: X0 100, DX 10, X 126 gives 2.6, truncated to 2, so column 3.
                ICol = CInt(Int(((X - X0) / DX)) + 1)
                JRow = CInt(Int(((Y - Y0) / DY)) + 1)
                If ICol < 1 Then ICol = 1
                If JRow < 1 Then JRow = 1
                '
                ' correct against this grid
                '
                If ICol > CabezaBIL.NCOLS - 1 Then ICol = CabezaBIL.NCOLS - 1
                If JRow > CabezaBIL.NROWS - 1 Then JRow = CabezaBIL.NROWS - 1
                R = New Point(ICol, JRow)
            Case TipoInterpolacion.Closest
                ' CInt rounds instead, so the same X 126 gives 3, then column 4; exact halves
                ' round to even.
                ICol = CInt(((X - X0) / DX)) + 1
                JRow = CInt(((Y - Y0) / DY)) + 1
                If ICol < 1 Then ICol = 1
                If JRow < 1 Then JRow = 1
                '
                ' correct against this grid
                '
                If ICol > CabezaBIL.NCOLS Then ICol = CabezaBIL.NCOLS
                If JRow > CabezaBIL.NROWS Then JRow = CabezaBIL.NROWS
                R = New Point(ICol, JRow)
        End Select
        Return R
    End Function

    ''' <summary>
    ''' A product of the two offsets that is zero or negative means the value lies between the first
    ''' and last cell centres, whatever the sign of the step. Edges count as inside.
    ''' </summary>
    Public Function Inside(ByVal X As Double, ByVal Y As Double) As Boolean
        Dim XM As Double = Me.CabezaBLW.X0 + (Me.CabezaBIL.NCOLS - 1) * Me.CabezaBLW.DX
        ' Example: X0 330007.5, XM 343432.5, X 330000 gives (-7.5)*(-13432.5) > 0, so the point is
        ' outside.
        If (X - Me.CabezaBLW.X0) * (X - XM) > 0 Then Return False
        Dim YM As Double = Me.CabezaBLW.Y0 + (Me.CabezaBIL.NROWS - 1) * Me.CabezaBLW.DY
        If (Y - Me.CabezaBLW.Y0) * (Y - YM) > 0 Then Return False
        Return True
    End Function
End Class
