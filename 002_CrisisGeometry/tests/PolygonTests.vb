Imports Crisis.Geometry
Imports Xunit

Public Class PolygonTests
    <Fact>
    Public Sub SquareAreaAndTriangulation()
        Dim P As New Poligono(0)
        P.AddVertice(1, New PointType(0, 0, 0))
        P.AddVertice(2, New PointType(2, 0, 0))
        P.AddVertice(3, New PointType(2, 2, 0))
        P.AddVertice(4, New PointType(0, 2, 0))
        Assert.Equal(4.0, P.Area, 6)
        Dim errs As New ArrayList
        Dim T() As Triangulo = P.Triangulate(errs)
        Assert.Equal(2, UBound(T))
    End Sub
End Class
