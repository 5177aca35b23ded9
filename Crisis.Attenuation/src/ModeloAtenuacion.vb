Imports System.IO
Imports Crisis.GeneralFunctions
Imports WELTEZO.RandomFunctions

Namespace Attenuation
    ''' <summary>
    ''' Modelo de atenuación: una tabla de la mediana de la intensidad y de la desviación de su
    ''' logaritmo natural sobre periodos, magnitudes y distancias (km, medidas como TipoDis).
    ''' TipoBuiltIn 0 es un modelo de tabla, que WriteTablaBinaria escribe; 1 a NUM_MODBI son los
    ''' modelos interconstruidos, cuya tabla sale de una fórmula (Initialize(k)) y se guarda en
    ''' MODBI. Calaca multiplica la mediana por CoefUnidades. Parametros, WAmaxBI y NombreModelo
    ''' solo se guardan con el modelo.
    ''' </summary>
    Public Structure ModeloAtenuacion
        Public Const NUM_MODBI As Integer = 1
        Public Shared MODBI(NUM_MODBI) As ModeloAtenuacion
        Public TipoBuiltIn As Short
        Public Parametros() As Double
        Public WAmaxBI As Double
        Public CoefUnidades As Double
        Public NombreModelo As String
        Public TipoDis As TipoDistancia
        ' Nodos crecientes, desde 1: Periodos(p), Magnitudes(m), Distancias(d) (positivas);
        ' Mediana(p, m, d) y Sigma(p, m, d).
        Private Periodos(), Magnitudes(), Distancias() As Double
        Private Mediana(,,), Sigma(,,) As Double

        ''' <summary>
        ''' Modelo de tabla vacío con lugar para NumMagnitudes, NumDistancias y NumPeriodos nodos.
        ''' </summary>
        Public Sub Initialize(ByVal NumMagnitudes As Integer, ByVal NumDistancias As Integer, ByVal NumPeriodos As Integer)
            TipoBuiltIn = 0
            ReDim Parametros(3)
            WAmaxBI = 0 : CoefUnidades = 1 : NombreModelo = "" : TipoDis = TipoDistancia.RoEpicentral
            DimensionaTabla(NumMagnitudes, NumDistancias, NumPeriodos)
        End Sub

        ''' <summary>
        ''' Modelo interconstruido k. 1: Joyner y Boore (1981), aceleración máxima del terreno en gal
        ''' (cm/s²), log10 A[g] = -1.02 + 0.249 M - log10 r - 0.00255 r, r = raíz(d² + 7.3²), d la
        ''' distancia Joyner-Boore, desviación 0.26 en log10; igual para todo periodo.
        ''' </summary>
        Public Sub Initialize(ByVal k As Integer)
            Initialize(8, 30, 1)
            TipoBuiltIn = CShort(k)
            NombreModelo = "Joyner y Boore (1981)"
            TipoDis = TipoDistancia.JoynerBoore
            Periodos(1) = 0
            For im As Integer = 1 To 8
                Magnitudes(im) = 4.5 + 0.5 * (im - 1)
            Next
            For id As Integer = 1 To 30
                Distancias(id) = 500 ^ ((id - 1) / 29)
                Dim r As Double = Math.Sqrt(Distancias(id) ^ 2 + 7.3 ^ 2)
                For im As Integer = 1 To 8
                    Mediana(1, im, id) = 981 * 10 ^ (-1.02 + 0.249 * Magnitudes(im) - Math.Log10(r) - 0.00255 * r)
                    Sigma(1, im, id) = 0.26 * Math.Log(10)
                Next
            Next
        End Sub

        Private Sub DimensionaTabla(ByVal nm As Integer, ByVal nd As Integer, ByVal np As Integer)
            ReDim Magnitudes(nm), Distancias(nd), Periodos(np)
            ReDim Mediana(np, nm, nd), Sigma(np, nm, nd)
        End Sub

        ''' <summary>
        ''' Mediana (por CoefUnidades) y desviación del logaritmo de la intensidad, lognormal. El
        ''' logaritmo de la mediana y la desviación se interpolan linealmente en el periodo, la
        ''' magnitud y el logaritmo de la distancia; fuera de la tabla valen los de su borde. La
        ''' profundidad no entra en los modelos de aquí.
        ''' </summary>
        Public Function Calaca(ByVal Periodo As Double, ByVal Magnitud As Double, ByVal Distancia As Double, ByVal Profundidad As Double) As VariableAleatoria
            Dim ip, im, id As Integer
            Dim fp, fm, fd, w, lnMed, sig As Double
            Ubica(Periodos, Periodo, False, ip, fp)
            Ubica(Magnitudes, Magnitud, False, im, fm)
            Ubica(Distancias, Distancia, True, id, fd)
            For a As Integer = 0 To 1
                For b As Integer = 0 To 1
                    For c As Integer = 0 To 1
                        w = If(a = 0, 1 - fp, fp) * If(b = 0, 1 - fm, fm) * If(c = 0, 1 - fd, fd)
                        If w > 0 Then
                            lnMed += w * Math.Log(Mediana(ip + a, im + b, id + c))
                            sig += w * Sigma(ip + a, im + b, id + c)
                        End If
                    Next
                Next
            Next
            Calaca = New VariableAleatoria(TipoDistribucion.LogNormal)
            Calaca.Central = CoefUnidades * Math.Exp(lnMed)
            Calaca.Dispersion = sig
        End Function

        ' Nodo i de X(1 a N) que precede a valor y fracción f hacia el siguiente (en logaritmos si
        ' Logaritmico); fuera de los extremos f se recorta a 0 o 1.
        Private Shared Sub Ubica(ByVal X() As Double, ByVal valor As Double, ByVal Logaritmico As Boolean, ByRef i As Integer, ByRef f As Double)
            Dim n As Integer = UBound(X)
            i = 1 : f = 0
            If n < 2 Then Return
            Do While i < n - 1 AndAlso valor > X(i + 1)
                i += 1
            Loop
            If Logaritmico Then
                f = (Math.Log(valor) - Math.Log(X(i))) / (Math.Log(X(i + 1)) - Math.Log(X(i)))
            Else
                f = (valor - X(i)) / (X(i + 1) - X(i))
            End If
            f = Math.Max(0, Math.Min(1, f))
        End Sub

        ''' <summary>
        ''' Tabla en binario: TipoDis, número de magnitudes, distancias y periodos (Int32), los nodos
        ''' (Double) y, por periodo, magnitud y distancia, la mediana y la desviación.
        ''' </summary>
        Public Sub WriteTablaBinaria(ByVal bw As BinaryWriter)
            Dim nm As Integer = UBound(Magnitudes), nd As Integer = UBound(Distancias), np As Integer = UBound(Periodos)
            bw.Write(CInt(TipoDis)) : bw.Write(nm) : bw.Write(nd) : bw.Write(np)
            For Each x As Double In Magnitudes.Skip(1).Concat(Distancias.Skip(1)).Concat(Periodos.Skip(1))
                bw.Write(x)
            Next
            For p As Integer = 1 To np
                For m As Integer = 1 To nm
                    For d As Integer = 1 To nd
                        bw.Write(Mediana(p, m, d)) : bw.Write(Sigma(p, m, d))
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' Un modelo de tabla lee la tabla de WriteTablaBinaria; uno interconstruido toma la de
        ''' MODBI(TipoBuiltIn) y no lee nada. Devuelve los avisos de lo que encuentra mal. Las
        ''' ordenadas no intervienen.
        ''' </summary>
        Public Function LlenaTablaAtenuacionBinaria(ByVal br As BinaryReader, ByVal Ordenadas() As Ordenadas) As ArrayList
            Dim avisos As New ArrayList
            If TipoBuiltIn <> 0 Then
                If TipoBuiltIn < 1 Or TipoBuiltIn > NUM_MODBI Then
                    avisos.Add(NombreModelo & ": no existe el modelo interconstruido " & TipoBuiltIn)
                    Return avisos
                End If
                If MODBI(TipoBuiltIn).Mediana Is Nothing Then MODBI(TipoBuiltIn).Initialize(CInt(TipoBuiltIn))
                With MODBI(TipoBuiltIn)
                    TipoDis = .TipoDis : Periodos = .Periodos : Magnitudes = .Magnitudes : Distancias = .Distancias
                    Mediana = .Mediana : Sigma = .Sigma
                End With
                Return avisos
            End If
            TipoDis = CType(br.ReadInt32, TipoDistancia)
            Dim nm As Integer = br.ReadInt32, nd As Integer = br.ReadInt32, np As Integer = br.ReadInt32
            DimensionaTabla(nm, nd, np)
            For m As Integer = 1 To nm : Magnitudes(m) = br.ReadDouble : Next
            For d As Integer = 1 To nd : Distancias(d) = br.ReadDouble : Next
            For p As Integer = 1 To np : Periodos(p) = br.ReadDouble : Next
            Dim positivas As Boolean = True
            For p As Integer = 1 To np
                For m As Integer = 1 To nm
                    For d As Integer = 1 To nd
                        Mediana(p, m, d) = br.ReadDouble : Sigma(p, m, d) = br.ReadDouble
                        positivas = positivas And Mediana(p, m, d) > 0
                    Next
                Next
            Next
            If Not (Crece(Magnitudes, Double.NegativeInfinity) And Crece(Distancias, 0) And Crece(Periodos, Double.NegativeInfinity)) Then
                avisos.Add(NombreModelo & ": la tabla no tiene magnitudes, distancias positivas o periodos crecientes")
            End If
            If Not positivas Then avisos.Add(NombreModelo & ": la tabla tiene medianas que no son positivas")
            Return avisos
        End Function

        ' Si X(1 a N) no está vacío, empieza arriba de piso y crece.
        Private Shared Function Crece(ByVal X() As Double, ByVal piso As Double) As Boolean
            If UBound(X) < 1 OrElse X(1) <= piso Then Return False
            For i As Integer = 2 To UBound(X)
                If X(i) <= X(i - 1) Then Return False
            Next
            Return True
        End Function
    End Structure
End Namespace
