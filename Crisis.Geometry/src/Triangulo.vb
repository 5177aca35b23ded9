<Serializable()> _
<CLSCompliant(True)> _
Public Class Triangulo

    Private V1 As PointType
    Private V2 As PointType
    Private V3 As PointType

#Region "Constructores"
    Sub New()
        V1 = New PointType
        V2 = New PointType
        V3 = New PointType
    End Sub

    ''' <summary>
    ''' Returns the stored vertex itself; an index outside 1 to 3 returns Nothing.
    ''' </summary>
    Default ReadOnly Property Vertice(ByVal Index As Short) As PointType
        Get
            Select Case Index
                Case 1
                    Return V1
                Case 2
                    Return V2
                Case 3
                    Return V3
            End Select
        End Get
    End Property

    ReadOnly Property Centroide() As PointType

        Get
            ' Calcula Centroide del triángulo
            Return (V1 + V2 + V3) / 3
        End Get
    End Property

    ''' <summary>
    ''' Half the cross-product length, so it holds in 3D. With the flag set, vertices are read as
    ''' degrees and converted to kilometres about V1, giving km². For (0,0),(2,0),(0,2) the result
    ''' is 2.
    ''' </summary>
    ReadOnly Property Area(Optional ByVal CoordenadasEnGrados As Boolean = False) As Single
        Get
            Dim T As Triangulo

            If CoordenadasEnGrados Then
                T = New Triangulo
                T.Iguala(Me.KiloNormalizaTriangulo(V1))
                Return ((T.V2 - T.V1) & (T.V3 - T.V1)).Magnitud / 2

            Else
                Return ((V2 - V1) & (V3 - V1)).Magnitud / 2
            End If
        End Get
    End Property

    ''' <summary>
    ''' Copies the coordinates, so later changes to the arguments do not reach the triangle.
    ''' </summary>
    Shared Function LlenaConVertices(ByVal newV1 As PointType, ByVal newV2 As PointType, ByVal newV3 As PointType) As Triangulo
        LlenaConVertices = New Triangulo
        LlenaConVertices.V1.IgualaCon(newV1)
        LlenaConVertices.V2.IgualaCon(newV2)
        LlenaConVertices.V3.IgualaCon(newV3)
    End Function
#End Region

    Function DivideEn4() As Triangulo()
        Dim m1, m2, m3 As PointType
        ' Indices run 0 to 4. Index 0 stays Nothing and the four quarter triangles sit at 1 to 4,
        ' with 2 as the middle one.
        Dim Nuevos(4) As Triangulo
        ' Divide un triángulo en 4, medimos desde el vertice V1
        ' se suman los vértices, y se dividen en 2, la suma de 
        ' los dos primeros bisecta al segmento entre estos 
        ' primeros vértices asi m1 es el punto medio del segmento
        ' 1-2 y entonces se construye el triangulo 1,3,m1

        m1 = (V1 + V2) / 2
        m2 = (V2 + V3) / 2
        m3 = (V1 + V3) / 2

        Nuevos(1) = LlenaConVertices(V1, m1, m3)
        Nuevos(2) = LlenaConVertices(m1, m2, m3)
        Nuevos(3) = LlenaConVertices(m1, V2, m2)
        Nuevos(4) = LlenaConVertices(m2, V3, m3)

        DivideEn4 = Nuevos
    End Function

    ''' <summary>
    ''' Pcloser must already hold a point for the edge branch, which copies into it; the plane
    ''' branch replaces it with a new point.
    ''' </summary>
    Function MinDistToSite(ByVal PSitio As PointType, ByRef Pcloser As PointType) As Double
        Dim VectorSitio, Vcentroide As PointType
        Dim Base, Spanned As Triangulo
        Dim P0, Vi1, Vi2, Vi3 As PointType
        Dim Proy, SitioCloser1, SitioCloser2, SitioCloser3 As New PointType
        Dim dist1, dist2, dist3, MinDist As Double

        ' Calculamos la base ortonormal desde el centroide a los puntos del triángulo
        Base = Me.SacaVectoresUnitarios
        Vcentroide = Me.Centroide

        VectorSitio = PSitio - Vcentroide

        Vi1 = Me.V1 - Vcentroide
        Vi2 = Me.V2 - Vcentroide
        Vi3 = Me.V3 - Vcentroide

        Proy = VectorSitio.Rota(Base.Vertice(1), Base.Vertice(2), Base.Vertice(3))
        Vi1 = Vi1.Rota(Base.Vertice(1), Base.Vertice(2), Base.Vertice(3))
        Vi2 = Vi2.Rota(Base.Vertice(1), Base.Vertice(2), Base.Vertice(3))
        Vi3 = Vi3.Rota(Base.Vertice(1), Base.Vertice(2), Base.Vertice(3))

        Spanned = LlenaConVertices(Vi1, Vi2, Vi3)

        If Spanned.InsideTriangulo(Proy) Then
            ' Dropping the component along the normal e3 projects the site onto the triangle's
            ' plane.
            P0 = New PointType(Proy.x, Proy.y, 0)
            Pcloser = P0.AntiRota(Base.Vertice(1), Base.Vertice(2), Base.Vertice(3))
            Pcloser += Vcentroide
            MinDistToSite = (Pcloser - PSitio).Magnitud
        Else
            ' Proyectamos cada segmento sobre el punto y encontramos
            ' el mínimo
            dist1 = (New Segmento(V1, V2)).MinDistToSite(PSitio, SitioCloser1)
            dist2 = (New Segmento(V2, V3)).MinDistToSite(PSitio, SitioCloser2)
            dist3 = (New Segmento(V3, V1)).MinDistToSite(PSitio, SitioCloser3)

            Pcloser.IgualaCon(SitioCloser1)
            MinDist = dist1
            ' Strict comparisons keep the earlier edge on ties.
            If dist2 < MinDist Then
                Pcloser.IgualaCon(SitioCloser2)
                MinDist = dist2
            End If
            If dist3 < MinDist Then
                Pcloser.IgualaCon(SitioCloser3)
                MinDist = dist3
            End If
            MinDistToSite = MinDist
        End If
    End Function

    ' dado el vector principal de un triángulo escoje dos 
    ' vectores ortogonales normalizados
    Function SacaVectoresUnitarios() As Triangulo
        ' The frame is centred on the centroid: e1 points toward V2, e3 is the normal Ry × Rz, and
        ' e2 = e3 × e1 completes a right-handed set. A collinear triangle has a zero normal and
        ' gives NaN components.
        Dim Rx, Ry, Rz, yux, uzux As PointType
        Dim Centroide, e1, e2, e3 As New PointType

        Centroide.IgualaCon(Me.Centroide)
        Rx = Me.V1 - Centroide
        Ry = Me.V2 - Centroide
        Rz = Me.V3 - Centroide
        ' Ry & Rz : define a la nueva base
        ' uz & ux : producto vectorial entre Ry Rz
        uzux = Ry & Rz
        yux = uzux & Ry

        e1 = Ry.Normaliza
        e2 = yux.Normaliza
        e3 = uzux.Normaliza

        Return Triangulo.LlenaConVertices(e1, e2, e3)
    End Function

    ' dado el vector principal escoje un vector cualquiera perpendicular
    ' a esta y construye un marco normalizado
    Function SacaVectoresSegmento() As Triangulo
        ' Uses only V1 and V2; the vectors run from their midpoint and are not unit length.
        Dim e1, e2, meanPoint As PointType

        e1 = New PointType
        e2 = New PointType

        meanPoint = V1 + (V2 - V1) / 2

        e1.IgualaCon(V1 - meanPoint)
        e2.IgualaCon(V2 - meanPoint)

        Return LlenaConVertices(e1, e2, PointType.PuntoNulo)
    End Function

    ''' <summary>
    ''' Whether P lies inside the triangle's xy projection, its edges and vertices included.
    ''' </summary>
    Function InsideTriangulo(ByVal P As PointType) As Boolean
        Dim d1, d2, d3 As Double
        d1 = (V2.x - V1.x) * (P.y - V1.y) - (V2.y - V1.y) * (P.x - V1.x)
        d2 = (V3.x - V2.x) * (P.y - V2.y) - (V3.y - V2.y) * (P.x - V2.x)
        d3 = (V1.x - V3.x) * (P.y - V3.y) - (V1.y - V3.y) * (P.x - V3.x)
        Return Not ((d1 < 0 Or d2 < 0 Or d3 < 0) And (d1 > 0 Or d2 > 0 Or d3 > 0))
    End Function

    Function KiloNormalizaTriangulo(ByRef P0 As PointType) As Triangulo

        ' No le gusta al compilador que pase el método con los parametros
        ' definidos con su valor inicial, como ByVal.
        KiloNormalizaTriangulo = New Triangulo
        KiloNormalizaTriangulo.V1 = V1.KiloNormaliza(P0)
        KiloNormalizaTriangulo.V2 = V2.KiloNormaliza(P0)
        KiloNormalizaTriangulo.V3 = V3.KiloNormaliza(P0)
    End Function

    Sub Iguala(ByVal T As Triangulo)
        V1.IgualaCon(T.V1)
        V2.IgualaCon(T.V2)
        V3.IgualaCon(T.V3)
    End Sub

    ''' <summary>
    ''' Gives heights on the plane through the three vertices, outside the triangle as well. Delta
    ''' is twice the signed area of the xy projection; when it is zero, -1000 is returned. For V1 =
    ''' (0,0,0), V2 = (1,0,10), V3 = (0,1,20) and the point (0.5, 0.5), u1 = u2 = 0.5 and the height
    ''' is 15.
    ''' </summary>
    Function CalculaH(ByVal x As Double, ByVal y As Double) As Double
        ' dada un punto (kmx,kmy) sobre el plano definido por V1, V2, V3
        ' calcula su cota Z al ajustarse al plano
        Dim bx, cx, dx, cy, Delta, u1, u2 As Double
        Dim ey As Double
        Dim bz As Double
        Dim cz As Double
        Dim by As Double

        bx = V2.x - V1.x
        by = V2.y - V1.y
        bz = V2.z - V1.z
        cx = V3.x - V1.x
        cy = V3.y - V1.y
        cz = V3.z - V1.z
        dx = x - V1.x
        ey = y - V1.y


        '    delta da el area del triangulo formado por los vectores B=(bx,by) y c=(cx,cy)
        '   buscamos los valores de U1 y U2 que satisfagan  el
        '   siguiente sistema de ecuaciones

        '   dx = (U1*bx+U2*cx)*Delta      dx =bx*u1+cx*u2
        '   dy = (U1*by+U2*cy)*Delta      dy =by*u1+cy*u2

        ' multiplicando en cruz se obtiene
        Delta = bx * cy - cx * by

        If Delta <> 0 Then
            u1 = (dx * cy - ey * cx) / Delta
            u2 = (-dx * by + ey * bx) / Delta
            CalculaH = V1.z + u1 * bz + u2 * cz
        Else
            CalculaH = -1000
        End If
    End Function

End Class
