Imports WELTEZO.FileTypes
Imports WELTEZO.MetadatosCAPRA
Imports WELTEZO.RandomFunctions
Imports Crisis.Geometry
Imports Crisis.GeneralClasses.Clases
Imports WELTEZO.SiteEffects
Imports Crisis.Graph2
Imports System.Drawing
Imports System.IO

''' <summary> 
''' The general interface implemented by all WELTEZO hazard maps files.
''' </summary>
''' <remarks>
''' This interface is implemented by each kind of hazard map file class.
''' </remarks>
<CLSCompliant(True)> Public Interface IAMEGeneral

    ''' <summary> 
    ''' The delegate function used to call the user (client) function notifying the progress of the mapping. 
    ''' </summary>
    ''' <remarks>
    ''' The signature of the function is just the progress percentage at the end of the current scenario.
    ''' </remarks>
    Delegate Sub TerminoEscenarioAmenazaEventHandler(ByVal avanceEnPorc As Double)

    ''' <summary> 
    ''' The event used to call the user (client) function notifying the progress of the mapping. 
    ''' </summary>
    Event TerminoEscenarioAmenaza As TerminoEscenarioAmenazaEventHandler

    ''' <summary> 
    ''' True if the current object is active through the client. 
    ''' </summary>
    Property Active As Boolean


    ''' <summary> 
    ''' The name of the current class.
    ''' </summary>
    ReadOnly Property MyClassName As String

    ''' <summary> 
    ''' The seismic hazard type 
    ''' </summary>
    ReadOnly Property HazardType() As TipoAmenaza

    ''' <summary> 
    ''' The random variable type - LogNormal, Uniform or some other
    ''' </summary>
    ReadOnly Property RandomVariableType As TipoDistribucion


    ''' <summary>
    ''' The number of intensities. Typically, five: PGA, 0.3 seg, 1.0 seg, 3.0 seg and 5 seg.
    ''' </summary>
    ReadOnly Property NumIntensities As Integer

    ''' <summary> 
    ''' The number of random scenarios or travelling earthquakes. 
    ''' </summary>
    ReadOnly Property NumScenarios As Integer

    ''' <summary> 
    ''' The number of moments behind each intensity. Typically, two: Mean and Sigma (or percentiles 16 and 84). When the number of moments is greater than 1, then it is a Random variable type.
    ''' </summary>
    ReadOnly Property NumMoments As Integer

    ''' <summary> 
    ''' This is a set of data attached to the current AME regarding metadata. 
    ''' </summary>
    ReadOnly Property Metadata As MetadatosCAPRA.MetaDatosCAPRA


    ''' <summary> Displays the metadata
    ''' </summary>
    Sub DisplayMetadata()

    ''' <summary> 
    ''' Name of the open AME file 
    ''' </summary>
    ReadOnly Property FileName As String

    ''' <summary> 
    ''' The currnet scenario number: From 0 to NumScenarios-1
    ''' </summary>
    ReadOnly Property CurrentScenarioNumber As Integer

    ''' <summary> 
    ''' The scenario frequency: From 1 to NumScenarios
    ''' </summary>
    ReadOnly Property Frequency(ByVal index As Integer) As Double

    ''' <summary> 
    ''' The scenario name: From 1 to NumScenarios
    ''' </summary>
    ReadOnly Property ScenarioName(ByVal index As Integer) As String

    ''' <summary> 
    ''' The current Scenario Frequency
    ''' </summary>
    ReadOnly Property currentScenarioFrequency As Double

    ''' <summary> 
    ''' The current Scenario Name
    ''' </summary>
    ReadOnly Property currentScenarioName As String

    ''' <summary>
    ''' Gets the mean and standard deviation of a given intensity.
    ''' </summary>
    ''' <param name="NumScenario">Scenario ID. From 0 to NumScenarios-1</param>
    ''' <param name="NumInt">Intensity ID: From 0 to NumIntensities-1</param> 
    ''' <param name="NumMoment">Moment count from 0 (mean) to NumMoments-1 (sigma)</param>
    ''' <param name="Posicion">The position of the site (in km)</param> 
    ''' <param name="Argumentos">Additional optional arguments (only for particular, parameter driven classes)</param>
    ''' <returns>The current intensity vector of values (mean and standard deviation) at this particular location.</returns>
    Function GetIntensidad(ByVal NumScenario As Integer,
                           ByVal NumInt As Integer,
                           ByVal NumMoment As Integer,
                           ByVal Posicion As PointType,
                           ByVal Argumentos() As Double) As Double

    ''' <summary> 
    ''' Get the Current grid header file of a given intensity
    ''' </summary>
    ''' <param name="NumIntensity">Intensity ID: From 0 to Number of intensities-1</param>
    ''' <param name="NumMoment"> Number of the Moment order. 0=mean. 1=Stdev; For higher order moments. Typically only first two are used</param>      
    ''' <remarks>The current grid header file which corresponds to the current scenario and intensity type</remarks>
    ReadOnly Property CurrentScenarioGridHeader(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader

    ''' <summary> 
    ''' Reads the given scenario file 
    ''' </summary>
    ''' <param name="NumScenario">The scenario Number 0 to NumScenarios-1.</param>
    ''' <remarks>
    ''' This sub loads the header data from a given scenario file. All current data is lost.
    ''' </remarks>
    Sub ReadScenario(ByVal NumScenario As Integer)

    ''' <summary> 
    ''' Get the Grid Header File of the specified scenario
    ''' </summary>
    ''' <param name="numScenario">The index of the scenario. From 0 to NumScenarios-1.</param>
    ''' <remarks>The grid file associated with the scenario is opened and its header is returned.</remarks>
    Function GetOnlyScenarioGridHeader(ByVal numScenario As Integer) As GridHeader

    ''' <summary> 
    ''' Fills up an array with intensity values. 
    ''' </summary>
    ''' <param name="Grid">The grid Grid(ix, iy) where ix is going from 0 to Encabezado.Nx-1 and iy is going from 0 to Encabezado.Ny-1 respectively</param>
    ''' <param name="numScenario">Scenario ID. From 0 to NumScenarios-1</param>
    ''' <param name="numIntensity">The Intensity ID. From 0 to NumIntensities-1</param> 
    ''' <param name="numMoment">The number of the moment. 0 and 1 are reserved for mean and standard deviation</param>
    ''' <remarks>
    ''' This method is *facultative*. Only implemented by these AME files which have a matricial structure behind. 
    ''' Otherwise, raise an error.
    ''' </remarks>
    Sub GetIntensityGrid(ByRef Grid As Double(,),
                         ByVal numScenario As Integer,
                         ByVal numIntensity As Integer,
                         ByVal numMoment As Integer)

    ''' <summary> 
    ''' Gets an intensity Surfer GRN file.
    ''' </summary>
    ''' <param name="numScenario">Scenario ID. From 0 to NumScenarios-1. 255 for a mean.</param>
    ''' <param name="numIntensity">Intensity ID: From 0 to NumIntensities-1</param> 
    ''' <param name="numMoment">Moment: From 0 (first moment = mean) On (second, third...)</param>
    ''' <returns>This is a valid Surfer GRN structure whose grd array contains the intensity matrix.</returns>
    ''' <remarks>This method carries the entire header file, so it is more expensive than GetIntensityGrid.</remarks>
    Function GetIntensityGRN(ByVal numScenario As Integer,
                             ByVal numIntensity As Integer,
                             ByVal numMoment As Integer) As ModGRN

    ''' <summary> 
    ''' computes a set of hazard maps for a given intensity.
    ''' </summary>
    ''' <param name="ComputationGrid">The current computation grid.</param> 
    ''' <param name="NumIntensity">The intensity type Type from 0 to NumIntensities-1.</param>
    ''' <param name="ReturnPeriod">An array from NumRetPer = ReturnPeriod.GetLength(0) containing the return periods to be computed. Note: Mean annual frequency is ReturnPeriod=0.</param>
    ''' <param name="NumIntensityPoints">Number of points to discretize the intensity for each return Period - Suggested: 100</param> 
    ''' <param name="Zini">Initial intensity to consider.</param>
    ''' <param name="Zfin">Final intensity to consider.</param>
    ''' <param name="SiteEffects">SiteEffects (can be nothing) - The sites effects grids to consider in the computation of each hazard grid.</param> 
    ''' <returns>NumRetPer grid values mapping the mean AAI, PE50, PE10...</returns>
    Function ComputeHazardMaps(ByVal ComputationGrid As MallaCalculo,
                               ByVal NumIntensity As Int32,
                               ByVal ReturnPeriod() As Double,
                               ByVal NumIntensityPoints As Integer,
                               ByVal Zini As Double,
                               ByVal Zfin As Double,
                               ByVal SiteEffects As MallaEfectosSitioSismo()) As ModGRN()

    ''' <summary>
    ''' Get the bounding Box of a given intensity grid.
    ''' </summary>
    ''' <param name="numIntensity">The intensity ID. From 0 to NumIntensities-1</param>
    ''' <param name="numMoment">The moment (0 = first moment (mean); 1 = second moment, etc)</param> 
    ''' <returns>A grid header structure containing the Xlo, Xhi, Ylo... values of the corresponding cube of intensity</returns>
    ''' <remarks>Note: this method is different to CurrentScenarioGridHeader in the sense that requires less reading units when used in some classes.</remarks>
    Function GetBoundsXYZ(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader

    ''' <summary> 
    ''' Gets the BoundingBox of the current scenario computation grid.
    ''' </summary>
    ''' <returns>The corresponding bounded box associated with the AME file current scenario - strictly in XY coordinates.</returns>
    ReadOnly Property BoundsXY() As BoundingBox

    ''' <summary> 
    ''' Returns a Bit Map Containing Current scenario
    ''' </summary>
    ''' <param name="width">The width in pixels of the computation grid.</param>
    ''' <param name="height">The height in pixels of the computation grid.</param>
    ''' <param name="zoom">The portion of the computation grid to be plotted.</param>
    ''' <param name="numEscenario">The scenario ID. From 0 to NumSenarios-1. 255 for a mean</param>
    ''' <param name="numIntensity">The intensity ID. From 0 to NumIntensities-1</param>
    ''' <param name="numMoment">The moment (0 = first moment (mean); 1 = second moment, etc)</param> 
    ''' <param name="ce">The color structure of the intensity. Contains the number of colors in the grid as well as the set of colors Structure.</param>
    ''' <returns>The BitMap containing the current intensity grid.</returns>
    Function DrawPureBitMap(ByVal width As Integer,
                            ByVal height As Integer,
                            ByVal zoom As BoundingBox,
                            ByVal numEscenario As Integer,
                            ByVal numIntensity As Integer,
                            ByVal numMoment As Integer,
                            ByVal ce As ColorStructure) As System.Drawing.Bitmap

    ''' <summary> 
    ''' Draws the image of the hazard event in a grid plot.  
    ''' </summary>
    ''' <param name="grafWELTEZO">The grafWELTEZO structure containing the relevant objects of the intesity map.</param>
    ''' <param name="numEscenario">The scenario ID. From 0 to NumSenarios-1</param>
    ''' <param name="numIntensity">The intensity ID. From 0 to NumIntensities-1</param>
    ''' <param name="numMoment">The moment (0 = first moment (mean); 1 = second moment, etc)</param> 
    ''' <param name="ce">The color Structure</param>
    Sub DrawBitMap(ByRef grafWELTEZO As GraficaWELTEZO,
                   ByVal numEscenario As Integer,
                   ByVal numIntensity As Integer,
                   ByVal numMoment As Integer,
                   ByVal ce As ColorStructure)

End Interface
''' <summary> 
''' The particular methods implemented by all WELTEZO hazard maps files.
''' </summary>
''' <remarks>
''' This interface is implemented by each kind of hazard map file class.
''' </remarks>
<CLSCompliant(True)> Public Interface IAMEParticular
    ''' <summary> 
    ''' Open a file for reading
    ''' </summary>
    ''' <param name="Archivo">the file name</param>
    Function OpenRead(ByVal Archivo As String) As Boolean

    ''' <summary> 
    ''' close the file of the module if it is active.
    ''' </summary>
    Sub Close()
End Interface

''' <summary> 
''' The interface of every hazard file class that AMEFactory registers and hands out.
''' </summary>
<CLSCompliant(True)> Public Interface IAME
    Inherits IAMEGeneral, IHazardValues
End Interface

''' <summary> 
''' Opening, closing and the current scenario object of a hazard file read.
''' </summary>
<CLSCompliant(True)> Public Interface IHazardValues
    Inherits IAMEParticular

    ''' <summary> 
    ''' The scenario object loaded by the last ReadScenario.
    ''' </summary>
    ReadOnly Property CurrentScenario As Object
End Interface

''' <summary> 
''' Writing of a hazard file: its scenarios are added by each class's own AddScenario.
''' </summary>
<CLSCompliant(True)> Public Interface IHazardEntries
    Sub OpenWrite(ByVal Archivo As String)
    Sub WriteHead(ByVal bw As BinaryWriter)
    Sub ReadHead(ByVal br As BinaryReader)
End Interface
