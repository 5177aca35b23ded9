Imports Crisis.Geometry

Namespace Clases
    ''' <summary>
    ''' Malla de cálculo de los mapas de amenaza: Nlo por Nla nodos de (Loi, Lai) a (Lof, Laf),
    ''' grados de longitud y latitud, igual que los nodos de un ModGRN.
    ''' </summary>
    Public Class MallaCalculo
        Public Nlo, Nla As Integer
        Public Loi, Lof, Lai, Laf As Double

        Public Sub New(ByVal newNlo As Integer, ByVal newNla As Integer, ByVal newLoi As Double, ByVal newLof As Double, ByVal newLai As Double, ByVal newLaf As Double)
            Nlo = newNlo : Nla = newNla : Loi = newLoi : Lof = newLof : Lai = newLai : Laf = newLaf
        End Sub

        ''' <summary>
        ''' Nodo (i, j), i de 1 a Nlo y j de 1 a Nla.
        ''' </summary>
        Public ReadOnly Property LongLat(ByVal i As Integer, ByVal j As Integer) As PointType
            Get
                Return New PointType(Loi + (i - 1) * If(Nlo > 1, (Lof - Loi) / (Nlo - 1), 0), Lai + (j - 1) * If(Nla > 1, (Laf - Lai) / (Nla - 1), 0), 0)
            End Get
        End Property
    End Class
End Namespace
