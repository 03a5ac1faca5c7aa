Imports System.IO
Imports WELTEZO.RandomFunctions
Imports WELTEZO.Seguro

''' ---------------------------------------------------------------------------------------
''' <summary>
''' Representa a un conjunto de coberturas de seguro correlacionadas.
''' </summary>
''' <remarks></remarks>
''' ---------------------------------------------------------------------------------------
<CLSCompliant(True)>
<Serializable()>
Public Class PerdidaColectiva

#Region "Declaracion de variables"
    ''' <summary>
    ''' Running sums over the grouped coverages. Both the standard-deviation sum and the variance
    ''' sum are kept so that Sigma can blend them for any correlation.
    ''' </summary>
    Friend mvarSumaEP As Double
    Friend mvarSumaSigma As Double
    Friend mvarSumaVar As Double
    Friend mvarSumaExp As Double
    ''' <summary>
    ''' mvarPP0 and mvarPP1 are combined by multiplication, not addition, so their neutral value is
    ''' 1 rather than 0.
    ''' </summary>
    Friend mvarPP0 As Double
    Friend mvarPP1 As Double
#End Region

#Region " Constructor gral "
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor de la clase PerdidaColectiva.
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Sub New(newSumaE As Double, _
                   newSumaSigma As Double, _
                   newSumaVar As Double, _
                   newSumaExp As Double, _
                   newP0 As Double, _
                   newP1 As Double)

        mvarSumaEP = newSumaE
        mvarSumaSigma = newSumaSigma
        mvarSumaVar = newSumaVar
        mvarSumaExp = newSumaExp
        mvarPP0 = newP0
        mvarPP1 = newP1

    End Sub

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor por defecto de la clase PerdidaColectiva.
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Sub New()
        mvarSumaEP = 0
        mvarSumaSigma = 0
        mvarSumaVar = 0
        mvarSumaExp = 0
        ' Set to 1, the neutral value for the products formed in AgregaPerdidaPorPoliza and
        ' AgregaIndividual. A 0 here would zero every later product.
        mvarPP0 = 1
        mvarPP1 = 1
    End Sub
#End Region

