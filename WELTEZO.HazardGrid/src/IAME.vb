Imports Crisis.Geometry
Imports Crisis.GeneralClasses.Clases
Imports WELTEZO.FileTypes.GridHeader
Imports WELTEZO.FileTypes
Imports WELTEZO.RandomFunctions
Imports WELTEZO.SiteEffects
Imports System.Math
Imports WELTEZO.MetadatosCAPRA
Imports Crisis.Graph2
Imports System.Drawing
Imports System.IO

''' <summary>
''' Enum data to clarify the type of Amenaza
''' </summary>
''' <remarks></remarks>
Public Enum TipoAmenaza As Integer
    ''' <summary>
    ''' Values are fixed explicitly, so reordering or inserting members does not change existing
    ''' ones. Vacia = 0 is also the value of an unset TipoAmenaza field.
    ''' </summary>
    Vacia = 0
    Sismo = 1
    Viento = 2
    Deslizamiento = 3
    MareaDeTormenta = 4
    LluviaNoHuracanada = 5
    LluviaHuracanada = 6
    VolcánCenizas = 7
    Tsunami = 8
    DeslizamientoSismo = 9
    DeslizamientoLluvia = 10
    Inundación = 11
    Socavación = 12
    VolcánLava = 13
    VolcánFlujos = 14
    Otros = 15
End Enum

''' <summary>
''' Enum data to clarify the type of AME
''' </summary>
''' <remarks></remarks>
Public Enum TipoAME
    ''' <summary>
    ''' No explicit values are given, so Normal = 0, Parametrico = 1 and Lineal = 2 follow
    ''' declaration order. Inserting a member shifts the values of the ones after it.
    ''' </summary>
    Normal
    Parametrico
    Lineal
End Enum

