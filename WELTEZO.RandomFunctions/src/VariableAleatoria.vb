''' <summary>
''' Distribución de una variable aleatoria. Los archivos de amenaza la guardan como entero (0, 1).
''' </summary>
Public Enum TipoDistribucion
    Normal
    LogNormal
End Enum

''' <summary>
''' Variable aleatoria descrita por su valor central y su dispersión. Normal: media y desviación
''' estándar. LogNormal: mediana y desviación estándar del logaritmo natural.
''' </summary>
Public Structure VariableAleatoria
    Public Tipo As TipoDistribucion
    Public Central As Double
    Public Dispersion As Double

    Public Sub New(ByVal tipo As TipoDistribucion)
        Me.Tipo = tipo
    End Sub

    ''' <summary>
    ''' Probabilidad de que la variable exceda z. Con dispersión nula la variable vale Central
    ''' sin incertidumbre: 1 debajo de Central, 0 desde Central.
    ''' </summary>
    Public Function ProbEx(ByVal z As Double) As Double
        Dim u As Double
        If Dispersion = 0 Then Return If(z < Central, 1.0, 0.0)
        If Tipo = TipoDistribucion.LogNormal Then
            u = (Math.Log(z) - Math.Log(Central)) / Dispersion
        Else
            u = (z - Central) / Dispersion
        End If
        Return 0.5 * Erfc(u / Math.Sqrt(2.0))
    End Function

    ''' <summary>
    ''' Función de error complementaria (aproximación de Chebyshev, error relativo menor que 1.2E-7).
    ''' </summary>
    Private Shared Function Erfc(ByVal x As Double) As Double
        Dim t As Double = 1.0 / (1.0 + 0.5 * Math.Abs(x))
        Dim r As Double = t * Math.Exp(-x * x - 1.26551223 + t * (1.00002368 + t * (0.37409196 + t * (0.09678418 +
                          t * (-0.18628806 + t * (0.27886807 + t * (-1.13520398 + t * (1.48851587 +
                          t * (-0.82215223 + t * 0.17087277)))))))))
        Return If(x >= 0, r, 2.0 - r)
    End Function
End Structure
