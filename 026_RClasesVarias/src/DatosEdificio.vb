#Region " Option Statements"
Option Explicit On
#End Region

#Region " Imports Statements"
Imports WELTEZO.FileTypes.VBUtils
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions
Imports WELTEZO.SiteEffects
Imports WELTEZO.Seguro
Imports R.ClasesGenerales
Imports WELTEZO.Herramientas
Imports Crisis2008.NewAttenuation
Imports WELTEZO.HazardGrid.ClaseHG.TiposHG
Imports Crisis.Geometry
Imports System.ComponentModel
#End Region

''' <summary>
''' One building record held as a table of named fields. It also holds the vulnerability class and
''' site effect for each active hazard and the grouping zone for each model, and all three are
''' rebuilt on each ValidacionCompleja call.
''' </summary>
<CLSCompliant(True)> _
Public Class DatosEdificio


#Region " Miembros Privados"

  Private mvarCamposOpcVacios As Byte
  Private mvarZonaDiseñoPorSismo As String
  Private mvarTipoDeSuelo As Byte
  Private mvarPeriodoDeSitio As Double


  Private mvarCampos As New Hashtable
  Private mvarNombreCampos As New ArrayList
  Private mvarClasesVul As New Hashtable
  Private mvarEfecSitio As New Hashtable
  Private mvarZonaAgrupacion As New Hashtable
  Private Const INM_VALOR_ASEGURABLE As String = "INM_VALOR_ASEGURABLE"
  Private Const CONVENIO_VALOR_ASEGURABLE As String = "CONVENIO_VALOR_ASEGURABLE"
  Private Const CONSEC_VALOR_ASEGURABLE As String = "CONSEC_VALOR_ASEGURABLE"
  Private Const CONT_VALOR_ASEGURABLE As String = "CONT_VALOR_ASEGURABLE"

#End Region

#Region " New"


  ''' <summary>
  ''' Constructor alternativo que crea la colección de campos con sólo los campos "base"
  ''' </summary>
  Public Sub New(ByVal Ramo As String)

    ' The field set depends on the RAMO passed in. Names are stored trimmed, and the record
    ' loaders use this list as their column list.
    mvarCampos = FabricaDeCampos.CamposAccessUtiles(Ramo)

    'Guardar los nombres de los campos en una Array
    mvarNombreCampos.Clear()
    For Each P As DictionaryEntry In mvarCampos
      mvarNombreCampos.Add(P.Key.ToString.Trim)
    Next


    Call AsignarCultura()


  End Sub

  'Constructor alternativo que crea la colección de campos con los campos "base" mas los que correspondan a los modelos solicitados.
  ''' <summary>
  ''' Constructor alternativo que crea la colección de campos con los campos "base" mas los que correspondan a los modelos solicitados.
  ''' </summary>
  Public Sub New(ByVal Modelos As Hashtable)

    ' The field set is the base fields plus those of each requested model.
    mvarCampos = FabricaDeCampos.CamposAccessUtiles(Modelos)

    'Guardar los nombres de los campos en una Array
    mvarNombreCampos.Clear()
    For Each P As DictionaryEntry In mvarCampos
      mvarNombreCampos.Add(P.Key.ToString.Trim)
    Next


    Call AsignarCultura()


  End Sub

  ''' <summary>
  ''' Spanish is the default resource language, and only a culture whose first two letters are "en"
  ''' switches to English. The culture is set on the shared resource class, so it affects every text
  ''' the process reads from it.
  ''' </summary>
  Private Sub AsignarCultura()
    'asignación de la cultura a los textos de recursos
    Dim cul As String = System.Globalization.CultureInfo.CurrentCulture.Name
    If cul.Length >= 2 Then cul = cul.Substring(0, 2)
    cul = cul.ToLower
    Dim nCulture As New System.Globalization.CultureInfo("es")
    If cul = "en" Then
      nCulture = New System.Globalization.CultureInfo("en")
    End If
    My.Resources.Textos.Culture = nCulture
  End Sub


#End Region

#Region " Valores para Asegurable"

  Public ReadOnly Property NombreINM_VALOR_ASEGURABLE() As String
    'Ocasionado cambio en el generador de metamodelos.
    Get
      Return INM_VALOR_ASEGURABLE
    End Get
  End Property
#End Region

#Region " New a Partir de Access"

  Public ReadOnly Property ValorInmueble() As Double
    Get
      ' An unset insurable value reads as 0 through CDbl(Nothing).
      Return CDbl(Me.Campo(DatosEdificio.INM_VALOR_ASEGURABLE))
    End Get
  End Property

  Public ReadOnly Property ValorContenidos() As Double
    Get
      Return CDbl(Me.Campo(DatosEdificio.CONT_VALOR_ASEGURABLE))
    End Get
  End Property

  Public ReadOnly Property ValorConsecuenciales() As Double
    Get
      Return CDbl(Me.Campo(DatosEdificio.CONSEC_VALOR_ASEGURABLE))
    End Get
  End Property

  Public ReadOnly Property ValorConvenio() As Double
    Get
      Return CDbl(Me.Campo(DatosEdificio.CONVENIO_VALOR_ASEGURABLE))
    End Get
  End Property
#End Region

