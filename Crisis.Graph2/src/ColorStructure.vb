''' <summary>
''' Estructura para transformar valores de punto flotante a colores
''' </summary>
''' <remarks>
''' Presenta un método que al pasarle un valor calcula su color respectivo interpolando
''' El usuario debe especificar los colores a usar para ciertos valores normalizados (entre 0 y 1).
''' Los valores entre 0 y el primer color especificado se interpolaran con el primer color y los
''' primeros color especificado. Lo mismo con los valores entre el último valor normalizado y 1.
''' </remarks>
<System.CLSCompliant(True)> Public Class ColorStructure

    ''' <summary>
    ''' Both arrays are one-based and slot 0 is unused. Zrel must rise and end at 1 so the
    ''' search in GetColor stops inside the array.
    ''' </summary>
    Private MatColor() As Color 'Colores a interpolar: representan el espectro cromático a interpolar
    Private Zrel() As Double 'Valores normalizados respectivos
    '.............................................................................................
    Private mvarOpacidad As Byte = 255 'Para definir opacidad de los colores en el espectro cromático

    ''' <summary>
    ''' Copies entries 1 to UBound(newZrel), so newMat needs at least that many.
    ''' </summary>
    Public Sub New(ByVal newMat() As Color, ByVal newZrel() As Double)
        Dim Nrels As Integer = UBound(newZrel)
        ReDim MatColor(Nrels), Zrel(Nrels)
        For i As Integer = 1 To Nrels
            MatColor(i) = newMat(i)
            Zrel(i) = newZrel(i)
        Next i
    End Sub

    ''' <summary>
    ''' Retorna el número de colores en la estructura
    ''' </summary>
    Public ReadOnly Property NumColores() As Integer
        Get
            If Zrel Is Nothing Then Return 0
            ' The upper bound equals the count because slot 0 is unused.
            Return UBound(Zrel)
        End Get
    End Property

    ''' <summary>
    ''' Retorna el espectro cromático para un valor determinado Z
    ''' </summary>
    ''' <param name="Zmax">El valor máximo de todo el espectro cromático</param>
    ''' <param name="Zmin">El valor mínimo de todo el espectro cromático</param>
    ''' <remarks>
    ''' Para el color deseado: interpola conel valor inferior v más próximo y el superior un valor w
    ''' más próximo en la clase. El resultado de la interpolación es uno de los valores de la componente
    ''' ARGB  (alfa, rojo, verde o azul)
    ''' </remarks>
    Public Function GetColor(ByVal z As Double, ByVal Zmax As Double, ByVal Zmin As Double) As Color

        ' The alpha is interpolated like the other components, so it follows the stored colours.
        Dim a As Byte, b As Byte, g As Byte, r As Byte
        Dim i As Integer, Nrels As Integer = Me.NumColores - 1
        Dim DeltaA As Double, DeltaR As Double, DeltaG As Double, DeltaB As Double

        ' Equal limits would divide by zero, so the first colour is returned.
        If Zmax = Zmin Then Return MatColor(1)
        Dim zz As Double = (z - Zmin) / (Zmax - Zmin)
        'Es muy simple realizar la interpolación por medio de una 
        '· busqueda entre los vectores Zrel(i) para conseguir el 
        '· valor inferior y el superior más próximo al zz y calcular
        '· la interpolación ARGB que corresponda....
        If zz <= 0 Then Return MatColor(1)
        If zz >= 1 Then Return MatColor(NumColores)
        ' Finds the first stop at or above zz; the segment runs from stop i-1 to stop i.
        For i = 2 To Nrels + 1
            If zz <= Zrel(i) Then Exit For
        Next i
        DeltaA = (CInt(MatColor(i).A) - MatColor(i - 1).A) / (Zrel(i) - Zrel(i - 1))
        DeltaR = (CInt(MatColor(i).R) - MatColor(i - 1).R) / (Zrel(i) - Zrel(i - 1))
        DeltaG = (CInt(MatColor(i).G) - MatColor(i - 1).G) / (Zrel(i) - Zrel(i - 1))
        DeltaB = (CInt(MatColor(i).B) - MatColor(i - 1).B) / (Zrel(i) - Zrel(i - 1))
        ' Example with DefaultStructure: z 45 between 0 and 100 gives zz 0.45 on the 0.3 to
        ' 0.6 segment, so R 127.5, G 191.5, B 32, which Byte conversion rounds to 128, 192,
        ' 32.
        a = MatColor(i - 1).A + DeltaA * (zz - Zrel(i - 1))
        r = MatColor(i - 1).R + DeltaR * (zz - Zrel(i - 1))
        g = MatColor(i - 1).G + DeltaG * (zz - Zrel(i - 1))
        b = MatColor(i - 1).B + DeltaB * (zz - Zrel(i - 1))
        Return Color.FromArgb(a, r, g, b)

    End Function

    ''' <summary>
    ''' Crea una estructura con un espectro Jet
    ''' </summary>
    ''' <remarks>
    ''' Creada en WELTEZOAcolor.vb en VB6
    ''' </remarks>
    Public Shared Function DefaultStructure() As ColorStructure
        ' Slot 0 is unused; the stops run from 0 to 1.
        Dim Zrels(6) As Double, MatColor(6) As Color
        Zrels(1) = 0
        Zrels(2) = 0.1
        Zrels(3) = 0.3
        Zrels(4) = 0.6
        Zrels(5) = 0.8
        Zrels(6) = 1

        'Jet espectrum:
        MatColor(1) = Color.FromArgb(200, 255, 255, 255) 'Blanco
        MatColor(2) = Color.FromArgb(200, 0, 200, 200)   'Celeste
        MatColor(3) = Color.FromArgb(200, 0, 128, 64)  'Verde oscuro
        MatColor(4) = Color.FromArgb(200, 255, 255, 0)   'Amarillo
        MatColor(5) = Color.FromArgb(200, 255, 128, 0)  'Marrón
        MatColor(6) = Color.FromArgb(200, 255, 0, 0)   'Rojo

        Return New ColorStructure(MatColor, Zrels)
    End Function
    ''' <summary>
    ''' Crea una estructura que va del negro al blanco (para representar topografías)
    ''' </summary>
    Public Shared Function CapraTopoStructure() As ColorStructure
        ' The constructor copies only as many colours as Zrels has, so this scale has two
        ' stops.
        Dim Zrels(2) As Double, MatColor(6) As Color
        Zrels(1) = 0
        Zrels(2) = 1
        MatColor(1) = Color.FromArgb(255, 0, 0, 0) 'Negro
        MatColor(2) = Color.FromArgb(255, 255, 255, 255)   'Blanco
        Return New ColorStructure(MatColor, Zrels)
    End Function
    ''' <summary>
    ''' Opacidad por defecto de la estructura
    ''' </summary>
    Public Property Opacidad() As Byte
        Get
            Return mvarOpacidad
        End Get
        Set(ByVal value As Byte)
            mvarOpacidad = value
            ' Replaces the alpha of every stored colour, slots 1 to the upper bound.
            For i As Integer = 1 To UBound(MatColor)
                MatColor(i) = Color.FromArgb(value, MatColor(i).R, MatColor(i).G, MatColor(i).B)
            Next i
        End Set
    End Property
End Class
