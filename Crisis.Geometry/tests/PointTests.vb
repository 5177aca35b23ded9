Imports Crisis.Geometry
Imports Xunit

Public Class PointTests
    Private Shared Sub Igual(ByVal esperado As PointType, ByVal P As PointType, Optional ByVal tol As Double = 0.000001)
        Assert.InRange(P.x, esperado.x - tol, esperado.x + tol)
        Assert.InRange(P.y, esperado.y - tol, esperado.y + tol)
        Assert.InRange(P.z, esperado.z - tol, esperado.z + tol)
    End Sub

    <Fact>
    Public Sub OperatorsKilometresRotationsAndFrames()
        Dim A As New PointType(1, 2, 3), B As New PointType(4, 5, 6)
        Igual(New PointType(5, 7, 9), A + B)
        Igual(New PointType(-3, -3, -3), A - B)
        Igual(New PointType(2, 4, 6), A * 2)
        Igual(New PointType(0.5, 1, 1.5), A / 2)
        Igual(New PointType(0, 0, 1), New PointType(1, 0, 0) & New PointType(0, 1, 0))
        Assert.True(A = New PointType(1, 2, 3))
        Assert.True(A <> B)

        ' One degree of latitude is 60 nautical miles; a vertical leg adds by Pythagoras.
        Dim P0 As New PointType(-99.5, 19.3, 100)
        Assert.Equal(111.12, P0.DistGeo(P0, New PointType(-99.5, 20.3, 0)), 2)
        Assert.Equal(3.0, P0.DistGeo(P0, New PointType(-99.5, 19.3, 0), 3), 6)

        ' KiloNormaliza signs each leg by direction and DesKiloNormaliza undoes it.
        Dim P As New PointType(-98.7, 18.9, 150)
        Dim km As PointType = P.KiloNormaliza(P0)
        Assert.True(km.x > 80 And km.y < -40)
        Assert.Equal(50.0, km.z, 6)
        Igual(P, km.DesKiloNormaliza(P0), 0.0001)

        ' Rota takes a point into the frame and AntiRota brings it back.
        Dim r As Double = Math.Sqrt(0.5)
        Dim e1 As New PointType(r, -r, 0), e2 As New PointType(r, r, 0), e3 As New PointType(0, 0, -1)
        Igual(New PointType(r, r, 0), New PointType(1, 0, 0).Rota(e1, e2, e3))
        Igual(A, A.Rota(e1, e2, e3).AntiRota(e1, e2, e3))

        ' Ellipse through a point 2 km east on an axis of ratio 2: axes 2 and 1, area 2 pi.
        Dim este As PointType = New PointType(2, 0, 0).DesKiloNormaliza(P0)
        Assert.Equal(2 * Math.PI, este.AreaElipse(P0, 2, 0), 2)
        Assert.Equal(0.0, P0.AreaElipse(P0, 2, 0), 9)

        ' The frame from a normal is orthonormal, right-handed, and ends with the normal itself.
        For Each n As PointType In {New PointType(0, 0, 2), New PointType(0, 3, 0), New PointType(1, 0, 0), New PointType(1, -2, 0.5)}
            Dim T As Triangulo = n.GetUnitVectorsFromNormal()
            Igual(n.Normaliza, T(3))
            Assert.Equal(0.0, T(1).Dot(T(2)), 6)
            Assert.Equal(0.0, T(1).Dot(T(3)), 6)
            Assert.Equal(1.0, T(1).Magnitud, 6)
            Igual(T(3), T(1) & T(2))
        Next
    End Sub
End Class
