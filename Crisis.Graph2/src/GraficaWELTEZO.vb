Imports System.Windows.Forms
Imports System.Drawing
Imports Crisis.Geometry
Imports WELTEZO.FileTypes

''' <summary>
''' Maps between a logical rectangle (EscalaLogica) and a pixel rectangle (EscalaPixels) and paints
''' into BM. Methods that draw lines, shapes or text need BM to exist already.
''' </summary>
<CLSCompliant(True), Serializable()> Public Class GraficaWELTEZO
    Private mvarEscLogica As RectangleF
        ' Escala logica en que està designado el objeto g
    Private mvarEscPixels As Rectangle
        ' Escala fisica en que està representado el objeto g
    Private mvarBackColor As Color
    Private mvarFont As Font
    Private mvarBrush As Brush

    Public BM As Bitmap
        ' Mapa de bits que contiene la representación del objeto.

    ''' <summary>
    ''' The logical scale is the zoom box and the pixel scale runs from 0 to width and height; BM is
    ''' not created here, only DibujaGRN and DibujaModTopo create it when it is missing.
    ''' </summary>
    Public Sub New(ByVal zoom As BoundingBox, ByVal width As Integer, ByVal height As Integer, _
                   ByVal backColor As Color, ByVal font As Font)
        PonEscalaLogica(zoom.Xmin, zoom.Xmax, zoom.Ymin, zoom.Ymax)
        mvarEscPixels = New Rectangle(0, 0, width, height)
        mvarBackColor = backColor
        mvarFont = font
        mvarBrush = Brushes.Black
    End Sub


    Public ReadOnly Property EscalaLogica() As RectangleF
        Get
            EscalaLogica = mvarEscLogica
        End Get
    End Property
    Public ReadOnly Property EscalaPixels() As Rectangle
        Get
            EscalaPixels = mvarEscPixels
        End Get
    End Property
    Public ReadOnly Property BackColor() As Color
        Get
            BackColor = mvarBackColor
        End Get
    End Property
    Public ReadOnly Property Font() As Font
        Get
            Font = mvarFont
        End Get
    End Property

    ' Dibuja los nodos del objeto malla de tipo CE en el BitMap BM.
    ' Utiliza el parametro blending para calcular la mezcla entre
    '  colores y el original por ambos lados.
    Public Sub DibujaGRN(ByVal malla As ModGRN, ByVal colStruc As ColorStructure, Optional ByVal blending As Integer = 0)
        Dim Col2, Col3 As Color
        Dim RR, GG, BB As Integer
        Dim Punto As New PointType
        Dim zz As Double
        Dim K, L As Integer
        ' The bitmap is created on demand at the pixel scale size. An existing one is painted
        ' over, not resized.
        If BM Is Nothing Then
            BM = New Bitmap(EscalaPixels.Width, EscalaPixels.Height)
        End If
        For K = 0 To EscalaPixels.Width - 1
            For L = 0 To EscalaPixels.Height - 1
                Punto.x = PixToLogX(K) : Punto.y = PixToLogY(L)
                ' Pixels whose logical point falls outside the grid are left unchanged.
                If malla.InsideGrid(Punto) Then
                    zz = malla.GetZValue(Punto, TipoInterpolacion.BiCuadratic) ' Interpolacion spline
                    Col2 = colStruc.GetColor(zz, malla.Zhi, malla.Zlo)
                    ' With blending 0 the new colour replaces the pixel. Otherwise the existing
                    ' pixel, including anything drawn into BM earlier, is read back first.
                    If blending > 0 Then
                        Col3 = BM.GetPixel(K, L)
                        ' Integer weighted mix of new and existing pixel, with blending out of
                        ' 255. With blending 128, new R 255 and old R 0, 255 * 128 \ 255 = 128
                        ' plus 0 gives 128. The alpha of the new colour is kept.
                        RR = Col2.R * blending \ 255 + Col3.R * (255 - blending) \ 255
                        GG = Col2.G * blending \ 255 + Col3.G * (255 - blending) \ 255
                        BB = Col2.B * blending \ 255 + Col3.B * (255 - blending) \ 255
                        Col2 = Color.FromArgb(Col2.A, RR, GG, BB)
                    End If
                    BM.SetPixel(K, L, Col2)
                End If
            Next
        Next
    End Sub

    ' Función que calcula el color de un punto dado su valor
    Public Function SacaColor(ByVal Z As Double, _
                              ByVal Zmax As Double, _
                              ByVal Zmin As Double) As Color
        ' Alpha of every colour returned; the RGB comes from the table below.
        Dim OPACITY As Byte = 200
        Dim K As Integer
        ' Only rows 1..6 and columns 1..3 are used; index 0 stays unused. Row K is the colour at
        ' breakpoint Prop(K).
        Dim Col(6, 3) As Integer
        Col(1, 1) = 255 : Col(1, 2) = 255 : Col(1, 3) = 255
        Col(2, 1) = 0 : Col(2, 2) = 200 : Col(2, 3) = 200
        Col(3, 1) = 0 : Col(3, 2) = 128 : Col(3, 3) = 64
        Col(4, 1) = 255 : Col(4, 2) = 255 : Col(4, 3) = 0
        Col(5, 1) = 255 : Col(5, 2) = 128 : Col(5, 3) = 0
        Col(6, 1) = 255 : Col(6, 2) = 0 : Col(6, 3) = 0
        Dim Prop(6) As Double, NumCol As Integer, TC As Double
        ' Avoids division by zero when the range is flat. A Z equal to Zmin then takes the first
        ' colour.
        If Zmin = Zmax Then Zmax = Zmin + 1
        Dim PR, PG, PB As Double, INR, ING, INB As Byte
        Prop(1) = 0.0#
        Prop(2) = 0.1
        Prop(3) = 0.3
        Prop(4) = 0.6
        Prop(5) = 0.8
        Prop(6) = 1.0#
        NumCol = 5
        ' This is Z's position within the range, followed by linear interpolation between the two
        ' bracketing colours. With TC = 0.45, K is 4 and the fraction (0.45 - 0.3) / 0.3 = 0.5
        ' gives R 127.5, G 191.5, B 32, which CByte rounds to 128, 192, 32.
        TC = (Z - Zmin) / (Zmax - Zmin)
        If TC < 0 Then TC = 0.0#
        If TC > 1 Then TC = 1.0#
        ' Averigua la posicion del color en el vector
        For K = 2 To NumCol + 1
            If TC <= Prop(K) Then Exit For
        Next K
        ' Calcula las proporciones de colores
        PR = (Col(K, 1) - Col(K - 1, 1)) / (Prop(K) - Prop(K - 1))
        PG = (Col(K, 2) - Col(K - 1, 2)) / (Prop(K) - Prop(K - 1))
        PB = (Col(K, 3) - Col(K - 1, 3)) / (Prop(K) - Prop(K - 1))
        ' Calcula las cantidades de color para cada componente
        INR = CByte(Col(K - 1, 1) + PR * (TC - Prop(K - 1)))
        ING = CByte(Col(K - 1, 2) + PG * (TC - Prop(K - 1)))
        INB = CByte(Col(K - 1, 3) + PB * (TC - Prop(K - 1)))
        Return Color.FromArgb(OPACITY, INR, ING, INB)
    End Function

    Public Sub DibujaAPictureBox(ByVal P As PictureBox)
        Dim Area As Graphics
        ' Drawing goes straight to the control surface, so it is lost at the control's next
        ' repaint.
        Area = P.CreateGraphics
        Area.DrawImage(BM, 0, 0)
        Area.Dispose()
    End Sub

    Public Sub DibujaTriangulo(ByVal Tr As Triangulo, _
                               ByVal ColorFrontera As System.Drawing.Color, _
                               ByVal Ancho As Short)
        Dim Area As Graphics, PlumaFrontera As New Pen(ColorFrontera)
        Dim p1, p2, p3 As Point
        PlumaFrontera.Width = Ancho
        Area = Graphics.FromImage(BM)
        p1 = LogToPix(Tr.Vertice(1).x, Tr.Vertice(1).y)
        p2 = LogToPix(Tr.Vertice(2).x, Tr.Vertice(2).y)
        p3 = LogToPix(Tr.Vertice(3).x, Tr.Vertice(3).y)
        Area.DrawLine(PlumaFrontera, p1, p2)
        Area.DrawLine(PlumaFrontera, p2, p3)
        Area.DrawLine(PlumaFrontera, p3, p1)
        Area.Dispose() : PlumaFrontera.Dispose()
    End Sub

    ' -----------------------------------------------------------------
    ' DIBUJA POLILINEA
    ' Dibuja la polilínea definida por los vectores coordenada (X,Y), 
    ' de tamaño N, en el Bitmap BM con las especificaciones de color
    ' y ancho indicadas.
    Public Sub DibujaPolilinea(ByVal X() As Double, _
                               ByVal Y() As Double, _
                               ByVal N As Integer, _
                               ByVal ColorFrontera As System.Drawing.Color, _
                               ByVal Ancho As Short)
        Dim Area As Graphics, PlumaFrontera As New Pen(ColorFrontera), K As Integer
        Dim p1, p2 As Point
        ' Arrays are read from index 1 to N and index 0 is ignored. With fewer than two points
        ' nothing is drawn.
        If N < 2 Then Exit Sub
        PlumaFrontera.Width = Ancho
        Area = Graphics.FromImage(BM)
        p1 = LogToPix(X(1), Y(1))
        For K = 2 To N
            p2 = LogToPix(X(K), Y(K))
            Area.DrawLine(PlumaFrontera, p1, p2)
            p1.X = p2.X : p1.Y = p2.Y
        Next K
        Area.Dispose() : PlumaFrontera.Dispose()
    End Sub

    ' Dibuja el objeto Shape en el objeto bitmap BM con la pluma
    ' definida en el parametro pluma.
    Public Sub DibujaShape(ByVal Sh As Shape, ByVal pluma As Pen)
        Dim Area As Graphics, P0, P1, P2 As Point
        Dim ix, i, j As Integer
        Dim Punto1, Punto2 As PointType
        Const NumRen As Integer = 500

        Area = Graphics.FromImage(BM)
        Select Case Sh.ShapeType
            ' Shapefile type codes: 3 and 13 are polylines, 5 and 15 polygons, 1 points. Other
            ' types draw nothing.
            Case TiposShape.PolyLine, TiposShape.Polygon, TiposShape.PolyLineZ, TiposShape.PolygonZ ' Polylines o Poligono
                For ix = 1 To Sh.NumRecords
                    Sh.LeeRecordSHP(ix)
                    For j = 1 To Sh.RecordSHP.NumParts
                        ' Punto1 starts at the first point of the part, so the first pass of the
                        ' inner loop draws a zero-length segment from that point to itself.
                        Punto1 = Sh.RecordSHP.GetPoint(1, j)
                        P1 = LogToPix(Punto1.x, Punto1.y)
                        For i = 1 To Sh.RecordSHP.NumPointsOfPart(j)
                            Punto2 = Sh.RecordSHP.GetPoint(i, j)
                            P2 = LogToPix(Punto2.x, Punto2.y)
                            ' A segment is drawn when at least one end lies inside the logical
                            ' window. A segment crossing the window with both ends outside is
                            ' skipped.
                            If DentroCuadro(Punto1, EscalaLogica) Or _
                                    DentroCuadro(Punto2, EscalaLogica) Then
                                Area.DrawLine(pluma, P1.X, P1.Y, P2.X, P2.Y)
                            End If
                            Punto1.IgualaCon(Punto2)
                            P1.X = P2.X : P1.Y = P2.Y
                        Next i
                    Next j
                    ' Refresca fires every 500 records so a listener can repaint during long
                    ' files. The event is Shared, so handlers hear it from every instance.
                    If ix Mod NumRen = 0 Then
                        RaiseEvent Refresca()
                    End If
                Next ix
            Case TiposShape.Point ' Puntos
                For ix = 1 To Sh.NumRecords
                    Sh.LeeRecordSHP(ix)
                    Punto1 = Sh.RecordSHP.GetPoint(1, 0)
                    ' Comprueba si el punto está dentro del area
                    If DentroCuadro(Punto1, EscalaLogica) Then
                        P0 = LogToPix(Punto1.x, Punto1.y)
                        Area.DrawEllipse(pluma, P0.X, P0.Y, 2, 2)
                        ' For point files the count is tested only for points inside the window,
                        ' so a 500th record outside it raises no event.
                        If ix Mod NumRen = 0 Then
                            RaiseEvent Refresca()
                        End If
                    End If
                Next ix
        End Select
        Area.Dispose()
    End Sub
    Public Shared Event Refresca()
    ''' <summary>
    ''' Returns True when the point lies between both pairs of edges, edges included. The product of
    ''' the two signed distances is positive only outside the range, so the test also holds for the
    ''' negative-height rectangles PonEscalaLogica builds.
    ''' </summary>
    Public Shared Function DentroCuadro(ByVal P As PointType, ByVal Cuadro As RectangleF) As Boolean
        ' Dice si el punto está en el interior del cuadro
        If (P.x - Cuadro.Left) * (P.x - Cuadro.Right) > 0 Then Return False
        If (P.y - Cuadro.Top) * (P.y - Cuadro.Bottom) > 0 Then Return False
        Return True
    End Function

    Public Sub PonEscalaLogica(ByVal x1 As Double, _
                               ByVal x2 As Double, _
                               ByVal y1 As Double, _
                               ByVal y2 As Double)
        ' Top takes y2 and Bottom takes y1. When y2 > y1 the height is negative and the vertical
        ' axis flips, so the largest y maps to pixel row 0. With y1 = 0, y2 = 10 and a 100-pixel
        ' height, y = 10 gives row 0, y = 2.5 gives row 75 and y = 0 gives row 100.
        Me.mvarEscLogica = RectangleF.FromLTRB(x1, y2, x2, y1)
    End Sub
    Public Sub DibujaPoligonoArray(ByVal x() As Double, _
                              ByVal y() As Double, _
                              ByVal N As Integer, _
                              ByVal ColorFrontera As System.Drawing.Color, _
                              ByVal ColorRelleno As System.Drawing.Color, _
                              ByVal Ancho As Short, _
                              ByVal Hatch As Boolean, _
                              ByVal Relleno As Boolean)
        ' Dibuja la polilínea definida por los vectores coordenada (X,Y), 
        ' de tamaño N, y la cierra con una arista añadida, en el BitMap
        ' BM con las especificaciones de color y ancho indicadas.
        Dim Area As Graphics, PlumaFrontera As Pen
        Dim ptsArray() As Point, K As Integer
        Dim ColorRellenoTrans As System.Drawing.Color
        ' Unlike the grid routines, this one does not create BM; without a bitmap it draws
        ' nothing.
        If BM Is Nothing Then Exit Sub
        PlumaFrontera = New Pen(ColorFrontera)
        ReDim ptsArray(N - 1)
        PlumaFrontera.Width = Ancho
        Area = Graphics.FromImage(BM)
        ' The input arrays are 1-based; ptsArray is 0-based with N entries.
        For K = 1 To N
            ptsArray(K - 1) = LogToPix(x(K), y(K))
        Next K
        If Relleno Then
            ' Fill alpha is fixed at 20 out of 255. With Hatch, the dotted grid uses the opaque
            ' fill colour over that translucent background.
            ColorRellenoTrans = Color.FromArgb(20, ColorRelleno.R, ColorRelleno.G, ColorRelleno.B)
            If Hatch Then
                Dim hatchBrush = New Drawing2D.HatchBrush(Drawing2D.HatchStyle.DottedGrid, ColorRelleno, ColorRellenoTrans)
                ' Winding fill covers self-overlapping regions fully instead of alternating them.
                Area.FillPolygon(hatchBrush, ptsArray, Drawing2D.FillMode.Winding)
                hatchBrush.Dispose()
            Else
                Dim solidBrush = New SolidBrush(ColorRellenoTrans)
                Area.FillPolygon(solidBrush, ptsArray, Drawing2D.FillMode.Winding)
                solidBrush.Dispose()
            End If
        End If
        ' The boundary is drawn after the fill so it stays on top. DrawPolygon closes the last
        ' vertex back to the first.
        Area.DrawPolygon(PlumaFrontera, ptsArray)
        Area.Dispose() : PlumaFrontera.Dispose()
    End Sub

    Public Sub DibujaPoligono(ByVal Poli As Poligono, _
                              ByVal ColorFrontera As System.Drawing.Color, _
                              ByVal ColorRelleno As System.Drawing.Color, _
                              ByVal Ancho As Short, _
                              ByVal Hatch As Boolean, _
                              ByVal Relleno As Boolean)
        ' Dibuja la polilínea definida por los vectores coordenada (X,Y), 
        ' de tamaño N, y la cierra con una arista añadida, en el BitMap
        ' BM con las especificaciones de color y ancho indicadas.
        Dim Area As Graphics, PlumaFrontera As Pen
        Dim ptsArray() As Point, K As Integer
        Dim ColorRellenoTrans As System.Drawing.Color
        If BM Is Nothing Then Exit Sub
        PlumaFrontera = New Pen(ColorFrontera)
        ReDim ptsArray(Poli.Nver - 1)
        PlumaFrontera.Width = Ancho
        Area = Graphics.FromImage(BM)
        ' Vertices are read from vertice(1) to vertice(Nver).
        For K = 1 To Poli.Nver
            ptsArray(K - 1) = LogToPix(Poli.vertice(K).x, Poli.vertice(K).y)
        Next K
        If Relleno Then
            ColorRellenoTrans = Color.FromArgb(20, ColorRelleno.R, ColorRelleno.G, ColorRelleno.B)
            If Hatch Then
                Dim hatchBrush = New Drawing2D.HatchBrush(Drawing2D.HatchStyle.DottedGrid, ColorRelleno, ColorRellenoTrans)
                Area.FillPolygon(hatchBrush, ptsArray, Drawing2D.FillMode.Winding)
                hatchBrush.Dispose()
            Else
                Dim solidBrush = New SolidBrush(ColorRellenoTrans)
                Area.FillPolygon(solidBrush, ptsArray, Drawing2D.FillMode.Winding)
                solidBrush.Dispose()
            End If
        End If
        Area.DrawPolygon(PlumaFrontera, ptsArray)
        Area.Dispose() : PlumaFrontera.Dispose()
    End Sub

    ' Dibuja un modelo digital de elevaciones basado en un malla
    ' regular de nodos (objeto topo de tipo modtopo) en el mapa
    ' de bits del objeto grafica.
    Public Sub DibujaModTopo(ByVal topo As ModTopo, _
                             ByVal cl As ColorStructure)
        Dim Col As Color
        Dim ZZ, Zmax, Zmin As Double
        Dim K, L, I, J As Integer
        If BM Is Nothing Then
            BM = New Bitmap(EscalaPixels.Width, EscalaPixels.Height)
        End If
        ' VB upper bounds are inclusive, so this array has one spare row and column beyond the
        ' bitmap.
        Dim Z(EscalaPixels.Width, EscalaPixels.Height) As Double
        Dim Punto As New PointType
        Zmax = -1.0E+20
        Zmin = 1.0E+20
        ' This first pass only gathers values and their range. Colours need Zmin and Zmax from the
        ' whole view before any pixel can be painted.
        For K = 0 To EscalaPixels.Width - 1
            Punto.x = PixToLogX(K)
            For L = 0 To EscalaPixels.Height - 1
                Punto.y = PixToLogY(L)
                Z(K, L) = Double.NaN
                If topo.GeneralHeader.InsideGrid(Punto) Then
                    ZZ = topo.SacaAltitud(Punto, TipoInterpolacion.BiCuadratic)
                    ' Only points inside the grid with a numeric value count toward the range. The
                    ' rest keep Z = NaN, and the second pass leaves their pixels unchanged, as
                    ' DibujaGRN does off its grid.
                    If Not Double.IsNaN(ZZ) Then
                        Z(K, L) = ZZ
                        Zmin = Math.Min(ZZ, Zmin)
                        Zmax = Math.Max(ZZ, Zmax)
                    End If
                End If
            Next
        Next
        For I = 0 To EscalaPixels.Width - 1
            For J = 0 To EscalaPixels.Height - 1
                ZZ = Z(I, J)
                If Not Double.IsNaN(ZZ) Then
                    Col = cl.GetColor(ZZ, Zmax, Zmin)
                    BM.SetPixel(I, J, Col)
                End If
            Next
        Next
    End Sub

    ' El objeto grafica dibuja una linea
    ' Definidas por las coordenadas x1 y2 de la misma en las
    ' 		referencias logicas
    ' En el objeto grafica exista una escala que
    ' 		relacione escalas linea-bitmap
    Public Sub DibujaLinea( _
        ByRef x1 As Double, ByRef y1 As Double, _
        ByRef x2 As Double, ByRef y2 As Double, _
        ByVal CC As System.Drawing.Color, ByVal Ancho As Integer, _
        ByVal Estilo As System.Drawing.Drawing2D.DashStyle)

        Dim p1, p2 As Point
        Dim Area As Graphics
        Dim p As New Pen(CC)
        p.Width = Ancho : p.DashStyle = Estilo
        Area = Graphics.FromImage(BM)
        ' Same mapping as LogToPix, without the EscalaPixels offset.
        p1.X = (x1 - mvarEscLogica.Left) * mvarEscPixels.Width / mvarEscLogica.Width
        p1.Y = (y1 - mvarEscLogica.Top) * mvarEscPixels.Height / mvarEscLogica.Height
        p2.X = (x2 - mvarEscLogica.Left) * mvarEscPixels.Width / mvarEscLogica.Width
        p2.Y = (y2 - mvarEscLogica.Top) * mvarEscPixels.Height / mvarEscLogica.Height
        Area.DrawLine(p, p1, p2)
        Area.Dispose() : p.Dispose()
    End Sub

    ' Dibuja unas lineas divisorias para apoyar visualmente la escala
    '
    Public Sub DibujaLineasDeReferencia( _
        ByVal Xi As Double, ByVal Xf As Double, ByVal Nex As Integer, _
        ByVal Yi As Double, ByVal Yf As Double, ByVal Ney As Integer)

        Dim DeltaY, DeltaX As Double
        Dim i As Integer
        Dim j As Integer
        Dim Hor, Ver As Double

        ' Nex and Ney need at least 2, and the lines are spaced evenly including both ends. With
        ' Xi = 0, Xf = 10 and Nex = 6 the step is 2, so lines fall at 0, 2, ..., 10.
        DeltaY = (Yf - Yi) / (Ney - 1)
        DeltaX = (Xf - Xi) / (Nex - 1)

        For j = 1 To Nex
            Hor = Xi + (j - 1) * DeltaX
            ' Vertical lines run from the bottom of the logical window up to Yf. Horizontal lines
            ' run from the left edge to Xf.
            DibujaLinea(Hor, EscalaLogica.Bottom, Hor, Yf, System.Drawing.Color.Chocolate, 1, System.Drawing.Drawing2D.DashStyle.Dash)
        Next j
        For i = 1 To Ney
            Ver = Yi + (i - 1) * DeltaY
            DibujaLinea(EscalaLogica.Left, Ver, Xf, Ver, System.Drawing.Color.Chocolate, 1, System.Drawing.Drawing2D.DashStyle.Dash)
        Next i

    End Sub
    ' Dibuja un circulo de radio Ancho   y de centro el punto (x1,y1)
    Public Sub DibujaCirculo( _
                            ByRef x1 As Double, ByRef y1 As Double, _
                            ByVal CC As System.Drawing.Color, ByVal Ancho As Integer)
        Dim p2 As Point, Area As Graphics
        Dim d As SolidBrush = New SolidBrush(CC)
        Area = Graphics.FromImage(BM)
        p2 = LogToPix(x1, y1)
        ' The ellipse box is Ancho pixels wide and centred on the point, so Ancho acts as the
        ' diameter.
        Area.FillEllipse(d, CSng(p2.X - (Ancho) / 2), CSng(p2.Y - (Ancho) / 2), Ancho, Ancho)
        Area.Dispose() : d.Dispose()
    End Sub

    Public Sub DibujaRectangulo( _
                        ByRef x1 As Double, ByRef y1 As Double, _
                        ByRef x2 As Double, ByRef y2 As Double, _
                        ByVal cc As System.Drawing.Color)
        Dim p1, p2 As Point, Area As Graphics
        Dim d As SolidBrush = New SolidBrush(cc)
        Area = Graphics.FromImage(BM)
        p1 = LogToPix(x1, y1)
        p2 = LogToPix(x2, y2)
        ' With the flipped vertical axis, passing (x1, y1) as the lower-left and (x2, y2) as the
        ' upper-right corner gives a rectangle of positive size.
        Area.FillRectangle(d, System.Drawing.Rectangle.FromLTRB(p1.X, p2.Y, p2.X, p1.Y))
        Area.Dispose() : d.Dispose()
    End Sub

    ''' <summary>
    ''' Yi, Yf and N are returned by reference, so a caller can reuse them for
    ''' DibujaLineasDeReferencia.
    ''' </summary>
    Public Sub DibujaEscalaVer(ByVal YgMin As Double, ByVal YgMax As Double, _
                                ByRef Yi As Double, ByRef Yf As Double, ByRef N As Integer)
        ' Dibuja la escala vertical

        Dim Formato As String = "G"
        Dim Izq, Der, DeltaY, Y, Sup As Double
        Dim Txt As String
        Dim K, i As Integer

        DeltaY = 1
        ' Halves or doubles the step until 5 to 11 ticks fit. Int floors, and Yf always lies one
        ' step past YgMax. With YgMin = 0 and YgMax = 20, step 1 gives N = 22, step 2 gives 12,
        ' and step 4 gives Yf = 24 and N = 7. A flat range (YgMin = YgMax) keeps step 1 and its
        ' two ticks, since halving never adds one.
        Do
            Yi = DeltaY * Int(YgMin / DeltaY)
            Yf = DeltaY * (Int(YgMax / DeltaY) + 1)
            N = Int((Yf - Yi) / DeltaY) + 1
            If N >= 5 And N <= 11 Or YgMin = YgMax Then Exit Do
            If N < 5 Then DeltaY = DeltaY / 2
            If N > 11 Then DeltaY = DeltaY * 2
        Loop
        ' Realiza el dibujo
        For K = 1 To N
            Y = Yi + (K - 1) * DeltaY
            Txt = Format(Y, Formato)
            Izq = 2
            i = LogToPixY(Y)
            Sup = i - SacaAlturaTexto(Txt) / 2
            Der = i + SacaAlturaTexto(Txt)
            ' A label is drawn only if it fits in the pixel rectangle, checked from half a text
            ' height above the tick to a full text height below it. Labels sit 2 pixels from the
            ' left edge.
            If Sup >= EscalaPixels.Top And Der <= EscalaPixels.Bottom Then _
                DibujaLetrero(Txt, Izq, Sup)

        Next K
    End Sub

    Public Sub DibujaEscalaHor(ByVal XgMin As Double, ByVal XgMax As Double, _
                                ByRef Xi As Double, ByRef Xf As Double, ByRef N As Integer)
        ' Dibuja la escala horizontal

        Dim Formato As String = "0.#"
        Dim Izq, Der, DeltaX, X, Inf As Double
        Dim Txt As String
        Dim K, i As Integer

        DeltaX = 1
        Do
            Xi = DeltaX * Int(XgMin / DeltaX)
            Xf = DeltaX * (Int(XgMax / DeltaX) + 1)
            N = Int((Xf - Xi) / DeltaX + 1)
            If N >= 5 And N <= 11 Or XgMin = XgMax Then Exit Do
            If N < 5 Then DeltaX = DeltaX / 2
            If N > 11 Then DeltaX = DeltaX * 2
        Loop
        ' Realiza el dibujo
        For K = 1 To N
            X = Xi + (K - 1) * DeltaX
            Txt = X
            ' Labels sit 2 pixels above the bottom of the bitmap, measured from Height rather than
            ' Bottom.
            Inf = EscalaPixels.Height - SacaAlturaTexto(Txt) - 2
            ' 2 es la distancia de la escala en la parte inferior
            i = LogToPixX(X)
            Izq = i - SacaAnchoTexto(Txt) / 2
            Der = i + SacaAnchoTexto(Txt)
            ' A label centred on its tick is skipped when it would cross the left or right edge of
            ' the pixel rectangle.
            If Izq >= EscalaPixels.Left And Der <= EscalaPixels.Right Then _
                DibujaLetrero(Txt, Izq, Inf)
            X = X + DeltaX
        Next K
    End Sub

    Public Sub ClearBM()
        Dim Area As Graphics

        If BM Is Nothing Then Exit Sub
        Area = Graphics.FromImage(BM)
        Area.Clear(mvarBackColor)
        Area.Dispose()
    End Sub
    ''' <summary>
    ''' Measures with mvarFont on BM's surface, so BM must exist before any scale or label is drawn.
    ''' </summary>
    Public Function SacaAlturaTexto(ByVal A As String) As Double
        Dim Area As Graphics = Graphics.FromImage(BM)
        Dim Tam As SizeF
        Tam = Area.MeasureString(A, mvarFont)
        SacaAlturaTexto = Tam.Height
        Area.Dispose()
    End Function

    Public Function SacaAnchoTexto(ByVal A As String) As Double
        Dim Tam As SizeF
        Dim Area As Graphics
        Area = Graphics.FromImage(BM)
        Tam = Area.MeasureString(A, mvarFont)
        SacaAnchoTexto = Tam.Width
        Area.Dispose()
    End Function

    Public Sub DibujaLetrero(ByVal A As String, _
                   ByVal x1enPixels As Double, _
                   ByVal y1enPixels As Double)
        Dim Area As Graphics
        Area = Graphics.FromImage(BM)
        Area.DrawString(A, mvarFont, mvarBrush, x1enPixels, y1enPixels)
        Area.Dispose()
    End Sub

    ' Funcion que convierte de 
    ' 			Coordenadas logicas asociadas al objeto
    ' 		a 
    ' 			Coordenadas fisicas asociadas al bitmap 

    Public Function LogToPix(ByVal x1 As Double, ByVal y1 As Double) As Point
        Dim x As Integer, y As Integer
        x = (x1 - mvarEscLogica.Left) * mvarEscPixels.Width / mvarEscLogica.Width
        y = (y1 - mvarEscLogica.Top) * mvarEscPixels.Height / mvarEscLogica.Height
        LogToPix = New Point(x, y)
    End Function

    ''' <summary>
    ''' Adds the pixel rectangle's Left offset, which PixToLogX subtracts. LogToPix and DibujaLinea
    ''' omit the offset, so the two mappings agree only when EscalaPixels starts at 0.
    ''' </summary>
    Public Function LogToPixX(ByVal X As Double) As Integer
        Return (X - mvarEscLogica.Left) * mvarEscPixels.Width / mvarEscLogica.Width + mvarEscPixels.Left
    End Function

    Public Function LogToPixY(ByVal Y As Double) As Integer
        Return (Y - mvarEscLogica.Top) * mvarEscPixels.Height / mvarEscLogica.Height + mvarEscPixels.Top
    End Function

    Public Function PixToLogX(ByVal K As Integer) As Double
        Return (K - mvarEscPixels.Left) * mvarEscLogica.Width / mvarEscPixels.Width + mvarEscLogica.Left
    End Function

    Public Function PixToLogY(ByVal K As Integer) As Double
        Return (K - mvarEscPixels.Top) * mvarEscLogica.Height / mvarEscPixels.Height + mvarEscLogica.Top
    End Function

    ''' <summary>
    ''' Returns 0 when drawn. With Escala set, it returns 1 when the X axis is logarithmic and some
    ''' X is not positive, and 2 likewise for Y. Without Escala the three charts keep their current
    ''' logical scales and no grid or labels are drawn.
    ''' </summary>
    Public Function GrafGral(ByRef GHor As GraficaWELTEZO, _
                             ByRef GVer As GraficaWELTEZO, _
                             ByVal X() As Double, ByVal Y() As Double, _
                             ByVal N As Integer, _
                             ByVal BanLogX As Boolean, ByVal BanLogY As Boolean, _
                             ByVal ColorCurva As System.Drawing.Color, _
                             ByVal Ancho As Short, _
                             ByVal ColorLineas As System.Drawing.Color, _
                             ByVal Escala As Boolean) As Short
        ' Dibuja la grafica en vertical para simbolizar las
        ' trazas de los sondeos.
        '           BanLogX = bandera que indica si la variable X
        '                   se representa con escalas logaritmicas
        '           BanLogY = bandera que identifica la existencia de
        '                   una escala logaritmica en la variable Y
        Dim ValMinVert, ValMaxVert As Double, ValMinHor, ValMaxHor As Double
        Dim IncVer, IncHor, Punt1, Punt2 As Double
        Dim NumHorMinor, NumVerMinor As Integer, Texto As String
        Dim FormatoHor As String = "0.###"
        Dim FormatoVer As String = "0.###"
        Dim AreaHor As Graphics, AreaVer As Graphics, AreaGr As Graphics
        Dim Punt1Pix As Point, Punt2Pix As Point, MedTex As SizeF
        Dim i As Integer, Hor(N) As Double, h As Double, t As Double
        Dim Ver(N) As Double, v As Double, z As Double, a As Double, b As Double

        GrafGral = 0
        If BanLogX Then FormatoHor = "0E+00"
        If BanLogY Then FormatoVer = "0E+00"
        If Escala Then
            ValMaxHor = -1.0E+20 : ValMinHor = 1.0E+20
            ValMaxVert = -1.0E+20 : ValMinVert = 1.0E+20
            For i = 1 To N
                If X(i) < ValMinHor Then ValMinHor = X(i)
                If X(i) > ValMaxHor Then ValMaxHor = X(i)
                If Y(i) < ValMinVert Then ValMinVert = Y(i)
                If Y(i) > ValMaxVert Then ValMaxVert = Y(i)
            Next i

            ' Comprueba el caso de utilizar logaritmos sin valores reales
            ' positivos
            If BanLogX Then
                If (ValMaxHor <= 0 Or ValMinHor <= 0) Then
                    GrafGral = 1
                    Exit Function
                Else
                    ' From here the limits and increments are handled as base-10 exponents: labels
                    ' print 10 ^ value and the data are converted with Log10.
                    LimGrafLog(ValMinHor, ValMaxHor, NumHorMinor, IncHor)
                End If
            Else
                LimGraf(ValMinHor, ValMaxHor, NumHorMinor, IncHor)
            End If
            If BanLogY Then
                If (ValMaxVert <= 0 Or ValMinVert <= 0) Then
                    GrafGral = 2
                    Exit Function
                Else
                    LimGrafLog(ValMinVert, ValMaxVert, NumVerMinor, IncVer)
                End If
            Else
                LimGraf(ValMinVert, ValMaxVert, NumVerMinor, IncVer)
            End If
            ' Dimensiona la escala de las graficas
            PonEscalaLogica(ValMinHor, ValMaxHor, ValMinVert, ValMaxVert)
            GHor.PonEscalaLogica(ValMinHor, ValMaxHor, ValMinVert, ValMaxVert)
            GVer.PonEscalaLogica(ValMinHor, ValMaxHor, ValMinVert, ValMaxVert)

        End If ' Termina el procesamiento del sbtolo escala
        ' (calcular los limites de las barras)
        AreaGr = Graphics.FromImage(BM)
        AreaHor = Graphics.FromImage(GHor.BM)
        AreaVer = Graphics.FromImage(GVer.BM)
        If Escala Then
            ' Hace las marcas del eje grafica Ver referente a la variable Hor
            For i = 2 To NumVerMinor - 1
                v = (i - 1) * IncVer + ValMinVert
                Punt1Pix = LogToPix(ValMinHor, v)
                DibujaLinea(ValMinHor, v, ValMaxHor, v, ColorLineas, 1, System.Drawing.Drawing2D.DashStyle.Solid)

                Punt2Pix = GVer.LogToPix(ValMinHor, v)
                If BanLogY Then v = CSng(10 ^ v)
                Texto = Format(v, FormatoVer)
                MedTex = AreaVer.MeasureString(Texto, GVer.Font)
                ' Labels are centred across the width of the vertical strip and on the tick's row.
                AreaVer.DrawString(Texto, GVer.Font, Brushes.Black, _
                    (GVer.EscalaPixels.Width - MedTex.Width) / 2, Punt2Pix.Y - MedTex.Height / 2)
            Next i
            For i = 2 To NumHorMinor - 1
                h = (i - 1) * IncHor + ValMinHor
                Punt1Pix = LogToPix(h, ValMaxVert)
                DibujaLinea(h, ValMinVert, h, ValMaxVert, ColorLineas, 1, System.Drawing.Drawing2D.DashStyle.Solid)

                Punt2Pix = GHor.LogToPix(h, ValMaxVert)
                If BanLogX Then h = CSng(10 ^ h)
                Texto = Format(h, FormatoHor)
                MedTex = AreaHor.MeasureString(Texto, GHor.Font)
                ' Labels are centred on the tick's column and across the height of the horizontal
                ' strip.
                AreaHor.DrawString(Texto, GHor.Font, Brushes.Black, _
                    Punt2Pix.X - MedTex.Width / 2, _
                    (GHor.EscalaPixels.Height - MedTex.Height) / 2)
                ' Marcas de los ejes de ordenadas y absisas
            Next i
            If BanLogX Then
                ' For each whole step t from the lower limit, minor lines go at t + Log10(2) to t
                ' + Log10(9). For t = 1 these run from 1.301 (20) to 1.954 (90). The loop steps by
                ' 1 from ValMinHor, so lines land on decades only when ValMinHor is whole.
                For t = ValMinHor To ValMaxHor - 1.0#
                    Punt1 = 2.0#
                    Do Until Punt1 > 9.0#
                        Punt2 = t + CSng(Math.Log10(Punt1))
                        DibujaLinea(Punt2, ValMinVert, Punt2, ValMaxVert, ColorLineas, 1, System.Drawing.Drawing2D.DashStyle.Solid)
                        Punt1 = Punt1 + 1.0#
                    Loop
                Next t
            End If
            If BanLogY Then
                For z = ValMinVert To ValMaxVert - 1.0#
                    a = 2.0#
                    Do Until a > 9.0#
                        b = z + CSng(Math.Log10(a))
                        DibujaLinea(ValMinHor, b, ValMaxHor, b, ColorLineas, 1, System.Drawing.Drawing2D.DashStyle.Solid)
                        a = a + 1.0#
                    Loop
                Next z
            End If
        End If
        ' Pasa las variables a miles de puntos
        For i = 1 To N
            If BanLogX Then
                ' CSng cuts the logarithm to single precision before it is stored as Double.
                Hor(i) = CSng(Math.Log10(X(i)))
            Else
                Hor(i) = X(i)
            End If
        Next i
        For i = 1 To N
            If BanLogY Then
                Ver(i) = CSng(Math.Log10(Y(i)))
            Else
                Ver(i) = Y(i)
            End If
        Next i
        ' Dibuja la grafica MAIN
        If N >= 2 Then
            DibujaPolilinea(Hor, Ver, N, ColorCurva, Ancho)
        Else
            DibujaCirculo(Hor(1), Ver(1), ColorCurva, 10)
        End If
        AreaGr.Dispose() : AreaHor.Dispose() : AreaVer.Dispose()
        ' Sale del proceso de dibujo de graficas
    End Function
End Class
