''' <summary>
''' Carpetas makes a fresh temporary folder per call and writes a small known 16-bit BIL, and
''' GridTests writes GRN, BIL and ModTopo grids there and reads them back. Each test checks headers,
''' single cells and every lookup method against numbers worked by hand, since cell values follow 10
''' times the column plus the row.
''' </summary>
Public Module Carpetas
    ''' <summary>A fresh folder for the files a test writes.</summary>
    Public Function Nueva() As String
        ' The GUID in "N" form has no hyphens, so each call gives a new name and tests never share
        ' files.
        Dim d As String = Path.Combine(Path.GetTempPath(), "wft" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>A 4 x 3 16-bit BIL whose cell (c, r) holds 10c + r, top-left centre (100, 50), 10 by 5, north-up.</summary>
    Public Sub EscribeBIL(ByVal base As String)
        Dim b As New MapaBIL
        ' Cells are 10 wide and 5 high with a negative DY, so rows run south: row centres at y 50,
        ' 45 and 40, column centres at x 100 to 130.
        b.LlenaHeaders("I", 3, 4, 16, 100.0, 50.0, 10.0, -5.0)
        b.OpenCreate(base)
        For c As Integer = 1 To 4
            For r As Integer = 1 To 3
                b.PutPoint(c, r, 10 * c + r)
            Next
        Next
        ' Cell (1,1) becomes 11 + 5 = 16, the value the tests read back for it.
        b.AddToPoint(1, 1, 5)
        b.Escribe()
        b.Close()
    End Sub
End Module

Public Class GridTests
    ' A GRN written and read back; in-memory and from-file lookups agree for every method.
    <Fact>
    Public Sub GrnRoundTripAndLookups()
        ' Nodes run 5 across 0..8 and 4 up 10..16, both 2 apart; 1e20 and -1e20 are only the
        ' starting Z range.
        Dim g As New ModGRN(TipoVariable.TipoSingle, 5, 4, 0, 8, 10, 16, 1.0E+20, -1.0E+20)
        For i As Integer = 1 To 5
            For j As Integer = 1 To 4
                g.SetZValue(i, j, 10 * i + j)
            Next
        Next
        Dim arch As String = Path.Combine(Nueva(), "malla.grd")
        g.WriteGRNToFile(arch)

        Dim h As GridHeader = ModGRN.GetHeaderFromFile(arch)
        Assert.Equal(5S, h.Nx)
        Assert.Equal(11.0, h.Zlo)
        ' The header carries 11 and 54, the smallest and largest of 10i + j, not the range passed
        ' at construction.
        Assert.Equal(54.0, h.Zhi)
        Dim r As New ModGRN(TipoVariable.TipoVacio)
        Assert.Equal("", r.ReadGRNFromFile(arch))
        Assert.Equal(TipoVariable.TipoSingle, r.Tipo)
        ' SetFile is needed before the GetZValueFromBinary lookups below.
        r.SetFile(arch)

        ' P sits at fractional node (2.6, 2.7): the lower node (2,2) holds 22, the closest (3,3)
        ' holds 33, and as the values are linear, interpolation gives 26 + 2.7 = 28.7.
        Dim P As New PointType(3.2, 13.4, 0)
        Assert.Equal(22.0, r.GetZValue(P, TipoInterpolacion.LowerBounds))
        Assert.Equal(33.0, r.GetZValue(P, TipoInterpolacion.Closest))
        Assert.Equal(28.7, r.GetZValue(P, TipoInterpolacion.BiCuadratic), 4)
        Dim esquina As New PointType(8, 16, 0)
        ' The far corner is node (5,4) = 54; interpolation there must not reach past the last
        ' node.
        Assert.Equal(54.0, r.GetZValue(esquina, TipoInterpolacion.BiCuadratic), 4)
        For Each m As TipoInterpolacion In {TipoInterpolacion.LowerBounds, TipoInterpolacion.Closest, TipoInterpolacion.BiCuadratic}
            Assert.Equal(r.GetZValue(P, m), r.GetZValueFromBinary(P, m), 4)
            Assert.Equal(r.GetZValue(esquina, m), r.GetZValueFromBinary(esquina, m), 4)
        Next

        Assert.Equal(New Point(3, 3), r.SacaIndices(P, TipoInterpolacion.Closest))
        Dim c As PointType = r.GetCoordinates(3, 3)
        Assert.Equal(4.0, c.x)
        Assert.Equal(14.0, c.y)
        ' x 8.5 lies past the last node at 8.
        Assert.False(r.InsideGrid(New PointType(8.5, 12, 0)))
    End Sub

    ' A BIL written with its .HDR/.BLW and read back, by cell, straight from the file and interpolated.
    <Fact>
    Public Sub BilRoundTrip()
        Dim base As String = Path.Combine(Nueva(), "dem")
        EscribeBIL(base)
        Dim m As New MapaBIL
        Assert.True(m.OpenRead(base))
        Assert.Equal(4, m.NCols)
        Assert.Equal(3, m.NRows)
        Assert.Equal(-5.0, m.DY)
        Assert.Equal(CShort(23), m.GetPointRandom(2, 3))
        m.LeeMalla()
        Assert.Equal(CShort(16), m.GetPoint(1, 1))
        Assert.Equal(16.0, m.GetZ(100, 50, TipoInterpolacion.Closest))
        Assert.Equal(43.0, m.GetZ(130, 40, TipoInterpolacion.Closest))
        ' (115, 47.5) lies midway between cells 21, 31, 22 and 32, whose mean is 26.5.
        Assert.Equal(26.5, m.GetZ(115, 47.5, TipoInterpolacion.BiCuadratic), 6)
        Assert.Equal(-100000.0, m.GetZ(90, 50, TipoInterpolacion.Closest))
        m.Close()
        Assert.False(New MapaBIL().OpenRead(base & "x"))
    End Sub

    ' A GRN read whole leaves its file free; a 16-bit BIL whose header declares big-endian (M)
    ' order, with its bytes to match, gives the same cells.
    <Fact>
    Public Sub GrnFileReleased_BigEndianBil()
        Dim arch As String = Path.Combine(Nueva(), "malla.grd")
        Dim g As New ModGRN(TipoVariable.TipoSingle, 2, 2, 0, 1, 0, 1, 0, 0)
        g.WriteGRNToFile(arch)
        Assert.Equal("", New ModGRN(TipoVariable.TipoVacio).ReadGRNFromFile(arch))
        ' FileShare.None throws IOException while any handle is open, so this empty block proves
        ' the read closed the file.
        Using f As New FileStream(arch, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using

        Dim base As String = Path.Combine(Nueva(), "dem")
        EscribeBIL(base)
        Dim datos() As Byte = File.ReadAllBytes(base & ".BIL")
        ' Swapping each byte pair turns the little-endian 16-bit values into big-endian.
        For k As Integer = 0 To datos.Length - 2 Step 2
            Array.Reverse(datos, k, 2)
        Next
        File.WriteAllBytes(base & ".BIL", datos)
        File.WriteAllText(base & ".HDR", File.ReadAllText(base & ".HDR").Replace("BYTEORDER     I", "BYTEORDER     M"))
        Dim m As New MapaBIL
        Assert.True(m.OpenRead(base))
        m.LeeMalla()
        Assert.Equal(CShort(16), m.GetPoint(1, 1))
        Assert.Equal(CShort(43), m.GetPoint(4, 3))
        m.Close()
    End Sub

    ' Altitudes over a BIL elevation model, NaN off it.
    <Fact>
    Public Sub ModTopoAltitudes()
        Dim base As String = Path.Combine(Nueva(), "topo")
        EscribeBIL(base)
        Dim t As New ModTopo(base)
        Assert.Equal(4S, t.GeneralHeader.Nx)
        Assert.Equal(40.0, t.GeneralHeader.Ylo)
        Assert.Equal(50.0, t.GeneralHeader.Yhi)
        Assert.True(t.GeneralHeader.InsideGrid(New PointType(115, 47.5, 0)))
        Assert.Equal(26.5, t.SacaAltitud(New PointType(115, 47.5, 0), TipoInterpolacion.BiCuadratic), 6)
        Assert.Equal(43.0, t.SacaAltitud(New PointType(129, 41, 0), TipoInterpolacion.Closest))
        ' x 131 is past the last column centre at 130.
        Assert.True(Double.IsNaN(t.SacaAltitud(New PointType(131, 45, 0), TipoInterpolacion.Closest)))
        Assert.Throws(Of IOException)(Function() New ModTopo(base & "x"))
    End Sub
End Class
