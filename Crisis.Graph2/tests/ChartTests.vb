Imports System.Drawing
Imports Crisis.Graph2
Imports Xunit

''' <summary>
''' Draws curves with GrafGral on a 200 by 100 chart that has separate horizontal and vertical label
''' bitmaps. It checks the rounded limits left in EscalaLogica, the return code for values a log
''' axis cannot take, and that the curve colour reaches the expected pixels. It also checks the
''' scale routines on a constant range and that SacaColor follows the DefaultStructure ramp.
''' </summary>
Public Class ChartTests
    Private Shared Function Cerca(ByVal bm As Bitmap, ByVal p As Point, ByVal c As Color) As Boolean
        ' The curve colour within a pixel of p.
        For dx As Integer = -1 To 1
            For dy As Integer = -1 To 1
                If bm.GetPixel(p.X + dx, p.Y + dy).ToArgb = c.ToArgb Then Return True
            Next dy
        Next dx
        Return False
    End Function

    ''' <summary>
    ''' Counts pixels darker than half brightness, a sign that ticks or labels were drawn; the
    ''' result builds up in the function's implicit variable.
    ''' </summary>
    Private Shared Function Oscuros(ByVal bm As Bitmap) As Integer
        For x As Integer = 0 To bm.Width - 1
            For y As Integer = 0 To bm.Height - 1
                If bm.GetPixel(x, y).GetBrightness < 0.5 Then Oscuros += 1
            Next y
        Next x
    End Function

    Private Shared Function Grafica(ByRef GHor As GraficaWELTEZO, ByRef GVer As GraficaWELTEZO, ByVal X() As Double, ByVal Y() As Double, ByVal logX As Boolean, ByVal logY As Boolean, ByRef codigo As Short) As GraficaWELTEZO
        Dim g As GraficaWELTEZO = DrawingTests.Grafica()
        GHor = DrawingTests.Grafica(200, 20)
        GVer = DrawingTests.Grafica(40, 100)
        ' The data arrays keep slot 0 as filler, so UBound(X) is the point count. The code
        ' GrafGral returns goes back through codigo.
        codigo = g.GrafGral(GHor, GVer, X, Y, UBound(X), logX, logY, Color.Red, 3, Color.LightGray, True)
        Return g
    End Function

    Private Shared Sub Limites(ByVal g As GraficaWELTEZO, ByVal x1 As Double, ByVal x2 As Double, ByVal y1 As Double, ByVal y2 As Double)
        ' All four limits go into one string, so a failure shows them together.
        Assert.Equal(x1 & " " & x2 & " " & y1 & " " & y2, g.EscalaLogica.Left & " " & g.EscalaLogica.Right & " " & g.EscalaLogica.Bottom & " " & g.EscalaLogica.Top)
    End Sub

    <Fact>
    Public Sub GrafGral_LinearAxes_RoundLimitsCurveAndLabels()
        Dim GH As GraficaWELTEZO = Nothing, GV As GraficaWELTEZO = Nothing, codigo As Short
        Dim g As GraficaWELTEZO = Grafica(GH, GV, {0, 0, 18.5, 37}, {0, 3, 9, 15}, False, False, codigo)
        Assert.Equal(0S, codigo)
        ' The x maximum 37 rounds up to 40, while y 3..15 stays as given.
        Limites(g, 0, 40, 3, 15)
        Assert.True(Cerca(g.BM, g.LogToPix(18.5, 9), Color.Red))
        ' On the last segment from (18.5, 9) to (37, 15) the slope is 12/37, so x = 30 sits 7
        ' units before the end at y = 15 − 7 · 12/37 ≈ 12.73.
        Assert.True(Cerca(g.BM, g.LogToPix(30, 15 - 7 * 12 / 37), Color.Red))
        ' The point (30, 6) lies well below that segment, so no curve pixel should be there.
        Assert.False(Cerca(g.BM, g.LogToPix(30, 6), Color.Red))
        Assert.True(Oscuros(GH.BM) > 0 And Oscuros(GV.BM) > 0)
        ' Negative data: floor and ceiling on whole steps.
        g = Grafica(GH, GV, {0, -3.2, 7.5}, {0, -0.04, 0.013}, False, False, codigo)
        Limites(g, -4, 8, -0.04, 0.02)
    End Sub

    <Fact>
    Public Sub GrafGral_LogAxes_DecadeLimitsAndCurve()
        Dim GH As GraficaWELTEZO = Nothing, GV As GraficaWELTEZO = Nothing, codigo As Short
        ' 3..500 spans decades 0..3; 20..50 sits in one decade and is widened to 0..2.
        Dim g As GraficaWELTEZO = Grafica(GH, GV, {0, 3, 500}, {0, 20, 50}, True, True, codigo)
        Assert.Equal(0S, codigo)
        ' log10 3 ≈ 0.48 floors to 0 and log10 500 ≈ 2.70 ceils to 3. For y, 1.30..1.70 lies in
        ' one decade and is widened to 0..2.
        Limites(g, 0, 3, 0, 2)
        Dim xm As Double = (Math.Log10(3) + Math.Log10(500)) / 2, ym As Double = (Math.Log10(20) + Math.Log10(50)) / 2
        ' In log space the segment is straight, so the midpoint of the two log positions lies on
        ' it.
        Assert.True(Cerca(g.BM, g.LogToPix(xm, ym), Color.Red))
        ' The first point is shifted 2 pixels right and 2 up, into the drawn segment.
        Assert.True(Cerca(g.BM, g.LogToPix(Math.Log10(3), Math.Log10(20)) + New Size(2, -2), Color.Red))
        Assert.True(Oscuros(GH.BM) > 0 And Oscuros(GV.BM) > 0)
    End Sub

    <Fact>
    Public Sub GrafGral_NonPositiveValuesOnALogAxis_ReturnCodesAndDrawNothing()
        Dim GH As GraficaWELTEZO = Nothing, GV As GraficaWELTEZO = Nothing, codigo As Short
        Dim g As GraficaWELTEZO = Grafica(GH, GV, {0, 0, 5}, {0, 1, 2}, True, False, codigo)
        ' A zero on the log x axis gives code 1. The limits stay at the view's 0..20 by 0..10 and
        ' no dark pixel appears.
        Assert.Equal(1S, codigo)
        Limites(g, 0, 20, 0, 10)
        Assert.Equal(0, Oscuros(g.BM))
        g = Grafica(GH, GV, {0, 1, 5}, {0, -2, 2}, False, True, codigo)
        ' A negative value on the log y axis gives code 2, while all-positive y on the same axis
        ' gives 0.
        Assert.Equal(2S, codigo)
        g = Grafica(GH, GV, {0, 1, 5}, {0, 1, 2}, False, True, codigo)
        Assert.Equal(0S, codigo)
    End Sub

    <Fact>
    Public Sub DibujaEscalas_FlatRange_StepOneTwoTicksAndLabels()
        ' Constant data: each scale keeps step 1, with ticks at the value and one step past it.
        Dim g As GraficaWELTEZO = DrawingTests.Grafica()
        Dim yi, yf, xi, xf As Double, ny, nx As Integer
        ' A constant range keeps step 1, ending one step past the value with two ticks: 5..6 and
        ' 7..8.
        g.DibujaEscalaVer(5, 5, yi, yf, ny)
        g.DibujaEscalaHor(7, 7, xi, xf, nx)
        Assert.Equal("5 6 2 7 8 2", yi & " " & yf & " " & ny & " " & xi & " " & xf & " " & nx)
        Assert.True(Oscuros(g.BM) > 0)
    End Sub

    <Fact>
    Public Sub ColorStructure_AndSacaColor_AtAndBetweenStops()
        Dim cs As ColorStructure = ColorStructure.DefaultStructure()
        Dim g As GraficaWELTEZO = DrawingTests.Grafica(conBM:=False)
        ' Below the range the first stop comes back, opaque white at alpha 200; 30 of 0..100 lands
        ' exactly on the 0.3 stop.
        DrawingTests.Argb(200, 255, 255, 255, cs.GetColor(-5, 100, 0))
        DrawingTests.Argb(200, 0, 128, 64, cs.GetColor(30, 100, 0))
        DrawingTests.Argb(200, 128, 192, 32, cs.GetColor(45, 100, 0))
        DrawingTests.Argb(200, 255, 0, 0, cs.GetColor(100, 100, 0))
        ' Equal limits return the first colour.
        DrawingTests.Argb(200, 255, 255, 255, cs.GetColor(7, 7, 7))
        DrawingTests.Argb(200, 128, 192, 32, g.SacaColor(45, 100, 0))
        DrawingTests.Argb(200, 255, 255, 255, g.SacaColor(7, 7, 7))
        ' SacaColor carries the same ramp as the default structure.
        For z As Double = -10 To 110 Step 2.5
            ' Steps of 2.5 from -10 to 110 cover both clamped ends and several segments.
            Assert.Equal(cs.GetColor(z, 100, 0), g.SacaColor(z, 100, 0))
        Next z
        ' A two-stop ramp on a shifted range.
        DrawingTests.Argb(255, 191, 191, 191, ColorStructure.CapraTopoStructure().GetColor(-25, 0, -100))
    End Sub
End Class
