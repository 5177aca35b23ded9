Public Module Text
    ''' <summary>
    ''' Nombre del archivo sin sus carpetas; acepta separadores \ y /.
    ''' </summary>
    Public Function QuitaPath(ByVal Archivo As String) As String
        Return Archivo.Substring(Math.Max(Archivo.LastIndexOf("\"c), Archivo.LastIndexOf("/"c)) + 1)
    End Function
End Module
