Imports Crisis.Geometry
Imports Crisis.GeneralClasses.Clases
Imports Crisis.GeneralFunctions
Imports Xunit

Public Class GeneralClassesTests

    ' Ruptura con rumbo al este que buza 45° hacia el norte, centro a 10 km de profundidad.
    ' Con K1 = 20·e^-6 y K2 = 1 el lado es 20 km en M 6 (20·e en M 7).
    Private Shared ReadOnly s As Double = Math.Sqrt(0.5)
    Private Shared ReadOnly K1 As Double = 20 * Math.Exp(-6)

    Private Shared Function Foco(Optional ByVal desL As Double = 0) As ParamJB
        Dim ejes As Triangulo = Triangulo.LlenaConVertices(New PointType(1, 0, 0), New PointType(0, s, s), New PointType(0, -s, s))
        Return New ParamJB(ejes, New PointType(0, 0, 10), desL, 0, 1, 1)
    End Function

    Private Shared Function RD(ByVal f As ParamJB, ByVal tipo As TipoSource, ByVal x As Double, ByVal y As Double, ByVal kind As TipoDistancia, Optional ByVal M As Double = 6) As Double
        Return f.SacaRDCalaca(tipo, K1, 1, kind, New PointType(x, y, 0), M, TipoDistancia.RoEpicentral, True)
    End Function

    <Fact>
    Public Sub DistanciasYProfundidadesDeLaRuptura()
        Dim f As ParamJB = Foco()
        ' Fuente puntual: el centro, para ambas distancias.
        Assert.Equal(50, RD(f, TipoSource.Puntual, 30, 40, TipoDistancia.RoEpicentral), 9)
        Assert.Equal(50, RD(f, TipoSource.Puntual, 30, 40, TipoDistancia.JoynerBoore), 9)
        Assert.Equal(10, f.SacaProf(New PointType(30, 40, 0)), 9)

        ' Fuente areal: epicentral al centro; Joyner-Boore a la proyección (x de -10 a 10, y de -7.07 a 7.07).
        Assert.Equal(30, RD(f, TipoSource.Areal, 30, 0, TipoDistancia.RoEpicentral), 9)
        Assert.Equal(20, RD(f, TipoSource.Areal, 30, 0, TipoDistancia.JoynerBoore), 9)
        Assert.Equal(10, f.SacaProf(New PointType(30, 0, 0)), 9)
        Assert.Equal(20 - 10 * s, RD(f, TipoSource.Areal, 0, 20, TipoDistancia.JoynerBoore), 9)
        Assert.Equal(10 + 10 * s, f.SacaProf(New PointType(0, 20, 0)), 9)
        Assert.Equal(0, RD(f, TipoSource.Areal, 5, 3, TipoDistancia.JoynerBoore), 9)
        Assert.Equal(13, f.SacaProf(New PointType(5, 3, 0)), 9)
        ' Crece con la magnitud; sin el indicador manda el tipo dado, no el del modelo.
        Assert.Equal(30 - 10 * Math.E, RD(f, TipoSource.Areal, 30, 0, TipoDistancia.JoynerBoore, 7), 9)
        Assert.Equal(30, f.SacaRDCalaca(TipoSource.Areal, K1, 1, TipoDistancia.JoynerBoore, New PointType(30, 0, 0), 6, TipoDistancia.RoEpicentral, False), 9)

        ' El desplazamiento a lo largo mueve la ruptura, no el epicentro; IgualaCon lo copia.
        Dim g As New ParamJB
        g.IgualaCon(Foco(5))
        Assert.Equal(15, RD(g, TipoSource.Areal, 30, 0, TipoDistancia.JoynerBoore), 9)
        Assert.Equal(30, RD(g, TipoSource.Areal, 30, 0, TipoDistancia.RoEpicentral), 9)
        Assert.Equal(s, g.VectorUnitario(2).z, 12)
    End Sub

    <Fact>
    Public Sub NodosDeLaMalla()
        Dim m As New MallaCalculo(11, 5, -100, -90, 15, 19)
        Assert.Equal({-100.0, 15.0}, {m.LongLat(1, 1).x, m.LongLat(1, 1).y})
        Assert.Equal({-90.0, 19.0}, {m.LongLat(11, 5).x, m.LongLat(11, 5).y})
        Assert.Equal({-95.0, 17.0}, {m.LongLat(6, 3).x, m.LongLat(6, 3).y})
    End Sub
End Class
