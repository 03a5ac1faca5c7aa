Imports R.ClasesVarias
''' <summary>
''' Licence and feature permissions. Most members are plain switches, and the derived tables are
''' rebuilt from the model, country and AME lists.
''' </summary>
Public Interface ISecurity

    ''' <summary>
    ''' Me da la fecha límite de vigencia que tiene el sistema
    ''' </summary>
    ''' <returns>La fecha límite</returns>
    Property Vigencia As Date

    ''' <summary>
    ''' Me da un listado de cadenas con el nombre de los modelos autorizados
    ''' </summary>
    ReadOnly Property NombreModeloAutorizados As List(Of String)

    ''' <summary>
    ''' Me da un listado de objetos Modelo
    ''' </summary>
    Property ModelosAutorizados As List(Of model)

    ''' <summary>
    ''' Me da una tabla hash con los paises autorizados, donde la llave es la clave y el valor es el pais
    ''' </summary>
    ReadOnly Property PaisesAutorizados As Hashtable

    ''' <summary>
    ''' Lista de Paises disponibles.
    ''' </summary>
    Property PaisesDisponibles As List(Of Pais)

    Property evalEsc As Boolean

    Property PrimeraEjecucion As Date
    Property UltimaEjecucion As Date
    Property Caduco As Boolean
    ''' <summary>
    ''' AmesPorPeligro copies each of these records into an AmesModelo, using Archivo as Nombre.
    ''' </summary>
    Property Ames As List(Of AmeRecord)

    Property TipoIntensidad As String
    Property PerdidasConsecuenciales As Boolean
    Property AccessPortfolio As Boolean
    Property SQLitePorfolios As Boolean

    Property CsvPortfolio As Boolean
    Property OEDPortfolio As Boolean


    Property XMLPortfolio As Boolean
    Property XMLResults As Boolean
    Property OEDResults As Boolean
    Property FullResults As Boolean


    'Versiones completa o normal del programa
    Property EscribirVerResultadosPeligro As Boolean
    Property EscribirArchivoFuentes As Boolean

    'Propiedades generales de variabilidad de programa
    Property MostrarModuloPML As Boolean
    Property MostrarModuloXL As Boolean
    Property MostrarModuloCapturaPolizasIndepCol As Boolean
    Property MostrarModuloCapturaManualPolizasCumulos As Boolean
    Property NoCaduca As Boolean


    ''' <summary>
    ''' Me da un listado con los nombres de los modelos autorizados
    ''' </summary>
    ReadOnly Property NombreModelosAutorizadosV2 As Hashtable

    ''' <summary>
    ''' Me da un arreglo con los nombres de los paises disponibles
    ''' </summary>
    ReadOnly Property NombrePaisesAutorizados As String()

    ''' <summary>
    ''' Me da la lista de cvespaises autorizados.
    ''' </summary>
    ReadOnly Property cvesPaisesAutorizados As List(Of Integer)

    ''' <summary>
    ''' Clave y si el pais estuvo dura evaluacion de cumulos
    ''' </summary>
    ReadOnly Property EvaluacionCumulosPorPais As Hashtable


    ''' <summary>
    ''' In Security these two come from private fields that are not read from the licence file.
    ''' </summary>
    ReadOnly Property MostrarVersionAutomatica As Boolean

    ReadOnly Property RealizarEvaluacionParalela As Boolean

    ''' <summary>
    ''' In Security each of these is True only when the exact upper-case name is in
    ''' ModelosAutorizados, and ModeloSismoHidro needs both SISMO and HIDRO.
    ''' </summary>
    ReadOnly Property ModeloSismo As Boolean
    ReadOnly Property ModeloHidro As Boolean
    ReadOnly Property ModeloSismoHidro As Boolean
    ReadOnly Property ModeloVolcan As Boolean

    ReadOnly Property VigenciaPorPais As Hashtable

    ''' <summary>
    ''' This narrows PaisesAutorizados to the country with this key, and a key not in
    ''' PaisesDisponibles leaves the current filter unchanged. setPaisActivo keeps the table it is
    ''' given, whose keys must be Integer country keys, and Nothing gives back every available
    ''' country.
    ''' </summary>
    Sub PaisActual(cve As Integer)
    'Mandar llamar con Cve del país si solo se quiere llenar ese país
    'Mandar llamar con todos los países si se quiere llenar toda la React
    Sub setPaisActivo(cves As Hashtable)

    Function AmesPorPeligro() As List(Of AmesModelo)
    ''' <summary>
    ''' In Security this mirrors the AEP flag.
    ''' </summary>
    ReadOnly Property AalEnabled As Boolean
    Function ListaAmenazasPermitidas() As List(Of Integer)
    ReadOnly Property MostrarSoloEscenarios As Boolean
End Interface
