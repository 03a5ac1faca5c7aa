' Holds the results of one portfolio evaluation: per-temporality loss results, accumulated
' per-building premiums, a running maximum of exposed value, copies of the policies, and an
' excess-of-loss policy over the retained value. It also exports summary metadata to XML and
' computes layer premiums for a policy. The non-default constructors bind each DBF field
' definition to a public method of MiniEdificio by reflection, in the Shared table mvarMetodos, so
' every such construction rebuilds the mapping for all instances. Typical order: build with
' counts, call AgregaResAme or AgregaResAmev2 once per temporality, then
' SetResultadosCorrectos(True), which runs CalculaPML; generaMetadatosXML reads PMLInverso, so
' that array must already be filled.
Option Explicit On

Imports R.ClasesGenerales
Imports R.Cartera
Imports R.ClasesVarias
Imports WELTEZO.LossFunctions
Imports WELTEZO.MiniGraph
Imports WELTEZO.Seguro
Imports WELTEZO.Herramientas
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Globalization

Partial Public Class CResEvaluacion

    'Para poder convertir los resultados en DBF necesitamos asociar a cada variable del DBF un método
    'Creamos un método CreaVariableDBF para todos los campos.
    'Para los campos que no queramos rellenar al crear la instancia de CResEvaluacion el método CreaVariableDBF no hará nada.
    Private Shared mvarCamposDBF As New Hashtable
    ''' <summary>
    ''' Maps a DBF field name to the MiniEdificio MethodInfo that computes it. It is Shared, so a
    ''' constructor that refills it changes the mapping seen by every instance.
    ''' </summary>
    Private Shared mvarMetodos As New Hashtable

    ''' <summary>
    ''' Passed unchanged as the last argument of every PMLFunctions.BetaAnu call in generaPrimasXL.
    ''' </summary>
    Private mvarRho As Double = 0
    Private mvarModelo As String = ""
    Private mvarFechaCorte As Date = Today
    Private mvarValores As New PrimaMultiple
    ''' <summary>
    ''' Running component-wise maximum of exposed value (total, retained, human), updated by each
    ''' AgregaResAme or AgregaResAmev2 call.
    ''' </summary>
    Private mvarMaxExpuesto As New PrimaMultiple

    ''' <summary>
    ''' Changed only through SetResultadosCorrectos; stays False after the full constructor until a
    ''' caller sets it.
    ''' </summary>
    Private mvarResultadosCorrectos As Boolean = False

    ''' <summary>
    ''' One-based: element 0 is never filled, and NumPolizas returns UBound rather than Length.
    ''' </summary>
    Private mvarPolizas() As CabezaPoliza

    ''' <summary>
    ''' Default policy used until the full constructor replaces it with one tied to
    ''' the model.
    ''' </summary>
    Private mvarPolizaXL As New CabezaPoliza(3, "XL", "Desconocido", False)

    ''' <summary>
    ''' Indexed by temporality from 1 to numTemporalidades; slot 0 stays Nothing.
    ''' </summary>
    Private mvarPerdidasPorAmenaza() As ResultadosAmenaza

    ''' <summary>
    ''' Nothing until SetEscenarioMaximo is called; EPMaxEdificio then returns an empty
    ''' PrimaMultiple instead of failing.
    ''' </summary>
    Private mvarEPMax As ResultadosEscenario

    ' PMLS TOTALES Y POR EDIFICIO!!!!
    Private mvarPrimasEdificio() As PrimaMultiple
    Private mvarPMLTotal As New Curva
    Private mvarPMLRetenido As New Curva
    Private mvarPMLHumano As New Curva
    Private mvarPMLInverso() As PrimaMultiple

    ''' <summary>
    ''' Builds the field-to-method map for the given MostrarHumanas flag. Every unresolved field and
    ''' any exception is collected, and if there is at least one, a single generic exception is
    ''' thrown after the loop.
    ''' </summary>
    Public Sub New(ByVal MostrarHumanas As Boolean)
        Dim sErrores As New ArrayList
        Try
            ' NUEVA IMPLEMENTACIÓN!!!! INDEPENDIENTE DEL SISTEMA 
            AsignarCultura()
            'Creamos Campos
            Dim mEdificio As Type = GetType(MiniEdificio)
            ' GetMethods returns only public methods, so a field whose method is not public on
            ' MiniEdificio counts as not found.
            Dim metodos() As System.Reflection.MethodInfo = mEdificio.GetMethods
            ' The factory is constructed with the flag before its Shared CamposDBF table is read
            ' on the next line, so this order must be kept.
            Dim FabDCampos As New FabricaDeCampos(MostrarHumanas)
            mvarCamposDBF = FabricaDeCampos.CamposDBF
            ' Cleared first because the table is Shared and Hashtable.Add throws on a duplicate
            ' key, which would happen when a second instance adds the same field names.
            mvarMetodos.Clear()
            Dim obj As Object
            ' Hashtable enumeration order is unspecified, so fields are resolved in no particular
            ' order.
            For Each obj In mvarCamposDBF
                Dim par As DictionaryEntry = CType(obj, DictionaryEntry)
                Dim campo As CampoGeneralDBF = CType(par.Value, CampoGeneralDBF)
                ' GetMetodo yields Nothing when no method matches, which is the case handled
                ' below.
                Dim m As System.Reflection.MethodInfo = GetMetodo(campo.metodo, metodos)
                If IsNothing(m) Then
                    sErrores.Add(My.Resources.Idioma.NoEncuentraMetodoParaCalcularCampo & campo.Nombre)
                Else : mvarMetodos.Add(campo.Nombre, m)
                End If
            Next
        Catch ex As Exception
            ' An exception here, such as a duplicate field name in Add, ends the loop early and is
            ' recorded like a missing method.
            sErrores.Add(ex.Message)
        End Try

        If sErrores.Count > 0 Then
            Throw New Exception(My.Resources.Idioma.ErrorBusquedaMetodosParaCalcularCampos)
        End If
    End Sub

    ''' <summary>
    ''' Same as the single-argument constructor, except that systemPath is passed on to
    ''' FabricaDeCampos.
    ''' </summary>
    Public Sub New(ByVal MostrarHumanas As Boolean, ByVal systemPath As String)
        Dim sErrores As New ArrayList
        Try
            ' NUEVA IMPLEMENTACIÓN!!!! INDEPENDIENTE DEL SISTEMA 
            AsignarCultura()
            'Creamos Campos
            Dim mEdificio As Type = GetType(MiniEdificio)
            Dim metodos() As System.Reflection.MethodInfo = mEdificio.GetMethods
            Dim FabDCampos As New FabricaDeCampos(MostrarHumanas, systemPath)
            mvarCamposDBF = FabricaDeCampos.CamposDBF
            mvarMetodos.Clear()
            Dim obj As Object

            For Each obj In mvarCamposDBF
                Dim par As DictionaryEntry = CType(obj, DictionaryEntry)
                Dim campo As CampoGeneralDBF = CType(par.Value, CampoGeneralDBF)
                Dim m As System.Reflection.MethodInfo = GetMetodo(campo.metodo, metodos)
                If IsNothing(m) Then
                    sErrores.Add(My.Resources.Idioma.NoEncuentraMetodoParaCalcularCampo & campo.Nombre)
                Else : mvarMetodos.Add(campo.Nombre, m)
                End If
            Next
        Catch ex As Exception
            sErrores.Add(ex.Message)
        End Try

        If sErrores.Count > 0 Then
            Throw New Exception(My.Resources.Idioma.ErrorBusquedaMetodosParaCalcularCampos)
        End If
    End Sub

    ''' <summary>
    ''' Sizes every per-temporality, per-building and per-policy array one past its count so that
    ''' indices start at 1. It then clones the policies and builds the XL policy over the retained
    ''' value.
    ''' </summary>
    Public Sub New(ByVal numTemporalidades As Integer, ByVal numEdificios As Integer, ByVal fechaCorte As Date, ByVal rho As Double, ByVal Valores As PrimaMultiple, ByVal modelo As String, ByVal newPolizas() As CabezaPoliza)

        Dim pol As Integer

        AsignarCultura()

        ' ReDim(n) makes indices 0 to n; only 1 to n get an empty ResultadosAmenaza.
        ReDim mvarPerdidasPorAmenaza(numTemporalidades)
        For i As Integer = 1 To numTemporalidades
            mvarPerdidasPorAmenaza(i) = New ResultadosAmenaza(0, 0)
        Next
        mvarFechaCorte = fechaCorte
        mvarRho = rho
        mvarResultadosCorrectos = False
        ' Copies the values into the existing mvarValores through IgualaCon instead of keeping the
        ' caller's reference.
        mvarValores.IgualaCon(Valores)
        mvarModelo = modelo

        'Inicializamos el array de primas por edificio
        ReDim mvarPrimasEdificio(numEdificios)

        For i As Integer = 1 To numEdificios
            mvarPrimasEdificio(i) = New PrimaMultiple
        Next

        ' newPolizas is treated as one-based: element 0 is ignored, and an array declared with
        ' UBound 3 yields three policies.
        pol = UBound(newPolizas)
        ReDim mvarPolizas(pol)
        For i As Integer = 1 To pol
            mvarPolizas(i) = New CabezaPoliza(1, "", "", False)
            ' The placeholder built on the previous line is replaced by the SuperClon result.
            mvarPolizas(i) = newPolizas(i).SuperClon
        Next


        'Inicializamos la póliza del total retenido
        mvarPolizaXL = New CabezaPoliza(3, "XL", modelo, False)

        ' The XL policy covers one building whose value is the retained part of Valores.
        mvarPolizaXL.AgregaEdificio(1, Valores.Retenida)

        Dim cpa As New Capa
        ' A single layer filled from the retained value; it is the only layer this constructor
        ' adds to the XL policy.
        cpa.Llena(Valores.Retenida, 100, 0, 0)
        mvarPolizaXL.AgregaCapa(cpa)

        ' Asociamos los campos para DBF con su correspondiente campo

        Dim mEdificio As Type = GetType(MiniEdificio)
        Dim metodos() As System.Reflection.MethodInfo = mEdificio.GetMethods
        ' Unlike the other constructors, no FabricaDeCampos is built here: whatever table is
        ' currently Shared is used, and fields without a method are skipped silently instead of
        ' raising an error.
        mvarCamposDBF = FabricaDeCampos.CamposDBF
        mvarMetodos.Clear()
        Dim obj As Object
        For Each obj In mvarCamposDBF
            Dim par As DictionaryEntry = CType(obj, DictionaryEntry)
            Dim campo As CampoGeneralDBF = CType(par.Value, CampoGeneralDBF)
            Dim m As System.Reflection.MethodInfo = GetMetodo(campo.metodo, metodos)
            If IsNothing(m) Then
                'No hago nada
            Else : mvarMetodos.Add(campo.Nombre, m)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Leaves every array as Nothing, so NumPolizas, NumEdificios and NumTempos all return 0.
    ''' </summary>
    Public Sub New()
        AsignarCultura()
    End Sub


    ''' <summary>
    ''' Picks the culture for the resource strings from the first two letters of the current culture
    ''' name: "en-GB" gives "en" and English, while "fr-FR" or an empty invariant name falls back to
    ''' Spanish.
    ''' </summary>
    Private Sub AsignarCultura()
        Dim culturaAsignar As CultureInfo
        Dim culturaActual As String

        culturaActual = CultureInfo.CurrentCulture.Name
        ' me quedo, con los dos primeros caracteres
        If culturaActual.Length >= 2 Then culturaActual = culturaActual.Substring(0, 2)
        culturaActual = culturaActual.ToLower()
        culturaAsignar = New CultureInfo("es")  ' por defecto, la cultura es el español
        If culturaActual = "en" Then
            culturaAsignar = New CultureInfo("en")
        End If
        ' The resource class Culture is Shared, so this affects every resource lookup in the
        ' process, not only this instance.
        My.Resources.Idioma.Culture = culturaAsignar
    End Sub

    Public Property PolizaXL() As CabezaPoliza
        Get
            Return mvarPolizaXL
        End Get
        Set(ByVal Value As CabezaPoliza)
            mvarPolizaXL = Value
        End Set
    End Property


    ''' <summary>
    ''' Default property, so an instance can be indexed directly as obj(i), with i from 1 to
    ''' NumPolizas.
    ''' </summary>
    Default Public ReadOnly Property Poliza(ByVal index As Integer) As CabezaPoliza
        Get
            Return mvarPolizas(index)
        End Get
    End Property

    ''' <summary>
    ''' With ReDim mvarPolizas(3), UBound is 3 and three policies are reported, because slot 0 is
    ''' unused.
    ''' </summary>
    Public ReadOnly Property NumPolizas() As Integer
        Get
            If mvarPolizas Is Nothing Then
                Return 0
            Else : Return UBound(mvarPolizas)
            End If
        End Get
    End Property

    Public ReadOnly Property NumEdificios() As Integer
        Get
            If mvarPrimasEdificio Is Nothing Then
                Return 0
            Else : Return UBound(mvarPrimasEdificio)
            End If
        End Get
    End Property

    Public ReadOnly Property NumTempos() As Integer
        Get
            If mvarPerdidasPorAmenaza Is Nothing Then
                Return 0
            Else : Return UBound(mvarPerdidasPorAmenaza)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sums the earned premium of temporalities 1 to NumTempos with the PrimaMultiple + operator;
    ''' with no temporalities the result is an empty PrimaMultiple.
    ''' </summary>
    Public ReadOnly Property PrimaDevengada() As PrimaMultiple
        Get
            Dim res As New PrimaMultiple
            For i As Integer = 1 To NumTempos
                res = res + mvarPerdidasPorAmenaza(i).PrimaDevengada
            Next
            Return res
        End Get
    End Property

    Public ReadOnly Property PrimaNoDevengada() As PrimaMultiple
        Get
            Dim res As New PrimaMultiple
            For i As Integer = 1 To NumTempos
                res = res + mvarPerdidasPorAmenaza(i).PrimaNoDevengada
            Next
            Return res
        End Get
    End Property

    Public ReadOnly Property Prima() As PrimaMultiple
        Get
            Dim res As New PrimaMultiple
            For i As Integer = 1 To NumTempos
                res = res + mvarPerdidasPorAmenaza(i).Prima
            Next
            Return res
        End Get
    End Property

    Public ReadOnly Property PrimaEdificio(ByVal index As Integer) As PrimaMultiple
        Get
            Return mvarPrimasEdificio(index)
        End Get
    End Property

    Public ReadOnly Property EPMaxEdificio(ByVal index As Integer) As PrimaMultiple
        Get
            If mvarEPMax Is Nothing Then
                Return New PrimaMultiple
            Else : Return mvarEPMax.EPEdificio(index)
            End If
        End Get
    End Property

    Public ReadOnly Property ContieneResultadosCorrectos() As Boolean
        Get
            Return mvarResultadosCorrectos
        End Get
    End Property

    Public ReadOnly Property ModeloAsociado() As String
        Get
            Return mvarModelo
        End Get
    End Property

    Public ReadOnly Property Valores() As PrimaMultiple
        Get
            Return mvarValores
        End Get
    End Property

    Public ReadOnly Property PMLInverso() As PrimaMultiple()
        Get
            Return mvarPMLInverso
        End Get
    End Property

    ''' <summary>
    ''' Merges one temporality result. Its per-building premiums are first added into
    ''' mvarPrimasEdificio and then removed from the caller's object, which is passed ByRef. Only
    ''' after that is the object cloned into slot numTemp, so the stored copy carries no
    ''' per-building premiums.
    ''' </summary>
    Public Sub AgregaResAme(ByVal numTemp As Integer, ByRef newResAme As ResultadosAmenaza)
        Dim maxT, maxR, maxHum As Double

        'Incrementamos las primas por edificio
        For ed1 As Integer = 1 To newResAme.NumEdificios
            ' newResAme.NumEdificios must not exceed this instance's NumEdificios, or the index
            ' goes out of range.
            mvarPrimasEdificio(ed1) = mvarPrimasEdificio(ed1) + newResAme.PrimaEdificio(ed1)
        Next

        'Borramos las primas por edificio en el resultado por amenaza
        newResAme.EliminaPrimasPorEdificio()

        mvarPerdidasPorAmenaza(numTemp) = New ResultadosAmenaza(0, 0)
        mvarPerdidasPorAmenaza(numTemp) = newResAme.SuperClon

        ' The maximum is taken per component: a current value of (100, 60, 5) and a new one of
        ' (80, 70, 3) give (100, 70, 5).
        maxT = Math.Max(mvarMaxExpuesto.Total, newResAme.MaximoValorExpuesto.Total)
        maxR = Math.Max(mvarMaxExpuesto.Retenida, newResAme.MaximoValorExpuesto.Retenida)
        maxHum = Math.Max(mvarMaxExpuesto.Humana, newResAme.MaximoValorExpuesto.Humana)

        mvarMaxExpuesto = New PrimaMultiple(maxT, maxR, maxHum)

        'Recuperamos las primas por cápas resultantes 
        For pol1 As Integer = 1 To NumPolizas
            ' Policies whose Clave has no entry in PrimasPorCapa are left unchanged.
            If newResAme.PrimasPorCapa.ContainsKey(mvarPolizas(pol1).Clave) Then
                Dim mResPrimasCapa() As Double = CType(newResAme.PrimasPorCapa(mvarPolizas(pol1).Clave), Double())
                mvarPolizas(pol1).AgregaPrimasPorCapa(mResPrimasCapa)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Like AgregaResAme, but the per-building premiums come from primas, and aal_dc is optional.
    ''' The object is stored by reference rather than cloned, so later changes by the caller show up
    ''' here.
    ''' </summary>
    Public Sub AgregaResAmev2(ByVal numTemp As Integer, ByRef newResAme As ResultadosAmenaza, ByVal primas() As PrimaMultiple, ByVal aal_dc() As PrimaMultiple)

        Dim maxT, maxR, maxHum As Double

        'Incrementamos las primas por edificio
        For ed1 As Integer = 1 To newResAme.NumEdificios
            mvarPrimasEdificio(ed1) = mvarPrimasEdificio(ed1) + primas(ed1)
            If Not aal_dc Is Nothing Then
                ' A building's aal_dc entry is added only when its Total is positive; with a Total
                ' of 0 the premium stays primas(ed1) alone.
                If aal_dc(ed1).Total > 0 Then
                    mvarPrimasEdificio(ed1) += aal_dc(ed1)
                End If
            End If
        Next

        ' Requires slot numTemp to exist already, which the full constructor ensures for 1 to
        ' numTemporalidades.
        mvarPerdidasPorAmenaza(numTemp).PrimaEdificio = primas

        mvarPerdidasPorAmenaza(numTemp) = New ResultadosAmenaza(0, 0)
        mvarPerdidasPorAmenaza(numTemp) = newResAme

        maxT = Math.Max(mvarMaxExpuesto.Total, newResAme.MaximoValorExpuesto.Total)
        maxR = Math.Max(mvarMaxExpuesto.Retenida, newResAme.MaximoValorExpuesto.Retenida)
        maxHum = Math.Max(mvarMaxExpuesto.Humana, newResAme.MaximoValorExpuesto.Humana)

        mvarMaxExpuesto = New PrimaMultiple(maxT, maxR, maxHum)

        'Recuperamos las primas por cápas resultantes 
        For pol1 As Integer = 1 To NumPolizas
            If newResAme.PrimasPorCapa.ContainsKey(mvarPolizas(pol1).Clave) Then
                Dim mResPrimasCapa() As Double = CType(newResAme.PrimasPorCapa(mvarPolizas(pol1).Clave), Double())
                mvarPolizas(pol1).AgregaPrimasPorCapa(mResPrimasCapa)
            End If
        Next

        mvarPerdidasPorAmenaza(numTemp).PrimaEdificio = newResAme.PrimaEdificio

    End Sub

    ''' <summary>
    ''' Passing True also runs CalculaPML; passing False only clears the flag.
    ''' </summary>
    Public Sub SetResultadosCorrectos(ByVal value As Boolean)
        mvarResultadosCorrectos = value
        If value Then
            CalculaPML()
        End If
    End Sub

    Public Sub SetEscenarioMaximo(ByVal escMax As ResultadosEscenario)
        mvarEPMax = escMax
    End Sub

    ''' <summary>
    ''' Writes one XML file with general data, total and retained PML per return period, and the
    ''' scenario tables. rutaCarteras must have at least four entries, at indices 0 to 3.
    ''' </summary>
    Public Sub generaMetadatosXML(ByVal nombreBase As String, ByVal fechaCorte As Date, ByVal rutaCarteras() As String)
        Dim xml As New xmlRW
        Dim nk As Integer
        Dim keyPath As String
        Dim escenarioCritico As String
        Dim BrutaANeta As String

        ' Fecha de corte.
        nk = xml.addKE("Datos_generales", "", 0, True)

        ' Both dates are written with Date.ToString, so their format follows the current culture.
        xml.addKE("Fecha_corte", fechaCorte.ToString, nk)
        xml.addKE("Fecha_evaluacion", Today.ToString, nk)

        xml.addKE("Version", "2.0", nk)
        ' Versiones de las seguros.
        xml.addKE("Independientes", rutaCarteras(0), nk)
        xml.addKE("Colectivas", rutaCarteras(1), nk)
        xml.addKE("Cumulos", rutaCarteras(2), nk)
        'Ruta y versión de R.RiesgosNV usada
        xml.addKE("RiesgosNV", rutaCarteras(3), nk)

        ' PML Total
        Dim NumPer As Integer = UBound(PeriodosRetornoDefault)
        ' Return periods are read from 1 to UBound, so PMLInverso must hold at least NumPer
        ' elements from index 1.
        xml.addKE("NumPer", NumPer.ToString, nk)

        ' addKE with True returns the index of the new node, which serves as the parent for the
        ' entries that follow.
        Dim nk2 As Integer = xml.addKE("PML_Total", "", nk, True)
        For i As Integer = 1 To NumPer
            ' Keys alternate per period: with two periods the order is TR_T1, PML_T1, TR_T2,
            ' PML_T2.
            keyPath = "TR_T" & CStr(i)
            BrutaANeta = PeriodosRetornoDefault(i).ToString
            xml.addKE(keyPath, BrutaANeta, nk2)
            keyPath = "PML_T" & CStr(i)
            BrutaANeta = PMLInverso(i).Total.ToString
            xml.addKE(keyPath, BrutaANeta, nk2)
        Next i

        ' PML Retenido.
        Dim nk3 As Integer = xml.addKE("PML_Retenido", "", nk, True)
        For i As Integer = 1 To NumPer
            keyPath = "TR_R" & CStr(i)
            BrutaANeta = PeriodosRetornoDefault(i).ToString
            xml.addKE(keyPath, BrutaANeta, nk3)
            keyPath = "PML_R" & CStr(i)
            BrutaANeta = PMLInverso(i).Retenida.ToString
            xml.addKE(keyPath, BrutaANeta, nk3)
        Next i

        ' Escenarios críticos.
        Dim TablaTotal As New DataTable
        Dim TablaRet As New DataTable
        generaTablasEscenariosCriticos(5, TablaTotal, TablaRet)

        ' Total.
        Dim nk4 As Integer = xml.addKE("EC_Total", "", nk, True)

        ' XML keys count from 1, but DataTable rows from 0, hence Rows(i - 1); the columns Nombre,
        ' Esperanza and Expuesto must exist.
        For i As Integer = 1 To TablaTotal.Rows.Count
            keyPath = "NOMBRE_" & CStr(i)
            escenarioCritico = TablaTotal.Rows(i - 1).Item("Nombre").ToString
            xml.addKE(keyPath, escenarioCritico, nk4)
            keyPath = "EP_" & CStr(i)
            escenarioCritico = TablaTotal.Rows(i - 1).Item("Esperanza").ToString
            xml.addKE(keyPath, escenarioCritico, nk4)
            keyPath = "EXP_" & CStr(i)
            escenarioCritico = TablaTotal.Rows(i - 1).Item("Expuesto").ToString
            xml.addKE(keyPath, escenarioCritico, nk4)
        Next i
        ' Retenido.
        Dim nk5 As Integer = xml.addKE("EC_Retenido", "", nk, True)

        For i As Integer = 1 To TablaRet.Rows.Count
            keyPath = "NOMBRE_" & CStr(i)
            escenarioCritico = TablaRet.Rows(i - 1).Item("Nombre").ToString
            xml.addKE(keyPath, escenarioCritico, nk5)
            keyPath = "EP_" & CStr(i)
            escenarioCritico = TablaRet.Rows(i - 1).Item("Esperanza").ToString
            xml.addKE(keyPath, escenarioCritico, nk5)
            keyPath = "EXP_" & CStr(i)
            escenarioCritico = TablaRet.Rows(i - 1).Item("Expuesto").ToString
            xml.addKE(keyPath, escenarioCritico, nk5)
        Next i
        ' Salvamos el archivo.
        xml.writeXML(nombreBase & ".xml")
    End Sub

    ''' <summary>
    ''' Builds the XL chart with the retained PML curve added. It then integrates the first BetaAnu
    ''' element over the policy's net retained value with the trapezoid rule on a 50-point
    ''' logarithmic grid, first over the whole retained range and then over each layer, and stores
    ''' the per-layer integrals as the policy's layer premiums.
    ''' </summary>
    Public Sub generaPrimasXL(ByRef cabPol As CabezaPoliza, ByRef gXl As WELTEZO.MiniGraph.MiniGRAPH)

        Dim Prntc As Double

        ' Generamos la gráfica con las primas y los PML.
        gXl = New WELTEZO.MiniGraph.MiniGRAPH
        ' gXl is ByRef, so the caller receives the chart returned by generaGraficaXL.
        gXl = generaGraficaXL(cabPol)
        Dim pmlR As Curva = curvaPMLRetenido(False)
        pmlR.Color = Color.LightGreen
        gXl.AddCurva(pmlR)
        ' Ahora buscamos la tasa de tarificación.
        ' Calculamos el pml medio (en primas prima neta) para el retenido.
        Dim numPuntos As Integer = 50
        Dim limiteInferior As Double = 0.00001
        Dim limiteSuperior As Double = Valores.Retenida
        ' Log step between grid points. For a range from 1e-5 to 1e6, ln(1e11) ≈ 25.33 divided by
        ' 49 gives ≈ 0.517, so each point is about 1.68 times the previous one. A Retenida value
        ' that is not positive gives a non-finite grid.
        Dim inc As Double = (Math.Log(limiteSuperior) - Math.Log(limiteInferior)) / (numPuntos - 1)
        ' Definimos el array de frecuencias y el de cuantil.
        Dim Frecuencia(numPuntos) As Double
        Dim Cuantil(numPuntos) As Double
        For i1 As Integer = 1 To numPuntos
            ' For i1 = 1 this is exactly limiteInferior, and for i1 = numPuntos it reaches
            ' limiteSuperior up to rounding.
            Dim retorno As Double = Math.Exp(Math.Log(limiteInferior) + (i1 - 1) * inc)
            Cuantil(i1) = cabPol.BrutaANeta(retorno, QuienPaga.Cedente)
            Frecuencia(i1) = PMLFunctions.BetaAnu(retorno, _
                        ClaseDePerdida.Retenida, mvarPerdidasPorAmenaza, mvarRho)(0)
        Next
        ' Calculamos el PML medio en neto.
        Dim pmlMedio As Double = 0
        For i1 As Integer = 2 To numPuntos
            ' Trapezoid step: frequencies 0.02 and 0.01 with quantiles 100 and 200 add (0.03 ×
            ' 100) / 2 = 1.5.
            pmlMedio += (Frecuencia(i1 - 1) + Frecuencia(i1)) * (Cuantil(i1) - Cuantil(i1 - 1)) / 2
        Next
        ' Calculamos la tasa de tarificación.
        Dim Tasa As Double = Prima.Retenida / pmlMedio
        ' Calculamos las primas por capa.
        cabPol.BlanqueaPrimasPorCapa()
        ' Sized NumCapas + 1 so that layers use indices 1 to NumCapas; element 0 stays 0.
        Dim primasCapa(cabPol.NumCapas) As Double
        For i2 As Integer = 1 To cabPol.NumCapas
            ' Each layer's range starts at the previous layer's limit, and Capas(0) is read for
            ' the first layer. The floor of 1e-5 keeps Math.Log finite when that limit is 0.
            limiteInferior = Math.Max(cabPol.Capas(i2 - 1).Limite, 0.00001)
            limiteSuperior = cabPol.Capas(i2).Limite
            inc = (Math.Log(limiteSuperior) - Math.Log(limiteInferior)) / (numPuntos - 1)
            Dim Cuantilneto(numPuntos) As Double
            For i1 As Integer = 1 To numPuntos
                Dim retorno As Double = Math.Exp(Math.Log(limiteInferior) + (i1 - 1) * inc)
                Cuantilneto(i1) = cabPol.BrutaANeta(retorno, QuienPaga.Cedente)
                Frecuencia(i1) = PMLFunctions.BetaAnu(retorno, _
                            ClaseDePerdida.Retenida, mvarPerdidasPorAmenaza, mvarRho)(0)
            Next
            ' Calculamos la prima por capa.
            Prntc = 0
            For i3 As Integer = 2 To numPuntos
                Prntc += (Frecuencia(i3 - 1) + Frecuencia(i3)) * (Cuantilneto(i3) - Cuantilneto(i3 - 1)) / 2
            Next
            primasCapa(i2) = Prntc  ' no multiplicamos por tasa porque al estar calculando la prima neta, no es necesario aplicarle la cinta transportadora
        Next
        ' The layer premiums were blanked just before this, so this call replaces any earlier ones
        ' rather than adding to them.
        cabPol.AgregaPrimasPorCapa(primasCapa)
    End Sub


    ' NUEVA IMPLEMENTACIÓN!!!! INDEPENDIENTE DEL SISTEMA 

    Public Event AvanceCalculo As AvanceCalculoEventHandler
    Public Event AvanceSimulaciones As AvanceSimulacionesEventHandler

    Private Const sTBPrimas As String = "TBPrimas"
    Private Const PmlTableName As String = "TBPML"
    Private Const sTBEscenariosCriticos As String = "TBEscenariosCriticos"
    Public dataSetGeneral As DataSet
    Private custDA As OleDbDataAdapter
    Private objConn As OleDbConnection
    Private rutaBaseDatos As String

End Class