#Region "Llenar edificio con un registro "
  ''' <summary>
  ''' Este método llena y valida el edificio con los datos de un registro (Cualquiera de estirpe) y de una poliza. 
  ''' La poliza aquí sólo es útil para saber si es independiente, semiagrupada ó agrupada
  ''' </summary>
  ''' <param name="registro"> registro con información</param>
  ''' <param name="fechaDeCorte"> Fecha de corte</param>
  ''' <param name="Poliza"> Cabeza de la poliza</param>
  ''' <param name="paisesAutorizados"> Hashtable con la lista de paises autorizados</param>
  ''' <param name="modelosAutorizados">Hashtable con la lista de modelos que apliquen o sea autorizados</param>
  ''' <returns>resultado y errores que ocurrieron en el proceso</returns>
  ''' <remarks>Actualizado para tomar en cuenta errores al crear el edificio</remarks>
  Private Function LlenaValidaEdificioGeneral(ByRef registro As Hashtable, _
                                            ByVal fechaDeCorte As Date, _
                                            ByVal Poliza As CabezaPoliza, _
                                            ByVal paisesAutorizados As Hashtable, _
                                            ByVal modelosAutorizados As Hashtable) As CResultadosValidacion

    Dim resultados As New CResultadosValidacion
    Dim tempAdvertencias As New ArrayList

    'Validar lectura
    If registro Is Nothing Then
      resultados.Errores.Add(My.Resources.Textos.ElRegistroEsNothing)
      Return resultados
    End If

    Call Me.LlenaCamposGeneral(registro, Poliza.Tipo, resultados)


    'Si hay errores de lectura, paramos aquí mismo
    If resultados.Errores.Count > 0 Then
      Return resultados
    End If

    'Guardamos las advertencias por formatos 
    tempAdvertencias.AddRange(resultados.Advertencias)

    'Si no hubo problemas de lectura, Continuamos con la validación compleja
    resultados = ValidacionCompleja(paisesAutorizados, modelosAutorizados, fechaDeCorte, Poliza)

    'Agregar las advertencias que ocurrieron por formatos, a el conjunto de advertencias encontradas en la validación compleja
    resultados.Advertencias.AddRange(tempAdvertencias)

    Return resultados

  End Function


  Public Function ValidacionCompleja(ByVal paisesAutorizados As Hashtable, ByVal modelosAutorizados As Hashtable, ByVal fechaDeCorte As Date, ByVal poliza As CabezaPoliza) As CResultadosValidacion
    Dim resultados As New CResultadosValidacion

    'Validar pais
    Dim idPais As Integer = Me.Pais
    ' Countries are looked up by the integer CLAVE_PAIS. An unauthorized country ends validation
    ' before locating.
    If Not paisesAutorizados.ContainsKey(idPais) Then
      resultados.Errores.Add(My.Resources.Textos.NoEstaAutorizadoPais & idPais.ToString)
      Return resultados
    End If

    'Encontrar la coordenada espacial
    Dim nPais As Ipais = CType(paisesAutorizados(idPais), Ipais)

    Dim errs As New ArrayList, Advs As New ArrayList
    Dim Cordmodif As PointType = nPais.Localiza(Me.Coordenadas, Me.CUL, Me.PrimeraLineaMar, Me.PrimeraLineaLago, Me.Ramo, errs, Advs)
    resultados.Advertencias.AddRange(Advs)
    ' Warnings from locating are always kept. Errors end validation here, with the coordinates
    ' left unchanged.
    If errs.Count > 0 Then
      resultados.Errores.AddRange(errs)
      Return resultados
    End If

    'Reemplazar las coordenadas originales por las nuevas
    Me.Coordenadas = Cordmodif


    'Determinar las amenazas activas
    Dim amenazasActivas As New ArrayList

    'Recorrer los modelos para ver a cada modelo que le aplique una amenaza
    mvarZonaAgrupacion.Clear()

    For Each DE As DictionaryEntry In modelosAutorizados
      Dim amodelo As IModeloWELTEZO = CType(DE.Value, IModeloWELTEZO)
      ' Only the model whose name equals this building's RAMO contributes active hazards and a
      ' grouping zone. If no model matches, the hazard list stays empty and no vulnerability class
      ' is assigned.
      If amodelo.Nombre = Ramo Then
        'Llenar las amenazas a las que condiciona el modelo
        amodelo.Asegunes(Me)
        amenazasActivas.AddRange(amodelo.ListaDeAmenazasActivas)
        'Encontrar la zona sismica como una propiedad de la ciudad y con respecto al modelo relevante
        Dim zn As String = nPais.ZonaAgrupacion(amodelo.Nombre, Cordmodif)
        mvarZonaAgrupacion.Add(amodelo.Nombre, zn)
      End If
      amodelo = Nothing
    Next

    'Borramos las clases de vul y los efectos de sitio 
    Call BorraClasesVul()
    Call BorraEfectosDeSitio()

    'Encontrar las clases de vul para las amenazas y pais
    For Each amen As TipoAmenaza In amenazasActivas

      'Si es sísmica llenar el espectro de diseño para efectos de sitio, antes de las vul y los Es
      If amen = TipoAmenaza.Sismo Then
        ' The design zone, site period and soil type are set before CreaInstancia(Me) and before
        ' the site-effect lookup, which receive this building. The soil type is derived from the
        ' site period, so these two lines must keep their order.
        Me.ZonaDiseñoPorSismo = nPais.ZonaDiseñoPorSismo(Cordmodif)
        Me.PeriodoDeSitio = nPais.PeriodoDeSitio(Cordmodif)
        Me.TipoDeSuelo = nPais.TipoDeSuelo(Me.PeriodoDeSitio)
      End If

      Dim NombreClase As String = Me.TiposVul(amen)
      NombreClase = Trim(NombreClase)

      Dim laVul As IVul
      Try
        'Recuperar el tipo de vul de la fabrica que se encuentra en Iclases vul
        laVul = VulFactory.getVul(NombreClase)

        'verificar que sea válida para el páis 
        If Not paisesAutorizados.ContainsKey(CInt(laVul.Pais)) Then
          resultados.Errores.Add(String.Format(My.Resources.Textos.LaClaseVul_X_esParaUnPais_02, laVul.ToString, laVul.Pais.ToString))
        Else
          If laVul.Pais <> nPais.Clave Then
            resultados.Errores.Add(String.Format(My.Resources.Textos.LaClaseVul_X_esParaUnPais_02, laVul.ToString, nPais.Nombre))
          End If
        End If

        'verificar que corresponde a la amenaza 
        If laVul.Amenaza <> amen Then
          resultados.Errores.Add(String.Format(My.Resources.Textos.LaClaseVul_X_esParaUnPais_03, laVul.ToString, amen.ToString))
        Else

          'Instanciar la vul
          Dim ErroresAlInstanciarLaVul As ArrayList = laVul.CreaInstancia(Me)

          'Si hay errores dejar de trabajar al respecto, de lo contrario agregar la vul a la coleccion
          If ErroresAlInstanciarLaVul.Count > 0 Then
            resultados.Errores.Add(String.Format(My.Resources.Textos.ErroresInstanciarClaseVul, laVul.ToString))
          Else
            Call Me.AgregaClaseVul(amen, laVul.SuperClon)
          End If

          'Encontrar el efecto de sitio.
          Dim ParaLaAmenaza(0) As Double
          Select Case amen
            Case TipoAmenaza.Sismo
              ReDim ParaLaAmenaza(2)
              ParaLaAmenaza(1) = laVul.Periodo
              ParaLaAmenaza(2) = 0.005
            Case TipoAmenaza.Viento
              ReDim ParaLaAmenaza(1)
              ParaLaAmenaza(1) = laVul.AlturaEntrepiso * Me.NoPisos
            Case Else
              ReDim ParaLaAmenaza(-1)
          End Select

          Dim tempES As IREfectosSitio = nPais.EfectosDeSitio(amen, Me.Coordenadas, ParaLaAmenaza)

          ' A hazard with no site effect is simply left out of EfectosSitio.
          If Not IsNothing(tempES) Then
            Call Me.AgregaEefctosDeSitio(amen, tempES)
          End If

        End If
      Catch ex As Exception
        resultados.Errores.Add(amen.ToString & ": " & ex.Message)
      Finally
        laVul = Nothing
      End Try

    Next

    'Corroborar que no exista inconsistencia de fechas
    If Me.FechaInicio(poliza) > fechaDeCorte Then
      resultados.Errores.Add(My.Resources.Textos.LaFechaInicioVigenciaPosteriorFechaCorte)
    End If
    If Me.FechaFin(poliza) < fechaDeCorte Then
      resultados.Errores.Add(My.Resources.Textos.LaFechaInicioVigenciaAnteriorFechaCorte)
    End If

    'Validar si son consistentes los datos de seguro, con respecto a la información de la poliza
    resultados.Errores.AddRange(ElementosSeguro(poliza).ValidaCoherencia())

    'Validar que el ramo sea el correcto
    If Not poliza.Tipo = TiposPoliza.Independiente Then
      If Ramo <> poliza.Ramo Then
        resultados.Errores.Add(String.Format(My.Resources.Textos.ElRamoNoCoincide, Me.Ramo, poliza.Ramo, poliza.Clave))
      End If
    End If

    'Ultimo paso, determinar si todos los parámetros han sido inicializados
    Dim errMsg As ArrayList
    errMsg = Me.EstaLleno(modelosAutorizados)
    If errMsg.Count > 0 Then
      Dim msg As String
      msg = My.Resources.Textos.ErrorInterno_
      For Each o As Object In errMsg
        resultados.Errores.Add(msg + o.ToString)
      Next
    End If


    'Liberar memoria
    nPais = Nothing
    errs = Nothing
    Advs = Nothing

    Return resultados
  End Function

  ''' <summary>
  ''' Este método llena y valida el edificio con los datos de un registro de aredal. Este método no funciona con edificios con esquema de estirpe.
  ''' </summary>
  ''' <param name="registro">Datarow del adaptador de Access</param>
  ''' <param name="paisesAutorizados">Base de objetos paises para modelos: Cada país debe tener una lista de los modelos autorizados</param>
  ''' <returns>resultados de la validación</returns>
  ''' <remarks></remarks>
  Public Function LlenaEdificioAccess(ByVal registro As DataRow, _
                               ByVal fechaDeCorte As Date, _
                               ByVal Poliza As CabezaPoliza, _
                               ByVal paisesAutorizados As Hashtable, _
                               ByVal modelosAutorizados As Hashtable) As CResultadosValidacion


    Dim RegistroGenerico As New Hashtable


    For Each nomcampo In mvarNombreCampos
      Dim dato As String
      ' Only fields in NombreCampos are copied. DBNull.ToString gives an empty string, so null
      ' columns reach LlenaCamposGeneral as empty values.
      dato = registro(nomcampo.ToString).ToString
      RegistroGenerico.Add(nomcampo.ToString, dato)
    Next

    Return LlenaValidaEdificioGeneral(RegistroGenerico, fechaDeCorte, Poliza, paisesAutorizados, modelosAutorizados)

  End Function

  ''' <summary>
  ''' Este método llena y valida el edificio con los datos de un DataGridViewRow. Este método no funciona con edificios con esquema de estirpe.
  ''' Este método se usa para los Macros Stand Alone
  ''' </summary>
  ''' <param name="registro">Una fila del Datagridview que contiene la información a llenar</param>
  ''' <param name="paisesAutorizados">Base de objetos paises para modelos: Cada país debe tener una lista de los modelos autorizados</param>
  ''' <param name="modelosAutorizados">Modelos autorizados.</param>
  ''' <param name="ramo">Ramo del edificio.</param>
  ''' <returns>Resultados de la validación.</returns>
  ''' <remarks></remarks>
  Public Function LlenaEdificioDGV(ByVal registro As DataGridViewRow, _
                                   ByVal paisesAutorizados As Hashtable, _
                                   ByVal modelosAutorizados As Hashtable, _
                                   ByVal ramo As String) As CResultadosValidacion

    Dim RegistroGenerico As New Hashtable

    For Each nomCampo In mvarNombreCampos
      ' Cell values are kept as Object, and a cell whose value is Nothing ends as a field error in
      ' LlenaCamposGeneral.
      Dim dato As Object = registro.Cells(nomCampo.ToString).Value
      RegistroGenerico.Add(nomCampo.ToString, dato)
    Next

    'El SEGURO Lo definimos como independiente, adecuado o no, porque este modelo está diseñado para independientes.
    Return LlenaValidaEdificioGeneral(RegistroGenerico, Today, New CabezaPoliza(TiposPoliza.Independiente, "INDEP", "INDEP", False), paisesAutorizados, modelosAutorizados)

  End Function
