' Validates collective-policy portfolios one policy at a time, reading from one of three sources:
' an XML file checked against Schema.xsd, an Access database queried with SQL, or a SQLite
' database filled into a shared DataSet. Each routine loads the general header table and lets
' VerificaCarteraCampoXCampoTBGeneral check it; a drop in its row count counts as an error. For
' each remaining policy it then loads the layer rows (TB_Capas) and portfolio rows (RRC1), records
' missing data in TBResultados, and totals the insurable values. The layer and field-by-field
' checks run on that total. Module-level flags (ExisteAlMenosUnError, RegistrosTodosConErrores)
' and the PorcAvanceVerificacion progress array carry results out, and BanderaPararProceso is
' polled so a stop request ends the loop early.
Imports System.IO
Imports System.Security.Cryptography
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Text.Json
Imports System.Data.OleDb
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Data.Sqlite
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Serilog
Imports NetTopologySuite.IO


Partial Module Program




    ''' <summary>
    ''' XML-backed variant: the header, layer and portfolio tables all come from the file at
    ''' RutaCartera(1), read through the schema in the System folder. TBIndepRegTodosconErrores only
    ''' matters when no header rows are left after checking.
    ''' </summary>
    Private Sub VerificaCarteraCampoXCampoColectiva(ByVal TBIndepRegTodosconErrores As Boolean)

        Dim TipoError As Integer = 0 'Almacena el valor del Tipo de error. 1 Advertencia, 2 Fatal, 4 Sin error.
        Dim ClaveError As Integer = 0
        Dim Numerr As Integer = 0 'Sirve para contar el número de errores que tiene un registro.
        ' TipoError, ClaveError, Numerr and ContadorPoliza are declared once before the loop and
        ' are not reset per policy, so whatever VerificaCarteraCampoXCampo leaves in them carries
        ' over to the next policy.
        Dim ContadorPoliza As Integer = 0 'Ayuda a saber cuantos crédiots llevo de cada póliza.
        ' Stays True until some policy reaches the field-by-field portfolio check while
        ' RegistrosTodosConErrores is False; after the loop that forces RegistrosTodosConErrores
        ' back to False.
        Dim ExisteSoloAdvertencia As Boolean = True


        Dim TBCapas As DataTable
        Dim TBCartera As DataTable
        Dim TBRegnew As DataTable
        Dim NewRow As DataRow
        'Se van a usar los procedimientos diferentes de validación de la cabecera ParaTB_DatosGeneraleCartera solamente





        Dim ColTipoMoneda As DataColumn
        Dim ValorInm As Double = 0.0
        Dim ValorCont As Double = 0.0
        Dim ValorCons As Double = 0.0
        Dim ValorConv As Double = 0.0
        Dim SumaValorAseg As Double = 0.0
        Dim NumRregCartera As Integer
        Dim NumRegCapas As Integer
        Dim Tamanio As Integer = 0

        If Not IsDBNull(TBResultados) Then
            Tamanio = TBResultados.Rows.Count
        End If
        ' Every read in this method uses RutaCartera(1) and the same Schema.xsd path, so both must
        ' be valid before the call.
        TBRegnew = LeerBDXml(RutaCartera(1), Path.Combine(_analysis.SystemPath, "System", "Schema.xsd"), "TB_DatosGeneralesCartera")
        ' The row count is taken before the header check so that any rows it removes can be
        ' detected by comparison below.
        Dim count As Integer = TBRegnew.Rows.Count
        ' In reinsurance mode the header is not checked, so ExisteAlMenosUnError is never set from
        ' here.
        If Not VersionReaseguro Then
            VerificaCarteraCampoXCampoTBGeneral(TBRegnew)
            If count <> TBRegnew.Rows.Count Then
                ExisteAlMenosUnError = True
            End If
        End If
        ' True only when no header rows survive and the caller passes True. Example: 5 header
        ' rows, all removed, with parameter True gives True. If 1 row survives, or the parameter
        ' is False, it gives False.
        If TBRegnew.Rows.Count = 0 And TBIndepRegTodosconErrores = True Then
            RegistrosTodosConErrores = True
        Else
            RegistrosTodosConErrores = False
        End If

        Dim mili As Integer = TBRegnew.Rows.Count / 10

        For Each registro As DataRow In TBRegnew.Rows
            ' Slot 1 holds the total policy count. On the first pass with slot 2 = 0 and slot 3 =
            ' 1, only the phase in slot 3 moves to 2; later passes also add 1 to slot 2. So after
            ' 3 policies slot 2 is 2, not 3.
            PorcAvanceVerificacion(1) = TBRegnew.Rows.Count
            If PorcAvanceVerificacion(2) = 0 And PorcAvanceVerificacion(3) = 1 Then
                PorcAvanceVerificacion(3) = 2
            Else
                PorcAvanceVerificacion(2) = PorcAvanceVerificacion(2) + 1
                PorcAvanceVerificacion(3) = 2
            End If

            ' Both tables are filtered by this header row's NumeroPoliza, so each pass sees only
            ' one policy's layers and portfolio rows.
            TBCapas = CargaTBCapasconDSetQuery(RutaCartera(1), Path.Combine(_analysis.SystemPath, "System", "Schema.xsd"), registro("NumeroPoliza"))
            TBCartera = CargaTBCarteraconDSetQuery(RutaCartera(1), Path.Combine(_analysis.SystemPath, "System", "Schema.xsd"), registro("NumeroPoliza"))
            NumRegCapas = TBCapas.Rows.Count
            NumRregCartera = TBCartera.Rows.Count
            ' Column 38 is taken to be the crystal-size field. It is renamed to the ñ spelling so
            ' later lookups by that name succeed. The portfolio table needs at least 39 columns,
            ' or this index throws.
            ColTipoMoneda = TBCartera.Columns(38)
            If ColTipoMoneda.ColumnName = "TAMANO_CRISTAL" Then
                ColTipoMoneda.ColumnName = "TAMAÑO_CRISTAL"
            End If

            ' Totals are reset for each policy so values from the previous policy do not leak into
            ' this one.
            SumaValorAseg = 0.0
            ValorInm = 0.0
            ValorCont = 0.0
            ValorCons = 0.0
            ValorConv = 0.0
            ' Missing portfolio rows and missing layers get different ClaveError bits (35 and 36),
            ' so one policy can report both in separate result rows. The ^ operator yields a
            ' Double, which can hold values beyond the Integer range.
            If TBCartera.Rows.Count = 0 Then 'No hay datos para la tabla de cartera, por lo tanto no se puede verificar la cabecera
                NewRow = TBResultados.NewRow
                NewRow(My.Resources.Multilenguaje.NombreTabla) = "TB_DatosGeneralesCartera"
                NewRow(My.Resources.Multilenguaje.NUMEROPOLIZA) = registro("NumeroPoliza")
                NewRow(My.Resources.Multilenguaje.NumeroRegistro) = ""
                NewRow(My.Resources.Multilenguaje.TipoError) = 4
                NewRow(My.Resources.Multilenguaje.ClaveError) = (2 ^ 35) '34359738368
                NewRow(My.Resources.Multilenguaje.DescripcionError) = "1 " & My.Resources.Multilenguaje.Error1
                TBResultados.Rows.Add(NewRow)
            End If
            If TBCapas.Rows.Count = 0 Then 'No hay datos para la tabla de capas, por lo tanto no se puede verificar la cabecera
                NewRow = TBResultados.NewRow
                NewRow(My.Resources.Multilenguaje.NombreTabla) = "TB_DatosGeneralesCartera"
                NewRow(My.Resources.Multilenguaje.NUMEROPOLIZA) = registro("NumeroPoliza")
                NewRow(My.Resources.Multilenguaje.NumeroRegistro) = ""
                NewRow(My.Resources.Multilenguaje.TipoError) = 4
                NewRow(My.Resources.Multilenguaje.ClaveError) = (2 ^ 36) '68719476736
                NewRow(My.Resources.Multilenguaje.DescripcionError) = "1 " & My.Resources.Multilenguaje.Error1
                TBResultados.Rows.Add(NewRow)
            End If

            ' Each row adds its four insurable values, with NULL counted as zero. Example: 1000,
            ' NULL, 250.5 and 0 add 1250.5 to SumaValorAseg. With no rows the total stays 0.
            For Each renglon As DataRow In TBCartera.Rows ' Aquie se deberia obtener la suma de todos los valores por inmueble
                If IsDBNull(renglon("INM_VALOR_ASEGURABLE")) Then
                    ValorInm = 0.0
                Else
                    ValorInm = renglon("INM_VALOR_ASEGURABLE")
                End If
                If IsDBNull(renglon("CONT_VALOR_ASEGURABLE")) Then
                    ValorCont = 0.0
                Else
                    ValorCont = renglon("CONT_VALOR_ASEGURABLE")
                End If
                If IsDBNull(renglon("CONSEC_VALOR_ASEGURABLE")) Then
                    ValorCons = 0.0
                Else
                    ValorCons = renglon("CONSEC_VALOR_ASEGURABLE")
                End If
                If IsDBNull(renglon("CONVENIO_VALOR_ASEGURABLE")) Then
                    ValorConv = 0.0
                Else
                    ValorConv = renglon("CONVENIO_VALOR_ASEGURABLE")
                End If
                SumaValorAseg += ValorInm + ValorCont + ValorCons + ValorConv
            Next


            ' Format returns a string rounded to two decimals, which is converted back to Double
            ' on assignment. Example: 1250.456 becomes "1250.46" and then 1250.46.
            SumaValorAseg = Format(SumaValorAseg, "#0.00")
            If Not VersionReaseguro Then
                ' When the layer check returns False, the portfolio rows go through the
                ' field-by-field check. Their count is added to RegistrosTBCartera before that
                ' check can remove any.
                If Not VerificaCarteraCampoXCampoCapas(TBCapas, registro("TipoPoliza"), SumaValorAseg) Then
                    RegistrosTBCartera += TBCartera.Rows.Count
                    VerificaCarteraCampoXCampo(TBCartera, "Colectiva", registro("TipoPoliza"), TipoError, ClaveError, Numerr, ContadorPoliza)
                    ' A shrink in portfolio rows after the field check is the signal that at least
                    ' one error was found.
                    If NumRregCartera <> TBCartera.Rows.Count Then
                        ExisteAlMenosUnError = True
                    End If
                    If RegistrosTodosConErrores = False Then ExisteSoloAdvertencia = False


                Else
                    ' When the layer check returns True, the policy is flagged and the portfolio
                    ' is reloaded with the second query. Its first row is then deleted, and
                    ' AcceptChanges removes that row from the table instead of leaving it marked
                    ' as deleted.
                    RegistrosTodosConErrores = True
                    TBCartera = CargaTBCarteraconDSetQuery2(RutaCartera(1), Path.Combine(_analysis.SystemPath, "System", "Schema.xsd"), registro("NumeroPoliza"))
                    ' The Integer count converts to Boolean here, so any nonzero count counts as
                    ' True.
                    If TBCartera.Rows.Count Then
                        TBCartera.Rows(0).Delete()
                        TBCartera.AcceptChanges()
                    End If

                End If
            End If

            ' Checked before the global variables are loaded so a stop request skips that work; it
            ' is checked again afterward in case the stop arrives during CargaVarGlobCabecera.
            If BanderaPararProceso = True Then
                cancelarEvaluacion()
                Exit For
            End If

            ' Header globals are loaded only in automatic mode and only when this policy has both
            ' portfolio and layer rows. They receive the rounded total.
            If VersionSistemaAutomatico Then
                If TBCartera.Rows.Count <> 0 And TBCapas.Rows.Count <> 0 Then
                    OIngresaDatos.CargaVarGlobCabecera(TBCartera, registro, TBCapas, SumaValorAseg) ' Cargamos las principales variables globalespara la cabecera
                End If
            Else
            End If

            If BanderaPararProceso = True Then
                cancelarEvaluacion()
                Exit For
            End If

        Next

        ' A single policy that reached the portfolio field check while the flag was False
        ' overrides any True set later by the layer branch. Example: policy 1 is checked field by
        ' field and policy 2 takes the layer branch; the flag still ends False.
        If ExisteSoloAdvertencia = False Then
            RegistrosTodosConErrores = False
        End If
    End Sub
    ''' <summary>
    ''' Access variant of the same flow. Tables come from SQL queries against the database at
    ''' RutaCartera(1) instead of the XML schema reader; the counters, flags and result rows are
    ''' handled as in the XML routine.
    ''' </summary>
    Private Sub VerificaCarteraCampoXCampoColectivaAccess(ByVal TBIndepRegTodosconErrores As Boolean)

        Dim TipoError As Integer = 0 'Almacena el valor del Tipo de error. 1 Advertencia, 2 Fatal, 4 Sin error.
        Dim ClaveError As Integer = 0
        Dim Numerr As Integer = 0 'Sirve para contar el número de errores que tiene un registro.
        Dim ContadorPoliza As Integer = 0 'Ayuda a saber cuantos crédiots llevo de cada póliza.
        Dim ExisteSoloAdvertencia As Boolean = True


        Dim TBCapas As DataTable
        Dim TBCartera As DataTable
        Dim TBRegnew As DataTable
        Dim NewRow As DataRow
        'Se van a usar los procedimientos diferentes de validación de la cabecera ParaTB_DatosGeneraleCartera solamente





        Dim ColTipoMoneda As DataColumn
        Dim ValorInm As Double = 0.0
        Dim ValorCont As Double = 0.0
        Dim ValorCons As Double = 0.0
        Dim ValorConv As Double = 0.0
        Dim SumaValorAseg As Double = 0.0
        Dim NumRregCartera As Integer
        Dim NumRegCapas As Integer
        Dim Tamanio As Integer = 0

        If Not IsDBNull(TBResultados) Then
            Tamanio = TBResultados.Rows.Count
        End If
        ' Ordered by NumeroPoliza, so policies are processed and reported in policy-number order.
        TBRegnew = LeerBDAccessSQl(RutaCartera(1), "SELECT * FROM TB_DatosGeneralesCartera Order by NumeroPoliza", "TB_DatosGeneralesCartera")
        Dim count As Integer = TBRegnew.Rows.Count
        If Not VersionReaseguro Then
            VerificaCarteraCampoXCampoTBGeneral(TBRegnew)
            If count <> TBRegnew.Rows.Count Then
                ExisteAlMenosUnError = True
            End If
        End If
        If TBRegnew.Rows.Count = 0 And TBIndepRegTodosconErrores = True Then
            RegistrosTodosConErrores = True
        Else
            RegistrosTodosConErrores = False
        End If

        Dim mili As Integer = TBRegnew.Rows.Count / 10

        For Each registro As DataRow In TBRegnew.Rows
            PorcAvanceVerificacion(1) = TBRegnew.Rows.Count
            If PorcAvanceVerificacion(2) = 0 And PorcAvanceVerificacion(3) = 1 Then
                PorcAvanceVerificacion(3) = 2
            Else
                PorcAvanceVerificacion(2) = PorcAvanceVerificacion(2) + 1
                PorcAvanceVerificacion(3) = 2
            End If

            ' Single quotes in the policy number are doubled so the value stays one SQL string
            ' literal. Layers come back in ascending LimiteMaximo order for the layer check.
            TBCapas = LeerBDAccessSQl(RutaCartera(1), "SELECT * FROM TB_Capas WHERE NumeroPoliza = '" & registro("NumeroPoliza").ToString().Replace("'", "''") & "' Order by LimiteMaximo", "TB_Capas")
            ' Portfolio rows are matched on NUM_POLIZA, the RRC1 column that holds the policy
            ' number.
            TBCartera = LeerBDAccessSQl(RutaCartera(1), "SELECT * FROM RRC1 WHERE NUM_POLIZA = '" & registro("NumeroPoliza").ToString().Replace("'", "''") & "'", "RRC1")
            NumRegCapas = TBCapas.Rows.Count
            NumRregCartera = TBCartera.Rows.Count
            ' Same column-38 rename as in the XML routine; the Access table must also have at
            ' least 39 columns.
            ColTipoMoneda = TBCartera.Columns(38)
            If ColTipoMoneda.ColumnName = "TAMANO_CRISTAL" Then
                ColTipoMoneda.ColumnName = "TAMAÑO_CRISTAL"
            End If

            SumaValorAseg = 0.0
            ValorInm = 0.0
            ValorCont = 0.0
            ValorCons = 0.0
            ValorConv = 0.0
            ' Result rows are built as in the XML routine: bit 35 for missing portfolio rows and
            ' bit 36 for missing layers, both with TipoError 4.
            If TBCartera.Rows.Count = 0 Then 'No hay datos para la tabla de cartera, por lo tanto no se puede verificar la cabecera
                NewRow = TBResultados.NewRow
                NewRow(My.Resources.Multilenguaje.NombreTabla) = "TB_DatosGeneralesCartera"
                NewRow(My.Resources.Multilenguaje.NUMEROPOLIZA) = registro("NumeroPoliza")
                NewRow(My.Resources.Multilenguaje.NumeroRegistro) = ""
                NewRow(My.Resources.Multilenguaje.TipoError) = 4
                NewRow(My.Resources.Multilenguaje.ClaveError) = (2 ^ 35) '34359738368
                NewRow(My.Resources.Multilenguaje.DescripcionError) = "1 " & My.Resources.Multilenguaje.Error1
                TBResultados.Rows.Add(NewRow)
            End If
            If TBCapas.Rows.Count = 0 Then 'No hay datos para la tabla de capas, por lo tanto no se puede verificar la cabecera
                NewRow = TBResultados.NewRow
                NewRow(My.Resources.Multilenguaje.NombreTabla) = "TB_DatosGeneralesCartera"
                NewRow(My.Resources.Multilenguaje.NUMEROPOLIZA) = registro("NumeroPoliza")
                NewRow(My.Resources.Multilenguaje.NumeroRegistro) = ""
                NewRow(My.Resources.Multilenguaje.TipoError) = 4
                NewRow(My.Resources.Multilenguaje.ClaveError) = (2 ^ 36) '68719476736
                NewRow(My.Resources.Multilenguaje.DescripcionError) = "1 " & My.Resources.Multilenguaje.Error1
                TBResultados.Rows.Add(NewRow)
            End If

            For Each renglon As DataRow In TBCartera.Rows ' Aquie se deberia obtener la suma de todos los valores por inmueble
                If IsDBNull(renglon("INM_VALOR_ASEGURABLE")) Then
                    ValorInm = 0.0
                Else
                    ValorInm = renglon("INM_VALOR_ASEGURABLE")
                End If
                If IsDBNull(renglon("CONT_VALOR_ASEGURABLE")) Then
                    ValorCont = 0.0
                Else
                    ValorCont = renglon("CONT_VALOR_ASEGURABLE")
                End If
                If IsDBNull(renglon("CONSEC_VALOR_ASEGURABLE")) Then
                    ValorCons = 0.0
                Else
                    ValorCons = renglon("CONSEC_VALOR_ASEGURABLE")
                End If
                If IsDBNull(renglon("CONVENIO_VALOR_ASEGURABLE")) Then
                    ValorConv = 0.0
                Else
                    ValorConv = renglon("CONVENIO_VALOR_ASEGURABLE")
                End If
                SumaValorAseg += ValorInm + ValorCont + ValorCons + ValorConv
            Next


            ' The same string-based rounding to two decimals is applied before the total goes to
            ' the layer check and the global variables.
            SumaValorAseg = Format(SumaValorAseg, "#0.00")
            If Not VersionReaseguro Then
                If Not VerificaCarteraCampoXCampoCapas(TBCapas, registro("TipoPoliza"), SumaValorAseg) Then
                    RegistrosTBCartera += TBCartera.Rows.Count
                    VerificaCarteraCampoXCampo(TBCartera, "Colectiva", registro("TipoPoliza"), TipoError, ClaveError, Numerr, ContadorPoliza)
                    If NumRregCartera <> TBCartera.Rows.Count Then
                        ExisteAlMenosUnError = True
                    End If
                    If RegistrosTodosConErrores = False Then ExisteSoloAdvertencia = False


                Else
                    RegistrosTodosConErrores = True
                    ' The reload passes the DataSet that owns the Access-loaded portfolio table to
                    ' the SQLite-named helper, so it works on that in-memory DataSet rather than
                    ' querying the file again.
                    TBCartera = CargaTBCarteraconDSetQuery2SQlite(TBCartera.DataSet, Path.Combine(_analysis.SystemPath, "System", "Schema.xsd"), registro("NumeroPoliza"))
                    If TBCartera.Rows.Count Then
                        TBCartera.Rows(0).Delete()
                        TBCartera.AcceptChanges()
                    End If

                End If
            End If

            ' Same two cancellation checks as the XML routine, one before and one after loading
            ' the header globals.
            If BanderaPararProceso = True Then
                cancelarEvaluacion()
                Exit For
            End If

            If VersionSistemaAutomatico Then
                If TBCartera.Rows.Count <> 0 And TBCapas.Rows.Count <> 0 Then
                    OIngresaDatos.CargaVarGlobCabecera(TBCartera, registro, TBCapas, SumaValorAseg) ' Cargamos las principales variables globalespara la cabecera
                End If
            Else
            End If

            If BanderaPararProceso = True Then
                cancelarEvaluacion()
                Exit For
            End If

        Next

        If ExisteSoloAdvertencia = False Then
            RegistrosTodosConErrores = False
        End If
    End Sub
    ''' <summary>
    ''' SQLite variant. One DataSet built from the database schema is shared by every fill in this
    ''' method, and column names are read from the Multilenguaje resources rather than written as
    ''' literals.
    ''' </summary>
    Private Sub VerificaCarteraCampoXCampoColectivaSQLite(ByVal TBIndepRegTodosconErrores As Boolean)

        ' Same role as in the other two routines: it ends False once any policy reaches the
        ' portfolio field check while RegistrosTodosConErrores is False.
        Dim ExisteSoloAdvertencia As Boolean = True


        Dim TBCapas As DataTable
        Dim TBCartera As DataTable
        Dim TBRegnew As DataTable
        Dim NewRow As DataRow
        'Se van a usar los procedimientos diferentes de validación de la cabecera ParaTB_DatosGeneraleCartera solamente


        Dim ColTipoMoneda As DataColumn

        Dim ValorInm As Double = 0.0
        Dim ValorCont As Double = 0.0
        Dim ValorCons As Double = 0.0
        Dim ValorConv As Double = 0.0
        Dim SumaValorAseg As Double = 0.0
        Dim NumRregCartera As Integer
        Dim NumRegCapas As Integer
        Dim Tamanio As Integer = 0

        If Not IsDBNull(TBResultados) Then
            Tamanio = TBResultados.Rows.Count
        End If
        ' The schema DataSet is created once, before the loop, and every later fillTableSQLite
        ' call and the reload pass this same instance.
        Dim ds As DataSet = getCollectiveSchemeSQLite(RutaCartera(1))
        ' Unlike the Access query, this header query has no ORDER BY, so policies are visited in
        ' whatever order SQLite returns them.
        TBRegnew = fillTableSQLite(RutaCartera(1), "TB_DatosGeneralesCartera", "SELECT * FROM TB_DatosGeneralesCartera", ds)
        Dim count As Integer = TBRegnew.Rows.Count
        If Not VersionReaseguro Then
            VerificaCarteraCampoXCampoTBGeneral(TBRegnew)
            If count <> TBRegnew.Rows.Count Then
                ExisteAlMenosUnError = True
            End If
        End If
        If TBRegnew.Rows.Count = 0 And TBIndepRegTodosconErrores = True Then
            RegistrosTodosConErrores = True
        Else
            RegistrosTodosConErrores = False
        End If

        Dim mili As Integer = TBRegnew.Rows.Count / 10

        For Each registro As DataRow In TBRegnew.Rows
            PorcAvanceVerificacion(1) = TBRegnew.Rows.Count
            If PorcAvanceVerificacion(2) = 0 And PorcAvanceVerificacion(3) = 1 Then
                PorcAvanceVerificacion(3) = 2
            Else
                PorcAvanceVerificacion(2) = PorcAvanceVerificacion(2) + 1
                PorcAvanceVerificacion(3) = 2
            End If
            ' The quote doubling and LimiteMaximo ordering match the Access routine, so the layer
            ' check sees layers in the same order.
            TBCapas = fillTableSQLite(RutaCartera(1), "TB_Capas", "SELECT * FROM TB_Capas WHERE NumeroPoliza = '" & registro("NumeroPoliza").ToString().Replace("'", "''") & "' Order by LimiteMaximo", ds)
            TBCartera = fillTableSQLite(RutaCartera(1), "RRC1", "SELECT * FROM RRC1 WHERE NUM_POLIZA = '" & registro("NumeroPoliza").ToString().Replace("'", "''") & "'", ds)
            NumRegCapas = TBCapas.Rows.Count
            NumRregCartera = TBCartera.Rows.Count
            ' The rename is applied to the RRC1 table inside the shared DataSet, under the same
            ' 39-column requirement.
            ColTipoMoneda = TBCartera.Columns(38)
            If ColTipoMoneda.ColumnName = "TAMANO_CRISTAL" Then
                ColTipoMoneda.ColumnName = "TAMAÑO_CRISTAL"
            End If

            SumaValorAseg = 0.0
            ValorInm = 0.0
            ValorCont = 0.0
            ValorCons = 0.0
            ValorConv = 0.0
            If TBCartera.Rows.Count = 0 Then 'No hay datos para la tabla de cartera, por lo tanto no se puede verificar la cabecera
                NewRow = TBResultados.NewRow
                NewRow(My.Resources.Multilenguaje.NombreTabla) = "TB_DatosGeneralesCartera"
                ' Header and portfolio fields are looked up through resource strings, so those
                ' resource values must match the SQLite column names or the lookups fail.
                NewRow(My.Resources.Multilenguaje.NUMEROPOLIZA) = registro(My.Resources.Multilenguaje.NUMEROPOLIZA)
                NewRow(My.Resources.Multilenguaje.NumeroRegistro) = ""
                NewRow(My.Resources.Multilenguaje.TipoError) = 4
                NewRow(My.Resources.Multilenguaje.ClaveError) = (2 ^ 35) '34359738368
                NewRow(My.Resources.Multilenguaje.DescripcionError) = "1 " & My.Resources.Multilenguaje.Error1
                TBResultados.Rows.Add(NewRow)
            End If
            If TBCapas.Rows.Count = 0 Then 'No hay datos para la tabla de capas, por lo tanto no se puede verificar la cabecera
                NewRow = TBResultados.NewRow
                NewRow(My.Resources.Multilenguaje.NombreTabla) = "TB_DatosGeneralesCartera"
                NewRow(My.Resources.Multilenguaje.NUMEROPOLIZA) = registro(My.Resources.Multilenguaje.NUMEROPOLIZA)
                NewRow(My.Resources.Multilenguaje.NumeroRegistro) = ""
                NewRow(My.Resources.Multilenguaje.TipoError) = 4
                NewRow(My.Resources.Multilenguaje.ClaveError) = (2 ^ 36) '68719476736
                NewRow(My.Resources.Multilenguaje.DescripcionError) = "1 " & My.Resources.Multilenguaje.Error1
                TBResultados.Rows.Add(NewRow)
            End If

            ' The totalling rule is the same: four insurable values per row, with NULL counted as
            ' zero, under resource-supplied column names.
            For Each renglon As DataRow In TBCartera.Rows ' Aquie se deberia obtener la suma de todos los valores por inmueble
                If IsDBNull(renglon(My.Resources.Multilenguaje.INM_VALOR_ASEGURABLE)) Then
                    ValorInm = 0.0
                Else
                    ValorInm = renglon(My.Resources.Multilenguaje.INM_VALOR_ASEGURABLE)
                End If
                If IsDBNull(renglon(My.Resources.Multilenguaje.CONT_VALOR_ASEGURABLE)) Then
                    ValorCont = 0.0
                Else
                    ValorCont = renglon(My.Resources.Multilenguaje.CONT_VALOR_ASEGURABLE)
                End If
                If IsDBNull(renglon(My.Resources.Multilenguaje.CONSEC_VALOR_ASEGURABLE)) Then
                    ValorCons = 0.0
                Else
                    ValorCons = renglon(My.Resources.Multilenguaje.CONSEC_VALOR_ASEGURABLE)
                End If
                If IsDBNull(renglon(My.Resources.Multilenguaje.CONVENIO_VALOR_ASEGURABLE)) Then
                    ValorConv = 0.0
                Else
                    ValorConv = renglon(My.Resources.Multilenguaje.CONVENIO_VALOR_ASEGURABLE)
                End If
                SumaValorAseg += ValorInm + ValorCont + ValorCons + ValorConv
            Next

            SumaValorAseg = Format(SumaValorAseg, "#0.00")
            If Not VersionReaseguro Then
                If Not VerificaCarteraCampoXCampoCapas(TBCapas, registro(My.Resources.Multilenguaje.TIPOPOLIZA), SumaValorAseg) Then
                    RegistrosTBCartera += TBCartera.Rows.Count
                    ' Passes the module-level ContadorPolizaTotal, InmSErrores, InmConErrores and
                    ' InmConAdvertencias rather than the local counters used by the other
                    ' routines.
                    VerificaCarteraCampoXCampo(TBCartera, "Colectiva", registro(My.Resources.Multilenguaje.TIPOPOLIZA), ContadorPolizaTotal, InmSErrores, InmConErrores, InmConAdvertencias)
                    If NumRregCartera <> TBCartera.Rows.Count Then
                        ExisteAlMenosUnError = True
                    End If
                    If RegistrosTodosConErrores = False Then ExisteSoloAdvertencia = False
                Else
                    RegistrosTodosConErrores = True
                    ' The reload reads from the shared DataSet ds; its first row is deleted and
                    ' committed as in the other routines.
                    TBCartera = CargaTBCarteraconDSetQuery2SQlite(ds, Path.Combine(_analysis.SystemPath, "System", "Schema.xsd"), registro(My.Resources.Multilenguaje.NUMEROPOLIZA))
                    If TBCartera.Rows.Count Then
                        TBCartera.Rows(0).Delete()
                        TBCartera.AcceptChanges()
                    End If
                End If
            End If
            If BanderaPararProceso = True Then
                cancelarEvaluacion()
                Exit For
            End If
            ' Automatic mode loads header globals only when both tables have rows, as in the other
            ' routines; the empty Else branch is dropped here.
            If VersionSistemaAutomatico Then
                If TBCartera.Rows.Count <> 0 And TBCapas.Rows.Count <> 0 Then
                    OIngresaDatos.CargaVarGlobCabecera(TBCartera, registro, TBCapas, SumaValorAseg) ' Cargamos las principales variables globalespara la cabecera
                End If
            End If

            If BanderaPararProceso = True Then
                cancelarEvaluacion()
                Exit For
            End If
        Next
        ' Same final rule: one policy checked field by field while the flag was False makes
        ' RegistrosTodosConErrores end False.
        If ExisteSoloAdvertencia = False Then
            RegistrosTodosConErrores = False
        End If
    End Sub
End Module
