Option Strict On
Option Explicit On 
Option Infer Off


Imports System.Drawing
Imports System.IO

''' <summary>
''' Header of a regular grid of Nx by Ny nodes whose first and last nodes lie on Xlo/Xhi and
''' Ylo/Yhi. Grid indices used below are 1-based.
''' </summary>
<Serializable(), CLSCompliant(True)> _
Public Class GridHeader

    Public Function ToBoundingBox() As Crisis.Geometry.BoundingBox
    '*********************************************************
    ' Purpose: Convierte un GridHeader en un BoundingBox
    '*********************************************************

        Return New Crisis.Geometry.BoundingBox(Xlo, Xhi, Ylo, Yhi)

    End Function

    ' ID is used to distinguish between surfer format grid header
    ' and our grid header
    Public ID() As Byte = {CByte(Asc("D")), CByte(Asc("S")), CByte(Asc("B")), CByte(Asc("B"))}

    Private mvarNx As Short
    Private mvarNy As Short
    Private mvarXlo, mvarXhi, mvarYlo, mvarYhi As Double
    Private mvarZlo, mvarZhi As Double


    Public ReadOnly Property Dx() As Double
    '*********************************************************
    ' Purpose:  Propiedad Dx. La autoreferenciamos y leemos
    '           el valor.
    '*********************************************************
        Get
            ' Both ends are nodes, so Nx nodes span Nx-1 intervals: Xlo 0, Xhi 10 and Nx 11 give
            ' Dx 1. An Nx of 1 divides by zero and gives an infinite or NaN spacing, not an error.
            Dx = (mvarXhi - mvarXlo) / (mvarNx - 1)
        End Get
    End Property

    Public ReadOnly Property Dy() As Double
    '*********************************************************
    ' Purpose:  Propiedad Dy. La autoreferenciamos y leemos
    '           el valor.
    '*********************************************************
        Get
            Dy = (mvarYhi - mvarYlo) / (mvarNy - 1)
        End Get
    End Property

    Public ReadOnly Property Xlo() As Double
    '*********************************************************
    ' Purpose:  Propiedad Xlo. La autoreferenciamos y leemos
    '           el valor.
    '*********************************************************
        Get
            Xlo = mvarXlo
        End Get
    End Property

    Public ReadOnly Property Xhi() As Double
    '*********************************************************
    ' Purpose:  Propiedad Xhi. La autoreferenciamos y leemos
    '           el valor.
    '*********************************************************
        Get
            Xhi = mvarXhi
        End Get
    End Property

    Public ReadOnly Property Ylo() As Double
    '*********************************************************
    ' Purpose:  Propiedad Ylo. La autoreferenciamos y leemos
    '           el valor.
    '*********************************************************
        Get
            Ylo = mvarYlo
        End Get
    End Property

    Public ReadOnly Property Yhi() As Double
    '*********************************************************
    ' Purpose:  Propiedad Yhi. La autoreferenciamos y leemos
    '           el valor.
    '*********************************************************
        Get
            Yhi = mvarYhi
        End Get
    End Property

    Public ReadOnly Property Nx() As Short
    '*********************************************************
    ' Purpose:  Propiedad Nx. La autoreferenciamos y leemos
    '           el valor.
    '*********************************************************
        Get
            Nx = mvarNx
        End Get
    End Property

    Public ReadOnly Property Ny() As Short
    '*********************************************************
    ' Purpose:  Propiedad Ny. La autoreferenciamos y leemos
    '           el valor.
    '*********************************************************
        Get
            Ny = mvarNy
        End Get
    End Property

    Public ReadOnly Property Zlo() As Double
    '*********************************************************
    ' Purpose:  Propiedad Zlo. La autoreferenciamos y leemos
    '           el valor.
    '*********************************************************
        Get
            Zlo = mvarZlo
        End Get
    End Property

    Public ReadOnly Property Zhi() As Double
    '*********************************************************
    ' Purpose:  Propiedad Zhi. La autoreferenciamos y leemos
    '           el valor.
    '*********************************************************
        Get
            Zhi = mvarZhi
        End Get
    End Property

    Public ReadOnly Property Ancho() As Double
    '*********************************************************
    ' Purpose:  Propiedad Ancho. La autoreferenciamos y leemos
    '           el valor.
    '*********************************************************
        Get
            ' Absolute value, so the width is positive even when Xhi is below Xlo.
            Ancho = Math.Abs(Xhi - Xlo)
        End Get
    End Property

    Public ReadOnly Property Alto() As Double
    '*********************************************************
    ' Purpose:  Propiedad Alto. La autoreferenciamos y leemos
    '           el valor.
    '*********************************************************
        Get
            Alto = Math.Abs(Yhi - Ylo)
        End Get
    End Property


    Public ReadOnly Property AnchoEnMetros() As Double
    '*********************************************************
    ' Purpose:  Calcula el ancho en metros de la malla 
    '
    ' Comments:  
    '      Las coordenadas x e y deben estar en grados  
    '*********************************************************

        Get
            ' The width is taken along the mean latitude of the grid.
            Dim PtoMedio As Double = (Ylo + Yhi) / 2
            Dim Punto1 As New Crisis.Geometry.PointType(mvarXlo, PtoMedio, 0)
            Dim Punto2 As New Crisis.Geometry.PointType(mvarXhi, PtoMedio, 0)

            AnchoEnMetros = Punto2.KiloNormaliza(Punto1).x * 1000

        End Get
    End Property

    Public ReadOnly Property AltoEnMetros() As Double
    '*********************************************************
    ' Purpose:  Calcula el alto en metros de la malla 
    '
    ' Comments:  
    '      Las coordenadas x e y deben estar en grados  
    '*********************************************************

        Get
            Dim Punto1 As New Crisis.Geometry.PointType(mvarYlo, 0, 0)
            Dim Punto2 As New Crisis.Geometry.PointType(mvarYhi, 0, 0)

            AltoEnMetros = Punto2.KiloNormaliza(Punto1).x * 1000


        End Get
    End Property

    Public Sub SetZhi(ByVal newZhi As Double)
        mvarZhi = newZhi
    End Sub

    Public Sub SetZlo(ByVal newZlo As Double)
        mvarZlo = newZlo
    End Sub


    ''' <summary>
    ''' Copies sizes and extents only; ID keeps its own value.
    ''' </summary>
    Public Sub IgualaGridHeaderCon(ByVal H As GridHeader)
    '*********************************************************
    ' Purpose: Iguala dos gridHeader
    '*********************************************************
        mvarNx = H.mvarNx
        mvarNy = H.mvarNy
        mvarXlo = H.mvarXlo
        mvarXhi = H.mvarXhi
        mvarYlo = H.mvarYlo
        mvarYhi = H.mvarYhi
        mvarZlo = H.mvarZlo
        mvarZhi = H.mvarZhi

    End Sub

    ''' <summary>
    ''' Only the first ID byte is zeroed; the other three keep their values.
    ''' </summary>
    Public Sub ClearGridHeader()
        'Inicializa el gridheader
        Me.ID(0) = 0
        mvarNx = 0
        mvarNy = 0
        mvarXlo = 0
        mvarXhi = 0
        mvarYlo = 0
        mvarYhi = 0
        mvarZlo = 0
        mvarZhi = 0
    End Sub

    Public Sub FillGridHeader(ByVal newNx As Short, ByVal newNy As Short, ByVal newXlo As Double, _
                              ByVal newXhi As Double, ByVal newYlo As Double, ByVal newYhi As Double, _
                              ByVal newZlo As Double, ByVal newZhi As Double)
        'Rellena el gridheader
        mvarNx = newNx
        mvarNy = newNy
        mvarXlo = newXlo
        mvarXhi = newXhi
        mvarYlo = newYlo
        mvarYhi = newYhi
        mvarZlo = newZlo
        mvarZhi = newZhi

    End Sub

    Public Sub FillGridHeaderDeltaConstante(ByVal Longmax As Double, ByVal Longmin As Double,
                                            ByVal Lamax As Double, ByVal Lamin As Double,
                                            ByVal Dmalla As Single)

        ' The node count is rounded down and the upper bound recomputed, so the spacing is exactly
        ' Dmalla and Xhi never passes Longmax. For example, Longmin 0, Longmax 10.5 and Dmalla 2
        ' give Nx 6 and Xhi 10. Maximum comes before minimum in the arguments, and CShort throws
        ' past 32767 nodes.
        mvarNx = CShort(Int((Longmax - Longmin) / Dmalla) + 1)
        mvarNy = CShort(Int((Lamax - Lamin) / Dmalla) + 1)
        mvarXlo = Longmin
        mvarXhi = mvarXlo + Dmalla * (mvarNx - 1)
        mvarYlo = Lamin
        mvarYhi = mvarYlo + Dmalla * (mvarNy - 1)
        mvarZlo = 0.0
        mvarZhi = 0.0

    End Sub

    ''' <summary>
    ''' The four ID bytes are read only in SurferMode. Otherwise the reader must already be at Nx
    ''' and ID keeps its previous value. All values are read little-endian, as BinaryReader does.
    ''' </summary>
    Public Sub ReadGridHeader(ByVal br As BinaryReader, Optional ByVal SurferMode As Boolean = False)
        If SurferMode Then
            ID(0) = br.ReadByte
            ID(1) = br.ReadByte
            ID(2) = br.ReadByte
            ID(3) = br.ReadByte
        End If

        mvarNx = br.ReadInt16
        mvarNy = br.ReadInt16
        mvarXlo = br.ReadDouble
        mvarXhi = br.ReadDouble
        mvarYlo = br.ReadDouble
        mvarYhi = br.ReadDouble
        mvarZlo = br.ReadDouble
        mvarZhi = br.ReadDouble

    End Sub

    Public Function SacaIndices(ByVal Punto As Crisis.Geometry.PointType, ByVal Metodo As TipoInterpolacion) As Point
    '*********************************************************
    ' Purpose: Devuelve las coordenadas del punto en la malla
    '          El LowerBound tiene en cuenta que el
    '          punto no puede caerse de la malla
    '
    ' Comments:  
    '           Rows : vertical coordinates
    '           Columns : horizontal coordinates 
    '*********************************************************

        Dim icolumn, irow As Integer
        Dim col, row As Double
        Dim Result As Point

        ' Fractional 1-based index: with Xlo 0 and Dx 1, x 3.7 gives col 4.7.
        col = (Punto.x - Xlo) / (Dx) + 1.0
        row = (Punto.y - Ylo) / (Dy) + 1.0

        Select Case Metodo

            ' Floor, then clamp to 1..Nx-1 so that index+1 is still a node when Nx is at least 2.
            ' A point on Xhi (col 11 with Nx 11) becomes 10.
            Case TipoInterpolacion.LowerBounds
                icolumn = CInt(Int(col))
                irow = CInt(Int(row))
                icolumn = Math.Max(icolumn, 1)
                icolumn = Math.Min(icolumn, (Nx - 1))
                irow = Math.Max(irow, 1)
                irow = Math.Min(irow, (Ny - 1))

            ' CInt rounds to nearest, halves to even, then the result is clamped to 1..Nx, so 4.7
            ' gives 5.
            Case TipoInterpolacion.Closest
                icolumn = CInt(col)
                irow = CInt(row)
                icolumn = Math.Max(icolumn, 1)
                icolumn = Math.Min(icolumn, Nx)
                irow = Math.Max(irow, 1)
                irow = Math.Min(irow, Ny)

            Case TipoInterpolacion.BiCuadratic
                icolumn = CInt(Int(col))
                irow = CInt(Int(row))
                icolumn = Math.Max(icolumn, 1)
                icolumn = Math.Min(icolumn, (Nx - 1))
                irow = Math.Max(irow, 1)
                irow = Math.Min(irow, (Ny - 1))

        End Select

        ' Any other Metodo leaves both indices at 0.
        Result.X = icolumn
        Result.Y = irow
        Return Result


    End Function

    Public Function GetCoordinates(ByVal ICol As Integer, ByVal JRow As Integer) As Crisis.Geometry.PointType
    '*********************************************************
    ' Purpose: Coordenadas de la malla
    '*********************************************************

        Dim Coordinates As New Crisis.Geometry.PointType(0, 0, 0)

        ' Inverse of SacaIndices: index 1 maps to Xlo. Indices outside 1..Nx are not clamped and
        ' give points outside the grid.
        Coordinates.x = mvarXlo + Dx * (ICol - 1)
        Coordinates.y = mvarYlo + Dy * (JRow - 1)
        Return Coordinates

    End Function

    ''' <summary>
    ''' The product of the two distances is at most zero only between the bounds. Endpoints
    ''' therefore count as inside, and the order of Xlo and Xhi does not matter.
    ''' </summary>
    Public Function InsideX(ByVal X As Double) As Boolean
    '*********************************************************
    ' Purpose:  Devuelve True si la X est dentro de la malla 
    '           contando los extremos izquierdo y derecho
    '*********************************************************

        If (X - mvarXlo) * (X - mvarXhi) > 0 Then Return False

        Return True

    End Function

    Public Function InsideY(ByVal Y As Double) As Boolean
    '*********************************************************
    ' Purpose:  Devuelve True si la Y est dentro de la malla 
    '           contando los extremos izquierdo y derecho
    '*********************************************************

        If (Y - mvarYlo) * (Y - mvarYhi) > 0 Then Return False

        Return True

    End Function

    Public Function InsideGrid(ByVal Coordinates As Crisis.Geometry.PointType) As Boolean
    '*********************************************************
    ' Purpose:  Devuelve True si las coordenadas están dentro
    '           de la malla contando los extremos izquierdo y derecho
    '*********************************************************

        If Not InsideX(Coordinates.x) Then Return False
        If Not InsideY(Coordinates.y) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Includes the 4 ID bytes: 4 + 2 + 2 + 6 * 8 = 56, while ReadGridHeader without SurferMode
    ''' reads 52. The trailing * 8 \ 8 leaves the value unchanged.
    ''' </summary>
    Public Shared Function LongitudEnBytes() As Long
    '*********************************************************
    ' Purpose: Devuelve la longitud en bytes de la estructura
    '*********************************************************

        Return (4 + 2 + 2 + 6 * 8) * 8 \ 8
    End Function
End Class
