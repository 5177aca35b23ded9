Module modPrecipitacion
    ''' <summary>
    ''' Rain at distance R and ground height H is FactTri × 6 × FRelie × AtRelieve. FactTri is 0 for
    ''' R above 650, because no branch assigns it, so the result there is 0.
    ''' </summary>
    Public Function Calcula_Lluvia(ByVal R As Double, ByVal H As Double, ByVal VelCalc As Single, ByVal Zona As Integer) As Double
        '***************************************************************************************
        ' Esta funcion calcula la lluvia asociada al campo de vientos del
        ' Huracán
        '***********************************************************
        'declara variables locales
        Dim FactTri As Double
        Dim FRelie As Double
        'Variables de ajuste
        Dim Attransv As Par
        Dim AttransvNat As Par
        Dim AtRelieve As Double
        'Calcula el ajuuste traversal
        If R <= 37 Then
            Attransv.a = 173.1618
            Attransv.b = 772.5005
            Attransv.c = 0.1385
            ' The logistic branch gives about 0.22 at R = 0 and about 30.9 at R = 37.
            FactTri = Attransv.a / (1 + Attransv.b * Math.Exp(-Attransv.c * R))
        ElseIf R > 37 And R <= 230 Then
            Attransv.a = 36.5221
            Attransv.b = 34.4042
            Attransv.c = 2051.4019
            Attransv.d = -1.9193
            ' At R = 37 this branch gives about 31.9, close to the branch below. At R = 230 it
            ' gives about 4.12, matching the linear branch.
            FactTri = Attransv.a - Attransv.b * Math.Exp(-Attransv.c * R ^ Attransv.d)
        ElseIf R > 230 And R <= 650 Then
            Attransv.a = 6.3856
            Attransv.b = -0.0098
            ' The line falls almost to zero at the upper limit: R = 300 gives 3.45 and R = 650
            ' gives 0.016.
            FactTri = Attransv.a + Attransv.b * R
        End If
        'Ajuste del componente natural teniendo en cuenta que se modela la parte del huracan
        If Zona = 4 Then
            AttransvNat.a = 0.3984
            AttransvNat.b = 9.4258
            AttransvNat.c = 0.036
            AttransvNat.d = 1.2213
        ElseIf Zona = 0 Then 'Para México
            AttransvNat.a = 0.7212
            AttransvNat.b = 7.2517
            AttransvNat.c = 0.0284
            AttransvNat.d = 2.1739
        Else
            AttransvNat.a = 0.3606
            AttransvNat.b = 7.2517
            AttransvNat.c = 0.0284
            AttransvNat.d = 2.1739

        End If
        ' FRelie rises with VelCalc toward the ceiling a. A weak wind gives a value near 0.
        FRelie = AttransvNat.a / ((1 + Math.Exp(AttransvNat.b - AttransvNat.c * VelCalc)) ^ (1 / AttransvNat.d))
        'Calcula el factor de relieve (Para todo el territorio mexicano)
        If H >= 0 Then
            ' Height H = 0 gives 2.0, H = 1000 gives 1.30, and high ground approaches 0.9.
            AtRelieve = 0.9 + 1.1 * Math.Exp(-((H / 1000) ^ 2))
        ElseIf H < 0 Then
            ' Ground below sea level takes the factor of sea level, 2.0. With no height (NaN) the
            ' factor stays 0 and so does the rain.
            AtRelieve = 2
        End If
        'calcula la precipitacion
        Calcula_Lluvia = FactTri * 6 * FRelie * AtRelieve
    End Function
    ''' <summary>
    ''' Sums and sums of squares are kept instead of values, so mean and variance can be formed
    ''' later as E[x] and E[x²] − E[x]². The arrays are indexed (column, row) from 1 and must reach
    ''' Nx and Ny.
    ''' </summary>
    Sub SumaValSimulaPre(ByVal CabezaRes As WELTEZO.FileTypes.GridHeader, ByRef PreAcumSuma As Single(,), ByRef PreAcumCuadSuma As Single(,), ByVal PreAcum24 As Single(,))
        '*****************************************************************************************
        'Esta rutina acumula los valores de la simulación actual para la 
        'Estimación de la media, la varianza y la desviación estándar
        '*************************************************************************************
        'Declara variables locales
        Dim i, j As Integer
        'Calcula la media para el conjunto de simulaciones
        For i = 1 To CabezaRes.Ny
            For j = 1 To CabezaRes.Nx
                PreAcumSuma(j, i) = PreAcumSuma(j, i) + PreAcum24(j, i)
                PreAcumCuadSuma(j, i) = PreAcumCuadSuma(j, i) + PreAcum24(j, i) ^ 2
            Next j
        Next i
    End Sub
    ''' <summary>
    ''' This turns the accumulated sums into statistics in place: the sum grid becomes the mean and
    ''' the square grid becomes the second moment. It must run once, after the last simulation, with
    ''' Nsim greater than zero.
    ''' </summary>
    Sub EstadisticasPrecip(ByVal Cabezares As WELTEZO.FileTypes.GridHeader, ByVal Nsim As Integer, ByVal COV As Single, ByRef VelMaxSuma As Single(,), ByRef VelMaxCuadSuma As Single(,), ByVal chkNOsim As CheckBox, ByRef VelVarianza As Single(,), ByRef VelDesv As Single(,))
        '*****************************************************************************************
        'Esta rutina calcula las caracteristicas estadisticas de la 
        'precipitación simulada
        '***************************************************************************************
        'Declaración de variables
        Dim i, j As Integer
        Dim MinVa As Single
        Dim MinVal As Single, MaxVal As Single
        Dim MaxVa As Single, MinV As Single, MaxV As Single
        MaxVa = -10 ^ 20
        MinVa = 10 ^ 20
        'Calcula la media para el conjunto de simulaciones
        For i = 1 To Cabezares.Ny
            For j = 1 To Cabezares.Nx
                VelMaxSuma(j, i) = VelMaxSuma(j, i) / Nsim
                ' Means outside 0 to 350 are cleared to 0 before the variance uses them.
                If VelMaxSuma(j, i) > 350 Or VelMaxSuma(j, i) < 0 Then VelMaxSuma(j, i) = 0
                If VelMaxSuma(j, i) > MaxVa Then MaxVa = VelMaxSuma(j, i)
                If VelMaxSuma(j, i) < MinVa Then MinVa = VelMaxSuma(j, i)
            Next j
        Next i
        'Calcula el segundo momento
        For i = 1 To Cabezares.Ny
            For j = 1 To Cabezares.Nx
                VelMaxCuadSuma(j, i) = VelMaxCuadSuma(j, i) / Nsim
            Next j
        Next i
        If chkNOsim.Checked = False Then
            MaxV = -10 ^ 20
            MinV = 10 ^ 20
            'Encuentra la varianza
            For i = 1 To Cabezares.Ny
                For j = 1 To Cabezares.Nx
                    ' Mean 10 and second moment 104 give variance 4 and deviation 2.
                    VelVarianza(j, i) = VelMaxCuadSuma(j, i) - VelMaxSuma(j, i) ^ 2
                    ' Single rounding can leave a tiny negative difference. Clamping it keeps the
                    ' square root below defined.
                    If VelVarianza(j, i) < 0 Then VelVarianza(j, i) = 0
                    If VelVarianza(j, i) > MaxV Then MaxV = VelVarianza(j, i)
                    If VelVarianza(j, i) < MinV Then MinV = VelVarianza(j, i)
                Next j
            Next i
            MaxVal = -10 ^ 20
            MinVal = 10 ^ 20
            'Calcula la desviación estándar
            For i = 1 To Cabezares.Ny
                For j = 1 To Cabezares.Nx
                    VelDesv(j, i) = VelVarianza(j, i) ^ 0.5
                    If VelDesv(j, i) > 350 Or VelDesv(j, i) < 0 Then VelDesv(j, i) = 0
                    If VelDesv(j, i) > MaxVal Then MaxVal = VelDesv(j, i)
                    If VelDesv(j, i) < MinVal Then MinVal = VelDesv(j, i)
                Next j
            Next i
        Else
            MaxVal = -10 ^ 20
            MinVal = 10 ^ 20
            'Si no se despliegan todas las simulaciones individuales la desviación se estima a partir del COV
            For i = 1 To Cabezares.Ny
                For j = 1 To Cabezares.Nx
                    ' On this path the variance grid is not written. COV 0.3 on a mean of 20 gives
                    ' deviation 6.
                    VelDesv(j, i) = COV * VelMaxSuma(j, i)
                    If VelDesv(j, i) > MaxVal Then MaxVal = VelDesv(j, i)
                    If VelDesv(j, i) < MinVal Then MinVal = VelDesv(j, i)
                Next j
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Coefficients of one fitted curve. Fields a curve does not use keep 0. Values are held as
    ''' Single, so the constants are rounded to single precision.
    ''' </summary>
    Structure Par
        Dim a As Single, b As Single, c As Single, d As Single
    End Structure
End Module
