' Reads and writes 32-bit integers most significant byte first, on a file opened by number, using
' the VB FileGet and FilePut calls one byte at a time. FilePutBig writes the bytes that FileGetBig
' reads back.
Option Strict On
Option Explicit On 
Option Infer Off


Module GeneralesShape

    Public Sub FileGetBig(ByVal ifile As Integer, ByRef number As Integer)

        Dim a0, a1, a2, a3 As Byte
        FileGet(ifile, a3)
        FileGet(ifile, a2)
        FileGet(ifile, a1)
        FileGet(ifile, a0)
        If a3 >= 128 Then
            ' Subtracting &H10000 when the top byte has its high bit set makes the sum negative
            ' early, so two's-complement values come out without overflow. For FF FF FF FF:
            ' 255+65280-65536=-1, then 255-256=-1, then -1.
            number = a0 + 256 * (a1 + 256 * (a2 + 256 * a3 - &H10000))
        Else
            number = a0 + 256 * (a1 + 256 * (a2 + 256 * a3))
        End If

    End Sub

    Public Sub FilePutBig(ByVal ifile As Integer, ByVal Number As Integer)

        Dim a0, a1, a2, a3 As Byte
        Dim Negativo As Boolean
        If Number < 0 Then
            ' Negatives are stored as -n-1, and the bytes are inverted at the end to give two's
            ' complement. For -1, zero is split and each byte becomes FF.
            Number = 0 - Number - 1
            Negativo = True
        End If
        a3 = CByte(Number \ &H1000000)
        Number = Number Mod &H1000000
        a2 = CByte(Number \ &H10000)
        Number = Number Mod &H10000
        a1 = CByte(Number \ &H100)
        Number = Number Mod &H100
        a0 = CByte(Number)
        If Negativo Then
            a0 = CByte(255 - a0)
            a1 = CByte(255 - a1)
            a2 = CByte(255 - a2)
            a3 = CByte(255 - a3)
        End If
        FilePut(ifile, a3)
        FilePut(ifile, a2)
        FilePut(ifile, a1)
        FilePut(ifile, a0)

    End Sub
End Module