#Region "Propiedades"
    Public ReadOnly Property SumaSigma() As Double
        Get
            Return mvarSumaSigma
        End Get
    End Property

    Public ReadOnly Property SumaVar() As Double
        Get
            Return mvarSumaVar
        End Get
    End Property

    ''' <summary>
    ''' Blends the independent case (square root of the summed variances) with the fully correlated
    ''' case (sum of the standard deviations). Example: sigmas 3 and 4 give SumaVar 25 and SumaSigma
    ''' 7, so rho 0 yields 5, rho 1 yields 7 and rho 0.5 yields the square root of 37, about 6.08.
    ''' </summary>
    Default Public ReadOnly Property Sigma(rho As Double) As Double
        Get
            Return Math.Sqrt((1 - rho) * mvarSumaVar + rho * mvarSumaSigma ^ 2)
        End Get
    End Property

    Public ReadOnly Property Esperanza() As Double
        Get
            Return mvarSumaEP
        End Get
    End Property

    Public ReadOnly Property Expuesto() As Double
        Get
            Return mvarSumaExp
        End Get
    End Property

    Public ReadOnly Property P0() As Double
        Get
            Return mvarPP0
        End Get
    End Property

    Public ReadOnly Property P1() As Double
        Get
            Return mvarPP1
        End Get
    End Property
#End Region

#Region " Persistencia en binario "
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Guarda el objeto PerdidaColectiva en un BinaryWriter.
    ''' </summary>
    ''' <param name="bw">Archivo binario en que se guardan los datos referentes a esta instancia</param>
    ''' ---------------------------------------------------------------------------------------
    Public Sub GuardaBinario(bw As BinaryWriter)
        ' Writes six doubles, 48 bytes, in this fixed order. LeerBinario reads the same order, so
        ' any change here must be mirrored there and makes earlier files unreadable.
        bw.Write(mvarSumaEP)
        bw.Write(mvarSumaSigma)
        bw.Write(mvarSumaVar)
        bw.Write(mvarSumaExp)
        bw.Write(mvarPP0)
        bw.Write(mvarPP1)
    End Sub

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Carga los datos de una PerdidaColectiva desde un BinaryReader.
    ''' </summary>
    ''' <param name="br">Archivo binario que contiene los datos necesarios para fijar esta instancia</param>
    ''' ---------------------------------------------------------------------------------------
    Public Sub LeerBinario(br As BinaryReader)
        ' Must match the write order in GuardaBinario field by field. A stream that ends early
        ' makes ReadDouble throw.
        mvarSumaEP = br.ReadDouble()
        mvarSumaSigma = br.ReadDouble()
        mvarSumaVar = br.ReadDouble()
        mvarSumaExp = br.ReadDouble()
        mvarPP0 = br.ReadDouble()
        mvarPP1 = br.ReadDouble()
    End Sub
#End Region

#Region "Acumulacion de valores"
    ''' <summary>
    ''' The additive sums are added and the two mvarPP fields are multiplied, so merging losses in
    ''' any order gives the same result. p1 is only read.
    ''' </summary>
    Public Sub AgregaPerdidaPorPoliza(p1 As PerdidaColectiva)
        mvarSumaEP = p1.mvarSumaEP + mvarSumaEP
        mvarSumaSigma = p1.mvarSumaSigma + mvarSumaSigma
        mvarSumaVar = p1.mvarSumaVar + mvarSumaVar
        mvarSumaExp = p1.mvarSumaExp + mvarSumaExp
        mvarPP0 = p1.mvarPP0 * mvarPP0
        mvarPP1 = p1.mvarPP1 * mvarPP1
    End Sub

    ''' <summary>
    ''' Copies the six values, so later changes to newP are not seen here.
    ''' </summary>
    Public Sub IgualaCon(newP As PerdidaColectiva)
        mvarSumaEP = newP.mvarSumaEP
        mvarSumaSigma = newP.mvarSumaSigma
        mvarSumaVar = newP.mvarSumaVar
        mvarSumaExp = newP.mvarSumaExp
        mvarPP0 = newP.mvarPP0
        mvarPP1 = newP.mvarPP1
    End Sub

    Public Sub Clear()
        mvarSumaEP = 0
        mvarSumaSigma = 0
        mvarSumaVar = 0
        mvarSumaExp = 0
        mvarPP0 = 1
        mvarPP1 = 1
    End Sub

    ''' <summary>
    ''' Scaling by c multiplies the expectation and SumaSigma by c and SumaVar by c squared, so
    ''' Sigma(rho) scales by c for every rho. For example, c 2 turns SumaVar 25 into 100. Exposure
    ''' and the mvarPP fields are carried over unchanged. The result is a new object and P is not
    ''' modified.
    ''' </summary>
    Public Shared Operator *(P As PerdidaColectiva, ByVal c As Double) As PerdidaColectiva
        Return New PerdidaColectiva(P.mvarSumaEP * c, _
                                    P.mvarSumaSigma * c, _
                                    P.mvarSumaVar * c * c, _
                                    P.mvarSumaExp, _
                                    P.mvarPP0, _
                                    P.mvarPP1)
    End Operator
#End Region

