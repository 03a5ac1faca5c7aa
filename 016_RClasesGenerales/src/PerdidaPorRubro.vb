' Keeps a loss for each of five lines (Edificio, Contenidos, Consecuencial, Convenio and Humana),
' each as its own PerdidaIndividual, and works on them as a group. Clear, IgualaCon and
' AjustaIntegrabilidad apply the same PerdidaIndividual operation to all five fields.
' AplicaSeguroIndividual runs the four economic lines through the terms in a DatosSeguro. Lines
' flagged PerteneceLUC are pooled under the Combinado terms. The function returns a
' before-retention total, a proportional total and the Humana loss unchanged.
' CombinaAmenazasCascada merges several PerdidaPorRubro line by line and then adjusts
' integrability.
Imports WELTEZO.LossFunctions
Imports WELTEZO.FileTypes
Imports WELTEZO.Seguro

<CLSCompliant(True)> Public Class PerdidaPorRubro
    Private mvarEdificio As New PerdidaIndividual
    Private mvarContenidos As New PerdidaIndividual
    Private mvarConsecuencial As New PerdidaIndividual
    Private mvarConvenio As New PerdidaIndividual
    Private mvarHumana As New PerdidaIndividual

    ''' <summary>
    ''' Each field already holds its own new instance, and Clear resets each one.
    ''' </summary>
    Public Sub New()
        mvarEdificio.Clear()
        mvarContenidos.Clear()
        mvarConsecuencial.Clear()
        mvarConvenio.Clear()
        mvarHumana.Clear()
    End Sub
    ''' <summary>
    ''' The arguments are not stored. Each field keeps its own instance and takes its values from
    ''' them through IgualaCon.
    ''' </summary>
    Public Sub New(ByVal edif As PerdidaIndividual, ByVal contenidos As PerdidaIndividual, ByVal consecuenciales As PerdidaIndividual, ByVal convenio As PerdidaIndividual, ByVal humana As PerdidaIndividual)
        mvarEdificio.IgualaCon(edif)
        mvarContenidos.IgualaCon(contenidos)
        mvarConsecuencial.IgualaCon(consecuenciales)
        mvarConvenio.IgualaCon(convenio)
        mvarHumana.IgualaCon(humana)
    End Sub
    Public Sub IgualaCon(ByVal newPr As PerdidaPorRubro)
        ' As in the constructor, this calls IgualaCon on each field.
        mvarEdificio.IgualaCon(newPr.mvarEdificio)
        mvarContenidos.IgualaCon(newPr.mvarContenidos)
        mvarConsecuencial.IgualaCon(newPr.mvarConsecuencial)
        mvarConvenio.IgualaCon(newPr.mvarConvenio)
        mvarHumana.IgualaCon(newPr.mvarHumana)
    End Sub

    Public Sub Clear()
        mvarEdificio.Clear()
        mvarContenidos.Clear()
        mvarConsecuencial.Clear()
        mvarConvenio.Clear()
        mvarHumana.Clear()
    End Sub

    Public Sub AjustaIntegrabilidad()
        mvarEdificio.AjustaIntegrabilidadNueva()
        mvarContenidos.AjustaIntegrabilidadNueva()
        mvarConsecuencial.AjustaIntegrabilidadNueva()
        mvarConvenio.AjustaIntegrabilidadNueva()
        mvarHumana.AjustaIntegrabilidadNueva()
    End Sub

    ''' <summary>
    ''' Only these five values are handled. Any other TiposRubro, such as Combinado, returns
    ''' Nothing.
    ''' </summary>
    Default Public ReadOnly Property Perdida(ByVal rubro As TiposRubro) As PerdidaIndividual
        Get
            Select Case rubro
                Case TiposRubro.Edificio : Return mvarEdificio
                Case TiposRubro.Consecuencial : Return mvarConsecuencial
                Case TiposRubro.Contenidos : Return mvarContenidos
                Case TiposRubro.Convenio : Return mvarConvenio
                Case TiposRubro.Humana : Return mvarHumana
            End Select
            Return Nothing
        End Get
    End Property

    Public Function AplicaSeguroIndividual(ByVal Seguro As DatosSeguro) As PerdidaIndividualMultiple
        Dim pPrBrutaLUC As New PerdidaIndividual
        Dim pPrBrutaEconomica As New PerdidaIndividual
        Dim pPrBrutaHumana As New PerdidaIndividual
        Dim pPrBrutaNeta(4) As PerdidaIndividual
        Dim pPrBrutaAntesRetencion(4) As PerdidaIndividual
        Dim pPrBrutaProporcionReclamo(4) As PerdidaIndividual
        Dim pPrBrutaAntesRetencionEconomica As PerdidaIndividual
        Dim pPrBrutaEconomicaPorProporcion As PerdidaIndividual
        Dim pPrBrutaPorAntesRetencionLUC As PerdidaIndividual
        Dim pPrBrutaPorRubro As PerdidaIndividual

        Dim Rubro As TiposRubro

        ' The loop index is also the array index, so the TiposRubro values from Edificio to
        ' Convenio must lie within 0 to 4.
        For Rubro = TiposRubro.Edificio To TiposRubro.Convenio
            pPrBrutaNeta(Rubro) = New PerdidaIndividual
            ' A line in the LUC group gives up its own net loss and is pooled. This way its terms
            ' come from Seguro(TiposRubro.Combinado) once, and the line is not counted twice
            ' below.
            If Seguro.Seguro(Rubro).PerteneceLUC Then
                pPrBrutaNeta(Rubro) = PerdidaIndividual.Nula()
                pPrBrutaLUC += Me.Perdida(Rubro)
            Else
                pPrBrutaNeta(Rubro).IgualaCon(Me.Perdida(Rubro))
            End If
        Next

        pPrBrutaAntesRetencionEconomica = New PerdidaIndividual
        pPrBrutaEconomicaPorProporcion = New PerdidaIndividual

        For Rubro = TiposRubro.Edificio To TiposRubro.Convenio
            ' Lines with no positive expected loss are skipped, and this includes every LUC line
            ' set to Nula above.
            If pPrBrutaNeta(Rubro).Esperanza > 0 Then
                Dim ArgRubro As PerdidaIndividual
                ' ArgRubro is the line's loss under its own insurance terms. It feeds the
                ' proportional total directly and, when a retention applies, the before-retention
                ' total as well.
                ArgRubro = pPrBrutaNeta(Rubro).BrutaANeta(Seguro.Seguro(Rubro))
                pPrBrutaEconomicaPorProporcion += ArgRubro
                ' A retention of 0 is handled by setting it to 100 temporarily, recomputing
                ' BrutaANeta and then restoring 0. Because the caller's DatosSeguro is changed
                ' during this step, the restore must follow the computation.
                If Seguro.Seguro(Rubro).Retencion = 0 Then
                    Seguro.Seguro(Rubro).SetRetencion(100)
                    pPrBrutaAntesRetencionEconomica += pPrBrutaNeta(Rubro).BrutaANeta(Seguro.Seguro(Rubro))
                    Seguro.Seguro(Rubro).SetRetencion(0)
                Else
                    ' The retention is a percentage, so it is passed as a fraction. For example,
                    ' Retencion 25 passes 0.25 to SacaTotal.
                    pPrBrutaAntesRetencionEconomica += ArgRubro.SacaTotal(Seguro.Seguro(Rubro).Retencion / 100)
                End If
            End If
        Next

        ' The pooled LUC loss is always converted under the Combinado terms, even when no line was
        ' flagged and the pool is still empty.
        pPrBrutaPorAntesRetencionLUC = pPrBrutaLUC.BrutaANeta(Seguro.Seguro(TiposRubro.Combinado))
        pPrBrutaEconomicaPorProporcion += pPrBrutaPorAntesRetencionLUC
        ' This uses the same temporary retention of 100 and restore as for the individual lines,
        ' here on the Combinado entry.
        If Seguro.Seguro(TiposRubro.Combinado).Retencion = 0 Then
            Seguro.Seguro(TiposRubro.Combinado).SetRetencion(100)
            pPrBrutaAntesRetencionEconomica += pPrBrutaLUC.BrutaANeta(Seguro.Seguro(TiposRubro.Combinado))
            Seguro.Seguro(TiposRubro.Combinado).SetRetencion(0)
        Else
            pPrBrutaAntesRetencionEconomica += pPrBrutaPorAntesRetencionLUC.SacaTotal(Seguro.Seguro(TiposRubro.Combinado).Retencion / 100)
        End If

        ' The Humana loss takes no part in the insurance steps and is returned as it stands.
        pPrBrutaPorRubro = Me.Perdida(TiposRubro.Humana)

        Return New PerdidaIndividualMultiple(pPrBrutaAntesRetencionEconomica, pPrBrutaEconomicaPorProporcion, pPrBrutaPorRubro)
    End Function

    Public ReadOnly Property TotalEconomica() As PerdidaIndividual
        Get
            ' Only the four economic lines are summed, and Humana is left out. For example,
            ' Edificio 100 plus Contenidos 50 plus two zeros gives an expected loss of 150.
            Dim sumEsperanza As Double = mvarEdificio.Esperanza + mvarContenidos.Esperanza + mvarConsecuencial.Esperanza + mvarConvenio.Esperanza
            Dim sumValorExpuesto As Double = mvarEdificio.ValorExpuesto + mvarContenidos.ValorExpuesto + mvarConsecuencial.ValorExpuesto + mvarConvenio.ValorExpuesto
            ' Standard deviations are added directly, not in quadrature, so the four lines are
            ' treated as moving together.
            Dim sumDesviacion As Double = mvarEdificio.DesviacionEstandar + mvarContenidos.DesviacionEstandar + mvarConsecuencial.DesviacionEstandar + mvarConvenio.DesviacionEstandar
            Return New PerdidaIndividual(sumEsperanza, sumDesviacion, sumValorExpuesto, 0, 0)
        End Get
    End Property
    Public ReadOnly Property TotalHumana() As PerdidaIndividual
        Get
            Return mvarHumana
        End Get
    End Property

    ''' <summary>
    ''' Each line gets zero expected loss and zero deviation, and only its exposed value comes from
    ''' the matching argument.
    ''' </summary>
    Public Shared Function NulaConValorExpuesto(ByVal expEdificio As Double, ByVal expContenidos As Double, ByVal expConsecuencial As Double, ByVal expConvenio As Double, ByVal expHumana As Double) As PerdidaPorRubro
        Dim nPr As New PerdidaPorRubro
        nPr.mvarEdificio = New PerdidaIndividual(0, 0, expEdificio, 1, 0)
        nPr.mvarContenidos = New PerdidaIndividual(0, 0, expContenidos, 1, 0)
        nPr.mvarConsecuencial = New PerdidaIndividual(0, 0, expConsecuencial, 1, 0)
        nPr.mvarConvenio = New PerdidaIndividual(0, 0, expConvenio, 1, 0)
        nPr.mvarHumana = New PerdidaIndividual(0, 0, expHumana, 1, 0)

        Return nPr
    End Function

    Public Shared Function CombinaAmenazasCascada(ByVal p() As PerdidaPorRubro) As PerdidaPorRubro
        ' UBound gives the last index, and the arrays below are sized to match p.
        Dim UB As Integer = UBound(p)
        Dim mvarEdifs(UB) As PerdidaIndividual
        Dim mvarContens(UB) As PerdidaIndividual
        Dim mvarConsecs(UB) As PerdidaIndividual
        Dim mvarConvens(UB) As PerdidaIndividual
        Dim mvarHumas(UB) As PerdidaIndividual
        Dim I As Integer

        ' Entries are read from index 1 up to UB, so index 0 of p is not read and stays Nothing in
        ' each array.
        For I = 1 To UB
            mvarEdifs(I) = New PerdidaIndividual
            mvarContens(I) = New PerdidaIndividual
            mvarConsecs(I) = New PerdidaIndividual
            mvarConvens(I) = New PerdidaIndividual
            mvarHumas(I) = New PerdidaIndividual
            mvarEdifs(I) = p(I).mvarEdificio
            mvarContens(I) = p(I).mvarContenidos
            mvarConsecs(I) = p(I).mvarConsecuencial
            mvarConvens(I) = p(I).mvarConvenio
            mvarHumas(I) = p(I).mvarHumana
        Next


        Dim Rta As New PerdidaPorRubro
        ' Each line is combined separately across the hazards with
        ' PerdidaIndividual.CombinaAmenazas.
        Rta.mvarEdificio = PerdidaIndividual.CombinaAmenazas(mvarEdifs)
        Rta.mvarContenidos = PerdidaIndividual.CombinaAmenazas(mvarContens)
        Rta.mvarConsecuencial = PerdidaIndividual.CombinaAmenazas(mvarConsecs)
        Rta.mvarConvenio = PerdidaIndividual.CombinaAmenazas(mvarConvens)
        Rta.mvarHumana = PerdidaIndividual.CombinaAmenazas(mvarHumas)
        ' Integrability is adjusted on all five combined lines before the result is returned.
        Rta.AjustaIntegrabilidad()
        Return Rta
    End Function

End Class
