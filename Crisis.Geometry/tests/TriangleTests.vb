Imports Crisis.Geometry
Imports Xunit

''' <summary>
''' Checks triangle measures and subdivision, point-to-segment distance, segment crossing and
''' BoundingBox operations against hand-computed numbers. Tri reads its nine arguments as three x,
''' y, z vertices.
''' </summary>
Public Class TriangleTests
    Private Shared Function Tri(ParamArray c() As Double) As Triangulo
        Return Triangulo.LlenaConVertices(New PointType(c(0), c(1), c(2)), New PointType(c(3), c(4), c(5)), New PointType(c(6), c(7), c(8)))
    End Function

    <Fact>
    Public Sub TrianglesSegmentsAndBoxes()
        Dim T As Triangulo = Tri(0, 0, 0, 2, 0, 0, 0, 2, 0)
        ' Both legs are 2, so the area is 2 · 2 / 2.
        Assert.Equal(2.0, T.Area, 6)
        ' With True each unit counts as 111.12 km, so a unit right triangle gives half of 111.12².
        Assert.Equal(111.12 * 111.12 / 2, Tri(0, 0, 0, 1, 0, 0, 0, 1, 0).Area(True), 0)
        Assert.Equal(2 / 3, T.Centroide.x, 6)
        Dim Q() As Triangulo = T.DivideEn4()
        ' DivideEn4 returns a one-based array of four triangles, each a quarter of the area 2.
        Assert.Equal(4, UBound(Q))
        For k As Integer = 1 To 4
            Assert.Equal(0.5, Q(k).Area, 6)
        Next k
        Assert.Equal(T.Centroide.y, Q(2).Centroide.y, 6)
        Dim cerca As New PointType
        ' The site lies 3 above an interior point of a flat triangle, so the distance is its
        ' height.
        Assert.Equal(3.0, T.MinDistToSite(New PointType(0.5, 0.5, 3), cerca), 5)
        ' The plane through the vertices is z = 10x + 20y, so (0.5, 0.5) gives 5 + 10 = 15.
        Assert.Equal(15.0, Tri(0, 0, 0, 1, 0, 10, 0, 1, 20).CalculaH(0.5, 0.5), 9)
        ' The vertices are collinear, and the test expects -1000 for that case.
        Assert.Equal(-1000.0, Tri(0, 0, 0, 1, 1, 0, 2, 2, 0).CalculaH(0.5, 0.5))

        Dim S As New Segmento(New PointType(0, 0, 0), New PointType(10, 0, 0))
        ' The foot of the perpendicular (4, 0) lies on the segment, at distance 3.
        Assert.Equal(3.0, S.MinDistToSite(New PointType(4, 3, 0), cerca), 9)
        Assert.Equal(4.0, cerca.x, 9)
        ' Past the end the nearest point is (10, 0), at distance √(3² + 4²) = 5.
        Assert.Equal(5.0, S.MinDistToSite(New PointType(13, 4, 0), cerca), 9)
        Assert.Equal(10.0, cerca.x, 9)
        Assert.True(Segmento.TheseSegmentsCross(New Segmento(New PointType(0, 0, 0), New PointType(2, 2, 0)), _
                                                New Segmento(New PointType(0, 2, 0), New PointType(2, 0, 0))))
        ' Segments that only share a vertex do not cross.
        Assert.False(Segmento.TheseSegmentsCross(New Segmento(New PointType(0, 0, 0), New PointType(2, 2, 0)), _
                                                 New Segmento(New PointType(2, 2, 0), New PointType(4, 0, 0))))

        Dim A As New BoundingBox(0, 10, 0, 10)
        Assert.True(A.Intersects(New BoundingBox(5, 15, 5, 15)))
        ' Boxes that only touch along x = 10 do not count as intersecting.
        Assert.False(A.Intersects(New BoundingBox(10, 20, 0, 10)))
        Dim I As New BoundingBox(0, 10, 0, 10)
        I.IntersectWith(New BoundingBox(5, 15, -5, 5))
        ' The overlap of x 0..10 with 5..15 and y 0..10 with -5..5 is x 5..10, y 0..5.
        Assert.True(I = New BoundingBox(5, 10, 0, 5))
        Dim J As BoundingBox = BoundingBox.Null
        ' Joining with Null yields the other box unchanged.
        J.JoinWith(A)
        Assert.True(J = A)
        J.JoinWith(New BoundingBox(-3, 1, 2, 12))
        Assert.True(J = New BoundingBox(-3, 10, 0, 12))
        ' The border counts as inside.
        Assert.True(A.Inside(New PointType(10, 0, 0)))
        Assert.False(A.Inside(New PointType(10.01, 5, 0)))
        ' The 200 by 100 target has ratio 2. The height 10 is widened 5% to 10.5 and the width
        ' becomes 21, both centred on (5, 5).
        Dim Z As BoundingBox = A.AjustaZoom(200, 100)
        Assert.Equal(-5.5, Z.Xmin, 9) : Assert.Equal(15.5, Z.Xmax, 9)
        Assert.Equal(-0.25, Z.Ymin, 9) : Assert.Equal(10.25, Z.Ymax, 9)
    End Sub

    <Fact>
    Public Sub InsideTriangulo_IncludesEdgesAndVertices()
        Dim T As Triangulo = Tri(0, 0, 0, 4, 0, 0, 0, 4, 0)
        ' The z value is ignored by the test.
        Assert.True(T.InsideTriangulo(New PointType(1, 1, 9)))
        Assert.True(T.InsideTriangulo(New PointType(2, 2, 0)))   ' hypotenuse
        Assert.True(T.InsideTriangulo(New PointType(0, 2, 0)))   ' leg
        Assert.True(T.InsideTriangulo(New PointType(4, 0, 0)))   ' vertex
        Assert.False(T.InsideTriangulo(New PointType(2.1, 2, 0)))
        Assert.False(T.InsideTriangulo(New PointType(-0.1, 1, 0)))
        ' Clockwise order gives the same answers.
        Dim R As Triangulo = Tri(0, 0, 0, 0, 4, 0, 4, 0, 0)
        ' The same hypotenuse point is inside with the vertices reversed.
        Assert.True(R.InsideTriangulo(New PointType(2, 2, 0)))
        Assert.False(R.InsideTriangulo(New PointType(3, 3, 0)))
    End Sub

    <Fact>
    Public Sub MinDistToSite_InsideAndOutsideTheTriangle()
        Dim cerca As New PointType
        ' Over the face: the foot of the perpendicular, here for a vertical triangle in the XZ plane.
        Dim V As Triangulo = Tri(0, 0, 0, 4, 0, 0, 0, 0, 4)
        ' The triangle lies in y = 0, so a site at y = 3 is 3 away, with foot (1, 0, 1).
        Assert.Equal(3.0, V.MinDistToSite(New PointType(1, 3, 1), cerca), 5)
        Assert.Equal(1.0, cerca.x, 5) : Assert.Equal(0.0, cerca.y, 5) : Assert.Equal(1.0, cerca.z, 5)
        ' Beside the face: the closest edge point.
        Dim H As Triangulo = Tri(0, 0, 0, 4, 0, 0, 0, 4, 0)
        ' The foot (2, -3) falls outside the face, so the nearest point is (2, 0, 0), at distance
        ' √(9 + 16) = 5.
        Assert.Equal(5.0, H.MinDistToSite(New PointType(2, -3, 4), cerca), 5)
        Assert.Equal(2.0, cerca.x, 5) : Assert.Equal(0.0, cerca.y, 5)
        ' Beyond a corner: the vertex.
        Assert.Equal(5.0, H.MinDistToSite(New PointType(7, -4, 0), cerca), 5)
        Assert.Equal(4.0, cerca.x, 5) : Assert.Equal(0.0, cerca.y, 5)
    End Sub
End Class
