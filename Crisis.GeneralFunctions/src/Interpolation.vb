Public Module Interpolation
    ''' <summary>
    ''' Lee una curva de amenaza: X(1..N) son logaritmos de intensidades crecientes y Y(1..N) sus
    ''' tasas de excedencia, decrecientes. Devuelve la intensidad (no su logaritmo) cuya tasa es y0,
    ''' interpolando ln(tasa) contra ln(intensidad) entre los dos niveles que encierran y0 (linealmente
    ''' en la tasa si la del nivel superior es cero); k queda con el índice del nivel inferior.
    ''' Si y0 supera la tasa del primer nivel devuelve 0 (k = 0); si es menor que la del último,
    ''' la intensidad del último (k = N).
    ''' </summary>
    Public Function AInterpola(ByVal X() As Double, ByVal Y() As Double, ByVal N As Integer, ByVal y0 As Double, ByRef k As Integer) As Double
        Dim f As Double
        k = 0
        If y0 > Y(1) Then Return 0
        For k = 1 To N - 1
            If Y(k) >= y0 And y0 > Y(k + 1) Then
                If Y(k + 1) > 0 Then
                    f = (Math.Log(Y(k)) - Math.Log(y0)) / (Math.Log(Y(k)) - Math.Log(Y(k + 1)))
                Else
                    f = (Y(k) - y0) / (Y(k) - Y(k + 1))
                End If
                Return Math.Exp(X(k) + f * (X(k + 1) - X(k)))
            End If
        Next
        k = N
        Return Math.Exp(X(N))
    End Function
End Module
