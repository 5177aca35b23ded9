' Models one parametric earthquake scenario: a grid header, a focus, an origin, a magnitude,
' source constants and polygons that each select an attenuation model by index. Lee reads the
' binary record and Write writes the same field order back, after a grid header and a length
' value. GetIntensidad uses these fields with a caller-supplied list of attenuation models to give
' the central value or the dispersion at a point. Model indices are looked up in that list
' directly, so the list must be indexed the same way as the indices stored here.
#Region "Imports Statements"
Imports WELTEZO.FileTypes.ModGRN
Imports WELTEZO.FileTypes
Imports Crisis.Geometry
Imports Crisis.GeneralClasses
Imports Crisis.GeneralClasses.Clases
Imports Crisis.GeneralFunctions
Imports Crisis.GeneralFunctions.Enumerations
Imports WELTEZO.RandomFunctions
Imports Crisis.Attenuation.Attenuation
Imports System
Imports System.Math
Imports System.IO
#End Region
Public Class SismoParametrico
    Private mvarCabeza As New GridHeader
    Private mvarFoco As New ParamJB
    Private mvarOrigen As New PointType
    Private mvarMagnitud As Double = 0
    Private mvarTipoFuente As TipoSource = TipoSource.Areal
    Private mvarK1 As Double = 0
    Private mvarK2 As Double = 0
    ''' <summary>
    ''' Index 0 holds the model used outside every polygon. Index k from 1 to NumPolate holds the
    ''' model for polygon k.
    ''' </summary>
    Private mvarImo() As Integer
    ''' <summary>
    ''' This array is 1-based: slot 0 is never filled, so UBound equals the polygon count.
    ''' </summary>
    Private mvarPolate() As Poligono

    ''' <summary>
    ''' Deep-copies newsp: polygons are rebuilt vertex by vertex rather than shared. Slot 0 of the
    ''' polygon array stays Nothing, as it does in Lee.
    ''' </summary>
    Public Sub IgualaCon(ByVal newsp As SismoParametrico)
        mvarCabeza.IgualaGridHeaderCon(newsp.mvarCabeza)
        mvarFoco.IgualaCon(newsp.mvarFoco)
        mvarOrigen.IgualaCon(newsp.mvarOrigen)
        mvarMagnitud = newsp.mvarMagnitud
        mvarTipoFuente = newsp.mvarTipoFuente
        mvarK1 = newsp.mvarK1
        mvarK2 = newsp.mvarK2
        Dim NumTerm As Integer = UBound(newsp.mvarImo)
        ReDim mvarImo(NumTerm)
        For it As Integer = 0 To NumTerm
            mvarImo(it) = newsp.mvarImo(it)
        Next
        Dim NumPol As Integer = UBound(newsp.mvarPolate)
        ReDim mvarPolate(NumPol)
        For ip As Integer = 1 To NumPol
            mvarPolate(ip) = New Poligono(0)
            For iv As Integer = 1 To newsp.mvarPolate(ip).Nver
                mvarPolate(ip).AddVertice(iv, newsp.mvarPolate(ip).Vertice(iv))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Leaves both arrays Nothing until Lee or IgualaCon fills them. NumPolate reports 0 in that
    ''' state.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' A scenario without polygons, all of whose sites take newAttMod. The class keeps model
    ''' indices, not models, so newAttMod is model 1 of the list GetIntensidad receives (the
    ''' models of the file AddSismoPar writes to).
    ''' </summary>
    Public Sub New(ByVal grdHeader As GridHeader, ByVal foco As ParamJB, ByVal newOrigen As PointType, ByVal newAttMod As ModeloAtenuacion, _
                   ByVal newMag As Double, ByVal newTipo As TipoSource, ByVal newK1 As Double, ByVal newK2 As Double)
        mvarCabeza.IgualaGridHeaderCon(grdHeader)
        mvarFoco.IgualaCon(foco)
        mvarOrigen = New PointType(newOrigen)
        mvarMagnitud = newMag
        mvarTipoFuente = newTipo
        mvarK1 = newK1
        mvarK2 = newK2
        ' Zero polygons, so every site inside the grid falls back to mvarImo(0), which is model 1.
        ReDim mvarPolate(0), mvarImo(0)
        mvarImo(0) = 1
    End Sub

    Public Sub Close()
    End Sub
    ''' <summary>
    ''' Must be called with br placed at the grid header, and it reads fields in exactly the order
    ''' Write writes them.
    ''' </summary>
    Public Sub Lee(ByVal br As BinaryReader)
        Dim NumTerm As Integer
        Dim NumPolig As Integer
        Dim NumVert As Integer
        Dim CentroFoco As New PointType
        Dim vf1 As New PointType
        Dim vf2 As New PointType
        Dim vf3 As New PointType
        Dim TrianguloFoco As Triangulo
        Dim XCor As Double
        Dim YCor As Double

        mvarCabeza.ReadGridHeader(br, True)
        ' This first Int32 is discarded: NumPolig is read again below. In files from Write, this
        ' slot holds LengthHeader.
        NumPolig = br.ReadInt32
        mvarMagnitud = br.ReadDouble
        CentroFoco.x = br.ReadDouble
        CentroFoco.y = br.ReadDouble
        CentroFoco.z = br.ReadDouble
        vf1.x = br.ReadDouble
        vf1.y = br.ReadDouble
        vf1.z = br.ReadDouble
        vf2.x = br.ReadDouble
        vf2.y = br.ReadDouble
        vf2.z = br.ReadDouble
        vf3.x = br.ReadDouble
        vf3.y = br.ReadDouble
        vf3.z = br.ReadDouble
        TrianguloFoco = Triangulo.LlenaConVertices(vf1, vf2, vf3)

        ' Only the triangle and centre come from the file. The four numeric arguments are always
        ' 0, 0, 1 and 1.
        Me.mvarFoco = New ParamJB(TrianguloFoco, CentroFoco, 0.0, 0.0, 1.0, 1.0)

        mvarOrigen.x = br.ReadDouble
        mvarOrigen.y = br.ReadDouble
        mvarOrigen.z = br.ReadDouble

        mvarTipoFuente = br.ReadInt32
        mvarK1 = br.ReadDouble
        mvarK2 = br.ReadDouble

        ' The default model index, stored in slot 0 of mvarImo.
        NumTerm = br.ReadInt32
        NumPolig = br.ReadInt32
        ' Each polygon needs at least 8 bytes (vertex count plus model index), so a count that
        ' cannot fit in the remaining stream is rejected before ReDim allocates anything.
        CompruebaCantidad(br, NumPolig, 8)
        ReDim mvarPolate(NumPolig)
        ReDim mvarImo(NumPolig)
        mvarImo(0) = NumTerm
        For ip As Integer = 1 To NumPolig
            NumVert = br.ReadInt32
            ' Each vertex is two doubles, 16 bytes; z is set to 0.
            CompruebaCantidad(br, NumVert, 16)
            mvarPolate(ip) = New Poligono(NumVert)
            For iv As Integer = 1 To NumVert
                XCor = br.ReadDouble
                YCor = br.ReadDouble
                mvarPolate(ip).AddVertice(iv, New PointType(XCor, YCor, 0.0))
            Next
            mvarImo(ip) = br.ReadInt32
        Next


    End Sub

    ''' <summary>
    ''' Guards against corrupt counts. Negative counts always throw. On seekable streams, for
    ''' example 10 polygons need 80 bytes, so 50 bytes remaining throws. CLng keeps the product from
    ''' overflowing Integer.
    ''' </summary>
    Private Shared Sub CompruebaCantidad(ByVal br As BinaryReader, ByVal cantidad As Integer, ByVal bytesPorElemento As Long)
        If cantidad < 0 Then
            Throw New InvalidDataException("Invalid element count in AME file: " + cantidad.ToString)
        End If
        Dim s As Stream = br.BaseStream
        If s.CanSeek AndAlso CLng(cantidad) * bytesPorElemento > s.Length - s.Position Then
            Throw New InvalidDataException("Element count exceeds AME file size: " + cantidad.ToString)
        End If
    End Sub

    ''' <summary>
    ''' The BinaryWriter is not flushed or closed here, so fs stays owned by the caller.
    ''' </summary>
    Public Sub Write(ByVal fs As FileStream)
        Dim bw As New BinaryWriter(fs)
        Dim LengthHeader As Integer
        Dim i1 As Integer
        Dim i2 As Integer

        bw.Write(IDDefault)
        bw.Write(mvarCabeza.Nx)
        bw.Write(mvarCabeza.Ny)
        bw.Write(mvarCabeza.Xlo)
        bw.Write(mvarCabeza.Xhi)
        bw.Write(mvarCabeza.Ylo)
        bw.Write(mvarCabeza.Yhi)
        bw.Write(mvarCabeza.Zlo)
        bw.Write(mvarCabeza.Zhi)
        ' LengthHeader is HeaderLength plus 160 fixed bytes, plus for each polygon 8 bytes and 16
        ' bytes per vertex. One polygon with 4 vertices gives HeaderLength + 232.
        LengthHeader = HeaderLength
        LengthHeader += 4
        LengthHeader += 8
        LengthHeader += 3 * 8
        LengthHeader += 3 * 3 * 8
        LengthHeader += 3 * 8
        LengthHeader += 4
        LengthHeader += 2 * 8
        LengthHeader += 4
        LengthHeader += 4
        For i1 = 1 To NumPolate
            LengthHeader += 4
            ' Me(i1) is the default property NumVertices, the vertex count of polygon i1.
            For i2 = 1 To Me(i1)
                LengthHeader += 2 * 8
            Next
            LengthHeader += 4
        Next

        bw.Write(LengthHeader)
        bw.Write(mvarMagnitud)
        bw.Write(Foco.Centro.x)
        bw.Write(Foco.Centro.y)
        bw.Write(Foco.Centro.z)
        For i1 = 1 To 3
            bw.Write(Foco.VectorUnitario(i1).x)
            bw.Write(Foco.VectorUnitario(i1).y)
            bw.Write(Foco.VectorUnitario(i1).z)
        Next
        bw.Write(Origen.x)
        bw.Write(Origen.y)
        bw.Write(Origen.z)
        bw.Write(mvarTipoFuente)
        bw.Write(mvarK1)
        bw.Write(mvarK2)
        bw.Write(mvarImo(0))
        bw.Write(NumPolate)
        ' Each polygon is written as its vertex count, its x and y pairs, then its model index,
        ' the layout Lee reads back.
        For i1 = 1 To NumPolate
            bw.Write(Me(i1))
            For i2 = 1 To Me(i1)
                bw.Write(mvarPolate(i1).Vertice(i2).x)
                bw.Write(mvarPolate(i1).Vertice(i2).y)
            Next
            bw.Write(mvarImo(i1))
        Next
    End Sub

    ''' <summary>
    ''' Atmod is indexed directly by the stored model numbers, and Periodos is indexed by numint.
    ''' </summary>
    Public Function GetIntensidad(ByVal posicion As PointType, ByVal numint As Integer, ByVal nummoment As Integer, ByVal Atmod() As ModeloAtenuacion, ByVal Periodos() As Double) As Double
        Dim prof As Double
        Dim it As Integer
        Dim rd As Double
        Dim inpol As Integer
        Dim posrel As PointType
        Dim varAleat As VariableAleatoria
        If mvarCabeza.InsideGrid(posicion) Then

            ' Distances and depth use the position relative to the origin, while the polygon test
            ' below uses the raw position.
            posrel = New PointType(posicion.KiloNormaliza(mvarOrigen))


            inpol = Poligono.InsideArrayOfPolygons(posicion, mvarPolate, False)

            ' A result of 0 or less means no polygon contains the point. For example, a point in
            ' polygon 2 uses Atmod(mvarImo(2)), and a point outside all polygons uses
            ' Atmod(mvarImo(0)).
            If inpol <= 0 Then
                it = mvarImo(0)
            Else
                it = mvarImo(inpol)
            End If
            rd = mvarFoco.SacaRDCalaca(mvarTipoFuente, mvarK1, mvarK2, _
                                            Atmod(it).TipoDis, posrel, mvarMagnitud, TipoDistancia.JoynerBoore, True)
            prof = mvarFoco.SacaProf(posrel)
            varAleat = Atmod(it).Calaca(Periodos(numint), mvarMagnitud, rd, prof)
            varAleat.Tipo = TipoDistribucion.Normal

            ' Moment 1 is the central value and moment 2 the dispersion. Any other moment throws,
            ' but only for points inside the grid.
            Select Case nummoment
                Case 1
                    Return varAleat.Central
                Case 2
                    Return varAleat.Dispersion
                Case Else
                    Throw New Exception("No hay momentos mayores a 2 en sismo paramétrico")
            End Select
        Else
            ' Points outside the grid return 0 without checking nummoment.
            Return 0
        End If
    End Function

    Public ReadOnly Property Encabezado() As GridHeader
        Get
            Return mvarCabeza
        End Get
    End Property

    Public ReadOnly Property NumPolate() As Integer
        Get
            If mvarPolate Is Nothing Then Return 0
            ' Because slot 0 is unused, UBound is the number of polygons, and it is 0 for a
            ' scenario with none.
            Return UBound(mvarPolate)
        End Get
    End Property
    Default Public ReadOnly Property NumVertices(ByVal polygonIndex As Integer) As Integer
        Get
            ' Indices above NumPolate, or a scenario with no polygons, return 0 instead of
            ' throwing.
            If NumPolate <= 0 Or polygonIndex > NumPolate Then Return 0
            Return mvarPolate(polygonIndex).Nver
        End Get
    End Property

    Public ReadOnly Property Magnitud() As Double
        Get
            Return mvarMagnitud
        End Get
    End Property

    Public ReadOnly Property Foco() As ParamJB
        Get
            Return mvarFoco
        End Get
    End Property

    Public ReadOnly Property Origen() As PointType
        Get
            Return mvarOrigen
        End Get
    End Property

    Public ReadOnly Property TipoFuente() As TipoSource
        Get
            Return mvarTipoFuente
        End Get
    End Property

    Public ReadOnly Property K1() As Double
        Get
            Return mvarK1
        End Get
    End Property

    Public ReadOnly Property K2() As Double
        Get
            Return mvarK2
        End Get
    End Property

    ''' <summary>
    ''' Index 0 returns the default model. Indices 1 to NumPolate return the model for each polygon.
    ''' </summary>
    Public ReadOnly Property Imo(ByVal index As Integer) As Integer
        Get
            Return mvarImo(index)
        End Get
    End Property

    ''' <summary>
    ''' Grows by 8 bytes per intensity. For example, 3 intensities give 280 + 24 = 304.
    ''' </summary>
    Public Shared ReadOnly Property LongitudEnBytes(ByVal numIntensities As Integer) As Long
        Get
            Return 35 * 8 + numIntensities * 8
        End Get
    End Property

End Class
