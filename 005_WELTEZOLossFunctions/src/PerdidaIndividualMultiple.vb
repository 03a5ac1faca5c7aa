' Bundles three PerdidaIndividual results for one risk, which callers read as Total, Retenida and
' Humana. It adds two bundles part by part, converts all three to relative form, and combines
' bundles from several threats. Combining calls PerdidaIndividual.CombinaAmenazas separately on
' each of the three parts.
Imports WELTEZO.Seguro

<Serializable()> _
<CLSCompliant(True)> _
Public Class PerdidaIndividualMultiple

    ''' <summary>
    ''' Friend so that PerdidaIndividual.AplicaCapasViejo can assign the parts directly.
    ''' </summary>
    Friend mvarTotal As PerdidaIndividual
    Friend mvarRetenida As PerdidaIndividual
    Friend mvarHumana As PerdidaIndividual

    Public Sub New()
        mvarTotal = New WELTEZO.LossFunctions.PerdidaIndividual
        mvarRetenida = New WELTEZO.LossFunctions.PerdidaIndividual
        mvarHumana = New WELTEZO.LossFunctions.PerdidaIndividual
    End Sub

    ''' <summary>
    ''' Copies the values through IgualaCon into new objects, so later changes to the arguments do
    ''' not reach this bundle.
    ''' </summary>
    Public Sub New(ByVal pTotal As PerdidaIndividual, ByVal pRetenida As PerdidaIndividual, ByVal pHumana As PerdidaIndividual)
        mvarTotal = New PerdidaIndividual
        mvarRetenida = New PerdidaIndividual
        mvarHumana = New PerdidaIndividual

        mvarTotal.IgualaCon(pTotal)
        mvarRetenida.IgualaCon(pRetenida)
        mvarHumana.IgualaCon(pHumana)
    End Sub

    Public ReadOnly Property Total() As PerdidaIndividual
        Get
            Return mvarTotal
        End Get
    End Property

    Public ReadOnly Property Retenida() As PerdidaIndividual
        Get
            Return mvarRetenida
        End Get
    End Property

    Public ReadOnly Property Humana() As PerdidaIndividual
        Get
            Return mvarHumana
        End Get
    End Property

    Public Shared Function Nula() As PerdidaIndividualMultiple
        Return New PerdidaIndividualMultiple(PerdidaIndividual.Nula(), PerdidaIndividual.Nula(), PerdidaIndividual.Nula())
    End Function

    ''' <summary>
    ''' Each part uses PerdidaIndividual's + operator: sigmas add, and P0/P1 take the smaller value.
    ''' </summary>
    Public Shared Operator +(ByVal P1 As PerdidaIndividualMultiple, ByVal P2 As PerdidaIndividualMultiple) As PerdidaIndividualMultiple
        Dim Resultado As New PerdidaIndividualMultiple()

        Resultado.mvarTotal.IgualaCon(P1.mvarTotal + P2.mvarTotal)
        Resultado.mvarRetenida.IgualaCon(P1.mvarRetenida + P2.mvarRetenida)
        Resultado.mvarHumana.IgualaCon(P1.mvarHumana + P2.mvarHumana)

        Return Resultado

    End Operator

    ''' <summary>
    ''' Replaces the three parts with new relative objects of exposure 1; this bundle is not
    ''' changed.
    ''' </summary>
    Public Function ToRelative() As PerdidaIndividualMultiple
        Dim ResultadoRel As New PerdidaIndividualMultiple()
        ResultadoRel.mvarTotal = mvarTotal.ToRelative
        ResultadoRel.mvarHumana = mvarHumana.ToRelative
        ResultadoRel.mvarRetenida = mvarRetenida.ToRelative

        Return ResultadoRel

    End Function

    ''' <summary>
    ''' PorAmenaza is read from index 1 to UBound, and slot 0 of the working arrays stays Nothing.
    ''' Each part is copied before being combined, so the inputs are left untouched.
    ''' </summary>
    Public Shared Function CombinaVariasAmenazas(ByVal PorAmenaza() As PerdidaIndividualMultiple) As PerdidaIndividualMultiple
        Dim tamA As Integer
        tamA = UBound(PorAmenaza)
        Dim PTotal(tamA) As PerdidaIndividual, PRetenida(tamA) As PerdidaIndividual, PHumana(tamA) As PerdidaIndividual

        Dim PTotalComb As PerdidaIndividual, PRetenidaComb As PerdidaIndividual, PHumanaComb As PerdidaIndividual
        For i As Integer = 1 To tamA
            PTotal(i) = New WELTEZO.LossFunctions.PerdidaIndividual
            PRetenida(i) = New WELTEZO.LossFunctions.PerdidaIndividual
            PHumana(i) = New WELTEZO.LossFunctions.PerdidaIndividual

            PTotal(i).IgualaCon(PorAmenaza(i).mvarTotal)
            PRetenida(i).IgualaCon(PorAmenaza(i).mvarRetenida)
            PHumana(i).IgualaCon(PorAmenaza(i).mvarHumana)
        Next

        PTotalComb = PerdidaIndividual.CombinaAmenazas(PTotal)
        PRetenidaComb = PerdidaIndividual.CombinaAmenazas(PRetenida)
        PHumanaComb = PerdidaIndividual.CombinaAmenazas(PHumana)

        Return New PerdidaIndividualMultiple(PTotalComb, PRetenidaComb, PHumanaComb)

    End Function


End Class
