' Loads collective and accumulation ("cúmulo") policies into the portfolio, and exposes the
' portfolio's source tables, message lists, policies, buildings, bounds and per-ramo totals. Each
' loader reads general policy rows and their layer rows. It builds a CabezaPoliza from validated
' Capa objects, then runs layer and policy checks. A policy is added through AgregaPoliza only if
' no error was collected for it. Collective messages carry a trailing marker ("*", "+", "!") that
' is later turned into a prefix naming TB_DatosGenerales, TB_Capas or TB_Incisos. Both loaders
' report progress through the Avance event as a percentage of policies processed.
Imports WELTEZO.HazardGrid
Imports R.ClasesGenerales
Imports R.ClasesVarias
Imports Crisis.Geometry
Imports WELTEZO.Seguro
Imports WELTEZO.FileTypes
Imports WELTEZO.SiteEffects
Partial Public Class CCartera

#Region "Carga con SQLite"

    ''' <summary>
    ''' Loads every row of TB_DatosGenerales as one collective policy. errPol and advPol serve as
    ''' scratch lists for the current policy: they are filled, copied into tagged accumulators and
    ''' cleared before the next policy. Any entries already in them on entry count as messages of
    ''' the first policy. On return they hold the tagged messages of all policies in processing
    ''' order. VersionCompleta, NumeroCorrida and the two flags only decide which incisos are
    ''' checked for non-empty fields.
    ''' </summary>
    Private Sub CargaPolizasColectivas_miniR_SQLite(ByVal dsCartera As DataSet,
                                          ByVal tablaColectivas As String,
                                          ByVal fechaCorte As Date,
                                          ByRef errPol As ArrayList,
                                          ByRef advPol As ArrayList,
                                          ByVal VersionCompleta As Boolean,
                                          Optional ByVal NumeroCorrida As Integer = 0,
                                          Optional ByVal RealizandoEvalEsc As Boolean = False,
                                          Optional ByVal RealizandoVerificacion As Boolean = False)

        Dim dtDatosGenerales As DataTable = New DataTable
        Dim dtCapas As DataTable = New DataTable
        Dim numCapas As Integer = 0
        ' Collects the tagged errors of every policy; they are copied back into errPol at the end.
        Dim a As ArrayList = New ArrayList
        ' Collects the tagged warnings of every policy; they are copied back into advPol at the
        ' end.
        Dim advAGuardar As ArrayList = New ArrayList
        ' Counts the layers of the current policy; it is reset after each policy and numbers the
        ' layers in warning messages.
        Dim contadorTablaEstructura As Integer = 0
        ' Counts processed policies, which drives the progress percentage.
        Dim contadorTablaDatos As Integer = 0

        ' dsCartera must contain TB_DatosGenerales, TB_Capas and TB_Incisos with the columns read
        ' below.
        dtDatosGenerales = dsCartera.Tables("TB_DatosGenerales")
        dtCapas = dsCartera.Tables("TB_Capas")

        For Each filaPoliza As DataRow In dtDatosGenerales.Rows

            ' numPoliza and ramo are reset on each pass. tipoPoliza and both dates have no
            ' initializer, so a null field leaves the previous policy's value in place; the error
            ' it adds still keeps that policy out.
            Dim numPoliza As String = Nothing
            Dim tipoPoliza As TiposPoliza
            Dim fechaFin As Date
            Dim fechaInicio As Date
            Dim ramo As String = Nothing

            'Cargando los datos generales de la poliza
            If IsDBNull(filaPoliza("NumeroPoliza")) Then
                ' The "*" suffix marks this as a TB_DatosGenerales message, and any error keeps
                ' the policy from being added.
                errPol.Add(String.Format("El campo {0} está vacío, debe ingresar un valor", "NumeroPoliza") & "*")
            Else
                numPoliza = filaPoliza("NumeroPoliza").ToString
            End If
            If IsDBNull(filaPoliza("TipoPoliza")) Then
                errPol.Add(String.Format("El campo {0} está vacío, debe ingresar un valor", "TipoPoliza") & "*")
            Else
                ' The stored type is shifted by one to match TiposPoliza, so a stored 0 becomes
                ' enum value 1. A non-numeric value makes CInt throw.
                tipoPoliza = CInt(filaPoliza("TipoPoliza")) + 1
            End If
            If IsDBNull(filaPoliza("FechaInicio")) Then
                errPol.Add(String.Format("El campo {0} está vacío, debe ingresar un valor", "FechaInicio") & "*")
            Else
                ' CDate throws if the value cannot be read as a date.
                fechaInicio = CDate(filaPoliza("FechaInicio"))
            End If
            If IsDBNull(filaPoliza("FechaFin")) Then
                errPol.Add(String.Format("El campo {0} está vacío, debe ingresar un valor", "FechaFin") & "*")
            Else
                fechaFin = CDate(filaPoliza("FechaFin"))
            End If
            If IsDBNull(filaPoliza("Ramo")) Then
                errPol.Add(String.Format("El campo {0} está vacío, debe ingresar un valor", "Ramo") & "*")
            Else
                ramo = CStr(filaPoliza("Ramo"))
            End If


            'Buscando los incisos asociados a la poliza
            Dim dtIncisos As DataView = New DataView(dsCartera.Tables.Item("TB_Incisos"))
            ' Doubling single quotes keeps the filter literal valid: a number A'1 becomes 'A''1'.
            dtIncisos.RowFilter = "NUM_POLIZA = '" + Replace(numPoliza, "'", "''") + "'"

            'Tomo del total solo los campos de interes
            Dim tablaCompleta As DataTable
            ' Excess-type policies project only the limit columns; the other types also take the
            ' deductible and coinsurance columns. ToTable throws if a listed column is missing
            ' from TB_Incisos.
            If tipoPoliza = TiposPoliza.Excedentes Then
                tablaCompleta = dtIncisos.ToTable(False, New String() _
                                                    {"NUM_REGISTRO",
                                                     "TIPO_PRIMER_RIESGO",
                                                     "INM_LIMITE_MAXIMO",
                                                     "CONT_LIMITE_MAXIMO",
                                                     "CONSEC_LIMITE_MAXIMO",
                                                     "CONVENIO_LIMITE_MAXIMO",
                                                     "COMB_LIMITE_MAXIMO",
                                                     "RESERVA"})
            Else
                tablaCompleta = dtIncisos.ToTable(False, New String() _
                                                    {"NUM_REGISTRO",
                                                     "TIPO_PRIMER_RIESGO",
                                                     "INM_LIMITE_MAXIMO",
                                                     "CONT_LIMITE_MAXIMO",
                                                     "CONSEC_LIMITE_MAXIMO",
                                                     "CONVENIO_LIMITE_MAXIMO",
                                                     "COMB_LIMITE_MAXIMO",
                                                     "INM_DEDUCIBLE",
                                                     "CONT_DEDUCIBLE",
                                                     "CONSEC_DEDUCIBLE",
                                                     "CONVENIO_DEDUCIBLE",
                                                     "COMB_DEDUCIBLE",
                                                     "INM_COASEGURO",
                                                     "CONT_COASEGURO",
                                                     "CONSEC_COASEGURO",
                                                     "CONVENIO_COASEGURO",
                                                     "COMB_COASEGURO",
                                                     "RESERVA"})
            End If

            'Revisando la informacion
            For Each filaInciso As DataRow In tablaCompleta.Rows

                ' Q stays 0 when RESERVA cannot be parsed as a byte.
                Dim Q As Byte
                'Filtrando cuando toca pasar el inciso
                Byte.TryParse(filaInciso("RESERVA"), Q)

                If VersionCompleta Then

                    If Not RealizandoEvalEsc And Not RealizandoVerificacion Then

                        ' Only in the full version and outside evaluation or verification runs:
                        ' run 2 skips incisos with RESERVA 1, and run 1 skips those with RESERVA
                        ' 0. Any other run number, including the default 0, checks every inciso.
                        Select Case NumeroCorrida

                            Case = 2
                                If Q = 1 Then
                                    Continue For
                                End If

                            Case = 1
                                If Q = 0 Then
                                    Continue For
                                End If

                        End Select

                    End If

                End If

                ' Each non-null column other than NUM_REGISTRO and RESERVA yields a warning marked
                ' "!" (TB_Incisos). filaInciso(0) is NUM_REGISTRO because it is the first
                ' projected column. These are warnings only and do not block the policy.
                For Each columna As DataColumn In filaInciso.Table.Columns

                    If Not IsDBNull(filaInciso(columna.ColumnName)) And Not columna.ColumnName.Trim = "NUM_REGISTRO" Then
                        If columna.ColumnName.Trim = "RESERVA" Then
                            Continue For
                        End If
                        advPol.Add(String.Format(My.Resources.Idioma.CampoNoVacio, columna.ColumnName, filaInciso(0)) & "!")
                    End If
                Next
            Next

            'Procedo con la carga
            If fechaInicio > fechaCorte Then
                errPol.Add(My.Resources.Idioma.LaPolizaNoHaEntradoEnVigor & "*")
            End If
            If fechaFin < fechaCorte Then
                errPol.Add(My.Resources.Idioma.LaPolizaYaNoEstaVigente & "*")
            End If

            ' Layers are matched by NumeroPoliza, using the same quote escaping as the inciso
            ' filter.
            Dim filasCapasAsociadas() As DataRow = dtCapas.Select("NumeroPoliza='" & Replace(numPoliza, "'", "''") & "'")

            'Validando que la poliza agrupada tenga mas de dos capas
            If ((tipoPoliza = TiposPoliza.Agrupada) And filasCapasAsociadas.Length < 2) Then
                errPol.Add(My.Resources.Idioma.EstaPolizaAgrupadaContieneMenos2Capas & "+")
            End If

            ' The header is created before its layers are read so that valid layers can be
            ' attached as they are built.
            Dim p As New CabezaPoliza(tipoPoliza, numPoliza, ramo, False)

            numCapas = filasCapasAsociadas.Length

            'Revisando que tipo de poliza es
            For Each dr As DataRow In filasCapasAsociadas

                'Llenando los datos de una capa
                Dim c As Capa = New Capa

                'Actualizando el contador de capas
                contadorTablaEstructura += 1

                ' For a grouped policy the first layer is expected to carry no Retencion or
                ' Coaseguro. The warning numbers it as counter - 1, which is 0 for the first
                ' layer, while the excess-type warning below uses the 1-based counter.
                If tipoPoliza = TiposPoliza.Agrupada And contadorTablaEstructura = 1 Then
                    'Revisando que la capa no contenga informacion
                    If Not IsDBNull(dr.Item("Retencion")) Then
                        advPol.Add(String.Format(My.Resources.Idioma.RetencionNoNula, contadorTablaEstructura - 1) & "+")
                    End If
                    If Not IsDBNull(dr.Item("Coaseguro")) Then
                        advPol.Add(String.Format(My.Resources.Idioma.CoaseguroNoNulo, contadorTablaEstructura - 1) & "+")
                    End If
                End If

                If tipoPoliza = TiposPoliza.Excedentes Then
                    'Revisando que la capa no contenga informacion
                    If Not IsDBNull(dr.Item("Coaseguro")) Then
                        advPol.Add(String.Format(My.Resources.Idioma.CoaseguroNoNulo, contadorTablaEstructura) & "+")
                    End If
                End If


                ' Retencion is read for grouped and excess types and Coaseguro only for grouped.
                ' Other types keep the Capa defaults, and null cells become 0.
                If tipoPoliza = TiposPoliza.Agrupada Then c.Retencion = IIf(IsDBNull(dr.Item("Retencion")), 0, dr.Item("Retencion"))

                If tipoPoliza = TiposPoliza.Agrupada Then
                    c.Coaseguro = IIf(IsDBNull(dr.Item("Coaseguro")), 0, dr.Item("Coaseguro"))
                End If

                If tipoPoliza = TiposPoliza.Excedentes Then c.Retencion = IIf(IsDBNull(dr.Item("Retencion")), 0, dr.Item("Retencion"))

                c.Limite = IIf(IsDBNull(dr.Item("LimiteMaximo")), 0, dr.Item("LimiteMaximo"))

                ' A null layer number becomes an empty string.
                c.NumeroCapa = IIf(IsDBNull(dr.Item("NumeroCapa")), "", dr.Item("NumeroCapa"))

                ' A layer that fails ValidaCapa is not attached. Its messages become "+" errors,
                ' which also block the whole policy.
                Dim listaSobrantes As ArrayList = c.ValidaCapa(tipoPoliza)

                If listaSobrantes.Count > 0 Then
                    For Each s As String In listaSobrantes
                        errPol.Add(s & "+")
                    Next
                Else
                    p.AgregaCapa(c)
                End If

            Next

            ' Layers are reordered only when EstanOrdenados reports them out of order. Problems
            ' OrdenaCapas reports through listaSobrantes become layer errors.
            Dim yaOrdenadas As Boolean = p.EstanOrdenados(tipoPoliza)

            ' Si no está ordenada
            If Not yaOrdenadas Then
                Dim listaSobrantes As New ArrayList
                p.OrdenaCapas(tipoPoliza, listaSobrantes)
                If listaSobrantes.Count > 0 Then
                    For Each s As String In listaSobrantes
                        errPol.Add(s & "+")
                    Next
                End If
            End If

            ' Whole-policy validation runs after ordering, so it sees the layers in their final
            ' order.
            Dim arrErr As ArrayList = p.Valida(tipoPoliza)
            If arrErr.Count > 0 Then
                For Each s As String In arrErr
                    errPol.Add(s & "+")
                Next
            End If

            Dim tituloPoliza As String = String.Format(My.Resources.Idioma.PolizaN, numPoliza)

            ' Warnings are rewritten as "Table*" + CarteraColectiva + title + text. For "*",
            ' everything from the marker on is cut with Remove; "+" and "!" work the same way. For
            ' example "X+" becomes "TB_Capas*" + CarteraColectiva + title + "X". Unmarked warnings
            ' are kept without a title. "*" is tested first, so a message with several markers
            ' goes to TB_DatosGenerales.
            If advPol.Count > 0 Then
                For Each yy As String In advPol
                    If yy.Contains("*") Then
                        yy = yy.Remove(yy.IndexOf("*"))
                        yy = "TB_DatosGenerales*" & My.Resources.Idioma.CarteraColectiva & tituloPoliza & yy
                        advAGuardar.Add(yy)

                    ElseIf yy.Contains("+") Then
                        yy = yy.Remove(yy.IndexOf("+"))
                        yy = "TB_Capas*" & My.Resources.Idioma.CarteraColectiva & tituloPoliza & yy
                        advAGuardar.Add(yy)

                    ElseIf yy.Contains("!") Then
                        yy = yy.Replace("!", "")
                        advAGuardar.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & tituloPoliza & yy)

                    Else
                        advAGuardar.Add(yy)

                    End If
                Next
            End If

            ' Errors use the same table tags, but Replace removes every occurrence of the marker
            ' instead of cutting the text at it. Unmarked errors get only the policy title as
            ' prefix.
            If errPol.Count > 0 Then
                For Each yy As String In errPol
                    If yy.Contains("*") Then
                        yy = yy.Replace("*", "")
                        a.Add("TB_DatosGenerales*" & My.Resources.Idioma.CarteraColectiva & tituloPoliza & yy)

                    ElseIf yy.Contains("+") Then
                        yy = yy.Replace("+", "")
                        a.Add("TB_Capas*" & My.Resources.Idioma.CarteraColectiva & tituloPoliza & yy)

                    ElseIf yy.Contains("!") Then
                        yy = yy.Replace("!", "")
                        a.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & tituloPoliza & yy)

                    Else
                        a.Add(tituloPoliza & yy)

                    End If
                Next
            Else
                ' The policy is added only when errPol is empty, and its dates are set before it
                ' joins the portfolio.
                p.SetFechas(fechaInicio, fechaFin)
                Me.AgregaPoliza(p)
            End If

            'Pasando a la siguiente poliza
            contadorTablaDatos += 1

            ' VB "/" gives a Double, so 3 of 4 policies reports 75. With no rows the loop never
            ' runs, so there is no division by zero.
            RaiseEvent Avance(My.Resources.Idioma.CargandoPolizas, (contadorTablaDatos / dtDatosGenerales.Rows.Count) * 100)

            ' Resets the per-policy state before the next row.
            contadorTablaEstructura = 0
            advPol.Clear()
            errPol.Clear()
        Next

        ' The ByRef lists are emptied and refilled from the accumulators, so the caller receives
        ' every policy's tagged messages.
        advPol.Clear()
        errPol.Clear()

        For Each s As String In advAGuardar
            advPol.Add(s)
        Next
        advAGuardar.Clear()
        advAGuardar = Nothing

        For Each s As String In a
            errPol.Add(s)
        Next
        a.Clear()
        a = Nothing

        ' A final 100 is raised even when there were no policies.
        RaiseEvent Avance(My.Resources.Idioma.CargandoPolizas, 100)

    End Sub

