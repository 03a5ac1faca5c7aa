' Holds a set of access settings: a client, a validity date, the allowed models and countries, a
' list of hazard entries and many on/off switches, most of them exposed through ISecurity. Nearly
' every property is a plain get/set over its own private field, so an instance can be filled
' member by member or round-tripped with System.Text.Json, which this class uses only for the
' JsonIgnore attribute. Several read-only members are recomputed on every read from
' ModelosAutorizados or PaisesDisponibles, so those lists must be assigned before such members are
' read. PaisActual and setPaisActivo both overwrite the shared paisActivo field, so whichever runs
' last decides its content. The small classes model, Pais and ame at the end are the item types of
' those lists.
Imports System.Text.Json.Serialization


Public Class Security
    Implements ISecurity

    'Información del PACK
    Private _vigencia As Date
    Private _cliente As String
    ''' <summary>
    ''' Backing list for ModelosAutorizados and the source of every model-derived member
    ''' (NombreModeloAutorizados, ModeloSismo, ModeloHidro, ModeloSismoHidro, ModeloVolcan,
    ''' NombreModelosAutorizadosV2); while it is Nothing each of those throws on read.
    ''' </summary>
    Private _modelos As List(Of model)

    ''' <summary>
    ''' Backing list for PaisesDisponibles; the country names, the country keys and the lookup in
    ''' PaisActual all walk this list in its stored order.
    ''' </summary>
    Private _paises As List(Of Pais)

    'Propiedades de los modelos
    Private _resultadosReg As Boolean
    Private _gUP As Boolean
    Private _trUser As Boolean
    Private _evalEsc As Boolean
    Private _primeraEjecucion As Date
    Private _ultimaEjecucion As Date
    Private _vigente As Boolean

    'Información sobre amenazas permitidas
    Private _ames As List(Of ame)

    Private _aep As Boolean
    Private _porcRet As Boolean

    'Nuevas propiedades de seguridad 17-07-2018
    Private _evalDetCont As Boolean
    Private _zagr As Boolean
    Private _tipoIntensidad As String
    Private _perdEscPol As Boolean
    Private _NegocioActual As Boolean
    Private _SP As Boolean
    Private _humanas As Boolean
    Private _PerdidasConsec As Boolean
    Private _dc As Boolean

    'Nuevas propiedades de seguridad 15-Nov-2018
    Private _accessPortfolio As Boolean
    Private _SQLitePortfolio As Boolean
    Private _csvPortfolio As Boolean
    Private _OEDPortfolio As Boolean
    Private _xmlPortfolio As Boolean

    Private _PATMResults As Boolean
    Private _OEDResults As Boolean
    Private _FullResults As Boolean
    Private _varTvar As Boolean
    Private _rnv As Boolean
    'Nuevas propiedades de seguridad 26-Jul-2019
    Private _microInsurances As Boolean
    Private _reserve As Boolean
    Private _zagrUsr As Boolean
    Private _versionCompleta As Boolean
    Private _EscribirVerResultadosPeligro As Boolean
    Private _EscribirArchivoFuentes As Boolean
    Private _MostrarModuloPML As Boolean
    Private _CambiarManualmentePML As Boolean
    Private _MostrarModuloEscenario As Boolean
    Private _MostrarModuloXL As Boolean
    Private _MostrarModuloCapturaPolizasIndepCol As Boolean
    Private _MostrarModuloCapturaManualPolizasCumulos As Boolean
    Private _NoCaduca As Boolean

    'Campos adicionales del ATM 4.0 (29/junio/2020)
    Private _mostrarCumulos As Boolean
    Private _mostrarCombinar As Boolean
    Private _nombreSistema As String
    Private _VersionCormercial As Integer
    Private _imgsVerComercial As Integer

    'Campos adicionales ATM 4.2 (19/Nov/2020)
    Private paisActivo As Hashtable
    Private _mostrarVersionAtm As Boolean

    'Nuevos campos para el ATM 5.0 (Noviembre 2021)
    Private _realizarEvalParalelo As Boolean

    'Nuevos campos para distribuidor SENTINEL (09-mayo-2022)
    Private _aplicaSentinel As Boolean
    Private _idSentinel As Integer

    '18-Julio-2023
    'Cambio para incluir lista de nombres de modelos activos.
    Public ReadOnly Property NombreModeloAutorizados As List(Of String) Implements ISecurity.NombreModeloAutorizados
        Get
            ' Builds a new list on every read, so adding to or removing from the returned list
            ' leaves ModelosAutorizados untouched; the name order matches the model order.
            Return ModelosAutorizados.Select(Function(f) f.Nombre).ToList
        End Get
    End Property

#Region "Properties Varias"

    Public Property Vigencia As Date Implements ISecurity.Vigencia
        Get
            Return _vigencia
        End Get
        Set(value As Date)
            _vigencia = value
        End Set
    End Property

    Public Property Cliente As String
        Get
            Return _cliente
        End Get
        Set(value As String)
            _cliente = value
        End Set
    End Property

    ''' <summary>
    ''' The setter swaps the list reference only; derived members read whatever list is current when
    ''' they are called, so later edits to the assigned list show up in them.
    ''' </summary>
    Public Property ModelosAutorizados As List(Of model) Implements ISecurity.ModelosAutorizados
        Get
            Return _modelos
        End Get
        Set(value As List(Of model))
            _modelos = value
        End Set
    End Property

    ''' <summary>
    ''' JsonIgnore keeps this member out of both System.Text.Json output and input, unlike the other
    ''' public properties.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property PaisesAutorizados As Hashtable Implements ISecurity.PaisesAutorizados
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property NombrePaisesAutorizados As String() Implements ISecurity.NombrePaisesAutorizados
        Get
            ' Projects each Pais to its name in list order; an empty PaisesDisponibles gives an
            ' empty array, while Nothing throws.
            Return PaisesDisponibles.Select(Function(f) f.NombrePais).ToArray
        End Get
    End Property

    Public ReadOnly Property ModelosAutorizadosHashtable As Hashtable
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ModelosAutorizadosHashtable(systemPath As String) As Hashtable
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property cvesPaisesAutorizados As List(Of Integer) Implements ISecurity.cvesPaisesAutorizados
        Get
            ' Same order as NombrePaisesAutorizados, so index i of both refers to one country:
            ' with countries (1,"A") and (5,"B") the keys are {1,5} and the names {"A","B"}.
            Return PaisesDisponibles.Select(Function(f) f.ClavePais).ToList
        End Get
    End Property

    ''' <summary>
    ''' As with ModelosAutorizados, the setter stores the reference, so PaisActual and the
    ''' projections above see later edits made to the assigned list.
    ''' </summary>
    Public Property PaisesDisponibles As List(Of Pais) Implements ISecurity.PaisesDisponibles
        Get
            Return _paises
        End Get
        Set(value As List(Of Pais))
            _paises = value
        End Set
    End Property

    Public Property ResultadosRegulatorios As Boolean
        Get
            Return _resultadosReg
        End Get
        Set(value As Boolean)
            _resultadosReg = value
        End Set
    End Property

    Public Property GroundUp As Boolean
        Get
            Return _gUP
        End Get
        Set(value As Boolean)
            _gUP = value
        End Set
    End Property

    Public Property TrByUser As Boolean
        Get
            Return _trUser
        End Get
        Set(value As Boolean)
            _trUser = value
        End Set
    End Property

    Public Property evalEsc As Boolean Implements ISecurity.evalEsc
        Get
            Return _evalEsc
        End Get
        Set(value As Boolean)
            _evalEsc = value
        End Set
    End Property

    Public Property PrimeraEjecucion As Date Implements ISecurity.PrimeraEjecucion
        Get
            Return _primeraEjecucion
        End Get
        Set(value As Date)
            _primeraEjecucion = value
        End Set
    End Property

    Public Property UltimaEjecucion As Date Implements ISecurity.UltimaEjecucion
        Get
            Return _ultimaEjecucion
        End Get
        Set(value As Date)
            _ultimaEjecucion = value
        End Set
    End Property

    Public Property Caduco As Boolean Implements ISecurity.Caduco
        Get
            Return _vigente
        End Get
        Set(value As Boolean)
            _vigente = value
        End Set
    End Property

    Public Property Ames As List(Of ame) Implements ISecurity.Ames
        Get
            Return _ames
        End Get
        Set(value As List(Of ame))
            _ames = value
        End Set
    End Property

    Public Property AEP As Boolean
        Get
            Return _aep
        End Get
        Set(value As Boolean)
            _aep = value
        End Set
    End Property

    Public ReadOnly Property AAL As Boolean Implements ISecurity.AAL
        Get
            ' Has no field of its own: it reads AEP, so setting AEP changes both values and AAL
            ' cannot differ from it.
            Return AEP
        End Get
    End Property

    Public Property PorcentajesRetencion As Boolean
        Get
            Return _porcRet
        End Get
        Set(value As Boolean)
            _porcRet = value
        End Set
    End Property

    Public Property EvalDetCont As Boolean
        Get
            Return _evalDetCont
        End Get
        Set(value As Boolean)
            _evalDetCont = value
        End Set
    End Property

    Public Property ZAGR As Boolean
        Get
            Return _zagr
        End Get
        Set(value As Boolean)
            _zagr = value
        End Set
    End Property

    Public Property TipoIntensidad As String Implements ISecurity.TipoIntensidad
        Get
            Return _tipoIntensidad
        End Get
        Set(value As String)
            _tipoIntensidad = value
        End Set
    End Property

    Public Property PerdidaEscPol As Boolean
        Get
            Return _perdEscPol
        End Get
        Set(value As Boolean)
            _perdEscPol = value
        End Set
    End Property

    Public Property NegocioActual As Boolean
        Get
            Return _NegocioActual
        End Get
        Set(value As Boolean)
            _NegocioActual = value
        End Set
    End Property

    '26-Jul-2019
    Public Property SP As Boolean
        Get
            Return _SP
        End Get
        Set(value As Boolean)
            _SP = value
        End Set
    End Property

    '26-Jul-2019
    Public Property Humanas As Boolean
        Get
            Return _humanas
        End Get
        Set(value As Boolean)
            _humanas = value
        End Set
    End Property

    Public Property PerdidasConsecuenciales As Boolean Implements ISecurity.PerdidasConsecuenciales
        Get
            Return _PerdidasConsec
        End Get
        Set(value As Boolean)
            _PerdidasConsec = value
        End Set
    End Property

    '26-Jul-2019
    Public Property DisasterCash As Boolean
        Get
            Return _dc
        End Get
        Set(value As Boolean)
            _dc = value
        End Set
    End Property

    Public Property AccessPortfolio As Boolean Implements ISecurity.AccessPortfolio
        Get
            Return _accessPortfolio
        End Get
        Set(value As Boolean)
            _accessPortfolio = value
        End Set
    End Property

    Public Property SQLitePorfolios As Boolean Implements ISecurity.SQLitePorfolios
        Get
            Return _SQLitePortfolio
        End Get
        Set(value As Boolean)
            _SQLitePortfolio = value
        End Set
    End Property

    Public Property CsvPortfolio As Boolean Implements ISecurity.CsvPortfolio
        Get
            Return _csvPortfolio
        End Get
        Set(value As Boolean)
            _csvPortfolio = value
        End Set
    End Property

    Public Property OEDPortfolio As Boolean Implements ISecurity.OEDPortfolio
        Get
            Return _OEDPortfolio
        End Get
        Set(value As Boolean)
            _OEDPortfolio = value
        End Set
    End Property

    Public Property XMLPortfolio As Boolean Implements ISecurity.XMLPortfolio
        Get
            Return _xmlPortfolio
        End Get
        Set(value As Boolean)
            _xmlPortfolio = value
        End Set
    End Property

    Public Property XMLResults As Boolean Implements ISecurity.XMLResults
        Get
            Return _PATMResults
        End Get
        Set(value As Boolean)
            _PATMResults = value
        End Set
    End Property

    Public Property OEDResults As Boolean Implements ISecurity.OEDResults
        Get
            Return _OEDResults
        End Get
        Set(value As Boolean)
            _OEDResults = value
        End Set
    End Property

    Public Property FullResults As Boolean Implements ISecurity.FullResults
        Get
            Return _FullResults
        End Get
        Set(value As Boolean)
            _FullResults = value
        End Set
    End Property

    Public Property VarTVar As Boolean
        Get
            Return _varTvar
        End Get
        Set(value As Boolean)
            _varTvar = value
        End Set
    End Property

    Public Property RNV As Boolean
        Get
            Return _rnv
        End Get
        Set(value As Boolean)
            _rnv = value
        End Set
    End Property

    '26-Jul-2019
    Public Property MicroInsurances As Boolean
        Get
            Return _microInsurances
        End Get
        Set(value As Boolean)
            _microInsurances = value
        End Set
    End Property

    '26-Jul-2019
    Public Property Reserve As Boolean
        Get
            Return _reserve
        End Get
        Set(value As Boolean)
            _reserve = value
        End Set
    End Property

    Public Property ZAGRByUser As Boolean
        Get
            Return _zagrUsr
        End Get
        Set(value As Boolean)
            _zagrUsr = value
        End Set
    End Property

    '26-Jul-2019
    Public Property VersionCompleta As Boolean
        Get
            Return _versionCompleta
        End Get
        Set(value As Boolean)
            _versionCompleta = value
        End Set
    End Property

    '9-Sept-2019
    Public Property EscribirVerResultadosPeligro As Boolean Implements ISecurity.EscribirVerResultadosPeligro
        Get
            Return _EscribirVerResultadosPeligro
        End Get
        Set(value As Boolean)
            _EscribirVerResultadosPeligro = value
        End Set
    End Property

    '9-Sept-2019
    Public Property EscribirArchivoFuentes As Boolean Implements ISecurity.EscribirArchivoFuentes
        Get
            Return _EscribirArchivoFuentes
        End Get
        Set(value As Boolean)
            _EscribirArchivoFuentes = value
        End Set
    End Property

    '8-Dic-2019
    Public Property MostrarModuloPML As Boolean Implements ISecurity.MostrarModuloPML
        Get
            Return _MostrarModuloPML
        End Get
        Set(value As Boolean)
            _MostrarModuloPML = value
        End Set
    End Property

    '11-Dic-2019
    Public Property CambiarManualmentePML As Boolean
        Get
            Return _CambiarManualmentePML
        End Get
        Set(value As Boolean)
            _CambiarManualmentePML = value
        End Set
    End Property

    '15-Agosto-2019
    Public Property MostrarModuloEscenario() As Boolean
        Get
            Return _MostrarModuloEscenario
        End Get
        Set(value As Boolean)
            _MostrarModuloEscenario = value
        End Set
    End Property

    '16/Marzo/2020
    Public Property MostrarModuloXL As Boolean Implements ISecurity.MostrarModuloXL
        Get
            Return _MostrarModuloXL
        End Get
        Set(value As Boolean)
            _MostrarModuloXL = value
        End Set
    End Property

    'Colombia 16/Diciembre/2019
    Public Property MostrarModuloCapturaPolizasIndepCol As Boolean Implements ISecurity.MostrarModuloCapturaPolizasIndepCol
        Get
            Return _MostrarModuloCapturaPolizasIndepCol
        End Get
        Set(value As Boolean)
            _MostrarModuloCapturaPolizasIndepCol = value
        End Set
    End Property

    'Colombia 16/Diciembre/2019
    Public Property MostrarModuloCapturaManualPolizasCumulos As Boolean Implements ISecurity.MostrarModuloCapturaManualPolizasCumulos
        Get
            Return _MostrarModuloCapturaManualPolizasCumulos
        End Get
        Set(value As Boolean)
            _MostrarModuloCapturaManualPolizasCumulos = value
        End Set
    End Property

    '21-Sept-2020
    Public Property NoCaduca As Boolean Implements ISecurity.NoCaduca
        Get
            Return _NoCaduca
        End Get
        Set(value As Boolean)
            _NoCaduca = value
        End Set
    End Property

    '29-Junio-2020 Para mostrar acceso al módulo de cúmulos
    Public Property MostrarCumulos As Boolean
        Get
            Return _mostrarCumulos
        End Get
        Set(value As Boolean)
            _mostrarCumulos = value
        End Set
    End Property

    '29-Junio-2020 Para activar o desactivar el modelo combinado
    Public Property MostrarCombinar As Boolean
        Get
            Return _mostrarCombinar
        End Get
        Set(value As Boolean)
            _mostrarCombinar = value
        End Set
    End Property

    '29-Junio-2020 Nombre del sistema para las imágenes del reporte
    Public Property NombreSistema As String
        Get
            Return _nombreSistema
        End Get
        Set(value As String)
            _nombreSistema = value
        End Set
    End Property

    '29-Junio-2020 Versión comercial
    Public Property VersionCormercial As Integer
        Get
            Return _VersionCormercial
        End Get
        Set(value As Integer)
            _VersionCormercial = value
        End Set
    End Property

    '29-Junio-2020 Imágenes versión comercial
    Public Property ImagenesVersionComercial As Integer
        Get
            Return VersionCormercial
        End Get
        Set(value As Integer)
            _imgsVerComercial = value
        End Set
    End Property

    'Para identificar países activos para evaluación incluyendo acumulaciones
    Public ReadOnly Property EvaluacionCumulosPorPais As Hashtable Implements ISecurity.EvaluacionCumulosPorPais
        Get
            Return Nothing
        End Get
    End Property

    'Indica si el usuario puede elegir o no la versión del ATM
    '18-Enero-2021
    Public Property MostrarVersionAutomatica As Boolean
        Get
            Return _mostrarVersionAtm
        End Get
        Set(value As Boolean)
            _mostrarVersionAtm = value
        End Set
    End Property

    '15-jul-2021
    Public ReadOnly Property RealizarEvaluacionParalela As Boolean Implements ISecurity.RealizarEvaluacionParalela
        Get
            ' No setter exists, so this value cannot be assigned through the property and
            ' System.Text.Json has nothing to write into on input.
            Return _realizarEvalParalelo
        End Get
    End Property

    Public Property AplicaSentinel As Boolean
        Get
            Return _aplicaSentinel
        End Get
        Set(value As Boolean)
            _aplicaSentinel = value
        End Set
    End Property

    Public Property CaracteristicaSentinel() As Integer
        Get
            Return _idSentinel
        End Get
        Set(value As Integer)
            _idSentinel = value
        End Set
    End Property

    Public ReadOnly Property ModeloSismo As Boolean Implements ISecurity.ModeloSismo
        Get
            ' Exact, case-sensitive match on the whole name: a model named "Sismo" or "SISMO "
            ' gives False here, although NombreModelosAutorizadosV2 would list "Sismo" as "SISMO".
            If ModelosAutorizados.Select(Function(f) f.Nombre).Contains("SISMO") Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ModeloHidro As Boolean Implements ISecurity.ModeloHidro
        Get
            ' Same exact, case-sensitive rule as ModeloSismo, against the name "HIDRO".
            If ModelosAutorizados.Select(Function(f) f.Nombre).Contains("HIDRO") Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ModeloSismoHidro As Boolean Implements ISecurity.ModeloSismoHidro
        Get
            ' Needs both names present; And evaluates both Contains calls every time, so models
            ' {"SISMO"} give False and {"HIDRO","SISMO"} give True.
            If ModelosAutorizados.Select(Function(f) f.Nombre).Contains("HIDRO") And ModelosAutorizados.Select(Function(f) f.Nombre).Contains("SISMO") Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ModeloVolcan As Boolean Implements ISecurity.ModeloVolcan
        Get
            ' Same exact, case-sensitive rule, against the name "VOLCAN".
            If ModelosAutorizados.Select(Function(f) f.Nombre).Contains("VOLCAN") Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property VigenciaPorPais As Hashtable Implements ISecurity.VigenciaPorPais
        Get
            ' A new empty table is made on each read, so entries a caller adds are gone at the
            ' next read.
            Return New Hashtable
        End Get
    End Property

    Public ReadOnly Property NombreModelosAutorizadosV2 As Hashtable Implements ISecurity.NombreModelosAutorizadosV2
        Get
            ' Built fresh on each read, keyed and valued by the upper-cased model name for
            ' case-insensitive lookups by callers.
            Dim tempModelos As New Hashtable
            For Each modelo In ModelosAutorizados
                ' Hashtable.Add throws ArgumentException on a repeated key, so two models whose
                ' names differ only in case, such as "Hidro" and "HIDRO", make this read fail; a
                ' model whose Nombre is Nothing throws on ToUpper.
                tempModelos.Add(modelo.Nombre.ToUpper, modelo.Nombre.ToUpper)
            Next
            Return tempModelos
        End Get
    End Property

    'Para mostrar directamente los escenarios
    Public ReadOnly Property MostrarSoloEscenarios As Boolean Implements ISecurity.MostrarSoloEscenarios
        Get
            ' Constant False; nothing in the class can change it.
            Return False
        End Get
    End Property

    'Para identificar el pais que está siendo analizado
    '04-mayo-2021
    'Esta información sólo es importante para cuando se realiza en ejecutable para poder diferenciar las bases de datos
    'en sql
    Public Sub PaisActual(cve As Integer) Implements ISecurity.PaisActual
        ' Linear search in list order; the first country whose key equals cve wins, and when no
        ' key matches, paisActivo keeps whatever it held before.
        For Each paisDisp In PaisesDisponibles
            If cve = paisDisp.ClavePais Then
                ' A new table is created rather than clearing the old one, so a table handed in
                ' earlier through setPaisActivo is not modified by this call.
                paisActivo = New Hashtable
                paisActivo.Add(paisDisp.ClavePais, paisDisp.NombrePais)
                Exit For
            End If
        Next
    End Sub

    'Cambiar los países disponibles cuando se consulta el análisis combinado
    Public Sub setPaisActivo(cves As Hashtable) Implements ISecurity.setPaisActivo
        ' Stores the caller's table reference, not a copy, so later changes the caller makes to
        ' that table are seen here as well.
        paisActivo = cves
    End Sub

    'Para ver si la amenaza es central o externa
    '16-dic-2021
    Public Function AmesPorPeligro() As List(Of Object) Implements ISecurity.AmesPorPeligro
        Return Nothing
    End Function

    'Regresar una lista de las amenazas permitidas
    '16-dic-2021
    Public Function ListaAmenazasPermitidas() As List(Of Integer) Implements ISecurity.ListaAmenazasPermitidas
        Return Nothing
    End Function
