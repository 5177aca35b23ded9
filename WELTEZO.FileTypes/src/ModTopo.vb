Option Strict On

Imports Crisis.Geometry

''' <summary>
''' Elevation model held as a BIL raster (.BIL with its .HDR and .BLW) under a base name. Altitudes
''' come in the model's own units; points off the model give NaN.
''' </summary>
<Serializable(), CLSCompliant(True)> _
Public Class ModTopo
    Private Mapa As New MapaBIL
    ''' <summary>
    ''' Nodes and limits of the model, the first and last cell centres on each axis.
    ''' </summary>
    Public GeneralHeader As GridHeader

    ''' <summary>
    ''' Reads the whole raster into memory. The map stays open, since MapaBIL.Close empties it.
    ''' </summary>
    Public Sub New(ByVal baseName As String)
        If Not Mapa.OpenRead(baseName) Then Throw New IO.IOException("Cannot read the elevation model " & baseName)
        Mapa.LeeMalla()
        GeneralHeader = Mapa.GenerateSurferHead()
    End Sub

    Public Function SacaAltitud(ByVal P As PointType, ByVal interp As TipoInterpolacion) As Double
        If Not Mapa.Inside(P.x, P.y) Then Return Double.NaN
        Return Mapa.GetZ(P.x, P.y, interp)
    End Function
End Class
