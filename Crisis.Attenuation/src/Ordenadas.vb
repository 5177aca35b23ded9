Namespace Attenuation
    ''' <summary>
    ''' Niveles de intensidad: IntensityLevel(1 a NA) van de la menor a la mayor intensidad de Llena,
    ''' espaciados en forma logarítmica. NA es común a todas las ordenadas (SetNA).
    ''' </summary>
    Public Structure Ordenadas
        Private Shared NA As Integer
        Private Menor, Mayor As Double

        ''' <summary>
        ''' El periodo y las unidades son etiquetas del que llama; no cambian los niveles.
        ''' </summary>
        Public Sub Llena(ByVal newMenor As Double, ByVal newMayor As Double, ByVal Periodo As Double, ByVal Unidades As String)
            Menor = newMenor : Mayor = newMayor
        End Sub

        Public Shared Sub SetNA(ByVal n As Integer)
            NA = n
        End Sub

        Public ReadOnly Property IntensityLevel(ByVal k As Integer) As Double
            Get
                If NA <= 1 Then Return Menor
                Return Menor * (Mayor / Menor) ^ ((k - 1) / (NA - 1))
            End Get
        End Property
    End Structure
End Namespace
