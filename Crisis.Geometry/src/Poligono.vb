' Keeps a polygon as an array of PointType vertices numbered from 1, with slot 0 allocated but
' skipped by the geometric loops. It computes area, centroid, winding order, bounds and
' point-in-polygon tests on that array, and triangulates by projecting onto the XY, XZ or YZ plane
' before ear clipping. Polygons are loaded either from a binary file with a pointer table or from
' BNA text. LeeVariosPoligonos2D reads the polygon count and closes the file, then reopens it once
' per polygon through LeeUnPoligono2D. BoundingBox is a separate axis-aligned xy box used for
' overlap tests, merging and fitting a view to a window's aspect ratio.
Imports System.IO


''' <summary>
''' The sign is what PonSentido relies on: it multiplies this value by the signed area, which is
''' positive for counterclockwise order, and reverses the vertices when the product is positive.
''' </summary>
<CLSCompliant(True)> Public Enum TipoSentido As Integer
    CounterClockWise = -1
    ClockWise = 1
End Enum

''' <summary>
''' Vertex k lives at mvarVertice(k) for k = 1..Nver, and Nver is simply the array's upper bound, so
''' resizing the array is what adds or removes vertices.
''' </summary>
<Serializable(), CLSCompliant(True)> Public Class Poligono

    Private mvarNombrePol As String
    Private mvarAtributo As Integer
    Private mvarVertice() As PointType

    ''' <summary>
    ''' Allocates NumVertices + 1 default points so that vertices 1..NumVertices exist; New(0) gives
    ''' an empty polygon with Nver = 0.
    ''' </summary>
    Sub New(NumVertices As Integer)
        mvarNombrePol = ""
        mvarAtributo = 0
        ReDim mvarVertice(NumVertices)
        For i As Integer = 0 To NumVertices
            mvarVertice(i) = New PointType
        Next i
    End Sub
    Sub New(originalPol As Poligono)
        IgualaCon(originalPol)
    End Sub
    Public Sub Clear()
        mvarNombrePol = ""
        mvarAtributo = 0
        ' Leaves a single slot 0 holding Nothing, so Nver becomes 0 and every vertex loop runs
        ' zero times.
        ReDim mvarVertice(0)
    End Sub
    Default Public ReadOnly Property Vertice(ByVal index As Integer) As PointType
        Get
            ' Index 0 is rejected along with out-of-range values, so callers get Nothing rather
            ' than an exception for any index outside 1..Nver.
            If index > 0 And index <= Me.Nver Then
                Return mvarVertice(index)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ReadOnly Property Nver() As Integer
        Get
            If (mvarVertice Is Nothing) Then
                Return 0
            Else
                ' The upper bound doubles as the vertex count because slot 0 is never a vertex.
                Return UBound(mvarVertice)
            End If
        End Get
    End Property
    ReadOnly Property NombrePol() As String
        Get
            Return mvarNombrePol
        End Get
    End Property
    ReadOnly Property Atributo() As Integer
        Get
            Return mvarAtributo
        End Get
    End Property
    ''' <summary>
    ''' Uses the polygon centroid formula Cx = sum((xi + xj)(xi*yj - xj*yi)) / (6A). For the unit
    ''' square (0,0),(1,0),(1,1),(0,1), CX = CY = 3 and Area2 = 1, giving (0.5, 0.5).
    ''' </summary>
    ReadOnly Property Centroide() As PointType
        Get
            Dim i As Integer, j As Integer
            Dim MaxVer As Integer
            Dim DisTmp, DiC, DiP, DP, DC As Double, Area2, CX, CY As Double
            Dim Sitio As PointType

            Area2 = 0.0 : CX = 0.0 : CY = 0.0

            MaxVer = Me.Nver

            Sitio = New PointType

            Dim rCurrentX() As Double
            ReDim rCurrentX(MaxVer)
            Dim rCurrentY() As Double
            ReDim rCurrentY(MaxVer)

            ' Set up point arrays.
            For i = 1 To MaxVer
                ' Coordinates are shifted so vertex 1 is the origin, which keeps the products
                ' small for large map coordinates; the shift is added back when the result is
                ' built.
                rCurrentX(i) = mvarVertice(i).x - mvarVertice(1).x
                rCurrentY(i) = mvarVertice(i).y - mvarVertice(1).y
            Next i

            For i = 1 To MaxVer
                j = i + 1
                If j > MaxVer Then j = 1

                DiP = rCurrentX(i)
                DiC = rCurrentY(i)
                DP = rCurrentX(j)
                DC = rCurrentY(j)
                DisTmp = DiP * DC - DP * DiC

                ' Summing (y_j - y_i)(x_j + x_i)/2 over all edges equals the shoelace signed area,
                ' which is positive when the vertices run counterclockwise.
                Area2 = Area2 + (DC - DiC) * (DP + DiP) / 2
                CX = CX + (DiP + DP) * DisTmp
                CY = CY + (DiC + DC) * DisTmp
            Next i

            ' A clockwise or zero-area polygon yields Nothing, so callers may need
            ' PonSentido(CounterClockWise) first.
            If Area2 > 0.0 Then
                Sitio.x = CX / Area2 / 6.0 + mvarVertice(1).x
                Sitio.y = CY / Area2 / 6.0 + mvarVertice(1).y
                Sitio.z = 0
                Return Sitio
            Else
                Return Nothing
            End If
        End Get
    End Property
    Function AreaXYOfBounds() As Double
        Dim Pmin As New PointType(), Pmax As New PointType
        ' The flag resets the points to the ±1E20 sentinels, so only this polygon's vertices set
        ' the box.
        Me.GetBounds(Pmax, Pmin, True)
        Return Math.Abs((Pmax.x - Pmin.x) * (Pmax.y - Pmin.y))
    End Function
    ''' <summary>
    ''' A copy that owns its vertices: later changes to the original do not reach it.
    ''' </summary>
    Sub IgualaCon(ByVal originalPol As Poligono)
        mvarNombrePol = originalPol.mvarNombrePol
        mvarAtributo = originalPol.mvarAtributo
        ' The copy has the same upper bound, including slot 0, so Nver matches the original.
        ReDim mvarVertice(originalPol.Nver)
        For i As Integer = 0 To originalPol.Nver
            ' Empty slots in the source become default points, so the copy never holds Nothing in
            ' any slot.
            If originalPol.mvarVertice(i) Is Nothing Then
                mvarVertice(i) = New PointType
            Else
                mvarVertice(i) = New PointType(originalPol.mvarVertice(i))
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Area enclosed in the xy plane, whatever the order of the vertices. With the flag set, the
    ''' vertices are read as degrees and converted to kilometres about vertex 1, giving km2.
    ''' </summary>
    Function Area(Optional ByVal CoordenadasEnGrados As Boolean = False) As Double
        Dim suma As Double = 0
        Dim Pi, Pj As PointType
        For i As Integer = 1 To Me.Nver
            Pi = mvarVertice(i)
            ' The last vertex pairs with vertex 1 to close the ring.
            Pj = mvarVertice(If(i = Me.Nver, 1, i + 1))
            If CoordenadasEnGrados Then
                Pi = Pi.KiloNormaliza(mvarVertice(1))
                Pj = Pj.KiloNormaliza(mvarVertice(1))
            End If
            ' Each term is the cross product of consecutive vertices, so the sum is the signed
            ' shoelace area.
            suma += (Pi.x * Pj.y - Pj.x * Pi.y) / 2
        Next i
        ' The absolute value removes the dependence on winding order.
        Return Math.Abs(suma)
    End Function
    Sub Nombra(ByVal Name As String)
        mvarNombrePol = Name
    End Sub
    ''' <summary>
    ''' Stores at a fixed slot rather than appending: an index inside 1..Nver replaces that vertex,
    ''' and a larger index grows the array, leaving any slots in between as Nothing.
    ''' </summary>
    Sub AddVertice(ByVal index As Integer, ByVal P As PointType)
        Dim n As Integer = Me.Nver
        If index > n Then
            ReDim Preserve mvarVertice(index)
        End If
        mvarVertice(index) = New PointType(P)
    End Sub
    Sub RemoveVertice(ByVal Index As Integer)
        Dim k As Integer
        For k = Index To Me.Nver - 1
            ' Values are shifted down by copying into the existing point objects, and the last
            ' slot is then dropped.
            mvarVertice(k).IgualaCon(mvarVertice(k + 1))
        Next k
        ReDim Preserve mvarVertice(Me.Nver - 1)
    End Sub
    Sub InsertVertice(ByVal index As Integer, ByVal newPoint As PointType)
        Dim k As Integer

        'anada el nuevo vertice
        Dim N As Integer = Nver()
        ' The array grows by one slot first so that the shift below has room.
        ReDim Preserve mvarVertice(N + 1)
        'corrimos los demas
        mvarVertice(N + 1) = New PointType
        ' Runs from the top down so that each vertex is copied before its slot is overwritten; for
        ' example, with N = 4 and index 2, slots 4, 3 and 2 move to 5, 4 and 3.
        For k = N To index Step -1
            mvarVertice(k + 1).IgualaCon(mvarVertice(k))
        Next k
        'insertamos el nuevo vertice
        mvarVertice(index) = New PointType(newPoint)
    End Sub
    Sub PonAtributo(ByVal K As Integer)
        mvarAtributo = K
    End Sub
    ''' <summary>
    ''' Ray-casting test: it counts how many edges cross the horizontal ray that runs from Sitio
    ''' toward +x, and an odd count means Sitio is inside.
    ''' </summary>
    Function InsidePol(ByVal Sitio As PointType) As Boolean
        Dim i As Integer, j As Integer
        Dim MaxVer As Integer
        Dim g As Integer
        Dim u As Double
        Dim count As Integer

        MaxVer = Me.Nver
        ' Fewer than three vertices enclose nothing.
        If (MaxVer < 3) Then Return False


        ' no es un poligono por ende, no puede contener el sitio
        ' esto no deberia ocurrir

        Dim rCurrentX() As Double
        ReDim rCurrentX(MaxVer - 1)
        Dim rCurrentY() As Double
        ReDim rCurrentY(MaxVer - 1)
        count = 0

        ' Set up point arrays.
        For i = 0 To MaxVer - 1
            j = i + 1
            ' Working array slot i holds vertex i + 1 relative to Sitio, so the ray becomes the
            ' positive x axis.
            rCurrentX(i) = mvarVertice(j).x - Sitio.x
            rCurrentY(i) = mvarVertice(j).y - Sitio.y
        Next i

        For i = 0 To MaxVer - 1
            ' g is the previous vertex, wrapping from slot 0 to slot MaxVer - 1, so every edge is
            ' visited exactly once.
            g = (i + MaxVer - 1) Mod (MaxVer)
            ' The half-open rule (> 0 on one end, <= 0 on the other) counts a vertex lying exactly
            ' on the ray only once.
            If (rCurrentY(i) > 0 And rCurrentY(g) <= 0) Or _
               (rCurrentY(g) > 0 And rCurrentY(i) <= 0) Then
                ' u is the x coordinate where edge g to i meets y = 0. For the unit square with
                ' Sitio at (0.5, 0.5), the right edge gives u = 0.5 and is counted, and the left
                ' edge gives u = -0.5 and is not, so the count is 1 and the point is inside.
                u = (rCurrentX(i) * rCurrentY(g) - rCurrentX(g) * rCurrentY(i)) _
                    / (rCurrentY(g) - rCurrentY(i))
                ' Only crossings strictly to the right count, so u = 0 (Sitio on the edge) adds
                ' nothing.
                If (u > 0) Then count = count + 1
            End If
        Next i

        If (count Mod 2 = 1) Then
            Return (True)
        Else
            Return (False)
        End If

    End Function
    ''' <summary>
    ''' Scans polygons 1..UBound in order and reports the first one containing Sitio, so overlapping
    ''' polygons resolve to the lowest index.
    ''' </summary>
    Shared Function InsideArrayOfPolygons(ByVal Sitio As PointType, _
            ByVal Polis() As Poligono, _
            Optional ByVal DevuelveAtributo As Boolean = False) As Integer

        Dim j As Integer
        Dim PobLim As Integer

        PobLim = UBound(Polis)
        ' -1 means the array has no polygons; 0 below means no polygon contains the point.
        If PobLim <= 0 Then Return -1 ' no hay caso
        For j = 1 To PobLim
            If Polis(j).InsidePol(Sitio) Then
                ' With the flag set, the polygon's attribute is returned instead of its index.
                Return CInt(IIf(DevuelveAtributo, Polis(j).Atributo, j))
            End If
        Next j

        Return 0

    End Function
    Function InsideArchivoPoligonos(ByVal Archivo As String, _
            ByVal Sitio As PointType, _
            Optional ByVal DevuelveAtributo As Boolean = False) As Integer
        Dim Polis() As Poligono
        ' The whole file is read on every call.
        Polis = LeeVariosPoligonos2D(Archivo)
        Return InsideArrayOfPolygons(Sitio, Polis, DevuelveAtributo)
    End Function
    ''' <summary>
    ''' Replaces this polygon with polygon Kpol (1-based) from the binary file and returns its
    ''' vertex count, or 0 when Kpol is outside 1..NPol.
    ''' </summary>
    Function LeeUnPoligono2D(ByVal Archivo As String, ByVal Kpol As Integer) As Integer
        'Formato:
        '
        'Número de Poligonos
        'Apuntadores a cada poligono
        'Cada poligono guarda numvertices (int), el nombre en 20 bytes (char), atributo (int) y minx, maxx, miny, maxy (4 floats)
        'luego los vértices repitiendo (x,y) para cada uno
        Dim fs As FileStream
        Dim bw As BinaryReader
        Dim NPol As Integer
        Dim MaxVer As Integer
        Dim ApuntadoresDePolis() As Integer
        Dim Nom As Char()
        Dim i As Integer
        Dim minx, maxx, miny, maxy As Single
        Dim xtmp, ytmp As Single

        ' FileShare.None opens the file exclusively, so any other open of it while this stream is
        ' alive fails.
        fs = New FileStream(Archivo, FileMode.Open, FileAccess.Read, FileShare.None)
        bw = New BinaryReader(fs)

        Try
            'Lee encabezados
            NPol = bw.ReadInt32()

            ReDim ApuntadoresDePolis(0 To NPol)

            'Neceamos saber si el polígono es válido
            If (Kpol <= 0 Or Kpol > NPol) Then
                fs.Close()
                fs.Dispose()
                bw.Close()
                Return 0
            End If

            Me.Clear()

            'lee apuntadores
            For i = 1 To NPol
                ApuntadoresDePolis(i) = bw.ReadInt32()
            Next i

            'Apúntale el polígono requerido a leer del archivo
            fs.Position = ApuntadoresDePolis(Kpol) - 1
            ' The position set just above treats each pointer as a 1-based byte offset; the record
            ' there starts with its vertex count.
            MaxVer = bw.ReadInt32()

            'Lee información del polígono
            mvarNombrePol = ""
            ' The name keeps all 20 characters, including any padding, because nothing is trimmed.
            Nom = bw.ReadChars(20)
            For i = 0 To 19
                mvarNombrePol = mvarNombrePol & Nom(i)
            Next i
            mvarAtributo = bw.ReadInt32()
            minx = bw.ReadSingle()
            maxx = bw.ReadSingle()
            miny = bw.ReadSingle()
            maxy = bw.ReadSingle()

            ' Slot 0 is left as Nothing here, matching the 1-based layout.
            ReDim mvarVertice(MaxVer)

            'Leemos los vértices
            For i = 1 To MaxVer
                xtmp = bw.ReadSingle()
                ytmp = bw.ReadSingle()
                ' The file stores only x and y, so z is always 0.
                mvarVertice(i) = New PointType(xtmp, ytmp, 0)
            Next i
        Finally
            fs.Close()
            bw.Close()
            fs.Dispose()
        End Try

        Return (MaxVer)

    End Function
    ''' <summary>
    ''' Returns an array whose slot 0 is Nothing and whose slots 1..NPol each hold one polygon from
    ''' the file.
    ''' </summary>
    Shared Function LeeVariosPoligonos2D(ByVal Archivo As String) As Poligono()
        Dim Pol() As Poligono

        Dim fs As FileStream
        Dim bw As BinaryReader
        Dim NPol As Integer
        Dim i As Integer

        fs = New FileStream(Archivo, FileMode.Open, FileAccess.Read, FileShare.None)
        bw = New BinaryReader(fs)

        Try
            'Lee encabezados
            NPol = bw.ReadInt32()
        Finally
            ' The header stream must be closed before the loop, because each LeeUnPoligono2D call
            ' reopens the file with FileShare.None.
            fs.Close()
            bw.Close()
        End Try

        ReDim Pol(0 To NPol)

        For i = 1 To NPol
            ' New(0) gives an empty polygon, which LeeUnPoligono2D then fills.
            Pol(i) = New Poligono(0)
            Pol(i).LeeUnPoligono2D(Archivo, i)
        Next i

        Return Pol
    End Function
    ''' <summary>
    ''' BNA records are read until end of file, each as a name, an attribute and a vertex count,
    ''' followed by that many x,y pairs. The polygons are stored in Polis(1..count), and the count
    ''' is returned.
    ''' </summary>
    Private Function LeeBNA(ByVal Archivo As String, ByRef Polis() As Poligono) As Integer
        Dim MaxPol As Integer
        Dim kbna As Integer ' Puntero al archivo en cuestion
        Dim Vertices As Integer
        Dim ap As String = "", an As String = "" ' Textos atributos en BNA
        Dim xp As Single, xmin As Single, ymin As Single, xmax As Single, ymax As Single, yp As Single
        Dim i As Integer

        ' FreeFile gives an unused file number for the legacy VB file functions used below.
        kbna = FreeFile()
        MaxPol = 0

        ReDim Polis(0)

        FileOpen(kbna, Archivo, OpenMode.Input)
        Try
            While Not (EOF(kbna))
                MaxPol += 1
                Input(kbna, an) : Input(kbna, ap) : Input(kbna, Vertices)
                ReDim Preserve Polis(MaxPol)
                Polis(MaxPol) = New Poligono(0)
                ' Vertices are sized directly, leaving slot 0 as Nothing like the other readers.
                ReDim Polis(MaxPol).mvarVertice(Vertices)
                Polis(MaxPol).mvarNombrePol = an
                ' CInt throws if the attribute text is not numeric, and the Finally block still
                ' closes the file.
                Polis(MaxPol).PonAtributo(CInt(ap))
                xmin = 1.0E+20 : ymin = 1.0E+20
                xmax = -1.0E+20 : ymax = -1.0E+20
                For i = 1 To Vertices
                    Input(kbna, xp) : Input(kbna, yp)
                    Polis(MaxPol).mvarVertice(i) = _
                         New PointType(xp, yp, 0)
                Next i
            End While
        Finally
            FileClose(kbna)
        End Try
        Return (MaxPol)

    End Function
    ''' <summary>
    ''' Ensures the requested winding order by reversing the vertex order when needed, and leaves
    ''' zero-area polygons as they are.
    ''' </summary>
    Sub PonSentido(ByVal Sentido As TipoSentido)
        Dim i As Integer, j As Integer, k As Integer

        Dim Nver As Integer
        Dim suma As Double
        Dim TempPol As Poligono
        Dim del As Double

        Nver = Me.Nver

        suma = 0
        del = 0

        For i = 1 To Nver
            j = i + 1
            If j > Nver Then j = 1
            ' This is the same trapezoid signed area as in Centroide: positive for
            ' counterclockwise order.
            del = (mvarVertice(j).y - mvarVertice(i).y) _
                * (mvarVertice(j).x + mvarVertice(i).x) / 2
            suma += del
        Next i

        ' Asking for ClockWise (1) with a counterclockwise ring (suma > 0), or for
        ' CounterClockWise (-1) with a clockwise ring (suma < 0), gives a positive product and
        ' triggers the reversal.
        If (suma * Sentido > 0) Then
            ' A separate copy is needed because values are copied into the existing points;
            ' reading from Me would reuse vertices that were already overwritten.
            TempPol = New Poligono(Nver)
            TempPol.IgualaCon(Me)
            For i = 1 To Nver
                k = Nver - i + 1
                mvarVertice(i).IgualaCon(TempPol.mvarVertice(k))
            Next i
        End If

    End Sub
    Function ValidateForCrisis() As String
        ' An empty string means the polygon passed.
        If Me.Nver < 3 Then Return "Polygon has less than 3 vertex"
        Return ""
    End Function
    ''' <summary>
    ''' Removes a vertex equal to the one right after it, so only neighbours are compared; vertex
    ''' Nver is never compared with vertex 1.
    ''' </summary>
    Sub QuitaDuplicados()
        Dim i As Integer
        If Me.Nver <= 1 Then Exit Sub
        i = 1
        Do
            ' After a removal, i stays put so that runs of three or more equal points collapse to
            ' one.
            If mvarVertice(i) = mvarVertice(i + 1) Then
                Me.RemoveVertice(i)
            Else
                i += 1
            End If
        Loop While i <= Me.Nver - 1
    End Sub
    ''' <summary>
    ''' Without the flag, the bounds already in Pmax and Pmin are extended, which lets several
    ''' polygons be merged into one box.
    ''' </summary>
    Sub GetBounds(ByRef Pmax As PointType, ByRef Pmin As PointType, Optional ByVal LimpiaPrimero As Boolean = False)
        Dim k As Integer
        Dim Ne As Integer
        Ne = Me.Nver
        If LimpiaPrimero Then
            Pmax.IgualaCon(New PointType(-1.0E+20, -1.0E+20, -1.0E+20))
            Pmin.IgualaCon(New PointType(1.0E+20, 1.0E+20, 1.0E+20))
        End If
        ' An empty polygon leaves the points as they came in, which are the sentinels when the
        ' flag is set.
        If Ne <= 0 Then Exit Sub
        For k = 1 To Ne
            Pmax.x = Math.Max(Pmax.x, mvarVertice(k).x)
            Pmax.y = Math.Max(Pmax.y, mvarVertice(k).y)
            Pmax.z = Math.Max(Pmax.z, mvarVertice(k).z)
            Pmin.x = Math.Min(Pmin.x, mvarVertice(k).x)
            Pmin.y = Math.Min(Pmin.y, mvarVertice(k).y)
            Pmin.z = Math.Min(Pmin.z, mvarVertice(k).z)
        Next k
    End Sub
    ''' <summary>
    ''' Reorders Polis(1..n) by ascending attribute, in place.
    ''' </summary>
    Shared Sub OrdenaPorAtributo(ByRef Polis() As Poligono)
        If (Polis Is Nothing) Then Exit Sub ' no hay nada
        Dim PobLim As Integer
        Dim Att() As Integer
        Dim j As Integer
        PobLim = UBound(Polis)
        If PobLim <= 1 Then Exit Sub
        ReDim Att(PobLim)
        For j = 1 To PobLim
            Att(j) = Polis(j).Atributo
        Next j
        ' ordena el arreglo.
        Att(0) = -100000
        ' Array.Sort moves Polis together with the Att keys; polygons with equal attributes may
        ' change their relative order.
        Array.Sort(Att, Polis)
    End Sub
    ''' <summary>
    ''' Rebuilds 3-D triangles from the projected table, with each ixy3 column holding three vertex
    ''' numbers of one triangle.
    ''' </summary>
    Private Function AcomodaTriangulos(ByVal Plan As Short, ByVal xy(,) As Double, ByVal ixy3(,) As Short) As Triangulo()
        Dim ifac As Integer
        Dim P1, P2, P3 As PointType
        Dim Tria() As Triangulo
        Dim NumTria As Integer

        ' A simple polygon with n vertices splits into n - 2 triangles.
        NumTria = Me.Nver - 2
        ReDim Tria(NumTria)
        P1 = New PointType
        P2 = New PointType
        P3 = New PointType
        For ifac = 1 To NumTria

            'xyz se pasaron a xy entonces para recuperar
            'las coordenadas originales hay que rotarlos de nuevo
            Select Case Plan
                Case 1
                    P1.x = xy(1, ixy3(1, ifac)) : P1.y = xy(2, ixy3(1, ifac)) : P1.z = xy(3, ixy3(1, ifac))
                    P2.x = xy(1, ixy3(2, ifac)) : P2.y = xy(2, ixy3(2, ifac)) : P2.z = xy(3, ixy3(2, ifac))
                    P3.x = xy(1, ixy3(3, ifac)) : P3.y = xy(2, ixy3(3, ifac)) : P3.z = xy(3, ixy3(3, ifac))
                Case 2
                    ' XZ plane: rows 1, 2 and 3 hold x, z and y, so they are mapped back to x, z
                    ' and y.
                    P1.x = xy(1, ixy3(1, ifac)) : P1.z = xy(2, ixy3(1, ifac)) : P1.y = xy(3, ixy3(1, ifac))
                    P2.x = xy(1, ixy3(2, ifac)) : P2.z = xy(2, ixy3(2, ifac)) : P2.y = xy(3, ixy3(2, ifac))
                    P3.x = xy(1, ixy3(3, ifac)) : P3.z = xy(2, ixy3(3, ifac)) : P3.y = xy(3, ixy3(3, ifac))
                Case 3
                    ' YZ plane: rows 1, 2 and 3 hold y, z and x.
                    P1.y = xy(1, ixy3(1, ifac)) : P1.z = xy(2, ixy3(1, ifac)) : P1.x = xy(3, ixy3(1, ifac))
                    P2.y = xy(1, ixy3(2, ifac)) : P2.z = xy(2, ixy3(2, ifac)) : P2.x = xy(3, ixy3(2, ifac))
                    P3.y = xy(1, ixy3(3, ifac)) : P3.z = xy(2, ixy3(3, ifac)) : P3.x = xy(3, ixy3(3, ifac))
            End Select
            Tria(ifac) = Triangulo.LlenaConVertices(P1, P2, P3)
        Next ifac

        Return (Tria)

    End Function
    ''' <summary>
    ''' Plan 1, 2, 3 project onto XY, XZ and YZ: rows 1 and 2 of xy are the plane's axes and row 3
    ''' the dropped one. Deldivide clips counterclockwise ears, so a clockwise projection is passed
    ''' in reverse order. Returns Nothing, with the reason in mesg, when an ear cannot be found.
    ''' </summary>
    Function TriangulateInPlane(ByVal Plan As Short, ByRef mesg As String) As Triangulo()
        ' CShort throws OverflowException when there are more than 32767 vertices.
        Dim N As Short = CShort(Me.Nver)
        Dim xy(3, N) As Double
        Dim Ixy(N) As Short
        Dim ixy3(3, N - 2) As Short
        Dim m As Integer
        Dim suma As Double = 0

        For k As Integer = 1 To N
            Dim P As PointType = mvarVertice(k)
            Select Case Plan
                Case 1 : xy(1, k) = P.x : xy(2, k) = P.y : xy(3, k) = P.z
                Case 2 : xy(1, k) = P.x : xy(2, k) = P.z : xy(3, k) = P.y
                Case 3 : xy(1, k) = P.y : xy(2, k) = P.z : xy(3, k) = P.x
            End Select
        Next k
        ' suma is twice the signed area of the projection, so its sign gives the winding order in
        ' that plane.
        For k As Integer = 1 To N
            Dim j As Integer = If(k = N, 1, k + 1)
            suma += xy(1, k) * xy(2, j) - xy(1, j) * xy(2, k)
        Next k
        ' A polygon seen edge-on in this plane, such as one lying in the plane x = const when Plan
        ' = 1, has zero projected area and is rejected.
        If suma = 0 Then
            mesg = "the polygon has no area in this plane"
            Return Nothing
        End If
        For k As Integer = 1 To N
            ' With suma < 0 the order is N..1, so Deldivide always receives a counterclockwise
            ' ring.
            Ixy(k) = CShort(If(suma > 0, k, N - k + 1))
        Next k

        Call Deldivide(N, Ixy, xy, m, ixy3)

        For ifac As Integer = 1 To N - 2
            ' ixy3 starts zero-filled, so a zero vertex number marks a triangle that Deldivide
            ' never produced.
            If ixy3(1, ifac) = 0 Or ixy3(2, ifac) = 0 Or ixy3(3, ifac) = 0 Then
                mesg = "no triangle could be cut at step " & ifac
                Return Nothing
            End If
        Next ifac
        mesg = ""
        Return AcomodaTriangulos(Plan, xy, ixy3)
    End Function
    ''' <summary>
    ''' Tries the XY, XZ and YZ planes in that order and returns the first full triangulation.
    ''' errMsg must already exist: on failure it ends up holding one line per failed plane, and on
    ''' success it is empty.
    ''' </summary>
    Function Triangulate(ByRef errMsg As ArrayList) As Triangulo()
        Dim Vertices As Short
        Dim mesg As String
        Dim Triangulos() As Triangulo

        errMsg.Clear()
        Vertices = CShort(Me.Nver)
        If (Vertices < 3) Then
            errMsg.Add("Polygon has too few vertex")
            Return Nothing
        End If

        mesg = ""
        ' The XY plane is tried first, so for a 3-D polygon the triangles come from the first
        ' plane in which the clipping succeeds.
        Triangulos = TriangulateInPlane(1, mesg)
        If Not IsNothing(Triangulos) Then
            ' Messages from earlier failed planes are dropped on success.
            errMsg.Clear()
            'triangulacion exitosa
            Return Triangulos
        Else
            errMsg.Add("In plane XY: " & mesg)
        End If

        Triangulos = TriangulateInPlane(2, mesg)
        If Not IsNothing(Triangulos) Then
            errMsg.Clear()
            'triangulacion exitosa
            Return Triangulos
        Else
            errMsg.Add("In plane XZ: " & mesg)
        End If

        Triangulos = TriangulateInPlane(3, mesg)
        If Not IsNothing(Triangulos) Then
            errMsg.Clear()
            'triangulacion exitosa
            Return Triangulos
        Else
            errMsg.Add("In plane YZ: " & mesg)
        End If

        'Hasta aqui la he intentado todo, no lo logro
        Return Nothing
    End Function

End Class


''' <summary>
''' Axis-aligned box in x and y; Null() builds an inverted box, so Xmin may exceed Xmax.
''' </summary>
<Serializable(), CLSCompliant(True)> Public Class BoundingBox

    Public Xmin, Ymin, Xmax, Ymax As Double
    ''' <summary>
    ''' Fields are compared exactly as doubles, and passing Nothing for either box throws
    ''' NullReferenceException.
    ''' </summary>
    Overloads Shared Operator =(ByVal g1 As BoundingBox, _
            ByVal g2 As BoundingBox) As Boolean
        If g1.Xmin <> g2.Xmin Then Return False
        If g1.Xmax <> g2.Xmax Then Return False
        If g1.Ymin <> g2.Ymin Then Return False
        If g1.Ymax <> g2.Ymax Then Return False

        Return True
    End Operator
    Overloads Shared Operator <>(ByVal g1 As BoundingBox, _
            ByVal g2 As BoundingBox) As Boolean

        If g1.Xmin <> g2.Xmin Then Return True
        If g1.Xmax <> g2.Xmax Then Return True
        If g1.Ymin <> g2.Ymin Then Return True
        If g1.Ymax <> g2.Ymax Then Return True

        Return False
    End Operator
    Public Sub Iguala(ByVal newbox As BoundingBox)
        Me.Xmin = newbox.Xmin
        Me.Ymin = newbox.Ymin
        Me.Xmax = newbox.Xmax
        Me.Ymax = newbox.Ymax
    End Sub
    Public Sub New()
        Me.Clear()
    End Sub
    ''' <summary>
    ''' The argument order is Xlo, Xhi, Ylo, Yhi, which differs from the field order used by Lee and
    ''' Escribe.
    ''' </summary>
    Public Sub New(ByVal Xlo As Double, ByVal Xhi As Double, ByVal Ylo As Double, ByVal Yhi As Double)
        Me.Xmin = Xlo
        Me.Xmax = Xhi
        Me.Ymin = Ylo
        Me.Ymax = Yhi
    End Sub
    Sub Clear()
        Me.Xmin = 0
        Me.Ymin = 0
        Me.Xmax = 0
        Me.Ymax = 0
    End Sub
    ''' <summary>
    ''' Reads four doubles in the order Xmin, Ymin, Xmax, Ymax from the stream's current position;
    ''' the reader is not closed, so the stream stays open for the caller.
    ''' </summary>
    Sub Lee(ByVal fs As FileStream)
        Dim bw As BinaryReader
        bw = New BinaryReader(fs)
        Xmin = bw.ReadDouble()
        Ymin = bw.ReadDouble()
        Xmax = bw.ReadDouble()
        Ymax = bw.ReadDouble()
    End Sub
    ''' <summary>
    ''' Writes in the same order that Lee reads.
    ''' </summary>
    Sub Escribe(ByVal fs As FileStream)
        Dim bw As BinaryWriter
        bw = New BinaryWriter(fs)
        bw.Write(Xmin)
        bw.Write(Ymin)
        bw.Write(Xmax)
        bw.Write(Ymax)
    End Sub
    ''' <summary>
    ''' When the boxes do not overlap, the result is inverted (min &gt; max) rather than empty.
    ''' </summary>
    Sub IntersectWith(ByVal b As BoundingBox)
        Dim a As New BoundingBox(Xmin, Xmax, Ymin, Ymax)
        Me.Xmin = Math.Max(a.Xmin, b.Xmin)
        Me.Ymin = Math.Max(a.Ymin, b.Ymin)
        Me.Xmax = Math.Min(a.Xmax, b.Xmax)
        Me.Ymax = Math.Min(a.Ymax, b.Ymax)
    End Sub
    Function Intersects(ByVal B As BoundingBox) As Boolean
        Dim d As Double, d2 As Double

        d = Math.Max(Xmin, B.Xmin)
        d2 = Math.Min(Xmax, B.Xmax)

        ' Boxes that only touch along an edge give zero overlap and count as not intersecting.
        If d2 - d <= 0 Then
            Intersects = False
            Exit Function
        End If

        d = Math.Max(Ymin, B.Ymin)
        d2 = Math.Min(Ymax, B.Ymax)
        If d2 - d <= 0 Then
            Intersects = False
            Exit Function
        End If

        Intersects = True
    End Function
    Sub JoinWith(ByVal newBox As BoundingBox)
        Me.Xmin = Math.Min(Me.Xmin, newBox.Xmin)
        Me.Ymin = Math.Min(Me.Ymin, newBox.Ymin)
        Me.Xmax = Math.Max(Me.Xmax, newBox.Xmax)
        Me.Ymax = Math.Max(Me.Ymax, newBox.Ymax)
    End Sub
    ''' <summary>
    ''' Longitude -180..180 by latitude -90..90, in degrees.
    ''' </summary>
    Shared Function World() As BoundingBox
        Return New BoundingBox(-180, 180, -90, 90)
    End Function
    ''' <summary>
    ''' The box is inverted with ±1E20, so the first JoinWith with a real box yields exactly that
    ''' box.
    ''' </summary>
    Shared Function Null() As BoundingBox
        Const val As Double = 1.0E+20
        Return New BoundingBox(val, -val, val, -val)
    End Function
    Function InsideX(ByVal X As Double) As Boolean
        'Cambio de la funcion anterior que daba falsos positivos
        'para X=Xmax, Xmin
        If (X - Me.Xmin) * (X - Me.Xmax) > 0 Then Return False
        ' The product is <= 0 exactly when X lies between the bounds, ends included, whichever
        ' bound is larger.
        Return True
    End Function
    Function InsideY(ByVal Y As Double) As Boolean
        'Cambio de la funcion anterior que daba falsos positivos
        'para Y=Ymax, Ymin
        If (Y - Me.Ymin) * (Y - Me.Ymax) > 0 Then Return False
        Return True

    End Function
    Function Inside(ByVal Coordinates As PointType) As Boolean
        If Not Me.InsideX(Coordinates.x) Then Return False
        If Not Me.InsideY(Coordinates.y) Then Return False
        Return (True)
    End Function
    ''' <summary>
    ''' Pads the box by 5 percent, then widens the shorter side so that its width/height matches the
    ''' window. For box 0..100 by 0..50 and a 400 by 100 window, the padded box -2.5..102.5 by
    ''' -1.25..51.25 becomes -55..155 in x.
    ''' </summary>
    Function AjustaZoom(ByVal width As Integer, _
            ByVal height As Integer) As BoundingBox

        Dim Xa As Double, Ya As Double
        Dim Dx As Double, Dy As Double, Xc As Double, Yc As Double
        Dim Xn1 As Double, Xn2 As Double, Yn1 As Double, Yn2 As Double
        Dim Da As Double, Rz As Double

        Xc = (Me.Xmax + Me.Xmin) / 2
        Yc = (Me.Ymax + Me.Ymin) / 2
        Dx = (1 + 0.05) * Math.Abs(Me.Xmax - Me.Xmin)
        Dy = (1 + 0.05) * Math.Abs(Me.Ymax - Me.Ymin)

        Xn2 = Xc + Dx / 2 : Yn2 = Yc + Dy / 2
        Xn1 = Xc - Dx / 2 : Yn1 = Yc - Dy / 2

        ' In a single-line If, both assignments after Then run only when the extent is zero, which
        ' turns a zero width into a span of 2 units.
        If (Xn1 = Xn2) Then Xn2 = Xn1 + 1 : Xn1 = Xn1 - 1
        If (Yn1 = Yn2) Then Yn2 = Yn1 + 1 : Yn1 = Yn1 - 1

        ' Xa is the window's aspect ratio and Ya is its inverse.
        Xa = width / height : Ya = 1 / Xa
        Dy = Math.Abs(Yn2 - Yn1) : Dx = Math.Abs(Xn2 - Xn1)

        ' The box is narrower than the window, so x grows to Xa * Dy, split evenly on both sides;
        ' otherwise y grows to Ya * Dx.
        If Dx / Dy < Xa Then
            Da = Xa * Dy : Rz = Math.Abs(Da - Dx) : Xn1 = Xn1 - Rz / 2 : Xn2 = Xn2 + Rz / 2
        Else
            Da = Ya * Dx : Rz = Math.Abs(Da - Dy) : Yn1 = Yn1 - Rz / 2 : Yn2 = Yn2 + Rz / 2
        End If

        Return New BoundingBox(Xn1, Xn2, Yn1, Yn2)

    End Function
    ''' <summary>
    ''' Negative for an inverted box such as Null().
    ''' </summary>
    ReadOnly Property Ancho() As Double
        Get
            Return Xmax - Xmin
        End Get
    End Property
    ReadOnly Property Alto() As Double
        Get
            Return Me.Ymax - Ymin
        End Get
    End Property


End Class
