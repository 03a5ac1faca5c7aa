' Loads the field values of an accumulation record (DatosCumulo) or a non-valuable risk record
' (DatosRiesgosNoValuables) from a DataRow into a Hashtable of CampoGeneralAccess objects, keyed
' by column name, obtained from FabricaDeCampos. Llena walks that table and copies each matching
' column into its field, collecting problems in a CResultadosValidacion instead of stopping. The
' typed properties then read the fields back through the default Campo property. For non-valuable
' risks, ValidacionCompleja must run after Llena and before Primas is read, because it fills the
' premium structure from the loaded dates, premium and retention.
Imports WELTEZO.FileTypes
Imports System.Data.OleDb

' '' <summary>
' '' Clase con cada uno de los parámetros que definen un Cúmulo
' '' </summary>
' '' <remarks></remarks>
Public Class DatosCumulo

    ''' <summary>
    ''' The New Hashtable here is replaced in the constructor, so the field set always comes from
    ''' FabricaDeCampos.
    ''' </summary>
    Private mvarCampos As New Hashtable

#Region " Constructores "

    ''' <summary>
    ''' Constructor que obtiene los campos que definen un cúmulo.
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        mvarCampos = FabricaDeCampos.CamposCumulos
    End Sub

#End Region

#Region " Funciones "

    ''' <summary>
    ''' Every field in the table is processed even when earlier ones fail, and each failure adds one
    ''' message, so the result can hold several errors. Hashtable enumeration order is unspecified,
    ''' so the messages do not follow column order.
    ''' </summary>
    Public Function Llena(ByVal registro As DataRow, ByVal tipoPoliza As WELTEZO.Seguro.TiposPoliza) As R.ClasesGenerales.CResultadosValidacion

        Dim tmpResult As New R.ClasesGenerales.CResultadosValidacion
        Dim iCampo As System.Collections.IDictionaryEnumerator
        iCampo = mvarCampos.GetEnumerator()
        Do While iCampo.MoveNext
            Dim tmpEntrada As DictionaryEntry = CType(iCampo.Current, DictionaryEntry)
            Dim tmpCampoGA As CampoGeneralAccess = CType(tmpEntrada.Value, CampoGeneralAccess)

            ' EsObligatorio is evaluated per field against the policy type, so the same field can
            ' be required for one policy type and optional for another.
            Dim tmpEsObligatorio As Boolean = EsObligatorio(tmpCampoGA, tipoPoliza)

            Try
                ' A column missing from the row makes the indexer throw, which the outer Catch
                ' records. DBNull.ToString gives an empty string, so null and empty cells are
                ' treated alike.
                Dim dato As String = registro(tmpEntrada.Key.ToString).ToString

                If tmpEsObligatorio Then
                    If dato.Length = 0 Then
                        ' The exception is thrown only to reach the outer Catch, which turns it
                        ' into an ErrorEnDato_X entry; the field keeps whatever value it already
                        ' had.
                        Throw New Exception(String.Format(My.Resources.Textos.ElCampoobligatorio_X_EstaVacio, tmpEntrada.Key.ToString))
                    Else
                        tmpCampoGA.Value = dato
                    End If
                Else
                    ' The previous value is saved so the message can name the default that stays
                    ' in place when the new value is rejected.
                    Dim tmpValueAnterior = tmpCampoGA.Value
                    ' el parámetro no es obligatorio
                    ' si trae un valor, lo usa
                    ' si no trae valor, usa el default
                    If dato.Length > 0 Then
                        ' The inner Try keeps a bad optional value from reaching the outer Catch,
                        ' so it produces the "default will be used" message rather than a generic
                        ' data error.
                        Try
                            tmpCampoGA.Value = dato
                        Catch ex As Exception
                            tmpResult.Errores.Add(String.Format(My.Resources.Textos.ValorInvalidoParametro_X_SeUsaraDefault, tmpEntrada.Key.ToString, tmpValueAnterior.ToString))
                        End Try
                    Else
                        ' dato toma el valor del default
                    End If

                End If
            Catch ex As Exception
                ' Catches both the required-but-empty case and any setter failure on a required
                ' field.
                tmpResult.Errores.Add(String.Format(My.Resources.Textos.ErrorEnDato_X, tmpEntrada.Key.ToString, ex.Message))
            End Try

        Loop

        Return tmpResult

    End Function

    ''' <summary>
    ''' Función que determina si un parámetro es obligatorio para un cúmulo, si se trata de una póliza Independiente, Semiglobal o Agrupada
    ''' </summary>
    ''' <param name="P">Objeto de clase CampoGeneralAccess</param>
    ''' <param name="tipoPoliza">Tipo de la póliza a la que se refiere el cúmulo</param>
    ''' <returns>Regresa True si el campo en cuestón es obligatorio para la póliza que se está analizando</returns>
    ''' <remarks></remarks>
    Private Shared Function EsObligatorio(ByVal P As CampoGeneralAccess, ByVal tipoPoliza As WELTEZO.Seguro.TiposPoliza) As Boolean
        ' EsObligatorioSiempre overrides the per-type flags.
        If P.EsObligatorioSiempre Then
            Return True
        Else

            ' Each policy type checks only its own flag. A type not listed here falls through to
            ' False, so for it only EsObligatorioSiempre fields are required.
            Select Case tipoPoliza
                Case WELTEZO.Seguro.TiposPoliza.Independiente
                    If P.EsObligatorioIndep Then
                        Return True
                    End If
                Case WELTEZO.Seguro.TiposPoliza.SemiGlobal
                    If P.EsObligatorioSemi Then
                        Return True
                    End If
                Case WELTEZO.Seguro.TiposPoliza.Agrupada
                    If P.EsObligatorioAgru Then
                        Return True
                    End If
            End Select
            Return False
        End If
    End Function

