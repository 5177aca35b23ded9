''' <summary>
''' Constructors store copies of their arguments, but Vertice returns the stored points themselves,
''' so changing its result changes the segment.
''' </summary>
<Serializable()> _
<CLSCompliant(True)> _
Public Class Segmento

    Private V1 As PointType
    Private V2 As PointType

    Sub New()
        V1 = New PointType
        V2 = New PointType
    End Sub

    Sub New(ByVal newV1 As PointType, ByVal newV2 As PointType)
        V1 = New PointType(newV1)
        V2 = New PointType(newV2)
    End Sub

    ReadOnly Property Box() As BoundingBox
        Get
            Return New BoundingBox(Math.Min(V1.x, V2.x), Math.Max(V1.x, V2.x), _
                                   Math.Min(V1.y, V2.y), Math.Max(V1.y, V2.y))
        End Get
    End Property

    Shared Function BoundingBoxesIntersect(ByVal S1 As Segmento, ByVal S2 As Segmento) As Boolean
        Dim A, B As BoundingBox
        A = S1.Box
        B = S2.Box
        BoundingBoxesIntersect = A.Intersects(B)
    End Function

    ''' <summary>
    ''' Any index other than 1 or 2 returns Nothing.
    ''' </summary>
    Default ReadOnly Property Vertice(ByVal Index As Short) As PointType
        Get
            Select Case Index
                Case 1
                    Return V1
                Case 2
                    Return V2
            End Select
        End Get
    End Property
    ReadOnly Property Length() As Single
        Get
            Return (V2 - V1).Magnitud()
        End Get
    End Property
    ''' <summary>
    ''' Builds a new segment from copies of the arguments; this instance is not used.
    ''' </summary>
    Function FillWithVertex(ByVal newV1 As PointType, ByVal newV2 As PointType) As Segmento
        FillWithVertex = New Segmento
        FillWithVertex.V1.IgualaCon(newV1)
        FillWithVertex.V2.IgualaCon(newV2)
    End Function

    ' dado el vector principal escoje un vector cualquiera perpendicular
    ' a esta y construye un marco normalizado
    Function SacaVectoresUnitarios() As Triangulo
        ' The returned vectors run from the midpoint to each end and are not unit length: V1 =
        ' (0,0,0), V2 = (2,0,0) gives (-1,0,0) and (1,0,0).
        Dim e1, e2, meanPoint As PointType

        e1 = New PointType
        e2 = New PointType

        meanPoint = V1 + (V2 - V1) / 2

        e1.IgualaCon(V1 - meanPoint)
        e2.IgualaCon(V2 - meanPoint)

        Return Triangulo.LlenaConVertices(e1, e2, PointType.PuntoNulo)
    End Function

    ' pasa un segmento del marco kilónimetros al marco geodesicas
    Function KiloNormaliza(ByRef P0 As PointType) As Segmento

        ' No le gusta al compilador que pase el punto con un parámetro ByVal
        ' definidos con su valor inicial, como ByVal.
        KiloNormaliza = New Segmento
        ' Converts both ends from degrees to kilometres about P0.
        KiloNormaliza.V1 = V1.KiloNormaliza(P0)
        KiloNormaliza.V2 = V2.KiloNormaliza(P0)
    End Function

    Sub Iguala(ByVal S As Segmento)
        V1.IgualaCon(S.V1)
        V2.IgualaCon(S.V2)
    End Sub

    ''' <summary>
    ''' PCercano must already hold a point, because the zero-length and end-point branches copy into
    ''' it while the interior branch replaces it. For V1 = (0,0,0), V2 = (10,0,0) and P0 = (4,3,0),
    ''' the closest point is (4,0,0) at distance 3.
    ''' </summary>
    Function MinDistToSite(ByVal P0 As PointType, ByRef PCercano As PointType) As Double
        Dim L2, Proyeccion As Double
        Dim v, w As PointType
        Dim dist1, dist2 As Double

        v = Me.V2 - Me.V1
        w = P0 - Me.V1

        L2 = v.Dot(v)

        If L2 = 0 Then MinDistToSite = (P0 - V1).Magnitud : PCercano.IgualaCon(V1) : Exit Function

        Proyeccion = v.Dot(w) / L2
        If Proyeccion >= 0 And Proyeccion <= 1 Then
            PCercano = Me.V1 + v * Proyeccion
            MinDistToSite = (P0 - PCercano).Magnitud
        Else
            dist1 = (P0 - Me.V1).Magnitud
            dist2 = (P0 - Me.V2).Magnitud

            If dist1 < dist2 Then
                PCercano.IgualaCon(Me.V1)
                MinDistToSite = dist1
            Else
                PCercano.IgualaCon(Me.V2)
                MinDistToSite = dist2
            End If
        End If
    End Function

    ''' <summary>
    ''' Works in the xy plane only. The strict bounds mean segments that only touch, as at a shared
    ''' vertex, do not cross. The box test is applied only to segments on one line; its strict
    ''' Intersects gives False there for a shared end and for any horizontal or vertical pair. (0,0)-(2,2) and
    ''' (0,2)-(2,0) give ua = ub = 0.5 and do cross.
    ''' </summary>
    Shared Function TheseSegmentsCross(ByVal S1 As Segmento, ByVal S2 As Segmento) As Boolean
        ' acordate, para triangular las intersecciones no pueden contarse
        Dim psi As Double
        Dim P1, P2, P3, P4 As PointType
        ' P1,P2 son los vertices de S1
        P1 = New PointType(S1.V1.x, S1.V1.y, 0)
        P2 = New PointType(S1.V2.x, S1.V2.y, 0)
        ' P3,P4 son los vertices de S2
        P3 = New PointType(S2.V1.x, S2.V1.y, 0)
        P4 = New PointType(S2.V2.x, S2.V2.y, 0)

        ' Calculate the equations of the two lines.
        psi = (P4.y - P3.y) * (P2.x - P1.x) - _
            (P4.x - P3.x) * (P2.y - P1.y)
        Dim ua As Double = (P4.x - P3.x) * (P1.y - P3.y) - _
                    (P4.y - P3.y) * (P1.x - P3.x)
        Dim ub As Double = (P2.x - P1.x) * (P1.y - P3.y) - _
                    (P2.y - P1.y) * (P1.x - P3.x)

        ' Are the lines coincident? 
        If psi <> 0 Then
            ' get the coefficients of the lines at the intersection.
            ua /= psi
            ub /= psi
            ' Return false if the intersection is outside the segments.
            Return (ua > 0 _
            And ua < 1 _
            And ub > 0 _
            And ub < 1)
        Else
            ' Lines are coincident; suppose they overlap.
            Return ua = 0 And _
               ub = 0 And BoundingBoxesIntersect(S1, S2)
        End If
    End Function

End Class