#End Region

#Region "Validar Edificio"

  ''' <summary>
  ''' Corrobora Que Los campos obligatorios están llenos, Que los campos no obligatorios y llenos sean consistentes con la poliza, que los totales que encuentren
  ''' </summary>
  ''' <param name="tipoPoliza"></param>
  ''' <param name="resultados"></param>
  Private Sub LlenaCamposGeneral(ByVal registro As Hashtable, _
                                 ByVal tipoPoliza As TiposPoliza, _
                                 ByRef resultados As CResultadosValidacion)


    Dim Par As DictionaryEntry
    For Each par In Me.mvarCampos
      Dim P As CampoGeneralAccess = CType(par.Value, CampoGeneralAccess)

      'Verificar si es obligatorio el campo para el tipo de poliza
      Dim Obligatorio As Boolean = DatosEdificio.EsObligatorio(P, tipoPoliza)
      Try

        Dim Dato As String
        ' A field value of Nothing makes ToString throw here. That exception is caught below and
        ' reported as an error for the field.
        Dato = registro(par.Key.ToString).ToString

        'si es obligatorio debe tener un valor, no tendría sentido lo contrario
        If Obligatorio Then
          'si el dato es NULO, puede retornar una cadena vacía o un null (VBNULL o DbNull)
          If Dato.Length = 0 Then
            Throw New Exception(My.Resources.Textos.ElCampoobligatorio_X_EstaVacio)
          End If
          P.Value = Dato
        Else
          ' If an optional value fails conversion, the field keeps its prior value and only a
          ' warning is recorded. The warning names that value, or an empty string when the prior
          ' value is Nothing.
          Dim Valordef As Object = P.Value
          If Dato.Length > 0 Then
            Try
              P.Value = Dato
            Catch ex As Exception
              If IsNothing(Valordef) Then
                Valordef = ""
              End If
              resultados.Advertencias.Add(String.Format(My.Resources.Textos.ValorInvalidoParametro_X_SeUsaraDefault, par.Key.ToString, Valordef.ToString))
            End Try
          Else

            'En el caso de los campos SIN VALOR, REVISAR SI EL FAMOSO CAMPO AFECTA LA RESPUESTA ESTRUCTURAL Y REALMENTE DEBERÍA CONVERTIRSE EN CAMPO OBLIGATORIO 
            Select Case P.NombreCampo
              ' These optional fields are not counted as empty when blank. Every other blank
              ' optional field increments CamposOpcVacios, a Byte counter that this loop never
              ' resets.
              Case "AÑO_REFUERZO", "FUE_REFORZADO", "LATITUD", "LONGITUD", "COMB_LIMITE_MAXIMO", "COMB_DEDUCIBLE", "COMB_COASEGURO"
                'Hacer nada, se supone que el dato ya está listo
              Case Else
                'Se supone que no genera errores de edificio
                mvarCamposOpcVacios += 1
            End Select

          End If

        End If

      Catch ex As Exception
        'si falló el obtener la asignación del valor
        Dim msg As Integer = -1
        Dim msgerrCAmpo As String = Nothing
        ' If the message contains "{", the four characters starting at the first "{" are cut out
        ' before the message is lowercased into the field error.
        msg = ex.Message.IndexOf("{")
        If msg > -1 Then
          msgerrCAmpo = ex.Message.Remove(msg, 4)
        Else
          msgerrCAmpo = ex.Message
        End If

        resultados.Errores.Add(String.Format(My.Resources.Textos.ErrorEnDato_X, par.Key.ToString, msgerrCAmpo.ToLower))
        msgerrCAmpo = Nothing
      End Try
      P = Nothing

    Next

  End Sub

  Public Sub Valida(ByVal modelos As Hashtable, ByVal tipoPoliza As TiposPoliza, ByRef resultados As CResultadosValidacion)

    Dim Par As DictionaryEntry
    For Each par In Me.mvarCampos
      Dim P As CampoGeneralAccess = CType(par.Value, CampoGeneralAccess)

      'Verificar si es obligatorio el campo para el tipo de poliza
      Dim Obligatorio As Boolean = DatosEdificio.EsObligatorio(P, tipoPoliza)

      Try

        'si es obligatorio debe tener un valor, no tendría sentido lo contrario
        If Obligatorio Then
          'si el dato es NULO, puede retornar una cadena vacía o un null (VBNULL o DbNull)
          If P.Value Is Nothing Then
            Throw New Exception(String.Format(My.Resources.Textos.CampoObligatorio_X_estaVacio, par.Key.ToString))
          End If
          ' The value is assigned to itself so the field's setter checks it again. Unlike in
          ' LlenaCamposGeneral, an invalid optional value here is reported as an error.
          P.Value = P.Value
        Else
          If Not P.Value Is Nothing Then
            Try
              P.Value = P.Value
            Catch ex As Exception
              resultados.Errores.Add(String.Format(My.Resources.Textos.ValorInvalidoParametro_X_SeUsaraDefault, par.Key.ToString, P.Value.ToString))
            End Try
          Else
          End If
        End If

      Catch ex As Exception
        resultados.Errores.Add(String.Format(My.Resources.Textos.ErrorEnDato_X, par.Key.ToString, ex.Message))
      End Try
    Next

  End Sub

  Private Shared Function EsObligatorio(ByVal P As CampoGeneralAccess, ByVal tipoPoliza As TiposPoliza) As Boolean
    ' A field that is always mandatory wins over the per-type flags. Any policy type outside the
    ' three cases is treated as not mandatory.
    If P.EsObligatorioSiempre Then
      Return True
    Else
      Select Case tipoPoliza
        Case TiposPoliza.Independiente
          If P.EsObligatorioIndep Then
            Return True
          End If
        Case TiposPoliza.SemiAgrupada
          If P.EsObligatorioSemi Then
            Return True
          End If
        Case TiposPoliza.Agrupada
          If P.EsObligatorioAgru Then
            Return True
          End If
      End Select
      Return False
    End If
  End Function

  Public Function EstaLleno(ByVal Modelos As Hashtable) As ArrayList
    Dim faltantes As New ArrayList
    Dim Par As DictionaryEntry
    For Each Par In Me.mvarCampos
      Dim P As CampoGeneralAccess = CType(Par.Value, CampoGeneralAccess)
      If Not P.hasBeenSet Then
        faltantes.Add(String.Format(My.Resources.Textos.ElParametro_X_NoTieneValor, P.NombreCampo))
      End If
    Next
    Return faltantes
  End Function

#End Region

#Region "Acceso a elementos"

  Public ReadOnly Property Campos() As Hashtable
    Get
      Return mvarCampos
    End Get
  End Property

  Public ReadOnly Property NombreCampos() As ArrayList
    Get
      Return mvarNombreCampos
    End Get
  End Property

  ''' <summary>
  ''' A field that was never set returns Nothing, not its default value, so CDbl, CInt and CBool on
  ''' it give 0, 0 and False. An unknown key throws.
  ''' </summary>
  Default Public Property Campo(ByVal key As String) As Object
    Get
      'Si la propiedad se pide en el sentido de un get:
      If mvarCampos.ContainsKey(key) Then
        Dim CampodesdelaVTA As CampoGeneralAccess = CType(mvarCampos(key), CampoGeneralAccess)
        If CampodesdelaVTA.hasBeenSet Then
          Return CampodesdelaVTA.Value
        Else
          Return Nothing
        End If
      Else
        Throw New Exception(String.Format(My.Resources.Textos.ElCampoSolicitado_X_NoExiste, key))
      End If

    End Get
    Set(ByVal value As Object)
      If mvarCampos.ContainsKey(key) Then
        Dim CampodesdelaVTA As CampoGeneralAccess = CType(mvarCampos(key), CampoGeneralAccess)
        CampodesdelaVTA.Value = value
      Else
        Throw New Exception(String.Format(My.Resources.Textos.ElCampoSolicitado_X_NoExiste, key))
      End If
    End Set
  End Property


  Public ReadOnly Property parCampo(ByVal key As String) As CampoGeneralAccess
    Get
      'Si la propiedad se pide en el sentido de un get:
      If mvarCampos.ContainsKey(key) Then
        Dim akcampo As CampoGeneralAccess = CType(mvarCampos(key), CampoGeneralAccess)
        Return akcampo
      Else
        Throw New Exception(String.Format(My.Resources.Textos.ElCampoSolicitado_X_NoExiste, key))
      End If

    End Get
  End Property

#End Region

#Region "VULNERABILIDADES"

  Public Sub BorraClasesVul()
    mvarClasesVul.Clear()
  End Sub

  Public Sub AgregaClaseVul(ByVal tipo As TipoAmenaza, ByVal V As Object)
    ' A second class for the same hazard throws. Callers must clear with BorraClasesVul before
    ' refilling.
    If Me.mvarClasesVul.ContainsKey(tipo) Then
      Throw New InvalidCastException(My.Resources.Textos.SeHaTratadoAgregarClaseVulYaExistente)
    End If

    Me.mvarClasesVul.Add(tipo, V)
    V = Nothing

  End Sub

#End Region

#Region "Efectos de Sitio"

  Public Sub BorraEfectosDeSitio()
    mvarEfecSitio.Clear()
  End Sub

  Public Sub AgregaEefctosDeSitio(ByVal tipo As TipoAmenaza, ByVal ES As Object)
    ' A second site effect for the same hazard throws. Callers must clear with BorraEfectosDeSitio
    ' before refilling.
    If Me.mvarEfecSitio.ContainsKey(tipo) Then
      Throw New InvalidCastException(My.Resources.Textos.SeHaTratadoAgregarES)
    End If

    Me.mvarEfecSitio.Add(tipo, ES)

  End Sub

#End Region

#Region "Acceso Informacion Clases Vul y Efectos de Sitio"



  Public ReadOnly Property ClasesVul() As Hashtable
    Get
      Return mvarClasesVul
    End Get
  End Property

  Public ReadOnly Property EfectosSitio() As Hashtable
    Get
      Return mvarEfecSitio
    End Get
  End Property

  Public ReadOnly Property ZonasDeAgrupacion() As Hashtable
    Get
      Return mvarZonaAgrupacion
    End Get
  End Property

  Public Property ZonaDiseñoPorSismo() As String
    Get
      Return mvarZonaDiseñoPorSismo
    End Get
    Set(ByVal value As String)
      mvarZonaDiseñoPorSismo = value.Trim
    End Set
  End Property

  Public Property TipoDeSuelo() As Byte
    Get
      Return mvarTipoDeSuelo
    End Get
    Set(ByVal value As Byte)
      mvarTipoDeSuelo = value
    End Set
  End Property

  Public Property PeriodoDeSitio() As Double
    Get
      Return mvarPeriodoDeSitio
    End Get
    Set(ByVal value As Double)
      mvarPeriodoDeSitio = value
    End Set
  End Property

#End Region

#Region "PROPIEDADES de PAIS,RAMO Y MODELO"

  Public ReadOnly Property Ramo() As String
    Get
      ' If RAMO was never set, Campo returns Nothing and ToString throws.
      Return Me.Campo("RAMO").ToString
    End Get
  End Property

  Public ReadOnly Property NoPisos() As Byte
    Get
      Return CByte(Me.Campo("NUM_PISOS"))
    End Get
  End Property

  Public ReadOnly Property FechaConstruccion() As Integer
    Get
      Return CInt(Me.Campo("AÑO_CONSTRUCCION"))
    End Get
  End Property

  Public ReadOnly Property FueReforzada() As Boolean
    Get
      Return CBool(Me.Campo("FUE_REFORZADO"))
    End Get
  End Property

  Public ReadOnly Property FueReparada() As Boolean
    Get
      Return CBool(Me.Campo("FUE_REPARADO"))
    End Get
  End Property


  Public ReadOnly Property FechaRefuerzo() As Integer
    Get
      Return CInt(Me.Campo("AÑO_REFUERZO"))
    End Get
  End Property

  Public ReadOnly Property SobrePeso() As Boolean
    Get
      Return CBool(Me.Campo("SOBREPESO"))
    End Get
  End Property

  Public ReadOnly Property DañosPrevios() As Boolean
    Get
      Return CBool(Me.Campo("DAÑOS_PREVIOS"))
    End Get
  End Property
  Public ReadOnly Property UsoInmueble() As Integer
    Get
      Return CInt(Me.Campo("USO_INMUEBLE"))
    End Get
  End Property

  Public ReadOnly Property IrreElevacion() As Integer
    Get
      Return CInt(Me.Campo("IRRE_ELEVACION"))
    End Get
  End Property

  Public ReadOnly Property Golpeteo() As Integer
    Get
      Return CInt(Me.Campo("GOLPETEO"))
    End Get
  End Property

  Public ReadOnly Property ColumnasCortas() As Boolean
    Get
      Return CBool(Me.Campo("COLUMNAS_CORTAS"))
    End Get
  End Property

  Public ReadOnly Property EdificioEnEsquina() As Boolean
    Get
      Return CBool(Me.Campo("ESQUINA"))
    End Get
  End Property


  ''' <summary>
  ''' Only independent policies take their dates from the building record. The other types use the
  ''' dates in the policy head, and a head of Nothing falls back to the record.
  ''' </summary>
  Public ReadOnly Property FechaInicio(ByVal cabpol As CabezaPoliza) As Date
    Get
      If cabpol Is Nothing Then
        Return CDate(Me.Campo("FECHA_INICIO"))
      Else
        If cabpol.tipo = TiposPoliza.Independiente Then
          Return CDate(Me.Campo("FECHA_INICIO"))
        Else
          Return cabpol.FechInicio
        End If
      End If
    End Get
  End Property

  Public ReadOnly Property Pais() As Integer
    Get
      Return CInt(Me.Campo("CLAVE_PAIS"))
    End Get
  End Property

  Public ReadOnly Property FechaFin(ByVal cabPol As CabezaPoliza) As Date
    Get
      If cabPol Is Nothing Then
        Return CDate(Me.Campo("FECHA_FIN"))
      Else
        If cabPol.Tipo = TiposPoliza.Independiente Then
          Return CDate(Me.Campo("FECHA_FIN"))
        Else
          Return cabPol.FechaFin
        End If
      End If
    End Get
  End Property


  Public ReadOnly Property NumeroDeRegistro() As Integer
    Get
      Return CInt(Me.Campo("NUM_REGISTRO"))
    End Get
  End Property

  Public ReadOnly Property TiposVul(ByVal tipo As TipoAmenaza) As String
    Get
      ' The field name is "CLASE_" plus the hazard name in upper case, so Sismo reads CLASE_SISMO.
      Dim NombreCampo As String = "CLASE_" + tipo.ToString.Trim.ToUpper
      Return Me.Campo(NombreCampo).ToString
    End Get
  End Property

#End Region

#Region "Obtener DatosSeguro"


  Public Function ElementosSeguro(ByVal cabpol As CabezaPoliza) As DatosSeguro

    Select Case cabpol.Tipo
      Case TiposPoliza.Independiente
        Return SeguroIndividuales()
      Case TiposPoliza.SemiAgrupada
        Return SeguroSemiAgrupadas()
      Case TiposPoliza.Agrupada
        Return SeguroAgrupadas()
    End Select
    ' Any policy type other than the three handled returns Nothing.
    Return Nothing
  End Function

  Private Function SeguroIndividuales() As DatosSeguro

    'VARIABLES DE REGISTRO
    Dim valorAseg As Double = 0
    Dim mitipoPrimerRiesgo As String = Me.Campo("TIPO_PRIMER_RIESGO").ToString
    Dim TipoPrimerRiesgo As String = "0000"
    Dim retencion As Double
    Dim PrimerRiesgo As String

    Dim longitud As Integer = mitipoPrimerRiesgo.Length
    If longitud < 4 Then
      Dim factor As Integer = 4 - mitipoPrimerRiesgo.Length + 1
      ' The Mid statement right-aligns a short first-loss code inside "0000". The start position
      ' is 4 - length + 1, so "11" starts at position 3 and gives "0011", and "1" gives "0001".
      Mid(TipoPrimerRiesgo, factor) = mitipoPrimerRiesgo

    ElseIf longitud > 4 Then
      TipoPrimerRiesgo = mitipoPrimerRiesgo.Substring(1, 4)
    ElseIf longitud = 4 Then
      TipoPrimerRiesgo = mitipoPrimerRiesgo
    End If


    ' One retention percentage from the record applies to all five coverages of an independent
    ' policy.
    retencion = CDbl(Me.Campo("PORCENTAJE_RETENCION"))

    PrimerRiesgo = TipoPrimerRiesgo

    Dim cdSeguroINM As New CondicionesDeSeguro
    cdSeguroINM.SetAsegurable(CDbl(Me.Campo(DatosEdificio.INM_VALOR_ASEGURABLE)))
    cdSeguroINM.SetLimite(CDbl(Me.Campo("INM_LIMITE_MAXIMO")))
    cdSeguroINM.SetDeducible(CDbl(Me.Campo("INM_DEDUCIBLE")))
    cdSeguroINM.SetCoaseguro(CDbl(Me.Campo("INM_COASEGURO")))
    ' Each of the four characters of the first-loss code flags one coverage, in the order
    ' building, contents, consequential and agreed value. Any character other than "0" puts that
    ' coverage in the first-loss group and adds its insurable value to the combined total.
    ' Example: code "1100" with building 500 and contents 200 gives a combined insurable value of
    ' 700.
    cdSeguroINM.PerteneceLUC = IIf(TipoPrimerRiesgo.Substring(0, 1) = "0", False, True)
    If cdSeguroINM.PerteneceLUC Then
      valorAseg += cdSeguroINM.Asegurable
    End If
    cdSeguroINM.SetRetencion(retencion)



    Dim cdSeguroCONT As New CondicionesDeSeguro
    cdSeguroCONT.SetAsegurable(CDbl(Me.Campo(DatosEdificio.CONT_VALOR_ASEGURABLE)))
    cdSeguroCONT.SetLimite(CDbl(Me.Campo("CONT_LIMITE_MAXIMO")))
    cdSeguroCONT.SetDeducible(CDbl(Me.Campo("CONT_DEDUCIBLE")))
    cdSeguroCONT.SetCoaseguro(CDbl(Me.Campo("CONT_COASEGURO")))
    cdSeguroCONT.PerteneceLUC = IIf(TipoPrimerRiesgo.Substring(1, 1) = "0", False, True)
    If cdSeguroCONT.PerteneceLUC Then
      valorAseg += cdSeguroCONT.Asegurable
    End If
    cdSeguroCONT.SetRetencion(retencion)


    Dim cdSeguroCONSEC As New CondicionesDeSeguro
    cdSeguroCONSEC.SetAsegurable(CDbl(Me.Campo(DatosEdificio.CONSEC_VALOR_ASEGURABLE)))
    cdSeguroCONSEC.SetLimite(CDbl(Me.Campo("CONSEC_LIMITE_MAXIMO")))
    cdSeguroCONSEC.SetDeducible(CDbl(Me.Campo("CONSEC_DEDUCIBLE")))
    cdSeguroCONSEC.SetCoaseguro(CDbl(Me.Campo("CONSEC_COASEGURO")))
    cdSeguroCONSEC.PerteneceLUC = IIf(TipoPrimerRiesgo.Substring(2, 1) = "0", False, True)
    If cdSeguroCONSEC.PerteneceLUC Then
      valorAseg += cdSeguroCONSEC.Asegurable
    End If
    cdSeguroCONSEC.SetRetencion(retencion)

    Dim cdSeguroCONV As New CondicionesDeSeguro
    cdSeguroCONV.SetAsegurable(CDbl(Me.Campo(DatosEdificio.CONVENIO_VALOR_ASEGURABLE)))
    cdSeguroCONV.SetLimite(CDbl(Me.Campo("CONVENIO_LIMITE_MAXIMO")))
    cdSeguroCONV.SetDeducible(CDbl(Me.Campo("CONVENIO_DEDUCIBLE")))
    cdSeguroCONV.SetCoaseguro(CDbl(Me.Campo("CONVENIO_COASEGURO")))
    cdSeguroCONV.PerteneceLUC = IIf(TipoPrimerRiesgo.Substring(3, 1) = "0", False, True)
    If cdSeguroCONV.PerteneceLUC Then
      valorAseg += cdSeguroCONV.Asegurable
    End If
    cdSeguroCONV.SetRetencion(retencion)

    Dim cdSeguroCOMB As New CondicionesDeSeguro
    '###################################### VALOR ASEGURABLE COMBINADO ####################################################################################################

    'hay que sumar el valor de todos los asegurables que tengan primer riesgo
    cdSeguroCOMB.SetAsegurable(valorAseg)
    cdSeguroCOMB.SetLimite(CDbl(Me.Campo("COMB_LIMITE_MAXIMO")))
    cdSeguroCOMB.SetDeducible(CDbl(Me.Campo("COMB_DEDUCIBLE")))
    cdSeguroCOMB.SetCoaseguro(CDbl(Me.Campo("COMB_COASEGURO")))
    ' The combined coverage never counts itself in the first-loss group, and it takes limit,
    ' deductible and coinsurance from the COMB_ fields.
    cdSeguroCOMB.PerteneceLUC = False
    cdSeguroCOMB.SetRetencion(retencion)


    Dim cantT As Integer
    ' A field collection without OCUPANTES gives zero occupants rather than throwing.
    If Campos.Contains("OCUPANTES") Then
      cantT = CInt(Me.Campo("OCUPANTES"))
    Else
      cantT = 0
    End If


    Dim DS As New DatosSeguro(cdSeguroINM, cdSeguroCONT, cdSeguroCONSEC, cdSeguroCONV, cdSeguroCOMB, cantT, TiposPoliza.Independiente, 1, PrimerRiesgo)

    Return DS

  End Function

  Private Function SeguroSemiAgrupadas() As DatosSeguro

    'VARIABLES DE REGISTRO
    Dim mitipoPrimerRiesgo As String = Me.Campo("TIPO_PRIMER_RIESGO").ToString
    Dim TipoPrimerRiesgo As String = "0000"
    Dim PrimerRiesgo As String


    Dim longitud As Integer = mitipoPrimerRiesgo.Length
    If longitud < 4 Then
      Dim factor As Integer = 4 - mitipoPrimerRiesgo.Length + 1
      Mid(TipoPrimerRiesgo, factor) = mitipoPrimerRiesgo
    ElseIf longitud > 4 Then
      TipoPrimerRiesgo = mitipoPrimerRiesgo.Substring(1, 4)
    ElseIf longitud = 4 Then
      TipoPrimerRiesgo = mitipoPrimerRiesgo
    End If

    PrimerRiesgo = TipoPrimerRiesgo

    Dim cdSeguroINM As New CondicionesDeSeguro
    cdSeguroINM.SetAsegurable(CDbl(Me.Campo(DatosEdificio.INM_VALOR_ASEGURABLE)))
    ' For semi-grouped policies the limit always equals the insurable value and retention is fixed
    ' at 100, and no coverage joins the first-loss group. Only deductible and coinsurance come
    ' from the record, and the combined coverage keeps its defaults.
    cdSeguroINM.SetLimite(cdSeguroINM.Asegurable)
    cdSeguroINM.SetDeducible(CDbl(Me.Campo("INM_DEDUCIBLE")))
    cdSeguroINM.SetCoaseguro(CDbl(Me.Campo("INM_COASEGURO")))
    cdSeguroINM.PerteneceLUC = False
    cdSeguroINM.SetRetencion(100)

    Dim cdSeguroCONT As New CondicionesDeSeguro
    cdSeguroCONT.SetAsegurable(CDbl(Me.Campo(DatosEdificio.CONT_VALOR_ASEGURABLE)))
    cdSeguroCONT.SetLimite(cdSeguroCONT.Asegurable)
    cdSeguroCONT.SetDeducible(CDbl(Me.Campo("CONT_DEDUCIBLE")))
    cdSeguroCONT.SetCoaseguro(CDbl(Me.Campo("CONT_COASEGURO")))
    cdSeguroCONT.PerteneceLUC = False
    cdSeguroCONT.SetRetencion(100)

    Dim cdSeguroCONSEC As New CondicionesDeSeguro
    cdSeguroCONSEC.SetAsegurable(CDbl(Me.Campo(DatosEdificio.CONSEC_VALOR_ASEGURABLE)))
    cdSeguroCONSEC.SetLimite(cdSeguroCONSEC.Asegurable)
    cdSeguroCONSEC.SetDeducible(CDbl(Me.Campo("CONSEC_DEDUCIBLE")))
    cdSeguroCONSEC.SetCoaseguro(CDbl(Me.Campo("CONSEC_COASEGURO")))
    cdSeguroCONSEC.PerteneceLUC = False
    cdSeguroCONSEC.SetRetencion(100)

    Dim cdSeguroCONV As New CondicionesDeSeguro
    cdSeguroCONV.SetAsegurable(CDbl(Me.Campo(DatosEdificio.CONVENIO_VALOR_ASEGURABLE)))
    cdSeguroCONV.SetLimite(cdSeguroCONV.Asegurable)
    cdSeguroCONV.SetDeducible(CDbl(Me.Campo("CONVENIO_DEDUCIBLE")))
    cdSeguroCONV.SetCoaseguro(CDbl(Me.Campo("CONVENIO_COASEGURO")))
    cdSeguroCONV.PerteneceLUC = False
    cdSeguroCONV.SetRetencion(100)

    Dim cdSeguroCOMB As New CondicionesDeSeguro
    '###################################### VALOR ASEGURABLE COMBINADO ####################################################################################################

    Dim cantT As Integer
    If Campos.Contains("OCUPANTES") Then
      cantT = CInt(Me.Campo("OCUPANTES"))
    Else
      cantT = 0
    End If

    Dim DS As New DatosSeguro(cdSeguroINM, cdSeguroCONT, cdSeguroCONSEC, cdSeguroCONV, cdSeguroCOMB, cantT, TiposPoliza.SemiAgrupada, 1, PrimerRiesgo)
    Return DS

  End Function

  Private Function SeguroAgrupadas() As DatosSeguro
    'VARIABLES DE REGISTRO
    Dim mitipoPrimerRiesgo As String = Me.Campo("TIPO_PRIMER_RIESGO").ToString
    Dim TipoPrimerRiesgo As String = "0000"
    Dim PrimerRiesgo As String

    Dim longitud As Integer = mitipoPrimerRiesgo.Length
    If longitud < 4 Then
      Dim factor As Integer = 4 - mitipoPrimerRiesgo.Length + 1
      Mid(TipoPrimerRiesgo, factor) = mitipoPrimerRiesgo
    ElseIf longitud > 4 Then
      TipoPrimerRiesgo = mitipoPrimerRiesgo.Substring(1, 4)
    ElseIf longitud = 4 Then
      TipoPrimerRiesgo = mitipoPrimerRiesgo
    End If

    PrimerRiesgo = TipoPrimerRiesgo

    Dim cdSeguroINM As New CondicionesDeSeguro
    cdSeguroINM.SetAsegurable(CDbl(Me.Campo(DatosEdificio.INM_VALOR_ASEGURABLE)))
    cdSeguroINM.SetLimite(cdSeguroINM.Asegurable)
    ' For grouped policies deductible and coinsurance are forced to zero as well, so only the four
    ' insurable values are read from the record.
    cdSeguroINM.SetDeducible(0)
    cdSeguroINM.SetCoaseguro(0)
    cdSeguroINM.PerteneceLUC = False
    cdSeguroINM.SetRetencion(100)


    Dim cdSeguroCONT As New CondicionesDeSeguro
    cdSeguroCONT.SetAsegurable(CDbl(Me.Campo(DatosEdificio.CONT_VALOR_ASEGURABLE)))
    cdSeguroCONT.SetLimite(cdSeguroCONT.Asegurable)
    cdSeguroCONT.SetDeducible(0)
    cdSeguroCONT.SetCoaseguro(0)
    cdSeguroCONT.PerteneceLUC = False
    cdSeguroCONT.SetRetencion(100)

    Dim cdSeguroCONSEC As New CondicionesDeSeguro
    cdSeguroCONSEC.SetAsegurable(CDbl(Me.Campo(DatosEdificio.CONSEC_VALOR_ASEGURABLE)))
    cdSeguroCONSEC.SetLimite(cdSeguroCONSEC.Asegurable)
    cdSeguroCONSEC.SetDeducible(0)
    cdSeguroCONSEC.SetCoaseguro(0)
    cdSeguroCONSEC.PerteneceLUC = False
    cdSeguroCONSEC.SetRetencion(100)

    Dim cdSeguroCONV As New CondicionesDeSeguro
    cdSeguroCONV.SetAsegurable(CDbl(Me.Campo(DatosEdificio.CONVENIO_VALOR_ASEGURABLE)))
    cdSeguroCONV.SetLimite(cdSeguroCONV.Asegurable)
    cdSeguroCONV.SetDeducible(0)
    cdSeguroCONV.SetCoaseguro(0)
    cdSeguroCONV.PerteneceLUC = False
    cdSeguroCONV.SetRetencion(100)

    Dim cdSeguroCOMB As New CondicionesDeSeguro
    '###################################### VALOR ASEGURABLE COMBINADO ####################################################################################################

    Dim cantT As Integer
    If Campos.Contains("OCUPANTES") Then
      cantT = CInt(Me.Campo("OCUPANTES"))
    Else
      cantT = 0
    End If

    Dim DS As New DatosSeguro(cdSeguroINM, cdSeguroCONT, cdSeguroCONSEC, cdSeguroCONV, cdSeguroCOMB, cantT, TiposPoliza.Agrupada, 1, PrimerRiesgo)
    Return DS
  End Function

#End Region

#Region "PARÁMETROS CUASI-FIJOS"

  Public Function Hundimientos() As Boolean
    Return CBool(Me.Campo("HUNDIMIENTOS"))
  End Function

  Public Function CUL() As Object
    Return Me.Campo("CODIGO_LOCALIZACION")
  End Function

  Public Function PrimeraLineaMar() As Object
    ' The field set depends on the RAMO or the models, so a missing field is read as False rather
    ' than raising the unknown-field error.
    If Me.mvarCampos.ContainsKey("PRIMERA_LINEA_MAR") Then
      Return Me.Campo("PRIMERA_LINEA_MAR")
    Else
      Return False
    End If
  End Function


  Public Function PrimeraLineaLago() As Object
    If Me.mvarCampos.ContainsKey("PRIMERA_LINEA_LAGO") Then
      Return Me.Campo("PRIMERA_LINEA_LAGO")
    Else
      Return False
    End If
  End Function

  Public Function TipoVentanas() As Integer
    Return CInt(Me.Campo("TIPO_VENTANAS"))
  End Function

  Public Function Azotea() As Boolean
    Return CBool(Me.Campo("AZOTEA"))
  End Function

  Public Function FormaCubierta() As Integer
    Return CInt(Me.Campo("FORMA_CUBIERTA"))
  End Function

  Public Function ObjetosCerca() As Boolean
    Return CBool(Me.Campo("OBJETOS_CERCA"))
  End Function


  Public Function TipoCubierta() As Integer
    Return CInt(Me.Campo("TIPO_CUBIERTA"))
  End Function

  Public Function Piso() As Byte
    Return CByte(Me.Campo("PISO"))
  End Function


#End Region


#Region "Coordenadas"

  Public Property Coordenadas() As PointType
    Get
      Dim longitud As CampoGeneralAccess = Me.parCampo("LONGITUD")
      Dim latitud As CampoGeneralAccess = Me.parCampo("LATITUD")
      ' Both coordinates must be set. Otherwise the result is Nothing, and Localiza receives it as
      ' input.
      If longitud.hasBeenSet And latitud.hasBeenSet Then
        Return New PointType(CDbl(longitud.Value), CDbl(latitud.Value), 0)
      Else
        Return Nothing
      End If
    End Get
    Set(ByVal value As PointType)
      ' Only x and y are stored, and the z component is dropped.
      Me.Campo("LONGITUD") = value.x
      Me.Campo("LATITUD") = value.y
    End Set
  End Property


#End Region

#Region "nuevos parámetros consistentes para el mercado Mexicano 16/02/2012"

  Public Property Fachada() As Integer
    Get

      'Si la propiedad se pide en el sentido de un get:
      Dim nCampo As CampoGeneralAccess = CType(Me.Campos("FACHADA"), CampoGeneralAccess)
      ' An unset field returns the EnteroNulo sentinel instead of Nothing converted to 0, so
      ' callers can tell a missing value from a real zero.
      If nCampo.hasBeenSet() Then
        Return CType(Me.Campo("FACHADA"), Integer)
      Else
        Return CampoGeneralAccess.EnteroNulo
      End If

    End Get
    Set(ByVal value As Integer)
      Me.Campo("FACHADA") = value
    End Set
  End Property

  Public Property SoporteVentanas() As Integer
    Get

      'Si la propiedad se pide en el sentido de un get:
      Dim nCampo As CampoGeneralAccess = CType(Me.Campos("SOPORTE_VENTANA"), CampoGeneralAccess)
      If nCampo.hasBeenSet() Then
        Return CType(Me.Campo("SOPORTE_VENTANA"), Integer)
      Else
        Return CampoGeneralAccess.EnteroNulo
      End If

    End Get
    Set(ByVal value As Integer)
      Me.Campo("SOPORTE_VENTANA") = value
    End Set
  End Property

  Public Property PorcentajeCristalFachada() As Integer
    Get

      'Si la propiedad se pide en el sentido de un get:
      Dim nCampo As CampoGeneralAccess = CType(Me.Campos("PORCENTAJE_CRISTAL_FACHADAS"), CampoGeneralAccess)
      If nCampo.hasBeenSet() Then
        Return CType(Me.Campo("PORCENTAJE_CRISTAL_FACHADAS"), Integer)
      Else
        Return CampoGeneralAccess.EnteroNulo
      End If

    End Get
    Set(ByVal value As Integer)
      Me.Campo("PORCENTAJE_CRISTAL_FACHADAS") = value
    End Set
  End Property

  Public Property PorcentajeDomos() As Integer
    Get

      'Si la propiedad se pide en el sentido de un get:
      Dim nCampo As CampoGeneralAccess = CType(Me.Campos("PORCENTAJE_DOMOS"), CampoGeneralAccess)
      If nCampo.hasBeenSet() Then
        Return CType(Me.Campo("PORCENTAJE_DOMOS"), Integer)
      Else
        Return CampoGeneralAccess.EnteroNulo
      End If

    End Get
    Set(ByVal value As Integer)
      Me.Campo("PORCENTAJE_DOMOS") = value
    End Set
  End Property

  Public Property TipoDomos() As Integer
    Get

      'Si la propiedad se pide en el sentido de un get:
      Dim nCampo As CampoGeneralAccess = CType(Me.Campos("TIPO_DOMOS"), CampoGeneralAccess)
      If nCampo.hasBeenSet() Then
        Return CType(Me.Campo("TIPO_DOMOS"), Integer)
      Else
        Return CampoGeneralAccess.EnteroNulo
      End If

    End Get
    Set(ByVal value As Integer)
      Me.Campo("TIPO_DOMOS") = value
    End Set
  End Property

  Public Property SobreElevacion() As Single
    Get

      'Si la propiedad se pide en el sentido de un get:
      Dim nCampo As CampoGeneralAccess = CType(Me.Campos("SOBREELEVACION_DESPLANTE"), CampoGeneralAccess)
      If nCampo.hasBeenSet() Then
        ' The unset case returns the SimpleNulo sentinel, for the same reason as the integer
        ' fields.
        Return CType(Me.Campo("SOBREELEVACION_DESPLANTE"), Single)
      Else
        Return CampoGeneralAccess.SimpleNulo
      End If

    End Get
    Set(ByVal value As Single)
      Me.Campo("SOBREELEVACION_DESPLANTE") = value
    End Set
  End Property

  Public Property MurosContencion() As Integer
    Get

      'Si la propiedad se pide en el sentido de un get:
      Dim nCampo As CampoGeneralAccess = CType(Me.Campos("MUROS_CONTENCION"), CampoGeneralAccess)
      If nCampo.hasBeenSet() Then
        Return CType(Me.Campo("MUROS_CONTENCION"), Integer)
      Else
        Return CampoGeneralAccess.EnteroNulo
      End If

    End Get
    Set(ByVal value As Integer)
      Me.Campo("MUROS_CONTENCION") = value
    End Set
  End Property

  Public Property TamañoCristal() As Integer
    Get

      'Si la propiedad se pide en el sentido de un get:
      Dim nCampo As CampoGeneralAccess = CType(Me.Campos("TAMAÑO_CRISTAL"), CampoGeneralAccess)
      If nCampo.hasBeenSet() Then
        Return CType(Me.Campo("TAMAÑO_CRISTAL"), Integer)
      Else
        Return CampoGeneralAccess.EnteroNulo
      End If

    End Get
    Set(ByVal value As Integer)
      Me.Campo("TAMAÑO_CRISTAL") = value
    End Set
  End Property

  Public Property IrrePlanta() As Integer
    Get

      'Si la propiedad se pide en el sentido de un get:
      Dim nCampo As CampoGeneralAccess = CType(Me.Campos("IRRE_PLANTA"), CampoGeneralAccess)
      If nCampo.hasBeenSet() Then
        Return CType(Me.Campo("IRRE_PLANTA"), Integer)
      Else
        Return CampoGeneralAccess.EnteroNulo
      End If

    End Get
    Set(ByVal value As Integer)
      Me.Campo("IRRE_PLANTA") = value
    End Set
  End Property

  ''' <summary>
  ''' The count comes from LlenaCamposGeneral and covers blank optional fields outside the excluded
  ''' list.
  ''' </summary>
  Public Property CamposOpcVacios() As Byte
    Get
      Return mvarCamposOpcVacios
    End Get
    Set(ByVal value As Byte)
      mvarCamposOpcVacios = value
    End Set
  End Property

#End Region

End Class
