Imports System.Drawing
Imports System.IO
Imports Crisis.Geometry
Imports Crisis.Graph2
Imports WELTEZO.FileTypes
Imports Xunit

''' <summary>
''' Draws into GraficaWELTEZO views over a fixed logical box and checks pixel colours after painting
''' a grid, an elevation model, a polygon and shapefile layers, plus the round trip between logical
''' and pixel coordinates. Grafica builds the view, Carpeta supplies a fresh temporary folder for
''' files that must exist on disk, and Argb compares all four colour components at once.
''' </summary>
Public Class DrawingTests
    ' Logical 0..20 by 0..10 on 200 x 100 pixels: 10 pixels per unit, y = 10 at row 0.
    Friend Shared Function Grafica(Optional ByVal ancho As Integer = 200, Optional ByVal alto As Integer = 100, Optional ByVal conBM As Boolean = True) As GraficaWELTEZO
        ' The logical box is fixed, so ancho and alto alone set the scale. With the defaults one
        ' unit is 10 pixels.
        Dim g As New GraficaWELTEZO(New BoundingBox(0, 20, 0, 10), ancho, alto, Color.White, New Font(FontFamily.GenericSansSerif, 8))
        ' With conBM False no bitmap is assigned. The tests that pass False read BM only after a
        ' drawing call, and they expect transparent black where nothing was painted.
        If conBM Then
            g.BM = New Bitmap(ancho, alto)
            ' These tests expect the cleared bitmap to read opaque white, the view's background.
            g.ClearBM()
        End If
        Return g
    End Function

    Friend Shared Function Carpeta() As String
        ' A GUID folder keeps runs from sharing files.
        Dim d As String = Path.Combine(Path.GetTempPath(), "g2" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Comparing one joined string reports every component in the failure message.
    ''' </summary>
    Friend Shared Sub Argb(ByVal a As Integer, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal c As Color)
        Assert.Equal(a & "," & r & "," & g & "," & b, c.A & "," & c.R & "," & c.G & "," & c.B)
    End Sub

    Private Shared Function AzulRojo() As ColorStructure
        ' Slot 0 is filler. Stops 0 and 1 run from opaque blue to opaque red.
        Return New ColorStructure({Color.Empty, Color.FromArgb(255, 0, 0, 255), Color.FromArgb(255, 255, 0, 0)}, {0, 0, 1})
    End Function

    <Fact>
    Public Sub DibujaGRN_ColoursTheGridByItsRamp()
        ' Nodes over 0..10 by 0..10 with z = x; the grid fills the left half of the view.
        Dim malla As New ModGRN(Enumeraciones.TipoVariable.TipoSingle, 3, 3, 0, 10, 0, 10, 0, 10)
        For i As Integer = 1 To 3
            For j As Integer = 1 To 3
                ' z = 5(i − 1) gives 0, 5 and 10 across the grid, which the assertions read as z
                ' equal to x.
                malla.SetZValue(i, j, 5 * (i - 1))
            Next j
        Next i
        Dim g As GraficaWELTEZO = Grafica(conBM:=False)
        g.DibujaGRN(malla, AzulRojo())
        Argb(255, 0, 0, 255, g.BM.GetPixel(0, 50))
        ' x 2.5 is a quarter of the z range, so R is 255 · 0.25 ≈ 64 and B is 255 · 0.75 ≈ 191.
        Argb(255, 64, 0, 191, g.BM.GetPixel(25, 10))     ' x 2.5, interpolated between nodes
        ' Pixel column 100 is x = 10, the red end.
        Argb(255, 255, 0, 0, g.BM.GetPixel(100, 99))
        ' x 15 is past the grid, and alpha 0 shows the pixel was never painted.
        Argb(0, 0, 0, 0, g.BM.GetPixel(150, 50))         ' outside the grid: untouched

        ' Blending 128 mixes the ramp with what BM already holds (white).
        Dim h As GraficaWELTEZO = Grafica()
        ' With blend 128 the ramp mixes with the white already in BM, so pure blue reads as 127,
        ' 127, 255.
        h.DibujaGRN(malla, AzulRojo(), 128)
        Argb(255, 127, 127, 255, h.BM.GetPixel(0, 50))
        Argb(255, 255, 127, 127, h.BM.GetPixel(100, 99))
        Argb(255, 255, 255, 255, h.BM.GetPixel(150, 50))
    End Sub

    <Fact>
    Public Sub DibujaModTopo_ShadesTheElevationModel()
        ' A 3 x 3 BIL, x 0..10 and y 10..0 (row 1 at the top), altitude 100, 200, 300 by column.
        Dim d As String = Carpeta()
        Dim base As String = Path.Combine(d, "dem")
        Dim mapa As New MapaBIL
        mapa.OpenCreate(base)
        mapa.LlenaHeaders("I", 3, 3, 16, 0, 10, 5, -5)
        For c As Integer = 1 To 3
            For r As Integer = 1 To 3
                ' Altitude depends only on the column, 100, 200 or 300.
                mapa.PutPoint(c, r, 100 * c)
            Next r
        Next c
        mapa.Escribe()
        mapa.Close()

        Dim g As GraficaWELTEZO = Grafica(conBM:=False)
        g.DibujaModTopo(New ModTopo(base), ColorStructure.CapraTopoStructure())
        ' Column 0 is x = 0, altitude 100, the black end of the two-stop scale.
        Argb(255, 0, 0, 0, g.BM.GetPixel(0, 50))
        ' x 2.5 interpolates to altitude 150, a quarter of 100..300, so 255 · 0.25 ≈ 64.
        Argb(255, 64, 64, 64, g.BM.GetPixel(25, 50))     ' altitude 150, bilinear
        ' x 5 is altitude 200, half the range, which gives 128.
        Argb(255, 128, 128, 128, g.BM.GetPixel(50, 20))
        Argb(255, 255, 255, 255, g.BM.GetPixel(100, 0))
        Argb(0, 0, 0, 0, g.BM.GetPixel(150, 50))         ' off the model: untouched
    End Sub

    <Fact>
    Public Sub DibujaPoligono_DrawsAtTheLogicalCoordinates()
        Dim P As New Poligono(0)
        P.AddVertice(1, New PointType(2, 6, 0))
        P.AddVertice(2, New PointType(8, 6, 0))
        P.AddVertice(3, New PointType(8, 9, 0))
        P.AddVertice(4, New PointType(2, 9, 0))
        Dim g As GraficaWELTEZO = Grafica()
        ' With the last flag False only the outline is expected. x 2 maps to column 20 and y 7.5
        ' to row (10 − 7.5) · 10 = 25.
        g.DibujaPoligono(P, Color.Red, Color.Blue, 1, False, False)
        Argb(255, 255, 0, 0, g.BM.GetPixel(20, 25))      ' left edge, y 7.5
        Argb(255, 255, 0, 0, g.BM.GetPixel(50, 40))      ' bottom edge, y 6
        Argb(255, 255, 255, 255, g.BM.GetPixel(50, 25))  ' not filled
        Argb(255, 255, 255, 255, g.BM.GetPixel(20, 75))  ' y 2.5: nothing
        ' Filled, the inside takes a faint tint of the fill colour.
        g.DibujaPoligono(P, Color.Red, Color.Blue, 1, False, True)
        Dim c As Color = g.BM.GetPixel(50, 25)
        Assert.True(c.B = 255 And c.R < 255 And c.R > 200)
        Argb(255, 255, 255, 255, g.BM.GetPixel(50, 75))
    End Sub

    <Fact>
    Public Sub DibujaShape_DrawsPolylinesAndPointsAtTheLogicalCoordinates()
        Dim d As String = Carpeta()
        ' The field list is one-based with slot 0 Nothing; the record values at 689 follow the
        ' same layout.
        Dim campos() As DBFFieldDescriptor = {Nothing, New DBFFieldDescriptor("ID", "N"c, 5, 0)}
        Dim linea As String = Path.Combine(d, "linea"), puntos As String = Path.Combine(d, "puntos")
        Dim Sh As New Shape
        Sh.OpenCreate(linea, TiposShape.PolyLine, campos)
        Dim R As New ShapeRecord(TiposShape.PolyLine)
        R.AddPoint(New PointType(10, 1, 0))
        R.AddPoint(New PointType(10, 9, 0))
        R.AddPoint(New PointType(16, 9, 0))
        Sh.AddRecord(Sh.CreateDBFRecord(32, {Nothing, 1}, 1), R)
        ' Each shape is closed before it is reopened for reading below.
        Sh.Close()
        Sh = New Shape
        Sh.OpenCreate(puntos, TiposShape.Point, campos)
        R = New ShapeRecord(TiposShape.Point)
        R.AddPoint(New PointType(4, 2, 0))
        Sh.AddRecord(Sh.CreateDBFRecord(32, {Nothing, 2}, 1), R)
        Sh.Close()

        Dim g As GraficaWELTEZO = Grafica()
        Dim pluma As New Pen(Color.Green, 1)
        For Each archivo As String In {linea, puntos}
            Sh = New Shape
            Assert.True(Sh.OpenRead(archivo))
            g.DibujaShape(Sh, pluma)
            Sh.Close()
        Next
        ' Column 100 and row 50 are (10, 5), on the vertical run from y 1 to 9.
        Argb(255, 0, 128, 0, g.BM.GetPixel(100, 50))     ' x 10, y 5
        Argb(255, 0, 128, 0, g.BM.GetPixel(130, 10))     ' x 13, y 9
        ' Row 95 is y = 0.5, below the line's start at y 1.
        Argb(255, 255, 255, 255, g.BM.GetPixel(100, 95)) ' below the line's end
        Argb(255, 255, 255, 255, g.BM.GetPixel(130, 50))
        ' The point (4, 2) maps to column 40 and row (10 − 2) · 10 = 80.
        Argb(255, 0, 128, 0, g.BM.GetPixel(40, 80))      ' the point (4, 2)
        Directory.Delete(d, True)
    End Sub

    <Fact>
    Public Sub LogToPix_AndPixToLog_AreInverse()
        Dim g As GraficaWELTEZO = Grafica(conBM:=False)
        ' y is flipped, so y = 0 maps to row 100, the height, and y = 7 maps to row (10 − 7) · 10
        ' = 30.
        Assert.Equal(New Point(0, 100), g.LogToPix(0, 0))
        Assert.Equal(New Point(150, 30), g.LogToPix(15, 7))
        Assert.Equal(15.0, g.PixToLogX(150), 4)
        Assert.Equal(7.0, g.PixToLogY(30), 4)
        For Each k As Integer In {0, 37, 199}
            For Each l As Integer In {0, 61, 99}
                ' Pixels including the last column 199 and last row 99 must come back unchanged
                ' after converting to logical and back.
                Assert.Equal(New Point(k, l), g.LogToPix(g.PixToLogX(k), g.PixToLogY(l)))
                Assert.Equal(k, g.LogToPixX(g.PixToLogX(k)))
                Assert.Equal(l, g.LogToPixY(g.PixToLogY(l)))
            Next l
        Next k
    End Sub
End Class
