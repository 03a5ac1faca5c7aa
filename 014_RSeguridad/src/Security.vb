' Holds the program's enabled features, expiry dates, authorized models and available countries,
' and turns those lists into lookup tables. Each derived table is rebuilt on every read from
' PaisesDisponibles or ModelosAutorizados, with FabricaDePaises and FabricaDeModelos supplying the
' stored objects. PaisActual and setPaisActivo set a private active-country filter, and only
' PaisesAutorizados reads it, so one of them must run before that read for the filter to apply.
' The model, Pais and AmeRecord classes at the end are the plain records those lists hold.
Imports R.ClasesVarias
Imports System.Text.Json.Serialization

Public Class Security
    Implements ISecurity

    Property Vigencia As Date Implements ISecurity.Vigencia
    Property Cliente As String
    Property ModelosAutorizados As List(Of model) Implements ISecurity.ModelosAutorizados
    Property PaisesDisponibles As List(Of Pais) Implements ISecurity.PaisesDisponibles
    Property ResultadosRegulatorios As Boolean
    Property GroundUp As Boolean
    Property TrByUser As Boolean
    Property evalEsc As Boolean Implements ISecurity.evalEsc
    Property PrimeraEjecucion As Date Implements ISecurity.PrimeraEjecucion
    Property UltimaEjecucion As Date Implements ISecurity.UltimaEjecucion
    Property Caduco As Boolean Implements ISecurity.Caduco
    Property Ames As List(Of AmeRecord) Implements ISecurity.Ames
    Property AEP As Boolean
    Property PorcentajesRetencion As Boolean
    Property EvalDetCont As Boolean
    Property ZAGR As Boolean
    Property TipoIntensidad As String Implements ISecurity.TipoIntensidad
    Property PerdidaEscPol As Boolean
    Property NegocioActual As Boolean
    Property SP As Boolean
    Property Humanas As Boolean
    Property PerdidasConsecuenciales As Boolean Implements ISecurity.PerdidasConsecuenciales
    Property DisasterCash As Boolean
    Property AccessPortfolio As Boolean Implements ISecurity.AccessPortfolio
    Property SQLitePorfolios As Boolean Implements ISecurity.SQLitePorfolios
    Property CsvPortfolio As Boolean Implements ISecurity.CsvPortfolio
    Property OEDPortfolio As Boolean Implements ISecurity.OEDPortfolio
    Property XMLPortfolio As Boolean Implements ISecurity.XMLPortfolio
    Property XMLResults As Boolean Implements ISecurity.XMLResults
    Property OEDResults As Boolean Implements ISecurity.OEDResults
    Property FullResults As Boolean Implements ISecurity.FullResults
    Property VarTVar As Boolean
    Property RNV As Boolean
    Property MicroInsurances As Boolean
    Property Reserve As Boolean
    Property ZAGRByUser As Boolean
    Property VersionCompleta As Boolean
    Property EscribirVerResultadosPeligro As Boolean Implements ISecurity.EscribirVerResultadosPeligro
    Property EscribirArchivoFuentes As Boolean Implements ISecurity.EscribirArchivoFuentes
    Property MostrarModuloPML As Boolean Implements ISecurity.MostrarModuloPML
    Property CambiarManualmentePML As Boolean
    Property MostrarModuloEscenario As Boolean
    Property MostrarModuloXL As Boolean Implements ISecurity.MostrarModuloXL
    Property MostrarModuloCapturaPolizasIndepCol As Boolean Implements ISecurity.MostrarModuloCapturaPolizasIndepCol
    Property MostrarModuloCapturaManualPolizasCumulos As Boolean Implements ISecurity.MostrarModuloCapturaManualPolizasCumulos
    Property NoCaduca As Boolean Implements ISecurity.NoCaduca
    Property MostrarCumulos As Boolean
    Property MostrarCombinar As Boolean
    Property NombreSistema As String
    Property VersionCormercial As Integer
    Property ImagenesVersionComercial As Integer

    ''' <summary>
    ''' Me da un listado de cadenas con el nombre de los modelos autorizados
    ''' </summary>
    ReadOnly Property NombreModeloAutorizados As List(Of String) Implements ISecurity.NombreModeloAutorizados
        Get
            ' Keeps list order and any repeated names, one entry per authorized model.
            Return Me.ModelosAutorizados.Select(Function(f) f.Nombre).ToList
        End Get
    End Property

    ''' <summary>
    ''' Me da una tabla hash con los paises autorizados, donde la llave es la clave y el valor es el pais
    ''' </summary>
    <JsonIgnore>
    ReadOnly Property PaisesAutorizados As Hashtable Implements ISecurity.PaisesAutorizados
        Get
            ' Built fresh on each read and left out of JSON serialization by the attribute. Keys
            ' are the clave of the factory's country object, so two available entries that resolve
            ' to the same clave make Add throw.
            Dim t As New Hashtable

            'Revisar unicamente los paises activos
            If paisActivo Is Nothing Then
                ' With no filter every available country is included. After PaisActual(3) only the
                ' entry whose ClavePais is 3 passes the check below.
                For Each u In PaisesDisponibles
                    Dim p As Ipais = FabricaDePaises.getPais(u.ClavePais)
                    t.Add(CInt(p.Clave), p)
                Next
            Else
                For Each u In PaisesDisponibles
                    ' ContainsKey compares the boxed Integer ClavePais with the filter's keys. A
                    ' table given to setPaisActivo needs Integer keys, because a boxed Long 3 does
                    ' not equal a boxed Integer 3.
                    If paisActivo.ContainsKey(u.ClavePais) Then
                        Dim p As Ipais = FabricaDePaises.getPais(u.ClavePais)
                        t.Add(CInt(p.Clave), p)
                    End If
                Next
            End If

            Return t
        End Get
    End Property


    ''' <summary>
    ''' Me da un arreglo con los nombres de los paises disponibles.
    ''' </summary>
    ReadOnly Property NombrePaisesAutorizados As String() Implements ISecurity.NombrePaisesAutorizados
        Get
            ' Reads every available country and ignores the active-country filter, so the names
            ' here can outnumber PaisesAutorizados.
            Return Me.PaisesDisponibles.Select(Function(f) f.NombrePais).ToArray
        End Get
    End Property


    ReadOnly Property ModelosAutorizadosHashtable As Hashtable
        Get
            ' Keyed by model name, with the factory-built model as the value. A name repeated in
            ' ModelosAutorizados makes Add throw.
            Dim regreso As New Hashtable
            For Each u In Me.ModelosAutorizados
                Dim M As model = u
                regreso.Add(M.Nombre, FabricaDeModelos.getModelo(M.Nombre))
            Next
            Return regreso
        End Get
    End Property

    ReadOnly Property ModelosAutorizadosHashtable(ByVal systemPath As String) As Hashtable
        Get
            ' Builds the same table as the parameterless overload.
            Dim regreso As New Hashtable
            For Each u In Me.ModelosAutorizados
                Dim M As model = u
                regreso.Add(M.Nombre, FabricaDeModelos.getModelo(M.Nombre))
            Next
            Return regreso
        End Get
    End Property

    ReadOnly Property cvesPaisesAutorizados As List(Of Integer) Implements ISecurity.cvesPaisesAutorizados
        Get
            ' Gives all available country claves in list order, also regardless of the
            ' active-country filter.
            Return Me.PaisesDisponibles.Select(Function(f) f.ClavePais).ToList
        End Get
    End Property




    ''' <summary>
    ''' Nothing means no filter. Otherwise its keys are the claves of the countries
    ''' PaisesAutorizados may return.
    ''' </summary>
    Private paisActivo As Hashtable
    ''' <summary>
    ''' Backing fields for the read-only MostrarVersionAutomatica and RealizarEvaluacionParalela
    ''' flags.
    ''' </summary>
    Private _mostrarVersionAtm As Boolean
    Private _realizarEvalParalelo As Boolean

    ReadOnly Property EvaluacionCumulosPorPais As Hashtable Implements ISecurity.EvaluacionCumulosPorPais
        Get
            ' Only countries with Cumulos set are added, so every value is True and absence means
            ' False. The key is the country name, and a repeated name makes Add throw.
            Dim regreso As New Hashtable
            For Each u In PaisesDisponibles
                Dim p As Pais = u
                If p.Cumulos Then
                    regreso.Add(p.NombrePais, p.Cumulos)
                End If
            Next
            Return regreso
        End Get
    End Property

    ReadOnly Property MostrarVersionAutomatica As Boolean Implements ISecurity.MostrarVersionAutomatica
        Get
            Return Me._mostrarVersionAtm
        End Get
    End Property

    ReadOnly Property RealizarEvaluacionParalela As Boolean Implements ISecurity.RealizarEvaluacionParalela
        Get
            Return Me._realizarEvalParalelo
        End Get
    End Property

    Public ReadOnly Property ModeloSismo As Boolean Implements ISecurity.ModeloSismo
        Get
            ' Exact, case-sensitive match on the stored name, so a model named "Sismo" gives False
            ' here even though NombreModelosAutorizadosV2 would list it as "SISMO".
            Dim EsteModelo = (From p In Me.ModelosAutorizados Select p.Nombre).Contains("SISMO")
            If EsteModelo = True Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ReadOnly Property ModeloHidro As Boolean Implements ISecurity.ModeloHidro
        Get
            Dim EsteModelo = (From p In Me.ModelosAutorizados Select p.Nombre).Contains("HIDRO")
            If EsteModelo = True Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ReadOnly Property ModeloSismoHidro As Boolean Implements ISecurity.ModeloSismoHidro
        Get
            ' Both lookups always run because VB's And does not short-circuit. Models SISMO and
            ' HIDRO give True, SISMO alone gives False.
            Dim EsteModeloHidro = (From p In Me.ModelosAutorizados Select p.Nombre).Contains("HIDRO")
            Dim EsteModeloSismo = (From p In Me.ModelosAutorizados Select p.Nombre).Contains("SISMO")
            If EsteModeloHidro = True And EsteModeloSismo = True Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ReadOnly Property ModeloVolcan As Boolean Implements ISecurity.ModeloVolcan
        Get
            ' Same exact, case-sensitive name test as ModeloSismo, here for "VOLCAN".
            Dim EsteModelo = (From p In Me.ModelosAutorizados Select p.Nombre).Contains("VOLCAN")
            If EsteModelo = True Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ReadOnly Property VigenciaPorPais As Hashtable Implements ISecurity.VigenciaPorPais
        Get
            ' Returns a new empty table on each read, so anything a caller adds is not kept.
            Return New Hashtable
        End Get
    End Property

    Public Property AplicaSentinel As Boolean

    Public Property CaracteristicaSentinel As Integer

    ReadOnly Property NombreModelosAutorizadosV2 As Hashtable Implements ISecurity.NombreModelosAutorizadosV2
        Get
            Dim t As New Hashtable
            For Each u In ModelosAutorizados
                Dim m As model = u
                ' Key and value are both the upper-cased name, so "sismo" and "SISMO" collide and
                ' the second Add throws.
                Dim NombreUp As String = m.Nombre.ToUpper
                t.Add(NombreUp, NombreUp)
            Next
            Return t
        End Get
    End Property

    ReadOnly Property AalEnabled As Boolean Implements ISecurity.AalEnabled
        Get
            ' Mirrors the AEP flag.
            Return AEP
        End Get
    End Property

    ReadOnly Property MostrarSoloEscenarios As Boolean Implements ISecurity.MostrarSoloEscenarios
        Get
            ' Always False for this class.
            Return False
        End Get
    End Property

    Sub PaisActual(cve As Integer) Implements ISecurity.PaisActual
        ' Looks for the first available country with that clave and replaces the filter with a
        ' one-entry table from clave to name. If nothing matches, the earlier filter stays:
        ' PaisActual(5) with no country 5 leaves the previous selection active.
        For Each p In PaisesDisponibles
            Dim paisDisp As Pais = p
            If cve = paisDisp.ClavePais Then
                Me.paisActivo = New Hashtable
                paisActivo.Add(paisDisp.ClavePais, paisDisp.NombrePais)
                Exit For
            End If
        Next
    End Sub

    Sub setPaisActivo(cves As Hashtable) Implements ISecurity.setPaisActivo
        ' Stores the caller's table reference itself, so later edits to that table change the
        ' filter. Passing Nothing removes filtering.
        Me.paisActivo = cves
    End Sub

    Public Function AmesPorPeligro() As List(Of AmesModelo) Implements ISecurity.AmesPorPeligro
        Dim regreso As New List(Of AmesModelo)
        ' Maps each AmeRecord one to one in order: ID is copied, Archivo becomes Nombre, and
        ' Modelo is copied.
        For Each a In Ames
            Dim A_ As AmeRecord = a
            Dim Am As New AmesModelo
            With Am
                .ID = A_.ID
                .Nombre = A_.Archivo
                .Modelo = A_.Modelo
            End With
            regreso.Add(Am)

        Next
        Return regreso
    End Function

    Public Function ListaAmenazasPermitidas() As List(Of Integer) Implements ISecurity.ListaAmenazasPermitidas
        ' Returns Nothing rather than an empty list, so callers must test the result before
        ' iterating.
        Return Nothing
    End Function

End Class

''' <summary>
''' Authorized model entry. Nombre is what the name-based properties and factory lookups use.
''' </summary>
Public Class model
    Property Clave As Integer
    Property Nombre As String
End Class

''' <summary>
''' Available country entry. ClavePais drives the active filter and factory lookup, and NombrePais
''' keys EvaluacionCumulosPorPais.
''' </summary>
Public Class Pais
    Property ClavePais As Integer
    Property NombrePais As String
    Property Cumulos As Boolean
End Class

''' <summary>
''' Source record for AmesPorPeligro, which renames Archivo to Nombre.
''' </summary>
Public Class AmeRecord
    Property ID As Integer
    Property Modelo As String
    Property Archivo As String
End Class
