' Holds a scenario whose points lie on a mesh of sections that each have the same number of
' points, with values Z stored per point, intensity and moment in arrays indexed from 1. After
' data arrive through the constructor or Read, GeneraCabezas builds one GridHeader per intensity
' and moment. PreparaTriangulos then computes coordinate statistics, the outline polygon and two
' triangles per mesh cell. GetZValueTriangular answers queries by rejecting points outside an
' ellipse and the outline, then searching the triangles outward from the last hit. DrawBitMap and
' GetIntensityGrid sample it, and Write and Read share one binary layout.
Imports WELTEZO.FileTypes
Imports Crisis.Graph2
Imports WELTEZO.RandomFunctions
Imports Crisis.Geometry
Imports System.Drawing
Public Class EscenarioLineal
    ''' <summary>
    ''' One header per intensity and moment, indexed from 1; all share the bounding box of the
    ''' points and differ only in their Z range.
    ''' </summary>
    Dim mvarEncabezado(,) As GridHeader
    ''' <summary>
    ''' Point coordinates indexed from 1; element 0 is unused, so UBound gives the point count.
    ''' </summary>
    Dim X() As Double
    Dim Y() As Double
    ''' <summary>
    ''' Values indexed as (point, intensity, moment), all from 1.
    ''' </summary>
    Dim Z(,,) As Double
    ''' <summary>
    ''' Point j of section i sits at linear index (i - 1) * mvarNPorSeccion + j.
    ''' </summary>
    Dim mvarNPorSeccion As Integer
    Dim mvarFrequency As Double
    Dim mvarName As String
    ''' <summary>
    ''' Closed outline of the mesh, rebuilt by PreparaTriangulos and used to reject queries that
    ''' fall outside it.
    ''' </summary>
    Public PolGen As New Poligono(0)
    ''' <summary>
    ''' Each item is an Integer(3) holding three point indices in elements 1 to 3, while the list
    ''' itself is indexed from 0.
    ''' </summary>
    Public Triangulos As New ArrayList

    'Dada una posicion me da el triangulo cercano
    Dim mvarUltimoTriangulo As Integer

    'Vars for Kriging
    Dim MuX As Double
    ''' <summary>
    ''' Mean, population standard deviations and correlation of the point coordinates, set by
    ''' PreparaTriangulos.
    ''' </summary>
    Dim MuY As Double
    Dim Sx As Double
    Dim Sy As Double
    Dim Ro As Double
    ''' <summary>
    ''' Inverse of the coordinate covariance matrix, used from index 1, so Eta yields a Mahalanobis
    ''' distance.
    ''' </summary>
    Dim H(2, 2) As Double
    ''' <summary>
    ''' Largest Eta over all points; queries beyond it lie outside the ellipse holding the mesh.
    ''' </summary>
    Dim mvarEtamax As Double

    Public ReadOnly Property Frecuencia() As Double
        Get
            Return mvarFrequency
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return mvarName
        End Get
    End Property

    ''' <summary>
    ''' Shrinks the arrays to one element each, so NumPuntos, NumIntensities and NumMoments return
    ''' 0; PolGen is left as it was.
    ''' </summary>
    Public Sub Close()

        ReDim X(0)
        ReDim Y(0)
        ReDim Z(0, 0, 0)
        Triangulos.Clear()
        ReDim mvarEncabezado(0, 0)
    End Sub

    ''' <summary>
    ''' Empty scenario sized for numInt intensities and numMom moments, with header slots left
    ''' Nothing, so Read can fill it and GetLengthNextScenario can use its counts.
    ''' </summary>
    Public Sub New(ByVal numInt As Integer, ByVal numMom As Integer)
        ReDim X(0)
        ReDim Y(0)
        ReDim Z(0, numInt, numMom)
        ReDim mvarEncabezado(numInt, numMom)
        PolGen = New Poligono(0)
    End Sub

    ''' <summary>
    ''' Copies element by element from index 1, so later changes to the caller's arrays do not reach
    ''' this object; newX and newY need at least UBound(newZ, 1) elements past index 0.
    ''' </summary>
    Public Sub New(ByVal newX() As Double, ByVal newY() As Double, ByVal newZ(,,) As Double, _
                   ByVal newPuntosPorSeccion As Integer, ByVal newFrequency As Double, ByVal newName As String)


        mvarFrequency = newFrequency
        mvarName = newName

        Dim nPuntos, nInts, nMoms, i, j, k As Integer
        nPuntos = UBound(newZ, 1)
        nInts = UBound(newZ, 2)
        nMoms = UBound(newZ, 3)

        ReDim X(nPuntos)
        ReDim Y(nPuntos)
        ReDim Z(nPuntos, nInts, nMoms)

        For i = 1 To nPuntos
            X(i) = newX(i)
            Y(i) = newY(i)
            For j = 1 To nInts
                For k = 1 To nMoms
                    Z(i, j, k) = newZ(i, j, k)
                Next
            Next
        Next
        GeneraCabezas()

        ' PreparaTriangulos reads mvarNPorSeccion, so it must be set before that call;
        ' GeneraCabezas does not need it.
        mvarNPorSeccion = newPuntosPorSeccion
        PolGen = New Poligono(0)
        PreparaTriangulos()
    End Sub

    ''' <summary>
    ''' One pass over all points finds the bounding box and, per intensity and moment, the Z minimum
    ''' and maximum, starting from 1E+20 sentinels; Nx() is passed as both of the first two header
    ''' arguments.
    ''' </summary>
    Private Sub GeneraCabezas()
        Dim nInts As Integer = NumIntensities
        Dim nMoms As Integer = NumMoments
        Dim Xmin As Double = 1.0E+20
        Dim Xmax As Double = -1.0E+20
        Dim Ymin As Double = 1.0E+20
        Dim Ymax As Double = -1.0E+20

        Dim minimos(,) As Double
        Dim maximos(,) As Double

        ReDim minimos(nInts, nMoms)
        ReDim maximos(nInts, nMoms)

        Dim i, j, l As Integer
        For i = 1 To nInts
            For j = 1 To nMoms
                minimos(i, j) = 1.0E+20
                maximos(i, j) = -1.0E+20
            Next
        Next

        For l = 1 To NumPuntos
            Xmin = Math.Min(Xmin, X(l))
            Xmax = Math.Max(Xmax, X(l))
            Ymin = Math.Min(Ymin, Y(l))
            Ymax = Math.Max(Ymax, Y(l))
            For i = 1 To nInts
                For j = 1 To nMoms
                    maximos(i, j) = Math.Max(maximos(i, j), Z(l, i, j))
                    minimos(i, j) = Math.Min(minimos(i, j), Z(l, i, j))
                Next
            Next
        Next

        ReDim mvarEncabezado(nInts, nMoms)
        For i = 1 To nInts
            For j = 1 To nMoms
                mvarEncabezado(i, j) = New GridHeader
                mvarEncabezado(i, j).FillGridHeader(Nx(), Nx(), Xmin, Xmax, Ymin, Ymax, minimos(i, j), maximos(i, j))
            Next
        Next

    End Sub

    ''' <summary>
    ''' Raw stored value with all three indices from 1; no interpolation.
    ''' </summary>
    Default Public ReadOnly Property ValorZ(ByVal index As Integer, ByVal numInt As Integer, ByVal numMom As Integer) As Double
        Get
            Return Z(index, numInt, numMom)
        End Get
    End Property

    ''' <summary>
    ''' Returns the internal array itself, so writes through it change this scenario without
    ''' rebuilding headers or triangles.
    ''' </summary>
    Public ReadOnly Property ArregloX() As Double()
        Get
            Return X
        End Get
    End Property

    Public ReadOnly Property ArregloY() As Double()
        Get
            Return Y
        End Get
    End Property

    Public ReadOnly Property ArregloZ() As Double(,,)
        Get
            Return Z
        End Get
    End Property

    Public Function CurrentScenarioHeader(ByVal numIntensity As Integer, ByVal numMoment As Integer) As GridHeader
        Return mvarEncabezado(numIntensity, numMoment)
    End Function

    Public Sub DrawBitMap(ByRef g As GraficaWELTEZO, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal colorStr As ColorStructure)
        If g.BM Is Nothing Then
            g.BM = New Bitmap(g.EscalaPixels.Width, g.EscalaPixels.Height)
        End If

        Dim myColor As Color
        Dim myValue As Double
        Dim cabeza As GridHeader = CurrentScenarioHeader(numIntensity, numMoment)
        Dim ptoInic As New PointType
        Dim NumTriangulos As Integer
        Dim Trian As Triangulo
        Dim i, j, k As Integer
        ' Pixels are visited column by column, so neighbouring queries usually hit the triangle
        ' cached by GetZValueTriangular.
        For i = 0 To g.EscalaPixels.Width - 1
            For j = 0 To g.EscalaPixels.Height - 1
                ptoInic.x = g.PixToLogX(i)
                ptoInic.y = g.PixToLogY(j)
                myValue = GetZValueTriangular(ptoInic, numIntensity, numMoment)
                ' Points off the mesh (NaN) are left undrawn, as the grid drawings leave points off their grid.
                If Double.IsNaN(myValue) Then Continue For
                ' Colours span the Zlo to Zhi range of the chosen layer's header.
                myColor = colorStr.GetColor(myValue, cabeza.Zhi, cabeza.Zlo)
                g.BM.SetPixel(i, j, myColor)
            Next
        Next

        ' Overlays the mesh edges, with layer 1, 1 supplying the vertex values.
        NumTriangulos = Triangulos.Count
        For k = 0 To NumTriangulos - 1
            Trian = GetTriangulo(k, 1, 1)
            g.DibujaTriangulo(Trian, Color.Gainsboro, 1)
        Next
    End Sub

    Public Sub GetIntensityGrid(ByRef grid(,) As Double, ByVal numIntensity As Integer, ByVal numMoment As Integer)
        Dim header As GridHeader = mvarEncabezado(numIntensity, numMoment)
        Dim i, j As Integer
        Dim pto As PointType
        ' grid is ByRef because ReDim replaces the array; nodes off the mesh get NaN.
        ReDim grid(header.Nx, header.Ny)
        For i = 1 To header.Nx
            For j = 1 To header.Ny
                pto = header.GetCoordinates(i, j)
                grid(i, j) = Me.GetZValueTriangular(pto, numIntensity, numMoment)
            Next
        Next
    End Sub

