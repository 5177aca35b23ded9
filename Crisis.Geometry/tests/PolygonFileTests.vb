Imports System.IO
Imports Crisis.Geometry
Imports Xunit

''' <summary>
''' Writes a small binary polygon file in a known layout, then reads it back through Poligono three
''' ways: one polygon by number, every polygon into an array, and a point search over the file.
''' Escribe must run first because each read opens the file by path. The file gets a unique
''' temporary name and is deleted at the end.
''' </summary>
Public Class PolygonFileTests
    ' Layout read by LeeUnPoligono2D: polygon count, one 1-based byte pointer per polygon, then per
    ' polygon the vertex count, a 20-character name, the attribute, four bounds and x, y singles.
    Private Shared Sub Escribe(ByVal archivo As String, ByVal nombres() As String, ByVal atributos() As Integer, ByVal xy()() As Single)
        Using bw As New BinaryWriter(File.Create(archivo))
            Dim n As Integer = nombres.Length
            bw.Write(n)
            ' The header is a 4-byte count plus one 4-byte pointer per polygon, so with two
            ' polygons the first record starts at byte 12, written 1-based as 13.
            Dim pos As Integer = 4 + 4 * n
            For i As Integer = 0 To n - 1
                bw.Write(pos + 1)
                ' A record is the count (4), name (20), attribute (4), four bounds (16) and 4
                ' bytes per single. The square's 8 singles give 76 bytes, so the second pointer is
                ' 13 + 76 = 89.
                pos += 4 + 20 + 4 + 16 + 4 * xy(i).Length
            Next i
            For i As Integer = 0 To n - 1
                ' The singles are x, y pairs, so the vertex count is half their number.
                bw.Write(xy(i).Length \ 2)
                ' BinaryWriter's default UTF-8 encoding writes one byte per ASCII character, so
                ' the name takes 20 bytes only while it is ASCII and no longer than 20 characters.
                bw.Write(nombres(i).PadRight(20).ToCharArray())
                bw.Write(atributos(i))
                For b As Integer = 1 To 4
                    ' The bounds are written as zeros; nothing checked here depends on them.
                    bw.Write(0.0!)
                Next b
                For Each v As Single In xy(i)
                    bw.Write(v)
                Next v
            Next i
        End Using
    End Sub

    <Fact>
    Public Sub PolygonFileReadOneAndAll()
        Dim archivo As String = Path.Combine(Path.GetTempPath(), "pol2d_" & Guid.NewGuid.ToString("N") & ".pol")
        Try
            Escribe(archivo, {"Norte", "Sur"}, {11, 22}, _
                    {New Single() {0, 10, 4, 10, 4, 14, 0, 14}, New Single() {0, 0, 6, 0, 3, 5}})
            Dim P As New Poligono(0)
            ' Polygon 2 is the triangle, so the read returns its 3 vertices.
            Assert.Equal(3, P.LeeUnPoligono2D(archivo, 2))
            Assert.Equal("Sur", P.NombrePol.Trim)
            Assert.Equal(22, P.Atributo)
            Assert.Equal(6.0, P(2).x, 6)
            Assert.Equal(5.0, P(3).y, 6)
            ' A number past the polygon count reads nothing and returns 0.
            Assert.Equal(0, P.LeeUnPoligono2D(archivo, 3))

            Dim Todos() As Poligono = Poligono.LeeVariosPoligonos2D(archivo)
            ' The array is one-based, so an upper bound of 2 means both polygons.
            Assert.Equal(2, UBound(Todos))
            Assert.Equal("Norte", Todos(1).NombrePol.Trim)
            Assert.Equal(4, Todos(1).Nver)
            ' The 4 by 4 square gives 16, and the triangle with base 6 and height 5 gives 15.
            Assert.Equal(16.0, Todos(1).Area, 6)
            Assert.Equal(15.0, Todos(2).Area, 6)

            ' Without the flag the result is the polygon's number, here 1, while the True call
            ' returns its attribute 22; 0 means no polygon holds the point.
            Assert.Equal(1, P.InsideArchivoPoligonos(archivo, New PointType(2, 12, 0)))
            Assert.Equal(22, P.InsideArchivoPoligonos(archivo, New PointType(3, 1, 0), True))
            Assert.Equal(0, P.InsideArchivoPoligonos(archivo, New PointType(9, 9, 0)))
        Finally
            ' Sits in Finally, so the file goes even when an assertion fails.
            File.Delete(archivo)
        End Try
    End Sub
End Class
