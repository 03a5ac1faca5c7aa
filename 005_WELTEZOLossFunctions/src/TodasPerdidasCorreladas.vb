Imports System.IO

''' ---------------------------------------------------------------------------------------
''' <summary>
''' Representa las primas totales para las distintas pérdidas (bruta, retenida, humana)
''' de una cartera de seguros
''' </summary>
''' <remarks></remarks>
''' ---------------------------------------------------------------------------------------
<CLSCompliant(True)>
<Serializable()>
Public Structure PrimaMultiple

#Region "Declaracion de variables"
    ''' <summary>
    ''' Being a structure, assignment and by-value passing copy all three totals.
    ''' </summary>
    Friend mvarTotal As Double
    Friend mvarRetenida As Double
    Friend mvarHumana As Double
#End Region

#Region " Persistencia en binario "
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Guarda las variables de la PrimaMultiple en un BinaryWriter
    ''' </summary>
    ''' <param name="bw">Archivo binario en que se van a almacenar las variables que fijan la prima</param>
    ''' ---------------------------------------------------------------------------------------
    Public Sub GuardarBinario(bw As BinaryWriter)
        ' Writes three doubles, 24 bytes, in the order Total, Retenida, Humana. LeerBinario must
        ' read them in the same order.
        bw.Write(mvarTotal)
        bw.Write(mvarRetenida)
        bw.Write(mvarHumana)
    End Sub

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Lee las variables de la PrimaMultiple desde un BinaryReader
    ''' </summary>
    ''' <param name="br">Archivo binario en que se encuentran guardadas las variables que fijan la prima</param>
    ''' <returns></returns>
    ''' ---------------------------------------------------------------------------------------
    Public Shared Function LeerBinario(br As BinaryReader) As PrimaMultiple
        Dim R As New PrimaMultiple
        R.mvarTotal = br.ReadDouble
        R.mvarRetenida = br.ReadDouble
        R.mvarHumana = br.ReadDouble
        Return R
    End Function
#End Region

#Region " Constructor "
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Copiar un objeto PrimaMultiple a otro.
    ''' </summary>
    ''' <param name="prima">Objeto PrimaMultiple.</param>
    ''' ---------------------------------------------------------------------------------------
    Public Sub New(prima As PrimaMultiple)
        mvarTotal = prima.mvarTotal
        mvarRetenida = prima.mvarRetenida
        mvarHumana = prima.mvarHumana
    End Sub

    Public Sub New(total As Double, retenida As Double, humana As Double)
        mvarTotal = total
        mvarRetenida = retenida
        mvarHumana = humana
    End Sub
#End Region

#Region " Acceso por Propiedades "
    Default Public ReadOnly Property PorClase(clase As ClaseDePerdida) As Double
        Get
            Select Case clase
                Case ClaseDePerdida.Total
                    Return mvarTotal
                Case ClaseDePerdida.Retenida
                    Return mvarRetenida
                Case ClaseDePerdida.Humana
                    Return mvarHumana
            End Select
        End Get
    End Property

    Public ReadOnly Property Total() As Double
        Get
            Return mvarTotal
        End Get
    End Property

    Public ReadOnly Property Retenida() As Double
        Get
            Return mvarRetenida
        End Get
    End Property

    Public ReadOnly Property Humana() As Double
        Get
            Return mvarHumana
        End Get
    End Property
#End Region

