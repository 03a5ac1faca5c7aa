''' <summary>
''' Declares, without implementation, the members an authorization object must expose to the rest of
''' the program: validity dates and an expiry flag, lists and hashtables of permitted models,
''' countries and hazards, and Boolean switches for portfolio input formats, result outputs and
''' which modules are shown. Two subs select countries, one by a single integer key and one by a
''' Hashtable of keys. Several read-only members, including the per-country validity and
''' cumulus-evaluation tables, are Hashtables, so callers look entries up by key rather than by
''' position.
''' </summary>
Public Interface ISecurity
    Property Vigencia As Date
    ReadOnly Property NombreModeloAutorizados As List(Of String)
    Property ModelosAutorizados As List(Of model)
    ReadOnly Property PaisesAutorizados As Hashtable
    Property PaisesDisponibles As List(Of Pais)
    Property evalEsc As Boolean
    Property PrimeraEjecucion As Date
    Property UltimaEjecucion As Date
    Property Caduco As Boolean
    Property Ames As List(Of ame)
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
    Property EscribirVerResultadosPeligro As Boolean
    Property EscribirArchivoFuentes As Boolean
    Property MostrarModuloPML As Boolean
    Property MostrarModuloXL As Boolean
    Property MostrarModuloCapturaPolizasIndepCol As Boolean
    Property MostrarModuloCapturaManualPolizasCumulos As Boolean
    Property NoCaduca As Boolean
    ReadOnly Property NombreModelosAutorizadosV2 As Hashtable
    ReadOnly Property NombrePaisesAutorizados As String()
    ReadOnly Property cvesPaisesAutorizados As List(Of Integer)
    ReadOnly Property EvaluacionCumulosPorPais As Hashtable
    ReadOnly Property RealizarEvaluacionParalela As Boolean
    Sub PaisActual(ByVal cve As Integer)
    Sub setPaisActivo(ByVal cves As Hashtable)
    ReadOnly Property ModeloSismo As Boolean
    ReadOnly Property ModeloHidro As Boolean
    ReadOnly Property ModeloSismoHidro As Boolean
    ReadOnly Property ModeloVolcan As Boolean
    ReadOnly Property VigenciaPorPais As Hashtable
    Function AmesPorPeligro() As List(Of Object)
    ReadOnly Property AAL As Boolean


    Function ListaAmenazasPermitidas() As List(Of Integer)
    ReadOnly Property MostrarSoloEscenarios As Boolean
End Interface
