' Writes a point shapefile with one record per insured building of a portfolio, combining the
' evaluation results held by this class with columns from the portfolio's source incisos tables.
' The method first checks that results exist and that the portfolio is not empty. It then builds
' the list of DBF fields from the standard field set, the requested extra columns and optional
' exposure and scenario fields, and removes duplicate names. Finally it walks every policy and its
' building range, finds each building's source row, fills each field and adds a record with the
' building's coordinates. Per-policy and per-building failures are logged to the portfolio's error
' list instead of stopping the run.
Option Strict On

Imports WELTEZO.Seguro
Imports WELTEZO.FileTypes
Imports R.ClasesGenerales
Imports R.ClasesVarias
Imports R.Cartera

Partial Public Class CResEvaluacion

    ''' <summary>
    ''' Returns validation results. Errors mean no shapefile was created, and warnings report
    ''' buildings whose source row was missing or not unique. `datasets` pairs a key with a DataSet:
    ''' key 1 holds the independent tables and key 2 the collective ones. `nombresCamposExtra` is
    ''' changed in place, because required columns are appended to the caller's list. A duplicate
    ''' period key in `EscribeResEscDet` makes `Dictionary.Add` throw before the file is opened, and
    ''' that exception is not caught here.
    ''' </summary>
    Public Function generaShapePrimasSQLite(ByVal datasets As List(Of Tuple(Of Integer, DataSet)), ByVal nombreBaseShape As String, ByVal miCartera As R.Cartera.CCartera, ByVal nombresCamposExtra As ArrayList, ByVal nombreTablaIncisos As String, Optional ByVal RealizandoEvalUnEsc As Boolean = False, Optional EsVersionAutomatica As Boolean = False, Optional EscribeGroundUp As Boolean = False, Optional EscribeResEscDet As List(Of Tuple(Of Integer, Double, Double, Double, Double)) = Nothing) As R.ClasesGenerales.CResultadosValidacion

        Dim result As New R.ClasesGenerales.CResultadosValidacion
        ' Per-building scenario values keyed by building register number, built from
        ' `EscribeResEscDet` with the leading key dropped from each tuple.
        Dim DatosExpBrutaNeta As Dictionary(Of Integer, Tuple(Of Double, Double, Double, Double)) = Nothing
        ' Cache for the current building's scenario tuple. It is reset to Nothing for each
        ' building so a value never carries over from the previous building.
        Dim DatosEdificioExp As Tuple(Of Double, Double, Double, Double) = Nothing

        Dim nombreTablaUsada As String = Nothing

        ' Both guards return before any table is read or any file is created.
        If Not ContieneResultadosCorrectos Then
            result.Errores.Add(My.Resources.Idioma.ResultadosIncorrectosElShapeNoSeGenero)
            Return result
        End If

        If Not miCartera.CarteraEstaLlena(New ArrayList) Then
            result.Errores.Add(My.Resources.Idioma.carteraVaciaElShapeNoSeGenero)
            Return result
        End If

        ' Tuple Item2 to Item5 become Item1 to Item4 here. Later they are written to Periodo,
        ' Amplif, Int_ROCA and Per_Bruta in that order.
        If Not IsNothing(EscribeResEscDet) Then
            DatosExpBrutaNeta = New Dictionary(Of Integer, Tuple(Of Double, Double, Double, Double))
            For Each tupla In EscribeResEscDet
                DatosExpBrutaNeta.Add(tupla.Item1, Tuple.Create(tupla.Item2, tupla.Item3, tupla.Item4, tupla.Item5))
            Next
        End If


        Dim dataTBIncisos As New DataTable
        Dim dataTBDatosGeneralesIndependientes As New DataTable
        Dim dataTBIncisosColectivas As New DataTable
        Dim dataTBDatosGeneralesColectivas As New DataTable

        Dim ColumnasIncisos As DataColumnCollection
        Dim ColumnasIncisosColectivas As DataColumnCollection
        Dim ColumnasDatosGeneralesIncisosColectivos As DataColumnCollection
        Dim ColumnasCumulos As DataColumnCollection


        ' An empty original table name means the portfolio has no independent part. In that case
        ' `ColumnasIncisos` stays Nothing and every later column check treats the independent side
        ' as absent.
        If miCartera.TablaOriginalIndependientes <> "" Then

            If Not IsNothing(nombreTablaIncisos) Then
                nombreTablaUsada = nombreTablaIncisos
            Else
                nombreTablaUsada = "TB_Incisos"
            End If


            ' The automatic version always reads "TB_Incisos" and ignores any custom table name
            ' passed in.
            If EsVersionAutomatica = True Then
                dataTBIncisos = datasets.Where(Function(f) f.Item1 = 1).FirstOrDefault.Item2.Tables("TB_Incisos")
            Else
                dataTBIncisos = datasets.Where(Function(f) f.Item1 = 1).FirstOrDefault.Item2.Tables(nombreTablaUsada)
            End If

            ColumnasIncisos = dataTBIncisos.Columns

        Else
            ColumnasIncisos = Nothing
        End If


        ' The collective incisos and general-data tables both come from the DataSet with key 2.
        If miCartera.TablaOriginalColectivas <> "" Then

            dataTBIncisosColectivas = datasets.Where(Function(f) f.Item1 = 2).FirstOrDefault.Item2.Tables("TB_Incisos")
            ColumnasIncisosColectivas = dataTBIncisosColectivas.Columns

            dataTBDatosGeneralesColectivas = datasets.Where(Function(f) f.Item1 = 2).FirstOrDefault.Item2.Tables("TB_DatosGenerales")
            ColumnasDatosGeneralesIncisosColectivos = dataTBDatosGeneralesColectivas.Columns

        Else
            ColumnasIncisosColectivas = Nothing
            ColumnasDatosGeneralesIncisosColectivos = Nothing
        End If

        If miCartera.TablaOriginalCumulos <> "" Then
            ColumnasCumulos = dataTBIncisos.Columns
        Else
            ColumnasCumulos = Nothing
        End If

        'creamos listas que luego pasaremos a array
        Dim camposShape As New ArrayList
        ' The standard field names are taken from the keys of `FabricaDeCampos.CamposDBF` and
        ' filtered through `camposNuestros` before being added to the shape's field list.
        Dim camposDBFOriginal As New ArrayList(FabricaDeCampos.CamposDBF.Keys)
        Dim camposDBFNuevos As New ArrayList


        camposDBFNuevos = camposNuestros(camposDBFOriginal)

        camposShape.AddRange(camposDBFNuevos)

        ' These columns are always requested, so they are appended to the caller's list if
        ' missing. Each call can therefore grow the list that was passed in.
        If Not nombresCamposExtra.Contains("NUM_POLIZA") Then
            nombresCamposExtra.Add("NUM_POLIZA")
        End If
        If Not nombresCamposExtra.Contains("CODIGO_LOCALIZACION") Then
            nombresCamposExtra.Add("CODIGO_LOCALIZACION")
        End If
        If Not nombresCamposExtra.Contains("USO_INMUEBLE") Then
            nombresCamposExtra.Add("USO_INMUEBLE")
        End If

        If Not nombresCamposExtra.Contains("NUM_PISOS") Then
            nombresCamposExtra.Add("NUM_PISOS")
        End If

        ' For a single-scenario evaluation the exposure columns are also requested as extra
        ' fields, and separate ExpTot and ExpRet double fields are added after the extra-field
        ' loop.
        If RealizandoEvalUnEsc = True Then

            If Not nombresCamposExtra.Contains("ExpTot") Then
                nombresCamposExtra.Add("ExpTot")
            End If
            If Not nombresCamposExtra.Contains("ExpRet") Then
                nombresCamposExtra.Add("ExpRet")
            End If

        End If

        ' Maps each extra shape field name to the source column it is read from. Records are
        ' filled through this map, and any shape field not in `FabricaDeCampos.CamposDBF` is
        ' looked up here.
        Dim ht_NOS As New Hashtable

        'aquí añadimos los campos extra que se han solicitado
        For Each Valor As String In nombresCamposExtra

            Dim ExisteEnDTColumns As Boolean = False
            Dim ExisteEnColumnsIncisosColectivas As Boolean = False
            Dim ExisteEnColumnsDatosGeneralesIncisosColectivos As Boolean = False


            'esto en independientes
            If ColumnasIncisos Is Nothing Then
                ExisteEnDTColumns = False
            Else
                ExisteEnDTColumns = ColumnasIncisos.Contains(Valor)
            End If

            If ColumnasIncisosColectivas Is Nothing Then
                ExisteEnColumnsIncisosColectivas = False
                ExisteEnColumnsDatosGeneralesIncisosColectivos = ExisteEnColumnsIncisosColectivas
            Else
                ExisteEnColumnsIncisosColectivas = ColumnasIncisosColectivas.Contains(Valor)
                ExisteEnColumnsDatosGeneralesIncisosColectivos = ExisteEnColumnsIncisosColectivas
            End If


            If ExisteEnDTColumns = True Or ExisteEnColumnsIncisosColectivas = True Then


                Dim tipoColumna As Type = Nothing

                ' When both tables exist, the independent column's type wins. The collective type
                ' is used only when the column is missing from the independent table.
                If Not ColumnasIncisos Is Nothing And Not ColumnasIncisosColectivas Is Nothing Then
                    If ExisteEnDTColumns = True Then
                        tipoColumna = ColumnasIncisos.Item(Valor).DataType
                    Else
                        tipoColumna = ColumnasIncisosColectivas.Item(Valor).DataType
                    End If
                ElseIf Not ColumnasIncisos Is Nothing And ColumnasIncisosColectivas Is Nothing Then
                    tipoColumna = ColumnasIncisos.Item(Valor).DataType
                ElseIf ColumnasIncisos Is Nothing And Not ColumnasIncisosColectivas Is Nothing Then
                    tipoColumna = ColumnasIncisosColectivas.Item(Valor).DataType
                End If

                Dim EncuentraCampo As Boolean = False
                Dim nombre_aux As String = Valor
                Dim iguales As Integer = 0

                Dim NuevoCampo As DBFFieldDescriptor = Nothing

                ' If a field built from the name is already a key in `ht_NOS`, a new name is
                ' formed from the first eight characters of the column name plus a counter. The
                ' loop repeats until `ht_NOS` no longer holds the name.
                While EncuentraCampo = False
                    NuevoCampo = GetCampo(nombre_aux, tipoColumna)
                    If ht_NOS.Contains(NuevoCampo.Nombre) Then
                        nombre_aux = Valor.Substring(0, 8) & iguales.ToString("N2")
                        iguales += 1
                    Else
                        EncuentraCampo = True
                    End If
                End While

                ' The final field name comes from `NombreCampoRaro`, and the descriptor is rebuilt
                ' with it. That name, not the column name, is the key in `ht_NOS`.
                Dim Nombre_Genera_Nombre_Raro As String = NombreCampoRaro(NuevoCampo.Nombre)
                NuevoCampo = GetCampo(Nombre_Genera_Nombre_Raro, tipoColumna)

                camposShape.Add(NuevoCampo)
                ht_NOS.Add(Nombre_Genera_Nombre_Raro, Valor)


            End If

        Next

        If RealizandoEvalUnEsc = True Then


            ' These fields map to themselves in `ht_NOS`, so the extra-column path later reads
            ' ExpTot and ExpRet straight from the source row.
            Dim c_ExpTot As DBFFieldDescriptor = GetCampo("ExpTot", Type.GetType("System.Double"))
            camposShape.Add(c_ExpTot)
            ht_NOS.Add("ExpTot", "ExpTot")

            Dim c_ExpRet As DBFFieldDescriptor = GetCampo("ExpRet", Type.GetType("System.Double"))
            camposShape.Add(c_ExpRet)
            ht_NOS.Add("ExpRet", "ExpRet")


        End If

        ' The four scenario fields are strings. Their values are written as the text of the
        ' doubles, or "0.00" when the building has no entry.
        If Not EscribeResEscDet Is Nothing AndAlso EscribeResEscDet.Count > 0 Then

            'Periodo  Amplif  Int_ROCA  Per_Bruta
            Dim c_Periodo As DBFFieldDescriptor = GetCampo("Periodo", Type.GetType("System.String"))
            camposShape.Add(c_Periodo)
            ht_NOS.Add("Periodo", "Periodo")

            Dim c_Amplif As DBFFieldDescriptor = GetCampo("Amplif", Type.GetType("System.String"))
            camposShape.Add(c_Amplif)
            ht_NOS.Add("Amplif", "Amplif")

            Dim c_Int_ROCA As DBFFieldDescriptor = GetCampo("Int_ROCA", Type.GetType("System.String"))
            camposShape.Add(c_Int_ROCA)
            ht_NOS.Add("Int_ROCA", "Int_ROCA")

            Dim c_Per_Bruta As DBFFieldDescriptor = GetCampo("Per_Bruta", Type.GetType("System.String"))
            camposShape.Add(c_Per_Bruta)
            ht_NOS.Add("Per_Bruta", "Per_Bruta")


        End If


        ' Keeps the first descriptor for each field name and drops later ones with the same name.
        ' The field order of first appearance is preserved for the file.
        Dim camposShapeUnicos As New ArrayList

        Dim Existe As Boolean = False
        For Each dbfCampo As DBFFieldDescriptor In camposShape
            For Each dbfCampoUnico As DBFFieldDescriptor In camposShapeUnicos
                If dbfCampoUnico.Nombre = dbfCampo.Nombre Then
                    Existe = True
                    Exit For
                End If
            Next
            If Existe Then
                Existe = False
            Else
                camposShapeUnicos.Add(dbfCampo)
                Existe = False
            End If
        Next

        Dim miShape As New Shape

        'creamos el archivo con los campos extra añadidos
        miShape.OpenCreate(nombreBaseShape, 1, camposShapeUnicos)

        ' Progress is counted in buildings, not policies. `contadorDeRelojito` is raised once per
        ' building processed in the inner loop.
        Dim relojillo As New Relojito(miCartera.NumEdificios, My.Resources.Idioma.EscribiendoShape)
        Dim contadorDeRelojito As Integer = 0


        For ii As Integer = 1 To miCartera.NumPolizas

            ' Records where this policy's progress count starts, so the count can be set exactly
            ' after the policy, however many buildings were skipped or failed.
            Dim contadorInicialPoliza As Integer = contadorDeRelojito

            Dim prima_Total_Poliza As Double = 0
            Dim Retenido_Total As Double = 0
            Dim tasa_Retencion_capa As Double = 0

            ' Any exception for a policy is logged with its key, and the loop moves on to the next
            ' policy. Records already added for that policy stay in the file.
            Try


                'si la poliza es cumulo, la retención será la suma de las retenciones de los edificios de la poliza
                'si la poliza es de CAR, la retención será la capa en la que este.

                Select Case miCartera.Poliza(ii).Tipo

                    Case TiposPoliza.CARMixto, TiposPoliza.Cumulo

                        Dim EdificioInicial_ As Integer = miCartera.Poliza(ii).EdificioInicial
                        Dim EdificioFinal_ As Integer = miCartera.Poliza(ii).EdificioFinal

                        'calculamos el total de la prima
                        For jj = EdificioInicial_ To EdificioFinal_
                            ' Despite its name, `prima_Total_Poliza` is the sum of the insurable
                            ' values of the policy's buildings. It is the denominator that spreads
                            ' policy-level amounts over buildings.
                            prima_Total_Poliza += miCartera.Edificio(jj).ValorAsegurable
                        Next

                        'si la póliza es de exceso de pérdida de cúmulos la prima retenida visible será la suma de las primas por capa
                        'previamente calculadas para GroundUp
                        If miCartera.Poliza(ii).Tipo = TiposPoliza.Cumulo Then
                            Dim NumCapas As Integer = miCartera.Poliza(ii).NumCapas
                            ' For a cumulus policy, retention is summed from layer 2 upward, each
                            ' layer being its width times its retention percentage. For example,
                            ' limits 100 then 300 with 40% retained give (300 - 100) * 0.40 = 80.
                            For jj = 2 To NumCapas
                                tasa_Retencion_capa = miCartera.Poliza(ii).Capas(jj).Limite - miCartera.Poliza(ii).Capas(jj - 1).Limite
                                Retenido_Total += tasa_Retencion_capa * DivideDouble(miCartera.Poliza(ii).Capas(jj).Retencion, 100)
                            Next
                        ElseIf miCartera.Poliza(ii).Tipo = TiposPoliza.CARMixto Then
                            Dim NumCapas As Integer = miCartera.Poliza(ii).NumCapas
                            ' For a mixed CAR policy the sum starts at layer 1, so layer 0's limit
                            ' serves as the lower bound of the first layer.
                            For jj = 1 To NumCapas
                                tasa_Retencion_capa = miCartera.Poliza(ii).Capas(jj).Limite - miCartera.Poliza(ii).Capas(jj - 1).Limite
                                Retenido_Total += tasa_Retencion_capa * DivideDouble(miCartera.Poliza(ii).Capas(jj).Retencion, 100)
                            Next
                        End If

                End Select


                ' The building range is inclusive, from `EdificioInicial` to `EdificioFinal` of
                ' the policy.
                For jj = miCartera.Poliza(ii).EdificioInicial To miCartera.Poliza(ii).EdificioFinal


                    Dim miEdificio As MiniEdificio = Nothing
                    DatosEdificioExp = Nothing


                    ' A failure on one building is logged with the policy key and the register
                    ' number when known, and the loop continues with the next building.
                    Try
                        ' For a cumulus policy, `Exit For` leaves the building loop at once, so
                        ' none of its buildings is written. The progress count is then set for the
                        ' whole policy after the loop.
                        If miCartera.Poliza(ii).EsCumulo Then
                            Exit For
                        End If


                        'asumimos que es inmueble
                        If miCartera.Edificio(jj).Ramo = Me.ModeloAsociado Then

                            'creamos un objeto de la clase minimiedificio
                            Dim reg As New DBFRecord(True, miShape.NumCampos)
                            Dim numero As Integer = 0

                            numero = jj

                            miEdificio = New MiniEdificio(miCartera.Edificio(jj), Me, jj)

                            Dim dr As DataRow()
                            Select Case miCartera.Poliza(ii).Tipo

                                Case TiposPoliza.CFacultativoTipoReaseguroFacultativoProporcional

                                    Dim whereRegistro = "NUM_REGISTRO = '" & miEdificio.NumRegistro.ToString() & "'"
                                    ' Single quotes in the line-of-business value are doubled so
                                    ' the `DataTable.Select` filter expression stays a valid
                                    ' string literal.
                                    Dim whereRamo = "RAMO = '" & Replace(miCartera.Edificio(jj).Ramo, "'", "''") & "'"
                                    Dim where = whereRegistro & " AND " & whereRamo

                                    dr = dataTBIncisos.Select(where)

                                Case Else

                                    Dim whereRegistro = "NUM_REGISTRO = '" & miEdificio.NumRegistro.ToString() & "'"
                                    Dim whereRamo = "RAMO = '" & Replace(miCartera.Edificio(jj).Ramo, "'", "''") & "'"
                                    Dim where = whereRegistro & " AND " & whereRamo

                                    dr = dataTBIncisosColectivas.Select(where)

                            End Select

                            Dim numReg = dr.Count

                            ' With no matching row the building gets a warning and no record. With
                            ' several matching rows it gets a warning, and the first row supplies
                            ' the extra columns.
                            If numReg <= 0 Then
                                result.Advertencias.Add(String.Format(My.Resources.Idioma.NoEncontroEdificioConNUM_REGISTRO_X_PolizaTipo_Y, miEdificio.NumRegistro.ToString, miCartera.Poliza(ii).Tipo.ToString))
                            ElseIf numReg = 1 Then
                                'GOOOOOD 
                            Else
                                result.Advertencias.Add(String.Format(My.Resources.Idioma.SeEncontraronVariosEdificiosConNUM_REGISTRO_X_PolizaTipo_Y_SeUsaraElPrimero, miEdificio.NumRegistro.ToString, miCartera.Poliza(ii).Tipo.ToString))
                            End If

                            If dr.Count > 0 Then

                                ' Shape fields are numbered from 1, and `reg.Valor(j)` uses the
                                ' same index, so each value lands in the field it was computed
                                ' for.
                                For j As Integer = 1 To miShape.NumCampos

                                    Dim campo As String = miShape.Field(j).Nombre.Trim

                                    ' Standard fields are computed from the portfolio and this
                                    ' evaluation's results. All other fields are extra columns
                                    ' copied from the matched source row through `ht_NOS`.
                                    If FabricaDeCampos.CamposDBF.ContainsKey(campo) Then


                                        If campo = "RETENIDA" Or campo = "VALRET" Then

                                            Dim retenidaCapaBruta As Double = 0
                                            Dim primaBrutaCapa As Double = 0
                                            Dim nCapa As Integer = 0
                                            Dim capaReduccion As Double = 0
                                            Dim capaAumento As Double = 0


                                            Select Case miCartera.Poliza(ii).Tipo


                                                ' A facultative proportional building retains its
                                                ' limit for the chosen first-risk type multiplied by
                                                ' its retention factor.
                                                Case TiposPoliza.CFacultativoTipoReaseguroFacultativoProporcional

                                                    reg.Valor(j) = miCartera.Edificio(jj).ValorLimite(miCartera.Edificio(jj).ValorTipoPrimerRiesgo) * miCartera.Edificio(jj).ValorFactorRetencion

                                                Case TiposPoliza.CARMixto, TiposPoliza.Cumulo

                                                    ' Policy retention is spread in proportion to
                                                    ' insurable value. With retention 80, a building
                                                    ' worth 50 and a policy total of 200, the result is
                                                    ' 80 * 50 / 200 = 20.
                                                    reg.Valor(j) = DivideDouble(miCartera.Edificio(jj).ValorAsegurable * Retenido_Total, prima_Total_Poliza)


                                            End Select


                                        ElseIf campo = "ASEGURADA" Or campo = "VALASEG" Then

                                            Dim asegBruta As Double = 0

                                            Select Case miCartera.Poliza(ii).Tipo


                                                Case TiposPoliza.CFacultativoTipoReaseguroFacultativoProporcional

                                                    reg.Valor(j) = miCartera.Edificio(jj).ValorLimite(miCartera.Edificio(jj).ValorTipoPrimerRiesgo)

                                                Case TiposPoliza.CARMixto, TiposPoliza.Cumulo

                                                    ' The insured amount is the top layer's limit,
                                                    ' spread the same way. With a limit of 300, a
                                                    ' building worth 50 and a total of 200, the result
                                                    ' is 75.
                                                    asegBruta = miCartera.Poliza(ii).UltimaCapa.Limite

                                                    reg.Valor(j) = DivideDouble(miCartera.Edificio(jj).ValorAsegurable * asegBruta, prima_Total_Poliza)

                                            End Select


                                        ElseIf campo = "ASEGURABLE" Then
                                            'Valor asegurable del edificio en la cartera de origen.
                                            reg.Valor(j) = miCartera.Edificio(jj).ValorAsegurable


                                        Else

                                            Dim valorCampoTMP As String = Nothing

                                            Select Case miShape.Field(j).Nombre

                                                ' These identifier fields are converted to text and
                                                ' trimmed before they are written.
                                                Case "TIPO_CARTE"

                                                    valorCampoTMP = Convert.ToString(ValorParaDBF(miShape.Field(j).Nombre, miEdificio))

                                                    reg.Valor(j) = valorCampoTMP.Trim

                                                    Exit Select

                                                Case "NUMREG"
                                                    valorCampoTMP = Convert.ToString(ValorParaDBF(miShape.Field(j).Nombre, miEdificio))

                                                    reg.Valor(j) = valorCampoTMP.Trim

                                                    Exit Select

                                                Case "ZAGR"
                                                    valorCampoTMP = Convert.ToString(ValorParaDBF(miShape.Field(j).Nombre, miEdificio))

                                                    reg.Valor(j) = valorCampoTMP.Trim

                                                    Exit Select

                                                Case "NUM_POLIZA"
                                                    valorCampoTMP = Convert.ToString(ValorParaDBF(miShape.Field(j).Nombre, miEdificio))

                                                    reg.Valor(j) = valorCampoTMP.Trim

                                                    Exit Select

                                                Case "CODIGO_LOCALIZACION"
                                                    valorCampoTMP = Convert.ToString(ValorParaDBF(miShape.Field(j).Nombre, miEdificio))

                                                    reg.Valor(j) = valorCampoTMP.Trim

                                                    Exit Select

                                                Case "PR_T", "PR_R", "GroundUp"

                                                    Dim valorCampoTMP_Raro As Object = ValorParaDBF(miShape.Field(j).Nombre, miEdificio)
                                                    Dim valorCampoDouble As Double = Convert.ToDouble(valorCampoTMP_Raro)
                                                    reg.Valor(j) = valorCampoTMP_Raro

                                                    Exit Select

                                                Case Else

                                                    reg.Valor(j) = ValorParaDBF(miShape.Field(j).Nombre, miEdificio)

                                            End Select

                                            valorCampoTMP = Nothing

                                        End If

                                    Else

                                        ' `campo` is the trimmed name from the open shape, and it
                                        ' must match the `ht_NOS` key stored when the field was
                                        ' built. A name with no entry there leads to an exception
                                        ' that is logged for this building.
                                        Dim nombreCampoNOS = ht_NOS.Item(campo).ToString
                                        'miramos de que dataTable se saca el puto valor
                                        Dim valor As String = Nothing

                                        Select Case miCartera.Poliza(ii).Tipo

                                            Case TiposPoliza.CFacultativoTipoReaseguroFacultativoProporcional

                                                If ColumnasIncisos.Contains(nombreCampoNOS) Then


                                                    If nombreCampoNOS = "TIPO_CARTE" OrElse nombreCampoNOS = "NUMREG" OrElse nombreCampoNOS = "ZAGR" OrElse nombreCampoNOS = "NUM_POLIZA" _
                                                        OrElse nombreCampoNOS = "CODIGO_LOCALIZACION" Then 'hay que convertir a string para que no pierda los ceros de delante


                                                        valor = Convert.ToString(dr(0).Item(nombreCampoNOS))

                                                        reg.Valor(j) = valor.Trim

                                                    Else

                                                        reg.Valor(j) = dr(0).Item(nombreCampoNOS)


                                                    End If

                                                Else

                                                    ' When the source table lacks the column, the field
                                                    ' is written as an empty string instead of failing
                                                    ' the building.
                                                    reg.Valor(j) = ""

                                                End If

                                            Case Else

                                                If ColumnasIncisosColectivas.Contains(nombreCampoNOS) Then


                                                    If nombreCampoNOS = "TIPO_CARTE" OrElse nombreCampoNOS = "NUMREG" OrElse nombreCampoNOS = "ZAGR" OrElse nombreCampoNOS = "NUM_POLIZA" _
                                                        OrElse nombreCampoNOS = "CODIGO_LOCALIZACION" Then 'hay que convertir a string para que no pierda los ceros de delante


                                                        valor = Convert.ToString(dr(0).Item(nombreCampoNOS))

                                                        reg.Valor(j) = valor.Trim

                                                    Else

                                                        reg.Valor(j) = dr(0).Item(nombreCampoNOS)


                                                    End If



                                                Else

                                                    reg.Valor(j) = ""

                                                End If


                                        End Select

                                        'si nos piden Exp_ROCA, exposición bruta y neta
                                        'en la versión automática, no nos las piden aqui, y por tanto, no se calculan.
                                        If Not EscribeResEscDet Is Nothing Then

                                            If EscribeResEscDet.Count > 0 Then

                                                ' A building with no entry in the scenario
                                                ' dictionary throws `KeyNotFoundException`. It is
                                                ' swallowed here, leaving the cache Nothing so the
                                                ' four fields fall back to "0.00". The lookup runs
                                                ' at most once per building and is reused for the
                                                ' other scenario fields.
                                                Try
                                                    If campo = "Periodo" OrElse campo = "Amplif" OrElse campo = "Int_ROCA" OrElse campo = "Per_Bruta" Then
                                                        If DatosEdificioExp Is Nothing Then
                                                            DatosEdificioExp = DatosExpBrutaNeta.Item(miEdificio.NumRegistro)
                                                        End If
                                                    End If
                                                Catch ex As Exception

                                                End Try


                                                ' When no scenario tuple was found, only the four
                                                ' scenario fields are overwritten. Other extra
                                                ' fields keep their source value, with DBNull turned
                                                ' into an empty string.
                                                If DatosEdificioExp Is Nothing Then
                                                    If campo = "Periodo" OrElse campo = "Amplif" OrElse campo = "Int_ROCA" OrElse campo = "Per_Bruta" Then
                                                        reg.Valor(j) = "0.00"
                                                    End If


                                                    valor = Nothing
                                                    'si hay algún campo vacio lo ponemos aquí
                                                    If IsDBNull(reg.Valor(j)) Then reg.Valor(j) = ""
                                                Else


                                                    If campo = "Periodo" Then
                                                        ' The doubles are written with `ToString`, so their
                                                        ' text follows the current culture's number format.
                                                        reg.Valor(j) = DatosEdificioExp.Item1.ToString
                                                    ElseIf campo = "Amplif" Then
                                                        reg.Valor(j) = DatosEdificioExp.Item2.ToString
                                                    ElseIf campo = "Int_ROCA" Then
                                                        reg.Valor(j) = DatosEdificioExp.Item3.ToString
                                                    ElseIf campo = "Per_Bruta" Then
                                                        reg.Valor(j) = DatosEdificioExp.Item4.ToString
                                                    End If

                                                End If


                                            End If


                                        End If


                                        valor = Nothing

                                    End If

                                    'si hay algún campo vacio lo ponemos aquí
                                    If IsDBNull(reg.Valor(j)) Then reg.Valor(j) = ""


                                Next

                                'añadimos el punto 

                                'creamos el shapeRecord
                                Dim sr As New ShapeRecord(1)
                                ' Each record holds a single point at the building's coordinates,
                                ' matching the shape type 1 used when the file was created.
                                sr.AddPoint(miCartera.Edificio(jj).Coordenadas, 0)


                                'por último, grabamos
                                miShape.AddRecord(reg, sr)

                            End If

                        End If

                        ' The count rises even for buildings of another line of business or
                        ' without a source row, keeping progress tied to the building index.
                        contadorDeRelojito += 1
                        If relojillo.Dice Then
                            RaiseEvent AvanceCalculo(relojillo.Mensaje(contadorDeRelojito), relojillo.AvancePorcentaje(contadorDeRelojito))
                        End If

                    Catch ex As Exception

                        miCartera.Errores.Add(String.Format("generaShapePrimas - Póliza [{0}] NUM_REGISTRO [{1}] Error - {2}", miCartera.Poliza(ii).Clave, If(miEdificio IsNot Nothing, CObj(miEdificio.NumRegistro), CObj("")), ex.Message))

                    End Try

                Next

            Catch ex As Exception

                miCartera.Errores.Add(String.Format("generaShapePrimas - Póliza [{0}] Error - {1}", miCartera.Poliza(ii).Clave, ex.Message))

            End Try

            ' Resetting from the policy's starting count covers the early exit for cumulus
            ' policies and any buildings skipped by exceptions, so the next policy starts at the
            ' right progress value.
            contadorDeRelojito = contadorInicialPoliza + miCartera.Poliza(ii).Numedificios
            If relojillo.Dice Then
                RaiseEvent AvanceCalculo(relojillo.Mensaje(contadorDeRelojito), relojillo.AvancePorcentaje(contadorDeRelojito))
            End If


        Next

        ' The 100% event is raised before the file is closed. The close here is the only place the
        ' shapefile is released, since every per-policy error is caught inside the loop.
        RaiseEvent AvanceCalculo(My.Resources.Idioma.ShapeTerminado, 100)

        miShape.Close()

        Return result

    End Function

End Class
