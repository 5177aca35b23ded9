Imports WELTEZO.MetadatosCAPRA
Imports WELTEZO.FileTypes
Imports WELTEZO.RandomFunctions
Imports Crisis.GeneralClasses.Clases
Imports WELTEZO.SiteEffects
Imports Crisis.Geometry
Imports Crisis.Attenuation
Imports Crisis.Graph2
Imports Crisis.GeneralFunctions

''' <summary>
   ''' A generic scenario-based Hazard class. Handles intensity and earthquake rupture grids for each scenario
   ''' 
   ''' </summary>
   ''' <remarks>In practice, not used for earthquake sources, which are handled by the class <see cref="AMEFuentesIND" /></remarks>
   ''' <history> 
   ''' 01/09/2008: Finished the code
   ''' </history>
Public Class AMENormal : Implements IAME

   Private mvarHazardType As TipoAmenaza
   Private mvarNumIntensities As Integer = 0
   Private mvarNumMoments As Integer = 0
   Private mvarNumScenarios As Integer = 0
   Private mvarRandomType As TipoDistribucion
   Private mvarVariableType As Enumeraciones.TipoVariable
   Private mvarMetaDatos As New MetadatosCAPRA.MetaDatosCAPRA
   Private mvarActive As Boolean = True

   ''' <summary>
   ''' Gets or set the active status of the AME. If the AME is marked inactive, then when used it is 
   ''' not changed.
   ''' <remarks>Not used in the current application</remarks>
   ''' </summary>
   ''' <value>True if active and False if inactive</value>
   ''' <returns>True if active and False if inactive</returns>
   ''' <remarks></remarks>
   Public Property Active() As Boolean Implements IAMEComun.Active
      Get
         Return mvarActive
      End Get
      Set(ByVal value As Boolean)
         mvarActive = value
      End Set
   End Property

   Private mvarCurrentScenario As Integer = 0
   ''' <summary>Returns the number of the current scenario when reading a file </summary> 
   ''' <value>Returns the current scenario</value>
   ''' <returns>Returns the current scenario</returns>
   ''' <remarks>yielding the current scenario when reading the input file sequentially</remarks>
   Public ReadOnly Property CurrentScenarioNumber() As Integer Implements IAMEEspecifico.CurrentScenarioNumber
      Get
         Return mvarCurrentScenario
      End Get
   End Property
   ''' <summary>
   ''' Displays the Metadata for the AME in the standard CAPRA form
   ''' </summary>
   Public Sub DisplayMetadata(Optional ByVal allowEdit As Boolean = False) Implements IAMEComun.DisplayMetadata
      Me.mvarMetaDatos.Display(allowEdit)
   End Sub
   Private mvarFileName As String = ""
   ''' <summary>
   ''' Returns the filename of the AME
   ''' </summary>
   ''' <value>Returns the filename of the AME</value>
   ''' <returns>Returns the filename of the AME</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property FileName() As String Implements IAMEComun.FileName
      Get
         Return mvarFileName
      End Get
   End Property
   ''' <summary>
   ''' Returns the Frequency of the current scenario
   ''' </summary>
   ''' <value>Returns the Frequency of the current scenario</value>
   ''' <returns>Returns the Frequency of the current scenario</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property currentScenarioFrequency() As Double Implements IAMEEspecifico.currentScenarioFrequency
      Get
         Return mvarScenario.mvarFrequency
      End Get
   End Property
   Private mvarFS As IO.FileStream
   ''' <summary>
   ''' Returns the Hazard Type for the AME
   ''' </summary>
   ''' <value>Returns the Hazard Type for the AME</value>
   ''' <returns>>Returns the Hazard Type for the AME</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property HazardType() As TipoAmenaza Implements IAMEComun.HazardType
      Get
         Return mvarHazardType
      End Get
   End Property

   ''' <summary>
   ''' Constructor of an empty AME
   ''' </summary>
   ''' <remarks></remarks>
   Public Sub New()
      mvarHazardType = TipoAmenaza.Vacia
      ' An empty pointer array means no file is open. ReadScenario, ScenarioName and Frequency
      ' would fail until OpenRead fills it.
      mvarPointers = New Long(-1) {}
      mvarScenario = New EscenarioNormal
   End Sub
   ''' <summary>
   ''' Constructor of an AME. Does not allocate space for the scenarios.
   ''' </summary>
   ''' <param name="newHazardType">Type of Hazard</param>
   ''' <param name="numInt">Number of intensities</param>
   ''' <param name="numMom">Number of moments</param>
   ''' <param name="newRandomType">Type of random distribution (normal, lognormal, etc)</param>
   ''' <param name="newVariableType">Variable used to store the AME (Single, Double)</param>
   ''' <param name="newMetadatos">Metadata</param>
   ''' <remarks></remarks>
   Public Sub New(ByVal newHazardType As TipoAmenaza, ByVal numInt As Integer, ByVal numMom As Integer, ByVal newRandomType As TipoDistribucion, ByVal newVariableType As Enumeraciones.TipoVariable, ByVal newMetadatos As MetadatosCAPRA.MetaDatosCAPRA)
      mvarHazardType = newHazardType
      mvarNumIntensities = numInt
      mvarNumMoments = numMom
      mvarNumScenarios = 0
      mvarRandomType = newRandomType
      mvarVariableType = newVariableType
      Me.mvarMetaDatos.IgualaCon(newMetadatos)
      Me.mvarActive = True
      Me.mvarCurrentScenario = 0

      mvarScenario = New EscenarioNormal
      ' With zero scenarios this creates slots 0 and 1 only. OpenRead sizes the array again from
      ' the file's count.
      ReDim mvarPointers(NumScenarios + 1)
   End Sub

   ''' <summary>
   ''' Returns the name of the class, written at the beginning of the file
   ''' </summary>
   ''' <value>The full name of the class</value>
   ''' <returns>The full name of the class</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property MyClassName() As String Implements IAMEEspecifico.MyClassName
      Get
         Return "WELTEZO.HazardGrid.AMENormal"
      End Get
   End Property

   ''' <summary>
   ''' Returns the Metadata of the AME
   ''' </summary>
   ''' <value>Returns the Metadata of the AME</value>
   ''' <returns>Returns the Metadata of the AME</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property Metadata() As MetadatosCAPRA.MetaDatosCAPRA Implements IAMEComun.Metadata
      Get
         Return mvarMetaDatos
      End Get
   End Property
   ''' <summary>
   ''' Returns the number of intesities in the file
   ''' </summary>
   ''' <value>Returns the number of intesities in the file</value>
   ''' <returns>Returns the number of intesities in the file</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property NumIntensities() As Integer Implements IAMEComun.NumIntensities
      Get
         Return mvarNumIntensities
      End Get
   End Property
   ''' <summary>
   ''' Returns the number of Moments per intensity in the file
   ''' </summary>
   ''' <value>Returns the number of Moments per intensity in the file</value>
   ''' <returns>Returns the number of Moments per intensity in the file</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property NumMoments() As Integer Implements IAMEComun.NumMoments
      Get
         Return mvarNumMoments
      End Get
   End Property
   ''' <summary>
   ''' Returns the number of scenarios in the file
   ''' </summary>
   ''' <value>Returns the number of scenarios in the file</value>
   ''' <returns>Returns the number of scenarios in the file</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property NumScenarios() As Integer Implements IAMEComun.NumScenarios
      Get
         Return mvarNumScenarios
      End Get
   End Property
   ''' <summary>
   ''' Gets the type of random variable, it could be normal, uniform, lognormal, etc.
   ''' </summary>
   ''' <value>Returns a value from an enumerated variable containing the random distribution types</value>
   ''' <returns>Returns a value from an enumerated variable containing the random distribution types</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property RandomVariableType() As TipoDistribucion Implements IAMEComun.RandomVariableType
      Get
         Return mvarRandomType
      End Get
   End Property
   ''' <summary>
   ''' Returns the type of variable in which the probability maps are saved
   ''' </summary>
   ''' <value>Returns the type of variable in which the probability maps are saved</value>
   ''' <returns>Returns the type of variable in which the probability maps are saved</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property VariableType() As Enumeraciones.TipoVariable
      Get
         Return mvarVariableType
      End Get
   End Property
   ''' <summary>
   ''' Yields the name (i.e. EARTHQUAKE, HURRICANE, etc.) of the current scenario
   ''' </summary>
   ''' <value>Yields the name (i.e. EARTHQUAKE, HURRICANE, etc.) of the current scenario</value>
   ''' <returns>Yields the name (i.e. EARTHQUAKE, HURRICANE, etc.) of the current scenario</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property currentScenarioName() As String Implements IAMEEspecifico.currentScenarioName
      Get
         Return mvarScenario.mvarName
      End Get
   End Property
   ''' <summary>
   ''' Writes in the file the main information of the AME
   ''' </summary>
   ''' <param name="bw">Binary writer to which the data is written.</param>
   ''' <remarks></remarks>
   Public Sub WriteHead(ByVal bw As IO.BinaryWriter)
      bw.Write(MyClassName)
      Me.mvarMetaDatos.escribirBinario(bw)

      ' The field widths here (Int32, Int16, Int32, then three Int32) are what ReadHead expects.
      ' Changing one makes every older file unreadable.
      bw.Write(CInt(mvarVariableType))
      bw.Write(CShort(mvarHazardType))
      bw.Write(CInt(mvarRandomType))

      bw.Write(mvarNumIntensities)
      bw.Write(mvarNumScenarios)
      bw.Write(mvarNumMoments)
   End Sub
   ''' <summary>
   ''' Reads in the file the main information of the AME
   ''' </summary>
   ''' <param name="br">Binary reader from which the data is read.</param>
   ''' <remarks></remarks>
   Public Sub ReadHead(ByVal br As IO.BinaryReader)
      Dim lectura As String
      Dim lecturaInt As Integer
      Dim lecturaShort As Int16

      lectura = br.ReadString
      ' The class name is the first thing in the file and guards against reading a file of another
      ' hazard class.
      If lectura <> MyClassName Then
         Throw New InvalidCastException("Reading AME of the wrong class: " & lectura)
      End If

      Me.mvarMetaDatos.leerBinario(br)

      lecturaInt = br.ReadInt32
      mvarVariableType = CType(lecturaInt, Enumeraciones.TipoVariable)

      lecturaShort = br.ReadInt16
      mvarHazardType = CType(lecturaShort, TipoAmenaza)

      lecturaInt = br.ReadInt32
      mvarRandomType = CType(lecturaInt, TipoDistribucion)

      ' This order must match WriteHead exactly: intensities, then scenarios, then moments. The
      ' hazard type alone is an Int16.
      mvarNumIntensities = br.ReadInt32()
      mvarNumScenarios = br.ReadInt32()
      mvarNumMoments = br.ReadInt32()
   End Sub

   ''' <summary>
   ''' Appends a scenario to the AME
   ''' </summary>
   ''' <param name="Esc">Scenario</param>
   ''' <remarks>Should not be used! Instead, they sould be internally produced by the AME</remarks>
   Public Sub AddScenario(ByVal Esc As EscenarioNormal)
      Dim hed As GridHeader

      ' The scenario is written at the stream's current position, so OpenWrite must have been
      ' called first. Scenarios are then appended in call order.
      Esc.Write(mvarFS)
      ' The new count reaches the file only when Close rewrites the head.
      mvarNumScenarios += 1

      hed = New GridHeader

      For i = 1 To Esc.NumIntensities
         For j = 1 To Esc.NumMoments
            hed.IgualaGridHeaderCon(Esc.mvarGrids(i, j).MyGridHeader)
            ' The metadata bounds only ever grow to enclose each new grid; they never shrink.
            mvarMetaDatos.WestBound = Math.Min(mvarMetaDatos.WestBound, hed.Xlo)
            mvarMetaDatos.EastBound = Math.Max(mvarMetaDatos.EastBound, hed.Xhi)
            mvarMetaDatos.NorthBound = Math.Max(mvarMetaDatos.NorthBound, hed.Yhi)
            mvarMetaDatos.SouthBound = Math.Min(mvarMetaDatos.SouthBound, hed.Ylo)
         Next
      Next
   End Sub
   ''' <summary>
   ''' Closes the file and all other operations
   ''' </summary>
   ''' <remarks></remarks>
   Public Sub Close() Implements IAMEEspecifico.Close
      If Me.mvarFS IsNot Nothing Then
         If mvarFS.CanWrite Then
            'Rewrite the head with the new changes, namely the number of scenarios
            mvarFS.Position = 0
            Dim bw As New IO.BinaryWriter(mvarFS)
            Me.WriteHead(bw)
         End If
         mvarFS.Close()
      End If
      Me.mvarFileName = ""
      Me.mvarScenario.Close()
   End Sub

   ''' <summary>
   ''' Computes all the hazard maps for the GMPE and scenarios hazard file
   ''' </summary>
   ''' <param name="ComputationGrid">Computation hazard Grid</param>
   ''' <param name="NumIntensity">Number of Intensity to compute</param>
   ''' <param name="ReturnPeriod">Array of return periods</param>
   ''' <param name="NumIntensityPoints">Number of intensity levels to interpolate from</param>
   ''' <remarks></remarks>
   Public Function ComputeHazardMaps(ByVal ComputationGrid As MallaCalculo,
                                     ByVal NumIntensity As Integer,
                                     ByVal ReturnPeriod() As Double,
                                     ByVal NumIntensityPoints As Integer,
                                     ByVal Zini As Double,
                                     ByVal Zfin As Double,
                                     ByVal SiteEffects() As MallaEfectosSitioSismo) As ModGRN() Implements IAMEEspecifico.ComputeHazardMaps
      Dim res As ModGRN()

      Dim Zlo#
      Dim Zhi#
      Dim CurrentIntensityLevel#
      Dim nu As Integer = 0

      Dim mediana#, dispersion#, valor#
      Dim ivar As VariableAleatoria
      Dim pos As PointType
      Dim LnIntensidades#()
      Dim NumPer As Integer
      Dim esf As Attenuation.Ordenadas

      Dim Exceedances(NumIntensityPoints) As Double
      ReDim LnIntensidades(NumIntensityPoints)
      Dim ExceedanceMapsFromIntensityLevels As Double(,,)

      ' Dimensions run from 0, but only indices from 1 are used. The clear makes each cell start
      ' the scenario sum at zero.
      ReDim ExceedanceMapsFromIntensityLevels(ComputationGrid.Nlo, ComputationGrid.Nla, NumIntensityPoints)
      Array.Clear(ExceedanceMapsFromIntensityLevels, 0, ExceedanceMapsFromIntensityLevels.Length)

      esf = Nothing

      'Checks if there are return periods given
      NumPer = UBound(ReturnPeriod)
      ' ReturnPeriod is used from index 1, so index 0 is ignored. An array holding only index 0,
      ' or an empty one, returns Nothing.
      If NumPer <= 0 Then Return Nothing

      'Compute the Exceedance map for each scenario
      Zhi = 10 ^ (CInt(Math.Log10(Zfin)) + 1)
      Zlo = Zini
      ' Zlo is the lower end of the levels. Zini=0 would make Log10 return -infinity, so it falls
      ' back to Zhi/10000. Zini=5 gives log10=0.70, rounded to 1, so 10^0=1.
      If Zlo = 0 Then
         Zlo = Zhi / 10000
      Else
         Zlo = 10 ^ (CInt(Math.Log10(Zini)) - 1)
      End If

      'Fill the intesnity levels for interpolation
      esf.Llena(Zlo, Zhi, 1.0, "Nothing")
      esf.SetNA(NumIntensityPoints)

      pos = New PointType
      ivar = New VariableAleatoria
      ivar.Tipo = Me.RandomVariableType
      For escenario As Integer = 1 To NumScenarios
         ReadScenario(escenario)
         For i As Integer = 1 To ComputationGrid.Nlo
            For j As Integer = 1 To ComputationGrid.Nla
               pos = ComputationGrid.LongLat(i, j)
               ivar.Central = GetIntensidad(escenario, NumIntensity, 1, pos, Nothing)

               ' GetIntensidad yields NaN outside the scenario grid, and NaN > 0 is False. Such
               ' cells, like cells with zero intensity, add no exceedance for this scenario.
               If ivar.Central > 0 Then
                  ' Moment 2 is read as the dispersion, so the file must hold at least two moments
                  ' or GetIntensidad throws.
                  ivar.Dispersion = GetIntensidad(escenario, NumIntensity, 2, pos, Nothing)

                  For k = 1 To NumIntensityPoints
                     CurrentIntensityLevel = esf.IntensityLevel(k)
                     ' The annual exceedance rate of each level is the sum over scenarios of P(I >
                     ' level | scenario) times the scenario's yearly frequency.
                     ExceedanceMapsFromIntensityLevels(i, j, k) = ExceedanceMapsFromIntensityLevels(i, j, k) +
                                                                  ivar.ProbEx(CurrentIntensityLevel) * Me.currentScenarioFrequency
                  Next
               End If
            Next
         Next
         ' Integer / Integer is floating division in Visual Basic, so this reports a percentage
         ' such as 3/8*100 = 37.5.
         RaiseEvent TerminoEscenarioAmenaza(escenario / Me.NumScenarios * 100)
      Next

      ReDim res(NumPer)

      'Creates a grid for each of the final maps
      For i = 1 To NumPer
         ' A non-positive return period gives a Nothing entry instead of a map. Entry 0 of the
         ' result is always Nothing.
         If ReturnPeriod(i) > 0 Then
            res(i) = New ModGRN(Enumeraciones.TipoVariable.TipoSingle, ComputationGrid.Nlo, ComputationGrid.Nla,
                                ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf, 0.0, 0.0)
            Zlo = +1.0E+20
            Zhi = -1.0E+20

            For j = 1 To ComputationGrid.Nlo
               For k = 1 To ComputationGrid.Nla
                  For intsev As Integer = 1 To NumIntensityPoints
                     Exceedances(intsev) = ExceedanceMapsFromIntensityLevels(j, k, intsev)
                     LnIntensidades(intsev) = Math.Log(esf.IntensityLevel(intsev))
                  Next
                  'Interpolate the value for the rate of the given return period
                  mediana = Interpolation.AInterpola(LnIntensidades, Exceedances, NumIntensityPoints, 1 / ReturnPeriod(i), nu)
                  res(i).SetZValue(j, k, mediana)
                  'Update Zlo and Zhi
                  Zlo = Math.Min(Zlo, mediana)
                  Zhi = Math.Max(Zhi, mediana)
               Next
            Next
            'Put the values
            res(i).SetZlo(Zlo)
            res(i).SetZhi(Zhi)
         Else
            res(i) = Nothing
         End If
      Next

      Return res
   End Function

   Private mvarScenario As EscenarioNormal


   ''' <summary>
   ''' Returns the Grid header for the current scenario
   ''' </summary>
   ''' <value>Returns the Grid header for the current scenario</value>
   ''' <returns>Returns the Grid header for the current scenario</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property CurrentScenarioGridHeader(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader Implements IAMEEspecifico.CurrentScenarioGridHeader
      Get
         Return Me.mvarScenario.mvarGrids(NumIntensity, NumMoment).MyGridHeader
      End Get
   End Property

   ''' <summary>
   ''' Draws the BitMap in the grid graphic, according to the current scenario and moment (Median / StdDev / etc.)
   ''' </summary>
   ''' <param name="g">Graphics grid</param>
   ''' <remarks>Fills the Bitmap field of the object 'g'</remarks>
   Public Sub DrawBitMap(ByRef g As GraficaWELTEZO, ByVal numEscenario As Integer,
                         ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As ColorStructure) Implements IAMEEspecifico.DrawBitMap
      ' The loaded scenario is reused when the same number is asked for again, which avoids
      ' reading its grids once more.
      If numEscenario <> mvarCurrentScenario Then
         Me.ReadScenario(numEscenario)
      End If
      g.DibujaGRN(Me.mvarScenario.mvarGrids(numIntensity, numMoment), ce, 0)
   End Sub

   ''' <summary>
   ''' Draws the BitMap in the grid graphic, contained in a BM grid
   ''' </summary>
   ''' <param name="width">With of the bitmahp</param>
   ''' <param name="height">Height of the bitmap</param>
   ''' <param name="zoom"></param>
   ''' <param name="numEscenario">Numher of the scenario</param>
   ''' <param name="numIntensity">Intensity</param>
   ''' <param name="numMoment">Moment to display</param>
   ''' <param name="ce"></param>
   ''' <returns>Return the Bitmap</returns>
   ''' <remarks>Fills the Bitmap field of the object 'g'</remarks>
   Public Function DrawPureBitMap(ByVal width As Integer, ByVal height As Integer, ByVal zoom As BoundingBox, ByVal numEscenario As Integer,
                                  ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As ColorStructure) As Drawing.Bitmap Implements IAMEEspecifico.DrawPureBitMap
      If numEscenario <> mvarCurrentScenario Then
         Me.ReadScenario(numEscenario)
      End If
      Dim g As New GraficaWELTEZO(zoom, width, height, Drawing.Color.White, New Drawing.Font(Drawing.FontFamily.GenericSansSerif, 8.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point))
      g.DibujaGRN(Me.mvarScenario.mvarGrids(numIntensity, numMoment), ce, 0)
      Return g.BM
   End Function

   ''' <summary>
   ''' Gets the bounds of the Intensity for a particular intensity and moment for all scenarios
   ''' </summary>
   ''' <param name="NumIntensity">Number of intensity</param>
   ''' <param name="NumMoment">Number of moment</param>
   ''' <returns>The grid head containing the bounds (Zlo and Zhi)</returns>
   ''' <remarks></remarks>
   Public Function GetBoundsXYZ(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader Implements IAMEEspecifico.GetBoundsXYZ
      Dim gh As GridHeader
      Dim oldescenario As Integer = mvarCurrentScenario
      Dim maxNx, maxNy As Int16
      Dim Xlo, Xhi As Double
      Dim Ylo, Yhi As Double
      Dim Zlo, Zhi As Double

      ' Sentinels of ±1E+20 let the first scenario set every bound.
      Xlo = 1.0E+20
      Xhi = -1.0E+20
      Ylo = 1.0E+20
      Yhi = -1.0E+20
      Zlo = 1.0E+20
      Zhi = -1.0E+20
      maxNx = 0
      maxNy = 0
      'Reads all the scenarios and update the min and the max
      For i As Integer = 1 To Me.NumScenarios
         Me.ReadScenario(i)
         gh = Me.CurrentScenarioGridHeader(NumIntensity, NumMoment)
         Xlo = Math.Min(Xlo, gh.Xlo)
         Ylo = Math.Min(Ylo, gh.Ylo)
         Xhi = Math.Max(Xhi, gh.Xhi)
         Yhi = Math.Max(Yhi, gh.Yhi)
         Zlo = Math.Min(Zlo, gh.Zlo)
         Zhi = Math.Max(Zhi, gh.Zhi)
         maxNx = Math.Max(maxNx, gh.Nx)
         maxNy = Math.Max(maxNy, gh.Ny)
         RaiseEvent TerminoEscenarioAmenaza(i / Me.NumScenarios * 100)
      Next
      'Restore old scenario
      Me.ReadScenario(oldescenario)

      GetBoundsXYZ = New GridHeader
      GetBoundsXYZ.FillGridHeader(maxNx, maxNy, Xlo, Xhi, Ylo, Yhi, Zlo, Zhi)

   End Function
   ''' <summary>
   ''' Gets the physical bounds of the whole motions layer
   ''' </summary>
   ''' <returns>The bounds</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property BoundsXY() As BoundingBox Implements IAMEEspecifico.BoundsXY
      Get
         Return New BoundingBox(mvarMetaDatos.WestBound, mvarMetaDatos.EastBound, mvarMetaDatos.SouthBound, mvarMetaDatos.NorthBound)
      End Get
   End Property
   ''' <summary>
   ''' Yields the value of an intensity or moment.
   ''' </summary>
   ''' <param name="NumScenario">Number of the scenario</param>
   ''' <param name="NumInt">Number of the Intensity</param>
   ''' <param name="NumMoment">Number of the moment</param>
   ''' <param name="Posicion">Geographic position</param>
   ''' <param name="Argumentos">Not Used</param>
   ''' <returns>The Intensity or intensity moment</returns>
   ''' <remarks></remarks>
   Public Function GetIntensidad(ByVal NumScenario As Integer,
                                 ByVal NumInt As Integer,
                                 ByVal NumMoment As Integer,
                                 ByVal Posicion As PointType,
                                 Optional ByVal Argumentos() As Double = Nothing) As Double Implements IAMEEspecifico.GetIntensidad

      ' Scenario, intensity and moment numbers are all 1-based and checked before any file access.
      If NumScenario <= 0 Or NumScenario > mvarNumScenarios Then
         Throw New IndexOutOfRangeException("At attempt has been made to compute for an unexistant escenario, number=" & CStr(NumScenario))
      End If
      If NumInt <= 0 Or NumInt > NumIntensities Then
         Throw New IndexOutOfRangeException("At attempt has been made to compute for an unexistant intensity, number=" & CStr(NumInt))
      End If
      If NumMoment <= 0 Or NumMoment > NumMoments Then
         Throw New IndexOutOfRangeException("At attempt has been made to compute for an unexistant moment, number=" & CStr(NumMoment))
      End If

      'Read the scenario if needed
      If NumScenario <> mvarCurrentScenario Then
         Me.ReadScenario(NumScenario)
      End If

      ' Points outside the grid give NaN, not zero; callers such as ComputeHazardMaps rely on this
      ' to skip them.
      If Not Me.CurrentScenarioGridHeader(NumInt, NumMoment).InsideGrid(Posicion) Then
         GetIntensidad = Double.NaN
      Else
         GetIntensidad = mvarScenario.mvarGrids(NumInt, NumMoment).GetZValue(Posicion, TipoInterpolacion.BiCuadratic)
      End If

   End Function
   ''' <summary>
   ''' Extracts an Intensity grid from the scenario
   ''' </summary>
   ''' <param name="Grid">Grid to be filled with the intensities</param>
   ''' <param name="numScenario">Number of the scenario</param>
   ''' <param name="numIntensity">Number of the intensity</param>
   ''' <param name="numMoment">Moment (1:median, 2: standard deviation)</param>
   ''' <remarks></remarks>
   Public Sub GetIntensityGrid(ByRef Grid(,) As Double, ByVal numScenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer) Implements IAMEEspecifico.GetIntensityGrid

      Dim Head As GridHeader
      If numScenario <> mvarCurrentScenario Then
         Me.ReadScenario(numScenario)
      End If
      Head = Me.mvarScenario.mvarGrids(numIntensity, numMoment).MyGridHeader

      ' The array is sized from 0 to Nx and 0 to Ny, but it is filled only from index 1, as in the
      ' grids.
      ReDim Grid(Head.Nx, Head.Ny)

      For i As Integer = 1 To Head.Nx
         For j As Integer = 1 To Head.Ny
            Grid(i, j) = CDbl(Me.mvarScenario.mvarGrids(numIntensity, numMoment).GetZ(i, j))
         Next
      Next

   End Sub
   Private mvarPointers() As Long
   ''' <summary>
   ''' Yields the length of the next scenario. Reads the file sequentially.
   ''' </summary>
   ''' <returns>Distance in bytes from the beginning of the file to the new scenario</returns>
   ''' <remarks></remarks>
   Private Function GetLengthNextScenario() As Long
      Dim br As New IO.BinaryReader(mvarFS)
      Dim header As GridHeader
      Dim nombre As String
      Dim frequ As Double
      Dim endScenario As Long
      Dim lengthGRN As Long
      Dim posicion As Long

      posicion = mvarFS.Position

      nombre = br.ReadString
      frequ = br.ReadDouble

      endScenario = mvarFS.Position - posicion

      header = New GridHeader
      header.ReadGridHeader(br, True)
      ' Every grid in the scenario is sized from this first header, so all intensity and moment
      ' grids are taken to share its Nx and Ny. The product is built in Long so that Nx*Ny*bytes
      ' cannot overflow Int32. For example, Nx=400, Ny=300 and 4-byte values give 480000 data
      ' bytes plus ModGRN.HeaderLength per grid.
      lengthGRN = ModGRN.HeaderLength + CLng(header.Nx) * CLng(header.Ny) * Enumeraciones.TamañoEnBytes(Me.mvarVariableType)
      ' The scenario length is the name and frequency bytes plus NumIntensities*NumMoments grids
      ' of equal length. With 2 intensities and 2 moments, that is endScenario + 4*lengthGRN.
      GetLengthNextScenario = endScenario + Me.NumIntensities * Me.NumMoments * lengthGRN
   End Function
   ''' <summary>
   ''' Opens a file for reading and updates all controls
   ''' </summary>
   ''' <param name="Archivo">Filename</param>
   ''' <returns>True if successful, false otherwise</returns>
   ''' <remarks></remarks>
   Public Function OpenRead(ByVal Archivo As String) As Boolean Implements IAMEEspecifico.OpenRead

      If Not IO.File.Exists(Archivo) Then
         Return False
      End If
      mvarFileName = Archivo
      ' The stream is opened read-only, so Close will not rewrite the head of a file opened here.
      Me.mvarFS = New IO.FileStream(Archivo, IO.FileMode.Open, IO.FileAccess.Read)
      Dim br = New IO.BinaryReader(mvarFS)
      Try
         Me.ReadHead(br)
         ReDim mvarPointers(mvarNumScenarios + 1)

         'Puts the pointers to each scenario
         mvarPointers(1) = mvarFS.Position + 1
         For i As Integer = 1 To mvarNumScenarios
            ' Each pointer is derived from the one before, so a wrong length for any scenario
            ' shifts every later scenario.
            mvarFS.Position = mvarPointers(i) - 1
            Dim endScenario As Long = GetLengthNextScenario()
            mvarPointers(i + 1) = mvarPointers(i) + endScenario
         Next

         'Reads the first scenario
         ReadScenario(1)

         Return True
      Catch ex As Exception
         Me.Close()
         Return False
      End Try

   End Function
   ''' <summary>
   ''' Reads a scenario
   ''' </summary>
   ''' <param name="NumScenario">Number of the scenario</param>
   ''' <remarks>The Reading is sequential</remarks>
   Public Sub ReadScenario(ByVal NumScenario As Integer) Implements IAMEEspecifico.ReadScenario
      'Check for errors
      If NumScenario < 1 Or NumScenario > mvarNumScenarios Then
         Throw New IndexOutOfRangeException("An attempt has been made to read an unexistent scenario, number " & CStr(NumScenario))
      End If
      'Reading the current scenario. 
      mvarFS.Position = Me.mvarPointers(NumScenario) - 1
      mvarScenario.Read(mvarFS, mvarVariableType, mvarNumIntensities, mvarNumMoments)
      Me.mvarCurrentScenario = NumScenario
   End Sub
   ''' <summary>
   ''' Opens the file for writing
   ''' </summary>
   ''' <param name="fileName">Filename</param>
   ''' <remarks></remarks>
   Public Sub OpenWrite(ByVal fileName As String) Implements IAMEEspecifico.OpenWrite
      Dim bw As IO.BinaryWriter
      mvarFileName = fileName
      ' FileMode.Create truncates any existing file. The head is written at once with zero
      ' scenarios and completed by Close.
      Me.mvarFS = New IO.FileStream(fileName, IO.FileMode.Create, IO.FileAccess.Write)
      bw = New IO.BinaryWriter(mvarFS)
      WriteHead(bw)
   End Sub

#Region "Event Handlers"
   Public Event TerminoEscenarioAmenaza(ByVal PorcentajeCompletado As Double) Implements IAMEEspecifico.TerminoEscenarioAmenaza
#End Region

   ''' <summary>
   ''' Yields the name of a scenario (Earthquake, Hurricane, Blast)
   ''' </summary>
   ''' <param name="index">Number of the scenario</param>
   ''' <value>The name</value>
   ''' <returns>The name</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property ScenarioName(ByVal index As Integer) As String Implements IAMEEspecifico.ScenarioName
      Get
         If index > 0 And index <= Me.mvarNumScenarios Then
            ' Reading a name moves the stream without changing mvarCurrentScenario. This is
            ' harmless only because ReadScenario always seeks before reading.
            mvarFS.Position = mvarPointers(index) - 1
            Dim br As IO.BinaryReader = New IO.BinaryReader(mvarFS)
            Return br.ReadString
         Else
            Throw New IndexOutOfRangeException("An attempt has been made to retrieve an unexistent scenario name, number " & CStr(index))
         End If
      End Get
   End Property
   ''' <summary>
   ''' Yields the Frequency of a scenario
   ''' </summary>
   ''' <param name="index">Scenario</param>
   ''' <value>The Frequency</value>
   ''' <returns>The Frequency</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property Frequency(ByVal index As Integer) As Double Implements IAMEEspecifico.Frequency
      Get
         If index > 0 And index <= Me.mvarNumScenarios Then
            ' The name must be read past first, since the frequency follows it directly in the
            ' scenario record.
            mvarFS.Position = mvarPointers(index) - 1
            Dim br As IO.BinaryReader = New IO.BinaryReader(mvarFS)
            Dim nombre As String = br.ReadString
            Return br.ReadDouble
         Else
            Throw New IndexOutOfRangeException("An attempt has been made to retrieve an unexistent scenario name, number " & CStr(index))
         End If
      End Get
   End Property
   ''' <summary>
   ''' Yields the current scenario object
   ''' </summary>
   ''' <value>The object the current scenario</value>
   ''' <returns>The object the current scenario</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property CurrentScenario() As Object Implements IAMEEspecifico.CurrentScenario
      Get
         Return mvarScenario
      End Get
   End Property
End Class

''' <summary>
''' A class containing all the info for a single scenario.
''' </summary>
''' <history> 
''' 09/01/08: Finished the code
''' </history>
Public Class EscenarioNormal
   Public mvarFrequency As Double = 0
   Public mvarName As String = ""

   ''' <summary>
   ''' Grids are indexed from 1 by intensity and moment, and index 0 is unused. The empty (-1,-1)
   ''' array makes both counts -1, so loops over it do not run.
   ''' </summary>
   Public mvarGrids(,) As ModGRN = New ModGRN(-1, -1) {}
   Public Sub New()

   End Sub
   ''' <summary>
   ''' Constructor of a scenario. Does NOT allocate storage for the grids (there may be
   ''' moments in the grids, not allocated in memory)
   ''' </summary>
   ''' <param name="numInt">Number of intensities</param>
   ''' <param name="numMom">Number of moments</param>
   ''' <param name="frequency">Frequency of the scenario</param>
   ''' <param name="name">Name of the scenario</param>
   ''' <remarks></remarks>
   Public Sub New(ByVal numInt As Integer, ByVal numMom As Integer, ByVal frequency As Double, ByVal name As String)
      mvarFrequency = frequency
      mvarName = name
      ReDim mvarGrids(numInt, numMom)
   End Sub
   ''' <summary>
   ''' Constructor of a scenario. Allocate storage for the grids from scratch
   ''' </summary>
   ''' <param name="numInt">Number of intensities</param>
   ''' <param name="numMom">Number of moments</param>
   ''' <param name="frequency">Frequency of the scenario</param>
   ''' <param name="name">Name of the scenario</param>
   ''' <param name="gh">Base grid header, from where the rest of the grids are built</param>
   ''' <param name="tv">Type of variable to save the grids</param>
   ''' <remarks></remarks>
   Public Sub New(ByVal numInt As Integer, ByVal numMom As Integer, ByVal frequency As Double, ByVal name As String, ByVal gh As GridHeader, ByVal tv As Enumeraciones.TipoVariable)
      Dim gh2 As GridHeader

      mvarFrequency = frequency
      mvarName = name

      'Creates a copy of the grid header and initialize it
      gh2 = New GridHeader
      gh2.IgualaGridHeaderCon(gh)
      ' The inverted Z range (Zhi below Zlo) lets the first value written set both limits.
      gh2.SetZhi(-1.0E+20)
      gh2.SetZlo(+1.0E+20)

      ReDim mvarGrids(numInt, numMom)
      'Fills all intensities with the same values
      For i As Integer = 1 To Me.NumIntensities
         For j As Integer = 1 To Me.NumMoments
            mvarGrids(i, j) = New ModGRN(tv, gh2)
         Next
      Next
   End Sub
   ''' <summary>
   ''' Yields the number of intensities
   ''' </summary>
   ''' <value>The number of intensities</value>
   ''' <returns>The number of intensities</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property NumIntensities() As Integer
      Get
         If mvarGrids Is Nothing Then Return 0
         ' The count is the upper bound, which holds only while index 0 stays unused.
         Return UBound(mvarGrids, 1)
      End Get
   End Property
   ''' <summary>
   ''' Yields the number of moments
   ''' </summary>
   ''' <value>The number of moments</value>
   ''' <returns>The number of moments</returns>
   ''' <remarks></remarks>
   Public ReadOnly Property NumMoments() As Integer
      Get
         If mvarGrids Is Nothing Then Return 0
         Return UBound(mvarGrids, 2)
      End Get
   End Property
   ''' <summary>
   ''' Closes the file and erases the header and the intensities
   ''' </summary>
   ''' <remarks></remarks>
   Public Sub Close()
      ' This frees the grids but keeps the name and frequency of the last scenario.
      mvarGrids = New ModGRN(-1, -1) {}
   End Sub
   ''' <summary>
   ''' Writes the scenario into a file
   ''' </summary>
   ''' <param name="fs">FileStream class where the scenario is stored</param>
   ''' <remarks>Writes the grids sequencially into the file</remarks>
   Public Sub Write(ByVal fs As IO.FileStream)
      Dim br As IO.BinaryWriter

      br = New IO.BinaryWriter(fs)

      br.Write(mvarName)
      br.Write(mvarFrequency)

      ' Grids are written intensity by intensity, with all moments of one intensity together. Read
      ' expects the same order.
      For i As Integer = 1 To Me.NumIntensities
         For j As Integer = 1 To Me.NumMoments
            mvarGrids(i, j).WriteNextGRN(fs)
         Next
      Next
   End Sub

   ''' <summary>
   ''' Reads a scenario from a file
   ''' </summary>
   ''' <param name="fs">FileStream class form which the scenario is read</param>
   ''' <param name="NumInt">Number of intensities</param>
   ''' <param name="VariableType">Variable type to save the intensities</param>
   ''' <param name="NumMom">Number of moments per intensity</param>
   ''' <remarks></remarks>
   Public Sub Read(ByVal fs As IO.FileStream, ByVal VariableType As Enumeraciones.TipoVariable, ByVal NumInt As Integer, ByVal NumMom As Integer)
      Dim br As IO.BinaryReader
      br = New IO.BinaryReader(fs)

      mvarName = br.ReadString
      mvarFrequency = br.ReadDouble

      ' The grids are rebuilt on every read, so a grid taken from an earlier scenario is not
      ' changed by this one.
      ReDim mvarGrids(NumInt, NumMom)

      For i = 1 To NumInt
         For j = 1 To NumMom
            mvarGrids(i, j) = New ModGRN(VariableType)
            ' Each grid is read right after the one before, so the stream must be positioned at
            ' the first grid after the frequency.
            mvarGrids(i, j).ReadGRNRandomByte(fs)
         Next
      Next
   End Sub


End Class
