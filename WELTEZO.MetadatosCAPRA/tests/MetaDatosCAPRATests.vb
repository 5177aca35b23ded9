Imports System.IO
Imports Xunit

''' <summary>
''' Widens bounds grid by grid, writes them followed by a marker integer, and checks the fixed
''' 36-byte length, that reading stops exactly at the marker, and that IgualaCon copies all four
''' values.
''' </summary>
Public Class MetaDatosCAPRATests
    <Fact>
    Public Sub BoundsFromGridsWrittenAndReadBack()
        ' Como AMENormal.AddScenario: los límites vacíos toman los de la primera malla y luego crecen.
        Dim m As New MetaDatosCAPRA
        ' From the infinite starting bounds the first grid sets -100, -95, 15, 20; the second
        ' widens them to -100, -90, 10, 20.
        For Each g In {New Double() {-100, -95, 15, 20}, New Double() {-98, -90, 10, 18}}
            m.WestBound = Math.Min(m.WestBound, g(0))
            m.EastBound = Math.Max(m.EastBound, g(1))
            m.SouthBound = Math.Min(m.SouthBound, g(2))
            m.NorthBound = Math.Max(m.NorthBound, g(3))
        Next

        Dim archivo As String = Path.Combine(Path.GetTempPath(), "meta_" & Guid.NewGuid().ToString("N") & ".bin")
        Try
            Using bw As New BinaryWriter(File.Create(archivo))
                m.escribirBinario(bw)
                ' The marker shows where leerBinario leaves the stream.
                bw.Write(1234)
            End Using
            ' Tamaño fijo: HazardGridAntiguo.UpdateBounds la reescribe en su lugar.
            Assert.Equal(32L + 4L, New FileInfo(archivo).Length)

            Dim leido As New MetaDatosCAPRA
            Using br As New BinaryReader(File.OpenRead(archivo))
                leido.leerBinario(br)
                Assert.Equal(1234, br.ReadInt32())
            End Using
            Dim copia As New MetaDatosCAPRA
            copia.IgualaCon(leido)
            Assert.Equal({-100.0, -90.0, 20.0, 10.0}, {copia.WestBound, copia.EastBound, copia.NorthBound, copia.SouthBound})
        Finally
            File.Delete(archivo)
        End Try
    End Sub
End Class
