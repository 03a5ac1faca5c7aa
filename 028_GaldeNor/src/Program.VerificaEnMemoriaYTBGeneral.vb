' Validates a collective portfolio policy by policy, in memory, and writes its findings as rows of
' the shared TBResultados table. The two entry points differ mainly in where the data comes from:
' one receives a filled DataSet, and the other builds one from CSV files with cargaCSVCol. Outside
' reinsurance mode, both first run VerificaCarteraCampoXCampoTBGeneral, which deletes every
' general-data row with an error, so only the surviving policies reach the per-policy loop. That
' loop loads each policy's layers and portfolio rows, totals the insurable values and passes them
' to the layer and field checks. Results travel through shared state: ExisteAlMenosUnError is
' raised whenever a check shrinks a table, RegistrosTodosConErrores tracks whether any records
' passed, PorcAvanceVerificacion drives progress, and BanderaPararProceso is polled to stop early.
Imports System.IO
Imports DocumentFormat.OpenXml.Packaging

Imports NetTopologySuite.IO
Imports System.Data.OleDb

Imports GaldeNor.Error_RepetidosM
Imports GaldeNor.GaldeNor
Imports System.Text.Json
Imports System.Text.Encoding
Imports GaldeNor.Funciones_Generales_BD
Imports GaldeNor.DocIReportes

Partial Module Program

