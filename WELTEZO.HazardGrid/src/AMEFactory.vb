Imports System.Runtime.Remoting
Imports System.Reflection
Imports System.IO
Imports System.Collections
Imports System.Runtime.InteropServices

''' <summary>
''' Registry of hazard-file reader classes, filled once by the shared constructor. A class is
''' listed only if its assembly file name contains "AME" or "WELTEZO" and loads under that name,
''' and the class is public, has a parameterless constructor and converts to IAME, IAMEComun and
''' IAMEEspecifico.
''' </summary>
Public Class AMEFactory
    Shared clasesValidas As Hashtable
    Shared Sub New()
        clasesValidas = New Hashtable
        clasesValidas.Clear()
        Dim ensamblado As Assembly

        ' Get dll files
        Dim dirInfo As IO.DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(My.Application.Info.DirectoryPath)
        ' A file matching both patterns is listed twice. The second Add of the same type name
        ' throws inside the inner Try and is ignored, so the first entry stays.
        Dim fileinfos As IO.FileInfo() = dirInfo.GetFiles("*AME*.dll")

        ' Added following 2 lines because of
        ' new class AMEAjusta.dll that there are three new AME classes. However, this 
        ' reference is a fixed path that must be carefully set. This is a very awkward approach.
        ' It should be changed in the future
        Dim fileinfosWELTEZO As IO.FileInfo() = dirInfo.GetFiles("*WELTEZO*.dll")
        Dim fileInfosTotal As New ArrayList
        For i As Integer = 0 To UBound(fileinfos)
            fileInfosTotal.Add(fileinfos(i))
        Next
        For i As Integer = 0 To UBound(fileinfosWELTEZO)
            fileInfosTotal.Add(fileinfosWELTEZO(i))
        Next

        For i As Integer = 0 To fileInfosTotal.Count - 1
            Dim assemblyName As String = ""
            Dim types As System.Type()
            Try ' New lines added because familia names could have spaces
                assemblyName = Path.GetFileNameWithoutExtension(fileInfosTotal.Item(i).ToString)
                ' Assembly.Load takes an assembly name, not a path. Any failure to load the
                ' assembly or get its types leaves the type list empty, so that file adds no
                ' classes.
                ensamblado = Assembly.Load(assemblyName)
                types = ensamblado.GetTypes()
            Catch
                types = New System.Type() {}
            End Try
            For j As Integer = 0 To UBound(types)

                If types(j).IsClass And types(j).IsPublic Then
                    Try
                        Dim handle As ObjectHandle
                        Dim oame As IAME
                        ' Each candidate class is instantiated here, so its constructor runs
                        ' during the scan. A failure there or in the conversions below skips
                        ' the class.
                        handle = Activator.CreateInstance(assemblyName, types(j).FullName)
                        oame = DirectCast(handle.Unwrap(), IAME)
                        Dim comun As IAMEComun = oame
                        Dim especifico As IAMEEspecifico = oame
                        ' The key is the full type name. The value is the assembly name that
                        ' getAME passes back to Activator.
                        clasesValidas.Add(types(j).FullName, assemblyName)
                    Catch exc As Exception
                    End Try
                End If
            Next
        Next
        ' Release resources
        System.GC.WaitForPendingFinalizers()
        System.GC.Collect()
    End Sub
    ''' <summary>
    ''' Reads only the class name, stored as a length-prefixed string at the start of the file,
    ''' and returns a new instance that has not opened the file. A missing, empty or unreadable
    ''' file, or an unregistered name, ends in InvalidCastException.
    ''' </summary>
    Public Shared Function getAME(ByVal filename As String) As IAME
        Dim br As BinaryReader
        Dim clase As String = ""
        Dim ame As IAME
        If Not File.Exists(filename) Then
            Throw New InvalidCastException("AME file " + filename + " does not exist. An IAME object cannot be generated")
        End If
        Dim fs As FileStream
        fs = New FileStream(filename, FileMode.Open, FileAccess.Read)
        br = New BinaryReader(fs)

        Try
            clase = br.ReadString
        Catch ex As Exception
            clase = ""
        End Try

        fs.Close()
        If clasesValidas.Contains(clase) Then
            Dim varSource As String = clasesValidas.Item(clase).ToString
            Dim handle As ObjectHandle
            handle = Activator.CreateInstance(varSource, clase)
            ame = DirectCast(handle.Unwrap(), IAME)
            Return ame
        Else
            Throw New InvalidCastException("AME object of this class is not supported: " + Trim(clase))
        End If
    End Function
    Public Shared ReadOnly Property Count() As Integer
        Get
            Return clasesValidas.Count
        End Get
    End Property
    ''' <summary>
    ''' Returns the live table, not a copy.
    ''' </summary>
    Public Shared ReadOnly Property ClasesAdmitidas() As Hashtable
        Get
            Return clasesValidas
        End Get
    End Property
End Class