#End Region

#Region "Propiedades"

    ''' <summary>
    ''' A known key whose field was never set returns Nothing rather than throwing, while an unknown
    ''' key throws.
    ''' </summary>
    Default Public Property Campo(ByVal key As String) As Object
        ' parámetro
        Get
            If mvarCampos.ContainsKey(key) Then
                Dim tmpCampoGA As CampoGeneralAccess = CType(mvarCampos(key), CampoGeneralAccess)
                If tmpCampoGA.hasBeenSet Then
                    Return tmpCampoGA.Value
                Else
                    Return Nothing
                End If
            Else
                Throw New Exception(String.Format(My.Resources.Textos.ElCampoSolicitado_X_NoExiste, key))
            End If
        End Get
        Set(ByVal value As Object)
            If mvarCampos.ContainsKey(key) Then
                Dim tmpCampoGA As CampoGeneralAccess = CType(mvarCampos(key), CampoGeneralAccess)
                ' Assigns through CampoGeneralAccess.Value, so any conversion or check done by
                ' that setter applies here as well.
                tmpCampoGA.Value = value
            Else
                Throw New Exception(String.Format(My.Resources.Textos.ElCampoSolicitado_X_NoExiste, key))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the internal table itself, so changes made through it affect this object's fields.
    ''' </summary>
    Public ReadOnly Property Campos() As Hashtable
        ' todos los campos
        Get
            Return mvarCampos
        End Get
    End Property

    ''' <summary>
    ''' The Object from Campo is converted implicitly; a field that was never set yields Nothing,
    ''' which converts to 0.
    ''' </summary>
    Public ReadOnly Property Pais() As Integer
        Get
            Return Me.Campo("CLAVE_PAIS")
        End Get
    End Property

    Public ReadOnly Property Zona() As String
        Get
            Return Me.Campo("NUM_CUMULO").ToString
        End Get
    End Property

    Public ReadOnly Property Ramo() As String
        Get
            Return Me.Campo("RAMO").ToString
        End Get
    End Property

    Public ReadOnly Property Giro() As String
        Get
            Return Me.Campo("GIRO").ToString
        End Get
    End Property

    ''' <summary>
    ''' The numeric properties below convert the stored value to Double the same way, so an unset
    ''' field reads as 0.
    ''' </summary>
    Public ReadOnly Property Coaseguro() As Double
        Get
            Return Me.Campo("COASEGURO")
        End Get
    End Property

    Public ReadOnly Property Deducible() As Double
        Get
            Return Me.Campo("DEDUCIBLE")
        End Get
    End Property

    Public ReadOnly Property ValorInmueble() As Double
        Get
            Return Me.Campo("INM_VALOR_ASEGURABLE")
        End Get
    End Property

    Public ReadOnly Property ValorContenidos() As Double
        Get
            Return Me.Campo("CONT_VALOR_ASEGURABLE")
        End Get
    End Property

    Public ReadOnly Property ValorConsecuenciales() As Double
        Get
            Return Me.Campo("CONSEC_VALOR_ASEGURABLE")
        End Get
    End Property

    Public ReadOnly Property ValorConvenio() As Double
        Get
            Return Me.Campo("CONVENIO_VALOR_ASEGURABLE")
        End Get
    End Property

    ''' <summary>
    ''' True as soon as any of the four insurable values is positive. For example, a building value
    ''' of 0 with contents of 5000 returns True, and all four at 0 returns False.
    ''' </summary>
    Public ReadOnly Property TieneValor() As Boolean
        Get
            If Me.ValorInmueble > 0 Then Return True
            If Me.ValorContenidos > 0 Then Return True
            If Me.ValorConsecuenciales > 0 Then Return True
            If Me.ValorConvenio > 0 Then Return True
            Return False

        End Get
    End Property

#End Region

End Class

''' <summary>
''' Holds one non-valuable risk record: the fields loaded from a DataRow and the premium figures
''' derived from them by ValidacionCompleja.
''' </summary>
<Serializable()> Public Class DatosRiesgosNoValuables

    Private mvarCampos As New Hashtable

#Region " Constructores "

    Sub New()
        ' Same pattern as DatosCumulo, but with the field set for non-valuable risks.
        mvarCampos = FabricaDeCampos.CamposRiesgoNoValuables
    End Sub

#End Region

#Region " Funciones "

    ''' <summary>
    ''' Same loop as DatosCumulo.Llena, except there is no policy type and every field is treated as
    ''' required.
    ''' </summary>
    Public Function Llena(ByVal registro As DataRow) As R.ClasesGenerales.CResultadosValidacion

        Dim tmpResult As New R.ClasesGenerales.CResultadosValidacion
        Dim iCampo As System.Collections.IDictionaryEnumerator
        iCampo = mvarCampos.GetEnumerator()
        Do While iCampo.MoveNext
            Dim tmpEntrada As DictionaryEntry = CType(iCampo.Current, DictionaryEntry)
            Dim tmpCampoGA As CampoGeneralAccess = CType(tmpEntrada.Value, CampoGeneralAccess)

            ' Being fixed at True, every empty column produces an ElCampoObligatorioEstaVacio
            ' error, and the field keeps its prior value.
            Dim tmpEsObligatorio As Boolean = True

            Try
                Dim dato As String = registro(tmpEntrada.Key.ToString).ToString

                If tmpEsObligatorio Then
                    If dato.Length = 0 Then
                        Throw New Exception(String.Format(My.Resources.Textos.ElCampoObligatorioEstaVacio, tmpEntrada.Key.ToString))
                    Else
                        tmpCampoGA.Value = dato
                    End If
                Else
                    Dim tmpValueAnterior = tmpCampoGA.Value
                    ' el parámetro no es obligatorio
                    ' si trae un valor, lo usa
                    ' si no trae valor, usa el default
                    If dato.Length > 0 Then
                        Try
                            tmpCampoGA.Value = dato
                        Catch ex As Exception
                            tmpResult.Errores.Add(String.Format(My.Resources.Textos.ValorInvalidoParametro_X_SeUsaraDefault, tmpEntrada.Key.ToString, tmpValueAnterior.ToString))
                        End Try
                    Else
                        ' dato toma el valor del default
                    End If

                End If
            Catch ex As Exception
                tmpResult.Errores.Add(String.Format(My.Resources.Textos.ErrorEnDato_X, tmpEntrada.Key.ToString, ex.Message))
            End Try

        Loop

        Return tmpResult

    End Function

    ''' <summary>
    ''' The returned result holds only the two date messages. The premiums and factors are written
    ''' to this object's fields, so Primas reflects the last call. Processing continues even when
    ''' the dates are out of range.
    ''' </summary>
    Public Function ValidacionCompleja(ByVal fechaDeCorte As Date, ByVal TipoRiesgo As Integer) As R.ClasesGenerales.CResultadosValidacion
        '==========================================================================
        'si la validación encuentra errores, regresa una lista de textos con los
        'errores encontrados
        '==========================================================================
        Dim resultado As New R.ClasesGenerales.CResultadosValidacion

        '==========================================================================
        'se revisan las fechas
        If Me.ValorFechaInicio > fechaDeCorte Then resultado.Errores.Add(My.Resources.Textos.LaFechaInicioVigenciaPosteriorFechaCorte)
        ' A cut-off date after the end date is recorded as an error, but the factors below are
        ' still computed.
        If Me.ValorFechaFin < fechaDeCorte Then resultado.Errores.Add(My.Resources.Textos.LaFechaInicioVigenciaAnteriorFechaCorte)

        '==========================================================================
        'factor de devengamiento y no devengamiento
        Dim diasDevengados As TimeSpan = fechaDeCorte - Me.ValorFechaInicio
        ' When the cut-off date lies between start and end, the earned and unearned days add up to
        ' the total, so the two factors sum to 1.
        Dim diasNoDevengados As TimeSpan = Me.ValorFechaFin - fechaDeCorte
        Dim totalDeDias As TimeSpan = Me.ValorFechaFin - Me.ValorFechaInicio

        ' Worked example: a 100-day term with the cut-off 25 days after the start gives an earned
        ' factor of 0.25 and an unearned factor of 0.75. Equal start and end dates give zero total
        ' days, and Double division then yields Infinity or NaN rather than an exception.
        mvarFactorDevengado = diasDevengados.TotalDays / totalDeDias.TotalDays
        mvarFactorNoDevengado = diasNoDevengados.TotalDays / totalDeDias.TotalDays

        '==========================================================================
        'Prima Emitida Total, para los riesgos de tipo 1 a 4 se toma el 35% de la prima emitida
        With mvarPrimas
            '=======================================================================
            ' RIESGOS NO VALUABLES
            '=======================================================================
            Select Case TipoRiesgo
                ' The TipoRiesgo argument selects the case, not the loaded TIPO_RIESGO field.
                Case 1, 2, 3, 4
                    ' With a premium of 1000, an earned factor of 0.25 and 80 percent retention,
                    ' this case gives a total of 350, earned 87.5, unearned 262.5, retained 280,
                    ' retained earned 70 and retained unearned 210.
                    .mvarPrimaEmitidaTotal = (Me.ValorPrimaEmitida * 0.35)
                    .mvarPrimaEmitidaTotalDevengada = mvarFactorDevengado * Me.ValorPrimaEmitida * 0.35
                    .mvarPrimaEmitidaTotalNoDevengada = mvarFactorNoDevengado * Me.ValorPrimaEmitida * 0.35

                    ' The percentage retention is divided by 100, so FACTOR_RETENCION is expected
                    ' on a 0–100 scale.
                    .mvarPrimaEmitidaRetenida = (Me.ValorPrimaEmitida * 0.35) * Me.ValorPorcentajeRetencion / 100
                    .mvarPrimaEmitidaRetenidaDevengada = mvarFactorDevengado * Me.ValorPrimaEmitida * 0.35 * Me.ValorPorcentajeRetencion / 100
                    .mvarPrimaEmitidaRetenidaNoDevengada = mvarFactorNoDevengado * Me.ValorPrimaEmitida * 0.35 * Me.ValorPorcentajeRetencion / 100

                ' Uses the full emitted premium with no 35 percent reduction; the split into
                ' earned, unearned and retained parts is otherwise the same as above.
                Case 5 'Seguros de Carga
                    .mvarPrimaEmitidaTotal = Me.ValorPrimaEmitida
                    .mvarPrimaEmitidaTotalDevengada = mvarFactorDevengado * (Me.ValorPrimaEmitida)
                    .mvarPrimaEmitidaTotalNoDevengada = mvarFactorNoDevengado * (Me.ValorPrimaEmitida)

                    .mvarPrimaEmitidaRetenida = (Me.ValorPrimaEmitida) * Me.ValorPorcentajeRetencion / 100
                    .mvarPrimaEmitidaRetenidaDevengada = mvarFactorDevengado * Me.ValorPrimaEmitida * Me.ValorPorcentajeRetencion / 100
                    .mvarPrimaEmitidaRetenidaNoDevengada = mvarFactorNoDevengado * Me.ValorPrimaEmitida * Me.ValorPorcentajeRetencion / 100

                ' Any other risk type zeroes all six figures, overwriting results from any earlier
                ' call.
                Case Else
                    .mvarPrimaEmitidaTotal = 0
                    .mvarPrimaEmitidaTotalDevengada = 0
                    .mvarPrimaEmitidaTotalNoDevengada = 0

                    .mvarPrimaEmitidaRetenida = 0
                    .mvarPrimaEmitidaRetenidaDevengada = 0
                    .mvarPrimaEmitidaRetenidaNoDevengada = 0

            End Select

        End With

        Return resultado

    End Function