#Region "Acumulacion de valores"
    Public Sub Clear()
        mvarTotal = 0
        mvarRetenida = 0
        mvarHumana = 0
    End Sub

    Public Shared Operator +(P1 As PrimaMultiple, P2 As PrimaMultiple) As PrimaMultiple
        ' R starts with all three fields at zero, like any newly declared structure.
        Dim R As PrimaMultiple
        R.mvarTotal = P1.mvarTotal + P2.mvarTotal
        R.mvarRetenida = P1.mvarRetenida + P2.mvarRetenida
        R.mvarHumana = P1.mvarHumana + P2.mvarHumana
        Return R
    End Operator

    ''' <summary>
    ''' Only the expectations are accumulated; spread and exposure are not.
    ''' </summary>
    Public Sub AgregaIndividualMultiple(p1 As PerdidaIndividualMultiple)
        mvarTotal += p1.mvarTotal.Esperanza
        mvarRetenida += p1.mvarRetenida.Esperanza
        mvarHumana += p1.mvarHumana.Esperanza
    End Sub

    ''' <summary>
    ''' Adds each class's expectation sum and nothing else from the grouped loss.
    ''' </summary>
    Public Sub AgregaColectivaMultiple(p As PerdidaColectivaMultiple)
        mvarTotal += p.Total.mvarSumaEP
        mvarRetenida += p.Retenida.mvarSumaEP
        mvarHumana += p.Humana.mvarSumaEP
    End Sub

    ''' <summary>
    ''' Expects the layout of CocientesDeEsperanzas: indices 1, 2 and 3 for Total, Retenida and
    ''' Humana, with index 0 ignored. An array with fewer than four entries throws.
    ''' </summary>
    Public Sub MultiplicaPorFactores(factRetencion() As Double)
        mvarTotal *= factRetencion(1)
        mvarRetenida *= factRetencion(2)
        mvarHumana *= factRetencion(3)
    End Sub

    Public Shared Operator *(P As PrimaMultiple, constante As Double) As PrimaMultiple
        Dim R As PrimaMultiple
        R.mvarTotal = P.mvarTotal * constante
        R.mvarRetenida = P.mvarRetenida * constante
        R.mvarHumana = P.mvarHumana * constante
        Return R
    End Operator

    Public Sub IgualaCon(newPrimaMultiple As PrimaMultiple)
        mvarTotal = newPrimaMultiple.mvarTotal
        mvarRetenida = newPrimaMultiple.mvarRetenida
        mvarHumana = newPrimaMultiple.mvarHumana
    End Sub
#End Region

End Structure

