Imports System.IO
Imports System.Drawing

Imports Crisis.Geometry
Imports System.Net

''' <summary>
''' One instance holds one shapefile triple at a time. The fields below are reused by each Open
''' call, and Campos and the record holders are 1-based, with slot 0 left unused.
''' </summary>
<Serializable()> <CLSCompliant(True)> Public Class Shape


    ''' <summary>
    ''' FileLength in both .shp and .shx headers counts 16-bit words, not bytes: the constructor's
    ''' 50 is the 100-byte header alone.
    ''' </summary>
    Private HeaderSHP As New SHPHeader(0)
    Private HeaderSHX As New SHPHeader(0)
    Private HeaderDBF As New DBFHeader()
    ''' <summary>
    ''' Field descriptors indexed from 1, so NumCampos is UBound(Campos) and Campos(0) stays empty.
    ''' </summary>
    Private Campos() As DBFFieldDescriptor
    ''' <summary>
    ''' Maps a record number (1-based Integer key) to the start of that record in the .shp, in
    ''' 16-bit words. OffsetRecordSHP reads it and LeeRecordSHP doubles it to get a byte position.
    ''' It is filled from the .shx on open and by AddRecord during creation.
    ''' </summary>
    Private Pointer As New Hashtable()
    Private fsSHP As FileStream
    Private fsSHX As FileStream
    Private fsDBF As FileStream
    Private BaseFile As String
    ''' <summary>
    ''' The last record read or written. Each LeeRecord call sets it to its index, AddRecord
    ''' increments it before writing, and ReplaceCurrentDBFRecord writes the .dbf row at this
    ''' position.
    ''' </summary>
    Private mvarCurrentRecord As Integer
    Private mvarRecordSHP As ShapeRecord
    Private mvarRecordDBF As DBFRecord
    ''' <summary>
    ''' Input after OpenRead, Append after OpenReadWrite, Output after OpenCreate. Close sets it to
    ''' 0, which matches none of the three.
    ''' </summary>
    Private OpenMode As OpenMode

    ''' <summary>
    ''' Field name to 1-based field index. Hashtable.Add throws on a repeated name, so a table with
    ''' duplicate field names cannot be opened or created.
    ''' </summary>
    Private mvarIndex As New Hashtable()


#Region " Encapsulated properties "

    Public ReadOnly Property FileName() As String
        Get
            Return BaseFile
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for 0 or any index past the last field instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property Field(ByVal index As Integer) As DBFFieldDescriptor
        Get
            If index <= NumCampos And index >= 1 Then
                Return Campos(index)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property ShapeType() As Integer
        Get
            Return HeaderSHP.ShapeType
        End Get
    End Property

    Public ReadOnly Property RecordSHP() As ShapeRecord
        Get
            Return mvarRecordSHP
        End Get
    End Property

    Public ReadOnly Property RecordDBF() As DBFRecord
        Get
            Return mvarRecordDBF
        End Get
    End Property


    Public ReadOnly Property RecordLength() As Integer
        Get
            Return HeaderDBF.RecordLength
        End Get
    End Property

    Public ReadOnly Property CurrentRecord() As Integer
        Get
            Return mvarCurrentRecord
        End Get
    End Property


    Public ReadOnly Property NumCampos() As Integer
        Get
            ' Campos is Nothing until a file is opened or created, so the count is 0 then. A
            ' header declaring no fields gives ReDim Campos(0), which also yields 0.
            If Campos Is Nothing Then
                Return 0
            Else
                Return UBound(Campos)
            End If
        End Get
    End Property

    Public ReadOnly Property NumRecords() As Integer
        Get
            ' While creating, AddRecord keeps this equal to the number of records added so far.
            Return HeaderDBF.NumRecords
        End Get
    End Property


#End Region


#Region "Opening and closing files"

    ' ------------------------------------------------------------------------------ 
    '       OPEN SHAPE FILES FOR READING AND WRITING
    ' ------------------------------------------------------------------------------ 

    Public Function OpenReadWrite(ByVal ArchivoBase As String) As Boolean
        ' Only the .dbf gets read-write access; .shp and .shx stay read-only. The resulting Append
        ' mode lets ReplaceCurrentDBFRecord rewrite attributes, while AddRecord still refuses.
        Return OpenReadOpenWrite(ArchivoBase, FileAccess.ReadWrite)
    End Function

    ' ------------------------------------------------------------------------------ 
    '       OPEN SHAPE FILES FOR READING
    ' ------------------------------------------------------------------------------ 

    Public Function OpenRead(ByVal ArchivoBase As String) As Boolean
        ' Read-only open. OpenMode ends as Input, under which both ReplaceCurrentDBFRecord and
        ' AddRecord refuse.
        Return OpenReadOpenWrite(ArchivoBase, FileAccess.Read)
    End Function

    ' ------------------------------------------------------------------------------ 
    '       OPEN SHAPE FILES
    ' ------------------------------------------------------------------------------ 

    Private Function OpenReadOpenWrite(ByVal Archivo As String, ByVal Modo As IO.FileAccess) As Boolean

        ' One index record is reused for every .shx entry. Only its two Integer fields are stored
        ' into Pointer.
        Dim IndiceRec As New SHPIndexRecord
        Dim NumRecordsSHX, NumRecordsDB As Integer
        Dim FileSHP, FileSHX, FileDBF, BaseName As String
        Dim i As Integer


        ' Stripping the extension lets the caller pass the base name or any of the three file
        ' names. For example, "C:\data\roads.dbf" becomes "C:\data\roads".
        BaseName = QuitaExtension(Archivo)

        FileSHP = BaseName & ".shp"

        FileSHX = BaseName & ".shx"
        FileDBF = BaseName & ".dbf"

        ' Returns False before any stream is opened if one of the three files is missing.
        If Not File.Exists(FileSHP) Then Return False
        If Not File.Exists(FileSHX) Then Return False
        If Not File.Exists(FileDBF) Then Return False

        ' Geometry and index are always opened read-only here. Only the .dbf follows the requested
        ' access.
        fsSHP = New FileStream(FileSHP, FileMode.Open, FileAccess.Read)
        fsSHX = New FileStream(FileSHX, FileMode.Open, FileAccess.Read)
        fsDBF = New FileStream(FileDBF, FileMode.Open, Modo)

        ' ahora los leemos, o crea una sola cabecera para los 
        ' archivos shp y shx?

        HeaderDBF.Lee(fsDBF)
        ' Each header reader seeks to 0 itself. The .dbf is left just past its 32-byte header,
        ' where the field descriptors are read from, and the .shx just past its header, where the
        ' index entries begin. The loops below read sequentially from those positions.
        HeaderSHP.Lee(fsSHP)
        HeaderSHX.Lee(fsSHX)

        ' Each .shx entry is 8 bytes, or 4 words, after the 50-word header. A FileLength of 70
        ' words gives (70 - 50) \ 4 = 5 records.
        NumRecordsSHX = (HeaderSHX.FileLength - 50) \ 4

        NumRecordsDB = HeaderDBF.NumRecords
        ' The .shx and .dbf must agree on the record count. The declared .shx length in bytes must
        ' fit the real file, and a .dbf row needs at least the deletion byte. The header needs at
        ' least 33 bytes (32 plus the terminator), and header plus rows must fit the .dbf. CLng
        ' keeps the products from overflowing Integer: 97 + 1000 × 50 needs 50097 bytes.
        If NumRecordsSHX <> NumRecordsDB OrElse NumRecordsSHX < 0 _
            OrElse CLng(HeaderSHX.FileLength) * 2 > fsSHX.Length _
            OrElse HeaderDBF.RecordLength < 1 _
            OrElse HeaderDBF.HeaderStructureLength < 33 _
            OrElse CLng(HeaderDBF.HeaderStructureLength) + CLng(NumRecordsDB) * CLng(HeaderDBF.RecordLength) > fsDBF.Length Then
            fsSHP.Close()
            fsSHX.Close()
            fsDBF.Close()
            Return False
        End If

        ' Set before the reads below, because LeeRecordDBF and LeeRecordSHP refuse to run while
        ' OpenMode is still Output from an earlier OpenCreate.
        OpenMode = OpenMode.Input

        ' leemos los campos
        Dim ncampos As Integer
        ' al definir la estructura de DBF como una class
        ' se resuelve automaticamente
        ' leemos el numero de campos

        ncampos = (HeaderDBF.HeaderStructureLength - 32 - 1) \ 32
        mvarIndex = New Hashtable()

        ' ncampos is the header length minus the 32-byte header and the 1-byte terminator, in
        ' 32-byte descriptors. A 97-byte header gives (97 - 33) \ 32 = 2 fields.
        ReDim Campos(ncampos)
        For i = 1 To ncampos
            ' A placeholder descriptor is created and then overwritten by Lee from the current
            ' .dbf position, which advances one descriptor per pass.
            Campos(i) = New DBFFieldDescriptor(" ", "C"c, 1, 0)
            Campos(i).Lee(fsDBF)
            mvarIndex.Add(Campos(i).Nombre, i)
        Next

        ' LeeRecordDBF slices each row by the field lengths. If they add up to more than the
        ' declared row length, the Substring calls would run past the characters read, so the file
        ' is rejected.
        If ComputeRecordLength() > HeaderDBF.RecordLength Then
            fsSHP.Close()
            fsSHX.Close()
            fsDBF.Close()
            Return False
        End If

        ' Cleared so that reopening with the same instance does not hit duplicate keys.
        Pointer.Clear()
        For i = 1 To NumRecordsSHX
            IndiceRec.Lee(fsSHX)
            ' The offset is in words; doubled, it must still lie inside the .shp file.
            If IndiceRec.Offset < 0 OrElse CLng(IndiceRec.Offset) * 2 > fsSHP.Length Then
                fsSHP.Close()
                fsSHX.Close()
                fsDBF.Close()
                Return False
            End If
            Pointer.Add(i, IndiceRec.Offset)
        Next

        ' Fresh holders for the current record. LeeRecordDBF resizes the value array to NumCampos,
        ' so the 0 here is only a starting size.
        mvarRecordSHP = New ShapeRecord(0)
        mvarRecordDBF = New DBFRecord(True, 0)

        ' A file with no records has no record 1 to read.
        If NumRecordsSHX > 0 Then
            LeeRecordSHP(1)
            LeeRecordDBF(1)
        End If

        BaseFile = BaseName
        If Modo = FileAccess.Read Then
            OpenMode = OpenMode.Input
        Else
            OpenMode = OpenMode.Append
        End If
        Return True

    End Function

    ' ------------------------------------------------------------------------------ 
    '       SHAPE FILE CREATION
    ' ------------------------------------------------------------------------------ 
    Public Sub OpenCreate(ByVal ArchBase As String,
                  ByVal TipoShape As Integer,
                  ByVal newCampo() As DBFFieldDescriptor)

        Dim FileName_dbf, FileName_shp, FileName_shx As String
        Dim HeaderSize As Integer, RecSize As Integer, i, n As Integer
        Dim nYY, nMM, nDD As Byte

        FileName_dbf = ArchBase & ".dbf"
        FileName_shp = ArchBase & ".shp"
        FileName_shx = ArchBase & ".shx"

        ' newCampo is read from index 1, like Campos, so its element 0 is ignored.
        n = UBound(newCampo)
        mvarIndex = New Hashtable()

        For i = 1 To n
            Me.AddCampo(newCampo(i).Nombre, newCampo(i).FieldType, newCampo(i).FieldLength, newCampo(i).DecimalCount)
            mvarIndex.Add(newCampo(i).Nombre, i)
        Next


        ' Includes the one-byte deletion flag, so fields of lengths 10 and 8 give 19.
        RecSize = ComputeRecordLength()

        ' 32 bytes of header, 32 per field descriptor and 1 terminator byte: two fields give 97.
        ' This is the layout that OpenReadOpenWrite decodes back into a field count.
        HeaderSize = (NumCampos + 1) * 32 + 1
        nYY = Today.Year - 1900
        nMM = Today.Month
        nDD = Today.Day

        ' NumRecords starts at 0. AddRecord raises it, and Close writes the final value.
        HeaderDBF = New DBFHeader(nYY, nMM, nDD, 0, HeaderSize, RecSize)
        HeaderSHP = New SHPHeader(TipoShape)
        HeaderSHX = New SHPHeader(TipoShape)

        ' ahora abre los archivos para escritura
        File.Delete(FileName_shp)
        File.Delete(FileName_shx)
        File.Delete(FileName_dbf)

        ' FileMode.Create with write-only access: until Close, this object cannot read back what
        ' it writes.
        fsSHP = New FileStream(FileName_shp, FileMode.Create, FileAccess.Write)
        fsSHX = New FileStream(FileName_shx, FileMode.Create, FileAccess.Write)
        fsDBF = New FileStream(FileName_dbf, FileMode.Create, FileAccess.Write)

        ' ahora escribe cabeceras dummy
        HeaderDBF.Escribe(fsDBF)
        ' The headers only reserve their space now. The .dbf placeholder is just the 32-byte
        ' header, and the descriptors after it are written by Close. Rows are placed by
        ' OffsetRecordDBF from HeaderStructureLength, which already leaves room for them.
        HeaderSHP.Escribe(fsSHP)
        HeaderSHX.Escribe(fsSHX)
        BaseFile = ArchBase
        ' Starting at 0 makes the first AddRecord write record 1.
        mvarCurrentRecord = 0
        mvarRecordSHP = New ShapeRecord(TipoShape)
        mvarRecordDBF = New DBFRecord(True, n)
        OpenMode = OpenMode.Output
        Pointer.Clear()
    End Sub

    ' ------------------------------------------------------------------------------ 
    '       QUITA LA EXTENSION DE UN NOMBRE DE ARCHIVO
    ' ------------------------------------------------------------------------------ 
    Private Function QuitaExtension(ByVal A As String) As String

        Dim PosPunto As Integer

        ' Only a "." after the last folder separator starts the extension.
        PosPunto = InStrRev(A, ".")
        ' A dot at or before the last "\" or "/" belongs to a folder, and InStrRev returns 0 when
        ' there is no dot. In both cases the name is returned unchanged. For example,
        ' "C:\v1.2\roads" stays whole and "roads.shp" becomes "roads".
        If PosPunto <= Math.Max(InStrRev(A, "\"), InStrRev(A, "/")) Then Return A
        Return Mid(A, 1, PosPunto - 1)

    End Function

    ' ------------------------------------------------------------------------------ 
    '       CLOSE SHAPE FILES
    ' ------------------------------------------------------------------------------ 
    Public Sub Close()

        ' Only files being created need their headers finished. In Input and Append mode the
        ' streams are only closed.
        If OpenMode = OpenMode.Output Then
            Dim EOF As Byte = Convert.ToByte("1A", 16)
            Dim EOT As Byte = Convert.ToByte("0D", 16)
            Dim i As Integer
            Dim bw As BinaryWriter

            bw = New BinaryWriter(fsDBF)

            ' The header is rewritten in place. The descriptors follow it sequentially, and the 0D
            ' byte after them ends the header block, which is the +1 counted in HeaderSize.
            fsDBF.Position = 0

            HeaderDBF.Escribe(fsDBF)
            For i = 1 To NumCampos
                Campos(i).Escribe(fsDBF)
            Next
            bw.Write(EOT)
            ' The 1A byte goes straight after the last row. OffsetRecordDBF(NumRecords + 1) is
            ' where a next row would start.
            fsDBF.Position = OffsetRecordDBF(NumRecords + 1)
            bw.Write(EOF)
            ' Both Escribe methods seek to 0 themselves. They overwrite the placeholders with the
            ' lengths and boxes accumulated by AddRecord.
            HeaderSHP.Escribe(fsSHP)
            HeaderSHX.Escribe(fsSHX)
        End If

        fsSHP.Close()
        fsSHX.Close()
        fsDBF.Close()

        ' Clearing the mode means a later call to Close does not try to rewrite headers.
        OpenMode = 0

    End Sub


#End Region

#Region "Replace and Create Records"

    ' ------------------------------------------------------------------------------ 
    '       REPLACE A DBF RECORD
    ' ------------------------------------------------------------------------------ 

    Public Function ReplaceCurrentDBFRecord(ByVal DBFRec As DBFRecord) As Boolean

        Dim Offset As Long

        ' Only OpenReadWrite opens the .dbf with write access, which is what Append mode records.
        If OpenMode <> OpenMode.Append Then
            MsgBox("Trying to replace a dbf record file not opened in append mode. No record was replaced",
                   MsgBoxStyle.Critical)
            Return False
        End If

        ' A record with a different field count would not fit the row layout, so it is refused
        ' without a message.
        If DBFRec.NumCampos <> Me.NumCampos Then Return False

        ' Writes over whichever row was read or written last. Callers therefore read the target
        ' record first, for example with LeeRecordDBF.
        Offset = OffsetRecordDBF(mvarCurrentRecord)
        fsDBF.Position = Offset
        Call WriteRecordDBF(DBFRec)

        mvarRecordDBF = DBFRec
        Return True
    End Function

    ' ------------------------------------------------------------------------------ 
    '       ADD A NEW SHAPE RECORD
    ' ------------------------------------------------------------------------------ 
    Public Sub AddRecord(ByVal DBFRec As DBFRecord, ByVal SHPRec As ShapeRecord)

        ' Only OpenCreate opens the .shp and .shx for writing; OpenReadWrite leaves them read-only.
        If OpenMode <> OpenMode.Output Then
            MsgBox("Trying to write in a SHP file opened in read mode. No record was added",
                   MsgBoxStyle.Critical)
            Return
        End If

        Dim IndiceRec As New SHPIndexRecord
        Dim Offset, OffsetIndex As Long
        Dim ShapeOffset, ActualFileLength As Integer

        ' Records are numbered from 1, so the first call writes row 1, .shx entry 1 and Pointer
        ' key 1.
        mvarCurrentRecord += 1

        ' With a 97-byte header and 21-byte rows, record 3 starts at 97 + 2 × 21 = 139.
        Offset = OffsetRecordDBF(mvarCurrentRecord)
        fsDBF.Position = Offset
        Call WriteRecordDBF(DBFRec)

        ' The current .shp length in words is where the new record starts. It is read before the
        ' length is raised below.
        ActualFileLength = HeaderSHP.FileLength

        ' 100-byte header plus 8 bytes per entry, so record 3 goes at byte 116.
        OffsetIndex = OffsetRecordSHX(mvarCurrentRecord)

        IndiceRec.Offset = ActualFileLength
        IndiceRec.ContentLength = SHPRec.ContentLength()
        fsSHX.Position = OffsetIndex
        IndiceRec.Escribe(fsSHX)

        ' Word offset to byte offset: the first record, at 50 words, is written at byte 100.
        ShapeOffset = 2 * ActualFileLength
        fsSHP.Position = ShapeOffset
        SHPRec.Escribe(fsSHP, mvarCurrentRecord)

        ' If the first Add throws, finalizers are run and a collection is forced before one more
        ' attempt. A second failure propagates to the caller.
        Try
            Pointer.Add(mvarCurrentRecord, ActualFileLength)
        Catch ex As Exception
            Try
                GC.WaitForPendingFinalizers()
                GC.Collect()
            Catch
            End Try
            Pointer.Add(mvarCurrentRecord, ActualFileLength)
        End Try


        HeaderDBF.NumRecords = mvarCurrentRecord

        ' Each .shp record adds its content plus a 4-word (8-byte) record header. Each .shx entry
        ' adds 4 words.
        HeaderSHP.FileLength += SHPRec.ContentLength() + 4
        ' The header box grows to cover the new record, starting from the ±1.0E+20 values set by
        ' the constructor.
        HeaderSHP.Box.JoinWith(SHPRec.Box)

        HeaderSHX.FileLength += 4
        HeaderSHX.Box.JoinWith(SHPRec.Box)

        ' Iguala brings RecordSHP and RecordDBF in line with the record just written, so they
        ' reflect the last addition.
        mvarRecordSHP.Iguala(SHPRec)
        mvarRecordDBF.Iguala(DBFRec)

    End Sub

    Public Function CreateDBFRecord(ByVal DeletionFlag As Byte,
                            ByVal newValores() As Object,
                            ByVal NCampos As Integer) As DBFRecord

        Dim j As Integer

        ' NCampos only sizes the record. The copy loop runs over this shapefile's NumCampos and
        ' reads newValores from index 1.
        Dim NuevoRecord As New DBFRecord(DeletionFlag, NCampos)
        For j = 1 To NumCampos
            NuevoRecord.mvarValor(j) = newValores(j)
        Next

        Return NuevoRecord
    End Function


#End Region

#Region "Read Records"

    ' ------------------------------------------------------------------------------ 
    '       READ THE SHAPE AND DBF RECORD AT POSITION num
    ' ------------------------------------------------------------------------------ 
    Public Sub LeeRecord(ByVal index As Integer)

        ' Both reads set CurrentRecord to index. The .dbf is read first, then the geometry.
        Call LeeRecordDBF(index)
        Call LeeRecordSHP(index)

    End Sub


    ' ------------------------------------------------------------------------------ 
    '       READ THE DBF RECORD AT POSITION num
    ' ------------------------------------------------------------------------------ 


    Public Sub LeeRecordDBF(ByVal index As Integer)

        If OpenMode = OpenMode.Output Then
            MsgBox("Trying to read in a DB file opened in create mode. No record was read",
                   MsgBoxStyle.Critical)
            Return
        End If

        Dim bs As BinaryReader
        Dim j, FieldPosition, RecordLengthdb As Integer
        ' Read in the code page that WriteRecordDBF writes through Asc.
        bs = New BinaryReader(fsDBF, System.Text.Encoding.Default)

        ' Values are indexed from 1 to match Campos.
        ReDim mvarRecordDBF.mvarValor(NumCampos)

        mvarCurrentRecord = index
        fsDBF.Position = OffsetRecordDBF(index)
        ' The row length minus the deletion byte that is read separately just below.
        RecordLengthdb = HeaderDBF.RecordLength - 1

        Dim cadena = New Char(RecordLengthdb - 1) {}
        mvarRecordDBF.DeletionFlag = bs.ReadByte()

        ' Field offsets below are counted in chars. They match the byte layout only when the
        ' encoding maps each byte to one char.
        cadena = bs.ReadChars(RecordLengthdb)

        Dim Pal As String = New String(cadena)
        FieldPosition = 0
        For j = 1 To NumCampos
            ' Fields are sliced in order. Lengths 10 and 8 take chars 0 to 9 and 10 to 17. The raw
            ' padded text is stored; GetCurrentValueOfField does the trimming and conversion.
            mvarRecordDBF.mvarValor(j) = Pal.Substring(FieldPosition, Campos(j).FieldLength)
            FieldPosition += Campos(j).FieldLength
        Next j
    End Sub


    ' ------------------------------------------------------------------------------ 
    '       READ THE SHAPE RECORD AT POSITION num in the SHX file
    ' ------------------------------------------------------------------------------ 
    Public Sub LeeRecordSHP(ByVal index As Integer)

        If OpenMode = OpenMode.Output Then
            MsgBox("Trying to read in a SHP file opened in create mode. No record was added",
                   MsgBoxStyle.Critical)
            Return
        End If

        Dim ShapeOffSet As Long
        ' Pointer holds word offsets, so the byte position is twice that. An index that is not in
        ' Pointer looks up as Nothing, which CLng turns into 0, the start of the file.
        ShapeOffSet = OffsetRecordSHP(index) * 2
        fsSHP.Position = ShapeOffSet
        mvarCurrentRecord = index
        ' Types 1, 3, 5, 8, 11, 13, 15, 18 and 25 are read, PolygonM without its optional M values.
        ' Any other type leaves RecordSHP as Nothing.
        Select Case HeaderSHP.ShapeType
            Case TiposShape.Point
                mvarRecordSHP.LeePoint(fsSHP)
            Case TiposShape.PolyLine, TiposShape.Polygon, TiposShape.PolygonM 'Polygons and polylines
                mvarRecordSHP.LeePolygonPolyLine(fsSHP)
            Case TiposShape.MultiPoint
                mvarRecordSHP.LeeMultiPoint(fsSHP)
            Case TiposShape.PointZ ' Z-Shapes
                mvarRecordSHP.LeePointZ(fsSHP)
            Case TiposShape.MultiPointZ
                mvarRecordSHP.LeeMultiPointZ(fsSHP)
            Case TiposShape.PolyLineZ, TiposShape.PolygonZ
                mvarRecordSHP.LeePolygonPolylineZ(fsSHP)
            Case Else
                mvarRecordSHP = Nothing
        End Select

    End Sub


#End Region

#Region "Adding Fields"

    ' ------------------------------------------------------------------------------ 
    '       AGREGE UNA NUEVO CAMPO A LOS DATOS ALFANUMERICOS
    ' ------------------------------------------------------------------------------ 

    Private Sub AddCampo(ByVal Name As String, ByVal Tipo As Char, ByVal Longitud As Byte, ByVal DC As Byte)

        Dim n As Integer

        n = NumCampos
        ' ReDim Preserve keeps slot 0 unused. When Campos is still Nothing, NumCampos is 0 and the
        ' first field lands in Campos(1).
        ReDim Preserve Campos(n + 1)
        Campos(n + 1) = New DBFFieldDescriptor(Name, Tipo, Longitud, DC)

    End Sub

#End Region

    Private Sub WriteRecordDBF(ByVal Rec As DBFRecord)

        Dim i, j As Integer
        Dim sVal As String = ""
        Dim mibyte As Byte
        Dim bw As BinaryWriter

        bw = New BinaryWriter(fsDBF)
        ' A row is the deletion byte followed by each field's text, one byte per character.
        bw.Write(Rec.DeletionFlag)

        For i = 1 To NumCampos

            sVal = Formatea(Rec.mvarValor(i), i)
            For j = 1 To Campos(i).FieldLength
                ' Formatea always returns exactly FieldLength characters, so Mid never yields an
                ' empty string here.
                mibyte = CByte(Asc(Mid(sVal, j, 1)))
                bw.Write(mibyte)
            Next j
        Next i
    End Sub

    ' This function returns the value of a field
    ' given the current record position
    Public Function GetCurrentValueOfField(ByVal fieldName As String, Optional ByVal forceNumericResult As Boolean = False) As Object

        Dim NumCampo As Integer
        Dim sValor As String

        ' An unknown name gives no index. GetFieldIndex returns 0 for such names and can be used
        ' to test a name first.
        NumCampo = mvarIndex(fieldName)
        sValor = mvarRecordDBF(NumCampo)

        ' N and F fields, or any field when forced, are parsed with CDbl under the current
        ' culture. A blank value returns the Integer 0 rather than a Double. Other types come back
        ' as the padded raw text.
        If (Campos(NumCampo).FieldType = "N" Or Campos(NumCampo).FieldType = "F" Or forceNumericResult) Then
            If Trim(sValor) = "" Then
                Return 0
            Else
                Return CDbl(sValor)
            End If
        Else
            Return sValor
        End If

    End Function

    ' This function returns the value of a field
    ' given the current record position
    Public Function GetCurrentValueOfField(ByVal index As Integer, Optional ByVal forceNumericResult As Boolean = False) As Object

        Dim sValor As String

        ' Field numbers run from 1 to NumCampos; anything else throws before the record is read.
        If index < 1 Or index > NumCampos Then
            Throw New IndexOutOfRangeException("Desde GetCurrentValueOfField; index= " & index)
        End If

        sValor = mvarRecordDBF(index)

        If (Campos(index).FieldType = "N" Or Campos(index).FieldType = "F" Or forceNumericResult) Then
            If Trim(sValor) = "" Then
                Return 0
            Else
                Return CDbl(sValor)
            End If
        Else
            Return sValor
        End If

    End Function

    ' Writes every record to a BNA text file: polylines part by part, the rest as outlines. The file
    ' is opened here because Visual Basic file numbers belong to the assembly that opens them.
    Public Sub EscribeBNA(ByVal Archivo As String)
        ' Each record is read in turn, so after the loop the last record is current. Polyline
        ' types are written part by part, and every other type through the polygon writer.
        Dim ifile As Integer = FreeFile()
        FileOpen(ifile, Archivo, OpenMode.Output)
        For i As Integer = 1 To NumRecords
            LeeRecordSHP(i)
            If ShapeType = TiposShape.PolyLine Or ShapeType = TiposShape.PolyLineZ Then RecordSHP.EscribePolilineaBNA(ifile) Else RecordSHP.EscribePoligonoBNA(ifile)
        Next
        FileClose(ifile)
    End Sub

    ''' <summary>
    ''' For an opened file this is the box stored in its header. During creation it is the union of
    ''' the records added so far.
    ''' </summary>
    Public Function Bounds() As BoundingBox

        ' ahora actualiza la Bounding Box
        Bounds = HeaderSHP.Box

    End Function


    ' This function computes the area of one or all the shapes in the object
    Public Overloads Function Area(ByVal numObject As Integer, ByVal numPart As Integer, _
                         Optional ByVal degreesToKm2 As Boolean = False) As Double

        Dim Poligonos() As Poligono
        Dim A As Double
        Dim i, j, NumPoly As Integer
        Dim PO, P2 As PointType

        ' Only polygon types have an area; other types return 0 without reading anything.
        Select Case ShapeType
            Case TiposShape.Polygon, TiposShape.PolygonM, TiposShape.PolygonZ
            Case Else
                Return 0.0
        End Select

        Poligonos = ConvertToPolygons(numObject, numPart)

        ' Slot 0 of the result is unused, so an upper bound of 0 means no polygon was produced.
        If UBound(Poligonos) <= 0 Then Return 0.0

        If degreesToKm2 Then
            ' Converts degrees to km2
            For i = 1 To UBound(Poligonos)
                PO = Poligonos(i).Vertice(1)
                For j = 1 To Poligonos(i).Nver
                    P2 = Poligonos(i).Vertice(j).KiloNormaliza(PO)
                    Poligonos(i).AddVertice(j, P2)
                Next j
            Next i
        End If

        ' ya tenemos los polígonos
        A = 0
        ' The areas of all returned polygons are summed: every part of every selected record when
        ' 0 was passed for both numbers.
        For NumPoly = 1 To UBound(Poligonos)
            A += Poligonos(NumPoly).Area(False)
        Next NumPoly
        Return A

    End Function

#Region "Converting the Shape to a bunch of polygons"

    ' This function converts a given part of a given object in the shape file to
    ' a polygon
    ' if numObject=0 converts all objects; if numPart=0 coverts all parts in the numObject
    Public Function ConvertToPolygons(ByVal numObject As Integer, ByVal numPart As Integer) As Poligono()

        Dim i, j, k As Integer
        Dim istart, iend As Integer, kstart, kend As Integer
        ' Slot 0 stays empty; polygons are appended from index 1. Returning this array unchanged
        ' therefore means nothing was converted.
        Dim Poligonos(0) As Poligono

        Dim nom As String, DimPoligonos As Integer
        Dim P_aux As Poligono

        Select Case numObject
            Case 0
                ' convert all objects
                istart = 1
                iend = NumRecords
            Case Is > 0
                ' An object number past the last record, or a negative one, returns the empty
                ' array without reading anything.
                If numObject > NumRecords Then Return Poligonos
                istart = numObject
                iend = numObject
            Case Is < 0
                Return Poligonos
        End Select

        Try

            ' LeeRecordSHP is called for each object, so CurrentRecord ends at the last object
            ' converted.
            For k = istart To iend

                ' lee el record shape k
                LeeRecordSHP(k)


                Select Case numPart
                    Case 0
                        ' convert all parts
                        kstart = 1
                        kend = RecordSHP.NumParts
                    Case Is > 0
                        If numPart > RecordSHP.NumParts Then
                            kstart = 0 : kend = 0
                        Else
                            kstart = numPart : kend = numPart
                        End If
                    Case Is < 0
                        kstart = 0
                        kend = 0
                End Select

                For i = kstart To kend


                    ' we add a new polygon to the array
                    Dim nver As Integer = RecordSHP(i) - 1
                    P_aux = New Poligono(nver)


                    For j = 1 To nver
                        P_aux.AddVertice(j, RecordSHP.GetPoint(j, i))
                    Next j
                    P_aux.PonSentido(-1)

                    ' nombres de polígonos
                    nom = "Polygon " & CStr(k) & "  Part " & CStr(i)
                    ' Names carry the record and part numbers, for example "Polygon 3  Part 2".
                    P_aux.Nombra(nom)

                    ' copy the polygon to the array
                    DimPoligonos = UBound(Poligonos) + 1
                    ReDim Preserve Poligonos(DimPoligonos)
                    Poligonos(DimPoligonos) = New Poligono(nver)
                    Poligonos(DimPoligonos).IgualaCon(P_aux)

                Next i

            Next k

            Return Poligonos

        Catch ex As Exception

            ' A failed read or conversion goes on to the caller, so Area reports no false zero.
            Throw

        End Try


    End Function

#End Region

    ' dada un nombre de campo devuelve el índice asociado
    Public Function GetFieldIndex(ByVal Nombre As String) As Integer
        ' The lookup is exact and case-sensitive. Fields start at 1, so 0 can mean that the name
        ' was not found.
        If mvarIndex.ContainsKey(Nombre) Then
            Return mvarIndex(Nombre)
        Else
            Return 0
        End If
    End Function

    ' The following method rasterizes (converts from vector to raster) one of the fields in a shape,
    ' to the specified Data model array.
    ' The pixels will have a value depending on the value of the field which defines the shape on which it
    ' lays. Also the operation field should be specified: It decides how to treat overlapping shapes.

    ' - SUMA: sum all the values of overlapping shapes covering the pixel
    ' - PROMEDIO: average of overlapping shapes

    Public Function Rasteriza(ByVal ArchBase As String, ByVal Dx As Single, ByVal DY As Single,
                              ByVal Campo As String, ByVal Operacion As String, ByVal FactorDivisivo As Single) As MapaBIL

        Dim mapaResultado As New MapaBIL()
        Dim i As Integer
        Dim NumFieldIndex As Integer
        Dim IOpt As New Point
        Dim CountMatrix(0, 0) As Integer
        ' The operation name is matched case-insensitively.
        Dim OperacionMayus As String = UCase(Operacion)

        ' 1 Only point shapes are rasterized
        If ShapeType <> TiposShape.Point Then Return Nothing

        Dim PuntoShape As PointType
        Dim ValorShape As Single

        ' Any other operation returns Nothing before the output map is created.
        Select Case OperacionMayus
            Case "SUMA", "PROMEDIO"
            Case Else
                Return Nothing
        End Select

        ' 2 we search the field
        NumFieldIndex = 0
        ' Linear search by exact name, giving the same index as mvarIndex would.
        For i = 1 To NumCampos
            If Campos(i).Nombre = Campo Then
                NumFieldIndex = i
                Exit For
            End If
        Next
        If NumFieldIndex = 0 Then Return Nothing

        ' 3 We create the output binary object
        Dim xi, yu, xf, yd As Double
        Dim xinf, yinf As Double
        Dim nx, ny As Integer

        mapaResultado.OpenCreate(ArchBase)

        xi = HeaderSHP.Box.Xmin
        yu = HeaderSHP.Box.Ymax
        xf = HeaderSHP.Box.Xmax
        yd = HeaderSHP.Box.Ymin

        ' One cell per Dx, plus 2 as margin. CInt rounds to the nearest integer with ties to even,
        ' so a span of 10 with Dx 1 gives 12 columns.
        nx = CInt((xf - xi) / Dx + 2)
        ny = CInt((yu - yd) / DY + 2)

        xinf = xi + (nx - 1) * Dx
        yinf = yu - (ny - 1) * DY

        ' 4 We prepare the blank headers
        mapaResultado.LlenaHeaders("I", ny, nx, 32, xi, yu, Dx, -DY)

        ' Counts are needed only for the running mean. ReDim (nx, ny) allows indices 0 to nx and 0
        ' to ny.
        If OperacionMayus = "PROMEDIO" Then
            ReDim CountMatrix(nx, ny)
        End If

        ' 5 for each record in the DBF...
        For i = 1 To NumRecords


            ' READ THE VECTOR RECORD
            LeeRecordSHP(i)
            LeeRecordDBF(i)

            ' Part 0, point 1 is the single point of a Point record. SacaIndices picks the closest
            ' cell for it.
            PuntoShape = RecordSHP.GetPoint(1, 0)
            IOpt = mapaResultado.SacaIndices(PuntoShape.x, PuntoShape.y, TipoInterpolacion.Closest)

            ' The raw field text goes through CSng, so a blank value throws InvalidCastException.
            ' Dividing by a FactorDivisivo of 0 gives infinity, since Single division does not
            ' throw.
            ValorShape = CSng(RecordDBF.mvarValor(NumFieldIndex)) / FactorDivisivo

            Select Case OperacionMayus
                Case "SUMA"
                    ' Each point's value is added to the value already stored in its cell.
                    mapaResultado.AddToPoint(IOpt.X, IOpt.Y, ValorShape)
                Case "PROMEDIO"
                    Dim vAnterior As Single, Vnuevo As Single
                    vAnterior = CSng(mapaResultado.GetPoint(IOpt.X, IOpt.Y))
                    ' This is a running mean, where CountMatrix holds how many points have
                    ' fallen in the cell so far. A previous value 4 with count 1 and a new
                    ' value 6 give (4·1 + 6) / 2 = 5.
                    Vnuevo = (vAnterior * CountMatrix(IOpt.X, IOpt.Y) + ValorShape) / (CountMatrix(IOpt.X, IOpt.Y) + 1)
                    mapaResultado.PutPoint(IOpt.X, IOpt.Y, Vnuevo)
                    ' The count is raised after the new mean is stored, so the next point in this
                    ' cell weights the mean correctly.
                    CountMatrix(IOpt.X, IOpt.Y) += 1
            End Select

        Next

        Return mapaResultado

    End Function


#Region "Utilities"

    ''' <summary>
    ''' The 100-byte main header shared by .shp and .shx. FileCode through FileLength are
    ''' big-endian. NetworkToHostOrder swaps them on a little-endian host, and the same swap is used
    ''' for both reading and writing. Version, ShapeType, the box and the ranges are little-endian.
    ''' </summary>
    Private Class SHPHeader
        Private FileCode, Unused_1, Unused_2, Unused_3, Unused_4, Unused_5 As Integer
        Public FileLength As Integer
        Private Version As Integer
        Public ShapeType As Integer
        Public Box As BoundingBox
        ''' <summary>
        ''' Created files keep the constructor's zeros here, since AddRecord only updates FileLength
        ''' and Box.
        ''' </summary>
        Private Zmin, Zmax, Mmin, Mmax As Double

        ' ------------------------------------------------------------------------------ 
        '       IGUALA UN SHAPE CABECERA A UNA CABECERA NUEVA
        '       Para evitar el pasar uno a uno todos los campos
        ' ------------------------------------------------------------------------------ 

        Public Sub IgualaCon(ByVal newShapeHeader As SHPHeader)

            Dim obj As SHPHeader

            obj = newShapeHeader

            FileCode = obj.FileCode
            Unused_1 = obj.Unused_1
            Unused_2 = obj.Unused_2
            Unused_3 = obj.Unused_3
            Unused_4 = obj.Unused_4
            Unused_5 = obj.Unused_5
            FileLength = obj.FileLength
            Version = obj.Version
            ShapeType = obj.ShapeType
            ' The box is copied into the existing Box through Iguala rather than by assignment.
            Box.Iguala(obj.Box)
            Zmin = obj.Zmin
            Zmax = obj.Zmax
            Mmin = obj.Mmin
            Mmax = obj.Mmax

            obj = Nothing

        End Sub


        ' ------------------------------------------------------------------------------ 
        '       WRITE A SHP HEADER
        ' ------------------------------------------------------------------------------ 

        Public Sub Escribe(ByVal fs As FileStream)

            Dim bw As BinaryWriter

            bw = New BinaryWriter(fs)
            ' Seeking to 0 lets Close overwrite the placeholder written by OpenCreate.
            fs.Position = 0
            bw.Write(IPAddress.NetworkToHostOrder(Me.FileCode))
            bw.Write(IPAddress.NetworkToHostOrder(Me.Unused_1))
            bw.Write(IPAddress.NetworkToHostOrder(Me.Unused_2))
            bw.Write(IPAddress.NetworkToHostOrder(Me.Unused_3))
            bw.Write(IPAddress.NetworkToHostOrder(Me.Unused_4))
            bw.Write(IPAddress.NetworkToHostOrder(Me.Unused_5))
            bw.Write(IPAddress.NetworkToHostOrder(Me.FileLength))
            bw.Write(Me.Version)
            bw.Write(Me.ShapeType)
            Me.Box.Escribe(fs)
            bw.Write(Me.Zmin) : bw.Write(Me.Zmax)
            bw.Write(Me.Mmin) : bw.Write(Me.Mmax)

        End Sub

        ' ------------------------------------------------------------------------------ 
        '       CONSTRUCTOR SHAPE HEADER (BLANK)
        ' ------------------------------------------------------------------------------ 
        Public Sub New(ByVal newShapeType As Integer)
            ' ShapeFile Cabecera; constructor
            FileCode = 9994
            Unused_1 = 0 : Unused_2 = 0 : Unused_3 = 0 : Unused_4 = 0 : Unused_5 = 0
            ' 50 words is the header alone, which is where AddRecord places the first record.
            FileLength = 50
            Version = 1000
            ShapeType = newShapeType
            Box = New BoundingBox(1.0E+20, -1.0E+20, 1.0E+20, -1.0E+20)
            Zmin = 0 : Zmax = 0 : Mmin = 0 : Mmax = 0
        End Sub

        Public Sub Clear()
            FileCode = 0
            FileLength = 0
            Version = 0
            ShapeType = 0
            Box.Clear()
            Zmin = 0 : Zmax = 0 : Mmin = 0 : Mmax = 0
        End Sub

        ' ------------------------------------------------------------------------------ 
        '       Read the shape HEADER
        ' ------------------------------------------------------------------------------ 

        Public Sub Lee(ByVal fs As FileStream)

            Dim bs As BinaryReader

            bs = New BinaryReader(fs)
            ' Reads in the same order and byte order that Escribe writes.
            fs.Position = 0
            Me.FileCode = IPAddress.NetworkToHostOrder(bs.ReadInt32)
            Me.Unused_1 = IPAddress.NetworkToHostOrder(bs.ReadInt32)
            Me.Unused_2 = IPAddress.NetworkToHostOrder(bs.ReadInt32)
            Me.Unused_3 = IPAddress.NetworkToHostOrder(bs.ReadInt32)
            Me.Unused_4 = IPAddress.NetworkToHostOrder(bs.ReadInt32)
            Me.Unused_5 = IPAddress.NetworkToHostOrder(bs.ReadInt32)
            Me.FileLength = IPAddress.NetworkToHostOrder(bs.ReadInt32)
            Me.Version = bs.ReadInt32
            Me.ShapeType = bs.ReadInt32
            Me.Box.Lee(fs)
            Me.Zmin = bs.ReadDouble : Me.Zmax = bs.ReadDouble
            Me.Mmin = bs.ReadDouble : Me.Mmax = bs.ReadDouble
        End Sub

    End Class

    ''' <summary>
    ''' The 32-byte table header, read and written little-endian in the order of the fields below:
    ''' 1+1+1+1+4+2+2+2+1+1+4+8+1+1+2 bytes.
    ''' </summary>
    Private Class DBFHeader

        Private Version As Byte
        Private YY, MM, DD As Byte
        Public NumRecords As Integer
        ''' <summary>
        ''' Stored as Short, so header and row lengths are limited to 32767 bytes.
        ''' </summary>
        Public HeaderStructureLength, RecordLength As Short
        Private Reserved_1 As Short, IncTransaction, EncrFlag As Byte

        Private FreeRecordThread As Integer, MultiUser As Long
        Private MDXFlag, LangDriver As Byte, Reserved_2 As Short

        ' ------------------------------------------------------------------------------ 
        '       IGUALA UN DBF CABECERA A UNA CABECERA NUEVA
        ' ------------------------------------------------------------------------------ 

        Public Sub IgualaCon(ByVal newDBFHeader As DBFHeader)

            Dim obj As DBFHeader

            obj = newDBFHeader

            Version = obj.Version
            YY = obj.YY : MM = obj.MM : DD = obj.DD
            NumRecords = obj.NumRecords
            HeaderStructureLength = obj.HeaderStructureLength
            RecordLength = obj.RecordLength
            Reserved_1 = obj.Reserved_1
            Reserved_2 = obj.Reserved_2
            IncTransaction = obj.IncTransaction
            EncrFlag = obj.EncrFlag
            FreeRecordThread = obj.FreeRecordThread
            MultiUser = obj.MultiUser
            MDXFlag = obj.MDXFlag
            LangDriver = obj.LangDriver

            obj = Nothing

        End Sub

        ' ------------------------------------------------------------------------------ 
        '       WRITE A DBF HEADER
        ' ------------------------------------------------------------------------------ 

        Public Sub Escribe(ByVal fs As FileStream)

            Dim bw As BinaryWriter

            bw = New BinaryWriter(fs)
            ' Seeks to 0, so rewriting at Close overwrites the placeholder. The stream is left at
            ' byte 32, where the descriptors start.
            fs.Position = 0
            bw.Write(Me.Version)
            bw.Write(Me.YY) : bw.Write(Me.MM) : bw.Write(Me.DD)
            bw.Write(Me.NumRecords)
            bw.Write(Me.HeaderStructureLength)
            bw.Write(Me.RecordLength)
            bw.Write(Me.Reserved_1)
            bw.Write(Me.IncTransaction)
            bw.Write(Me.EncrFlag)
            bw.Write(Me.FreeRecordThread)
            bw.Write(Me.MultiUser)
            bw.Write(Me.MDXFlag)
            bw.Write(Me.LangDriver)
            bw.Write(Me.Reserved_2)
        End Sub

        ' ------------------------------------------------------------------------------ 
        '       CONSTRUCTOR DBF HEADER (BLANK)
        ' ------------------------------------------------------------------------------ 
        Public Sub New()
            Version = 3 : YY = 0 : MM = 0 : DD = 0
            NumRecords = 0 : HeaderStructureLength = 0 : RecordLength = 0
            Reserved_1 = 0 : IncTransaction = 0 : EncrFlag = 0
            ' Both constructors set the same fixed Version and LangDriver values. Only the date,
            ' counts and lengths differ.
            FreeRecordThread = 0 : MultiUser = 0 : MDXFlag = 0 : LangDriver = 89
            Reserved_2 = 0
        End Sub

        Public Sub New(ByVal newYY As Byte,
                       ByVal newMM As Byte,
                       ByVal newDD As Byte,
                       ByVal newNumRecords As Integer,
                       ByVal newHeaderStructureLength As Short,
                       ByVal newRecordLength As Short)

            Version = 3 : YY = newYY : MM = newMM : DD = newDD
            NumRecords = newNumRecords
            HeaderStructureLength = newHeaderStructureLength
            RecordLength = newRecordLength
            Reserved_1 = 0 : IncTransaction = 0 : EncrFlag = 0
            FreeRecordThread = 0 : MultiUser = 0 : MDXFlag = 0 : LangDriver = 89
            Reserved_2 = 0
        End Sub

        ' ------------------------------------------------------------------------------ 
        '       Read the DBF HEADER
        ' ------------------------------------------------------------------------------ 

        Public Sub Lee(ByVal fs As FileStream)

            Dim bs As BinaryReader

            bs = New BinaryReader(fs)
            ' After these reads the stream sits at byte 32, the first field descriptor, which
            ' OpenReadOpenWrite relies on.
            fs.Position = 0

            Version = bs.ReadByte
            YY = bs.ReadByte
            MM = bs.ReadByte
            DD = bs.ReadByte
            NumRecords = bs.ReadInt32
            HeaderStructureLength = bs.ReadInt16
            RecordLength = bs.ReadInt16
            Reserved_1 = bs.ReadInt16
            IncTransaction = bs.ReadByte
            EncrFlag = bs.ReadByte
            FreeRecordThread = bs.ReadInt32
            MultiUser = bs.ReadInt64
            MDXFlag = bs.ReadByte
            LangDriver = bs.ReadByte
            Reserved_2 = bs.ReadInt16
        End Sub

    End Class

    ''' <summary>
    ''' One 8-byte .shx entry: the record's .shp offset and content length, both big-endian and in
    ''' 16-bit words.
    ''' </summary>
    Private Class SHPIndexRecord

        Public Offset, ContentLength As Integer


        Public Sub Lee(ByVal fs As FileStream)

            Dim bs As BinaryReader
            bs = New BinaryReader(fs)


            ' No seek: the entry is read at the current position, so successive calls walk the
            ' index in order.
            Me.Offset = IPAddress.NetworkToHostOrder(bs.ReadInt32)
            Me.ContentLength = IPAddress.NetworkToHostOrder(bs.ReadInt32)

        End Sub

        Public Sub Escribe(ByVal fs As FileStream)

            Dim bw As BinaryWriter
            bw = New BinaryWriter(fs)
            ' Written at the position AddRecord set from OffsetRecordSHX.
            bw.Write(IPAddress.NetworkToHostOrder(Me.Offset))
            bw.Write(IPAddress.NetworkToHostOrder(Me.ContentLength))

        End Sub
    End Class


#End Region

    ' ------------------------------------------------------------------------------ 
    '       DONDE EMPIEZA EL REGISTRO SHP
    ' ------------------------------------------------------------------------------ 
    Private Function OffsetRecordSHP(ByVal index As Integer) As Long
        ' Returns words, not bytes. A record number not in Pointer gives 0.
        Return CLng(Pointer(index))
    End Function


    ' ------------------------------------------------------------------------------ 
    '       DONDE EMPIEZA A ESCRIBIR EL DBF
    ' ------------------------------------------------------------------------------ 
    Private Function OffsetRecordDBF(ByVal index As Integer) As Long
        ' With a 97-byte header and 21-byte rows, index 3 gives 97 + 42 = 139. Close uses
        ' NumRecords + 1 to place the end byte.
        OffsetRecordDBF = HeaderDBF.HeaderStructureLength + (index - 1) * HeaderDBF.RecordLength
    End Function


    ' ------------------------------------------------------------------------------ 
    '       DONDE EMPIEZA A ESCRIBIR SHX
    ' ------------------------------------------------------------------------------ 
    Private Function OffsetRecordSHX(ByVal index As Integer) As Long
        ' The 100-byte header comes first, then 8 bytes per entry: index 1 is at 100 and index 3
        ' at 116.
        OffsetRecordSHX = 100 + (index - 1) * 8
    End Function

    ' ------------------------------------------------------------------------------ 
    '       LONGITUD DEL REGISTRO DBF
    ' ------------------------------------------------------------------------------ 
    Private Function ComputeRecordLength() As Integer

        Dim Suma, i As Integer

        ' obtiene el tamaño del registro
        Suma = 1
        For i = 1 To NumCampos
            Suma += Campos(i).FieldLength
        Next i
        Return Suma
    End Function


    ' ------------------------------------------------------------------------------ 
    '       FUNCIONES COPIADAS
    ' ------------------------------------------------------------------------------ 

    Public Function Formatea(ByVal Value As Object, ByVal NCampo As Integer) As String

        Dim i, j, m As Integer, CadenaBase As String
        ' The result always has exactly FieldLength characters, space-filled, which WriteRecordDBF
        ' depends on.
        Dim Longitud As Integer = Campos(NCampo).FieldLength
        Dim ValVac As String = Space(Longitud)
        CadenaBase = ""
        Dim sVal As String

        Select Case Campos(NCampo).FieldType

            Case "C"c
                sVal = Trim(CStr(Value))
            ' A blank value becomes "0". Otherwise it is converted with CDbl and CStr, both under
            ' the current culture.
            Case "N"c
                If Trim(CStr(Value)) = "" Then Value = "0"
                sVal = Trim(CStr(CDbl(Value)))
            Case "F"c
                If Trim(CStr(Value)) = "" Then Value = "0"
                ' The pattern has DecimalCount zeros after the point. With 2 decimals the pattern
                ' is "0.00" and 3.14159 becomes "3.14".
                CadenaBase = "0."
                For i = 1 To Campos(NCampo).DecimalCount
                    CadenaBase = CadenaBase & "0"
                Next
                sVal = Format(CDbl(Value), CadenaBase)
            Case Else
                If Trim(CStr(Value)) = "" Then Value = "0"
                sVal = Trim(CStr(Value))

        End Select

        ' Text is right-aligned. For a length of 8, "3.14" gives m = 4 and j = 5, so the result is
        ' four spaces then "3.14". Text that is too long keeps its first 8 characters.
        m = Math.Min(Len(sVal), Campos(NCampo).FieldLength)
        ' When the text is empty, m is 0 and j would be FieldLength + 1. The Min keeps the start
        ' inside the field, and the field stays all spaces.
        j = Math.Min(Campos(NCampo).FieldLength, Campos(NCampo).FieldLength - m + 1)
        Mid(ValVac, j, m) = sVal
        Return ValVac

    End Function
#Region "Extract attributes from a shape"

    ' This function checks if a given point (x, y) is inside
    ' a shapefile of polygons.
    ' It is useful to know what zones stand inside, for example, an operations zone,...
    ' which fields of the database are assigned to the data model just created when a
    ' shapefile was rasterized.
    Public Function InsideShape(ByVal Sitio As PointType) As Boolean

        Dim i, j, k, k0, l, Contador, Cruces As Integer
        Dim P As PointType, CoordX(), CoordY(), Rinf As Double
        Dim Estado As Integer

        ' Only polygon types can contain a point; other types return False.
        Select Case HeaderSHP.ShapeType
            Case TiposShape.PolygonZ, TiposShape.PolygonM, TiposShape.Polygon
            Case Else
                Return False
        End Select

        ' comprueba si está dentro del cuadrado envolvente
        If Not InsideShapeBounds(Sitio) Then
            Return False
        End If

        ReDim CoordX(0)
        ReDim CoordY(0)

        P = New PointType()

        ' Counts the parts, over all records, whose ring encloses the point.
        Contador = 0
        For l = 1 To Me.NumRecords
            Me.LeeRecordSHP(l)

            For i = 1 To Me.RecordSHP.NumParts
                k0 = Me.RecordSHP(i)
                Estado = 0
                ' A part with fewer than 3 points cannot enclose anything and counts as outside.
                If k0 >= 3 Then
                    ' Move the origin to the Sitio location
                    ReDim CoordX(k0 - 1)
                    ReDim CoordY(k0 - 1)

                    For j = 1 To k0
                        P = Me.RecordSHP.GetPoint(j, i)
                        CoordX(j - 1) = P.x - Sitio.x
                        CoordY(j - 1) = P.y - Sitio.y
                    Next j

                    ' each crossing of the positive x axis changes the state
                    Cruces = 0

                    For j = 0 To k0 - 1
                        ' k is the previous vertex, wrapping so that j = 0 pairs with the last
                        ' one. The repeated closing point forms a zero-length edge with equal y
                        ' values, which the test below skips.
                        k = (j + (k0 - 1)) Mod (k0)
                        ' The edge must straddle y = 0, with one end above and the other at or
                        ' below. This also guarantees that the denominator below is not zero.
                        If (CoordY(j) > 0 And CoordY(k) <= 0) Or (CoordY(k) > 0 And CoordY(j) <= 0) Then
                            ' The x where the edge meets y = 0. Only crossings to the right of the
                            ' point count. For a square from -1 to 1 around the point, just the x
                            ' = 1 side counts, giving 1 crossing: inside.
                            Rinf = (CoordX(j) * CoordY(k) - CoordX(k) * CoordY(j)) / (CoordY(k) - CoordY(j))
                            If (Rinf > 0) Then
                                Cruces = Cruces + 1
                            End If
                        End If
                    Next j


                    If ((Cruces Mod 2) = 1) Then
                        Estado = 1
                    Else
                        Estado = 0
                    End If

                End If
                Contador += Estado

            Next i
        Next l

        ' ahora, si el numero de envolventes "por fuera" es par, el punto no está dentro
        ' en caso de que sea impar, está dentro
        If Contador Mod 2 = 0 Then Return False Else Return True

    End Function

    Public Function InsideShapeBounds(ByVal Sitio As PointType) As Boolean
        ' The product is positive only when the point lies outside the range on the same side of
        ' both edges. With Xmin 0 and Xmax 10, x = 12 gives (−2)(−12) = 24, so the point is
        ' outside; x = 10 gives 0, so it is inside.
        If (((HeaderSHP.Box.Xmax - Sitio.x) * (HeaderSHP.Box.Xmin - Sitio.x)) > 0) Then
            Return False
        End If
        If (((HeaderSHP.Box.Ymax - Sitio.y) * (HeaderSHP.Box.Ymin - Sitio.y)) > 0) Then
            Return False
        End If
        Return True
    End Function


    ' This function returns the extracted record for a given site inside the shape
    Public Function SacaAtributo(ByVal Sitio As PointType) As DBFRecord

        Dim l As Integer

        ' 0 checks if the shape object is Polygons, Polygon Ms or Polygon Zetas
        Select Case HeaderSHP.ShapeType
            Case TiposShape.PolygonZ, TiposShape.PolygonM, TiposShape.Polygon
            Case Else
                Return Nothing
        End Select

        ' very quick...and valid for almost all cases
        If Not InsideShapeBounds(Sitio) Then
            Return Nothing
        End If

        ' the slow and ugly algorithm = for each record and each polygon
        For l = 1 To Me.NumRecords
            Me.LeeRecordSHP(l)
            If Me.RecordSHP.InsideShapePolygon(Sitio) Then
                Me.LeeRecordDBF(l)
                Return Me.RecordDBF
            End If
        Next l

        Return Nothing
    End Function

    ' This function returns the extracted record for a given site inside the shape will check sequentially from the last located index
    Public Function SacaAtributoPoligonosOrdenados(ByVal Sitio As PointType, ByVal Indicador() As Integer) As DBFRecord

        ' Static locals keep their values between calls on the same instance: the last matched
        ' geometry, its attributes, and its position in Indicador.
        Static CurrentSHPRecord As New ShapeRecord(TiposShape.Polygon)
        Static CurrentDBFRecord As New DBFRecord(True, NumCampos)
        Static LastIndex As Integer
        Dim isearch As Integer, i1, i2 As Integer
        Dim Busca As Boolean

        ' 0 checks if the shape object is Polygons, Polygon Ms or Polygon Zetas
        Select Case HeaderSHP.ShapeType
            Case TiposShape.PolygonZ, TiposShape.PolygonM, TiposShape.Polygon
            Case Else
                Return Nothing
        End Select

        ' very quick...and valid for almost all cases
        If Not InsideShapeBounds(Sitio) Then
            Return Nothing
        End If

        ' otherwise, the slow boring algorithm

        '' EL ORDEN DEL INDICADOR ES EL CONTRARIO AL INDICE!!!!!!!!!!!!!!!!!!!!

        If UBound(Indicador) <> Me.NumRecords Then
            Throw New System.IndexOutOfRangeException("El arreglo de indicadores no tiene el tamaño correcto")
        End If


        ' On the first call, the record at Indicador(1) becomes the cached match.
        If LastIndex = 0 And NumRecords > 0 Then
            LastIndex = 1
            LeeRecord(Indicador(1))
            CurrentSHPRecord.Iguala(RecordSHP)
            CurrentDBFRecord.Iguala(RecordDBF)
        End If

        ' A point still inside the cached polygon returns the cached attributes without reading
        ' the file.
        If CurrentSHPRecord.InsideShapePolygon(Sitio) Then
            Return CurrentDBFRecord
        End If

        isearch = 1
        Busca = False

        ' we search the neighbours of the last located index
        Do
            Busca = False
            i1 = LastIndex - isearch
            i2 = LastIndex + isearch
            If i1 > 0 And i1 <= Me.NumRecords Then
                Me.LeeRecordSHP(Indicador(i1))
                If Me.RecordSHP.InsideShapePolygon(Sitio) Then
                    Me.LeeRecordDBF(Indicador(i1))
                    LastIndex = i1
                    CurrentDBFRecord.Iguala(RecordDBF)
                    CurrentSHPRecord.Iguala(RecordSHP)
                    Return Me.RecordDBF
                End If
                Busca = True
            End If
            If i2 > 0 And i2 <= Me.NumRecords Then
                Me.LeeRecordSHP(Indicador(i2))
                If Me.RecordSHP.InsideShapePolygon(Sitio) Then
                    Me.LeeRecordDBF(Indicador(i2))
                    LastIndex = i2
                    CurrentDBFRecord.Iguala(RecordDBF)
                    CurrentSHPRecord.Iguala(RecordSHP)
                    Return Me.RecordDBF
                End If
                Busca = True
            End If
            isearch += 1
        Loop Until Busca = False
        Return Nothing

    End Function
#End Region

#Region "Rasterize Shapefiles (vector to raster)"

    ''' <summary>
    ''' Opens its own read-only Shape and returns a list of messages; an empty list means every grid
    ''' was written.
    ''' </summary>
    Public Shared Function RasterizaShape(ByVal datosgeo As String, nombreCampos As ArrayList, Dx As Double, Dy As Double, ByVal tipoVar As TipoVariable) As ArrayList


        Dim i, j As Short
        Dim imax, jmax As Integer
        Dim k, ix, iy As Integer
        Dim Resultados() As ModGRN, Variables As Integer
        Dim ErrorMessages As New ArrayList
        Dim NumCampo() As Integer
        Dim NumCont As Integer
        Dim DirDestino As String
        Dim NumCamp As Integer
        Dim ShapeFile As New Shape()

        If ShapeFile.OpenRead(datosgeo) = False Then
            ErrorMessages.Add("Archivo shape incorrecto. El proceso termina")
            Return ErrorMessages
        End If

        Select Case ShapeFile.ShapeType
            Case TiposShape.Polygon, TiposShape.PolygonM, TiposShape.PolygonZ
            Case Else
                ShapeFile.Close()
                ErrorMessages.Add("El archivo shape no es tipo polígono")
                Return ErrorMessages
        End Select

        'Busca los indices de los campos que se quieren rasterizar
        ReDim NumCampo(nombreCampos.Count)
        ' nombreCampos is 0-based, while NumCampo is filled from 1. Every missing name is reported
        ' before returning.
        For k = 1 To (nombreCampos.Count)
            Dim nom As String = Trim(nombreCampos(k - 1).ToString)
            NumCampo(k) = ShapeFile.GetFieldIndex(nom)
            If NumCampo(k) = 0 Then
                ErrorMessages.Add("No existe el campo " & nom)
            End If
        Next

        If (ErrorMessages.Count > 0) Then
            ShapeFile.Close()
            Return ErrorMessages
        End If

        Dim xi, yi, xf, yf As Double
        xi = ShapeFile.Bounds.Xmin : yi = ShapeFile.Bounds.Ymin
        xf = ShapeFile.Bounds.Xmax : yf = ShapeFile.Bounds.Ymax

        ' numero de pixels de ancho y alto
        imax = CInt((xf - xi) / Dx + 1)
        jmax = CInt((yf - yi) / Dy + 1)

        ' Assigning to the Short counters throws above 32767 cells per side. The error is returned
        ' as a message instead.
        Try
            i = imax
            j = jmax
        Catch ex As Exception
            ErrorMessages.Add(ex.Message)
            ShapeFile.Close()
            Return ErrorMessages
        End Try

        Variables = nombreCampos.Count
        ReDim Resultados(Variables)
        For k = 1 To Variables
            ' Every grid shares the same size and extent, so Resultados(1) supplies cell
            ' coordinates for all of them.
            Resultados(k) = New ModGRN(tipoVar, i, j, xi, xf, yi, yf, 0, 0)
        Next

        NumCont = 0
        ' A failed read or conversion closes the shapefile before the error goes on.
        Try
            For ix = 1 To i
                For iy = 1 To j

                    ' Lee un punto del modelo de datos
                    Dim ShapePoint As PointType = Resultados(1).GetCoordinates(ix, iy)

                    ' InsideShape and SacaAtributo each scan every record, once per cell. Cells
                    ' outside all polygons are left unset.
                    If ShapeFile.InsideShape(ShapePoint) Then
                        Dim registroDBF As DBFRecord = ShapeFile.SacaAtributo(ShapePoint)
                        For NumCamp = 1 To Variables
                            ' The raw field text goes through CDbl. A blank or non-numeric value
                            ' throws, and the Catch below closes the shapefile before rethrowing.
                            Dim valorVariable As Double = CDbl(registroDBF(NumCampo(NumCamp)))
                            Resultados(NumCamp).SetZValue(ix, iy, valorVariable)
                        Next
                    End If

                    ' The event is fired
                    NumCont += 1
                    ' Progress in percent over all cells. CDbl keeps i × j from overflowing Short.
                    RaiseEvent Avance(NumCont / (CDbl(i) * CDbl(j)) * 100.0)

                Next iy
            Next ix
        Catch
            ShapeFile.Close()
            Throw
        End Try

        ' Grids are written beside the input, one file per field, named after the trimmed field
        ' name: .grd for Single, .grn otherwise.
        DirDestino = IO.Path.GetDirectoryName(datosgeo)

        For NumCamp = 1 To Variables
            Dim nomArch As String = ""
            If tipoVar = TipoVariable.TipoSingle Then
                nomArch = DirDestino & "\" & Trim(nombreCampos(NumCamp - 1).ToString) & ".grd"
            Else
                nomArch = DirDestino & "\" & Trim(nombreCampos(NumCamp - 1).ToString) & ".grn"
            End If
            Resultados(NumCamp).WriteGRNToFile(nomArch)
        Next

        ShapeFile.Close()

        Return ErrorMessages

    End Function

    ''' <summary>
    ''' Shared, so a handler receives progress from every RasterizaShape run.
    ''' </summary>
    Public Shared Event Avance(ByVal avanceEnPorc As Double)

#End Region

End Class