''' <summary>
''' Interface definition of the common behavior of Ameanazas. This interface is implemented by all AME classes
''' </summary>
''' <remarks></remarks>
Public Interface IAMEComun
    ''' <summary>
    ''' Defines the type of RandomVariable of the AME. This type is used to compute Expected and StdDev losses
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property RandomVariableType() As TipoDistribucion

    ''' <summary>
    ''' Active flag of the opened ame
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Active() As Boolean

    ''' <summary>
    ''' Readonly property with the physical name of the AME
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    ReadOnly Property FileName() As String

    ''' <summary>
    ''' Readonly property with the general type of ame (Sismo, Viento, etc)
    ''' </summary>
    ''' <value>TipoAmenaza</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property HazardType() As TipoAmenaza

    ''' <summary>
    ''' Readonly property that defines the number of intensities in the ame
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property NumIntensities() As Integer

    ''' <summary>
    ''' Readonly property with the amount of scenarios in the ame
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property NumScenarios() As Integer

    ''' <summary>
    ''' Readonly property with the amount of moments in the ame
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property NumMoments() As Integer
    ''' <summary>
    ''' Readonly property with the metadata information of the ame. If the ame was constructed without metadata, the properties in
    ''' the metadata are all empty.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Metadata() As MetadatosCAPRA.MetaDatosCAPRA
    ''' <summary>
    ''' A Visual Basic optional default is compiled into each call site, so changing False here
    ''' only affects callers once they are rebuilt.
    ''' </summary>
    Sub DisplayMetadata(Optional ByVal allowEdit As Boolean = False)
End Interface
''' <summary>
''' Interfaz for the mandatory and specific behavior related to IAME classes.
''' </summary>
''' <remarks></remarks>
Public Interface IAMEEspecifico
    ''' <summary>
    ''' Public property that gives the frequency of the current scenario. The scenario id is set with the method we "ReadScenario"
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property currentScenarioFrequency() As Double 'CurrentScenarioFrequency
    ''' <summary>
    ''' Takes the scenario as an argument instead of relying on the one set by ReadScenario.
    ''' </summary>
    ReadOnly Property Frequency(ByVal index As Integer) As Double
    ''' <summary>
    ''' Public property that gives the Name of the current scenario. The scenario id is set with the method we "ReadScenario"
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property currentScenarioName() As String 'CurrentScenarioName
    ''' <summary>
    ''' Public readonly property of the AME class name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property MyClassName() As String
    ''' <summary>
    ''' Public function that opens a AME file for its access. The return value can be used to set the useful property of the object.
    ''' </summary>
    ''' <param name="Archivo">This is the path and name of the file to be opened</param>
    ''' <returns>True if the Ame has been opened correctly or False on failure</returns>
    ''' <remarks></remarks>
    Function OpenRead(ByVal Archivo As String) As Boolean
    ''' <summary>
    ''' This public method closes the file currently opened with the AME object. This method should be put in the Finalize of the object
    ''' </summary>
    ''' <remarks></remarks>
    Sub Close()
    ''' <summary>
    ''' Grid bounds for the current scenario can differ by intensity and moment, so both are
    ''' passed.
    ''' </summary>
    ReadOnly Property CurrentScenarioGridHeader(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader
    ''' <summary>
    ''' Returns the intensity value for a specific scenario, itensity moment and a given point xy location given in KM
    ''' </summary>
    ''' <param name="NumScenario">Scenario number</param>
    ''' <param name="NumInt">Niumber of intensity</param>
    ''' <param name="NumMoment">Number of intensity moment </param>
    ''' <param name="Posicion">PointType class with position xy location</param>
    ''' <param name="Argumentos">This is a placeholder for additional arguments like for examples, depth.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetIntensidad(ByVal NumScenario As Integer, ByVal NumInt As Integer, ByVal NumMoment As Integer, ByVal Posicion As PointType, Optional ByVal Argumentos() As Double = Nothing) As Double
    ''' <summary>
    ''' This method gets a full GRID of intensities givem the number of scenario, intensity and moment. The values are 
    ''' returned in the first parameter. All the access is made in the projected space.
    ''' </summary>
    ''' <param name="Grid">This double matrix is filled with the values of intensity and moment requested</param>
    ''' <param name="numScenario">Number of the scenario.</param>
    ''' <param name="numIntensity">Number of intensity.</param>
    ''' <param name="numMoment">Number of moment.</param>
    ''' <remarks></remarks>
    Sub GetIntensityGrid(ByRef Grid(,) As Double, ByVal numScenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer)
    ''' <summary>
    ''' This method sets the CurrentScenario id of the AME. The CurrentScenarioName property can be used to retrieve the name of the scenario after calling the method
    ''' </summary>
    ''' <param name="NumScenario">Number of the scenario to be set as the CurrentScenario.</param>
    ''' <remarks></remarks>
    Sub ReadScenario(ByVal NumScenario As Integer)
    Function ComputeHazardMaps(ByVal ComputationGrid As MallaCalculo, ByVal NumIntensity As Integer, ByVal ReturnPeriod() As Double, ByVal NumIntensityPoints As Integer, _
                               ByVal Zini As Double, ByVal Zfin As Double, ByVal SiteEffects() As MallaEfectosSitioSismo) As ModGRN()
    ''' <summary>
    ''' grafWELTEZO is ByRef, so an implementation may replace the caller's object, not only
    ''' draw on it.
    ''' </summary>
    Sub DrawBitMap(ByRef grafWELTEZO As GraficaWELTEZO, ByVal numEscenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As ColorStructure)
    ''' <summary>
    ''' Bitmap implements IDisposable, so whoever keeps the returned image should dispose it.
    ''' </summary>
    Function DrawPureBitMap(ByVal width As Integer, ByVal height As Integer, ByVal zoom As BoundingBox, ByVal numEscenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As ColorStructure) As Bitmap

    ''' <summary>
    ''' Takes the same intensity and moment pair as CurrentScenarioGridHeader but no scenario
    ''' argument.
    ''' </summary>
    Function GetBoundsXYZ(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader
    ''' <summary>
    ''' Gives only the horizontal extent, with no intensity or moment argument.
    ''' </summary>
    ReadOnly Property BoundsXY() As BoundingBox

    ''' <summary>
    ''' Implementing classes declare a matching event with Implements. Callers attach a handler
    ''' with AddHandler through an IAMEEspecifico reference.
    ''' </summary>
    Event TerminoEscenarioAmenaza(ByVal avanceEnPorc As Double)

    ReadOnly Property CurrentScenarioNumber() As Integer
    Sub OpenWrite(ByVal fileName As String)
    ReadOnly Property ScenarioName(ByVal index As Integer) As String
    ReadOnly Property CurrentScenario() As Object

End Interface

''' <summary>
''' The interface every hazard-file class implements and AMEFactory asks for.
''' </summary>
Public Interface IAME
    Inherits IAMEComun, IAMEEspecifico
End Interface