#Region "Verificación In-Memory"

    ''' <summary>
    ''' Runs the per-policy checks over a DataSet that already holds TB_DatosGeneralesCartera plus
    ''' the layer and portfolio data that the CargaTB helpers query by policy number.
    ''' TBIndepRegTodosconErrores matters only when no general rows remain; in that case records
    ''' start out marked as all erroneous.
    ''' </summary>
    Private Sub VerificaCarteraCampoXCampoColectivaDataSet(ds As DataSet, TBIndepRegTodosconErrores As Boolean)

        Dim TodosConErrores As Boolean = True
        Dim TBGeneral As DataTable
        Dim TBCapas As DataTable
        Dim TBCartera As DataTable
        Dim CapasConErrores As Boolean
        Dim MitadTabla As Integer
        Dim ActualNumReg As Integer


        ActualNumReg = 0
        If Not IsDBNull(TBResultados) Then ActualNumReg = TBResultados.Rows.Count

        '**********No usar el metodo getschematable hace lento el proceso
        TBGeneral = ds.Tables("TB_DatosGeneralesCartera")

        ' The row count is captured before the check, so a drop afterwards, caused by deleted
        ' erroneous rows, can be turned into ExisteAlMenosUnError.
        Dim NRowsGen = TBGeneral.Rows.Count
        If VersionReaseguro = False Then
            VerificaCarteraCampoXCampoTBGeneral(TBGeneral)
            If NRowsGen <> TBGeneral.Rows.Count Then ExisteAlMenosUnError = True
        End If


        ' With an empty general table and the flag set, records start as all erroneous; any policy
        ' that later passes the portfolio checks clears this again at the end of the method.
        If TBGeneral.Rows.Count = 0 And TBIndepRegTodosconErrores = True Then
            RegistrosTodosConErrores = True
        Else
            RegistrosTodosConErrores = False
        End If

        MitadTabla = TBGeneral.Rows.Count / 10

        For Each row As DataRow In TBGeneral.Rows

            ' Slot 1 holds the total and slot 2 the rows handled. When slots 2 and 3 arrive as 0
            ' and 1, the first row only switches slot 3 to 2 without counting, so from that state
            ' five rows leave slot 2 at 4; from any other state they add 5 to it.
            PorcAvanceVerificacion(1) = TBGeneral.Rows.Count
            If PorcAvanceVerificacion(2) = 0 And PorcAvanceVerificacion(3) = 1 Then
                PorcAvanceVerificacion(3) = 2
            Else
                PorcAvanceVerificacion(2) = PorcAvanceVerificacion(2) + 1
                PorcAvanceVerificacion(3) = 2
            End If

            ' Both lookups use this row's policy number and the Schema.xsd in the System folder
            ' below _analysis.SystemPath.
            TBCapas = CargaTBCapasconDSetQueryCSV(ds, Path.Combine(_analysis.SystemPath, "System", "Schema.xsd"), row(My.Resources.Multilenguaje.NUMEROPOLIZA))
            TBCartera = CargaTBCarteraconDSetQueryCSV(ds, Path.Combine(_analysis.SystemPath, "System", "Schema.xsd"), row(My.Resources.Multilenguaje.NUMEROPOLIZA))


            Dim NRowCapas = TBCapas.Rows.Count
            Dim NRowsCartera = TBCartera.Rows.Count


            'para que identifique las columnas del esquema de la tabla
            Dim dcx = TBCartera.Columns(38)
            ' Columns(38) throws if the portfolio table has fewer than 39 columns. The rename
            ' restores the Ñ so that lookups by name on that column match the schema spelling.
            If dcx.ColumnName = "TAMANO_CRISTAL" Then
                dcx.ColumnName = "TAMAÑO_CRISTAL"
            End If

            Dim SumCobert As Double = 0
            Dim Inmu As Double = 0
            Dim Cont As Double = 0
            Dim Col As Double = 0
            Dim Conv As Double = 0
            Dim RowR As DataRow

            ' A policy with no portfolio rows gets a type-4 result keyed by bit 35, and a policy
            ' with no layer rows gets one keyed by bit 36 below. When both are empty, both rows
            ' are added, and processing of the policy continues either way.
            If TBCartera.Rows.Count = 0 Then
                RowR = TBResultados.NewRow
                RowR(My.Resources.Multilenguaje.NombreTabla) = "TB_DatosGeneralesCartera"
                RowR(My.Resources.Multilenguaje.NUMEROPOLIZA) = row(My.Resources.Multilenguaje.NUMEROPOLIZA)
                RowR(My.Resources.Multilenguaje.NumeroRegistro) = ""
                RowR(My.Resources.Multilenguaje.TipoError) = 4
                RowR(My.Resources.Multilenguaje.ClaveError) = 2 ^ 35 '34359738368
                RowR(My.Resources.Multilenguaje.DescripcionError) = "1 " & My.Resources.Multilenguaje.Error1
                TBResultados.Rows.Add(RowR)
            End If

            If TBCapas.Rows.Count = 0 Then
                RowR = TBResultados.NewRow
                RowR(My.Resources.Multilenguaje.NombreTabla) = "TB_DatosGeneralesCartera"
                RowR(My.Resources.Multilenguaje.NUMEROPOLIZA) = row(My.Resources.Multilenguaje.NUMEROPOLIZA)
                RowR(My.Resources.Multilenguaje.NumeroRegistro) = ""
                RowR(My.Resources.Multilenguaje.TipoError) = 4
                RowR(My.Resources.Multilenguaje.ClaveError) = 2 ^ 36
                RowR(My.Resources.Multilenguaje.DescripcionError) = "1 " & My.Resources.Multilenguaje.Error1
                TBResultados.Rows.Add(RowR)
            End If
            ' Adds up the four insurable values of every portfolio row, reading DBNull as zero.
            ' Example: the rows (1000, 500, null, 0) and (200, null, null, 300) give 2000.
            For Each rowc As DataRow In TBCartera.Rows
                If IsDBNull(rowc(My.Resources.Multilenguaje.INM_VALOR_ASEGURABLE)) Then
                    Inmu = 0
                Else
                    Inmu = rowc(My.Resources.Multilenguaje.INM_VALOR_ASEGURABLE)
                End If

                If IsDBNull(rowc(My.Resources.Multilenguaje.CONT_VALOR_ASEGURABLE)) Then
                    Cont = 0
                Else
                    Cont = rowc(My.Resources.Multilenguaje.CONT_VALOR_ASEGURABLE)
                End If

                If IsDBNull(rowc(My.Resources.Multilenguaje.CONSEC_VALOR_ASEGURABLE)) Then
                    Col = 0
                Else
                    Col = rowc(My.Resources.Multilenguaje.CONSEC_VALOR_ASEGURABLE)
                End If

                If IsDBNull(rowc(My.Resources.Multilenguaje.CONVENIO_VALOR_ASEGURABLE)) Then
                    Conv = 0
                Else
                    Conv = rowc(My.Resources.Multilenguaje.CONVENIO_VALOR_ASEGURABLE)
                End If

                SumCobert = SumCobert + Inmu + Cont + Col + Conv

            Next

            ' Format yields a string that is converted back to Double, which rounds the total to
            ' two decimals: 1234.567 becomes 1234.57.
            SumCobert = Format(SumCobert, "#0.00")
            If VersionReaseguro = False Then
                CapasConErrores = VerificaCarteraCampoXCampoCapas(TBCapas, row.Item(My.Resources.Multilenguaje.TIPOPOLIZA), SumCobert)
                If Not CapasConErrores Then
                    ' This row count is taken before the field check runs.
                    RegistrosTBCartera = RegistrosTBCartera + TBCartera.Rows.Count
                    ' Passes the module-level counters ContadorPolizaTotal, InmSErrores,
                    ' InmConErrores and InmConAdvertencias; the file-based variant passes local
                    ' counters instead.
                    VerificaCarteraCampoXCampo(TBCartera, "Colectiva", row(My.Resources.Multilenguaje.TIPOPOLIZA), ContadorPolizaTotal,
                                               InmSErrores, InmConErrores, InmConAdvertencias)

                    ' As with the general table, a smaller row count after the call marks that at
                    ' least one error was found.
                    If Not NRowsCartera = TBCartera.Rows.Count Then ExisteAlMenosUnError = True

                    ' The global is read after VerificaCarteraCampoXCampo has run, so whatever
                    ' that call leaves in it decides whether this policy counts as having clean
                    ' records.
                    If RegistrosTodosConErrores = False Then
                        TodosConErrores = False
                    End If

                Else
                    ' When the layers fail, the policy's portfolio is reloaded through the SQLite
                    ' query helper and its first row is deleted; AcceptChanges makes that deletion
                    ' final.
                    RegistrosTodosConErrores = True

                    TBCartera = CargaTBCarteraconDSetQuery2SQlite(ds, Path.Combine(_analysis.SystemPath, "System", "Schema.xsd"), row(My.Resources.Multilenguaje.NUMEROPOLIZA))

                    If TBCartera.Rows.Count <> 0 Then
                        TBCartera.Rows(0).Delete()
                        TBCartera.AcceptChanges()
                    End If

                End If
            End If


            ' Cancellation is polled both before and after the header load, so a stop request ends
            ' the loop at the next of these two points, after cancelarEvaluacion has run.
            If BanderaPararProceso Then
                cancelarEvaluacion()
                Exit For
            End If


            ' Header globals are filled only in automatic mode and only when the policy has both
            ' portfolio and layer rows, using the rounded coverage total.
            If VersionSistemaAutomatico Then
                If TBCartera.Rows.Count <> 0 And TBCapas.Rows.Count <> 0 Then
                    OIngresaDatos.CargaVarGlobCabecera(TBCartera, row, TBCapas, SumCobert)
                End If
            End If

            If BanderaPararProceso Then
                cancelarEvaluacion()
                Exit For
            End If

        Next 'row

        If Not TodosConErrores Then
            RegistrosTodosConErrores = False
        End If
    End Sub

    ''' <summary>
    ''' Follows the same per-policy flow as the DataSet variant, with three differences: it builds
    ''' the DataSet from the given CSV files, reads policy number and type through the literal
    ''' column names NumeroPoliza and TipoPoliza, and gives the field check four local counters.
    ''' </summary>
    Private Sub VerificaCarteraCampoXCampoColectiva(ByVal archivos() As String, TBIndepRegTodosconErrores As Boolean)

        Dim ContF As Integer = 0
        Dim ContC As Integer = 0
        Dim ContG As Integer = 0
        Dim ContFyG As Integer = 0
        Dim TodosConErrores As Boolean = True

        Dim TBGeneral As DataTable
        Dim TBCapas As DataTable
        Dim TBCartera As DataTable
        Dim CapasConErrores As Boolean
        Dim MitadTabla As Integer
        Dim ActualNumReg As Integer

        ActualNumReg = 0
        If Not IsDBNull(TBResultados) Then ActualNumReg = TBResultados.Rows.Count
        '**********No usar el metodo getschematable hace lento el proceso
        Dim ds = cargaCSVCol(archivos)
        TBGeneral = ds.Tables("TB_DatosGeneralesCartera")
        Dim NRowsGen = TBGeneral.Rows.Count
        If VersionReaseguro = False Then
            VerificaCarteraCampoXCampoTBGeneral(TBGeneral)
            If NRowsGen <> TBGeneral.Rows.Count Then ExisteAlMenosUnError = True
        End If

        If TBGeneral.Rows.Count = 0 And TBIndepRegTodosconErrores = True Then
            RegistrosTodosConErrores = True
        Else
            RegistrosTodosConErrores = False
        End If

        MitadTabla = TBGeneral.Rows.Count / 10


        For Each row As DataRow In TBGeneral.Rows

            PorcAvanceVerificacion(1) = TBGeneral.Rows.Count
            If PorcAvanceVerificacion(2) = 0 And PorcAvanceVerificacion(3) = 1 Then
                PorcAvanceVerificacion(3) = 2
            Else
                PorcAvanceVerificacion(2) = PorcAvanceVerificacion(2) + 1
                PorcAvanceVerificacion(3) = 2
            End If

            ' Lookups use the literal NumeroPoliza column, while the result rows below use the
            ' localized resource name, so both names have to resolve to a column of the loaded
            ' table.
            TBCapas = CargaTBCapasconDSetQueryCSV(ds, Path.Combine(_analysis.SystemPath, "System", "Schema.xsd"), row("NumeroPoliza"))
            TBCartera = CargaTBCarteraconDSetQueryCSV(ds, Path.Combine(_analysis.SystemPath, "System", "Schema.xsd"), row("NumeroPoliza"))


            Dim NRowCapas = TBCapas.Rows.Count
            Dim NRowsCartera = TBCartera.Rows.Count

            'para que identifique las columnas del esquema de la tabla
            Dim dcx = TBCartera.Columns(38)
            If dcx.ColumnName = "TAMANO_CRISTAL" Then
                dcx.ColumnName = "TAMAÑO_CRISTAL"
            End If

            Dim SumCobert As Double = 0
            Dim Inmu As Double = 0
            Dim Cont As Double = 0
            Dim Col As Double = 0
            Dim Conv As Double = 0
            Dim RowR As DataRow

            If TBCartera.Rows.Count = 0 Then
                RowR = TBResultados.NewRow
                RowR(My.Resources.Multilenguaje.NombreTabla) = "TB_DatosGeneralesCartera"
                RowR(My.Resources.Multilenguaje.NUMEROPOLIZA) = row(My.Resources.Multilenguaje.NUMEROPOLIZA)
                RowR(My.Resources.Multilenguaje.NumeroRegistro) = ""
                RowR(My.Resources.Multilenguaje.TipoError) = 4
                RowR(My.Resources.Multilenguaje.ClaveError) = 2 ^ 35 '34359738368
                RowR(My.Resources.Multilenguaje.DescripcionError) = "1 " & My.Resources.Multilenguaje.Error1
                TBResultados.Rows.Add(RowR)
            End If

            If TBCapas.Rows.Count = 0 Then
                RowR = TBResultados.NewRow
                RowR(My.Resources.Multilenguaje.NombreTabla) = "TB_DatosGeneralesCartera"
                RowR(My.Resources.Multilenguaje.NUMEROPOLIZA) = row(My.Resources.Multilenguaje.NUMEROPOLIZA)
                RowR(My.Resources.Multilenguaje.NumeroRegistro) = ""
                RowR(My.Resources.Multilenguaje.TipoError) = 4
                RowR(My.Resources.Multilenguaje.ClaveError) = 2 ^ 36
                RowR(My.Resources.Multilenguaje.DescripcionError) = "1 " & My.Resources.Multilenguaje.Error1
                TBResultados.Rows.Add(RowR)
            End If

            For Each rowc As DataRow In TBCartera.Rows
                If IsDBNull(rowc(My.Resources.Multilenguaje.INM_VALOR_ASEGURABLE)) Then
                    Inmu = 0
                Else
                    Inmu = rowc(My.Resources.Multilenguaje.INM_VALOR_ASEGURABLE)
                End If

                If IsDBNull(rowc(My.Resources.Multilenguaje.CONT_VALOR_ASEGURABLE)) Then
                    Cont = 0
                Else
                    Cont = rowc(My.Resources.Multilenguaje.CONT_VALOR_ASEGURABLE)

                End If

                If IsDBNull(rowc(My.Resources.Multilenguaje.CONSEC_VALOR_ASEGURABLE)) Then
                    Col = 0
                Else
                    Col = rowc(My.Resources.Multilenguaje.CONSEC_VALOR_ASEGURABLE)
                End If

                If IsDBNull(rowc(My.Resources.Multilenguaje.CONVENIO_VALOR_ASEGURABLE)) Then
                    Conv = 0
                Else
                    Conv = rowc(My.Resources.Multilenguaje.CONVENIO_VALOR_ASEGURABLE)
                End If


                SumCobert = SumCobert + Inmu + Cont + Col + Conv

            Next

            SumCobert = Format(SumCobert, "#0.00")
            If VersionReaseguro = False Then
                CapasConErrores = VerificaCarteraCampoXCampoCapas(TBCapas, row.Item("TipoPoliza"), SumCobert)
                If Not CapasConErrores Then
                    RegistrosTBCartera = RegistrosTBCartera + TBCartera.Rows.Count
                    ' ContF, ContC, ContG and ContFyG start at zero on each call of this method,
                    ' and this method does not copy them into any module-level state.
                    VerificaCarteraCampoXCampo(TBCartera, "Colectiva", row("TipoPoliza"), ContF, ContC, ContG, ContFyG) 'ahora se manda 4 contadores y ya no se manda la tabla de erores ni advertencias
                    If Not NRowsCartera = TBCartera.Rows.Count Then ExisteAlMenosUnError = True

                    If RegistrosTodosConErrores = False Then
                        TodosConErrores = False
                    End If

                Else
                    RegistrosTodosConErrores = True

                    ' Unlike the DataSet variant, the reload reads from the portfolio path in
                    ' RutaCartera(1); the first row is then dropped as before.
                    TBCartera = CargaTBCarteraconDSetQuery2(RutaCartera(1), Path.Combine(_analysis.SystemPath, "System", "Schema.xsd"), row(My.Resources.Multilenguaje.NUMEROPOLIZA))

                    If TBCartera.Rows.Count <> 0 Then
                        TBCartera.Rows(0).Delete()
                        TBCartera.AcceptChanges()
                    End If

                End If
            End If


            If BanderaPararProceso Then
                cancelarEvaluacion()
                Exit For
            End If


            If VersionSistemaAutomatico Then
                If TBCartera.Rows.Count <> 0 And TBCapas.Rows.Count <> 0 Then
                    OIngresaDatos.CargaVarGlobCabecera(TBCartera, row, TBCapas, SumCobert)
                End If
            Else

            End If

            If BanderaPararProceso Then
                cancelarEvaluacion()
                Exit For
            End If

        Next 'row

        If Not TodosConErrores Then
            RegistrosTodosConErrores = False
        End If
    End Sub

    ''' <summary>
    ''' Checks the first four columns of every general-data row and records one merged result row
    ''' per failing policy in TBResultados. It then deletes those rows from TBGeneral, so the
    ''' caller's before-and-after row count shows that errors occurred.
    ''' </summary>
    Private Sub VerificaCarteraCampoXCampoTBGeneral(ByRef TBGeneral As DataTable)

        Dim i As Short
        Dim ColsF(4) As Long
        Dim ColsC(4) As Long
        Dim renglon As Integer = 0
        Dim RowF As DataRow
        Dim RowC As DataRow
        Dim ErrorGravePrimeraVez As Boolean = False
        Dim AdvertenciaPrimeraVez As Boolean = False
        Dim ContCErrorLocal As Short = 0
        Dim ContCAdvertenciaLocal As Short = 0
        Dim PolizaActual As String
        ' Holds one flag per row, indexed like TBGeneral.Rows; for an empty table the array is
        ' empty and no rows are touched.
        Dim RengVError(TBGeneral.Rows.Count - 1) As Boolean
        RowF = Nothing
        RowC = Nothing
        For Each row As DataRow In TBGeneral.Rows
            ' Leaving here skips the deletion pass, so a cancelled run leaves TBGeneral unchanged.
            If BanderaPararProceso Then Exit Sub

            If IsDBNull(row(My.Resources.Multilenguaje.NUMEROPOLIZA)) Then
                PolizaActual = ""
            Else
                PolizaActual = row(My.Resources.Multilenguaje.NUMEROPOLIZA)
            End If
            ' A missing value adds a bit to ColsF(2) and an invalid value adds a bit to ColsF(4);
            ' these indexes become the TipoError written below.
            For i = 0 To 3
                Select Case i
                    Case 0

                        If IsDBNull(row(0)) Then
                            ColsF(2) += 2 ^ 10
                        Else
                            Dim Texto As String = Trim(row(0))
                            If Texto.Length > 50 Then
                                ColsF(4) += 2 ^ 30
                            Else
                                ' Only adjacent rows are compared, and only when the number is at
                                ' most 50 characters long: in a run of three equal policy numbers
                                ' the first two are flagged and the last is kept.
                                If (renglon + 1) <> TBGeneral.Rows.Count Then
                                    If row(i) = TBGeneral.Rows(renglon + 1).Item(My.Resources.Multilenguaje.NUMEROPOLIZA) Then
                                        ColsF(4) += 2 ^ 34
                                    End If
                                End If
                            End If
                        End If
                    Case 1
                        If IsDBNull(row(i)) Then
                            ColsF(2) += 2 ^ 11
                        Else

                            ' The policy type must lie between 1 and 2, inclusive.
                            If Not (row(i) >= 1 And row(i) <= 2) Then

                                ColsF(4) += 2 ^ 31
                            End If
                        End If

                    Case 2
                        If IsDBNull(row(2)) Then
                            ColsF(2) += 2 ^ 12
                        Else
                            ' Column 2 must not be later than the analysis cut-off date, and
                            ' column 3 must be strictly later than it, so a column 3 equal to the
                            ' cut-off is flagged.
                            If _analysis.CutOffDate < row(2) Then
                                ColsF(4) += 2 ^ 32
                            End If
                        End If

                    Case 3
                        If IsDBNull(row(3)) Then
                            ColsF(2) += 2 ^ 13
                        Else
                            If _analysis.CutOffDate >= row(3) Then
                                ColsF(4) += 2 ^ 33
                            End If

                        End If
                End Select

            Next 'i

            ' Merges findings into one row per policy: the first non-zero slot creates the row,
            ' and later slots append to TipoError and ClaveError as comma-separated parts. Set
            ' bits are counted from the binary form. Nulls in columns 1 and 2 give ColsF(2) =
            ' 6144, binary 1100000000000, which is 2 errors. If column 3 is also not past the
            ' cut-off, ColsF(4) = 8589934592 is appended, giving TipoError "2,4" and 3 errors.
            i = 2
            Do While i <= 4
                If 0 <> ColsF(i) Then
                    If ErrorGravePrimeraVez Then
                        RowF(My.Resources.Multilenguaje.TipoError) += "," & i
                        RowF(My.Resources.Multilenguaje.ClaveError) += "," & ColsF(i)
                        ContCErrorLocal += OCHerramientas.NumCaracteresRepeti2(OCHerramientas.ConversionBaseN(ColsF(i), 2), "1"c)
                    Else
                        RowF = TBResultados.NewRow
                        RowF(My.Resources.Multilenguaje.NombreTabla) = TBGeneral.TableName
                        RowF(My.Resources.Multilenguaje.NUMEROPOLIZA) = PolizaActual
                        RowF(My.Resources.Multilenguaje.TipoError) = i
                        RowF(My.Resources.Multilenguaje.ClaveError) = ColsF(i)
                        ContCErrorLocal += OCHerramientas.NumCaracteresRepeti2(OCHerramientas.ConversionBaseN(ColsF(i), 2), "1"c)
                        TBResultados.Rows.Add(RowF)
                        ErrorGravePrimeraVez = True
                    End If
                    ' The description is rewritten after each slot, so it ends with the total bit
                    ' count; the singular form is used only when that count is exactly one.
                    If ContCErrorLocal = 1 Then
                        RowF(My.Resources.Multilenguaje.DescripcionError) = (ContCErrorLocal) & " " & My.Resources.Multilenguaje.Error1
                    Else
                        RowF(My.Resources.Multilenguaje.DescripcionError) = (ContCErrorLocal) & " " & My.Resources.Multilenguaje.Errores
                    End If

                End If

                ' Warnings go through the same merge into TBAdvertencias, with their own
                ' first-time flag and counter.
                If 0 <> ColsC(i) Then


                    If AdvertenciaPrimeraVez Then
                        RowC(My.Resources.Multilenguaje.TipoError) += "," & i
                        RowC(My.Resources.Multilenguaje.ClaveError) += "," & ColsC(i)
                        ContCAdvertenciaLocal += OCHerramientas.NumCaracteresRepeti2(OCHerramientas.ConversionBaseN(ColsC(i), 2), "1"c)
                    Else
                        RowC = TBAdvertencias.NewRow
                        RowC(My.Resources.Multilenguaje.NombreTabla) = TBGeneral.TableName
                        RowC(My.Resources.Multilenguaje.NUMEROPOLIZA) = PolizaActual
                        RowC(My.Resources.Multilenguaje.TipoError) = i
                        RowC(My.Resources.Multilenguaje.ClaveError) = ColsC(i)
                        ContCAdvertenciaLocal += OCHerramientas.NumCaracteresRepeti2(OCHerramientas.ConversionBaseN(ColsC(i), 2), "1"c)
                        TBAdvertencias.Rows.Add(RowC)
                        AdvertenciaPrimeraVez = True
                    End If
                    If ContCAdvertenciaLocal = 1 Then
                        RowC(My.Resources.Multilenguaje.DescripcionError) = (ContCAdvertenciaLocal) & " Advertencia"
                    Else
                        RowC(My.Resources.Multilenguaje.DescripcionError) = (ContCAdvertenciaLocal) & " Advertencias"
                    End If

                End If
                ' Clearing the slots here resets the bit sums before the next row.
                ColsF(i) = 0
                ColsC(i) = 0
                i += 1
            Loop

            ' Resetting the per-row state makes the next policy start a new result row.
            If ErrorGravePrimeraVez Then RengVError(renglon) = True
            ContCErrorLocal = 0
            ContCAdvertenciaLocal = 0
            ErrorGravePrimeraVez = False
            AdvertenciaPrimeraVez = False
            renglon = renglon + 1
        Next 'row

        Dim j As Integer
        ' Deletion walks from the last index to the first, so rows that are removed immediately,
        ' as newly added rows are, do not shift the indexes still to be visited. AcceptChanges
        ' then drops the rows that were only marked as deleted.
        j = UBound(RengVError)
        For renglon = 0 To UBound(RengVError)
            If RengVError(j) Then
                TBGeneral.Rows(j).Delete()
            End If
            j = j - 1
        Next

        TBGeneral.AcceptChanges()

    End Sub
#End Region

End Module