#End Region


#Region "Carga Pólizas cúmulos"
    ''' <summary>
    ''' Carga las pólizas cúmulos en el portafolio
    ''' </summary>
    Private Function CargaPolizasCumulos(ByVal tablaCumulos As String,
                                         ByVal fechaCorte As Date) As ArrayList


        ' Both tables are read through CAdoNet.LeerBDAccess from the source named by tablaCumulos.
        ' Unlike the collective loader, errors are only prefixed with the policy title and are
        ' returned instead of being passed back ByRef.
        Dim d As New CAdoNet
        Dim errPol As ArrayList = New ArrayList
        Dim dtCumulos As DataTable = New DataTable
        dtCumulos = d.LeerBDAccess(tablaCumulos, "TB_DatosGenerales")
        Dim dtEstructuras As DataTable = New DataTable
        dtEstructuras = d.LeerBDAccess(tablaCumulos, "TB_Capas")
        Dim numPolCumulos As Integer = 0

        For Each c As DataRow In dtCumulos.Rows
            Dim errores As ArrayList = New ArrayList
            ' The trimmed contract ID serves as the policy key and as the filter for its layers.
            Dim idContrato As String = c("ID_Contrato").ToString.Trim
            Dim tipoPoliza As TiposPoliza
            Dim tipoPolizaTxt As String = c("Tipo").ToString.Trim

            ' Type text is mapped to TiposPoliza, with "Semiagrupada" becoming Excedentes. Unknown
            ' text adds an error and leaves tipoPoliza unassigned on this pass, so it keeps the
            ' previous row's value, or the enum default on the first row.
            Select Case tipoPolizaTxt
                Case "Agrupada" : tipoPoliza = TiposPoliza.Agrupada
                Case "Semiagrupada" : tipoPoliza = TiposPoliza.Excedentes
                Case "Independiente" : tipoPoliza = TiposPoliza.Individual
                Case Else : errores.Add(My.Resources.Idioma.NoSeReconoceElTipoDePoliza & tipoPolizaTxt & "*")
            End Select
            Dim ramo As String = c("Ramo").ToString.Trim
            ' The source has no dates, so the policy is valid for two days starting at fechaCorte,
            ' which always includes the cut-off.
            Dim fechaInicio As Date = fechaCorte
            Dim fechaFin As Date = fechaCorte.AddDays(2)

            ' Layers are matched on ID_Contrato, with single quotes escaped.
            Dim capas() As DataRow = dtEstructuras.Select("ID_Contrato='" & Replace(idContrato, "'", "''") & "'")

            ' Validando que la poliza agrupada tenga mas de dos capas
            If tipoPoliza = TiposPoliza.Agrupada And capas.Length < 2 Then
                errores.Add(My.Resources.Idioma.LaPolizaAgrupadaTieneMenosCapas)
            End If

            Dim nuevaPoliza As New CabezaPoliza(tipoPoliza, idContrato, ramo, True)

            ' Individual policies get no layers. For the other types every layer reads Retencion,
            ' Limite and Coaseguro, with null cells becoming 0.
            If tipoPoliza <> TiposPoliza.Individual Then

                For Each dr As DataRow In capas
                    Dim layer As New Capa
                    layer.Retencion = IIf(IsDBNull(dr.Item("Retencion")), 0, dr.Item("Retencion"))
                    layer.Limite = IIf(IsDBNull(dr.Item("LimiteMaximo")), 0, dr.Item("LimiteMaximo"))
                    layer.Coaseguro = IIf(IsDBNull(dr.Item("Coaseguro")), 0, dr.Item("Coaseguro"))
                    Dim errs As ArrayList = layer.ValidaCapa(tipoPoliza)
                    If errs.Count > 0 Then
                        ' ValidaCapa is called a second time here to collect the messages to
                        ' record.
                        errores.AddRange(layer.ValidaCapa(tipoPoliza))
                    Else
                        nuevaPoliza.AgregaCapa(layer)
                    End If
                Next

            Else

            End If
            ' Whole-policy validation runs for every type, including Individual policies that have
            ' no layers.
            errores.AddRange(nuevaPoliza.Valida(tipoPoliza))

            ' Se crea el título para la póliza
            Dim titulo As String = String.Format(My.Resources.Idioma.PolizaN, nuevaPoliza.Clave)

            ' Si hay errores los agrego
            If errores.Count > 0 Then
                For Each errS As String In errores
                    errPol.Add(titulo & errS)
                Next
            Else
                ' Si no hubo error, cargo la póliza
                nuevaPoliza.SetFechas(fechaInicio, fechaFin)
                Me.AgregaPoliza(nuevaPoliza)
            End If

            numPolCumulos += 1
            ' Progress is the share of rows processed so far, as a percentage.
            RaiseEvent Avance(My.Resources.Idioma.CargandoPolizasCumulos, (numPolCumulos / dtCumulos.Rows.Count) * 100)

        Next
        RaiseEvent Avance(My.Resources.Idioma.CargandoPolizasCumulos, 100)
        Return errPol
    End Function


    ''' <summary>
    ''' Establece el factor de retención de una póliza
    ''' </summary>
    Private Sub SetFactorRetencionPoliza(ByVal index As Integer, ByVal factor As Double)
        ' index is 1-based through Edificio, so an out-of-range value throws before the factor is
        ' applied.
        Edificio(index).ElementosSeguro.SetRetencionPolizas(factor)
    End Sub

