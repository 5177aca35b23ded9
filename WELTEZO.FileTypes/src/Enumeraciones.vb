Option Strict On
Option Explicit On 


<Serializable(), CLSCompliant(True)> _
Public Module Enumeraciones

    <Serializable(), CLSCompliant(True)> _
    Public Enum TipoVariable
        TipoVacio = 0
        TipoByte = 1
        TipoShort = 2
        TipoInteger = 3
        TipoSingle = 4
        TipoDouble = 5
        TipoLong = 6
    End Enum

    ''' <summary>
    ''' Len of a value gives the storage size of its type: Double and Long 8, Integer and Single 4,
    ''' Short 2. Byte is fixed at 1, and TipoVacio or any unlisted value gives 0.
    ''' </summary>
    Public Function TamañoEnBytes(ByVal tv As TipoVariable) As Long
        '*********************************************************
        ' Purpose:  Devuelve la longitud en bytes de distintos
        '           tipos de variables del sistema
        '*********************************************************

        Dim retValue As Long = 0

        Select Case tv
            Case TipoVariable.TipoByte
                retValue = 1
            Case TipoVariable.TipoDouble
                retValue = Len(Double.MaxValue)
            Case TipoVariable.TipoInteger
                retValue = Len(Integer.MaxValue)
            Case TipoVariable.TipoLong
                retValue = Len(Long.MaxValue)
            Case TipoVariable.TipoShort
                retValue = Len(Short.MaxValue)
            Case TipoVariable.TipoSingle
                retValue = Len(Single.MaxValue)
            Case Else
                retValue = 0
        End Select

        TamañoEnBytes = retValue
    End Function
End Module

''' <summary>
''' How a grid is read at a point: LowerBounds takes the node below and to the left, Closest the
''' nearest node, BiCuadratic interpolates among the four nodes around the point.
''' </summary>
<Serializable(), CLSCompliant(True)> _
Public Enum TipoInterpolacion
    LowerBounds = 1
    Closest = 2
    BiCuadratic = 3
End Enum

''' <summary>
''' Shapefile shape type codes.
''' </summary>
<Serializable(), CLSCompliant(True)> _
Public Enum TiposShape
    Point = 1
    PolyLine = 3
    Polygon = 5
    MultiPoint = 8
    PointZ = 11
    PolyLineZ = 13
    PolygonZ = 15
    MultiPointZ = 18
    PolygonM = 25
End Enum
