' Holds one insurance file's five per-line coverage conditions (building, contents, consequential,
' agreement, combined), together with occupants, a policy grouping type, a policy-level retention
' factor and a first-risk type, and turns them into totals. Most totals and per-line getters read
' the CondicionesDeSeguro values at call time, so results follow those objects' current state.
' ValorAsegurable is the base for validation and for the grouped-policy branches of ValorRetenido
' and ValorIndemnizableBruto. The string-keyed totals share one four-character key scheme that
' swaps individual lines for the combined one, and each constructor resets the shared resource
' culture used for every message.
Imports System
Imports System.Resources
Imports WELTEZO.Herramientas.Utiles

''' <summary>
''' Serializable means binary serialization writes every field, so CondicionesDeSeguro must also be
''' serializable or serializing this object fails.
''' </summary>
<Serializable(), CLSCompliant(True)> Public Class DatosSeguro
	''' <summary>
	''' Each line's conditions are created here and never set to Nothing afterwards. The
	''' constructors and IgualaCon update these instances in place, and SetSeguro replaces them with
	''' new instances.
	''' </summary>
	Private SeguroEdificio As New CondicionesDeSeguro()
	Private SeguroContenidos As New CondicionesDeSeguro
	Private SeguroConsecuenciales As New CondicionesDeSeguro
	Private SeguroConvenio As New CondicionesDeSeguro
	Private SeguroCombinado As New CondicionesDeSeguro
	''' <summary>
	''' Negative counts are accepted when stored and are only reported by ValidaCoherencia.
	''' </summary>
	Private mvarOcupantes As Integer = 0
	''' <summary>
	''' Stays 0 until the full constructor or SetRetencionPolizas sets it, which makes the Agrupadas
	''' and SemiAgrupadas retention 0.
	''' </summary>
	Private mvarRetencionPoliza As Double
	''' <summary>
	''' Remains Nothing when the parameterless constructor is used.
	''' </summary>
	Private mvarTipoDePrimerRiesgo As String
	''' <summary>
	''' Grouping used when the parameterless constructor leaves it unset.
	''' </summary>
	Private mvarTipoPoliza As TiposPoliza = TiposPoliza.Independientes

	''' <summary>
	''' Only the resource culture is set; every other field keeps its declared default.
	''' </summary>
	Public Sub New()
		AsignarCultura()
	End Sub

	''' <summary>
	''' The five arguments are pushed into the field instances through IgualaCon rather than stored,
	''' so this object never holds the caller's references. The culture is set last.
	''' </summary>
	Public Sub New(ByVal segEdif As CondicionesDeSeguro, ByVal segCont As CondicionesDeSeguro, ByVal segConsec As CondicionesDeSeguro, ByVal segConv As CondicionesDeSeguro, ByVal segComb As CondicionesDeSeguro, _
	ByVal ocupantes As Integer, ByVal tipo As TiposPoliza, ByVal RetencionPoliza As Double, ByVal TipoPrimerRiesgo As String)
		SeguroEdificio.IgualaCon(segEdif)
		SeguroContenidos.IgualaCon(segCont)
		SeguroConsecuenciales.IgualaCon(segConsec)
		SeguroConvenio.IgualaCon(segConv)
		SeguroCombinado.IgualaCon(segComb)
		mvarOcupantes = ocupantes
		mvarTipoPoliza = tipo
		mvarRetencionPoliza = RetencionPoliza
		mvarTipoDePrimerRiesgo = TipoPrimerRiesgo
		AsignarCultura()
	End Sub

	''' <summary>
	''' Only the first two letters of the current culture are used, and anything other than "en"
	''' falls back to Spanish. A culture Name shorter than two characters, such as the invariant
	''' culture's empty name, also falls back to Spanish. The resource culture is shared, so every new
	''' instance resets it for all users of Idioma.
	''' </summary>
	Private Sub AsignarCultura()
		Dim CurrentCul As String
		Dim Loc As System.Globalization.CultureInfo
		' Reads the calling thread's culture, so the message language follows whichever thread
		' creates the instance.
		CurrentCul = System.Globalization.CultureInfo.CurrentCulture.Name
		If CurrentCul.Length >= 2 Then CurrentCul = CurrentCul.Substring(0, 2)
		CurrentCul = CurrentCul.ToLower
		Loc = New System.Globalization.CultureInfo("es")
		If CurrentCul = "en" Then
			Loc = New System.Globalization.CultureInfo("en")
		End If
		My.Resources.Idioma.Culture = Loc
	End Sub

	''' <summary>
	''' Gathers localized messages, and an empty list means the data is coherent. Each line's own
	''' messages are prefixed with that line's label in a fixed order: building, contents,
	''' consequential, agreement, combined. The two file-level checks come last.
	''' </summary>
	Public Function ValidaCoherencia() As ArrayList
		Dim ColMensajes As New ArrayList
		Dim ColES As ArrayList
		Dim StrES As String
		Dim k As Integer

		'VALIDA CONDICIONES DE SEGURO DE EDIFICIO
		ColES = SeguroEdificio.ValidaCoherencia()
		' The loop runs 1-based over a 0-based ArrayList, hence Item(k - 1). A line that reports
		' no messages adds nothing.
		For k = 1 To ColES.Count
			StrES = My.Resources.Idioma.Edificio & ColES.Item(k - 1).ToString()
			ColMensajes.Add(StrES)
		Next k
		'VALIDA CONDICIONES DE SEGURO DE CONTENIDOS
		ColES = SeguroContenidos.ValidaCoherencia()
		For k = 1 To ColES.Count
			StrES = My.Resources.Idioma.Contenidos & ColES.Item(k - 1).ToString()
			ColMensajes.Add(StrES)
		Next k
		'VALIDA CONDICIONES DE SEGURO DE CONSECUENCIALES
		ColES = SeguroConsecuenciales.ValidaCoherencia()
		For k = 1 To ColES.Count
			StrES = My.Resources.Idioma.Consecuenciales & ColES.Item(k - 1).ToString()
			ColMensajes.Add(StrES)
		Next k
		'VALIDA CONDICIONES DE SEGURO DE CONVENIO
		ColES = SeguroConvenio.ValidaCoherencia()
		For k = 1 To ColES.Count
			StrES = My.Resources.Idioma.Convenio & ColES.Item(k - 1).ToString()
			ColMensajes.Add(StrES)
		Next k
		'VALIDA CONDICIONES DE SEGURO DE COMBINADO
		ColES = SeguroCombinado.ValidaCoherencia()
		For k = 1 To ColES.Count
			StrES = My.Resources.Idioma.Combinado & ColES.Item(k - 1).ToString()
			ColMensajes.Add(StrES)
		Next k

		'SI SON TODOS NULOS DA ERROR (no hay ningun seguro por eso es que el valor asegurable es nulo
		If ValorAsegurable <= 0 Then
			' ValorAsegurable leaves out the combined line, so a file whose only insurable amount
			' sits in Combinado still gets this message.
			ColMensajes.Add(My.Resources.Idioma.ValorAsegurableTotalNulo)
		End If
		' Zero occupants passes; only negative counts are reported.
		If mvarOcupantes < 0 Then
			ColMensajes.Add(My.Resources.Idioma.NumeroOcupantesNoPuedeSerMenorCero)
		End If
		Return ColMensajes
	End Function


	''' <summary>
	''' Copies the five lines and the occupant count from newSeg. Policy type, retention factor and
	''' first-risk type keep this instance's values, and a Nothing argument throws on the first
	''' access.
	''' </summary>
	Public Sub IgualaCon(ByVal newSeg As DatosSeguro)
		SeguroEdificio.IgualaCon(newSeg.SeguroEdificio)
		SeguroContenidos.IgualaCon(newSeg.SeguroContenidos)
		SeguroConsecuenciales.IgualaCon(newSeg.SeguroConsecuenciales)
		SeguroConvenio.IgualaCon(newSeg.SeguroConvenio)
		SeguroCombinado.IgualaCon(newSeg.SeguroCombinado)
		mvarOcupantes = newSeg.mvarOcupantes
	End Sub

	''' <summary>
	''' No range check is made; the value is used as a plain multiplier in ValorRetenido.
	''' </summary>
	Public Sub SetRetencionPolizas(ByVal newRetPoliza As Double)
		mvarRetencionPoliza = newRetPoliza
	End Sub

	''' <summary>
	''' Each branch stores a new instance built from newSeguro, so later changes to the caller's
	''' object are not seen here. A rubro outside the five cases leaves everything unchanged.
	''' </summary>
	Public Sub SetSeguro(ByVal rubro As TiposRubro, ByVal newSeguro As CondicionesDeSeguro)
		Select Case rubro
			Case TiposRubro.Edificio
				SeguroEdificio = New CondicionesDeSeguro(newSeguro)
			Case TiposRubro.Contenidos
				SeguroContenidos = New CondicionesDeSeguro(newSeguro)
			Case TiposRubro.Consecuencial
				SeguroConsecuenciales = New CondicionesDeSeguro(newSeguro)
			Case TiposRubro.Convenio
				SeguroConvenio = New CondicionesDeSeguro(newSeguro)
			Case TiposRubro.Combinado
				SeguroCombinado = New CondicionesDeSeguro(newSeguro)
		End Select
	End Sub


	''' <summary>
	''' The retained amount depends on the grouping type. A type outside the three cases falls
	''' through and returns 0, the Double default.
	''' </summary>
	Public ReadOnly Property ValorRetenido() As Double
		Get
			Dim Retencion As Double
			Select Case Me.mvarTipoPoliza
				' Starts from Combinado and adds only the lines whose PerteneceLUC is False; the
				' policy-level factor is not applied. Example: combined 100, building 50 not in
				' LUC and contents 30 in LUC give 150.
				Case TiposPoliza.Independientes
					'get the retention for the combined first
					Retencion = SeguroCombinado.ValorIndemnizableRetencion
					'get the retention for the other if the dont belong to the combined
					If SeguroEdificio.PerteneceLUC = False Then
						Retencion += SeguroEdificio.ValorIndemnizableRetencion
					End If
					If SeguroContenidos.PerteneceLUC = False Then
						Retencion += SeguroContenidos.ValorIndemnizableRetencion
					End If
					If SeguroConsecuenciales.PerteneceLUC = False Then
						Retencion += SeguroConsecuenciales.ValorIndemnizableRetencion
					End If
					If SeguroConvenio.PerteneceLUC = False Then
						Retencion += SeguroConvenio.ValorIndemnizableRetencion
					End If
					Return Retencion
				' Example: an insurable total of 1,000 with a factor of 0.25 gives 250.
				Case TiposPoliza.Agrupadas
					Dim Suma As Double
					Suma = ValorAsegurable
					Return Suma * Me.mvarRetencionPoliza
				' Sums the four non-combined lines regardless of PerteneceLUC, leaves Combinado
				' out, and then scales by the factor. Example: 40 + 60 with a factor of 0.5 gives
				' 50.
				Case TiposPoliza.SemiAgrupadas
					'get the retentionfor all the COINCIDENT
					Retencion = SeguroEdificio.ValorIndemnizableRetencion + _
					SeguroContenidos.ValorIndemnizableRetencion + _
					SeguroConsecuenciales.ValorIndemnizableRetencion + _
					SeguroConvenio.ValorIndemnizableRetencion
					Return Retencion * Me.mvarRetencionPoliza
			End Select
		End Get
	End Property

	''' <summary>
	''' Follows the same branches as ValorRetenido without any factor. Independent policies sum
	''' Combinado plus the non-LUC lines, grouped policies return the insurable total, and
	''' semi-grouped policies return the four non-combined gross values. Any other type returns 0.
	''' </summary>
	Public ReadOnly Property ValorIndemnizableBruto() As Double
		Get
			Dim Bruto As Double
			Select Case Me.mvarTipoPoliza
				Case TiposPoliza.Independientes
					'get the valorbrutoindemn for the combined FIRST
					Bruto = SeguroCombinado.ValorIndemnizableBruto
					If SeguroEdificio.PerteneceLUC = False Then
						Bruto += SeguroEdificio.ValorIndemnizableBruto
					End If
					If SeguroContenidos.PerteneceLUC = False Then
						Bruto += SeguroContenidos.ValorIndemnizableBruto
					End If
					If SeguroConsecuenciales.PerteneceLUC = False Then
						Bruto += SeguroConsecuenciales.ValorIndemnizableBruto
					End If
					If SeguroConvenio.PerteneceLUC = False Then
						Bruto += SeguroConvenio.ValorIndemnizableBruto
					End If
					Return Bruto
				Case TiposPoliza.Agrupadas
					Dim Suma As Double
					Suma = ValorAsegurable
					Return Suma
				Case TiposPoliza.SemiAgrupadas
					Bruto = SeguroEdificio.ValorIndemnizableBruto _
					+ SeguroContenidos.ValorIndemnizableBruto _
					+ SeguroConsecuenciales.ValorIndemnizableBruto _
					+ SeguroConvenio.ValorIndemnizableBruto
					Return Bruto
			End Select
		End Get
	End Property


	''' <summary>
	''' Combinado's Asegurable is never added, so this total covers only the four separate lines.
	''' </summary>
	Public ReadOnly Property ValorAsegurable() As Double
		Get
			Dim suma As Double = 0
			suma += SeguroEdificio.Asegurable
			suma += SeguroContenidos.Asegurable
			suma += SeguroConsecuenciales.Asegurable
			suma += SeguroConvenio.Asegurable
			Return suma
		End Get
	End Property

	Public ReadOnly Property ValorTipPrimerRiesgo() As String
		Get
			Return mvarTipoDePrimerRiesgo
		End Get
	End Property

	''' <summary>
	''' This is the default property, so obj("0110") reads it. The four characters stand for
	''' building, contents, consequential and agreement, in that order. A "1" drops that line and
	''' adds Combinado once, so "0110" gives building + combined + agreement. "" and "0000" give the
	''' four lines without Combinado, and any other key, such as one of the wrong length, returns 0.
	''' </summary>
	Default Public ReadOnly Property ValorLimite(ByVal TipoRiesgo As String) As Double
		Get
			Select Case TipoRiesgo
				Case ""
					Return SeguroEdificio.Limite + SeguroContenidos.Limite + SeguroConsecuenciales.Limite + SeguroConvenio.Limite
				Case "0000"
					Return SeguroEdificio.Limite + SeguroContenidos.Limite + SeguroConsecuenciales.Limite + SeguroConvenio.Limite
				Case "0001"
					Return SeguroEdificio.Limite + SeguroContenidos.Limite + SeguroConsecuenciales.Limite + SeguroCombinado.Limite
				Case "0010"
					Return SeguroEdificio.Limite + SeguroContenidos.Limite + SeguroCombinado.Limite + SeguroConvenio.Limite
				Case "0011"
					Return SeguroEdificio.Limite + SeguroContenidos.Limite + SeguroCombinado.Limite
				Case "0100"
					Return SeguroEdificio.Limite + SeguroCombinado.Limite + SeguroConsecuenciales.Limite + SeguroConvenio.Limite
				Case "0101"
					Return SeguroEdificio.Limite + SeguroCombinado.Limite + SeguroConsecuenciales.Limite
				Case "0110"
					Return SeguroEdificio.Limite + SeguroCombinado.Limite + SeguroConvenio.Limite
				Case "0111"
					Return SeguroEdificio.Limite + SeguroCombinado.Limite
				Case "1000"
					Return SeguroCombinado.Limite + SeguroContenidos.Limite + SeguroConsecuenciales.Limite + SeguroConvenio.Limite
				Case "1001"
					Return SeguroCombinado.Limite + SeguroContenidos.Limite + SeguroConsecuenciales.Limite
				Case "1010"
					Return SeguroCombinado.Limite + SeguroContenidos.Limite + SeguroConvenio.Limite
				Case "1011"
					Return SeguroCombinado.Limite + SeguroContenidos.Limite
				Case "1100"
					Return SeguroCombinado.Limite + SeguroConsecuenciales.Limite + SeguroConvenio.Limite
				Case "1101"
					Return SeguroCombinado.Limite + SeguroConsecuenciales.Limite
				Case "1110"
					Return SeguroCombinado.Limite + SeguroConvenio.Limite
				Case "1111"
					Return SeguroCombinado.Limite
			End Select
		End Get
	End Property

	Public ReadOnly Property DeducibleSeguroEdificio() As Double
		Get
			Return SeguroEdificio.Deducible
		End Get
	End Property

	Public ReadOnly Property DeducibleSeguroContenidos() As Double
		Get
			Return SeguroContenidos.Deducible
		End Get
	End Property

	Public ReadOnly Property DeducibleSeguroConsencuenciales() As Double
		Get
			Return SeguroConsecuenciales.Deducible
		End Get
	End Property

	Public ReadOnly Property DeducibleSeguroConvenio() As Double
		Get
			Return SeguroConvenio.Deducible
		End Get
	End Property

	Public ReadOnly Property DeducibleSeguroCombinado() As Double
		Get
			Return SeguroCombinado.Deducible
		End Get
	End Property

	''' <summary>
	''' Uses the same key scheme as ValorLimite, applied to Deducible. Unknown keys return 0.
	''' </summary>
	Public ReadOnly Property ValorDeducible(ByVal TipoRiesgo As String) As Double
		Get
			Select Case TipoRiesgo
				Case ""
					Return SeguroEdificio.Deducible + SeguroContenidos.Deducible + SeguroConsecuenciales.Deducible + SeguroConvenio.Deducible
				Case "0000"
					Return SeguroEdificio.Deducible + SeguroContenidos.Deducible + SeguroConsecuenciales.Deducible + SeguroConvenio.Deducible
				Case "0001"
					Return SeguroEdificio.Deducible + SeguroContenidos.Deducible + SeguroConsecuenciales.Deducible + SeguroCombinado.Deducible
				Case "0010"
					Return SeguroEdificio.Deducible + SeguroContenidos.Deducible + SeguroCombinado.Deducible + SeguroConvenio.Deducible
				Case "0011"
					Return SeguroEdificio.Deducible + SeguroContenidos.Deducible + SeguroCombinado.Deducible
				Case "0100"
					Return SeguroEdificio.Deducible + SeguroCombinado.Deducible + SeguroConsecuenciales.Deducible + SeguroConvenio.Deducible
				Case "0101"
					Return SeguroEdificio.Deducible + SeguroCombinado.Deducible + SeguroConsecuenciales.Deducible
				Case "0110"
					Return SeguroEdificio.Deducible + SeguroCombinado.Deducible + SeguroConvenio.Deducible
				Case "0111"
					Return SeguroEdificio.Deducible + SeguroCombinado.Deducible
				Case "1000"
					Return SeguroCombinado.Deducible + SeguroContenidos.Deducible + SeguroConsecuenciales.Deducible + SeguroConvenio.Deducible
				Case "1001"
					Return SeguroCombinado.Deducible + SeguroContenidos.Deducible + SeguroConsecuenciales.Deducible
				Case "1010"
					Return SeguroCombinado.Deducible + SeguroContenidos.Deducible + SeguroConvenio.Deducible
				Case "1011"
					Return SeguroCombinado.Deducible + SeguroContenidos.Deducible
				Case "1100"
					Return SeguroCombinado.Deducible + SeguroConsecuenciales.Deducible + SeguroConvenio.Deducible
				Case "1101"
					Return SeguroCombinado.Deducible + SeguroConsecuenciales.Deducible
				Case "1110"
					Return SeguroCombinado.Deducible + SeguroConvenio.Deducible
				Case "1111"
					Return SeguroCombinado.Deducible
			End Select
		End Get
	End Property

	Public ReadOnly Property CoaseguroSeguroEdificio() As Double
		Get
			Return SeguroEdificio.Coaseguro
		End Get
	End Property

	Public ReadOnly Property CoaseguroSeguroContenidos() As Double
		Get
			Return SeguroContenidos.Coaseguro
		End Get
	End Property

	Public ReadOnly Property CoaseguroSeguroConsecuenciales() As Double
		Get
			Return SeguroConsecuenciales.Coaseguro
		End Get
	End Property

	Public ReadOnly Property CoaseguroSeguroConvenio() As Double
		Get
			Return SeguroConvenio.Coaseguro
		End Get
	End Property

	Public ReadOnly Property CoaseguroSeguroCombinado() As Double
		Get
			Return SeguroCombinado.Coaseguro
		End Get
	End Property

	''' <summary>
	''' Uses the same key scheme as ValorLimite, applied to Coaseguro. Unknown keys return 0.
	''' </summary>
	Public ReadOnly Property ValorCoaseguro(ByVal TipoRiesgo As String) As Double
		Get
			Select Case TipoRiesgo
				Case ""
					Return SeguroEdificio.Coaseguro + SeguroContenidos.Coaseguro + SeguroConsecuenciales.Coaseguro + SeguroConvenio.Coaseguro
				Case "0000"
					Return SeguroEdificio.Coaseguro + SeguroContenidos.Coaseguro + SeguroConsecuenciales.Coaseguro + SeguroConvenio.Coaseguro
				Case "0001"
					Return SeguroEdificio.Coaseguro + SeguroContenidos.Coaseguro + SeguroConsecuenciales.Coaseguro + SeguroCombinado.Coaseguro
				Case "0010"
					Return SeguroEdificio.Coaseguro + SeguroContenidos.Coaseguro + SeguroCombinado.Coaseguro + SeguroConvenio.Coaseguro
				Case "0011"
					Return SeguroEdificio.Coaseguro + SeguroContenidos.Coaseguro + SeguroCombinado.Coaseguro
				Case "0100"
					Return SeguroEdificio.Coaseguro + SeguroCombinado.Coaseguro + SeguroConsecuenciales.Coaseguro + SeguroConvenio.Coaseguro
				Case "0101"
					Return SeguroEdificio.Coaseguro + SeguroCombinado.Coaseguro + SeguroConsecuenciales.Coaseguro
				Case "0110"
					Return SeguroEdificio.Coaseguro + SeguroCombinado.Coaseguro + SeguroConvenio.Coaseguro
				Case "0111"
					Return SeguroEdificio.Coaseguro + SeguroCombinado.Coaseguro
				Case "1000"
					Return SeguroCombinado.Coaseguro + SeguroContenidos.Coaseguro + SeguroConsecuenciales.Coaseguro + SeguroConvenio.Coaseguro
				Case "1001"
					Return SeguroCombinado.Coaseguro + SeguroContenidos.Coaseguro + SeguroConsecuenciales.Coaseguro
				Case "1010"
					Return SeguroCombinado.Coaseguro + SeguroContenidos.Coaseguro + SeguroConvenio.Coaseguro
				Case "1011"
					Return SeguroCombinado.Coaseguro + SeguroContenidos.Coaseguro
				Case "1100"
					Return SeguroCombinado.Coaseguro + SeguroConsecuenciales.Coaseguro + SeguroConvenio.Coaseguro
				Case "1101"
					Return SeguroCombinado.Coaseguro + SeguroConsecuenciales.Coaseguro
				Case "1110"
					Return SeguroCombinado.Coaseguro + SeguroConvenio.Coaseguro
				Case "1111"
					Return SeguroCombinado.Coaseguro
			End Select
		End Get
	End Property

	''' <summary>
	''' Independientes maps to 1 and both grouped kinds map to 2. Any other value falls through to
	''' 0.
	''' </summary>
	Public ReadOnly Property TipoCartera() As Integer
		Get
			Select Case Me.mvarTipoPoliza
				Case TiposPoliza.Independientes
					Return 1
				Case TiposPoliza.Agrupadas
					Return 2
				Case TiposPoliza.SemiAgrupadas
					Return 2
			End Select
		End Get
	End Property

	''' <summary>
	''' Reads only the building line's Retencion and treats it as a percentage, so 30 becomes 0.3.
	''' </summary>
	Public ReadOnly Property FactorRetencion() As Double
		Get
			Return SeguroEdificio.Retencion / 100
		End Get
	End Property

	''' <summary>
	''' Unlike Seguro, an unknown rubro returns 0 here instead of throwing.
	''' </summary>
	Public ReadOnly Property ValorAsegurablePorRubro(ByVal rubro As TiposRubro) As Double
		Get
			Select Case rubro
				Case TiposRubro.Edificio
					Return SeguroEdificio.Asegurable
				Case TiposRubro.Contenidos
					Return SeguroContenidos.Asegurable
				Case TiposRubro.Consecuencial
					Return SeguroConsecuenciales.Asegurable
				Case TiposRubro.Convenio
					Return SeguroConvenio.Asegurable
				Case TiposRubro.Combinado
					Return SeguroCombinado.Asegurable
			End Select
		End Get
	End Property

	''' <summary>
	''' An unknown rubro returns 0 here, the same as in ValorAsegurablePorRubro.
	''' </summary>
	Public ReadOnly Property ValorLimitePorRubro(ByVal rubro As TiposRubro) As Double
		Get
			Select Case rubro
				Case TiposRubro.Edificio
					Return SeguroEdificio.Limite
				Case TiposRubro.Contenidos
					Return SeguroContenidos.Limite
				Case TiposRubro.Consecuencial
					Return SeguroConsecuenciales.Limite
				Case TiposRubro.Convenio
					Return SeguroConvenio.Limite
				Case TiposRubro.Combinado
					Return SeguroCombinado.Limite
			End Select
		End Get
	End Property

	''' <summary>
	''' Returns the stored instance itself, so changes made through it alter this file's totals and
	''' validation. An unknown rubro throws with the localized message followed by the rubro name.
	''' </summary>
	Public ReadOnly Property Seguro(ByVal rubro As TiposRubro) As CondicionesDeSeguro
		Get
			Select Case rubro
				Case TiposRubro.Edificio
					Return SeguroEdificio
				Case TiposRubro.Contenidos
					Return SeguroContenidos
				Case TiposRubro.Consecuencial
					Return SeguroConsecuenciales
				Case TiposRubro.Convenio
					Return SeguroConvenio
				Case TiposRubro.Combinado
					Return SeguroCombinado
				Case Else
					Throw New Exception(My.Resources.Idioma.SeHaPedidoSeguroRubroInexistente & rubro.ToString())
			End Select
		End Get
	End Property

	Public ReadOnly Property TipoPoliza() As TiposPoliza
		Get
			Return mvarTipoPoliza
		End Get
	End Property

	Public ReadOnly Property Ocupantes() As Integer
		Get
			Return mvarOcupantes
		End Get
	End Property

End Class