#Region "I/O File Format"
    Public ReadOnly Property NumIntensities() As Integer
        Get
            If Z Is Nothing Then Return 0
            ' Upper bound of dimension 2, which is the count since index 0 is unused.
            Return UBound(Z, 2)
        End Get
    End Property

    Public ReadOnly Property NumMoments() As Integer
        Get
            If Z Is Nothing Then Return 0
            Return UBound(Z, 3)
        End Get
    End Property

    ''' <summary>
    ''' numIntensities and numMoments are not in the stream and must match what was written. The
    ''' header's Nx gives the point count and Ny the points per section; its bounds are dropped
    ''' because GeneraCabezas recomputes them.
    ''' </summary>
    Public Sub Read(ByRef fs As IO.FileStream, ByVal numIntensities As Integer, ByVal numMoments As Integer)
        Dim reader As New IO.BinaryReader(fs)
        mvarName = reader.ReadString
        mvarFrequency = reader.ReadDouble

        Dim header As New GridHeader
        header.ReadGridHeader(reader, True)

        mvarNPorSeccion = header.Ny
        Dim nPtos As Integer = header.Nx
        Dim i, j, k As Integer
        ReDim X(nPtos), Y(nPtos), Z(nPtos, numIntensities, numMoments)
        For i = 1 To nPtos
            X(i) = reader.ReadDouble
            Y(i) = reader.ReadDouble
        Next

        ' Values come layer after layer: intensity outermost, then moment, then every point, the
        ' same order Write uses.
        For j = 1 To numIntensities
            For k = 1 To numMoments
                For i = 1 To nPtos
                    Z(i, j, k) = reader.ReadDouble
                Next 'i
            Next 'k
        Next 'j

        GeneraCabezas()
        PreparaTriangulos()
    End Sub

    Public Sub Write(ByRef fs As IO.FileStream)
        Dim writer As New IO.BinaryWriter(fs)
        writer.Write(mvarName)
        writer.Write(mvarFrequency)
        Dim i, k, l, p As Integer
        ' The Z range written comes from intensity 1 and moment 1 only; Read recomputes every
        ' range.
        Dim header As GridHeader = mvarEncabezado(1, 1)
        'Global IDs and Control Values
        writer.Write(ModGRN.IDDefault)
        ' CShort throws OverflowException above 32767, which caps the point count this format can
        ' hold.
        writer.Write(CShort(NumPuntos))
        writer.Write(CShort(mvarNPorSeccion))

        'Header
        writer.Write(header.Xlo)
        writer.Write(header.Xhi)
        writer.Write(header.Ylo)
        writer.Write(header.Yhi)
        writer.Write(header.Zlo)
        writer.Write(header.Zhi)
        header = Nothing

        For i = 1 To NumPuntos
            writer.Write(X(i))
            writer.Write(Y(i))
        Next

        For k = 1 To NumIntensities
            For l = 1 To NumMoments
                For p = 1 To NumPuntos
                    writer.Write(Z(p, k, l))
                Next
            Next
        Next
    End Sub
#End Region

    Public ReadOnly Property NumPuntos() As Integer
        Get
            If X Is Nothing Then Return 0
            Return UBound(X)
        End Get
    End Property

    Public ReadOnly Property NumPuntosPorSeccion() As Integer
        Get
            Return mvarNPorSeccion
        End Get
    End Property

    'Preparation of Triangulos FOR INTERPOLATION
    Private Sub PreparaTriangulos()
        ' NSecciones first holds the point count for the statistics and is later reused as the
        ' number of sections.
        Dim k As Double
        Dim NSecciones, numVert, i, j, l As Integer

        Dim XSum As Double = 0, YSum As Double = 0
        Dim XYSum As Double = 0
        Dim Xsquare As Double = 0
        Dim Ysquare As Double = 0

        NSecciones = NumPuntos

        For i = 1 To NSecciones
            XSum = XSum + X(i)
            YSum = YSum + Y(i)
            XYSum = XYSum + X(i) * Y(i)
            Xsquare = Xsquare + X(i) * X(i)
            Ysquare = Ysquare + Y(i) * Y(i)
        Next


        ' Population moments divided by n; Ro is the correlation coefficient of X and Y.
        MuX = XSum / NSecciones
        MuY = YSum / NSecciones
        Sx = Math.Sqrt(Xsquare / NSecciones - (MuX * MuX))
        Sy = Math.Sqrt(Ysquare / NSecciones - (MuY * MuY))
        Ro = (XYSum / NSecciones - (MuX * MuY)) / (Sx * Sy)


        ' These entries invert the covariance matrix with Sx², Sy² on the diagonal and Ro·Sx·Sy
        ' off it; part1 is Ro² - 1, so dividing by it flips signs to give positive diagonal terms.
        Dim part1 As Double = -1 + (Math.Pow(Ro, 2))
        H(1, 1) = -1 / ((Math.Pow(Sx, 2)) * (part1))
        H(1, 2) = Ro / ((Sx * Sy) * (part1))
        H(2, 1) = H(1, 2)
        H(2, 2) = -1 / ((Math.Pow(Sy, 2)) * (part1))

        ' Starting from 0 is harmless because Eta is never negative.
        mvarEtamax = 0
        For l = 1 To NSecciones
            k = Eta(X(l), Y(l))
            mvarEtamax = Math.Max(mvarEtamax, k)
        Next

        ' SET PolGen VERTICES

        PolGen.Clear()
        ' Integer division: 12 points with 4 per section give 3 sections, any remainder points
        ' stay out of the mesh, and a zero count per section throws.
        NSecciones = NumPuntos \ NumPuntosPorSeccion

        numVert = 0
        ' Walks the boundary: first point of each section, the last section's inner points, last
        ' points back, then the first section's inner points. For 3 sections of 4 points the
        ' vertices are 1, 5, 9, 10, 11, 12, 8, 4, 3, 2.
        For i = 1 To NSecciones
            numVert = numVert + 1
            PolGen.AddVertice(numVert, GetValueLinealIJ(i, 1))
        Next 'i
        For j = 2 To NumPuntosPorSeccion - 1
            numVert = numVert + 1
            PolGen.AddVertice(numVert, GetValueLinealIJ(NSecciones, j))
        Next 'j
        For i = NSecciones To 1 Step -1
            numVert = numVert + 1
            PolGen.AddVertice(numVert, GetValueLinealIJ(i, NumPuntosPorSeccion))
        Next 'i
        For j = NumPuntosPorSeccion - 1 To 2 Step -1
            numVert = numVert + 1
            PolGen.AddVertice(numVert, GetValueLinealIJ(1, j))
        Next 'j


        Dim S1, S2, j1, j2 As Integer
        Triangulos.Clear()
        ' Each cell between sections S1, S2 and points j1, j2 is split along the diagonal from
        ' (S1, j2) to (S2, j1); each strip adds 2 * (NumPuntosPorSeccion - 1) consecutive
        ' triangles, so spatial neighbours sit near each other in the list.
        For i = 1 To NSecciones - 1
            S1 = i
            S2 = i + 1
            For j = 1 To NumPuntosPorSeccion - 1
                j1 = j
                j2 = j + 1
                Dim Indices1(3) As Integer
                Dim Indices2(3) As Integer
                Indices1(1) = GetIndiceLinealIJ(S1, j1)
                Indices1(2) = GetIndiceLinealIJ(S1, j2)
                Indices1(3) = GetIndiceLinealIJ(S2, j1)
                Indices2(1) = GetIndiceLinealIJ(S2, j1)
                Indices2(2) = GetIndiceLinealIJ(S2, j2)
                Indices2(3) = GetIndiceLinealIJ(S1, j2)
                Triangulos.Add(Indices1)
                Triangulos.Add(Indices2)
            Next
        Next
        ' Search start for GetZValueTriangular; index 1 is the second triangle of the list.
        mvarUltimoTriangulo = 1
    End Sub

    ''' <summary>
    ''' Distance from the mean scaled by the covariance; with Sx = 2, Sy = 1, Ro = 0 the point (MuX
    ''' + 2, MuY) gives sqrt(4 * 0.25) = 1.
    ''' </summary>
    Private Function Eta(ByVal x As Double, ByVal y As Double) As Double
        Dim k As Double
        Dim t1 As Double = x - MuX
        Dim t2 As Double = y - MuY
        k = Math.Sqrt(t1 * (t1 * H(1, 1) + t2 * H(2, 1)) + t2 * (t1 * H(1, 2) + t2 * H(2, 2)))
        Return k
    End Function

    'I from 1 to NS, J from 1 to N
    Private Function GetValueLinealIJ(ByVal ISeccion As Integer, ByVal JPunto As Integer) As PointType
        ' With 4 points per section, section 3 point 2 maps to (3 - 1) * 4 + 2 = 10.
        Dim ind As Integer = (ISeccion - 1) * Me.mvarNPorSeccion + JPunto
        Return New PointType(X(ind), Y(ind), 0)
    End Function

    Private Function GetIndiceLinealIJ(ByVal ISeccion As Integer, ByVal JPunto As Integer) As Integer
        Return (ISeccion - 1) * Me.mvarNPorSeccion + JPunto
    End Function

    Private Function GetTriangulo(ByVal index As Integer, ByVal numInt As Integer, ByVal numMom As Integer) As Triangulo
        Dim Indices() As Integer
        ' index counts from 0 in Triangulos; the vertices carry the requested layer's Z as their
        ' third coordinate.
        Indices = Me.Triangulos.Item(index)
        Dim p1, p2, p3 As PointType
        p1 = New PointType(X(Indices(1)), Y(Indices(1)), Z(Indices(1), numInt, numMom))
        p2 = New PointType(X(Indices(2)), Y(Indices(2)), Z(Indices(2), numInt, numMom))
        p3 = New PointType(X(Indices(3)), Y(Indices(3)), Z(Indices(3), numInt, numMom))
        Return Triangulo.LlenaConVertices(p1, p2, p3)
    End Function

    Public Function GetZValueTriangular(ByVal Posicion As PointType, ByVal numIntensity As Integer, ByVal numMoment As Integer) As Double
        ' Cheap rejections come first, ellipse then outline, both giving NaN. The search below
        ' updates mvarUltimoTriangulo, so every call on an instance shares that state.
        Dim etaval As Double = Eta(Posicion.x, Posicion.y)
        If etaval > Me.mvarEtamax Then
            Return Double.NaN
        End If

        If Not PolGen.InsidePol(Posicion) Then
            Return Double.NaN
        End If

        'Busca Triangulo de la malla, para interpolar linealmente dentro de ella
        'Hay dos Triangulos de la malla para cada seccion
        Dim trianTest As Triangulo
        Dim ternVal As Double

        trianTest = Me.GetTriangulo(mvarUltimoTriangulo, numIntensity, numMoment)
        ' Tries i - step, then i + step, for growing steps; ptoWithin stays True while either
        ' index is in range, so the loop ends only once every triangle was tried.
        If Not trianTest.InsideTriangulo(Posicion) Then
            Dim ptoWithin As Boolean, i1, i2, iStep As Integer
            iStep = 1
            ptoWithin = False
            Do
                ptoWithin = False
                i1 = mvarUltimoTriangulo - iStep
                If i1 >= 0 Then
                    ptoWithin = True
                    trianTest = Me.GetTriangulo(i1, numIntensity, numMoment)
                    If trianTest.InsideTriangulo(Posicion) Then
                        ' Caching the hit lets the next nearby query succeed on its first test.
                        mvarUltimoTriangulo = i1
                        ternVal = trianTest.CalculaH(Posicion.x, Posicion.y)
                        Return ternVal
                    End If
                End If

                i2 = mvarUltimoTriangulo + iStep
                If i2 <= Me.Triangulos.Count - 1 Then
                    ptoWithin = True
                    trianTest = Me.GetTriangulo(i2, numIntensity, numMoment)
                    If trianTest.InsideTriangulo(Posicion) Then
                        mvarUltimoTriangulo = i2
                        ternVal = trianTest.CalculaH(Posicion.x, Posicion.y)
                        Return ternVal
                    End If
                End If
                iStep = iStep + 1
            Loop While ptoWithin
            ' Reached only when no triangle holds a point that passed both rejections.
            Beep()
            'No se encuentra un Triangulo dentro del cual caiga este punto, no se deberia salir este caso
            Return Double.NaN
        Else
            ternVal = trianTest.CalculaH(Posicion.x, Posicion.y)
            Return ternVal

        End If
    End Function
#Region "Nx Ny"
    ''' <summary>
    ''' Cell count used for both dimensions of every header built by GeneraCabezas.
    ''' </summary>
    Public Shared Function Nx() As Short
        Return 200
    End Function

#End Region

    ''' <summary>
    ''' Gives the byte length of the scenario at the stream's position using this instance's
    ''' intensity and moment counts. The stream is left just after the header; savePos only measures
    ''' the name and frequency bytes.
    ''' </summary>
    Public Function GetLengthNextScenario(ByRef fs As IO.FileStream) As Long
        Dim reader As New IO.BinaryReader(fs)
        'Save current stream position to go back if indeed this is the 
        'requested scenario
        Dim savePos As Long = fs.Position
        'Read lookup info from stream
        Dim Name As String = reader.ReadString
        Dim dFrequency As Double = reader.ReadDouble
        Dim savePosAfterLookUp As Long = fs.Position
        Dim lengthLookUp As Long = savePosAfterLookUp - savePos

        'Read Header to update buffer 1
        Dim header As New GridHeader
        header.ReadGridHeader(reader, True)

        ' 8 bytes per Double, times Nx points, times two coordinates plus one value per layer: 100
        ' points, 3 intensities and 2 moments give 8 * 100 * 8 = 6400.
        Dim lPayLoad As Long = 8 * header.Nx * (2 + NumIntensities * NumMoments)
        Return lengthLookUp + GridHeader.LongitudEnBytes + lPayLoad
    End Function


End Class
