''' <summary>
''' Computes rounded axis limits for plots: LimGraf snaps a linear range outward to multiples of a
''' step, then halves or doubles the step until 5 to 11 ticks fit; LimGrafLog snaps a range to whole
''' decades.
''' </summary>
Public Module Graficas


    Private Function PointFXY(ByVal u As Double, ByVal v As Double) As PointF
        Dim Punto As PointF
        Punto.X = CSng(u)
        Punto.Y = CSng(v)
        Return Punto
    End Function
    
    Friend Sub LimGrafLog(ByRef Xmin As Double, ByRef Xmax As Double, ByRef Nx As Integer, ByRef Dx As Double)
        Dim d As Double
        ' Limits become decade exponents, e.g. 20..350 gives 1..3 with Nx=3.
        d = Int(Math.Log10(Xmax))
        Xmax = CInt(d + 1)
        d = Int(Math.Log10(Xmin))
        Xmin = CInt(d)
        ' Adjacent exponents are widened so the axis spans at least two decades.
        If Xmin = Xmax - 1 Then
            Xmin = Xmin - 1
        End If
        Nx = CInt(Xmax - Xmin + 1)
        Dx = 1
    End Sub


    Friend Sub LimGraf(ByRef Xmin As Double, ByRef Xmax As Double, ByRef Na As Integer, ByRef Dx As Double)
        Dim d As Double
        Dim n As Double
        Dim i As Integer
        d = Math.Abs(Xmax)
        n = Math.Abs(Xmin)
        If n > d Then
            SwapS(d, n)
        End If
        If d = 0 Then d = n + 1
        ' Step is 10^i with i=floor(log10(d)-0.3); e.g. range 20..350 gives step 100, limits
        ' 0..400, Na=5.
        i = CInt(Int((Math.Log(d) / Math.Log(10) - 0.3)))
        Xmax = Int(CSng(Xmax / (10 ^ i) + 0.9999)) * CSng(10 ^ i)
        Xmin = Int(CSng(Xmin / (10 ^ i))) * CSng(10 ^ i)
        Dx = CSng(10 ^ i)
        If Xmax = Xmin Then
            Xmax = Xmin + Dx / 2
            Xmin = Xmin - Dx / 2
        End If
        Do
            Na = CShort(1.001 + (Xmax - Xmin) / Dx)
            Xmax = Xmin + (Na - 1) * Dx
            If Na >= 5 And Na <= 11 Then Exit Do
            If Na < 6 Then
                Dx = Dx / 2
            Else
                Dx = Dx * 2
            End If
        Loop
    End Sub
    Private Sub SwapS(ByRef X As Double, ByRef Y As Double)
        Dim temp As Double
        temp = X
        X = Y
        Y = temp
    End Sub

End Module
