''' <summary>
''' One attribute row: a deletion flag plus one value per field.
''' </summary>
<Serializable()> <CLSCompliant(True)> Public Class DBFRecord
    Public DeletionFlag As Byte
    Friend mvarValor() As Object
    ' Contiene todos los ValoresdelRegistro
    ' Puede ser extendido hacia un collection de campos

    Public Sub New(ByVal DFlag As Byte, ByVal NumCampos As Integer)
        ' Construye el registro activándolo. Inicia los Valores a cero
        ' y los tipos a 0

        DeletionFlag = DFlag
        ' ReDim with NumCampos gives NumCampos + 1 slots, with indexes 0 to NumCampos.
        ReDim mvarValor(NumCampos)
    End Sub

    Public Sub New(ByVal Valid As Boolean, ByVal NumCampos As Integer)
        If Valid Then
            ' A valid row gets 0x20 (a space); otherwise the flag is 0x2A (an asterisk).
            DeletionFlag = System.Convert.ToByte("20", 16)
        Else
            DeletionFlag = System.Convert.ToByte("2A", 16)
        End If
        ReDim mvarValor(NumCampos)
    End Sub

    Public Sub Iguala(ByVal newRec As DBFRecord)
        ' Operador para igualar dbfRecords entre si
        Dim I, base As Integer

        base = newRec.NumCampos

        ' Redimensionamos y copiamos
        DeletionFlag = newRec.DeletionFlag
        ReDim mvarValor(base)
        ' Only slots 1 to NumCampos are copied, so slot 0 stays Nothing after the ReDim.
        For I = 1 To base
            mvarValor(I) = newRec.mvarValor(I)
        Next I
    End Sub

    Public ReadOnly Property NumCampos() As Integer
        Get
            ' Devuelve el número de campos con que cuenta el registro
            If mvarValor Is Nothing Then
                NumCampos = 0
            Else
                ' This is UBound, not the length, so the field count leaves out slot 0.
                NumCampos = UBound(mvarValor)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Accepts indexes 0 to NumCampos inclusive; any other index throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Default Public Property Valor(ByVal index As Integer) As Object
        Get
            If index >= 0 And index <= NumCampos Then
                Valor = mvarValor(index)
            Else
                Throw New IndexOutOfRangeException("An attempt has been made to retrieve the value of an inexistent DB field")
            End If
        End Get
        Set(ByVal Value As Object)
            ' Crea su valor en el array
            If index >= 0 And index <= NumCampos Then
                mvarValor(index) = Value
            Else
                Throw New IndexOutOfRangeException("An attempt has been made to set the value of an inexistent DB field")
            End If
        End Set
    End Property

End Class