#End Region

End Class

''' <summary>
''' Key-and-name pair for one allowed model; Nombre is the value the model checks in Security
''' compare against.
''' </summary>
Public Class model

    Private _cve As Integer
    Private _nombre As String

    ''' <summary>
    ''' Clave is carried with the name, but none of the checks in Security reads it.
    ''' </summary>
    Public Property Clave As Integer
        Get
            Return _cve
        End Get
        Set(value As Integer)
            _cve = value
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return _nombre
        End Get
        Set(value As String)
            _nombre = value
        End Set
    End Property

End Class


'Para identificar aquellos paises en los que tengo que generar cúmulos
Public Class Pais
    ''' <summary>
    ''' ClavePais is the key PaisActual compares with its argument; NombrePais is what ends up as
    ''' the value in paisActivo.
    ''' </summary>
    Private _cve As Integer
    Private _nombre As String
    Private _cumulos As Boolean

    Public Property ClavePais As Integer
        Get
            Return _cve
        End Get
        Set(value As Integer)
            _cve = value
        End Set
    End Property

    Public Property NombrePais As String
        Get
            Return _nombre
        End Get
        Set(value As String)
            _nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Per-country flag that travels with the country in PaisesDisponibles; no member of Security
    ''' reads it.
    ''' </summary>
    Public Property Cumulos As Boolean
        Get
            Return _cumulos
        End Get
        Set(value As Boolean)
            _cumulos = value
        End Set
    End Property

End Class
''' <summary>
''' One entry of Security.Ames: a numeric ID with a model name and a file path, stored without any
''' checks.
''' </summary>
Public Class ame
    Private _id As Integer
    Private _modelo As String
    Private _archivo As String

    Public Property ID As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Property Modelo As String
        Get
            Return _modelo
        End Get
        Set(value As String)
            _modelo = value
        End Set
    End Property

    Public Property Archivo As String
        Get
            Return _archivo
        End Get
        Set(value As String)
            _archivo = value
        End Set
    End Property
End Class
