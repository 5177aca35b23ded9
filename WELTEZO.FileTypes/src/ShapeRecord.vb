Option Strict On
Option Explicit On

Imports System.Math
Imports System.Net
Imports System.IO

Imports Crisis.Geometry

''' <summary>
''' One geometry record. Parts holds the 0-based index in Points where each part starts, so a
''' part runs up to the next start or to the end of Points.
''' </summary>
<Serializable()> <CLSCompliant(True)> Public Class ShapeRecord
    Private mvarType As Integer
    Private mvarBox As BoundingBox  ' Bounding Box for X and Y axis
    Private mvarNumParts As Integer
    Private mvarNumPoints As Integer

    Private Parts() As Integer
    Private Points() As PointType

    'Parámetros básicos
    Private mvarZmin As Double      ' Bounding Z for optional measure ZM
    Private mvarZmax As Double
    Private mvarMmin As Double      ' Bounding M limits for optional measure ZM
    Private mvarMmax As Double
    ''' <summary>
    ''' Allocated only for types where EsFamiliaZ is true, with one M per vertex.
    ''' </summary>
    Private mvarM() As Double       ' values of M for each vertex

    ''' <summary>
    ''' Arrays are reallocated to newRec's counts rather than assigned, so the two records never
    ''' share the same Parts, Points or M array.
    ''' </summary>
    Public Sub Iguala(ByVal newRec As ShapeRecord)
        ' Necesitamos esto para hacer los Append de un archivo en otro diferente

        ' Copiamos las variables simples
        Me.mvarType = newRec.mvarType
        Me.mvarBox.Iguala(newRec.mvarBox)
        Me.mvarNumParts = newRec.mvarNumParts
        Me.mvarNumPoints = newRec.mvarNumPoints

        ' Reservamos los espacios
        ReDim Me.Parts(Me.mvarNumParts - 1)
        ReDim Me.Points(Me.mvarNumPoints - 1)

        ' Copiamos los arrays
        For I As Integer = 0 To Me.mvarNumParts - 1
            Me.Parts(I) = newRec.Parts(I)
        Next I
        For I As Integer = 0 To Me.mvarNumPoints - 1
            Me.Points(I) = newRec.Points(I)
        Next I
        ' EsFamiliaZ reads the type copied above, so the type must be assigned before this
        ' test. For other types the Z and M bounds keep their previous values.
        If EsFamiliaZ Then
            ReDim Me.mvarM(Me.mvarNumPoints - 1)
            ' Copiamos las variables simples
            Me.mvarZmin = newRec.mvarZmin
            Me.mvarZmax = newRec.mvarZmax
            Me.mvarMmin = newRec.mvarMmin
            Me.mvarMmax = newRec.mvarMmax
            ' Copiamos los arrays
            For I As Integer = 0 To Me.mvarNumPoints - 1
                Me.mvarM(I) = newRec.mvarM(I)
            Next I
        End If
    End Sub

    Public Sub New(ByVal newtype As Integer)
        ' Esta rutina inicia un registro SHP
        ' Sólo se utiliza al crear las piezas
        ' Inicialmente pensé sacarlo, pero a lo mejor es interesante

        ' Si inicia el registro con el tipo nulo (0)
        ' lo consideramos vacío. Par todos los demas
        ' requerimos la fifura inicial
        Me.mvarType = newtype
        ' The extreme values are replaced by the first AddPoint through Min and Max, so a
        ' record built point by point ends with the exact box and Z and M ranges.
        Me.mvarBox = New BoundingBox(1.0E+20, -1.0E+20, 1.0E+20, -1.0E+20)
        Me.mvarZmin = 1.0E+20 : Me.mvarZmax = -1.0E+20 : Me.mvarMmin = 1.0E+20 : Me.mvarMmax = -1.0E+20
        ' One part starting at vertex 0 with no points. NumPointsOfPart(1) then gives 0, which
        ' StartPart relies on to avoid opening an empty part.
        Me.mvarNumParts = 1
        Me.mvarNumPoints = 0
        ReDim Me.Parts(Me.mvarNumParts - 1)
        Me.Parts(0) = 0
        ReDim Me.Points(Me.mvarNumPoints - 1)
    End Sub

    Public ReadOnly Property Box() As BoundingBox
        Get
            Box = Me.mvarBox
        End Get
    End Property

    Public ReadOnly Property ShapeType() As Integer
        Get
            ShapeType = Me.mvarType
        End Get
    End Property

    Public ReadOnly Property NumParts() As Integer
        Get
            NumParts = Me.mvarNumParts
        End Get
    End Property

    Public ReadOnly Property NumPoints() As Integer
        Get
            NumPoints = Me.mvarNumPoints
        End Get
    End Property

    ''' <summary>
    ''' Parte is 1-based. With Parts {0, 5} and 9 points, part 1 has 5 points (0..4) and part 2
    ''' has 4 (5..8).
    ''' </summary>
    Default Public ReadOnly Property NumPointsOfPart(ByVal Parte As Integer) As Integer
        Get
            Dim last As Integer
            Dim first As Integer = Me.Parts(Parte - 1)
            If Parte = Me.mvarNumParts Then
                last = Me.mvarNumPoints - 1
            Else
                last = Me.Parts(Parte) - 1
            End If
            NumPointsOfPart = last - first + 1
        End Get
    End Property

    ''' <summary>
    ''' Only types 11, 13, 15 and 18 answer True. Any other type, including 0, falls through to
    ''' the default False.
    ''' </summary>
    Public ReadOnly Property EsFamiliaZ() As Boolean
        Get
            ' Devuelve si el tipo de elemento de que se trata contempla la
            ' medida de valores Z y M

            Select Case Me.mvarType
                Case TiposShape.PointZ, TiposShape.PolyLineZ, TiposShape.PolygonZ, TiposShape.MultiPointZ
                    EsFamiliaZ = True
                Case TiposShape.Point, TiposShape.PolyLine, TiposShape.Polygon, TiposShape.MultiPoint
                    EsFamiliaZ = False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Rejection sampling. Candidates are uniform over the bounding box and are kept only if
    ''' InsideShapePolygon accepts them, so the result is uniform over the interior. The loop
    ''' has no attempt limit.
    ''' </summary>
    Public Function SacaPuntoDentro() As PointType
        ' Saca un punto perteneciente al *Shape* (polígono o punto), dentro de los bounding box.
        ' Para ver si está dentro, la determinamos basada en el número de intersecciones
        ' (odd-even rule)
        If (Me.ShapeType <> TiposShape.Polygon) Then
            Throw New System.InvalidCastException("No se pueden generar puntos dentro más que de polígonos")
        End If

        Dim candidato As New PointType
        Do
            ' Rnd returns values in [0, 1), so candidates lie in [Xmin, Xmax) by [Ymin, Ymax).
            Dim lambdaX As Double = Rnd()
            Dim lambdaY As Double = Rnd()

            candidato.x = Me.Box.Xmin + (Me.Box.Xmax - Me.Box.Xmin) * lambdaX
            candidato.y = Me.Box.Ymin + (Me.Box.Ymax - Me.Box.Ymin) * lambdaY
            If Me.InsideShapePolygon(candidato) Then
                SacaPuntoDentro = candidato
                Exit Function
            End If
        Loop

    End Function

    Public Function InsideRecordBounds(ByVal Sitio As PointType) As Boolean
        ' Comprueba si el punto dado *Sitio* es interior a los bounding box
        ' fijados por el registro actual. Nótese que esto no garantiza que
        ' sí esté dentro del polígono que el registro representa.

        If (Me.mvarBox.Xmax - Sitio.x) * (Me.mvarBox.Xmin - Sitio.x) > 0 Then Return False
        If (Me.mvarBox.Ymax - Sitio.y) * (Me.mvarBox.Ymin - Sitio.y) > 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Casts a ray from Sitio towards +x. Each ring gets an even-odd count, and the point is
    ''' inside when an odd number of rings contain it, so a hole inside an outer ring cancels
    ''' it. Types other than Polygon, PolygonZ and PolygonM fall through and return False.
    ''' </summary>
    Public Function InsideShapePolygon(ByVal Sitio As PointType) As Boolean
        ' Devuelve si el punto *Sitio* está dentro del polígono del actual.

        Select Case CType(Me.mvarType, TiposShape)
            ' Si no es un tipo polygon no se considera ha de estar dentro
            Case TiposShape.PolygonZ, _
                 TiposShape.Polygon, TiposShape.PolygonM
                ' Cheap rejection before walking every vertex.
                If Not Me.InsideRecordBounds(Sitio) Then Return False

                Dim i, j As Integer
                Dim partPoints As Integer
                Dim PointOfPart As PointType
                Dim x(), y() As Double
                Dim NIntersec As Integer    'Número de intersecciones
                Dim totalIntersec As Integer    'Intersecciones totales

                Dim anterior As Integer    ' anterior con divisor circular
                Dim In_Out As Integer   ' 1 if inside that part; 0 if outside it
                Dim TotalInParts As Integer  ' the sum of all In_Out to count the number of inner rings

                Dim xint As Double

                For jpart As Integer = 1 To Me.NumParts
                    In_Out = 0
                    partPoints = Me.NumPointsOfPart(jpart)
                    ' Rings with fewer than 3 vertices enclose nothing and add 0.
                    If (partPoints >= 3) Then
                        ReDim x(partPoints - 1)
                        ReDim y(partPoints - 1)
                        ' Recopilamos los puntos de ida y vuelta.
                        For I = 1 To partPoints
                            PointOfPart = Me.GetPoint(I, jpart)
                            ' Moving Sitio to the origin turns the ray into the positive
                            ' x-axis and the crossing test into sign checks on y.
                            x(I - 1) = PointOfPart.x - Sitio.x
                            y(I - 1) = PointOfPart.y - Sitio.y
                        Next I

                        ' Contamos las intersecciones
                        NIntersec = 0
                        For i = 0 To partPoints - 1
                            ' Index of the previous vertex, wrapping vertex 0 to the last one,
                            ' so the edge that closes the ring is also tested.
                            anterior = (i + partPoints - 1) Mod partPoints

                            ' Half-open rule: one end must be strictly above 0 and the other
                            ' at or below. A vertex lying exactly on the ray is counted once,
                            ' horizontal edges never count, and the denominator below cannot
                            ' be 0.
                            If (y(i) > 0 And y(anterior) <= 0) Or (y(anterior) > 0 And y(i) <= 0) Then
                                ' Gives the x where the edge meets y = 0. For an edge from
                                ' (2,-1) to (4,1): (2*1 - 4*(-1)) / (1 - (-1)) = 3.
                                xint = (x(i) * y(anterior) - x(anterior) * y(i)) / (y(anterior) - y(i))
                                ' Only crossings to the right of Sitio count. A crossing
                                ' exactly at Sitio (0) does not.
                                If xint > 0 Then
                                    NIntersec += 1
                                End If
                            End If
                        Next i
                        If NIntersec Mod 2 = 1 Then
                            In_Out = 1
                        Else
                            In_Out = 0
                        End If
                    End If
                    TotalInParts += In_Out

                Next jpart
                ' A point inside an outer ring and one hole gives 2, so it is outside. A point
                ' inside the outer ring only gives 1, so it is inside.
                If TotalInParts Mod 2 <> 0 Then
                    InsideShapePolygon = True
                Else
                    InsideShapePolygon = False
                End If

        End Select
    End Function

    ''' <summary>
    ''' Returns the length in 16-bit words of the record content, excluding the 8-byte record
    ''' header. The 44 bytes are type 4, box 32, part count 4 and point count 4. A PolyLine with
    ''' 1 part and 5 points gives (44 + 4 + 80) \ 2 = 64 words.
    ''' </summary>
    Public Function ContentLength() As Integer
        ' Saca cual va a ser el número de WORDS del del contenido
        ' del registro. Esto depende del número de partes y
        ' puntos, y del tipo de información que se almacena

        Select Case Me.mvarType
            Case TiposShape.Point
                ' Es un punto normal
                ContentLength = 10
            Case TiposShape.MultiPoint
                ' Multipoint   32+16*numPoints bytes
                ContentLength = ((40 + 16 * Me.NumPoints) \ 2)
            Case TiposShape.PolyLine, TiposShape.Polygon
                ' PolyLine and Polygon    36+4numParts+16*numPoints bytes
                ContentLength = ((44 + 4 * Me.NumParts + 16 * Me.NumPoints) \ 2)
            Case TiposShape.PointZ
                ' 18 words = 36 bytes: the type plus x, y, z and m.
                ContentLength = 18
            Case TiposShape.MultiPointZ ' Multipoint with Z and M 40 + 16*numpoints + 2*(16 + 8*numpoints) bytes
                ContentLength = ((40 + 16 * Me.NumPoints + 2 * (16 + 8 * Me.NumPoints)) \ 2)
            Case TiposShape.PolyLineZ, TiposShape.PolygonZ ' PolyLine with Z and M
                ' The Z block adds Zmin, Zmax and one z per vertex, and the M block does the
                ' same for M, giving 2*(16 + 8*n) bytes.
                ContentLength = ((44 + 4 * Me.NumParts + 16 * Me.NumPoints + 2 * (16 + 8 * Me.NumPoints)) \ 2)
            Case Else
                ' After the message the function returns 0.
                Call MsgBox("No podemos determinar longitud de este tipo")
        End Select
    End Function

    ''' <summary>
    ''' Vertex and Part are 1-based, and Part 0 indexes the whole Points array. With Parts {0,
    ''' 5}, GetPoint(2, 2) returns Points(6). Vertex is not checked against the part's own
    ''' length.
    ''' </summary>
    Public Function GetPoint(ByVal Vertex As Integer, Optional ByVal Part As Integer = 0) As PointType
        ' Nos da uno de los puntos de entre los que constituyen la figura
        ' (punto si es un PointType, vértice si es una polilínea, etc)

        Select Case mvarType
            ' Es una figura multiparte
            Case TiposShape.PolyLine, TiposShape.Polygon, TiposShape.PolyLineZ, TiposShape.PolygonZ, TiposShape.PolygonM

                If Part > 0 Then
                    Dim first As Integer = Parts(Part - 1)
                    Dim realVertex As Integer = first + Vertex - 1
                    Return Points(realVertex)
                Else
                    Return Points(Vertex - 1)
                End If
            Case Else
                ' Es una figura simplemente enlazada
                Return Points(Vertex - 1)
        End Select

    End Function

    ''' <summary>
    ''' Uses the same indexing as GetPoint. Non-Z types get 0 without touching the unallocated M
    ''' array.
    ''' </summary>
    Public Function GetM(ByVal Vertex As Integer, Optional ByVal Part As Integer = 0) As Double
        ' Nos da el valor de la medición M
        ' figura

        If Not Me.EsFamiliaZ Then Return 0

        Select Case mvarType
            ' Es una figura multiparte
            Case TiposShape.PolyLineZ, TiposShape.PolygonZ
                If Part > 0 Then
                    Dim first As Integer = Parts(Part - 1)
                    Dim realVertex As Integer = first + Vertex - 1
                    Return mvarM(realVertex)
                Else
                    Return mvarM(Vertex - 1)
                End If
            Case Else
                ' Es una figura simplemente enlazada
                Return mvarM(Vertex - 1)
        End Select
    End Function

    ''' <summary>
    ''' The vertex joins the last part, since Parts stores only starting indexes. ReDim Preserve
    ''' copies the array on every call.
    ''' </summary>
    Public Sub AddPoint(ByVal P As PointType, Optional ByVal M As Double = 0.0)
        ' Añadir un punto al registro
        Dim I As Integer

        I = Me.mvarNumPoints
        ReDim Preserve Me.Points(I)
        Me.Points(I) = New PointType
        Me.Points(I).x = P.x
        Me.Points(I).y = P.y
        Me.Points(I).z = P.z

        ' AÑADIR EL PUNTO SUPONE SUBIR EL COUNT
        Me.mvarNumPoints = I + 1

        ' Y REAJUSTAMOS EL BOUNDING BOX
        Me.mvarBox.Xmin = Min(Me.mvarBox.Xmin, P.x)
        Me.mvarBox.Ymin = Min(Me.mvarBox.Ymin, P.y)
        Me.mvarBox.Xmax = Max(Me.mvarBox.Xmax, P.x)
        Me.mvarBox.Ymax = Max(Me.mvarBox.Ymax, P.y)

        ' For Z types the M array must stay the same length as Points, because writers and
        ' GetM index both with the same vertex number.
        If EsFamiliaZ Then
            ReDim Preserve Me.mvarM(I)
            Me.mvarM(I) = M

            ' Y CON LA ALTURA TAMBIÉN HAY QUE HACER LO MISMO
            Me.mvarZmin = Min(Me.mvarZmin, P.z)
            Me.mvarZmax = Max(Me.mvarZmax, P.z)
            Me.mvarMmin = Min(Me.mvarMmin, M)
            Me.mvarMmax = Max(Me.mvarMmax, M)
        End If
    End Sub

    ''' <summary>
    ''' A new part opens only when the last part already has a point, so repeated calls never
    ''' create empty parts. Types other than 3, 5, 13 and 15 ignore the call.
    ''' </summary>
    Public Sub StartPart()
        ' StartPart crea una múltiple. La parte se considera creada
        ' si ya tiene al menos 2 puntos

        ' Lo aplicamos actualmente para las líneas y los polígonos, nada más
        Select Case Me.mvarType
            Case TiposShape.PolyLine, TiposShape.Polygon, TiposShape.PolyLineZ, TiposShape.PolygonZ
                ' Esto es una paradoja, estamos agrupando en multiparte
                ' elementos simples!
                Dim numpuntos As Integer
                numpuntos = Me.NumPointsOfPart(Me.mvarNumParts)
                ' Si el punto que comenzaba vale, eso es, que
                ' hemos ido metiendo puntos. Si no, no hay que hacer
                ' nada, porque sigue con la misma parte
                If numpuntos = 0 Then Exit Sub

                ' Añadir una nueva parte a la estructura
                mvarNumParts = mvarNumParts + 1

                ' Y hacer que el actual suba el array y fije su primer punto
                ReDim Preserve Parts(mvarNumParts - 1)
                ' The new part starts at the index the next AddPoint will fill.
                Parts(mvarNumParts - 1) = mvarNumPoints
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Sums DistGeo between consecutive vertices of each part, which is a length along the
    ''' outlines. No segment from the last vertex back to the first is added. A point gives 1
    ''' and any other type gives 0.
    ''' </summary>
    Public Function Area() As Single
        ' Devuelve el área del Shape, ya sea polígono o circular
        Dim lineSum As Single = 0

        Select Case Me.ShapeType
            Case TiposShape.Polygon, TiposShape.PolygonZ    'POLIGONO
                ' Sumamos todas las áreas y las restamos

                ' Lo hacemos con el Trapezoidal Rule (se supone curva cerrada)
                Dim i As Integer
                Dim prev_pt As PointType
                Dim next_pt As PointType

                For part As Integer = 1 To Me.NumParts
                    For i = 1 To Me.NumPointsOfPart(part) - 1
                        prev_pt = Me.GetPoint(i, part)
                        next_pt = Me.GetPoint(i + 1, part)
                        lineSum += prev_pt.DistGeo(prev_pt, next_pt, 0.0F)
                    Next i
                Next part
            Case TiposShape.Point   ' PUNTO
                lineSum = 1
            Case Else
                lineSum = 0
        End Select
        Area = lineSum
    End Function

    ''' <summary>
    ''' Reads the header, type, box, counts, part starts and x,y pairs in file order. Z and M
    ''' are read by LeeZ afterwards. Returns the words consumed, including the 8-byte header.
    ''' </summary>
    Friend Function LeePolygonPolyLine(ByVal fs As FileStream) As Integer
        ' Aún inspirado en la javadoc...

        Dim myHeader As New SHPRecordHeader
        Dim myBinReader As BinaryReader
        Dim I As Integer

        ' The reader is not disposed, because disposing a BinaryReader also closes fs, which
        ' the caller keeps using.
        myBinReader = New BinaryReader(fs)

        ' The header is read only to advance past its 8 bytes; its values are not used.
        myHeader.Lee(fs)
        Me.mvarType = myBinReader.ReadInt32()
        Me.mvarBox.Lee(fs)
        Me.mvarNumParts = myBinReader.ReadInt32()

        Me.mvarNumPoints = myBinReader.ReadInt32()

        ' The counts come straight from the file. Checking them against the bytes left keeps a
        ' corrupt count from causing a huge allocation or a read past the end.
        CompruebaCuentas(fs, Me.mvarNumParts, Me.mvarNumPoints)

        ReDim Me.Parts(Me.NumParts - 1)
        For I = 1 To Me.NumParts
            Me.Parts(I - 1) = myBinReader.ReadInt32()
            ' A start equal to NumPoints is allowed and gives an empty last part.
            If Me.Parts(I - 1) < 0 OrElse Me.Parts(I - 1) > Me.mvarNumPoints Then
                Throw New InvalidDataException("Índice de parte no válido en el registro")
            End If
        Next I

        ReDim Me.Points(Me.NumPoints - 1)
        For I = 1 To Me.NumPoints
            Me.Points(I - 1) = New PointType  'Requerimos 16 más a leer
            ' Metemos el punto
            Me.Points(I - 1).x = myBinReader.ReadDouble()
            Me.Points(I - 1).y = myBinReader.ReadDouble()
        Next I
        ' 52 = 8 header + 4 type + 32 box + 4 + 4 counts. One part with 5 points gives 52 + 4
        ' + 80 = 136 bytes, which is 68 words.
        LeePolygonPolyLine = (52 + 4 * Me.NumParts + 16 * Me.NumPoints) \ 2
    End Function

    Friend Function LeeMultiPoint(ByVal fs As FileStream) As Integer
        Dim myHeader As New SHPRecordHeader
        Dim myBinReader As BinaryReader
        Dim I As Integer

        myBinReader = New BinaryReader(fs)
        myHeader.Lee(fs)

        ' Multipoints have no part table. A single part at 0 lets GetPoint and NumPointsOfPart
        ' treat them as one part.
        Me.mvarNumParts = 1
        ReDim Me.Parts(0)
        Me.Parts(0) = 0
        Me.mvarType = myBinReader.ReadInt32()

        Me.mvarBox.Lee(fs)

        Me.mvarNumPoints = myBinReader.ReadInt32()

        ' There is no part table to check, hence 0 parts.
        CompruebaCuentas(fs, 0, Me.mvarNumPoints)

        ReDim Me.Points(Me.NumPoints - 1)
        For I = 1 To Me.NumPoints
            ' Metemos el punto
            Me.Points(I - 1) = New PointType
            Me.Points(I - 1).x = myBinReader.ReadDouble()
            Me.Points(I - 1).y = myBinReader.ReadDouble()
        Next I

        ' 48 = 8 header + 4 type + 32 box + 4 count.
        LeeMultiPoint = (48 + 16 * Me.NumPoints) \ 2
    End Function

    ''' <summary>
    ''' Throws when a count is negative or the data would not fit in the rest of the file. Long
    ''' arithmetic keeps 16 * numPuntos from overflowing Integer; for example, 200,000,000
    ''' points is 3.2e9 bytes.
    ''' </summary>
    Private Shared Sub CompruebaCuentas(ByVal fs As FileStream, ByVal numPartes As Integer, ByVal numPuntos As Integer)
        ' Las partes (4 bytes) y los puntos (16 bytes) han de caber en lo que queda del archivo
        If numPartes < 0 OrElse numPuntos < 0 OrElse _
           4L * numPartes + 16L * numPuntos > fs.Length - fs.Position Then
            Throw New InvalidDataException("Número de partes o puntos no válido en el registro")
        End If
    End Sub

    Friend Function LeePoint(ByVal fs As FileStream) As Integer
        Dim myHeader As New SHPRecordHeader
        Dim myBinReader As BinaryReader

        myBinReader = New BinaryReader(fs)
        myHeader.Lee(fs)

        Me.mvarNumParts = 1
        Me.mvarNumPoints = 1
        ReDim Me.Parts(0)
        Me.Parts(0) = 0

        ReDim Me.Points(0)

        Me.mvarType = myBinReader.ReadInt32()

        Me.Points(0) = New PointType
        Me.Points(0).x = myBinReader.ReadDouble()
        Me.Points(0).y = myBinReader.ReadDouble()

        ' A point's box collapses to the point itself.
        Me.mvarBox = New BoundingBox(Me.Points(0).x, Me.Points(0).x, Me.Points(0).y, Me.Points(0).y)

        ' 14 words = 28 bytes: 8 header, 4 type and 16 for x and y. Points carry no box.
        LeePoint = 14
    End Function

    ''' <summary>
    ''' Must run after the geometry read, since it fills z on the already sized Points array.
    ''' Reads the Z range and values, then the M range and values, in the order the Z writers
    ''' emit them.
    ''' </summary>
    Friend Function LeeZ(ByVal fs As FileStream) As Integer
        Dim I As Integer
        Dim myBinReader As BinaryReader

        myBinReader = New BinaryReader(fs)

        Me.mvarZmin = myBinReader.ReadDouble()
        Me.mvarZmax = myBinReader.ReadDouble()
        For I = 0 To Me.NumPoints - 1
            Me.Points(I).z = myBinReader.ReadDouble()
        Next I

        ReDim Me.mvarM(Me.mvarNumPoints - 1)
        Me.mvarMmin = myBinReader.ReadDouble()
        Me.mvarMmax = myBinReader.ReadDouble()
        For I = 0 To Me.mvarNumPoints - 1
            Me.mvarM(I) = myBinReader.ReadDouble()
        Next I

        ' For example, 5 vertices give 2*(16 + 40) = 112 bytes, which is 56 words.
        LeeZ = 2 * (16 + 8 * mvarNumPoints) \ 2
    End Function

    Friend Function LeePointZ(ByVal fs As FileStream) As Integer
        Dim vuelta As Integer
        Dim myBinReader As BinaryReader

        vuelta = LeePoint(fs)

        ' Pero que importante es leerse LeeZ
        ' Tenemos un punto y un Punto Z
        myBinReader = New BinaryReader(fs)

        Me.Points(0).z = myBinReader.ReadDouble()

        ReDim Me.mvarM(0)
        Me.mvarM(0) = myBinReader.ReadDouble()
        ' z and m add 16 bytes, or 8 words. The total of 22 words is 8 header bytes plus 36
        ' content bytes, matching ContentLength 18.
        Return vuelta + 8
    End Function

    Friend Function LeeMultiPointZ(ByVal fs As FileStream) As Integer
        ' Visual Basic evaluates the operands left to right, so the geometry is read before
        ' the Z and M block that follows it in the file.
        Return LeeMultiPoint(fs) + LeeZ(fs)
    End Function

    Friend Function LeePolygonPolylineZ(ByVal fs As FileStream) As Integer
        ' Para leer me leo primero los puntos y partes de la figura
        ' estudiada y, luego sus atributos Z y M

        ' The same left-to-right order applies: geometry first, then Z and M.
        Return Me.LeePolygonPolyLine(fs) + Me.LeeZ(fs)
    End Function


    ''' <summary>
    ''' Types without a case, such as 0, write nothing at all, not even a record header.
    ''' </summary>
    Friend Sub Escribe(ByVal fs As FileStream, ByVal recNumb As Integer)
        Select Case mvarType
            Case TiposShape.Point
                EscribePunto(fs, recNumb)
            Case TiposShape.MultiPoint
                EscribeMultipoint(fs, recNumb)
            Case TiposShape.Polygon, TiposShape.PolyLine
                EscribePolygonPolyLine(fs, recNumb)
            Case TiposShape.PointZ
                EscribePuntoZ(fs, recNumb)
            Case TiposShape.MultiPointZ
                EscribeMultipointZ(fs, recNumb)
            Case TiposShape.PolyLineZ, TiposShape.PolygonZ
                EscribePolygonPolyLineZ(fs, recNumb)
        End Select
    End Sub

    ''' <summary>
    ''' The field order mirrors LeePolygonPolyLine. Anything added here must also be counted in
    ''' ContentLength, or readers lose their place in the file.
    ''' </summary>
    Private Sub EscribePolygonPolyLine(ByVal fs As FileStream, ByVal recnumb As Integer)
        Dim myHeader As New SHPRecordHeader
        Dim myBinWriter As BinaryWriter
        Dim I As Integer

        myHeader.RecordNumber = recnumb
        myHeader.ContentLength = ContentLength()
        myHeader.Escribe(fs)

        ' The writer is left undisposed like the readers, since disposing a BinaryWriter
        ' closes fs.
        myBinWriter = New BinaryWriter(fs)
        myBinWriter.Write(Me.mvarType)
        Me.mvarBox.Escribe(fs)
        myBinWriter.Write(Me.mvarNumParts)
        myBinWriter.Write(Me.mvarNumPoints)

        For I = 1 To Me.mvarNumParts
            myBinWriter.Write(Me.Parts(I - 1))
        Next I

        For I = 1 To Me.mvarNumPoints
            ' Metemos el punto
            myBinWriter.Write(Me.Points(I - 1).x)
            myBinWriter.Write(Me.Points(I - 1).y)
        Next I

    End Sub

    ''' <summary>
    ''' Writes the same layout, followed by the Z and M blocks that LeeZ reads. mvarM must hold
    ''' NumPoints values.
    ''' </summary>
    Private Sub EscribePolygonPolyLineZ(ByVal fs As FileStream, ByVal recnumb As Integer)
        Dim myHeader As New SHPRecordHeader
        Dim myBinWriter As BinaryWriter
        Dim I As Integer

        myHeader.RecordNumber = recnumb
        myHeader.ContentLength = ContentLength()
        myHeader.Escribe(fs)

        myBinWriter = New BinaryWriter(fs)
        myBinWriter.Write(Me.mvarType)
        Me.mvarBox.Escribe(fs)
        myBinWriter.Write(Me.mvarNumParts)
        myBinWriter.Write(Me.mvarNumPoints)

        For I = 1 To Me.mvarNumParts
            myBinWriter.Write(Me.Parts(I - 1))
        Next I

        For I = 1 To Me.mvarNumPoints
            ' Metemos el punto
            myBinWriter.Write(Me.Points(I - 1).x)
            myBinWriter.Write(Me.Points(I - 1).y)
        Next I

        myBinWriter.Write(Me.mvarZmin)
        myBinWriter.Write(Me.mvarZmax)
        For I = 1 To Me.mvarNumPoints
            myBinWriter.Write(Me.Points(I - 1).z)
        Next I
        myBinWriter.Write(Me.mvarMmin)
        myBinWriter.Write(Me.mvarMmax)
        For I = 1 To Me.mvarNumPoints
            myBinWriter.Write(Me.mvarM(I - 1))
        Next I

    End Sub

    ''' <summary>
    ''' Multipoints write no part table, matching LeeMultiPoint.
    ''' </summary>
    Private Sub EscribeMultipoint(ByVal fs As FileStream, ByVal recNumb As Integer)
        Dim myHeader As New SHPRecordHeader
        Dim myBinWriter As BinaryWriter
        Dim I As Integer

        myHeader.RecordNumber = recNumb
        myHeader.ContentLength = ContentLength()
        myHeader.Escribe(fs)

        myBinWriter = New BinaryWriter(fs)

        myBinWriter.Write(Me.mvarType)
        Me.mvarBox.Escribe(fs)
        myBinWriter.Write(Me.mvarNumPoints)

        For I = 1 To Me.mvarNumPoints
            ' Metemos el punto
            myBinWriter.Write(Me.Points(I - 1).x)
            myBinWriter.Write(Me.Points(I - 1).y)
        Next I
    End Sub

    Private Sub EscribeMultipointZ(ByVal fs As FileStream, ByVal recNumb As Integer)

        Dim myHeader As New SHPRecordHeader
        Dim myBinWriter As BinaryWriter
        Dim I As Integer

        myHeader.RecordNumber = recNumb
        myHeader.ContentLength = ContentLength()
        myHeader.Escribe(fs)

        myBinWriter = New BinaryWriter(fs)

        myBinWriter.Write(Me.mvarType)
        Me.mvarBox.Escribe(fs)
        myBinWriter.Write(Me.mvarNumPoints)

        For I = 1 To Me.mvarNumPoints
            ' Metemos los puntos
            myBinWriter.Write(Me.Points(I - 1).x)
            myBinWriter.Write(Me.Points(I - 1).y)
        Next I

        ' Aquí hay dos bloques de valores
        myBinWriter.Write(Me.mvarZmin)
        myBinWriter.Write(Me.mvarZmax)
        For I = 1 To Me.mvarNumPoints
            myBinWriter.Write(Me.Points(I - 1).z)
        Next I

        myBinWriter.Write(Me.mvarMmin)
        myBinWriter.Write(Me.mvarMmax)
        For I = 1 To Me.mvarNumPoints
            myBinWriter.Write(Me.mvarM(I - 1))
        Next I

    End Sub

    ''' <summary>
    ''' Points write no box; LeePoint rebuilds it from the coordinates.
    ''' </summary>
    Private Sub EscribePunto(ByVal fs As FileStream, ByVal recNumb As Integer)
        Dim myHeader As New SHPRecordHeader
        Dim myBinWriter As BinaryWriter

        myHeader.RecordNumber = recNumb
        myHeader.ContentLength = ContentLength()
        myHeader.Escribe(fs)

        myBinWriter = New BinaryWriter(fs)

        myBinWriter.Write(Me.mvarType)
        myBinWriter.Write(Me.Points(0).x)
        myBinWriter.Write(Me.Points(0).y)
    End Sub

    ''' <summary>
    ''' Needs mvarM(0), which LeePointZ, Iguala or an AddPoint on a Z record allocates.
    ''' </summary>
    Private Sub EscribePuntoZ(ByVal fs As FileStream, ByVal recNumb As Integer)
        Dim myHeader As New SHPRecordHeader
        Dim myBinWriter As BinaryWriter

        myHeader.RecordNumber = recNumb
        myHeader.ContentLength = ContentLength()
        myHeader.Escribe(fs)

        myBinWriter = New BinaryWriter(fs)

        myBinWriter.Write(Me.mvarType)
        myBinWriter.Write(Me.Points(0).x)
        myBinWriter.Write(Me.Points(0).y)
        myBinWriter.Write(Me.Points(0).z)
        myBinWriter.Write(Me.mvarM(0))

    End Sub

    ''' <summary>
    ''' A single part is written as it is. Several parts are chained into one outline, and after
    ''' each part from the second on the first vertex is repeated, hence NumPoints + (NumParts -
    ''' 1) lines. For example, 2 parts with 10 points give 11 coordinate lines.
    ''' </summary>
    Public Sub EscribePoligonoBNA(ByVal ifile As Integer)

        Dim sC As String = """"
        Dim line1 As String
        Dim I, j, vuelta As Integer
        Dim inicioParte, endPart As Integer
        Dim expNumPointsT As Integer

        ' Escribimos una cabecera, que dependerá del tipo
        If NumParts = 1 Then
            line1 = sC & "Poligono" & sC & "," & sC & "Polígono " & sC & "," & CStr(Me.NumPoints)
            PrintLine(ifile, line1)
            ' Puntos normales
            For I = 1 To NumPoints
                PrintLine(ifile, Points(I - 1).x, Points(I - 1).y)
            Next I
        Else
            ' Calculamos los puntos que debe tener el compuesto:
            expNumPointsT = NumPoints + (NumParts - 1)
            line1 = sC & "Poligono Compuesto" & sC & "," & sC & "Polígono " & sC & "," & CStr(expNumPointsT)
            PrintLine(ifile, line1)
            inicioParte = 0
            ' This branch has at least 2 parts, so Parts(1) exists.
            endPart = Me.Parts(1) - 1

            ' Puntos normales de la primera parte
            For I = inicioParte To endPart
                PrintLine(ifile, Me.Points(I).x, Me.Points(I).y)
            Next
            For vuelta = 2 To NumParts
                ' Puntos normales de la siguiente parte
                inicioParte = Parts(vuelta - 1)
                If vuelta = NumParts Then
                    endPart = NumPoints - 1
                Else
                    endPart = Parts(vuelta) - 1
                End If
                For I = inicioParte To endPart
                    PrintLine(ifile, Me.Points(I).x, Me.Points(I).y)
                Next I
                ' Returning to the very first vertex after each later part links the rings
                ' into one outline.
                PrintLine(ifile, Points(0).x, Points(0).y)
            Next vuelta
        End If


    End Sub

    ''' <summary>
    ''' Each part gets its own header, numbered from 1, with its point count written negated;
    ''' for example, 4 points give -4.
    ''' </summary>
    Public Sub EscribePolilineaBNA(ByVal karch As Integer)
        ' Si esto es una línea (NumParts>1 implica que
        ' es un conjunto de líneas), las marcamos como
        ' independientes porque representan objetos diferentes


        Dim I, vuelta As Integer
        Dim iInicio, iFinal As Integer
        Dim numPuntosL As Integer


        Dim sC As String = """"

        Dim line1 As String


        For vuelta = 1 To NumParts
            iInicio = Parts(vuelta - 1)
            If vuelta = NumParts Then
                iFinal = NumPoints - 1
            Else
                iFinal = Parts(vuelta) - 1
            End If
            numPuntosL = iFinal - iInicio + 1

            line1 = sC & "Línea " & CStr(vuelta) & sC & "," & sC & "Linea " & sC & "," & -numPuntosL
            PrintLine(karch, line1)
            For I = iInicio To iFinal
                PrintLine(karch, Points(I).x, Points(I).y)
            Next I

        Next vuelta
    End Sub

    ''' <summary>
    ''' The record number and content length are stored big-endian. The content length counts
    ''' 16-bit words and excludes these 8 bytes.
    ''' </summary>
    Private Class SHPRecordHeader
        Public RecordNumber As Integer
        Public ContentLength As Integer

        Public Sub Lee(ByVal fs As FileStream)
            Dim myBinReader As New BinaryReader(fs)
            RecordNumber = IPAddress.NetworkToHostOrder(myBinReader.ReadInt32())
            ContentLength = IPAddress.NetworkToHostOrder(myBinReader.ReadInt32())
        End Sub

        Public Sub Escribe(ByVal fs As FileStream)
            Dim myBinWriter As New BinaryWriter(fs)
            ' On a little-endian host NetworkToHostOrder only reverses the bytes, so the same
            ' call also converts to big-endian for writing.
            myBinWriter.Write(IPAddress.NetworkToHostOrder(RecordNumber))
            myBinWriter.Write(IPAddress.NetworkToHostOrder(ContentLength))
        End Sub
    End Class

End Class
