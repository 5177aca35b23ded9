' Holds one 32-byte field descriptor of a DBF table header, with the name, type, length and
' decimal count public or readable and the rest kept for round-tripping. Lee fills it from the
' stream's current position, and Escribe writes the same fields in the same order. The constructor
' builds a new descriptor, padding the name and fixing or capping the length by field type.
Option Strict On
Option Explicit On 
Option Infer Off


Imports System.IO

<System.Serializable(), CLSCompliant(True)> Public Class DBFFieldDescriptor
    Private FieldName() As Char
    Public FieldType As Char
    Private FieldDataAddress As Int32
    Public FieldLength As Byte
    Public DecimalCount As Byte
    Private Reserved_1 As Short
    Private WorkAreaID As Byte
    Private Reserved_2 As Short
    Private FlagSet As Byte
    Private Reserved_3() As Byte
    Private IndexFieldFlag As Byte

    Public ReadOnly Property Nombre() As String
        Get
            Dim i As Integer
            Dim Result As String
            Dim aux As Integer
            Result = ""
            ' Only the first ten of the eleven name chars are read, and NUL chars are dropped
            ' wherever they fall in them.
            For i = 0 To 9
                aux = Asc(FieldName(i))
                If aux <> 0 Then
                    Result = Result & FieldName(i)
                End If
            Next i
            Nombre = Trim(Result)
        End Get
    End Property

    Friend Sub Lee(ByVal fs As FileStream)
        ' The reader is not disposed, so fs stays usable and is left just past these 32 bytes,
        ' ready for the next descriptor.
        Dim br As New BinaryReader(fs, System.Text.Encoding.Default)

        ReDim Reserved_3(6)
        ReDim FieldName(10)
        FieldName = br.ReadChars(11)
        FieldType = br.ReadChar()
        FieldDataAddress = br.ReadInt32()
        FieldLength = br.ReadByte()
        DecimalCount = br.ReadByte()
        Reserved_1 = br.ReadInt16()
        WorkAreaID = br.ReadByte()
        Reserved_2 = br.ReadInt16()
        FlagSet = br.ReadByte()
        Reserved_3 = br.ReadBytes(7)
        IndexFieldFlag = br.ReadByte()
    End Sub

    Friend Sub Escribe(ByVal fs As FileStream)
        Dim bw As New BinaryWriter(fs, System.Text.Encoding.Default)

        ' Chars are written in the code page the table records use, which Lee reads back. That
        ' is one byte each in a single-byte code page, which keeps the record at 32 bytes.
        bw.Write(FieldName)
        bw.Write(FieldType)
        bw.Write(FieldDataAddress)
        bw.Write(FieldLength)
        bw.Write(DecimalCount)
        bw.Write(Reserved_1)
        bw.Write(WorkAreaID)
        bw.Write(Reserved_2)
        bw.Write(FlagSet)
        bw.Write(Reserved_3)
        bw.Write(IndexFieldFlag)
    End Sub

    Public Sub New(ByVal newFieldName As String, ByVal newFieldType As Char, ByVal newFieldLength As Byte, ByVal newDecimalCount As Byte)
        Dim i As Integer

        ReDim FieldName(10)

        For i = 0 To 10
            ' Mid returns an empty string past the end of the name, which CChar turns into a NUL
            ' char. So "DEPTH" is stored as five letters followed by six NULs, and longer names
            ' are cut to eleven chars.
            FieldName(i) = CChar(Mid(newFieldName, i + 1, 1))
        Next

        Select Case newFieldType

            Case "C"c
                FieldType = newFieldType
                FieldLength = CByte(Math.Min(253, newFieldLength))

            Case "N"c
                FieldType = newFieldType
                FieldLength = CByte(Math.Min(17, newFieldLength))

            Case "L"c
                FieldType = newFieldType
                FieldLength = 1

            Case "D"c
                FieldType = newFieldType
                FieldLength = 8

            Case "F"c
                FieldType = newFieldType
                FieldLength = 20

            Case "I"c
                FieldType = newFieldType
                FieldLength = 4

            Case "O"c
                FieldType = newFieldType
                FieldLength = 8

            ' Unknown type codes are stored as C, and their length is kept as given, without the
            ' 253 cap.
            Case Else
                FieldType = "C"c
                FieldLength = newFieldLength

        End Select


        FieldDataAddress = 0
        DecimalCount = newDecimalCount
        Reserved_1 = 0
        WorkAreaID = 0
        Reserved_2 = 0
        FlagSet = 0
        ReDim Reserved_3(6)
        For i = 0 To 6
            Reserved_3(i) = 0
        Next
        IndexFieldFlag = 0


    End Sub

End Class
