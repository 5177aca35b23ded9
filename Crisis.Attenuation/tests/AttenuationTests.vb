Imports System.IO
Imports Crisis.Attenuation.Attenuation
Imports Crisis.GeneralFunctions
Imports WELTEZO.RandomFunctions
Imports Xunit

Public Class AttenuationTests

    ' Tabla de 2 periodos (0, 1 s), 2 magnitudes (5, 7) y 2 distancias (10, 100 km) en el formato
    ' de WriteTablaBinaria: mediana 100·2^(m-1)·0.1^(d-1)·3^(p-1), desviación
    ' 0.5 + 0.1(m-1) + 0.2(d-1) + 0.05(p-1).
    Private Shared Function Tabla(Optional ByVal d1 As Double = 10, Optional ByVal med111 As Double = 100) As BinaryReader
        Dim ms As New MemoryStream, bw As New BinaryWriter(ms)
        bw.Write(CInt(TipoDistancia.JoynerBoore)) : bw.Write(2) : bw.Write(2) : bw.Write(2)
        ' Nodes follow WriteTablaBinaria's order of magnitudes, distances and then periods, so d1
        ' becomes the first distance node.
        For Each x As Double In {5.0, 7.0, d1, 100.0, 0.0, 1.0}
            bw.Write(x)
        Next
        For p As Integer = 0 To 1
            For m As Integer = 0 To 1
                For d As Integer = 0 To 1
                    ' Only the first node (period 0, magnitude 5, distance 10) takes med111. Every
                    ' other node keeps the formula, so a bad value there changes exactly one cell.
                    bw.Write(If(p + m + d = 0, med111, 100 * 2 ^ m * 0.1 ^ d * 3 ^ p))
                    bw.Write(0.5 + 0.1 * m + 0.2 * d + 0.05 * p)
                Next
            Next
        Next
        ms.Position = 0
        Return New BinaryReader(ms)
    End Function

    ''' <summary>
    ''' Builds an empty table model of the given type with CoefUnidades 2, so every median Calaca
    ''' returns is doubled. The Ordenadas array is only passed along; it takes no part in the read.
    ''' </summary>
    Private Shared Function Lee(ByVal br As BinaryReader, ByVal tipo As Short, ByRef avisos As ArrayList) As ModeloAtenuacion
        Dim m As ModeloAtenuacion = Nothing
        m.Initialize(0, 0, 0)
        m.TipoBuiltIn = tipo
        m.CoefUnidades = 2
        Dim ord(1) As Ordenadas
        avisos = m.LlenaTablaAtenuacionBinaria(br, ord)
        Return m
    End Function

    <Fact>
    Public Sub TablaInterpolaRecortaYSeReleeIgual()
        Dim avisos As ArrayList = Nothing
        Dim m As ModeloAtenuacion = Lee(Tabla(), 0, avisos)
        Assert.Empty(avisos)
        Assert.Equal(TipoDistancia.JoynerBoore, m.TipoDis)

        ' Entre nodos: ln de la mediana lineal en periodo, magnitud y ln de la distancia.
        Dim v As VariableAleatoria = m.Calaca(0.5, 6, Math.Sqrt(1000), 20)
        Assert.Equal(TipoDistribucion.LogNormal, v.Tipo)
        Assert.Equal(2 * 100 * Math.Sqrt(2 * 0.1 * 3), v.Central, 6)
        Assert.Equal(0.675, v.Dispersion, 9)
        ' Fuera de la tabla valen sus bordes (la distancia 0 también).
        Assert.Equal(2 * 60.0, m.Calaca(5, 9, 1000, 0).Central, 6)
        Assert.Equal(0.85, m.Calaca(5, 9, 1000, 0).Dispersion, 9)
        ' For distance 0, ln gives minus infinity, and Ubica clips that fraction to 0. The first
        ' node's median of 100 is therefore used, so a zero distance does not fail.
        Assert.Equal(2 * 100.0, m.Calaca(-1, 3, 0, 0).Central, 6)

        ' Escrita y leída de nuevo da lo mismo.
        Dim ms As New MemoryStream
        m.WriteTablaBinaria(New BinaryWriter(ms))
        ms.Position = 0
        Dim r As ModeloAtenuacion = Lee(New BinaryReader(ms), 0, avisos)
        Assert.Empty(avisos)
        ' The second read consumes exactly the bytes that were written.
        Assert.Equal(ms.Length, ms.Position)
        Assert.Equal(TipoDistancia.JoynerBoore, r.TipoDis)
        ' Compares a point between nodes with one outside them (period 2, distance 5).
        For Each x As Double() In {New Double() {0.3, 5.5, 47, 0}, New Double() {2, 6.9, 5, 0}}
            Assert.Equal(m.Calaca(x(0), x(1), x(2), 0).Central, r.Calaca(x(0), x(1), x(2), 0).Central, 9)
            Assert.Equal(m.Calaca(x(0), x(1), x(2), 0).Dispersion, r.Calaca(x(0), x(1), x(2), 0).Dispersion, 9)
        Next
    End Sub

    <Fact>
    Public Sub TablasMalasDanAvisos()
        Dim avisos As ArrayList = Nothing
        ' Cases in order: a first distance that is not positive, distances that do not increase, a
        ' median of 0, and an unknown built-in type. Each case yields one warning.
        Lee(Tabla(d1:=0), 0, avisos)
        Assert.Single(avisos)
        Lee(Tabla(d1:=100), 0, avisos)
        Assert.Single(avisos)
        Lee(Tabla(med111:=0), 0, avisos)
        Assert.Single(avisos)
        Lee(Tabla(), ModeloAtenuacion.NUM_MODBI + 1, avisos)
        Assert.Single(avisos)
    End Sub

    <Fact>
    Public Sub ModeloInterconstruidoJoynerBoore1981()
        ModeloAtenuacion.MODBI(1).Initialize(1)
        Dim bi As ModeloAtenuacion = ModeloAtenuacion.MODBI(1)
        Assert.Equal(TipoDistancia.JoynerBoore, bi.TipoDis)
        ' M 6.5 a 10 km: r = raíz(100 + 7.3²), log10 A = -1.02 + 0.249·6.5 - log10 r - 0.00255 r.
        Dim r As Double = Math.Sqrt(100 + 7.3 ^ 2)
        Dim esperado As Double = 981 * 10 ^ (-1.02 + 0.249 * 6.5 - Math.Log10(r) - 0.00255 * r)
        ' Magnitude 6.5 is a node, but 10 km lies between the log-spaced distance nodes. The
        ' median is only interpolated there, so the test checks a ratio within 1%.
        Assert.InRange(bi.Calaca(0, 6.5, 10, 10).Central / esperado, 0.99, 1.01)
        Assert.Equal(0.26 * Math.Log(10), bi.Calaca(0, 6.5, 10, 10).Dispersion, 9)
        Assert.True(bi.Calaca(0, 6.5, 10, 10).Central > bi.Calaca(0, 6.5, 50, 10).Central)
        Assert.True(bi.Calaca(0, 6.5, 50, 10).Central > bi.Calaca(0, 6.5, 200, 10).Central)
        Assert.True(bi.Calaca(0, 7.2, 50, 10).Central > bi.Calaca(0, 6.5, 50, 10).Central)

        ' Un modelo con TipoBuiltIn 1 toma la tabla de MODBI(1) sin leer del archivo.
        Dim avisos As ArrayList = Nothing
        Dim vacio As New MemoryStream
        ' A built-in model reads nothing from the stream, so an empty stream is enough.
        Dim m As ModeloAtenuacion = Lee(New BinaryReader(vacio), 1, avisos)
        Assert.Empty(avisos)
        Assert.Equal(TipoDistancia.JoynerBoore, m.TipoDis)
        ' The read model shares MODBI(1)'s table, and its CoefUnidades of 2 doubles the median.
        Assert.Equal(2 * bi.Calaca(0, 6, 30, 0).Central, m.Calaca(0, 6, 30, 0).Central, 9)
    End Sub

    <Fact>
    Public Sub OrdenadasLogaritmicas()
        Dim o As Ordenadas
        o.Llena(1, 1000, 1, "gal")
        ' NA is shared and read when IntensityLevel is called, so setting it after Llena still
        ' applies. The levels are 1000^((k-1)/3): 1, 10, 100 and 1000.
        Ordenadas.SetNA(4)
        Assert.Equal({1.0, 10.0, 100.0, 1000.0}, Enumerable.Range(1, 4).Select(Function(k) Math.Round(o.IntensityLevel(k), 9)))
    End Sub
End Class