''' ---------------------------------------------------------------------------------------
''' <summary>
''' Funciones que permiten la integración de riesgos por el método de Panning usando las amenazas
''' preprocesadas con tecnología de simulación
''' </summary>
''' <remarks></remarks>
''' ---------------------------------------------------------------------------------------
<CLSCompliant(True)>
Public Module PMLFunctions

#Region "Calculo del beta (prima anual) de cada cobertura"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Devuelve un vector que contiene en la primera posición el valor esperado del beta 
    ''' (probabilidad anual) de la cobertura como un todo, mientras que otras posiciones del 
    ''' vector contienen los betas de cada una de las amenazas consideradas.
    ''' </summary>
    ''' <param name="X">Valor de riesgo que se utilizará para el cálculo del beta</param>
    ''' <param name="Clase">Clase de pérdida que se va a analizar</param>
    ''' <param name="Amenazas">Lista de resultados de simulación que se están utilizando</param>
    ''' <param name="rho">Correlación interna entre riesgos de la cartera</param>
    ''' ---------------------------------------------------------------------------------------
    Public Function BetaAnu(X As Double, _
                            Clase As ClaseDePerdida, _
                            Amenazas() As ResultadosAmenaza, _
                            rho As Double) As Double()

        ' Amenazas is read from index 1, so entry 0 is skipped. Result index i holds threat i,
        ' index 0 holds the sum over active threats, and inactive threats stay 0. Example: active
        ' threats giving 0.01 and 0.004 yield 0.014 at index 0.
        Dim len As Integer = UBound(Amenazas)
        Dim ProbAnual(len) As Double

        For i As Integer = 1 To len
            If Amenazas(i).Activa Then
                ProbAnual(i) = BetaAnuUnaAmenaza(X, Clase, Amenazas(i), rho)
                ProbAnual(0) += ProbAnual(i)
            End If
        Next

        Return ProbAnual
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Devuelve la cuantía al que ha de estar el valor original para que tenga una probabilidad
    ''' anual Yobj
    ''' </summary>
    ''' <param name="Yobj">Prima anual objetivo</param>
    ''' <param name="Lim">Límite de la capa</param>
    ''' <param name="Clase">Clase de pérdida</param>
    ''' <param name="Amenazas">Resultados de simulación para el cálculo de primas</param>
    ''' <returns></returns>
    ''' ---------------------------------------------------------------------------------------
    Public Function NuaBeta(Yobj As Double, _
                            Lim As Double, _
                            Clase As ClaseDePerdida, _
                            Amenazas() As ResultadosAmenaza, _
                            rho As Double, _
                            XTanteo As Double) As Double

        ' A non-positive limit leaves no loss level to search, so 0 is returned.
        If Lim <= 0 Then
            Return 0
        End If

        Const eps As Double = 0.00000001

        Dim x0, x1, XK, X(1) As Double

        ' LUGARES 1 Y 2 ALMACENAN EL PAR (X,Y)
        x0 = eps

        ' The exceedance probability falls as x grows, so the smallest x gives the largest
        ' reachable probability.
        X = BetaAnu(x0, Clase, Amenazas, rho)
        Dim y0 As Double = X(0)

        ' The upper end of the search starts just below Lim. Its probability is floored at
        ' 1e-20, as in the bracketing below, so that its logarithm stays finite.
        x1 = Lim * (1 - 0.00000005)

        X = BetaAnu(x1, Clase, Amenazas, rho)
        Dim y1 As Double = Math.Max(X(0), 1E-20)

        ' A target above the largest reachable probability cannot be met, so the smallest x is
        ' returned.
        If Yobj > y0 Then Return eps

        Dim xPrev, errx, erry, y As Double

        ' Acotamos la solucion
        If XTanteo > 0 Then
            ' UTILIZANDO XTanteo
            Dim factorpaso As Double = 1.2

            ' Buscamos en escala logarítmica
            Do
                ' Lower bracket: divides XTanteo by 1.2, 1.44, about 2.07 and about 4.30, squaring
                ' the step each round, until the probability exceeds Yobj.
                x0 = XTanteo / factorpaso
                y0 = BetaAnu(x0, Clase, Amenazas, rho)(0)
                If y0 > Yobj Then Exit Do
                factorpaso = factorpaso * factorpaso
            Loop

            factorpaso = 1.2
            Do
                ' Upper bracket: grows from XTanteo the same way, capped at Lim. y1 is floored at
                ' 1e-20 so its logarithm stays finite, and an infinite step ends the search.
                x1 = Math.Min(XTanteo * factorpaso, Lim)
                y1 = Math.Max(BetaAnu(x1, Clase, Amenazas, rho)(0), 1E-20)
                If y1 < Yobj Then Exit Do
                factorpaso = factorpaso * factorpaso
                If Double.IsPositiveInfinity(factorpaso) Then Exit Do
            Loop
        End If

        ' xPrev starts at Lim, so the first relative step is measured against it. Each pass places
        ' XK where ln y is linear between the two ends. Example: x0 10, y0 0.1, x1 100, y1 0.001
        ' and Yobj 0.01 give a log fraction of 0.5, so XK is 55.
        xPrev = Lim

        ' Bucle principal 
        Do
            ' Interpolacion lineal en escala logaritmica para obtener la rAIz
            ' http://es.wikipedia.org/wiki/Interpolaci%C3%B3n_lineal 
            XK = x0 + (Math.Log(Yobj) - Math.Log(y0)) * (x1 - x0) / (Math.Log(y1) - Math.Log(y0))

            If XK > Lim Then XK = Lim * 0.9999999

            y = 0

            X = BetaAnu(XK, Clase, Amenazas, rho)
            y += X(0)

            ' A zero probability would make the next logarithm infinite, so it is replaced by 0.9
            ' times y1.
            If y = 0 Then y = 0.9 * y1

            ' The loop stops when either the relative step in x or the relative error in y drops
            ' below 1e-8.
            errx = Math.Abs(XK - xPrev) / xPrev

            erry = Math.Abs(y - Yobj) / Yobj
            If erry < eps Or errx < eps Then Exit Do

            xPrev = XK
            ' The end whose probability lies on the same side of Yobj as y is replaced, so Yobj
            ' stays between y0 and y1.
            If (y - Yobj) * (y0 - Yobj) > 0 Then
                y0 = y
                x0 = XK
            Else
                y1 = y
                x1 = XK
            End If
        Loop

        ' The result never exceeds Lim.
        If XK > Lim Then XK = Lim

        Return XK
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Hace lo mismo que "NuaBeta" con datos simplificados de una amenaza
    ''' </summary>
    ''' <param name="Yobj">Prima objetivo</param>
    ''' <param name="Lim">Limite</param>
    ''' <param name="Clase">Clase de perdida</param>
    ''' <param name="Amenaza">Amenaza reducida</param>
    ''' <returns>Cuantia que corresponde a una probabilidad anual dada</returns>
    ''' ---------------------------------------------------------------------------------------
    Public Function NuaBetaUnaAmenaza(Yobj As Double, _
                                      Lim As Double, _
                                      Clase As ClaseDePerdida, _
                                      Amenaza As ResultadosAmenaza, _
                                      rho As Double) As Double

        If Lim <= 0 Then
            Return 0
        End If

        Const eps As Double = 0.00000001
        Dim x0, x1, XK, y, y0, y1, x, erry, errx As Double

        ' LUGARES 1 Y 2 ALMACENAN EL PAR (X,Y)
        x0 = eps
        y0 = BetaAnuUnaAmenaza(x0, Clase, Amenaza, rho)
        ' The limit end is not evaluated. Its probability is taken as 1e-20 so that the first
        ' logarithmic interpolation is finite.
        x1 = Lim
        y1 = 1.0E-20

        ' A target above the probability at the smallest x cannot be met, so that x is returned.
        If Yobj > y0 Then Return eps

        Dim xprev As Double = Lim
        ' BUCLE PRINCIPAL 
        Do
            'INTERPOLACION LINEAL EN ESCALA LOGARITMICA PARA OBTENER LA RAIZ
            'http://es.wikipedia.org/wiki/Interpolaci%C3%B3n_lineal
            XK = x0 + (Math.Log(Yobj) - Math.Log(y0)) * (x1 - x0) / (Math.Log(y1) - Math.Log(y0))
            '(x-x0)/(x1-x0) = (ln y-ln y0)/ (ln(y1) - ln(y0))

            If XK > Lim Then XK = 0.9999999
            y = 0
            'CALCULAMOS EL VALOR Y PARA XK
            x = BetaAnuUnaAmenaza(XK, Clase, Amenaza, rho)
            y += x

            ' A zero probability would make the next logarithm infinite, so 0.9 times y1 is used
            ' instead.
            If y = 0 Then y = 0.9 * y1
            errx = Math.Abs(XK - xprev) / xprev
            erry = Math.Abs(y - Yobj) / Yobj
            'SI PARECEMOS CONVERGENTES Y DENTRO DE LOS MARGENES SALIMOS
            If erry < eps Or errx < eps Then Exit Do
            'SI NO ACTUALIZACION
            xprev = XK
            ' Replaces the end on the same side of Yobj as y, so the target stays bracketed.
            If (y - Yobj) * (y0 - Yobj) > 0 Then
                y0 = y
                x0 = XK
            Else
                y1 = y
                x1 = XK
            End If
        Loop
        ' The result never exceeds Lim.
        If XK > Lim Then XK = Lim
        Return XK

    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Devuelve el valor esperado del beta
    ''' </summary>
    ''' <param name="X">Cuantia de riesgos</param>
    ''' <param name="Clase">Clase de la perdida</param>
    ''' <param name="Amenaza">Amenaza a utilizar</param>
    ''' <returns>Probabilidad anual de exceder X</returns>
    ''' ---------------------------------------------------------------------------------------
    Public Function BetaAnuUnaAmenaza(X As Double, _
                                      Clase As ClaseDePerdida, _
                                      Amenaza As ResultadosAmenaza, _
                                      rho As Double) As Double

        Const epsilon As Double = 0.0000000001
        Dim BetaAnual As Double = 0
        Dim i As Integer
        Dim p As PerdidaColectiva = New PerdidaColectiva


        ' Sums frequency times conditional exceedance over scenarios 1 to NumEscenarios. Example:
        ' frequencies 0.02 and 0.005 with exceedances 0.5 and 0.9 give 0.0145.
        For i = 1 To Amenaza.NumEscenarios

            Select Case Clase
                Case ClaseDePerdida.Total
                    p = Amenaza.Perdida(i).mvarTotal
                Case ClaseDePerdida.Retenida
                    p = Amenaza.Perdida(i).mvarRetenida
                Case ClaseDePerdida.Humana
                    p = Amenaza.Perdida(i).mvarHumana

            End Select

            ' Scenarios with no exposure or no expected loss add nothing. And evaluates both
            ' sides.
            If p.mvarSumaExp > 0 And p.mvarSumaEP > 0 Then
                Dim PerdidaInd As PerdidaIndividual
                PerdidaInd = p.ConvierteEnIndividual(rho)
                ' Scenarios whose relative expectation is at or below 1e-10 are also skipped.
                If PerdidaInd.EsperanzaRelativa > epsilon Then
                    PerdidaInd.AjustaIntegrabilidadNueva()
                    Dim ProbPorAmenaza As Double = PerdidaInd.ProbExcedencia(X)
                    ' When the distribution yields NaN, a step replaces it: exceedance is certain
                    ' below the expectation and zero at or above it.
                    If Double.IsNaN(ProbPorAmenaza) Then
                        If X < PerdidaInd.Esperanza Then
                            ProbPorAmenaza = 1
                        Else
                            ProbPorAmenaza = 0
                        End If
                    End If
                    BetaAnual += Amenaza.Frecuencia(i) * ProbPorAmenaza
                End If
            End If

        Next i

        Return BetaAnual
    End Function

#End Region

End Module
