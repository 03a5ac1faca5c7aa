' Holds one insured location's record: its register number, coordinates, line of business, use and
' insurance data, plus per-hazard vulnerability classes, per-hazard site effects and per-model
' grouping zones. Most properties pass straight through to the DatosSeguro object in
' ElementosSeguro. The two weighted averages combine per-category deductibles or coinsurance with
' per-category insurable values, and pick which categories take part from the policy type and a
' four-character first-risk code. The three private hashtables are replaced as a whole by the
' Agrega methods, and a missing key yields Nothing, a factor of 1 or an exception depending on the
' lookup.
Imports Crisis.Geometry
Imports WELTEZO.HazardGrid
Imports WELTEZO.SiteEffects
Imports WELTEZO.Seguro
Imports R.ClasesVarias

''' <summary>
''' Because the class is Serializable, binary serialization writes every field, including the three
''' hashtables, so the objects stored in them must be serializable as well.
''' </summary>
<Serializable()> _
Public Class DatosEdificioInterno

    '================================================================================================================
    '                                               DECLARACION DE VARIABLES
    '================================================================================================================

    Public NumRegistro As Integer ' ARCHIVO 
    ''' <summary>
    ''' Created with the instance, so every forwarding property below has an object to read from; it
    ''' is Public, so callers may swap in another DatosSeguro, and all derived values then follow
    ''' the new object.
    ''' </summary>
    Public ElementosSeguro As New DatosSeguro
    Public Coordenadas As PointType
    Public Ramo As String
    Public Uso As Integer

    Public EsCumulo As Boolean = False
    ''' <summary>
    ''' A Byte, so the count is limited to 0 through 255.
    ''' </summary>
    Public NumCamposOpcVacios As Byte


    ''' <summary>
    ''' Keyed by TipoAmenaza value and read back as IVul by claseVulnerabilidad; a hazard with no
    ''' entry makes that lookup throw.
    ''' </summary>
    Private ClasesVul As New Hashtable ' ARCHIVO -  Clase de vulnerabilidad por tipo de amenaza
    ''' <summary>
    ''' Keyed by TipoAmenaza value and read back as IREfectosSitio by FactorDeSitio; a hazard with
    ''' no entry gives the neutral factor 1.
    ''' </summary>
    Private EfectosSitio As New Hashtable 'ARCHIVO - Efectos de sitio  por tipo de amenaza
    ''' <summary>
    ''' Keyed by model name; with the default Hashtable comparer, string keys are matched
    ''' case-sensitively.
    ''' </summary>
    Private ZonasDeAgrupacion As New Hashtable 'ARCHIVO - Zonas de agrupacion por modelo


    ''' <summary>
    ''' Public and never assigned in this class, so it stays 0 until a caller sets it.
    ''' </summary>
    Public FactorDevengado As Double
    Public FactorNoDevengado As Double

    '================================================================================================================
    '                                      FUNCIONES DE LA CLASE
    '================================================================================================================ 

    Default Public ReadOnly Property ZonaAgrupacion(ByVal modelo As String) As String
        Get
            ' Checking the key first avoids returning a null Item, so callers can tell "no zone
            ' for this model" apart from a stored value.
            If ZonasDeAgrupacion.ContainsKey(modelo) Then
                ' Any stored value is turned into text and stripped of surrounding blanks, so
                ' padded values such as " Z1 " come back as "Z1".
                Return ZonasDeAgrupacion.Item(modelo).ToString.Trim()
            Else
                ' Callers must handle Nothing when the model has no zone.
                Return Nothing
            End If
        End Get
    End Property



#Region "Valores Asegurables "
    'Devuelve los valores Combinados de todos los rubros.
    Public ReadOnly Property ValorAsegurable() As Double
        Get
            ' Read again on each access, so it always reflects the current ElementosSeguro;
            ' ValorARetener builds on it.
            Return ElementosSeguro.ValorAsegurable
        End Get
    End Property


#End Region

#Region "Valor Primer Riesgo"

    ''' <summary>
    ''' The four characters of this code decide which categories PromedioDeduciblePesado and
    ''' PromedioCoaseguroPesado include.
    ''' </summary>
    Public ReadOnly Property ValorTipoPrimerRiesgo() As String
        Get
            Return ElementosSeguro.ValorTipPrimerRiesgo
        End Get
    End Property

#End Region

#Region "Valor del Limite"
    ''' <summary>
    ''' The risk-type string is passed on unchanged; PromedioCoaseguroPesado calls the same lookup
    ''' with "0000" directly on ElementosSeguro.
    ''' </summary>
    Public ReadOnly Property ValorLimite(ByVal TipoRiesgo As String) As Double
        Get
            Return ElementosSeguro.ValorLimite(TipoRiesgo)
        End Get
    End Property
#End Region

#Region "Valor del Deducible"

    ' ==================================================== Calculos de los Deducibles

    Public ReadOnly Property ValorDeducible(ByVal TipoRiesgo As String) As Double
        Get
            ' Same forwarding pattern as ValorLimite: the DatosSeguro object decides how the
            ' string is interpreted.
            Return ElementosSeguro.ValorDeducible(TipoRiesgo)
        End Get
    End Property

#Region "Deducible Individual Por Rubro"

    ''' <summary>
    ''' The per-category deductibles below are the weights' partners in PromedioDeduciblePesado; the
    ''' building one pairs with the EdificioColapso value.
    ''' </summary>
    Public ReadOnly Property DeducibleRubroInmueble() As Double
        Get
            Return ElementosSeguro.DeducibleSeguroEdificio

        End Get
    End Property
    Public ReadOnly Property DeducibleRubroContenidos() As Double
        Get
            Return ElementosSeguro.DeducibleSeguroContenidos
        End Get
    End Property
    Public ReadOnly Property DeducibleRubroConsecuenciales() As Double
        Get
            Return ElementosSeguro.DeducibleSeguroConsencuenciales
        End Get
    End Property
    Public ReadOnly Property DeducibleRubroConvenio() As Double
        Get
            Return ElementosSeguro.DeducibleSeguroConvenio
        End Get
    End Property
    ''' <summary>
    ''' The combined deductible pairs with the CampoVacio insurable value and enters the average
    ''' only when the first-risk code contains a 1.
    ''' </summary>
    Public ReadOnly Property DeducibleRubroCombinado() As Double
        Get
            Return ElementosSeguro.DeducibleSeguroCombinado
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Sums each included category's deductible times its insurable value and divides by the
    ''' constant 100, not by the total value. For example, building deductible 2 on 1000 and
    ''' contents 5 on 400, with the other terms 0, give (2000 + 2000) / 100 = 40. So unlike
    ''' PromedioCoaseguroPesado, the result grows with the insured values.
    ''' </summary>
    Public ReadOnly Property PromedioDeduciblePesado() As Double
        Get


            Dim Promedio As Double

            ' This policy type always uses building, contents, consequential and agreement
            ' categories without the combined term, which gives the same sum as code "0000".
            If ElementosSeguro.TipoPoliza = TiposPoliza.R_CartaAvio Then
                Promedio = DivideDouble(DeducibleRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
               DeducibleRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
               DeducibleRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + _
               DeducibleRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), 100)
            Else
                ' Each 1 in the code drops one category: position 1 drops building, 2 drops
                ' contents, 3 drops consequential, 4 drops agreement. If any position is 1, the
                ' combined deductible times the CampoVacio value is added once. A code outside
                ' these sixteen, including Nothing, matches no Case and leaves Promedio at 0.
                Select Case ElementosSeguro.ValorTipPrimerRiesgo
                    ' No 1 in the code, so no combined term; the four separate categories are
                    ' used.
                    Case "0000"
                        Promedio = DivideDouble(DeducibleRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                            DeducibleRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                            DeducibleRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + _
                            DeducibleRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), 100)

                    Case "0001"
                        Promedio = DivideDouble(DeducibleRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                            DeducibleRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                            DeducibleRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + _
                            DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio), 100)


                    Case "0010"
                        Promedio = DivideDouble(DeducibleRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                            DeducibleRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                            DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                            DeducibleRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), 100)

                    Case "0011"
                        Promedio = DivideDouble(DeducibleRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                                DeducibleRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                                DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio), 100)

                    Case "0100"
                        Promedio = DivideDouble(DeducibleRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                            DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                            DeducibleRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + _
                            DeducibleRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), 100)

                    Case "0101"
                        Promedio = DivideDouble(DeducibleRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                            DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                            DeducibleRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales), 100)

                    Case "0110"
                        Promedio = DivideDouble(DeducibleRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                            DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                            DeducibleRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), 100)

                    Case "0111"
                        Promedio = DivideDouble(DeducibleRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                            DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio), 100)

                    Case "1000"
                        ' Position 1 set: building is left out and the combined term takes its
                        ' place next to contents, consequential and agreement.
                        Promedio = DivideDouble(DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                            DeducibleRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                            DeducibleRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + _
                            DeducibleRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), 100)

                    Case "1001"
                        Promedio = DivideDouble(DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                            DeducibleRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                            DeducibleRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales), 100)

                    Case "1010"
                        Promedio = DivideDouble(DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                            DeducibleRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                            DeducibleRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), 100)

                    Case "1011"
                        Promedio = DivideDouble(DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                            DeducibleRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido), 100)

                    Case "1100"
                        Promedio = DivideDouble(DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                            DeducibleRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + _
                            DeducibleRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), 100)

                    Case "1101"
                        Promedio = DivideDouble(DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                            DeducibleRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales), 100)

                    Case "1110"
                        Promedio = DivideDouble(DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                            DeducibleRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), 100)

                    Case "1111"
                        ' Every category is dropped, so only the combined deductible weighted by
                        ' the CampoVacio value remains.
                        Promedio = DivideDouble(DeducibleRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio), 100)


                End Select
            End If

            ' Promedio starts at 0, which is what an unmatched first-risk code returns.
            Return Promedio
        End Get
    End Property

#End Region

#Region "Valor del Coaseguro"

    ''' <summary>
    ''' Forwarded by risk-type string, like ValorDeducible and ValorLimite.
    ''' </summary>
    Public ReadOnly Property ValorCoaseguro(ByVal TipoRiesgo As String) As Double
        Get
            Return ElementosSeguro.ValorCoaseguro(TipoRiesgo)
        End Get
    End Property
