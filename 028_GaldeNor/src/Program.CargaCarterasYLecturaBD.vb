Imports System.Threading
Imports GaldeNor.Analysis
Imports System.IO
Imports Serilog
Imports GaldeNor.GEHerramientas
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.FileIO
Imports CsvHelper
Imports System.Text
Imports Microsoft.Data.Sqlite
Imports System.Reflection

Partial Module Program
    ''' <summary>
    ''' This function loads the account information to create the data scheme needed to run the analysis
    ''' </summary>
    ''' <param name="accFile">account csv path</param>
    ''' <param name="ds">result dataset</param>
    Private Sub loadAccountFile(accFile As String, ByRef ds As DataSet)
        Dim accImportError As New List(Of String)
        ' Records are parsed with the current thread culture, so decimal separators in the CSV
        ' must match that culture.
        Dim csvImporter As New CsvToOED(Thread.CurrentThread.CurrentCulture)
        csvImporter.OpenCSV(accFile, FileTypeOED.Account)
        Dim headers = csvImporter.getHeader
        Dim accList As New List(Of Account)
        While csvImporter.HasRecords
            Try
                Dim acc = CType(csvImporter.getRecord(), Account)
                If Not acc.PortNumber.HasValue Then
                    accImportError.Add($"The field {NameOf(acc.PortNumber)} is empty, you must enter a value" & "*")
                End If
                If String.IsNullOrEmpty(acc.AccNumber) Then
                    accImportError.Add($"The field {NameOf(acc.AccNumber)} is empty, you must enter a value" & "*")
                End If
                If String.IsNullOrEmpty(acc.AccCurrency) Then
                    accImportError.Add($"The field {NameOf(acc.AccCurrency)} is empty, you must enter a value" & "*")
                End If
                If String.IsNullOrEmpty(acc.PolNumber) Then
                    accImportError.Add($"The field {NameOf(acc.PolNumber)} is empty, you must enter a value" & "*")
                End If

                If String.IsNullOrEmpty(acc.PolPerilsCovered) Then
                    accImportError.Add($"The field {"PolPerilsCovered."} is empty, you must enter a value" & "*")
                End If

                If Not acc.LayerLimit.HasValue Then
                    accImportError.Add($"The field {"LayerLimit."} is empty, you must enter a value" & "*")
                End If

                If Not acc.LayerParticipation.HasValue Then
                    accImportError.Add($"The field {"LayerParticipation."} is empty, you must enter a value" & "*")
                End If
                accList.Add(acc)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End While

        'The next block create the new data scheme using the imported account
        Dim drct1 As New DataTable("TB_DatosGeneralesCartera")
        drct1.Columns.Add(New DataColumn("NumeroPoliza", Type.GetType("System.String")))
        drct1.Columns.Add(New DataColumn("TipoPoliza", Type.GetType("System.Int32")))
        drct1.Columns.Add(New DataColumn("FechaInicio", Type.GetType("System.String")))
        drct1.Columns.Add(New DataColumn("FechaFin", Type.GetType("System.String")))

        Dim Capas As New DataTable("TB_Capas")
        Capas.Columns.Add(New DataColumn("NumeroPoliza", Type.GetType("System.String")))
        Capas.Columns.Add(New DataColumn("NumeroCapa", Type.GetType("System.String")))
        Capas.Columns.Add(New DataColumn("Retencion", Type.GetType("System.Double")))
        Capas.Columns.Add(New DataColumn("LimiteMaximo", Type.GetType("System.Double")))
        Capas.Columns.Add(New DataColumn("Coaseguro", Type.GetType("System.Double")))

        Dim totalPorfolio As Integer = 0

        ' Each AccNumber becomes one policy row in TB_DatosGeneralesCartera, and every CSV row of
        ' that account becomes one layer in TB_Capas.
        For Each acc In accList.GroupBy(Function(f) f.AccNumber)
            Dim row, layer As DataRow
            Dim count As Integer = 0
            ' Stays 0 when no row of the account has a LayerAttachment. Otherwise the last row
            ' that has one sets it to 1 or 2.
            Dim tipoPoliza As Integer = 0
            'tipo poliza capas
            For Each subAcc As Account In acc
                layer = Capas.NewRow
                If subAcc.LayerAttachment.HasValue Then
                    If subAcc.LayerAttachment > 0 AndAlso Not subAcc.LayerParticipation.HasValue Then
                        Dim layerP As DataRow = Capas.NewRow
                        layerP("NumeroPoliza") = subAcc.AccNumber
                        layerP("NumeroCapa") = "Capa " & count.ToString
                        layerP("Retencion") = DBNull.Value
                        layerP("LimiteMaximo") = subAcc.LayerAttachment
                        layerP("Coaseguro") = DBNull.Value
                        Capas.Rows.Add(layerP)
                        count += 1
                        tipoPoliza = 1
                    Else
                        tipoPoliza = 2
                    End If
                End If
                layer("NumeroPoliza") = subAcc.AccNumber
                ' With no attachment rows the names run "Capa 1", "Capa 2" and so on. For example,
                ' an account with three CSV rows gives Capa 1 to Capa 3.
                layer("NumeroCapa") = "Capa " & (count + 1).ToString
                layer("Retencion") = subAcc.LayerParticipation
                layer("LimiteMaximo") = subAcc.LayerLimit
                ' OED layers carry no coinsurance; the layer checks need a percentage on every layer
                ' above the first.
                layer("Coaseguro") = 0
                Capas.Rows.Add(layer)
                count += 1
            Next
            row = drct1.NewRow
            row("NumeroPoliza") = acc.FirstOrDefault.AccNumber
            row("TipoPoliza") = tipoPoliza
            ' The policy period comes from the account's inception and expiry dates; a missing one
            ' is left empty and reported by the header checks.
            row("FechaInicio") = acc.FirstOrDefault.PolInceptionDate
            row("FechaFin") = acc.FirstOrDefault.PolExpiryDate
            drct1.Rows.Add(row)
            totalPorfolio += 1
        Next
        csvImporter.Close()

        'determine if the portfolio is Indep or Colectiva
        If totalPorfolio = 1 Then
            Dim account = accList.FirstOrDefault
            ' Colectiva needs both LayerParticipation and LayerAttachment above zero. A missing
            ' value counts as not above zero, so such an account is treated as Indep.
            If account.LayerParticipation > 0 AndAlso account.LayerAttachment > 0 Then
                Colectiva = True
            Else
                Program.Indep = True

            End If

        End If

        'add the new datascheme to the orignal dataser 
        ds.Tables.Add(drct1)
        ds.Tables.Add(Capas)
    End Sub
    Private Sub loadLocationFile(locFile As String, ByRef ds As DataSet)
        Dim locImportError As New List(Of String)
        Dim drc1 As DataTable = CreateRRC1DataTable()
        Dim csvImporter As New CsvToOED(Thread.CurrentThread.CurrentCulture)
        csvImporter.OpenCSV(locFile, FileTypeOED.Loaction)
        Dim locHeaders = csvImporter.getHeader()
        While csvImporter.HasRecords
            ' This read sits outside the Try, so a record that cannot be read stops the whole
            ' location load instead of being logged.
            Dim loc = CType(csvImporter.getRecord, Location)

            Dim row = drc1.NewRow()

            Try
                'add the respective key to each row 
                loc.ToDataRow(row)
                ' If OccupancyCode has no value, .Value throws. The row is then logged and left
                ' out of RRC1, and loading goes on with the next record.
                row("USO_INMUEBLE") = ConvertUsoInmueble(loc.OccupancyCode.Value)
                drc1.Rows.Add(row)

            Catch ex As Exception
                ErrorLog($"An error occurs during the location loading: LocNumer {loc.LocNumber} - Error {ex.Message}")
            End Try

        End While
        csvImporter.Close()
        'add the information to the original dataset
        ds.Tables.Add(drc1)

    End Sub
    ' Upload Portfolio Data from Access files
    Private Function loadPortfoliosAccess() As Boolean
        ' Crear la tabla de Errores y Advertencias
        TBResultados = OCHerramientas.CrearTablaErroresEstructura("TBErrores")
        TBAdvertencias = OCHerramientas.CrearTablaErroresEstructura("TBAdvertencias")
        OIngresaDatos.TBAdvert = TBAdvertencias

        Try

        ' Cargar la Cartera proveniente de una base de datos MS Access
            For Each InfoCartera As Portfolio In _analysis.Portfolios
                Select Case InfoCartera.Type
                    Case portfolioType.ind

                        RutaCartera(0) = InfoCartera.FileName

                        Dim RutaArchivoXSD As String = System.IO.Path.Combine(_analysis.SystemPath, "System", "Schema.xsd")

                        ' Rows are ordered by CODIGO_POSTAL. The later steps get the records in
                        ' that order.
                        TBCarteraCompleta = LeerBDAccessSQl(RutaCartera(0), "SELECT * FROM RRC1 Order by CODIGO_POSTAL", "RRC1")

                        ' This assumes the table has at least 39 columns and that the glass-size
                        ' field sits at index 38. The rename gives later code one spelling.
                        Dim c As DataColumn = TBCarteraCompleta.Columns(38)
                        If c.ColumnName = "TAMANO_CRISTAL" Then c.ColumnName = "TAMAÑO_CRISTAL"

                        Dim row As DataRow
                        ' Rows(0) throws if the source has no records. That exception ends in the
                        ' Catch below, which returns False.
                        row = TBCarteraCompleta.Rows(0)

                        ' The count is added to the running total here, while the CSV path
                        ' overwrites it.
                        RegistrosTBCartera += TBCarteraCompleta.Rows.Count
                        RegistrosEvaluadosTBCartera += 0

                        ' Verificar La Cartera y el resultado eliminar los campos no necesarios
                        VerificaCarteraCampoXCampo(TBCarteraCompleta, "Independiente", 0, ContadorPolizaTotal, Program.InmSErrores, Program.InmConErrores, Program.InmConAdvertencias)

                        'process steps to load different varibles ,dictionaries and excel sheet definitions
                        OIngresaDatos.CargaVarGlobCabecera(TBCarteraCompleta)

                    Case portfolioType.col
                        RegistrosTBCartera += 0
                        RegistrosEvaluadosTBCartera += 0
                        RutaCartera(1) = InfoCartera.FileName
                        ExisteAlMenosUnError = False
                        ' verificar y desglosar la cartera 
                        VerificaCarteraCampoXCampoColectivaAccess(True)

                End Select

            Next

        Catch ex As Exception
            ' Any failure ends the load with False, and the results file with the totals is then
            ' not written.
            Return False
        End Try

        'write asegurable e indemnizable values
        EscribeValoresAsegIndem()
        Return True
    End Function


    ''' <summary>
    ''' Cargar y verificar las carteras provenientes de archivos CSV
    ''' </summary>
    Private Function loadPortfoliosCSV() As Boolean
        Dim subPortfolio As DataSet

        ' A portfolio type with one file is loaded as an individual portfolio. A type with more
        ' files is checked as one collective portfolio.
        For Each InfoCartera As IGrouping(Of portfolioType, Portfolio) In _analysis.Portfolios.GroupBy(Function(f) f.Type)
            If InfoCartera.Count = 1 Then

                Dim myPortfolio = InfoCartera.FirstOrDefault
                RutaCartera(0) = myPortfolio.FileName


                Dim RutaArchivoXSD As String = System.IO.Path.Combine(_analysis.SystemPath, "System", "Schema.xsd")

                subPortfolio = cargaCSVIndep(myPortfolio.FileName)
                TBCarteraCompleta = subPortfolio.Tables("RRC1")

                ' Validate and  format the field {TAMAÑO_CRISTAL}
                Dim c As DataColumn = TBCarteraCompleta.Columns(38)
                If c.ColumnName = "TAMANO_CRISTAL" Then c.ColumnName = "TAMAÑO_CRISTAL"

                Dim row As DataRow
                row = TBCarteraCompleta.Rows(0)

                ' This is the row count before verification. It is compared with the count after
                ' verification below.
                RegistrosTBCartera = TBCarteraCompleta.Rows.Count
                'Crear la tabla de errores y la tabla de advertencias
                TBResultados = OCHerramientas.CrearTablaErroresEstructura("TBErrores")
                TBAdvertencias = OCHerramientas.CrearTablaErroresEstructura("TBAdvertencias")
                RegistrosEvaluadosTBCartera = 0
                ' Verificar la Cartera y el resultado eliminar los campos no necesarios
                VerificaCarteraCampoXCampo(TBCarteraCompleta, "Independiente", 0, 0, 0, 0, 0)
                ' An empty table, or a row count that changed during verification, writes the
                ' error file. The function then returns False before any totals are written.
                If TBCarteraCompleta.Rows.Count = 0 Then
                    EscribeArchivoErrores()
                    Return False
                Else
                    If Not TBCarteraCompleta.Rows.Count = RegistrosTBCartera Then
                        ' terminar la Ejecucion del Programa, la cartera esta mal
                        EscribeArchivoErrores()
                        Return False
                    End If
                End If

                'process steps to load different varibles, dictionaries and excel sheet definitions
                OIngresaDatos.CargaVarGlobCabecera(TBCarteraCompleta)

            Else
                'Create a table of wrong files
                TBResultados = OCHerramientas.CrearTablaErroresEstructura("TBErrores")
                TBAdvertencias = OCHerramientas.CrearTablaErroresEstructura("TBAdvertencias")
                RegistrosTBCartera = 0 '0 because de file can´t be load
                RegistrosEvaluadosTBCartera = 0 '0 because de file can´t not be evaluated

                ' The collective path stores all its file names in one string, separated by ";".
                RutaCartera(1) = String.Join(";", InfoCartera.Select(Function(f) f.FileName))
                ExisteAlMenosUnError = False
                VerificaCarteraCampoXCampoColectiva(InfoCartera.Select(Function(f) f.FileName).ToArray, True)
                ' Either flag stops the load, but only after the whole collective check has run.
                If ExisteAlMenosUnError Then
                    EscribeArchivoErrores()
                    Return False
                End If
                If RegistrosTodosConErrores Then
                    EscribeArchivoErrores()
                    Return False
                End If
            End If
        Next


        'write asegurable e indemnizable values
        EscribeValoresAsegIndem()
        Return True

    End Function
    Private Sub EscribeValoresAsegIndem()
        Dim Valores As New DataSet("Valores")
        Dim newtbvalor As DataTable
        Dim row As DataRow
        Dim RutaNombreArchivo As String

        newtbvalor = Valores.Tables.Add("TBValores")
        With newtbvalor
            ' Byte is wide enough for the three fixed IDs 1 to 3.
            .Columns.Add("ID", Type.GetType("System.Byte"))
            ' Column names come from culture-dependent resources. Rows below are indexed through
            ' the same resource names, so they always match the columns.
            .Columns.Add(My.Resources.Multilenguaje.NombreCampo, Type.GetType("System.String"))
            .Columns.Add(My.Resources.Multilenguaje.Valor, Type.GetType("System.Double"))
        End With
        row = newtbvalor.NewRow()
        row("ID") = 1
        row(My.Resources.Multilenguaje.NombreCampo) = My.Resources.Multilenguaje.ValorAsegurableTotal
        row(My.Resources.Multilenguaje.Valor) = MDeclaracionesGlobales.Val_Aseg_Total
        newtbvalor.Rows.Add(row)
        row = newtbvalor.NewRow()
        row("ID") = 2
        row(My.Resources.Multilenguaje.NombreCampo) = My.Resources.Multilenguaje.ValorIndemnizableTotal
        row(My.Resources.Multilenguaje.Valor) = MDeclaracionesGlobales.Val_Ind_Total
        newtbvalor.Rows.Add(row)
        row = newtbvalor.NewRow()
        row("ID") = 3
        row(My.Resources.Multilenguaje.NombreCampo) = My.Resources.Multilenguaje.ValorIndemnizableRetenido
        row(My.Resources.Multilenguaje.Valor) = MDeclaracionesGlobales.Val_Indem_Ret
        newtbvalor.Rows.Add(row)
        RutaNombreArchivo = System.IO.Path.Combine(_analysis.ResultsPath, My.Resources.Multilenguaje.Valores)
        ' WriteXml replaces any existing file at this path.
        Valores.WriteXml(RutaNombreArchivo)
    End Sub

    ''' <summary>
    ''' Leer Base de Datos XML con un fichero  XSD
    ''' </summary>
    ''' <param name="RutaNombreArchivoXml">Ruta Nombre Archivo XML</param>
    ''' <param name="RutaNombreArchivoXsd">Ruta Nombre Archivo XSD</param>
    ''' <param name="NombreTabla">Nombre de la Tabla en el DataSet XML</param>
    ''' <returns></returns>
    Public Function LeerBDXml(ByVal RutaNombreArchivoXml As System.String, ByVal RutaNombreArchivoXsd As System.String, ByVal NombreTabla As String) As DataTable
        Try
            Dim OCartera As New DataSet
            ' The schema is read first, so column types come from the XSD and not from inference
            ' on the XML data.
            OCartera.ReadXmlSchema(RutaNombreArchivoXsd)
            OCartera.ReadXml(RutaNombreArchivoXml)
            ' If no table has this name, the result is Nothing. Callers must check for Nothing in
            ' both this case and the failure case.
            Return OCartera.Tables.Item(NombreTabla)
        Catch ex As Exception
            Console.WriteLine("Occurs an error trying attempt to read the XML file:" & ex.Message)
            ErrorLog("Occurs an error trying attempt to read the XML file:" & ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Leer Base de Datos ACCESS por medio de la Lectura de la Base de datos
    ''' </summary>
    ''' <param name="RutaNombreArchivoAccess">Archivo de Access completo con su ruta y Extension</param>
    ''' <param name="NombreTablaAcceess">Nombre de la Tabla en Access (Cargar una tabla a la vez)</param>
    ''' <returns></returns>
    Public Function LeerBDAccesDRead(ByVal RutaNombreArchivoAccess As System.String, ByVal NombreTablaAcceess As String) As DataTable
        Dim ORutaCartera As New OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;User ID=Admin;Data Source=" & RutaNombreArchivoAccess)
        ORutaCartera.Open()
        ' The table name is wrapped in brackets and any "]" is doubled, so names with spaces or
        ' brackets still form a valid identifier.
        Dim OComando As New OleDb.OleDbCommand("SELECT * FROM [" & NombreTablaAcceess.Replace("]", "]]") & "]", ORutaCartera)
        Dim OLector As OleDbDataReader = OComando.ExecuteReader
        Dim TablaObtenida As DataTable
        TablaObtenida = CrearTablaDReader(OLector, NombreTablaAcceess)
        ORutaCartera.Close()
        OLector.Close()
        Return TablaObtenida
    End Function

    ''' <summary>
    ''' Leer la Base de datos en las tablas de ACCESS. El datatable obtenido solo lee 
    ''' la primera col hasta la cual este lleno y NO toma columnas que estan a la derecha,sin datos
    ''' </summary>
    ''' <param name="RutaNombreArchivoAccess">Archivo de Access completo con su ruta y Extension</param>
    ''' <param name="ComandoSQL">Obtener un comando SQL valido para access</param>
    ''' <param name="NombreTabla">Nombre de la tabla que puede ser la misma</param>
    Public Function LeerBDAccessSQl(ByVal RutaNombreArchivoAccess As System.String, ByVal ComandoSQL As String, ByVal NombreTabla As String) As DataTable
        Dim OConexion As New OleDb.OleDbConnection
        Dim OCommand As New OleDb.OleDbCommand
        Dim OAdaptor As New OleDb.OleDbDataAdapter
        Dim OTableSet As New DataSet
        OConexion.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & RutaNombreArchivoAccess
        OConexion.Open()
        OCommand.CommandText = ComandoSQL
        OCommand.Connection = OConexion
        OAdaptor.SelectCommand = OCommand
        ' Fill creates the table under NombreTabla, and the lookup on the next line uses that same
        ' name. ComandoSQL runs exactly as passed.
        OAdaptor.Fill(OTableSet, NombreTabla)
        Dim ORegTBCarteraCompleta As DataTable = OTableSet.Tables(NombreTabla)
        OCommand.Dispose()
        OConexion.Dispose()
        OAdaptor.Dispose()
        OTableSet.Dispose()
        OConexion.Close()
        Return ORegTBCarteraCompleta
    End Function

    ''' <summary>
    ''' get the definition schema from SQLite
    ''' </summary>
    ''' <param name="RutaNombreArchivoSQLite">database file path</param>
    ''' <param name="NombreTabla">table's name </param>
    ''' <returns></returns>
    Public Function getSchemeSQLite(ByVal RutaNombreArchivoSQLite As System.String, ByVal NombreTabla As String) As DataSet
        Dim ds As New DataSet("Cartera")
        Dim dt As New DataTable(NombreTabla)

        Try
            Using conn As New SqliteConnection($"DataSource={RutaNombreArchivoSQLite}")
                ' The SQLite native provider has to be initialised before the connection opens.
                SQLitePCL.Batteries.Init()
                conn.Open()
                Dim command As SqliteCommand = conn.CreateCommand()
                'Next lines read the structure of the databale using the first rows
                command.CommandText = $"SELECT * FROM '{NombreTabla.Replace("'", "''")}' LIMIT 1"

                Using reader = command.ExecuteReader()
                    Dim sb = New StringBuilder()
                    Dim dtSchema = reader.GetSchemaTable()

                    'crate the column definition
                    For Each row As DataRow In dtSchema.Rows
                        Dim columnName As String = row("BaseColumnName").ToString()
                        Dim propDataType As String = row("DataType").ToString()
                        ' A column that has a resource entry for the current culture is renamed.
                        ' Otherwise it keeps its database name.
                        Dim translatedColumn = My.Resources.Multilenguaje.ResourceManager.GetString(columnName, Thread.CurrentThread.CurrentCulture)
                        If Not String.IsNullOrEmpty(translatedColumn) Then
                            columnName = translatedColumn
                        End If

                        ' DataType holds a full type name such as "System.Int64", which
                        ' Type.GetType can resolve.
                        dt.Columns.Add(New DataColumn(columnName, Type.GetType(propDataType)))

                    Next

                End Using

            End Using
            ds.Tables.Add(dt)
        Catch ex As Exception
            ErrorLog($"getSchemeSQLite - {ex.Message}")
            ' The error is logged and then thrown again, so the caller also gets the failure.
            Throw New Exception(ex.Message)
        End Try

        Return ds
    End Function


End Module