#Region "Metodos varios"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Modifica la pérdida colectiva agregándole una pérdida individual que libere a la
    ''' primera de la condición multinomial de poseer valores enteros de siniestro.
    ''' </summary>
    ''' <param name="pInd">Pérdida individual que se pretende agregar al colectivo</param>
    ''' ---------------------------------------------------------------------------------------
    Public Sub AgregaIndividual(pInd As PerdidaIndividual)
        ' Each individual adds its standard deviation and its variance separately, which keeps
        ' both ends of the blend in Sigma.
        mvarSumaEP += pInd.Esperanza
        mvarSumaSigma += pInd.DesviacionEstandar
        mvarSumaVar += pInd.Varianza
        mvarSumaExp += pInd.ValorExpuesto
        mvarPP0 *= pInd.P0
        mvarPP1 *= pInd.P1
    End Sub

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Devuelve un objeto de tipo PerdidaColectiva en que todos los valores son nulos.
    ''' </summary>
    ''' <returns></returns>
    ''' ---------------------------------------------------------------------------------------
    Public Shared Function Nula() As PerdidaColectiva
        Return New PerdidaColectiva
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Transforma a la objeto colectivo en un objeto individual buscando un reparto de la
    ''' varianza entre los distintos grupos de pérdida que sea coherente con la situación
    ''' de pérdida total.
    ''' El reparto será el que mejor respete la estructura de correlación conocida y que maximice la 
    ''' probabilidad de siniestro.
    ''' </summary>
    ''' <param name="rho">Correlación que rige la cartera</param>
    ''' <returns></returns>
    ''' ---------------------------------------------------------------------------------------
    Public Function ConvierteEnIndividual(rho As Double) As PerdidaIndividual
        ' Collapses the group into one individual loss whose deviation is Sigma(rho) for the given
        ' correlation.
        Return New PerdidaIndividual(mvarSumaEP, Me(rho), mvarSumaExp, mvarPP0, mvarPP1)
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Devuelve una pérdida colectiva correspondiente a esta pérdida en la que se asume que
    ''' pérdidaDespuésDePoliza es la pérdida adquirida por las distintas pólizas que componen
    ''' la pérdida colectiva.
    ''' </summary>
    ''' <returns></returns>
    ''' ---------------------------------------------------------------------------------------
    Public Function CorrigePorPoliza(PerdidaDespuesDePoliza As PerdidaIndividual, rho As Double) As PerdidaColectiva
        ' Rescales the correlated and independent parts by the same factor, so the result's
        ' Sigma(rho) equals sigmaDespues for this rho. Example: sigmaAntes 10 and sigmaDespues 6
        ' give factor 0.6, so SumaSigma is multiplied by 0.6 and SumaVar by 0.36.
        Dim sigmaAntes As Double = Me(rho)
        Dim sigmaDespues As Double = PerdidaDespuesDePoliza.DesviacionEstandar
        Dim factor As Double = 0
        ' With no spread before the policy the factor stays 0, which avoids dividing by zero and
        ' leaves both sums of the result at zero.
        If sigmaAntes > 0 Then
            factor = sigmaDespues / sigmaAntes
        End If

        Dim Result As New PerdidaColectiva
        ' Expectation, exposure and the mvarPP fields come from the after-policy loss, not from
        ' this group.
        Result = New PerdidaColectiva(PerdidaDespuesDePoliza.Esperanza, _
                                      Me.mvarSumaSigma * factor, _
                                      Me.mvarSumaVar * factor ^ 2, _
                                      PerdidaDespuesDePoliza.ValorExpuesto, _
                                      PerdidaDespuesDePoliza.P0, _
                                      PerdidaDespuesDePoliza.P1)
        Return Result
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Escala el valor del vector que contiene la parte correlacionada del contrario
    ''' mediante el factor input. No cede desvios
    ''' </summary>
    ''' <param name="factor">Factor multiplicativo que se aplica al vector correlacionado</param>
    Public Sub EscalaSigmaPorFactor(factor As Double)
        ' Multiplying SumaSigma by factor and SumaVar by its square scales Sigma(rho) by factor
        ' for every rho. Expectation, exposure and the mvarPP fields are left as they are.
        mvarSumaSigma *= factor
        mvarSumaVar = mvarSumaVar * factor * factor
    End Sub
#End Region

End Class

''' ---------------------------------------------------------------------------------------
''' <summary>
''' Representa a un conjunto de colectivos de pérdida de distintas clases (bruta, retenida y humana).
''' </summary>
''' <remarks></remarks>
''' ---------------------------------------------------------------------------------------
<CLSCompliant(True)>
<Serializable()>
Public Class PerdidaColectivaMultiple

    ''' <summary>
    ''' Created at declaration so the three-argument constructor, which does not create them, can
    ''' copy into them with IgualaCon.
    ''' </summary>
    Friend mvarTotal As New PerdidaColectiva
    Friend mvarRetenida As New PerdidaColectiva
    Friend mvarHumana As New PerdidaColectiva

#Region " Constructor "
    Public Sub New()
        mvarTotal = New PerdidaColectiva
        mvarRetenida = New PerdidaColectiva
        mvarHumana = New PerdidaColectiva
    End Sub

    ''' <summary>
    ''' Builds its own three instances and copies values into them, so the new object shares no
    ''' state with newLoss.
    ''' </summary>
    Public Sub New(newLoss As PerdidaColectivaMultiple)
        mvarTotal = New PerdidaColectiva
        mvarRetenida = New PerdidaColectiva
        mvarHumana = New PerdidaColectiva
        mvarTotal.IgualaCon(newLoss.mvarTotal)
        mvarRetenida.IgualaCon(newLoss.Retenida)
        mvarHumana.IgualaCon(newLoss.Humana)
    End Sub

    Public Sub New(newTotal As PerdidaColectiva,
                   newRetenida As PerdidaColectiva,
                   newHumana As PerdidaColectiva)
        mvarTotal.IgualaCon(newTotal)
        mvarRetenida.IgualaCon(newRetenida)
        mvarHumana.IgualaCon(newHumana)
    End Sub
#End Region

#Region " Persistencia en binario "
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Guarda los datos de la PerdidaColectivaMultiple en formato binario, utilizando
    ''' un BinaryWriter
    ''' </summary>
    ''' <param name="bw">Archivo binario en que se almacenan los datos necesarios para fijar el objeto</param>
    ''' ---------------------------------------------------------------------------------------
    Public Sub GuardarBinario(bw As BinaryWriter)
        ' Writes Total, Retenida and Humana in this order, 144 bytes in all. LeerBinario reads
        ' them back in the same order.
        mvarTotal.GuardaBinario(bw)
        mvarRetenida.GuardaBinario(bw)
        mvarHumana.GuardaBinario(bw)
    End Sub

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Carga los datos de una PerdidaColectivaMultiple en formato binario, utilizando
    ''' un BinaryReader.
    ''' </summary>
    ''' <param name="br">Archivo binario en que se han guardado los datos necesarios para fijar el objeto</param>
    ''' <returns></returns>
    ''' ---------------------------------------------------------------------------------------
    Public Shared Function LeerBinario(br As BinaryReader) As PerdidaColectivaMultiple
        ' Starts from fresh instances and fills them, so the order here must match GuardarBinario.
        Dim R As New PerdidaColectivaMultiple
        R.mvarTotal.LeerBinario(br)
        R.mvarRetenida.LeerBinario(br)
        R.mvarHumana.LeerBinario(br)
        Return R
    End Function
