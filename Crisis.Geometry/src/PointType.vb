''' <summary>
''' This is a point or a vector. In geographic form x is longitude and y is latitude in degrees;
''' after KiloNormaliza, x and y are kilometres east and north of a base point and z is the height
''' difference.
''' </summary>
<Serializable()> _
<CLSCompliant(True)> _
Public Class PointType

    Public x As Double
    Public y As Double
    Public z As Double
#Region " New "
    Sub New()
        x = 0
        y = 0
        z = 0
    End Sub

    Sub New(ByVal xx As Double, ByVal yy As Double, ByVal zz As Double)
        x = xx
        y = yy
        z = zz
    End Sub

    Sub New(ByVal newPunto As PointType)
        Me.IgualaCon(newPunto)
    End Sub

    Shared Function PuntoNulo() As PointType
        PuntoNulo = New PointType(0, 0, 0)
    End Function

#End Region

#Region " Operaciones "
    Shared Operator +(ByVal P1 As PointType, _
             ByVal P2 As PointType) As PointType

        Dim suma As New PointType
        suma.x = P1.x + P2.x
        suma.y = P1.y + P2.y
        suma.z = P1.z + P2.z
        Return suma
    End Operator

    Shared Operator -(ByVal P1 As PointType, _
             ByVal P2 As PointType) As PointType

        Dim resta As New PointType
        resta.x = P1.x - P2.x
        resta.y = P1.y - P2.y
        resta.z = P1.z - P2.z
        Return resta
    End Operator

    '  escalar * vector
    Shared Operator *(ByVal P As PointType, _
     ByVal u As Double) As PointType
        Dim productoUnitario As New PointType

        productoUnitario.x = P.x * u
        productoUnitario.y = P.y * u
        productoUnitario.z = P.z * u
        Return productoUnitario

    End Operator

    Shared Operator /(ByVal P As PointType, _
         ByVal u As Single) As PointType
        Dim DIV As New PointType

        DIV.x = P.x / u
        DIV.y = P.y / u
        DIV.z = P.z / u
        Return DIV

    End Operator

    ' producto vectorial
    Shared Operator &(ByVal P1 As PointType, _
                      ByVal P2 As PointType) As PointType
        ' Cross product P1 × P2: (1,0,0) & (0,1,0) gives (0,0,1).
        Dim Producto As New PointType

        Producto.x = P1.y * P2.z - P1.z * P2.y
        Producto.y = -(P1.x * P2.z - P1.z * P2.x)
        Producto.z = P1.x * P2.y - P1.y * P2.x
        Return Producto
    End Operator

    Shared Operator =(ByVal P1 As PointType, _
             ByVal P2 As PointType) As Boolean

        If P1.x = P2.x And P1.y = P2.y And P1.z = P2.z Then
            Return True
        Else
            Return False
        End If
    End Operator

    Shared Operator <>(ByVal P1 As PointType, _
                       ByVal P2 As PointType) As Boolean

        If P1.x <> P2.x Or P1.y <> P2.y Or P1.z <> P2.z Then
            Return True
        Else
            Return False
        End If
    End Operator

#End Region

    ''' <summary>
    ''' Converts this point from degrees to kilometres relative to P0. x is the distance from P0 to
    ''' the point at P0's latitude and this longitude, y is the distance to the point at P0's
    ''' longitude and this latitude, and each is signed by direction. One degree north gives y of
    ''' about 111.12.
    ''' </summary>
    Function KiloNormaliza(ByRef P0 As PointType) As PointType

        ' No le gusta al compilador que pase el método con los parametros
        ' definidos con su valor inicial, como ByVal.
        Dim Px As New PointType(Me.x, P0.y, 0)
        Dim Py As New PointType(P0.x, Me.y, 0)
        Dim newX As Double
        Dim newy As Double
        Dim newz As Double

        newX = Me.DistGeo(Px, P0) * Math.Sign(Me.x - P0.x)
        newy = Me.DistGeo(Py, P0) * Math.Sign(Me.y - P0.y)
        newz = Me.z - P0.z

        Return New PointType(newX, newy, newz)
    End Function

    ''' <summary>
    ''' Inverts KiloNormaliza by iteration. deltaX and deltaY are kilometre-per-degree estimates
    ''' starting at 100, and each pass rescales them by the ratio of reconverted to wanted
    ''' kilometres. For y = 111.12 the first guess of 1.1112 degrees maps to about 123.5 km, so
    ''' deltaY becomes about 111.12.
    ''' </summary>
    Function DesKiloNormaliza(ByVal PBase As PointType) As PointType

        Dim deltaX As Double
        Dim deltaY As Double
        Dim Distance As Single
        Dim kmX As Double
        Dim kmY As Double
        Dim Toleranza As Double

        DesKiloNormaliza = New PointType
        Dim Approximate As PointType

        ' The tolerance is 0.0005 km, half a metre, between the target and the reconverted point.
        Toleranza = 5 * 10 ^ (-4)
        ' cota del punto sin kilonormalizar
        DesKiloNormaliza.z = Me.z + PBase.z

        deltaX = 100
        deltaY = 100
        ' comienza iteración cuando kmX>x ó kmY>y
        '   aca queremos llegar desde una latitud y longitud deltaX y deltaY lejos
        '   del punto original a una kmX y kmy  del punto PBase
        Do
            kmY = Me.y / deltaY
            kmX = Me.x / deltaX
            DesKiloNormaliza.x = PBase.x + kmX
            DesKiloNormaliza.y = PBase.y + kmY
            ' este punto aproximado ahora se kilonormaliza
            Approximate = DesKiloNormaliza.KiloNormaliza(PBase)
            Distance = (Me - Approximate).Magnitud
            If Distance < Toleranza Then Exit Do
            ' Si el punto no se encuentra dentro de una cierta tolerancia,
            ' iteramos formula de aproximación de Newton
            If Me.x <> 0 Then deltaX = deltaX * Approximate.x / Me.x
            If Me.y <> 0 Then deltaY = deltaY * Approximate.y / Me.y
        Loop

        Return DesKiloNormaliza

    End Function

    ''' <summary>
    ''' Great-circle distance in kilometres between P0 and P1, from the spherical triangle they form
    ''' with the pole, with H added as a vertical leg by Pythagoras. Only the arguments are used,
    ''' not this point's fields.
    ''' </summary>
    Function DistGeo(ByRef P0 As PointType, ByRef P1 As PointType, Optional ByRef H As Single = 0) As Single
        Dim theta1, theta2, phi1, phi2, theta, phi, D As Double
        Dim angA, angB As Double
        Dim Distancia As Single
        Dim x1, y1, x2, y2 As Double
        Dim Tolerancia As Double

        ' Degrees. Nudging equal latitudes or longitudes by this amount keeps Tan(phi / 2) and
        ' Sin(angB) away from zero and moves the result by about 1.1 m at most.
        Tolerancia = 10 ^ -5

        y1 = P0.y
        y2 = P1.y
        x1 = P0.x
        x2 = P1.x

        If y1 = y2 And x1 = x2 Then
            ' PTOS ANTIPARALELOS
            Return Math.Abs(H)
        Else

            phi1 = y1
            phi2 = y2
            theta1 = x1
            theta2 = x2
            ' si phi2 = phi1, entonces theta sen(phi)=90 es un punto de nula longitud.
            ' tampoco para theta2 = theta1
            If Math.Abs(phi1 - phi2) < Tolerancia Then phi1 = phi2 + Tolerancia
            If Math.Abs(theta1 - theta2) < Tolerancia Then theta1 = theta2 + Tolerancia
            '**        True   COLATITUD   *
            ' p1 <-> theta2 -> theta1  test
            D = (90.0# - phi2) * CSng(Math.PI) / 180
            theta = (90.0# - phi1) * CSng(Math.PI) / 180
            phi = (theta1 - theta2) * CSng(Math.PI) / 180
            angA = CSng(Math.Atan(Math.Cos((theta - D) / 2.0#) / Math.Cos((theta + D) / 2.0#) / Math.Tan(phi / 2.0#)))
            angB = CSng(Math.Atan(Math.Sin((theta - D) / 2.0#) / Math.Sin((theta + D) / 2.0#) / Math.Tan(phi / 2.0#)))

            '        Append Rumbo
            phi = CSng(Math.Tan((theta - D) / 2.0#) * Math.Sin(angA) / Math.Sin(angB))
            phi = CSng(Math.Atan(phi) * 2.0# * 180.0# / CSng(Math.PI))
            ' Degrees times 60 gives arc minutes of 1.852 km each, so one degree is 111.12 km.
            phi = CSng(phi * 60.0# * 1.852)
            Distancia = Math.Sqrt(phi ^ 2 + H ^ 2)
        End If

        Return Distancia
    End Function

    Function Magnitud() As Single
        Return Math.Sqrt(x * x + y * y + z * z)
    End Function

    Function DistanceXY() As Single
        Return Math.Sqrt(x * x + y * y)
    End Function

    Function Rota(ByRef e1 As PointType, ByRef e2 As PointType, ByRef e3 As PointType) As PointType
        '   Dada la definición de una base o marco referencial ortonormal 
        '   <e1,e2,e3>, rota al punto P a este marco de referencia
        '   multiplicando la nueva base con el vector posición del punto P
        '
        '   Ejemplo: P=[1, 0, 0]      si  e1=[0.707,-0.707,0]
        '   e2=[0.707,+0.707,0] y e3=[0,0,-1]
        '   Newpunto = [ 0.707,0.707,0]  osea, 
        '   newP = Newpunto.Rota(ByRef e1,e2,e3)

        Dim Newpunto As PointType

        Newpunto = New PointType(Me.Dot(e1), Me.Dot(e2), Me.Dot(e3))
        Rota = Newpunto
    End Function

    Function AntiRota(ByRef e1 As PointType, ByRef e2 As PointType, ByRef e3 As PointType) As PointType
        '   e1 es el vector que define al base en el eje x
        '   e2 " y
        '   e3 " z
        '   rota "this" al marco inicial , dado uno final
        '   definido por los vectores e1, e2, e3
        '   Ejemplo, si P=[ 0.707, 0.707, 0]      
        '   e1=[0.707,-0.707,0]
        '   e2=[0.707,+0.707,0]
        '   e3=[0,0,-1]
        '   Newpunto = [ 1,0,0]  
        '  osea, 
        '   newP = P.AntiRota(ByRef e1,ByRef e2,e3)
        Dim Newpunto As PointType
        Dim vx, vy, vz As PointType

        vx = New PointType(e1.x, e2.x, e3.x)
        vy = New PointType(e1.y, e2.y, e3.y)
        vz = New PointType(e1.z, e2.z, e3.z)
        Newpunto = New PointType(Me.Dot(vx), Me.Dot(vy), Me.Dot(vz))
        AntiRota = Newpunto
    End Function

    Function Normaliza() As PointType
        Normaliza = Me / Me.Magnitud
    End Function

    Function Dot(ByRef p1 As PointType) As Double
        '   Producto punto entre dos vectores
        Return p1.x * x + p1.y * y + p1.z * z
    End Function

    Sub IgualaCon(ByRef P As PointType)
        x = P.x : y = P.y : z = P.z
    End Sub

    ''' <summary>
    ''' Returns a right-handed orthonormal frame (base, v × base, v), where base has two components
    ''' set to 1 and the third solved from base · v = 0. A zero vector is taken as (0,0,1). For v =
    ''' (0,0,1) the frame is (0.707,0.707,0), (-0.707,0.707,0), (0,0,1).
    ''' </summary>
    Function GetUnitVectorsFromNormal() As Triangulo
        Dim base As PointType
        Dim v As PointType

        v = New PointType(Me)
        If v.x = 0 And v.y = 0 And v.z = 0 Then
            v.z = 1
        End If
        base = New PointType
        'Determine an arbitrary plane that is not parallel to the current one
        If v.z <> 0 Then
            base.x = 1
            base.y = 1
            base.z = -(base.x * v.x + base.y * v.y) / v.z

        ElseIf v.y <> 0 Then
            base.x = 1
            base.z = 1
            base.y = -(base.x * v.x + base.z * v.z) / v.y
        Else

            base.y = 1
            base.z = 1
            base.x = -(base.y * v.y + base.z * v.z) / v.x
        End If
        'Find the third vector which is the cross product of the other two vectors
        Return Triangulo.LlenaConVertices(base.Normaliza, (v & base).Normaliza, v.Normaliza)
    End Function

    ''' <summary>
    ''' Area of the ellipse centred on origin that passes through this point, with its axis along
    ''' angleRad (measured from east) eta times the other axis. With eta = 2 and the point 2 km
    ''' along that axis, the axes are 2 and 1 and the area is 2π km².
    ''' </summary>
    Function AreaElipse(ByVal origin As PointType, ByVal eta As Double, ByVal angleRad As Double) As Double
        Dim Pkm As PointType
        Dim r As Double
        Dim t As Double

        Pkm = Me.KiloNormaliza(origin)
        r = Pkm.Magnitud()
        If r = 0 Then
            Return 0
        Else
            t = Math.Atan2(Pkm.y, Pkm.x) - angleRad
            Return Math.PI * eta * r ^ 2 * (Math.Sin(t) ^ 2 + Math.Cos(t) ^ 2 / eta ^ 2)
        End If
    End Function
End Class
