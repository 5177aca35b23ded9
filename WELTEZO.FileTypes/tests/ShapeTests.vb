''' <summary>
''' Builds small point and polygon shapefiles in fresh folders through its helpers, reopens them and
''' checks attribute lookups, point-in-polygon queries, areas, polygon conversion, BNA export and
''' rasterization to GRN and BIL files. Some tests rewrite raw bytes to turn the polygons into
''' PolygonM records, or read back the Z and M ranges a record wrote. Field and value arrays keep
''' slot 0 as Nothing, so the first real field is number 1.
''' </summary>
Public Class ShapeTests
    ''' <summary>
    ''' Adds one closed rectangle as a new part: five points with the first repeated as the last;
    ''' both rings built here run the same way, and the tests expect the inner one to act as a hole.
    ''' </summary>
    Private Shared Sub Anillo(ByVal r As ShapeRecord, ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double)
        r.StartPart()
        For Each p As Double() In {New Double() {x0, y0}, New Double() {x0, y1}, New Double() {x1, y1}, New Double() {x1, y0}, New Double() {x0, y0}}
            r.AddPoint(New PointType(p(0), p(1), 0))
        Next
    End Sub

    ''' <summary>A point shapefile in a fresh folder, one record (x, y, V) per point; returns its base name.</summary>
    Private Shared Function Puntos(ByVal puntosXYV As Double()()) As String
        Dim base As String = Path.Combine(Nueva(), "puntos")
        Dim s As New Shape
        ' The descriptor is a numeric field 8 characters wide with no decimals.
        s.OpenCreate(base, TiposShape.Point, {Nothing, New DBFFieldDescriptor("V", "N"c, 8, 0)})
        For Each p As Double() In puntosXYV
            Dim r As New ShapeRecord(TiposShape.Point)
            r.AddPoint(New PointType(p(0), p(1), 0))
            ' The last argument counts the real fields, 1 here and 2 in Zonas, matching the values
            ' after the Nothing slot.
            s.AddRecord(s.CreateDBFRecord(32, {Nothing, p(2)}, 1), r)
        Next
        ' Close writes the files out; the base name comes back without extension, which OpenRead
        ' accepts.
        s.Close()
        Return base
    End Function

    ''' <summary>Record 1: square 0..10 with a hole 4..6, "A", 3. Record 2: square 20..30 x 0..10, "B", 7.</summary>
    Private Shared Function Zonas() As String
        Dim base As String = Path.Combine(Nueva(), "zonas")
        Dim s As New Shape
        s.OpenCreate(base, TiposShape.Polygon, {Nothing, New DBFFieldDescriptor("NOMBRE", "C"c, 10, 0), New DBFFieldDescriptor("VALOR", "N"c, 8, 0)})
        Dim r1 As New ShapeRecord(TiposShape.Polygon)
        Anillo(r1, 0, 0, 10, 10)
        Anillo(r1, 4, 4, 6, 6)
        ' Record 1 carries both rings as two parts of one record.
        s.AddRecord(s.CreateDBFRecord(32, {Nothing, "A", 3}, 2), r1)
        Dim r2 As New ShapeRecord(TiposShape.Polygon)
        Anillo(r2, 20, 0, 30, 10)
        s.AddRecord(s.CreateDBFRecord(32, {Nothing, "B", 7}, 2), r2)
        s.Close()
        Return base
    End Function

    ' Create, reopen, attribute queries, replace a record, areas, polygons, BNA, interior point.
    <Fact>
    Public Sub PolygonShapefile()
        Dim base As String = Zonas()
        Dim s As New Shape
        ' OpenRead takes the name with ".shp" here and without it later.
        Assert.True(s.OpenRead(base & ".shp"))
        Assert.Equal(2, s.NumRecords)
        ' NumCampos counts 2, leaving out slot 0.
        Assert.Equal(2, s.NumCampos)
        Assert.Equal(TiposShape.Polygon, CType(s.ShapeType, TiposShape))
        s.LeeRecord(2)
        ' Trim drops any padding of the 10-wide text field.
        Assert.Equal("B", Trim(s.GetCurrentValueOfField("NOMBRE")))
        Assert.Equal(7.0, s.GetCurrentValueOfField("VALOR"))
        Assert.Equal(30.0, s.Bounds.Xmax)

        Assert.Equal("A", Trim(s.SacaAtributo(New PointType(2, 2, 0))(1)))
        Assert.Equal("B", Trim(s.SacaAtributo(New PointType(25, 5, 0))(1)))
        ' (5,5) lies in record 1's hole, (15,5) in the gap between the squares and (50,5) outside
        ' both, and each gives Nothing.
        Assert.Null(s.SacaAtributo(New PointType(5, 5, 0)))
        Assert.Null(s.SacaAtributo(New PointType(15, 5, 0)))
        Assert.Null(s.SacaAtributo(New PointType(50, 5, 0)))
        Assert.True(s.InsideShape(New PointType(2, 2, 0)))
        Assert.False(s.InsideShape(New PointType(5, 5, 0)))

        ' The order array needs one slot more than there are records: with 2 records, {0,1} throws
        ' IndexOutOfRangeException below.
        Dim orden() As Integer = {0, 1, 2}
        Assert.Equal("B", Trim(s.SacaAtributoPoligonosOrdenados(New PointType(25, 5, 0), orden)(1)))
        Assert.Equal("A", Trim(s.SacaAtributoPoligonosOrdenados(New PointType(2, 2, 0), orden)(1)))
        Assert.Null(s.SacaAtributoPoligonosOrdenados(New PointType(15, 5, 0), orden))
        Assert.Throws(Of IndexOutOfRangeException)(Function() s.SacaAtributoPoligonosOrdenados(New PointType(2, 2, 0), {0, 1}))

        ' Record 2 with second argument 0 gives its 10 by 10 square; record 1 with 2 gives its
        ' second ring, the 2 by 2 hole.
        Assert.Equal(100.0, s.Area(2, 0), 6)
        Assert.Equal(4.0, s.Area(1, 2), 6)
        ' One polygon per ring, three in all from index 1; the last is record 2's square, counted
        ' with 4 vertices rather than its 5 stored points.
        Dim pols() As Poligono = s.ConvertToPolygons(0, 0)
        Assert.Equal(3, UBound(pols))
        Assert.Equal(4, pols(3).Nver)
        Assert.Equal(100.0, pols(3).Area, 6)

        s.EscribeBNA(base & ".bna")
        Dim lineas() As String = File.ReadAllLines(base & ".bna")
        ' Record 1's header announces 11 coordinate lines, one more than its two rings' 10 points,
        ' and record 2's header at element 12 announces 5, so 1 + 11 + 1 + 5 = 18 lines.
        Assert.EndsWith(",11", lineas(0))
        Assert.EndsWith(",5", lineas(12))
        Assert.Equal(18, lineas.Length)

        ' LeeRecordSHP reads geometry only, which is enough for SacaPuntoDentro.
        s.LeeRecordSHP(2)
        Dim q As PointType = s.RecordSHP.SacaPuntoDentro()
        Assert.InRange(q.x, 20.0, 30.0)
        s.Close()

        Assert.True(s.OpenReadWrite(base))
        ' LeeRecord makes record 2 current, so the replacement lands there.
        s.LeeRecord(2)
        Assert.True(s.ReplaceCurrentDBFRecord(s.CreateDBFRecord(32, {Nothing, "C", 9}, 2)))
        s.Close()
        Assert.True(s.OpenRead(base))
        s.LeeRecordDBF(2)
        Assert.Equal(9.0, s.GetCurrentValueOfField("VALOR"))
        ' Fields can be read by name or by 1-based index.
        Assert.Equal("C", Trim(s.GetCurrentValueOfField(1)))
        s.Close()
    End Sub

    ' Polygon fields to a GRN grid next to the shapefile.
    <Fact>
    Public Sub RasterizaShapeToGrid()
        Dim base As String = Zonas()
        ' An empty list means success; one GRN per listed field is written beside the shapefile,
        ' named after the field.
        Assert.Empty(Shape.RasterizaShape(base, New ArrayList From {"VALOR"}, 1, 1, TipoVariable.TipoSingle))
        Dim arch As String = Path.GetDirectoryName(base) & "\" & "VALOR.grd"
        Dim g As New ModGRN(TipoVariable.TipoVacio)
        Assert.Equal("", g.ReadGRNFromFile(arch))
        ' Deleting right after the read shows ReadGRNFromFile released the file.
        File.Delete(arch)
        ' Across x 0..30 with cell size 1 there are 31 nodes.
        Assert.Equal(31S, g.Nx)
        Assert.Equal(3.0, g.GetZValue(New PointType(2, 2, 0), TipoInterpolacion.Closest))
        ' Cells in the hole and in the gap between the squares hold 0.
        Assert.Equal(0.0, g.GetZValue(New PointType(5, 5, 0), TipoInterpolacion.Closest))
        Assert.Equal(0.0, g.GetZValue(New PointType(15, 5, 0), TipoInterpolacion.Closest))
        Assert.Equal(7.0, g.GetZValue(New PointType(25, 7, 0), TipoInterpolacion.Closest))
        ' An unknown field gives a message in the list instead of a grid.
        Assert.Equal("No existe el campo OTRO", Shape.RasterizaShape(base, New ArrayList From {"OTRO"}, 1, 1, TipoVariable.TipoSingle)(0))
    End Sub

    ' A shapefile in a folder with a dot; the search order's first record; a 32-bit BIL from
    ' Rasteriza written and read back keeps its values in place and a north-up BLW.
    <Fact>
    Public Sub DottedFolder_SearchOrder_And32BitBilRoundTrip()
        Dim dir As String = Path.GetDirectoryName(Zonas())
        ' The renamed folder ends in "v1.2", so a dot sits in the path before the file name and
        ' must not be taken for the extension.
        Directory.Move(dir, dir & "v1.2")
        Dim s As New Shape
        Assert.True(s.OpenRead(Path.Combine(dir & "v1.2", "zonas.shp")))
        ' With order {0,2,1} record 2 comes first and still gives "B" at (25,5).
        Assert.Equal("B", Trim(s.SacaAtributoPoligonosOrdenados(New PointType(25, 5, 0), {0, 2, 1})(1)))
        s.Close()

        ' 210002 is past the 16-bit limit of 32767, which is what makes the raster 32-bit.
        Dim base As String = Puntos({New Double() {0, 0, 210002}, New Double() {3, 2, 30}})
        Assert.True(s.OpenRead(base))
        ' Points at (0,0) and (3,2) with cell size 1; "SUMA" adds the values falling in each cell.
        Dim m As MapaBIL = s.Rasteriza(base & "R", 1, 1, "V", "SUMA", 1)
        s.Close()
        m.Escribe()
        m.Close()
        ' The fourth line of a world file is the Y cell size; -1 means rows run north to south.
        Assert.Equal(-1.0, Val(File.ReadAllLines(base & "R.BLW")(3)))
        m = New MapaBIL
        Assert.True(m.OpenRead(base & "R"))
        ' North-up puts y 0 in the bottom row, so point (0,0) is column 1, row 3.
        Assert.Equal(210002, m.GetPointRandom(1, 3))
        m.LeeMalla()
        Assert.Equal(210002.0, m.GetZ(0, 0, TipoInterpolacion.Closest))
        Assert.Equal(30.0, m.GetZ(3, 2, TipoInterpolacion.Closest))
        m.Close()
    End Sub

    ' A PolygonM file (the polygon records relabelled, their optional M values left out) answers
    ' point queries and rasterizes; table text with a plus sign reads back; a file with no
    ' records opens; a Z record writes the Z and M ranges of its own points.
    <Fact>
    Public Sub PolygonM_PlusSign_EmptyFile_ZRange()
        Dim base As String = Zonas()
        Dim shp() As Byte = File.ReadAllBytes(base & ".shp")
        Dim shx() As Byte = File.ReadAllBytes(base & ".shx")
        ' Byte 32 of both headers holds the shape type; 25 is PolygonM in the shapefile format.
        BitConverter.GetBytes(25).CopyTo(shp, 32)
        BitConverter.GetBytes(25).CopyTo(shx, 32)
        For k As Integer = 0 To 1
            ' Each SHX entry, from byte 100 and 8 bytes long, starts with a big-endian offset in
            ' 16-bit words; doubling it and adding the 8-byte record header reaches that record's
            ' shape type.
            BitConverter.GetBytes(25).CopyTo(shp, 2 * System.Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt32(shx, 100 + 8 * k)) + 8)
        Next
        File.WriteAllBytes(base & ".shp", shp)
        File.WriteAllBytes(base & ".shx", shx)
        Dim s As New Shape
        Assert.True(s.OpenRead(base))
        Assert.True(s.InsideShape(New PointType(2, 2, 0)))
        Assert.False(s.InsideShape(New PointType(5, 5, 0)))
        Assert.Equal("B", Trim(s.SacaAtributo(New PointType(25, 5, 0))(1)))
        s.Close()
        Assert.Empty(Shape.RasterizaShape(base, New ArrayList From {"VALOR"}, 1, 1, TipoVariable.TipoSingle))
        Dim g As New ModGRN(TipoVariable.TipoVacio)
        Assert.Equal("", g.ReadGRNFromFile(Path.GetDirectoryName(base) & "\" & "VALOR.grd"))
        Assert.Equal(7.0, g.GetZValue(New PointType(25, 7, 0), TipoInterpolacion.Closest))

        ' No LeeRecord call comes first, so both the replace and the read after reopening act on
        ' the record current right after opening.
        Assert.True(s.OpenReadWrite(base))
        Assert.True(s.ReplaceCurrentDBFRecord(s.CreateDBFRecord(32, {Nothing, "A+B", 4}, 2)))
        s.Close()
        Assert.True(s.OpenRead(base))
        Assert.Equal("A+B", Trim(s.GetCurrentValueOfField("NOMBRE")))
        Assert.Equal(4.0, s.GetCurrentValueOfField("VALOR"))
        s.Close()

        Dim vacio As String = Path.Combine(Nueva(), "vacio")
        s = New Shape
        ' Closing with no records still writes files that open.
        s.OpenCreate(vacio, TiposShape.Polygon, {Nothing, New DBFFieldDescriptor("V", "N"c, 8, 0)})
        s.Close()
        Assert.True(s.OpenRead(vacio))
        Assert.Equal(0, s.NumRecords)
        ' One slot in the order array for zero records gives Nothing.
        Assert.Null(s.SacaAtributoPoligonosOrdenados(New PointType(1, 1, 0), {0}))
        s.Close()

        Dim z As String = Path.Combine(Nueva(), "z")
        s = New Shape
        s.OpenCreate(z, TiposShape.MultiPointZ, {Nothing, New DBFFieldDescriptor("V", "N"c, 8, 0)})
        Dim r As New ShapeRecord(TiposShape.MultiPointZ)
        ' The z coordinate feeds the Z range and the second argument the M range, as the bytes
        ' checked below show.
        r.AddPoint(New PointType(1, 1, 5), 2)
        r.AddPoint(New PointType(2, 3, 7), 3)
        s.AddRecord(s.CreateDBFRecord(32, {Nothing, 1}, 1), r)
        s.Close()
        ' The record's Zmin and Zmax follow its two points at byte 180, and Mmin and Mmax its z values.
        Dim b() As Byte = File.ReadAllBytes(z & ".shp")
        ' A 100-byte file header, 8-byte record header, 4-byte type, 32-byte box, 4-byte count and
        ' two 16-byte points give 180; Zmin, Zmax and two z values add 32 more to reach Mmin at
        ' 212.
        Assert.Equal({5.0, 7.0, 2.0, 3.0}, {BitConverter.ToDouble(b, 180), BitConverter.ToDouble(b, 188), BitConverter.ToDouble(b, 212), BitConverter.ToDouble(b, 220)})
    End Sub

    ' Points to a BIL, summed and averaged per cell.
    <Fact>
    Public Sub RasterizaPoints()
        ' The first two points fall in the cell at the origin, so it sums 4 + 6 = 10 and averages
        ' 5.
        Dim base As String = Puntos({New Double() {0, 0, 4}, New Double() {0.2, 0.1, 6}, New Double() {3, 2, 10}})
        Dim s As New Shape
        Assert.True(s.OpenRead(base))
        ' "suma" in lower case works like "SUMA".
        Dim suma As MapaBIL = s.Rasteriza(base & "S", 1, 1, "V", "suma", 1)
        Dim media As MapaBIL = s.Rasteriza(base & "P", 1, 1, "V", "PROMEDIO", 1)
        ' "MAXIMO" gives Nothing, so no raster is made.
        Assert.Null(s.Rasteriza(base & "X", 1, 1, "V", "MAXIMO", 1))
        s.Close()
        Assert.Equal(5, suma.NCols)
        Assert.Equal(10.0, suma.GetZ(0, 0, TipoInterpolacion.Closest))
        Assert.Equal(10.0, suma.GetZ(3, 2, TipoInterpolacion.Closest))
        Assert.Equal(5.0, media.GetZ(0, 0, TipoInterpolacion.Closest))
        Assert.Equal(10.0, media.GetZ(3, 2, TipoInterpolacion.Closest))
        suma.Close()
        media.Close()
    End Sub
End Class