#End Region

#Region "Acumulacion de valores"
    Public Sub IgualaCon(newP As PerdidaColectivaMultiple)
        mvarTotal.IgualaCon(newP.mvarTotal)
        mvarRetenida.IgualaCon(newP.mvarRetenida)
        mvarHumana.IgualaCon(newP.mvarHumana)
    End Sub

    ''' <summary>
    ''' Returns the held instance itself, not a copy, so a caller that changes it changes this
    ''' object. Any other class returns Nothing.
    ''' </summary>
    Default Public ReadOnly Property PorClase(clase As ClaseDePerdida) As PerdidaColectiva
        Get
            Select Case clase
                Case ClaseDePerdida.Total
                    Return mvarTotal
                Case ClaseDePerdida.Retenida
                    Return mvarRetenida
                Case ClaseDePerdida.Humana
                    Return mvarHumana
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    Public ReadOnly Property Total() As PerdidaColectiva
        Get
            Return mvarTotal
        End Get
    End Property

    Public ReadOnly Property Retenida() As PerdidaColectiva
        Get
            Return mvarRetenida
        End Get
    End Property

    Public ReadOnly Property Humana() As PerdidaColectiva
        Get
            Return mvarHumana
        End Get
    End Property

    Public Sub AgregaColectivaMultiple(p1 As PerdidaColectivaMultiple)
        mvarTotal.AgregaPerdidaPorPoliza(p1.mvarTotal)
        mvarRetenida.AgregaPerdidaPorPoliza(p1.mvarRetenida)
        mvarHumana.AgregaPerdidaPorPoliza(p1.mvarHumana)
    End Sub

    Public Sub AgregaIndividualMultiple(p1 As PerdidaIndividualMultiple)
        mvarTotal.AgregaIndividual(p1.mvarTotal)
        mvarRetenida.AgregaIndividual(p1.mvarRetenida)
        mvarHumana.AgregaIndividual(p1.mvarHumana)
    End Sub

    Public Sub Clear()
        mvarTotal.Clear()
        mvarRetenida.Clear()
        mvarHumana.Clear()
    End Sub

    ''' <summary>
    ''' Builds a new object and leaves P unchanged. Each class is scaled by its own operator.
    ''' </summary>
    Public Shared Operator *(P As PerdidaColectivaMultiple, ByVal c As Double) As PerdidaColectivaMultiple
        Dim R As New PerdidaColectivaMultiple
        R.mvarTotal.IgualaCon(P.mvarTotal * c)
        R.mvarRetenida.IgualaCon(P.mvarRetenida * c)
        R.mvarHumana.IgualaCon(P.mvarHumana * c)
        Return R
    End Operator
#End Region

#Region "Metodos varios"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Devuelve un objeto de tipo PerdidaColectiva CrossClass en que todos los valores son nulos.
    ''' </summary>
    ''' <returns></returns>
    ''' ---------------------------------------------------------------------------------------
    Public Shared Function Nula() As PerdidaColectivaMultiple
        Dim R As New PerdidaColectivaMultiple
        R.mvarTotal = PerdidaColectiva.Nula
        R.mvarRetenida = PerdidaColectiva.Nula
        R.mvarHumana = PerdidaColectiva.Nula
        Return R
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Aplica los límites de capa y el reaseguro en cascada que dicta una póliza; el
    ''' algoritmo de aplicación de límites difiere según sea la velocidad de cálculo de
    ''' la función objetivo
    ''' </summary>
    ''' <param name="Cabpol">Cabecera de póliza con la información de coberturas</param>
    ''' <param name="rho">Parámetro de correlación entre riesgos de la cartera</param>
    ''' <param name="EspCapas">Vector que indica la esperanza de las primas retenidas en cada capa; parámetro de salida de la función</param>
    ''' ---------------------------------------------------------------------------------------
    Public Function AplicaLimitePoliza(Cabpol As CabezaPoliza, rho As Double, ByRef EspCapas() As Double) As PerdidaColectivaMultiple
        ' ReDim discards whatever the caller passed in and leaves NumCapas + 1 zeroed entries.
        ' Index 0 is never written here.
        ReDim EspCapas(Cabpol.NumCapas)

        Select Case Cabpol.Tipo
            ' Only EspCapas(1) is set and the other entries stay zero. The result is this same
            ' instance, so later changes to it reach the caller.
            Case TiposPoliza.CapasConSuma
                ' Pérdida retenida, sin reaseguro de capas.
                ' La cláusula de cascada se aplica por prima
                EspCapas(1) = Retenida.Esperanza
                Return Me
            Case TiposPoliza.CapasSinSuma
                Dim EspBruta As New PerdidaIndividual
                ' Layers are applied to the total loss collapsed with rho. The per-class results
                ' then rescale this group's sums.
                EspBruta = mvarTotal.ConvierteEnIndividual(rho)
                Dim EspRetenidaEnCapa(0) As Double

                Dim EsperanzasDespuesDePoliza As PerdidaIndividualMultiple
                EsperanzasDespuesDePoliza = EspBruta.AplicaCapasMultiple(Cabpol, EspCapas)
                Dim EspMultiplePostCapas As PerdidaColectivaMultiple
                EspMultiplePostCapas = CorrigePorPoliza(EsperanzasDespuesDePoliza, rho)
                Return EspMultiplePostCapas
            Case TiposPoliza.ConBeneficio
                Dim EspBruta As PerdidaIndividual
                EspBruta = mvarTotal.ConvierteEnIndividual(rho)
                Dim EspRetenidaEnCapa(0) As Double

                Dim EsperanzasDespuesDePoliza As PerdidaIndividualMultiple
                EsperanzasDespuesDePoliza = EspBruta.AplicaCapasMultiple(Cabpol, EspCapas)
                Dim EspMultiplePostCapas As PerdidaColectivaMultiple
                EspMultiplePostCapas = CorrigePorPoliza(EsperanzasDespuesDePoliza, rho)
                Return EspMultiplePostCapas
            Case Else
                ' Any other policy type raises an exception instead of returning an unchanged
                ' loss.
                Throw New IndexOutOfRangeException(My.Resources.Textos.DesdeAplicaLimPol)

        End Select
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Reparte una pérdida colectiva multinomial entre las distintas clases de pérdida.
    ''' </summary>
    ''' <param name="PerdidaDespuesPoliza">Pérdida que se debe repartir</param>
    ''' <param name="rho">Parámetro de correlación entre los riesgos de la cartera</param>
    ''' <returns></returns>
    ''' ---------------------------------------------------------------------------------------
    Public Function CorrigePorPoliza(PerdidaDespuesPoliza As PerdidaIndividualMultiple, rho As Double) As PerdidaColectivaMultiple

        ' Only Total and Retenida are rescaled, each against its own Sigma(rho). Humana is passed
        ' on unchanged, and the policy result is not used for it.
        Dim tot As PerdidaColectiva = mvarTotal.CorrigePorPoliza(PerdidaDespuesPoliza.Total, rho)
        Dim ret As PerdidaColectiva = mvarRetenida.CorrigePorPoliza(PerdidaDespuesPoliza.Retenida, rho)
        Return New PerdidaColectivaMultiple(tot, ret, mvarHumana)

    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Devuelve un vector de cuatro posiciones donde se fijan los factores que unen las
    ''' esperanzas de las clases de pérdida contenidas en PerdidaNeta y que corresponden
    ''' a la aplicación de una póliza sobre los valores que vienen en PerdidaBruta.
    ''' Los valores se devuelven en el siguiente orden:
    ''' (1) Bruta -> Neta
    ''' (2) Bruta Retenida -> Neta retenida
    ''' (3) Bruta Humana -> Neta Humana
    ''' </summary>
    ''' <param name="pBruta">Pérdida anterior a la aplicación de la póliza, en términos de bruto</param>
    ''' <param name="pNeta">Pérdida posterior a la aplicación de la póliza, en términos de neto</param>
    ''' <returns></returns>
    ''' ---------------------------------------------------------------------------------------
    Public Shared Function CocientesDeEsperanzas(pBruta As PerdidaColectivaMultiple, pNeta As PerdidaColectivaMultiple) As Double()
        ' Indices 1 to 3 carry the ratios and index 0 stays 0, matching the layout
        ' MultiplicaPorFactores reads in PrimaMultiple.
        Dim result(3) As Double

        ' A zero gross expectation yields a ratio of 1, which avoids dividing by zero and leaves a
        ' premium multiplied by it unchanged. Otherwise, for example, gross 200 and net 150 give
        ' 0.75.
        If pBruta.mvarTotal.mvarSumaEP = 0 Then
            result(1) = 1
        Else
            result(1) = pNeta.mvarTotal.mvarSumaEP / pBruta.mvarTotal.mvarSumaEP
        End If


        If pBruta.mvarRetenida.mvarSumaEP = 0 Then
            result(2) = 1
        Else
            result(2) = pNeta.mvarRetenida.mvarSumaEP / pBruta.mvarRetenida.mvarSumaEP
        End If


        If pBruta.mvarHumana.mvarSumaEP = 0 Then
            result(3) = 1
        Else
            result(3) = pNeta.mvarHumana.mvarSumaEP / pBruta.mvarHumana.mvarSumaEP
        End If


        Return result
    End Function
#End Region

End Class