#End Region

#Region " Elementos de Primas "

    ''' <summary>
    ''' A value type; the With block in ValidacionCompleja modifies it in place only because
    ''' mvarPrimas is a field and not a property.
    ''' </summary>
    <Serializable()> Public Structure PrimaRiesgoNovaluables
        ' primas
        Public mvarPrimaEmitidaTotal, mvarPrimaEmitidaTotalDevengada As Double
        ' prima emitida total, prima emitida devengada y prima emitida no devengada
        Public mvarPrimaEmitidaTotalNoDevengada As Double

        Public mvarPrimaEmitidaRetenida, mvarPrimaEmitidaRetenidaDevengada As Double 'prima retenida
        Public mvarPrimaEmitidaRetenidaNoDevengada As Double
    End Structure

#End Region

#Region "Variables de Factores"
    Private mvarValorAsegurableRiesNoVal As Double
    ''' <summary>
    ''' Set by ValidacionCompleja; zero until it has run.
    ''' </summary>
    Private mvarFactorDevengado As Double
    Private mvarFactorNoDevengado As Double
#End Region

#Region " Primas "
    ''' <summary>
    ''' All members stay zero until ValidacionCompleja fills them.
    ''' </summary>
    Private mvarPrimas As PrimaRiesgoNovaluables
