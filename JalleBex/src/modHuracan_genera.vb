Imports Crisis.Geometry
Imports System.Math
Public Module modHuracan_genera
    ''' <summary>
    ''' Returns 10 raised to a quartic in X with no constant term. Calcula_Viento passes X =
    ''' log10(distance / RadioMin), which is positive there.
    ''' </summary>
    Public Function Fv(ByVal X As Single, ByVal Nc As Single) As Single
        '*******************************************************
        'Esta función determina la relación geométrica que existe
        ' entre el aviso y un punto en el cual se calcula la velocidad
        ' Nc es el radio máximo de vientos, X es la distancia al punto
        ' medio
        '*******************************************************
        'Declaracion de variables
        Dim VerVal As Single
        VerVal = Coefa(X, Nc) * X + Coefb(X, Nc) * X ^ 2 + CoefC(X, Nc) * X ^ 3 + CoefD(X, Nc) * X ^ 4
        ' Capping the exponent at 0 keeps Fv at or below 1.
        If VerVal > 0 Then VerVal = 0
        Fv = CType(10 ^ VerVal, Single)
    End Function
    ''' <summary>
    ''' Coefa, Coefb, CoefC and CoefD share three branches: fixed values for X ≤ 0, a quadratic in
    ''' Nc for Nc ≤ 0.005, and a quartic above that. Changing one threshold without the others mixes
    ''' fits.
    ''' </summary>
    Public Function Coefa(ByVal X As Single, ByVal Nc As Single) As Single
        '*******************************************************
        'Esta función determina la relación geométrica que existe
        ' entre el aviso y un punto en el cual se calcula la velocidad
        ' Nc es el radio máximo de vientos, X es la distancia al punto
        ' medio
        '*******************************************************
        'Se calcula el coeficiente para el calculo de Fv
        If X <= 0 Then
            Coefa = -0.233
        ElseIf Nc <= 0.005 Then
            Coefa = 0.033 - 16.1 * Nc + 161.9 * Nc ^ 2
        Else
            Coefa = -0.175 - 0.76 * Nc + 11.7 * Nc ^ 2 - 28.1 * Nc ^ 3 + 17 * Nc ^ 4
        End If
    End Function
    Public Function Coefb(ByVal X As Single, ByVal Nc As Single) As Single
        '*******************************************************
        'Esta función determina la relación geométrica que existe
        ' entre el aviso y un punto en el cual se calcula la velocidad
        ' Nc es el radio máximo de vientos, X es la distancia al punto
        ' medio
        '*******************************************************
        'Se calcula el coeficiente para el calculo de Fv
        If X <= 0 Then
            Coefb = -12.91
        ElseIf Nc <= 0.005 Then
            Coefb = -0.43 + 38.9 * Nc - 316 * Nc ^ 2
        Else
            Coefb = 0.235 + 2.71 * Nc - 67.6 * Nc ^ 2 + 189 * Nc ^ 3 - 155 * Nc ^ 4
        End If
    End Function
    Public Function CoefC(ByVal X As Single, ByVal Nc As Single) As Single
        '*******************************************************
        'Esta función determina la relación geométrica que existe
        ' entre el aviso y un punto en el cual se calcula la velocidad
        ' Nc es el radio máximo de vientos, X es la distancia al punto
        ' medio
        '*******************************************************
        'Se calcula el coeficiente para el calculo de Fv
        If X <= 0 Then
            CoefC = -19.38
        ElseIf Nc <= 0.005 Then
            CoefC = 0.113 - 28.6 * Nc + 71.1 * Nc ^ 2
        Else
            CoefC = -0.468 - 9 * Nc + 87.8 * Nc ^ 2 - 224 * Nc ^ 3 + 183 * Nc ^ 4
        End If
    End Function
    Public Function CoefD(ByVal X As Single, ByVal Nc As Single) As Single
        '*******************************************************
        'Esta función determina la relación geométrica que existe
        ' entre el aviso y un punto en el cual se calcula la velocidad
        ' Nc es el radio máximo de vientos, X es la distancia al punto
        ' medio
        '*******************************************************
        'Se calcula el coeficiente para el calculo de Fv
        If X <= 0 Then
            CoefD = -8.311
        ElseIf Nc <= 0.005 Then
            CoefD = 1.818 * Nc + 80.6 * Nc ^ 2
        Else
            CoefD = 0.082 + 3.33 * Nc - 26 * Nc ^ 2 + 63.8 * Nc ^ 3 - 51.4 * Nc ^ 4
        End If
    End Function
    ''' <summary>
    ''' The result is in radians. Equal latitude with a larger converted longitude gives π/2, a
    ''' lower latitude on the same longitude gives π, and the other quadrants follow at 3π/2 and 0.
    ''' </summary>
    Public Function AnguloCoord(ByVal LngI As Single, ByVal LatI As Single, _
    ByVal LngF As Single, ByVal LatF As Single) As Single
        '************************************************************************************
        'Recibe las coordenadas geograficas inicial y final y entrega el angulo directo entre
        'ellas.
        '****************************************************************************************
        'Declara variables locales.
        Dim Omega As Single, Tita As Single
        Dim DLng As Single, DLat As Single
        Dim AuxAng As Single
        Const Pi = 3.14159265358979
        'Pasa las longitudes a radianes
        LngI = -LngI * Pi / 180 'convierte longitud inicial
        LngF = -LngF * Pi / 180 'convierte longitud final
        LatI = LatI * Pi / 180  'convierte latitud inicial
        LatF = LatF * Pi / 180  'convierte latitud final
        'calcula diferenciales de longitud y latitud
        DLng = Math.Abs(LngF - LngI)
        DLat = Math.Abs(LatF - LatI)
        '****Inicia Algoritmo para Calcular Angulo

        'Si DLng & DLat =0 entonces
        If LngF = LngI And LatF = LatI Then
            AnguloCoord = 0
        End If

        'Si (LngF>LngI) & (LatF>=LatI) entonces'Cuadrante Noreste
        If (LngF > LngI) And (LatF >= LatI) Then
            'Si LatF-LatI=0 entonces
            If LatF = LatI Then
                Omega = Pi / 2
            Else
                ' Equal differences in longitude and latitude give atan(1) = π/4.
                Omega = Math.Atan(Math.Sin(DLng / 2) / Math.Sin(DLat / 2))
            End If

        End If

        'Si (LngF>=LngI) & (LatF<LatI) entonces 'Cuadrante Sureste
        If (LngF >= LngI) And (LatF < LatI) Then
            'Si LngF-LngI=0 entonces
            If LngF = LngI Then
                Omega = Pi
            Else
                Omega = Pi / 2 + Math.Atan(Math.Sin(DLat / 2) / Math.Sin(DLng / 2))
            End If

        End If
        'Si (LngF<LngI) & (LatF<=LatI) entonces' Cuadrante suroeste
        If (LngF < LngI) And (LatF <= LatI) Then
            'Si LatF-LatI=0 entonces
            If LatF = LatI Then
                Omega = 3 * Pi / 2
            Else
                Omega = Pi + Math.Atan(Math.Sin(DLng / 2) / Math.Sin(DLat / 2))
            End If
        End If
        If (LngF <= LngI) And (LatF > LatI) Then
            'Si LngF-LngI=0 entonces
            If LngF = LngI Then
                Omega = 0
            Else
                Omega = 3 * Pi / 2 + Math.Atan(Math.Sin(DLat / 2) / Math.Sin(DLng / 2))
            End If
        End If

        '****Finaliza Algoritmo para Calcular Angulo

        AnguloCoord = Omega

    End Function
    ''' <summary>
    ''' Returns the absolute cosine between the line from (X, Y) to the site and the coast direction
    ''' around point K. It reads PuntosCosta(K − 1) and PuntosCosta(K + 1), so K must have a point
    ''' on each side. Degenerate cases return 0.
    ''' </summary>
    Public Function Normal_Costa(ByVal LongitudCalc As Single, ByVal LatitudCalc As Single, ByVal X As Single, _
    ByVal Y As Single, ByVal PuntosCosta() As PointType, ByVal K As Integer) As Single
        '********************************************************************************
        'Esta función calcula el valor de cos(teta) donde teta es el ángulo que forma el
        ' vector que une el punto nodo y el Punto de la costafinal
        'El valor negativo indica que va en dirección contraria
        '*****************************************************************************
        'Declaración de variables locales
        Dim a As Single
        Dim cosBeta As Single, tg1 As Single, tg2 As Single, tgBeta As Single
        Dim Pi As Single, ValCos As Single
        Dim Prod As Single
        Pi = 3.14159265358979
        ' This is the absolute dot product of the two vectors from (X, Y). When it is 0 the
        ' vectors are perpendicular or one has zero length.
        Prod = Math.Abs((LongitudCalc - X) * (PuntosCosta(K - 1).x - X) + (LatitudCalc - Y) * (PuntosCosta(K - 1).y - Y))
        'cos (beta)=(Pn*Pfinal)/(mod(Pn)*mod(Pfinal))
        'Calcula el valor del cos(Beta)
        If Prod = 0 Then
            ValCos = 0
        Else
            ' A zero component would divide by zero in tg1 below, so the cosine is taken from the
            ' dot product and the vector lengths instead.
            If (LongitudCalc - X = 0) Or _
            (PuntosCosta(K - 1).x - X = 0) Or _
            (LatitudCalc - Y = 0) Or _
            (PuntosCosta(K - 1).y - Y = 0) Then
                Dim Mod1 As Single, Mod2 As Single, CosB As Single
                Mod1 = Math.Sqrt((X - LongitudCalc) ^ 2 + (Y - LatitudCalc) ^ 2)
                Mod2 = Math.Sqrt((X - PuntosCosta(K - 1).x) ^ 2 + (Y - PuntosCosta(K - 1).y) ^ 2)
                CosB = Prod / (Mod1 * Mod2)
                ValCos = CosB
            Else
                'Calcula la tangente en el punto ya que existe una inclinación positiva en el sentido 
                'correcto
                If (PuntosCosta(K + 1).y - PuntosCosta(K - 1).y) = 0 Then
                    Normal_Costa = 0
                    Exit Function
                Else
                    If (PuntosCosta(K + 1).x - PuntosCosta(K - 1).x) = 0 Then
                        Normal_Costa = 0
                        Exit Function
                    End If
                    tg1 = (Y - LatitudCalc) / (X - LongitudCalc)
                    tg2 = (PuntosCosta(K + 1).y - PuntosCosta(K - 1).y) / _
                    (PuntosCosta(K + 1).x - PuntosCosta(K - 1).x)
                    ' This is the tangent of the difference of two angles. tg1 = 1 and tg2 = 2
                    ' give 1/3, an angle of 18.4° and a cosine of 0.949. Perpendicular lines make
                    ' the Single denominator 0, and the infinite tangent gives a cosine near 0.
                    tgBeta = (tg2 - tg1) / (1 + tg1 * tg2)
                    a = Math.Atan(tgBeta) * 180 / Pi
                    cosBeta = Math.Cos(a * Pi / 180)
                    ValCos = Math.Abs(cosBeta)
                End If

            End If
        End If
        Normal_Costa = ValCos
    End Function
    ''' <summary>
    ''' Storm surge from central pressure, radius R0, wind and depth. Surge is 0 when the pressure
    ''' at R0 reaches 1013.
    ''' </summary>
    Public Function Calcula_Marea(ByVal PresCalc As Single, ByVal R0 As Double, _
    ByVal VelW As Double, ByVal FNormal As Double, ByVal BatiOjo As Single) As Single
        '***********************************************************************************
        'Esta función calcula la marea de tormenta generada por el Huracán 
        '  PresCalc:  presión en el aviso en el punto del aviso
        '  R0:        radio al viento máximo
        '  BatiOjo:   Batimetria en la costa poatar de los -15 mt Interior positivo
        '******************************************************************************************************
        'Declaración de constantes
        Dim pB As Single, Gravedad As Single, P0 As Double
        Dim PresTraslacion As Single, dpCalc As Single, Rm As Single
        Dim HitaInundacion As Single, HitaCalc As Double, TemHita As Double
        Dim VelCalc As Single, VelMax As Single, FuncHita As Double
        Dim DerHitaSobreAlturaHita As Double
        '*******************************************************
        'fin de la declaración de constantes
        P0 = 1013 : pB = 0.000009
        'aceleración de la gravedad
        Gravedad = 9.81
        PresTraslacion = PresCalc
        'Calcula la presión de traslación
        Dim PresMinAtRm As Single
        ' This uses the same pressure-to-radius fit as RadioMin in Calcula_Viento. A pressure of
        ' 950 gives 41.6, and the result is floored at 5.
        PresMinAtRm = 0.4785 * PresTraslacion - 413.01
        If PresMinAtRm < 5 Then PresMinAtRm = 5
        If BatiOjo > 200 Then BatiOjo = 200
        ' Pressure at distance R0 on an exponential profile. P = 950 with R0 = 83.1 gives 950 + 63
        ' × 0.607 = 988.2.
        dpCalc = PresTraslacion + (P0 - PresTraslacion) * Math.Exp(-PresMinAtRm / R0)
        If dpCalc >= P0 Then
            Calcula_Marea = 0
            Exit Function
        End If
        ' The factor 0.2778 is 1000/3600 and converts km/h to m/s.
        VelMax = VelW * 0.2778 * FNormal
        ' Calcula del valor de R BAJO EL SUPOSICIÓN DE VELOCIDAD MÁXIMA 
        Rm = (R0 - PresMinAtRm) * 1000
        ' Shallow water at 30 or less, or Rm ≤ 0, keeps only the pressure term. 988.2 gives (1013
        ' − 988.2) / 100 = 0.248.
        If Rm <= 0 Or BatiOjo <= 30 Then
            'Calcula la marea directamente de la diferencia de presiones
            HitaInundacion = (P0 - dpCalc) / 100
        Else
            TemHita = 0
            'Calcula la marea usando a Newton Raphson para hallar el valor de hitacalculo
            'inicial
            HitaCalc = (P0 - dpCalc) / 100
            ' Newton–Raphson solves η = Δp/100 + pB·V²·Rm·ln(D/η) / (g(D − η)), starting from the
            ' pressure term. The iterates rise to the root, which may lie past the depth (there the
            ' log and the divisor are both negative); they are Double, since in Single the terms of
            ' the derivative cancel near the depth and the steps go astray.
            Do 'Iteración
                'Calcula la función y su derivada
                FuncHita = (P0 - dpCalc) / 100 + pB * VelMax ^ 2 * Rm * Math.Log(BatiOjo / HitaCalc) / (Gravedad * (BatiOjo - HitaCalc)) - HitaCalc
                ' These three lines build the derivative of the function with respect to η. The −1
                ' comes from the trailing −η.
                DerHitaSobreAlturaHita = pB * VelMax ^ 2 * Rm * Math.Log(BatiOjo / HitaCalc) / (Gravedad * (BatiOjo - HitaCalc) ^ 2)
                DerHitaSobreAlturaHita = DerHitaSobreAlturaHita - (pB * VelMax ^ 2 * Rm / (Gravedad * (BatiOjo - HitaCalc) * HitaCalc))
                DerHitaSobreAlturaHita = DerHitaSobreAlturaHita - 1
                TemHita = HitaCalc - FuncHita / DerHitaSobreAlturaHita
                ' Iteration stops when two successive values differ by less than 0.005.
                If Math.Abs(HitaCalc - TemHita) < 0.005 Then Exit Do
                HitaCalc = TemHita
            Loop
            HitaInundacion = TemHita
        End If
        Calcula_Marea = HitaInundacion
    End Function
    ''' <summary>
    ''' Wind at the site from the current advisory. Translation speed is taken from the move since
    ''' the previous advisory. A site at or inside RadioMin gets 0.
    ''' </summary>
    Public Function Calcula_Viento(ByVal avisoActual As DATOS_AVISO, ByVal avisoAnterior As DATOS_AVISO, _
    ByVal sitio As PointType, ByVal cabezaHuracan As CabezaCiclon) As Single
        '******************************************************
        'Esta función calcula el viento producido por el aviso actual en un sitio
        '******************************************************
        ' dimesiona variables locales
        Dim phi As Single, Pi As Single, P0 As Single
        Dim DistanciaSitio As Double, DistanciaHuracan As Double, HoraHuracan As Double
        Dim fc As Single, Alfa As Single, DeltaPresion As Single, PresionCentral As Single
        Dim RadioMin As Single, r0 As Single, Beta As Single, DirViento As Single
        Dim VelCalc As Single
        Dim RadioMinSobreR0 As Single, Rmax As Single, VelTraslacion As Double
        Dim VelSitio As Single, VelSitioTra As Single, VelSitiomin As Double
        Dim VelSitioReal As Single, DistanciaHuracanKm As Double
        '**************************************************************************************
        ' Obtiene los parametros del aviso actual
        Dim PresAviso As Double, VelMaxAviso As Double
        Dim AvisoNuevo As PointType, PuntoAnterior As PointType
        phi = 0.2618 'phi en rad
        Pi = 3.14159265358979
        P0 = 1013 ' en mb hPa
        'obtiene los datos del aviso actual
        PresAviso = avisoActual.Presion
        VelMaxAviso = avisoActual.Velocidad
        AvisoNuevo = New PointType(avisoActual.Longitud, avisoActual.Latitud, 0)
        PuntoAnterior = New PointType(avisoAnterior.Longitud, avisoAnterior.Latitud, 0)
        'calcula la distancia del huracán al sitio y de aviso a aviso
        DistanciaSitio = sitio.DistGeo(sitio, AvisoNuevo, 0)
        DistanciaHuracan = AvisoNuevo.DistGeo(AvisoNuevo, PuntoAnterior, 0)

        ' Advisories in the same hour make HoraHuracan 0, and the translation speed below becomes
        ' infinite or undefined.
        HoraHuracan = DateDiff(DateInterval.Hour, avisoAnterior.Fecha, avisoActual.Fecha)
        'Calcula la velocidad de traslación
        VelTraslacion = DistanciaHuracan / HoraHuracan
        ' fc follows the form 2·phi·sin(latitude) at the current advisory.
        fc = 2 * phi * Math.Sin(Pi * AvisoNuevo.y / 180)
        PresionCentral = CType(PresAviso, Single)
        ' A pressure of 0 is treated as missing and estimated from the advisory wind. At 150 the
        ' Atlantic fit gives 975.6 and the other fit gives 976.1.
        If PresionCentral = 0 Then
            'Calcula presión central
            If cabezaHuracan.Oceano = " Atlantico" Then
                PresionCentral = CType(1019.08 - 0.182 * VelMaxAviso - 0.0007175 * VelMaxAviso ^ 2, Single)
            Else
                PresionCentral = CType(1017.45 - 0.1437 * VelMaxAviso - 0.00088 * VelMaxAviso ^ 2, Single)
            End If
        End If
        ' Keeping the pressure below 1013 keeps the square root in r0 positive.
        If PresionCentral >= P0 Then PresionCentral = 1010
        'La Fórmula requiere valores de p en mbar
        RadioMin = 0.4785 * PresionCentral - 413.01
        'provee un buffer para centro débil
        If RadioMin < 5 Then RadioMin = 5
        'Verifica si el sitio está dentro de la zona de máxima velocidad
        If RadioMin < DistanciaSitio Then
            'El sitio está fuera de Rmax
            'Calcula Rmax
            r0 = 21.8 * Math.Sqrt(P0 - PresionCentral) - 0.5 * fc * RadioMin
            'provee el buffer para r0
            If r0 <= 0 Then r0 = 5
            'calcula el radio en el cual se presenta la velocidad maxima
            RadioMinSobreR0 = fc * RadioMin / r0
            'Calcula Fv=f(r/r0)
            VelCalc = Fv(CSng(Math.Log10(DistanciaSitio / RadioMin)), RadioMinSobreR0)
            'calcula el ángulo con respecto al norte. Aquí va medido en radianes
            Beta = AnguloCoord(avisoAnterior.Longitud, avisoAnterior.Latitud, AvisoNuevo.x, AvisoNuevo.y)
            'calcula el ángulo con respecto al Norte
            DirViento = Math.Abs(Beta + (Pi - Alfa))
            'calcula la dirección del viento con respecto al norte en sitio
            VelSitioTra = AnguloCoord(CType(AvisoNuevo.x, Single), CType(AvisoNuevo.y, Single), CType(sitio.x, Single), CType(sitio.y, Single))
            ' The site bearing is set against the wind direction. The cosine that follows is a
            ' signed factor between −1 and 1 that adds or removes half the translation speed.
            VelSitioTra = Math.Abs(VelSitioTra + (Pi - DirViento))
            'calcula el coseno del ángulo entre la dirección del viento y la componente
            'con respecto al aviso
            If VelSitioTra > Pi Then
                VelSitioTra = -CType(Math.Cos(2 * Pi - VelSitioTra - Pi / 2), Single)
            Else
                VelSitioTra = CType(Math.Cos(VelSitioTra - Pi / 2), Single)
            End If
            'calcula la VELOCIDAD DE VIENTO CON RESPECTO A LA MEDICIÓN PERPENDICULAR A PHI
            VelSitio = 0.886 * (VelCalc * r0 + 0.5 * VelTraslacion * VelSitioTra)
            If cabezaHuracan.Oceano = " Atlantico" Then
                ' The gain grows with the storm's recorded VelMax and differs by ocean, using the
                ' same exact match.
                VelSitioReal = VelSitio * (0.0012 * cabezaHuracan.VelMax + 1.1114)
            Else
                VelSitioReal = VelSitio * (0.002 * cabezaHuracan.VelMax + 0.9953)
            End If
            ' Wind decays with distance: 100 gives a factor of 0.650 and 300 gives 0.275.
            VelSitiomin = VelSitioReal * Math.Exp(-0.0043 * DistanciaSitio)
            If VelSitiomin < 0 Then VelSitiomin = 0
        Else
            VelSitiomin = 0
        End If
        Calcula_Viento = CType(VelSitiomin, Single)
    End Function
    ''' <summary>
    ''' Each problem found in the advisories is written as one line to the open file number
    ''' NArchErr.
    ''' </summary>
    Public Sub RevisaAviso(ByVal aviso As Ciclon, ByVal NArchErr As Integer, ByVal HuracanNumero As Integer)
        'reviso que no existan medidas con menor velocidad qu la primera.
        Dim aa As Integer
        Dim fecha, FechaAnterior As Date
        Dim FechaInicio As Date
        Dim VelInicio As Single
        VelInicio = aviso.Cabeza.VelMax
        FechaInicio = aviso.Cabeza.Fecha
        'realiza revisiones
        If aviso.Cabeza.NumMed <= 2 Then
            PrintLine(NArchErr, "Huracán#: " & HuracanNumero & ". El Huracán: " & aviso.Cabeza.Nombre & _
           ", cuenta con muy pocos avisos. Número de Avisos: " & aviso.Cabeza.NumMed)
        End If
        For aa = 1 To aviso.Cabeza.NumMed
            If aa = 1 Then
                'Revisiones por separado el primer aviso
                'Revisión de Fechas
                If aviso.Aviso(aa).Fecha < FechaInicio Then
                    PrintLine(NArchErr, "Huracán#: " & HuracanNumero & ". La Fecha del aviso: " & aa & ", en el Huracán: " & aviso.Cabeza.Nombre & ", es incorrecta. " & _
                     "La fecha es menor a la fecha de inicio. " & _
                     "Fecha Error: " & aviso.Aviso(aa).Fecha & ". Fecha Inicio: " & FechaInicio)
                End If
                'Revisión de Presiones
                If aviso.Aviso(aa).Presion < 810 Or aviso.Aviso(aa).Presion > 1013 Then
                    PrintLine(NArchErr, "Huracán#: " & HuracanNumero & ". La Presión del aviso: " & aa & ", en el Huracán: " & aviso.Cabeza.Nombre & ", es incorrecta. " & _
                     "Presión Error: " & aviso.Aviso(aa).Presion)
                End If
                'Revisiones de Velocidad
                If aviso.Aviso(aa).Velocidad < 0 Or aviso.Aviso(aa).Velocidad > 300 Then
                    PrintLine(NArchErr, "Huracán#: " & HuracanNumero & ". La Velocidad del aviso: " & aa & ", en el Huracán: " & aviso.Cabeza.Nombre & ", es incorrecta. " & _
                     "Velocidad Error: " & aviso.Aviso(aa).Velocidad)
                End If
            Else
                ' Date and hour are joined into a string and parsed by CDate, which follows the
                ' current culture. The first advisory is checked on its date only.
                fecha = CDate(aviso.Aviso(aa).Fecha & " " & aviso.Aviso(aa).Hora)
                FechaAnterior = CDate(aviso.Aviso(aa - 1).Fecha & " " & aviso.Aviso(aa - 1).Hora)
                'Revisiones de Fechas
                If aviso.Aviso(aa).Fecha < FechaInicio Then
                    PrintLine(NArchErr, "Huracán#: " & HuracanNumero & ". La Fecha del aviso: " & aa & ", en el Huracán: " & aviso.Cabeza.Nombre & ", es incorrecta. " & _
                     "La fecha es menor a la fecha de inicio. " & _
                     "Fecha Error: " & aviso.Aviso(aa).Fecha & ". Fecha Inicio: " & FechaInicio)
                End If
                If fecha < FechaAnterior Then
                    PrintLine(NArchErr, "Huracán#: " & HuracanNumero & ". La Fecha del aviso: " & aa & ", en el Huracán: " & aviso.Cabeza.Nombre & ", es incorrecta. " & _
                     "La fecha es menor a la fecha Anterior. " & _
                     "Fecha Error: " & fecha & ". Fecha Anterior: " & FechaAnterior)
                End If
                'Revisiones de presión
                If aviso.Aviso(aa).Presion < 810 Or aviso.Aviso(aa).Presion > 1013 Then
                    PrintLine(NArchErr, "Huracán#: " & HuracanNumero & ". La Presión del aviso: " & aa & ", en el Huracán: " & aviso.Cabeza.Nombre & ", es incorrecta. " & _
                     "Presión Error: " & aviso.Aviso(aa).Presion)
                End If
                'Revisiones de Velocidad
                If aviso.Aviso(aa).Velocidad < 0 Or aviso.Aviso(aa).Velocidad > 300 Then
                    PrintLine(NArchErr, "Huracán#: " & HuracanNumero & ". La Velocidad del aviso: " & aa & ", en el Huracán: " & aviso.Cabeza.Nombre & ", es incorrecta. " & _
                     "Velocidad Error: " & aviso.Aviso(aa).Velocidad)
                End If
            End If
            'Revisar si Todas las presiones sin 0 son menor a 1013
            If aviso.Aviso(aa).Presion = 98 Then aviso.Aviso(aa).Presion = 980
            If aviso.Aviso(aa).Presion < 810 Then aviso.Aviso(aa).Presion = 995
        Next aa
    End Sub
End Module
