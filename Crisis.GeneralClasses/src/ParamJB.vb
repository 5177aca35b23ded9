Imports Crisis.Geometry
Imports Crisis.GeneralFunctions

Namespace Clases
    ''' <summary>
    ''' Geometría de una ruptura. Centro va en km desde el origen del sismo (x al este, y al norte,
    ''' z la profundidad) y VectorUnitario(1 a 3) son sus ejes en ese marco: a lo largo de la
    ''' ruptura, a lo ancho y su normal. Una fuente areal rompe un rectángulo en el plano de los
    ''' ejes 1 y 2 de lado L = K1·exp(K2·M), multiplicado por FacL a lo largo y FacW a lo ancho, con
    ''' su centro desplazado DesL y DesW km del Centro sobre los ejes 1 y 2. Una fuente puntual es el
    ''' Centro.
    ''' </summary>
    Public Class ParamJB
        Public Centro As New PointType
        Public VectorUnitario(3) As PointType
        Private DesL, DesW, FacL, FacW As Double
        ' Ruptura de la última SacaRDCalaca (centro y semilados), la que usa SacaProf.
        Private CentroRup As New PointType
        Private SemiL, SemiW As Double

        Public Sub New()
            Me.New(Triangulo.LlenaConVertices(New PointType(1, 0, 0), New PointType(0, 1, 0), New PointType(0, 0, 1)), New PointType, 0, 0, 1, 1)
        End Sub

        ''' <summary>
        ''' Los vértices 1 a 3 de Ejes son los vectores unitarios.
        ''' </summary>
        Public Sub New(ByVal Ejes As Triangulo, ByVal newCentro As PointType, ByVal newDesL As Double, ByVal newDesW As Double, ByVal newFacL As Double, ByVal newFacW As Double)
            Centro.IgualaCon(newCentro)
            For i As Short = 1 To 3
                VectorUnitario(i) = New PointType(Ejes(i))
            Next
            DesL = newDesL : DesW = newDesW : FacL = newFacL : FacW = newFacW
            CentroRup.IgualaCon(Centro)
        End Sub

        Public Sub IgualaCon(ByVal Otro As ParamJB)
            Centro.IgualaCon(Otro.Centro)
            For i As Integer = 1 To 3
                VectorUnitario(i) = New PointType(Otro.VectorUnitario(i))
            Next
            DesL = Otro.DesL : DesW = Otro.DesW : FacL = Otro.FacL : FacW = Otro.FacW
            CentroRup.IgualaCon(Otro.CentroRup) : SemiL = Otro.SemiL : SemiW = Otro.SemiW
        End Sub

        ''' <summary>
        ''' Distancia en km del Sitio (km desde el origen del sismo) a la ruptura de la Magnitud dada.
        ''' Con UsaTipoModelo se mide la del modelo (TipoModelo); sin él, TipoDist. RoEpicentral es la
        ''' distancia horizontal al Centro; JoynerBoore, la horizontal a la proyección en superficie
        ''' de la ruptura (0 sobre ella). La ruptura queda para SacaProf.
        ''' </summary>
        Public Function SacaRDCalaca(ByVal Tipo As TipoSource, ByVal K1 As Double, ByVal K2 As Double, ByVal TipoModelo As TipoDistancia, ByVal Sitio As PointType,
                                     ByVal Magnitud As Double, ByVal TipoDist As TipoDistancia, ByVal UsaTipoModelo As Boolean) As Double
            Dim L As Double = 0
            Dim u, v As Double
            CentroRup = New PointType(Centro)
            If Tipo = TipoSource.Areal Then
                L = K1 * Math.Exp(K2 * Magnitud)
                CentroRup = Centro + VectorUnitario(1) * DesL + VectorUnitario(2) * DesW
            End If
            SemiL = FacL * L / 2 : SemiW = FacW * L / 2
            If UsaTipoModelo Then TipoDist = TipoModelo
            If TipoDist = TipoDistancia.RoEpicentral Then Return Math.Sqrt((Sitio.x - Centro.x) ^ 2 + (Sitio.y - Centro.y) ^ 2)
            Return Cercano(Sitio, u, v)
        End Function

        ''' <summary>
        ''' Profundidad del punto de la ruptura de la última SacaRDCalaca que en planta queda más
        ''' cerca del Sitio; en una fuente puntual, la del Centro.
        ''' </summary>
        Public Function SacaProf(ByVal Sitio As PointType) As Double
            Dim u, v As Double
            Cercano(Sitio, u, v)
            Return CentroRup.z + u * VectorUnitario(1).z + v * VectorUnitario(2).z
        End Function

        ' Distancia horizontal del Sitio a la proyección en superficie de la ruptura, y en (u, v) las
        ' coordenadas sobre los ejes 1 y 2 del punto de la ruptura que la da. Dentro de la
        ' proyección es 0; fuera, el mínimo está en uno de los cuatro bordes.
        Private Function Cercano(ByVal Sitio As PointType, ByRef u As Double, ByRef v As Double) As Double
            Dim a As PointType = VectorUnitario(1), b As PointType = VectorUnitario(2)
            Dim dx As Double = Sitio.x - CentroRup.x, dy As Double = Sitio.y - CentroRup.y
            Dim det As Double = a.x * b.y - a.y * b.x
            Dim mejor As Double = Double.MaxValue
            If det <> 0 Then
                u = (dx * b.y - dy * b.x) / det
                v = (a.x * dy - a.y * dx) / det
                If Math.Abs(u) <= SemiL And Math.Abs(v) <= SemiW Then Return 0
            End If
            For Each lado As Integer In {-1, 1}
                Prueba(lado * SemiL, Recorta(Proyecta(dx - lado * SemiL * a.x, dy - lado * SemiL * a.y, b), SemiW), dx, dy, mejor, u, v)
                Prueba(Recorta(Proyecta(dx - lado * SemiW * b.x, dy - lado * SemiW * b.y, a), SemiL), lado * SemiW, dx, dy, mejor, u, v)
            Next
            Return mejor
        End Function

        Private Sub Prueba(ByVal uu As Double, ByVal vv As Double, ByVal dx As Double, ByVal dy As Double, ByRef mejor As Double, ByRef u As Double, ByRef v As Double)
            Dim a As PointType = VectorUnitario(1), b As PointType = VectorUnitario(2)
            Dim d As Double = Math.Sqrt((dx - uu * a.x - vv * b.x) ^ 2 + (dy - uu * a.y - vv * b.y) ^ 2)
            If d < mejor Then mejor = d : u = uu : v = vv
        End Sub

        ' Coordenada sobre e (en planta) del vector (px, py); 0 si e es vertical.
        Private Shared Function Proyecta(ByVal px As Double, ByVal py As Double, ByVal e As PointType) As Double
            Dim n As Double = e.x * e.x + e.y * e.y
            Return If(n > 0, (px * e.x + py * e.y) / n, 0)
        End Function

        Private Shared Function Recorta(ByVal x As Double, ByVal s As Double) As Double
            Return Math.Max(-s, Math.Min(s, x))
        End Function
    End Class
End Namespace
