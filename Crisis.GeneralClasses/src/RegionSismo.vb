Imports Crisis.Geometry
Imports Crisis.GeneralFunctions

Namespace Clases
    ''' <summary>
    ''' Región sísmica: PolAte(1 a Npolate) son los polígonos de atenuación, Imo(i) el modelo de
    ''' atenuación del polígono i e Imo(0) el de fuera de todos; TipoFuente, Rrup_K1 y Rrup_K2 dan
    ''' la ruptura (ParamJB.SacaRDCalaca).
    ''' </summary>
    Public Class RegionSismo
        Public Npolate As Integer
        Public PolAte() As Poligono
        Public Imo() As Integer
        Public TipoFuente As TipoSource
        Public Rrup_K1, Rrup_K2 As Double
    End Class
End Namespace
