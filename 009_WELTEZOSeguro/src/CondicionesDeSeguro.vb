''' <summary>
''' Condiciones de seguro de un rubro: valor asegurable, límite, deducible, coaseguro y retención.
''' </summary>
''' <remarks>
''' Deducible, Coaseguro y Retencion son porcentajes de 0 a 100; el deducible se aplica sobre el
''' valor asegurable. PerteneceLUC indica que el rubro queda bajo el límite combinado.
''' </remarks>
<Serializable(), CLSCompliant(True)> Public Class CondicionesDeSeguro
	Private mvarAsegurable As Double
	Private mvarLimite As Double
	Private mvarDeducible As Double
	Private mvarCoaseguro As Double
	Private mvarRetencion As Double
	Public PerteneceLUC As Boolean

	Public Sub New()
	End Sub

	Public Sub New(ByVal copia As CondicionesDeSeguro)
		IgualaCon(copia)
	End Sub

	Public Sub New(ByVal asegurable As Double, ByVal limite As Double, ByVal deducible As Double, ByVal coaseguro As Double, ByVal retencion As Double, ByVal perteneceLUC As Boolean)
		mvarAsegurable = asegurable
		mvarLimite = limite
		mvarDeducible = deducible
		mvarCoaseguro = coaseguro
		mvarRetencion = retencion
		Me.PerteneceLUC = perteneceLUC
	End Sub

	Public Sub IgualaCon(ByVal otra As CondicionesDeSeguro)
		mvarAsegurable = otra.mvarAsegurable
		mvarLimite = otra.mvarLimite
		mvarDeducible = otra.mvarDeducible
		mvarCoaseguro = otra.mvarCoaseguro
		mvarRetencion = otra.mvarRetencion
		PerteneceLUC = otra.PerteneceLUC
	End Sub

	Public Sub SetAsegurable(ByVal valor As Double)
		mvarAsegurable = valor
	End Sub

	Public Sub SetLimite(ByVal valor As Double)
		mvarLimite = valor
	End Sub

	Public Sub SetDeducible(ByVal valor As Double)
		mvarDeducible = valor
	End Sub

	Public Sub SetCoaseguro(ByVal valor As Double)
		mvarCoaseguro = valor
	End Sub

	Public Sub SetRetencion(ByVal valor As Double)
		mvarRetencion = valor
	End Sub

	''' <summary>
	''' Mensajes de las condiciones fuera de rango; vacío si son coherentes.
	''' </summary>
	Public Function ValidaCoherencia() As ArrayList
		Dim retVal As New ArrayList
		If mvarAsegurable < 0 Then retVal.Add(My.Resources.Idioma.AsegurableMenorQueCero)
		If mvarLimite < 0 Then retVal.Add(My.Resources.Idioma.LimiteMenorQueCero)
		If mvarDeducible < 0 Or mvarDeducible > 100 Then retVal.Add(My.Resources.Idioma.DeducibleFueraDeRango)
		If mvarCoaseguro < 0 Or mvarCoaseguro > 100 Then retVal.Add(My.Resources.Idioma.CoaseguroFueraDeRango)
		If mvarRetencion < 0 Or mvarRetencion > 100 Then retVal.Add(My.Resources.Idioma.RetencionFueraDeRango)
		Return retVal
	End Function

	''' <summary>
	''' Máximo que paga el seguro: el valor cubierto (hasta el límite) menos el deducible, por la
	''' parte no coasegurada. Ejemplo: asegurable 1000, límite 800, deducible 5, coaseguro 10 dan
	''' (800 - 50) * 0.9 = 675.
	''' </summary>
	Public ReadOnly Property ValorIndemnizableBruto() As Double
		Get
			Dim cubierto As Double = Math.Min(mvarLimite, mvarAsegurable) - mvarDeducible / 100 * mvarAsegurable
			Return Math.Max(cubierto, 0) * (1 - mvarCoaseguro / 100)
		End Get
	End Property

	''' <summary>
	''' La parte retenida del valor indemnizable bruto.
	''' </summary>
	Public ReadOnly Property ValorIndemnizableRetencion() As Double
		Get
			Return ValorIndemnizableBruto * mvarRetencion / 100
		End Get
	End Property

	Public ReadOnly Property Asegurable() As Double
		Get
			Return mvarAsegurable
		End Get
	End Property

	Public ReadOnly Property Limite() As Double
		Get
			Return mvarLimite
		End Get
	End Property

	Public ReadOnly Property Deducible() As Double
		Get
			Return mvarDeducible
		End Get
	End Property

	Public ReadOnly Property Coaseguro() As Double
		Get
			Return mvarCoaseguro
		End Get
	End Property

	Public ReadOnly Property Retencion() As Double
		Get
			Return mvarRetencion
		End Get
	End Property
End Class