#End Region


#Region "Otras rutinas de Carga"

#End Region

#Region "Rutinas por edificio"

    ''' <summary>
    ''' Like the two properties below, it stores the source table name that CarteraEstaLlena uses to
    ''' decide whether data has been loaded.
    ''' </summary>
    Public Property TablaOriginalIndependientes() As String
        Get
            Return mvarTablaIndependientes
        End Get
        Set(ByVal value As String)
            mvarTablaIndependientes = value
        End Set
    End Property


    Public Property TablaOriginalColectivas() As String
        Get
            Return mvarTablaColectivas
        End Get
        Set(ByVal value As String)
            mvarTablaColectivas = value
        End Set
    End Property

    Public Property TablaOriginalCumulos() As String
        Get
            Return mvarTablaCumulos
        End Get
        Set(ByVal value As String)
            mvarTablaCumulos = value
        End Set
    End Property

    ''' <summary>
    ''' Default property that returns True only when every requested hazard is in mvarAmenzas, at
    ''' least one source table name is set, and at least one building is loaded. An empty request
    ''' passes the hazard check. Each element is cast to TipoAmenaza, so other types throw.
    ''' </summary>
    Default Public ReadOnly Property CarteraEstaLlena(ByVal amenazasSolicitadas As ArrayList) As Boolean
        Get
            For Each amB As TipoAmenaza In amenazasSolicitadas
                If Not mvarAmenzas.Contains(amB) Then
                    Return False
                End If
            Next

            ' In VB a Nothing string equals "", so an unset table name counts as empty. The three
            ' branches together mean "any table set and NumEdificios > 0".
            If mvarTablaColectivas <> "" And NumEdificios > 0 Then
                Return True
            ElseIf mvarTablaIndependientes <> "" And NumEdificios > 0 Then
                Return True
            ElseIf mvarTablaCumulos <> "" And NumEdificios > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' The setter ignores Nothing, so this property never becomes Nothing through it.
    ''' </summary>
    Public Property Errores() As ArrayList
        Get
            Return mvarErrores
        End Get
        Set(ByVal value As ArrayList)
            If Not value Is Nothing Then
                mvarErrores = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored Hashtable itself, so callers that change it change the portfolio's copy.
    ''' </summary>
    Public ReadOnly Property ErroresHashTable() As Hashtable
        Get
            Return mvarErroresHT
        End Get
    End Property


    Public Property Advertencias() As ArrayList
        Get
            Return mvarAdvertencias
        End Get
        Set(ByVal value As ArrayList)
            If Not value Is Nothing Then
                mvarAdvertencias = value
            End If
        End Set
    End Property

    Public ReadOnly Property AdvertenciasHashTable() As Hashtable
        Get
            Return mvarAdvertenciasHT
        End Get
    End Property

    ''' <summary>
    ''' Indices run from 1 to NumPolizas. Out-of-range indices return Nothing instead of throwing,
    ''' unlike Edificio.
    ''' </summary>
    Public ReadOnly Property Poliza(ByVal index As Integer) As CabezaPoliza
        Get
            If index > 0 And index <= NumPolizas Then
                Return mvarPolizas(index)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Polizas() As CabezaPoliza()
        Get
            Return mvarPolizas
        End Get
    End Property

    Public ReadOnly Property NumEdificios() As Integer
        Get
            NumEdificios = Edificios.Count
        End Get
    End Property


    ''' <summary>
    ''' Returns the array's upper bound, so Poliza accepts 1..NumPolizas and element 0 is never
    ''' returned by it.
    ''' </summary>
    Public ReadOnly Property NumPolizas() As Integer
        Get
            If mvarPolizas Is Nothing Then
                Return 0
            Else
                Return UBound(mvarPolizas)
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns 0 for an index outside 1..NumPolizas instead of failing.
    ''' </summary>
    Public ReadOnly Property NumEdificiosDePoliza(index As Integer) As Integer
        Get
            If index < 1 Or index > NumPolizas Then
                Return 0
            Else
                Return Poliza(index).Numedificios
            End If
        End Get
    End Property


    ''' <summary>
    ''' The 1-based index maps onto the 0-based list: Edificio(1) is item 0. Anything outside
    ''' 1..NumEdificios throws with the index appended to the message.
    ''' </summary>
    Public ReadOnly Property Edificio(ByVal index As Integer) As DatosEdificioInterno
        Get
            If index > 0 And index <= NumEdificios Then
                Return Edificios.Item(index - 1)
            Else
                Throw New Exception(My.Resources.Idioma.SeTratoLeerEdificioInexistente & index)
            End If
        End Get
    End Property


    ''' <summary>
    ''' When the width or the height is zero, for example all buildings at x = 5, both maxima are
    ''' widened by 0.01, giving Xmax 5.01. The result is a new box, and mvarLimites is left
    ''' unchanged.
    ''' </summary>
    Public ReadOnly Property Limites() As BoundingBox
        Get
            If Not mvarLimites.Ancho = 0 And Not mvarLimites.Alto = 0 Then
                Return mvarLimites
            Else
                With mvarLimites
                    Return New BoundingBox(.Xmin, .Xmax + 0.01, .Ymin, .Ymax + 0.01)
                End With
            End If
        End Get
    End Property

    ''' <summary>
    ''' Per-ramo totals live in dictionaries keyed by ramo. A ramo with no entry yields 0 instead of
    ''' throwing.
    ''' </summary>
    Public ReadOnly Property ValorIndemnizableRetencionIndependientes(ByVal ramo As String) As Double
        Get
            If mvarIndemRetIndependientes.ContainsKey(ramo) Then
                Return mvarIndemRetIndependientes(ramo)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property ValorIndemnizableRetencionAgrupadas(ByVal ramo As String) As Double
        Get
            If mvarIndemRetAgrupadas.ContainsKey(ramo) Then
                Return mvarIndemRetAgrupadas(ramo)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' The retained indemnifiable value is the independent part plus the grouped part, each 0 when
    ''' the ramo is absent.
    ''' </summary>
    Public ReadOnly Property ValorIndemnizableRetencion(ByVal ramo As String) As Double
        Get
            Return ValorIndemnizableRetencionIndependientes(ramo) + ValorIndemnizableRetencionAgrupadas(ramo)
        End Get
    End Property


    Public ReadOnly Property ValorIndemnizableBrutoIndependientes(ByVal ramo As String) As Double
        Get
            If mvarIndemBrutoIndependientes.ContainsKey(ramo) Then
                Return mvarIndemBrutoIndependientes(ramo)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property ValorIndemnizableBrutoColectivas(ByVal ramo As String) As Double
        Get
            If mvarIndemBrutoColectivas.ContainsKey(ramo) Then
                Return mvarIndemBrutoColectivas(ramo)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' The gross indemnifiable value is the independent part plus the collective part, each 0 when
    ''' the ramo is absent.
    ''' </summary>
    Public ReadOnly Property ValorIndemnizableBruto(ByVal ramo As String) As Double
        Get
            Return ValorIndemnizableBrutoIndependientes(ramo) + ValorIndemnizableBrutoColectivas(ramo)
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when the ramo has no retained insurable value recorded.
    ''' </summary>
    Public ReadOnly Property ValorAsegurableRetenido(ByVal ramo As String) As Double
        Get
            If mvarAsegurableRetenido.ContainsKey(ramo) Then
                Return mvarAsegurableRetenido(ramo)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property ValorAsegurable(ByVal ramo As String) As Double
        Get
            If mvarAsegurable.ContainsKey(ramo) Then
                Return mvarAsegurable(ramo)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when the ramo has no human value recorded.
    ''' </summary>
    Public ReadOnly Property ValorHumano(ByVal ramo As String) As Double
        Get
            If mvarValorHumano.ContainsKey(ramo) Then
                Return mvarValorHumano(ramo)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the RiesgosNoValuables list itself, not a copy.
    ''' </summary>
    Public ReadOnly Property DatosRiesgosNoValuables() As ArrayList
        Get
            Return RiesgosNoValuables
        End Get
    End Property

#End Region

End Class
