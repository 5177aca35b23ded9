Public Module Enumerations
    ''' <summary>
    ''' Geometría de la fuente sísmica. Los archivos la guardan como entero (0, 1).
    ''' </summary>
    Public Enum TipoSource
        Puntual
        Areal
    End Enum

    ''' <summary>
    ''' Medida de distancia fuente-sitio de un modelo de atenuación.
    ''' </summary>
    Public Enum TipoDistancia
        RoEpicentral
        JoynerBoore
    End Enum
End Module
