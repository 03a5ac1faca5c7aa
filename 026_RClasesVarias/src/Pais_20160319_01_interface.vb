Imports Crisis.Geometry
Imports WELTEZO.Seguro
Imports WELTEZO.HazardGrid
Imports WELTEZO.SiteEffects
Imports WELTEZO.FileTypes
Imports WELTEZO.Herramientas
Imports WELTEZO.RandomFunctions

''' <summary>
''' CStr and CInt of these values name the data folder and catalogue file (System52, CUL_52.bin), so
''' changing a value stops that country from loading.
''' </summary>
<CLSCompliant(True)> Public Enum ID_Pais As Integer
    México = 52
    Perú = 51
    Venezuela = 58
    ''' <summary>Names with which the vulnerability classes give Mexico, and no country.</summary>
    Mexico = México
    Mex = México
    Mexico_MX = México
    NotSet = 0
End Enum

''' <summary>
''' Country-independent queries, implemented once in PaisBase.
''' </summary>
Public Interface IPaisGeneral
    ReadOnly Property PeriodoDeSitio(ByVal posicion As Crisis.Geometry.PointType) As Double
    ReadOnly Property ZonaDiseñoPorSismo(ByVal punto As Crisis.Geometry.PointType) As String
    ReadOnly Property EfectosDeSitio(ByVal amenaza As TipoAmenaza, ByVal punto As Crisis.Geometry.PointType, ByVal Parametros() As Double) As IREfectosSitio
    Sub Close()
    Function ContainsPoint(ByVal p As Crisis.Geometry.PointType) As Boolean
    ReadOnly Property ShapePais() As Shape
    Function SacaEdificiosDeCumulo(ByVal c As DatosCumulo, ByVal paisesAutorizados As Hashtable, ByVal modelosAutorizados As Hashtable, _
    ByVal fechaDeCorte As Date, ByVal poliza As CabezaPoliza, ByVal Ramo As String, Optional ByRef mvarErrores As ArrayList = Nothing) As ArrayList
    Sub CierraTablasMaestras()
    ReadOnly Property ZonaAgrupacion(ByVal claveModelo As String, ByVal punto As Crisis.Geometry.PointType) As String
End Interface

''' <summary>
''' Identity and location rules that each country supplies.
''' </summary>
Public Interface IPaisParticular
    ReadOnly Property Nombre() As String
    ReadOnly Property Clave() As ID_Pais
    ReadOnly Property NumEstados() As Integer
    ReadOnly Property zonaAgrupSismo() As String
    ''' <summary>
    ''' The position may be Nothing, in which case the location code and the front-line flags are
    ''' used.
    ''' </summary>
    Function Localiza(ByVal posicion As Crisis.Geometry.PointType, ByVal claveLocalizacion As Object, _
    ByVal PrimeraLineaMar As Object, ByVal primeraLineaLago As Object, ByVal ramo As String, ByRef errores As ArrayList, ByRef advertencias As ArrayList) As Crisis.Geometry.PointType
End Interface

''' <summary>
''' A country as the loaders and the buildings use it: the general queries of PaisBase, the rules of
''' the country itself, and the soil type that follows from a site period.
''' </summary>
Public Interface Ipais
    Inherits IPaisGeneral, IPaisParticular
    ReadOnly Property TipoDeSuelo(ByVal Ts As Double) As Byte
End Interface

''' <summary>
''' Vulnerability model: relative loss as random variables for a given intensity and parameters.
''' </summary>
<CLSCompliant(True)> Public Interface IVul
    '--------------------
    ' comunes
    Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria()
    '--------------------
    ReadOnly Property Amenaza() As TipoAmenaza
    ReadOnly Property Descripcion() As String
    ReadOnly Property Proyecto() As String
    ReadOnly Property Creador() As String
    ReadOnly Property Fecha() As Date
    ReadOnly Property TipoFuncion() As VulFactory.TiposFun
    ReadOnly Property Pais() As ID_Pais
    ReadOnly Property Periodo() As Double
    Property Descrip_ESP() As String
    Property Descrip_ING() As String
    Function AlturaEntrepiso() As Single
    ''' Devuelve un array de Vulnerabilidades instanciadas para cada bien del agregado
    Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList
    Property ParamGraf() As ClaseGrafica
    Function SuperClon() As IVul
End Interface

''' <summary>
''' How a vulnerability class draws its curve (IVul.ParamGraf). It is cloned with the class, and no
''' caller reads a setting from it.
''' </summary>
<Serializable> Public Class ClaseGrafica
End Class
