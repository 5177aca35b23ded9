Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  Clase de recurso fuertemente tipado, para buscar cadenas traducidas, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Devuelve la instancia de ResourceManager almacenada en caché utilizada por esta clase.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("JalleBex.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Reemplaza la propiedad CurrentUICulture del subproceso actual para todas las
        '''  búsquedas de recursos mediante esta clase de recurso fuertemente tipado.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property AMEsCancelado() As String
            Get
                Return ResourceManager.GetString("AMEsCancelado", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ArchAreasUrbanasNoID_RUG() As String
            Get
                Return ResourceManager.GetString("ArchAreasUrbanasNoID_RUG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ArchAreasUrbanasNoPoligonos() As String
            Get
                Return ResourceManager.GetString("ArchAreasUrbanasNoPoligonos", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ArchivoAMETerminado() As String
            Get
                Return ResourceManager.GetString("ArchivoAMETerminado", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Archivos() As String
            Get
                Return ResourceManager.GetString("Archivos", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ArchivosDAT() As String
            Get
                Return ResourceManager.GetString("ArchivosDAT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ArchivosGRN() As String
            Get
                Return ResourceManager.GetString("ArchivosGRN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ArchivosSHAPE() As String
            Get
                Return ResourceManager.GetString("ArchivosSHAPE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property AvisoPaisAut() As String
            Get
                Return ResourceManager.GetString("AvisoPaisAut", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property AyudaJalleBex() As String
            Get
                Return ResourceManager.GetString("AyudaJalleBex", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Batimetria() As String
            Get
                Return ResourceManager.GetString("Batimetria", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CalculandoModificadores() As String
            Get
                Return ResourceManager.GetString("CalculandoModificadores", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CalculandoModificadoresMarea() As String
            Get
                Return ResourceManager.GetString("CalculandoModificadoresMarea", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CalculoCancelado() As String
            Get
                Return ResourceManager.GetString("CalculoCancelado", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CalculoEnProgreso() As String
            Get
                Return ResourceManager.GetString("CalculoEnProgreso", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CalculoTerminado() As String
            Get
                Return ResourceManager.GetString("CalculoTerminado", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Busca un recurso localizado de tipo System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Cerrar() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Cerrar", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property CoefVarLluviaMayIg0() As String
            Get
                Return ResourceManager.GetString("CoefVarLluviaMayIg0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CoefVarMareaMayIg0() As String
            Get
                Return ResourceManager.GetString("CoefVarMareaMayIg0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CoefVarVientoMayIg0() As String
            Get
                Return ResourceManager.GetString("CoefVarVientoMayIg0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CuidadoEditar() As String
            Get
                Return ResourceManager.GetString("CuidadoEditar", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DataFiles() As String
            Get
                Return ResourceManager.GetString("DataFiles", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property de() As String
            Get
                Return ResourceManager.GetString("de", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DeseaCancelar() As String
            Get
                Return ResourceManager.GetString("DeseaCancelar", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ElPunto() As String
            Get
                Return ResourceManager.GetString("ElPunto", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorArchBathy() As String
            Get
                Return ResourceManager.GetString("ErrorArchBathy", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorArchExp() As String
            Get
                Return ResourceManager.GetString("ErrorArchExp", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorArchTopo() As String
            Get
                Return ResourceManager.GetString("ErrorArchTopo", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorColumnasX() As String
            Get
                Return ResourceManager.GetString("ErrorColumnasX", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorColumnasY() As String
            Get
                Return ResourceManager.GetString("ErrorColumnasY", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErroresEncontrados() As String
            Get
                Return ResourceManager.GetString("ErroresEncontrados", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErroresEnDatos() As String
            Get
                Return ResourceManager.GetString("ErroresEnDatos", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorNoEsPoligono() As String
            Get
                Return ResourceManager.GetString("ErrorNoEsPoligono", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorPuntosFuera() As String
            Get
                Return ResourceManager.GetString("ErrorPuntosFuera", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorShape() As String
            Get
                Return ResourceManager.GetString("ErrorShape", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorShapeReductor() As String
            Get
                Return ResourceManager.GetString("ErrorShapeReductor", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EspecificarPuntosMarea() As String
            Get
                Return ResourceManager.GetString("EspecificarPuntosMarea", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property FactoresExposicion() As String
            Get
                Return ResourceManager.GetString("FactoresExposicion", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Busca un recurso localizado de tipo System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property hojasdatoslapiz() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("hojasdatoslapiz", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Huracan() As String
            Get
                Return ResourceManager.GetString("Huracan", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ImposibleAbrirAreasUrbanas() As String
            Get
                Return ResourceManager.GetString("ImposibleAbrirAreasUrbanas", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property IndicarArchivoAreasUrbanas() As String
            Get
                Return ResourceManager.GetString("IndicarArchivoAreasUrbanas", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Busca un recurso localizado de tipo System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property info() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("info", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property InicializandoAreasUrbanas() As String
            Get
                Return ResourceManager.GetString("InicializandoAreasUrbanas", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property InicializandoBati() As String
            Get
                Return ResourceManager.GetString("InicializandoBati", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property InicializandoTopografia() As String
            Get
                Return ResourceManager.GetString("InicializandoTopografia", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property IniciandoExposicion() As String
            Get
                Return ResourceManager.GetString("IniciandoExposicion", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Busca un recurso localizado de tipo System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property interrogation() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("interrogation", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property LeyendoHuracanes() As String
            Get
                Return ResourceManager.GetString("LeyendoHuracanes", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LeyendoPolReductor() As String
            Get
                Return ResourceManager.GetString("LeyendoPolReductor", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LeyendoPuntosCosta() As String
            Get
                Return ResourceManager.GetString("LeyendoPuntosCosta", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ModeloNuevoNoSalvado() As String
            Get
                Return ResourceManager.GetString("ModeloNuevoNoSalvado", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NoAmenazaCalcular() As String
            Get
                Return ResourceManager.GetString("NoAmenazaCalcular", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NoExisteArchivoPuntosMarea() As String
            Get
                Return ResourceManager.GetString("NoExisteArchivoPuntosMarea", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NoHuracanesCalcular() As String
            Get
                Return ResourceManager.GetString("NoHuracanesCalcular", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NumSimulaDebeSerMayIg1() As String
            Get
                Return ResourceManager.GetString("NumSimulaDebeSerMayIg1", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ProblemasLecturaArch() As String
            Get
                Return ResourceManager.GetString("ProblemasLecturaArch", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PuntoFueraDeMalla() As String
            Get
                Return ResourceManager.GetString("PuntoFueraDeMalla", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RangoValidoValoresSigma() As String
            Get
                Return ResourceManager.GetString("RangoValidoValoresSigma", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Busca un recurso localizado de tipo System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Salir() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Salir", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Simulacion() As String
            Get
                Return ResourceManager.GetString("Simulacion", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SimulacionLluvia() As String
            Get
                Return ResourceManager.GetString("SimulacionLluvia", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SimulacionMarea() As String
            Get
                Return ResourceManager.GetString("SimulacionMarea", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SimulacionViento() As String
            Get
                Return ResourceManager.GetString("SimulacionViento", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Busca un recurso localizado de tipo System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property StikyNot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StikyNot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TodosArchivos() As String
            Get
                Return ResourceManager.GetString("TodosArchivos", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Topografia() As String
            Get
                Return ResourceManager.GetString("Topografia", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VerificacionTerminada() As String
            Get
                Return ResourceManager.GetString("VerificacionTerminada", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