#Region "Coaseguro Individual Por Rubro"

    Public ReadOnly Property CoaseguroRubroInmueble() As Double
        Get
            Return ElementosSeguro.CoaseguroSeguroEdificio
        End Get
    End Property
    Public ReadOnly Property CoaseguroRubroContenidos() As Double
        Get
            Return ElementosSeguro.CoaseguroSeguroContenidos
        End Get
    End Property

    Public ReadOnly Property CoaseguroRubroConsecuenciales() As Double
        Get
            Return ElementosSeguro.CoaseguroSeguroConsecuenciales
        End Get
    End Property
    Public ReadOnly Property CoaseguroRubroConvenio() As Double
        Get
            Return ElementosSeguro.CoaseguroSeguroConvenio
        End Get
    End Property
    ''' <summary>
    ''' Pairs with the CampoVacio insurable value in PromedioCoaseguroPesado, under the same
    ''' first-risk rule as the combined deductible.
    ''' </summary>
    Public ReadOnly Property CoaseguroRubroCombinado() As Double
        Get
            Return ElementosSeguro.CoaseguroSeguroCombinado
        End Get
    End Property

#End Region

    ''' <summary>
    ''' A true weighted average, except for R_CartaAvio and code "0000": the sum of each included
    ''' category's coinsurance times its value is divided by the sum of those same values. For
    ''' example, building 10 on 1000 and contents 20 on 3000 give (10000 + 60000) / 4000 = 17.5.
    ''' With positive values, the result lies between the smallest and largest included coinsurance.
    ''' </summary>
    Public ReadOnly Property PromedioCoaseguroPesado() As Double
        Get
            Dim Promedio As Double


            ' For this policy type the divisor is the limit looked up with risk type "0000", not
            ' the sum of the weights, so the result is scaled by that limit.
            If ElementosSeguro.TipoPoliza = TiposPoliza.R_CartaAvio Then
                Promedio = DivideDouble(CoaseguroRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
               CoaseguroRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
               CoaseguroRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + _
               CoaseguroRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), _
                ElementosSeguro.ValorLimite("0000"))
            Else
                Select Case ElementosSeguro.ValorTipPrimerRiesgo
                    ' Code "0000" also divides by the "0000" limit, like the policy-type branch
                    ' above.
                    Case "0000"
                        Promedio = DivideDouble(CoaseguroRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                        CoaseguroRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                        CoaseguroRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + _
                        CoaseguroRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), _
                        ElementosSeguro.ValorLimite("0000"))
                    ' From here on, the divisor repeats exactly the values used as weights. If
                    ' they are all 0, the division is 0/0 and DivideDouble turns it into 0.
                    Case "0001"
                        Promedio = DivideDouble(CoaseguroRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                        CoaseguroRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                        CoaseguroRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + _
                        CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio), _
                        ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                        ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + ValorAsegurablePorRubro(TiposRubro.CampoVacio))
                    Case "0010"
                        Promedio = DivideDouble(CoaseguroRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                        CoaseguroRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                        CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                        CoaseguroRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), _
                        ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                        ValorAsegurablePorRubro(TiposRubro.CampoVacio) + ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones))
                    Case "0011"
                        Promedio = DivideDouble(CoaseguroRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                        CoaseguroRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                        CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio), _
                        ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                        ValorAsegurablePorRubro(TiposRubro.CampoVacio))
                    Case "0100"
                        Promedio = DivideDouble(CoaseguroRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                        CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                        CoaseguroRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + _
                        CoaseguroRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), _
                        ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                        ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones))
                    Case "0101"
                        Promedio = DivideDouble(CoaseguroRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                        CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                        CoaseguroRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales), _
                        ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                        ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales))
                    Case "0110"
                        Promedio = DivideDouble(CoaseguroRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                        CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                        CoaseguroRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), _
                        ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                        ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones))
                    Case "0111"
                        Promedio = DivideDouble(CoaseguroRubroInmueble * ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + _
                        CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio), _
                        ValorAsegurablePorRubro(TiposRubro.EdificioColapso) + ValorAsegurablePorRubro(TiposRubro.CampoVacio))
                    ' Position 1 set: the building term leaves both the numerator and the divisor,
                    ' and the combined term replaces it in both.
                    Case "1000"
                        Promedio = DivideDouble(CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                        CoaseguroRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                        CoaseguroRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + _
                        CoaseguroRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), _
                        ValorAsegurablePorRubro(TiposRubro.CampoVacio) + ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                        ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones))
                    Case "1001"
                        Promedio = DivideDouble(CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                        CoaseguroRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                        CoaseguroRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales), _
                        ValorAsegurablePorRubro(TiposRubro.CampoVacio) + ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                        ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales))
                    Case "1010"
                        Promedio = DivideDouble(CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                        CoaseguroRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                        CoaseguroRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), _
                        ValorAsegurablePorRubro(TiposRubro.CampoVacio) + ValorAsegurablePorRubro(TiposRubro.Contenido) + _
                        ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones))
                    Case "1011"
                        Promedio = DivideDouble(CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                        CoaseguroRubroContenidos * ValorAsegurablePorRubro(TiposRubro.Contenido), _
                        ValorAsegurablePorRubro(TiposRubro.CampoVacio) + ValorAsegurablePorRubro(TiposRubro.Contenido))
                    Case "1100"
                        Promedio = DivideDouble(CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                        CoaseguroRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + _
                        CoaseguroRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), _
                        ValorAsegurablePorRubro(TiposRubro.CampoVacio) + ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales) + _
                        ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones))
                    Case "1101"
                        Promedio = DivideDouble(CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                        CoaseguroRubroConsecuenciales * ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales), _
                        ValorAsegurablePorRubro(TiposRubro.CampoVacio) + ValorAsegurablePorRubro(TiposRubro.ConsecuenciasGenerales))
                    Case "1110"
                        Promedio = DivideDouble(CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio) + _
                        CoaseguroRubroConvenio * ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones), _
                        ValorAsegurablePorRubro(TiposRubro.CampoVacio) + ValorAsegurablePorRubro(TiposRubro.ConvenioMultiplesUbicaciones))
                    ' With every category dropped, the result is just the combined coinsurance
                    ' whenever the CampoVacio value is nonzero.
                    Case "1111"
                        Promedio = DivideDouble(CoaseguroRubroCombinado * ValorAsegurablePorRubro(TiposRubro.CampoVacio), _
                        ValorAsegurablePorRubro(TiposRubro.CampoVacio))
                End Select
            End If
            ' An unmatched first-risk code falls through with Promedio still 0.
            Return Promedio
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Guards the averages against bad quotients. An infinite quotient, such as 500 / 0, returns
    ''' the dividend itself (500). NaN, such as 0 / 0, returns 0. Any finite quotient is returned as
    ''' computed.
    ''' </summary>
    Private Function DivideDouble(ByVal dividendo As Double, ByVal divisor As Double) As Double
        Dim resultado As Double = 0
        resultado = dividendo / divisor
        ' An infinite quotient comes from a zero divisor with a nonzero dividend, or from
        ' overflow; in both cases the dividend is returned unscaled.
        If Double.IsInfinity(resultado) Then
            resultado = dividendo

        ElseIf Double.IsNaN(resultado) Then
            resultado = 0
        End If
        Return resultado
    End Function

#Region "Valor Factor Retencion"
    ''' <summary>
    ''' Also used as the multiplier in ValorARetener.
    ''' </summary>
    Public ReadOnly Property ValorFactorRetencion() As Double
        Get
            Return ElementosSeguro.FactorRetencion
        End Get
    End Property
