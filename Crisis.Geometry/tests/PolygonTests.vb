Imports Crisis.Geometry
Imports Xunit

Public Class PolygonTests
    Friend Shared Function Pol(ParamArray c() As Double) As Poligono
        ' Triples x, y, z.
        Dim P As New Poligono(0)
        For i As Integer = 0 To c.Length - 1 Step 3
            P.AddVertice(i \ 3 + 1, New PointType(c(i), c(i + 1), c(i + 2)))
        Next i
        Return P
    End Function

    Private Shared Function Cuadro(ByVal x0 As Double, ByVal y0 As Double, ByVal lado As Double) As Poligono
        Return Pol(x0, y0, 0, x0 + lado, y0, 0, x0 + lado, y0 + lado, 0, x0, y0 + lado, 0)
    End Function

    Private Shared Function Orden(ByVal P As Poligono) As String
        Dim s As String = ""
        For k As Integer = 1 To P.Nver
            s &= P(k).x & "," & P(k).y & ";"
        Next k
        Return s
    End Function

    <Fact>
    Public Sub ContainmentMeasuresEditingAndTriangulation()
        Dim Q As Poligono = Cuadro(0, 0, 2)
        Q.PonAtributo(7)
        Assert.True(Q.InsidePol(New PointType(1, 1, 0)))
        Assert.False(Q.InsidePol(New PointType(3, 1, 0)))
        Dim Polis() As Poligono = {Nothing, Cuadro(10, 10, 1), Q}
        Assert.Equal(2, Poligono.InsideArrayOfPolygons(New PointType(1, 1, 0), Polis))
        Assert.Equal(7, Poligono.InsideArrayOfPolygons(New PointType(1, 1, 0), Polis, True))
        Assert.Equal(0, Poligono.InsideArrayOfPolygons(New PointType(5, 5, 0), Polis))
        Assert.Equal(-1, Poligono.InsideArrayOfPolygons(New PointType(1, 1, 0), {Nothing}))

        Dim C As PointType = Q.Centroide
        Assert.Equal(1.0, C.x, 9) : Assert.Equal(1.0, C.y, 9)
        Assert.Equal(4.0, Q.Area, 9)
        ' A one-degree square at the equator is 111.12 km a side.
        Assert.Equal(111.12 * 111.12, Cuadro(0, 0, 1).Area(True), 0)
        Dim Pmax As New PointType, Pmin As New PointType
        Q.GetBounds(Pmax, Pmin, True)
        Assert.Equal("2 2 0 0", Pmax.x & " " & Pmax.y & " " & Pmin.x & " " & Pmin.y)

        ' Editing: a copy owns its vertices; insert, remove, duplicates, validation.
        Dim E As New Poligono(Q)
        E.InsertVertice(2, New PointType(1, -1, 0))
        Assert.Equal("0,0;1,-1;2,0;2,2;0,2;", Orden(E))
        Assert.Equal("0,0;2,0;2,2;0,2;", Orden(Q))
        E.RemoveVertice(2)
        Assert.Equal(Orden(Q), Orden(E))
        E.InsertVertice(3, New PointType(2, 0, 0))
        E.InsertVertice(5, New PointType(2, 2, 0))
        E.QuitaDuplicados()
        Assert.Equal(Orden(Q), Orden(E))
        Assert.Equal("", Q.ValidateForCrisis())
        Assert.NotEqual("", Pol(0, 0, 0, 1, 0, 0).ValidateForCrisis())

        Dim errs As New ArrayList
        Dim T() As Triangulo = Q.Triangulate(errs)
        Assert.Equal(0, errs.Count)
        Assert.Equal(2, UBound(T))
        Assert.Equal(4.0, T(1).Area + T(2).Area, 6)
    End Sub

    <Fact>
    Public Sub QuitaDuplicados_AndCrossingsWithAxisSegments()
        Dim P As Poligono = Pol(0, 0, 0, 0, 0, 0, 0, 0, 0, 2, 0, 0, 2, 2, 0, 0, 2, 0)
        P.QuitaDuplicados()
        Assert.Equal("0,0;2,0;2,2;0,2;", Orden(P))
        ' Horizontal and vertical segments cross too; sharing only an end is still no crossing.
        Dim S = Function(x1 As Double, y1 As Double, x2 As Double, y2 As Double) New Segmento(New PointType(x1, y1, 0), New PointType(x2, y2, 0))
        Assert.True(Segmento.TheseSegmentsCross(S(1, 0, 1, 2), S(0, 1, 2, 1)))
        Assert.True(Segmento.TheseSegmentsCross(S(0, 1, 4, 1), S(1, 0, 3, 3)))
        Assert.False(Segmento.TheseSegmentsCross(S(0, 0, 2, 0), S(2, 0, 2, 2)))
        Assert.False(Segmento.TheseSegmentsCross(S(0, 0, 1, 0), S(1, 0, 2, 0)))
    End Sub

    <Fact>
    Public Sub InsidePol_CountsLowerAndLeftEdgesOnly_SoNeighboursTile()
        Dim Q As Poligono = Cuadro(0, 0, 2)
        Assert.True(Q.InsidePol(New PointType(0, 1, 0)))   ' left edge
        Assert.True(Q.InsidePol(New PointType(1, 0, 0)))   ' bottom edge
        Assert.False(Q.InsidePol(New PointType(2, 1, 0)))  ' right edge
        Assert.False(Q.InsidePol(New PointType(1, 2, 0)))  ' top edge
        Assert.True(Q.InsidePol(New PointType(0, 0, 0)))   ' lower-left vertex
        Assert.False(Q.InsidePol(New PointType(2, 0, 0)))
        Assert.False(Q.InsidePol(New PointType(2, 2, 0)))
        Assert.False(Q.InsidePol(New PointType(0, 2, 0)))
        ' A point on a shared edge belongs to exactly one neighbour; a vertex on the ray counts once.
        Dim Polis() As Poligono = {Nothing, Q, Cuadro(2, 0, 2)}
        Assert.Equal(2, Poligono.InsideArrayOfPolygons(New PointType(2, 1, 0), Polis))
        Dim Diamante As Poligono = Pol(0, -1, 0, 1, 0, 0, 0, 1, 0, -1, 0, 0)
        Assert.True(Diamante.InsidePol(New PointType(-0.5, 0, 0)))
        Assert.False(Diamante.InsidePol(New PointType(-1.5, 0, 0)))
    End Sub

    <Fact>
    Public Sub PonSentido_ReversesOnlyWhenTheOrderDiffers()
        Dim Q As Poligono = Cuadro(0, 0, 2)
        Q.PonSentido(TipoSentido.CounterClockWise)
        Assert.Equal("0,0;2,0;2,2;0,2;", Orden(Q))
        Q.PonSentido(TipoSentido.ClockWise)
        Assert.Equal("0,2;2,2;2,0;0,0;", Orden(Q))
        Assert.Null(Q.Centroide)
        Assert.Equal(4.0, Q.Area, 9)
        Q.PonSentido(TipoSentido.ClockWise)
        Assert.Equal("0,2;2,2;2,0;0,0;", Orden(Q))
        Q.PonSentido(TipoSentido.CounterClockWise)
        Assert.Equal("0,0;2,0;2,2;0,2;", Orden(Q))
    End Sub

    Private Shared Sub CubreElPoligono(ByVal P As Poligono, ByVal T() As Triangulo, ByVal area As Double)
        Assert.Equal(P.Nver - 2, UBound(T))
        Dim suma As Double = 0
        For k As Integer = 1 To UBound(T)
            suma += T(k).Area
        Next k
        Assert.Equal(area, suma, 4)
    End Sub

    <Fact>
    Public Sub Triangulate_ConcaveAndVerticalPolygons()
        ' Concave notch, given clockwise: every triangle lies inside and the areas add up.
        Dim errs As New ArrayList
        Dim V As Poligono = Pol(0, 0, 0, 0, 3, 0, 2, 1, 0, 4, 3, 0, 4, 0, 0)
        Dim T() As Triangulo = V.Triangulate(errs)
        CubreElPoligono(V, T, V.Area)
        For k As Integer = 1 To UBound(T)
            Assert.True(V.InsidePol(T(k).Centroide))
        Next k

        ' Vertical in XZ (y = 5): XY fails, XZ succeeds and the triangles keep y.
        Dim XZ As Poligono = Pol(0, 5, 0, 4, 5, 0, 4, 5, 3, 2, 5, 1, 0, 5, 3)
        T = XZ.Triangulate(errs)
        Assert.Equal(0, errs.Count)
        CubreElPoligono(XZ, T, 8)
        For k As Integer = 1 To UBound(T)
            For c As Short = 1 To 3
                Assert.Equal(5.0, T(k)(c).y, 9)
            Next c
        Next k
        Dim msg As String = ""
        Assert.Null(XZ.TriangulateInPlane(1, msg))
        Assert.NotEqual("", msg)

        ' Vertical in YZ (x = -2).
        Dim YZ As Poligono = Pol(-2, 0, 0, -2, 0, 2, -2, 3, 2, -2, 3, 0)
        T = YZ.Triangulate(errs)
        CubreElPoligono(YZ, T, 6)
        Assert.Equal(-2.0, T(1)(1).x, 9)

        ' No ear of this ring has an empty circumcircle, in either order: an ear holding no other
        ' vertex is cut instead, and every vertex is used.
        For Each W As Poligono In {Pol(0, 2, 0, 3, 2, 0, 1, 1, 0, 2, 1, 0, 4, 2, 0, 1, 3, 0), _
                                   Pol(1, 3, 0, 4, 2, 0, 2, 1, 0, 1, 1, 0, 3, 2, 0, 0, 2, 0)}
            T = W.Triangulate(errs)
            CubreElPoligono(W, T, 3)
            For k As Integer = 1 To UBound(T)
                Assert.True(W.InsidePol(T(k).Centroide))
            Next k
        Next W
        ' Given a clockwise square, Deldivide cuts nothing rather than a triangle of part of it.
        Dim xy(,) As Double = {{0, 0, 0, 0, 0}, {0, 0, 0, 2, 2}, {0, 0, 2, 2, 0}, {0, 0, 0, 0, 0}}
        Dim ixy3(3, 2) As Short, m As Integer
        Deldivide(4S, New Short() {0, 1, 2, 3, 4}, xy, m, ixy3)
        Assert.Equal(0S, ixy3(1, 2))

        ' No plane works for collinear points; too few vertices is reported as such.
        Assert.Null(Pol(0, 0, 0, 1, 1, 1, 2, 2, 2).Triangulate(errs))
        Assert.Equal(3, errs.Count)
        Assert.Null(Pol(0, 0, 0, 1, 1, 1).Triangulate(errs))
        Assert.Equal(1, errs.Count)
    End Sub
End Class