#End Region

#Region "Propiedades"


    ''' <summary>
    ''' Same lookup rules as DatosCumulo.Campo: an unset field returns Nothing, and an unknown key
    ''' throws.
    ''' </summary>
    Default Public Property Campo(ByVal key As String) As Object
        ' parámetro
        Get
            If mvarCampos.ContainsKey(key) Then
                Dim tmpCampoGA As CampoGeneralAccess = CType(mvarCampos(key), CampoGeneralAccess)
                If tmpCampoGA.hasBeenSet Then
                    Return tmpCampoGA.Value
                Else
                    Return Nothing
                End If
            Else
                Throw New Exception(String.Format(My.Resources.Textos.ElCampoSolicitado_X_NoExiste, key))
            End If
        End Get
        Set(ByVal value As Object)
            If mvarCampos.ContainsKey(key) Then
                Dim tmpCampoGA As CampoGeneralAccess = CType(mvarCampos(key), CampoGeneralAccess)
                tmpCampoGA.Value = value
            Else
                Throw New Exception(String.Format(My.Resources.Textos.ElCampoSolicitado_X_NoExiste, key))
            End If
        End Set
    End Property

    Public ReadOnly Property Campos() As Hashtable
        ' todos los campos
        Get
            Return mvarCampos
        End Get
    End Property

    Public ReadOnly Property ValorNumeroPoliza() As String
        Get
            Return Me.Campo("NUM_POLIZA")
        End Get
    End Property

    Public ReadOnly Property ValorNumeroRegistro() As Double
        Get
            Return Me.Campo("NUM_REGISTRO")
        End Get
    End Property

    Public ReadOnly Property ValorPrimaEmitida() As Double
        Get
            Return Me.Campo("PRIMA_EMITIDA")
        End Get
    End Property

    ''' <summary>
    ''' An unset date field converts from Nothing to Date.MinValue, which would then pass the
    ''' start-date check in ValidacionCompleja.
    ''' </summary>
    Public ReadOnly Property ValorFechaInicio() As Date
        Get
            Return Me.Campo("FECHA_INICIO")
        End Get
    End Property

    Public ReadOnly Property ValorFechaFin() As Date
        Get
            Return Me.Campo("FECHA_FIN")
        End Get
    End Property

    ''' <summary>
    ''' Read as a percentage and divided by 100 in ValidacionCompleja.
    ''' </summary>
    Public ReadOnly Property ValorPorcentajeRetencion() As Double
        Get
            Return Me.Campo("FACTOR_RETENCION")
        End Get
    End Property

    Public ReadOnly Property ValorTipoRiesgo() As Integer
        Get
            Return Me.Campo("TIPO_RIESGO")
        End Get
    End Property

    Public ReadOnly Property ValorSumaAsegurada() As Double
        Get
            Return Me.Campo("SUMA_ASEGURADA")
        End Get
    End Property

    ''' <summary>
    ''' Returns a copy of the structure, so changing the returned value does not alter the stored
    ''' premiums.
    ''' </summary>
    Public ReadOnly Property Primas() As PrimaRiesgoNovaluables
        Get
            Return mvarPrimas
        End Get
    End Property

#End Region

End Class