#End Region

#Region "Valor Tipo de Moneda y Valor Tipo de Cartera"

    ''' <summary>
    ''' Read again from ElementosSeguro on each access; the integer code is passed through without
    ''' checks.
    ''' </summary>
    Public ReadOnly Property ValorTipoCartera() As Integer
        Get
            Return ElementosSeguro.TipoCartera
        End Get
    End Property

#End Region


#Region "Valor Asegurable Individual por Rubro"

    ''' <summary>
    ''' Each weighted average calls this many times, and each call asks ElementosSeguro again;
    ''' nothing is cached here.
    ''' </summary>
    Public ReadOnly Property ValorAsegurablePorRubro(ByVal rubro As TiposRubro) As Double
        Get
            Return ElementosSeguro.ValorAsegurablePorRubro(rubro)
        End Get
    End Property
#End Region


#Region "Valor del Limite Pr Rubro"

    ''' <summary>
    ''' Per-category counterpart of ValorLimite, keyed by TiposRubro instead of a risk-type string.
    ''' </summary>
    Public ReadOnly Property ValorLimitePorRubro(ByVal Rubro As TiposRubro) As Double
        Get
            Return ElementosSeguro.ValorLimitePorRubro(Rubro)
        End Get
    End Property
#End Region

#Region "Valor Indemnizable a Retención"
    ''' <summary>
    ''' Passes through the retained value computed by DatosSeguro; this is separate from
    ''' ValorARetener, which is derived here.
    ''' </summary>
    Public ReadOnly Property ValorIndemnizableARetencion() As Double
        Get
            Return ElementosSeguro.ValorRetenido
        End Get
    End Property
#End Region
#Region "Valor a Retener"

    ''' <summary>
    ''' The total insurable value times the retention factor; for example, 1000000 × 0.3 = 300000. A
    ''' factor of 0 gives 0.
    ''' </summary>
    Public ReadOnly Property ValorARetener() As Double
        Get
            Return ElementosSeguro.ValorAsegurable * ElementosSeguro.FactorRetencion
        End Get
    End Property
#End Region
#Region "Valor Humano"
    ''' <summary>
    ''' The insurable value recorded under the ServiciosHumanos category, read from ElementosSeguro
    ''' at each access.
    ''' </summary>
    Public ReadOnly Property ValorHumano() As Double
        Get
            Return (ElementosSeguro.ValorAsegurablePorRubro(TiposRubro.ServiciosHumanos))
        End Get
    End Property
#End Region


    '=================================================================== Amplificacion - Efectos de Sitio

    Public Function FactorDeSitio(ByVal tipo As TipoAmenaza, ByVal Paramertro As Integer, Optional ByVal Amax As Double = Nothing) As Double
        ' The optional Amax defaults to Nothing, which is 0 for a Double; Paramertro, Amax and a
        ' fixed 0 are passed to GetAmplitude.
        Dim Es As IREfectosSitio

        ' Enum keys are matched by value, so the TipoAmenaza used when the table was filled must
        ' match the one passed here.
        If EfectosSitio.ContainsKey(tipo) Then
            ' The stored Object is converted to IREfectosSitio at run time; an entry of another
            ' type raises an invalid-cast error here.
            Es = EfectosSitio(tipo)
            Return Es.GetAmplitude(Paramertro, Amax, 0)
        End If
        ' A hazard with no site-effect entry gets 1, so multiplying by this factor leaves the
        ' hazard intensity unchanged.
        Return 1

    End Function


    '=================================================================== Vulnerabilidad

    Public Function claseVulnerabilidad(ByVal tipo As TipoAmenaza) As IVul

        ' Unlike FactorDeSitio, there is no neutral fallback: a vulnerability class is required
        ' for every hazard that gets evaluated.
        If ClasesVul.ContainsKey(tipo) Then
            Return ClasesVul(tipo)
        End If

        ' Raises a plain Exception with a localized message followed by the hazard's enum name, so
        ' callers must load ClasesVul for every hazard they evaluate.
        Throw New Exception(My.Resources.Idioma.EvaluarVulnerabilidadAmenazaInexistente & tipo.ToString)

    End Function

    ''' <summary>
    ''' Replaces the whole table rather than merging into it. The field ends up referencing the
    ''' caller's Hashtable, not a copy, so later changes the caller makes to that table show through
    ''' here.
    ''' </summary>
    Public Sub AgregaEfectosDeSitio(ByVal newEs As Hashtable)
        EfectosSitio = New Hashtable
        EfectosSitio = newEs
    End Sub

    ''' <summary>
    ''' Same replace-by-reference behavior as AgregaEfectosDeSitio; claseVulnerabilidad reads
    ''' whatever this table holds at call time.
    ''' </summary>
    Public Sub AgregaClasesVul(ByVal newClasesVul As Hashtable)
        ClasesVul = New Hashtable
        ClasesVul = newClasesVul
    End Sub

    ''' <summary>
    ''' Same replace-by-reference behavior; the ZonaAgrupacion default property reads from the table
    ''' supplied here.
    ''' </summary>
    Public Sub AgregaZonasAgrupacion(ByVal newzonas As Hashtable)
        ZonasDeAgrupacion = New Hashtable
        ZonasDeAgrupacion = newzonas
    End Sub
End Class
