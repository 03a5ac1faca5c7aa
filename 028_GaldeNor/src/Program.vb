' Runs a command-line batch job. It first checks an encrypted activation file, then reads a JSON
' assessment configuration named by the first argument and opens a log file in the results folder.
' It then runs one of four process types. Type "L" reads and validates the portfolio from XML,
' SQLite, Access or OED CSV files and saves policies, buildings and an error file. "LC" and "esc"
' reload policies and buildings with loadPoliciesBin and loadPortfolioBin and run
' EvaluacionPeligros, and "LS" reloads them to accumulate and write results. Module-level state
' (_analysis, error and warning tables, counters) is filled by Main and the loaders, so
' checkConfig must precede any loader and loadHazard precedes every process branch.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Xml.Serialization
Imports GaldeNor.MDeclaracionesGlobales

Partial Module Program
    ''' <summary>
    ''' RutaCartera keeps two paths: index 0 for an individual (ind) portfolio and index 1 for a
    ''' collective (col) one. TripleDes carries the Key and IV shared by DecryptAct and
    ''' EncryptActFile, and seg is the deserialized activation state.
    ''' </summary>
    Private RutaCartera(1) As String, TripleDes As TripleDESCryptoServiceProvider, seg As Security
    Public _analysis As Assessment
    ''' <summary>
    ''' ContadorPolizaTotal and the counters on the next line are handed to
    ''' VerificaCarteraCampoXCampo by the SQLite and OED loaders; InmConAdvertenciasDif is what the
    ''' "L" branch logs as the warning count.
    ''' </summary>
    Private OCHerramientas As New CHerramientas, localPath As String, ContadorPolizaTotal As Integer = 0
    Private InmSErrores As Integer = 0, InmConErrores As Integer = 0, InmConAdvertencias As Integer = 0, InmConAdvertenciasDif As Integer = 0
    ''' <summary>
    ''' RegistrosTodosConErrores starts True and nothing in this module changes it, so the
    ''' collective branches of loadPortfolios and loadPortfoliosXML return False while it stays
    ''' True.
    ''' </summary>
    Private CambioDTPFechaCorte As Boolean = False, RegistrosTodosConErrores As Boolean = True
    Public OIngresaDatos As New CIngresoDatos
    Private TBCarteraCompleta As DataTable, RegistrosTBCartera As Integer, TBResultados As DataTable, TBAdvertencias As DataTable
    Private RegistrosEvaluadosTBCartera As Integer
    Private PerdidaPeligro() As RES_PEL, BanPel() As Boolean, PeligroEvaluadoEscen As Byte
    ''' <summary>
    ''' Colectiva and Indep choose which branch loadOED takes after its account and location files
    ''' are read; dtOcc is the OED occupancy lookup table.
    ''' </summary>
    Private ExisteAlMenosUnError As Boolean, Indep As Boolean, Colectiva As Boolean, dtOcc As DataTable
    ''' <summary>
    ''' Set by loadSecurity when activation has lapsed; Main acts on it only once the logger exists,
    ''' so the message goes to the log file.
    ''' </summary>
    Private msjEx As String

    Sub Main(args As String())
        ' The activation file is looked up next to the running assembly, not in the current
        ' working directory.
        localPath = Directory.GetParent(System.Reflection.Assembly.GetExecutingAssembly().Location).FullName
        ' Runs before the configuration is read; an expired state only sets msjEx here and the
        ' exit happens later in Main.
        loadSecurity()

        If seg.OEDResults Then VersionJalnoZo = True

        ' Fixes number, date and resource language for this thread whatever the machine's regional
        ' settings are.
        Dim culture = New System.Globalization.CultureInfo("es-MX")
        Threading.Thread.CurrentThread.CurrentCulture = culture
        Threading.Thread.CurrentThread.CurrentUICulture = culture

        My.Resources.Multilenguaje.ResourceManager.IgnoreCase = True
        My.Resources.Multilenguaje.Culture = culture

        VersionSistemaAutomatico = True

        ' Four arguments are needed: configuration path, process type, chunk index pIni and chunk
        ' total pTot; with fewer the message is printed and the process exits with code 0.
        If args.Length < 4 Then
            Console.WriteLine(My.Resources.Multilenguaje.LblCFGREquired)
            Environment.Exit(0)
        End If

        If checkConfig(args(0)) = False Then
            Console.WriteLine(My.Resources.Multilenguaje.LblInvalidCfg)
            Environment.Exit(0)
        End If

        _analysis.ProcessType = args(1)
        ' Convert.ToInt32 throws on non-numeric text, and these lines sit outside the Try below,
        ' so a bad argument ends the run with an unhandled exception.
        _analysis.pIni = Convert.ToInt32(args(2))
        _analysis.pTot = Convert.ToInt32(args(3))
        'open directory if not exist results path 
        If Not Directory.Exists(_analysis.ResultsPath) Then
            Directory.CreateDirectory(_analysis.ResultsPath)
        End If

        ' The tick count keeps repeated runs with the same type and chunk apart; for type LC and
        ' pIni 2 the name ends in "_LC_2.log".
        Dim logFile As String = Path.Combine(_analysis.ResultsPath, $"rcore_rh_{Environment.TickCount}_{_analysis.ProcessType}_{_analysis.pIni}.log")

        Serilog.Log.Logger = New Serilog.LoggerConfiguration().WriteTo.File(logFile).CreateLogger()

        ' The activation result is checked only now so that the expiry message is written to the
        ' log; the exit code is still 0.
        If String.IsNullOrEmpty(msjEx) = False Then
            ErrorLog(msjEx)
            Environment.Exit(0)
        End If

        WriteLog("Initializing process...")
        WriteLog($"Culture: {System.Threading.Thread.CurrentThread.CurrentCulture.TwoLetterISOLanguageName}")

        systemPath = _analysis.SystemPath
        cutoffdate = _analysis.CutOffDate
        ' Topography, exposure factor and hazard-map files come from SystemPath\System and are
        ' loaded for every process type, including "L".
        loadHazard()
        WriteLog("Hazard files loaded")

        bArchivoResultadosUbicacion = True

        ' VersionJalnoZo comes from seg.OEDResults; when it is off, loadOED still loads the
        ' occupancy table itself if dtOcc is Nothing.
        If VersionJalnoZo Then
            dtOcc = ConvertCSVtoDataTable(Path.Combine(_analysis.SystemPath, "System", "OEDOcc.csv"))
        End If

        Try
            Select Case _analysis.ProcessType
                Case "L" 'save location file
                    WriteLog("Reading portfolio...")

                    ' A loader that stops on errors returns False: nothing is saved then.
                    If Not LoadPortfolio() Then Throw New Exception("The portfolio was not loaded, nothing was saved")
                    ' Policy count is the array length minus one, so G_CABEZA_POLIZA is treated as
                    ' having an unused slot at index 0.
                    WriteLog($"Buildings: {MDeclaracionesGlobales.G_NUM_EDIFICIOS} Policies: {G_CABEZA_POLIZA.Length - 1} Errors: {TBResultados.Rows.Count} Warnings: {InmConAdvertenciasDif}")
                    savePolicies()
                    savePortfolio()
                    EscribeArchivoErrores()

                    WriteLog("Portfolio saved successfully")
                Case "LC" 'load and compute location file
                    WriteLog("Loading portfolio...")

                    loadPoliciesBin()
                    loadPortfolioBin()
                    WriteLog($"Portfolio Loaded: Policies: {G_CABEZA_POLIZA.Length - 1} Buildings: {G_NUM_EDIFICIOS}")
                    ' Seven entries, indices 0 to 6, all zero for a chunk computation; the "esc"
                    ' branch sets one of them.
                    Dim AS_ESC(6) As Int16
                    WriteLog($"Computing chunk {_analysis.pIni} of {_analysis.pTot}")
                    EvaluacionPeligros(False, AS_ESC, 0)
                    WriteLog("The chunk computing ran successfully")
                Case "LS" 'Load, compute and save options

                    WriteLog("Loading portfolio...")

                    loadPoliciesBin()
                    loadPortfolioBin()
                    WriteLog($"Portfolio Loaded: Policies: {G_CABEZA_POLIZA.Length - 1} Buildings: {G_NUM_EDIFICIOS}")
                    Dim AS_ESC(6) As Int16
                    WriteLog("Initializing accumulation process...")
                    Results(False, AS_ESC, 0)


                    EscribeResultadosProcAutXML()
                    WriteLog("Compute finished successfully")

                    Dim FNomProy As String = Path.Combine(_analysis.ResultsPath, My.Resources.Multilenguaje.ProyectoResultado)
                    GuardarProyectoRH_Mex(FNomProy)
                Case "esc"
                    WriteLog("Reading portfolio...")
                    'loading portfolio
                    loadPoliciesBin()
                    loadPortfolioBin()
                    WriteLog($"Buildings: {MDeclaracionesGlobales.G_NUM_EDIFICIOS} Policies: {G_CABEZA_POLIZA.Length - 1}")
                    Dim AS_ESC(6) As Int16
                    ' Returns 3, 5, 6 or -1; the slot of that index gets the same value, e.g. an
                    ' ".esi" scenario sets AS_ESC(5) = 5, while -1 raises an index exception that
                    ' the Catch below logs.
                    Dim scenarioType = getSceneraioType()
                    AS_ESC(scenarioType) = scenarioType
                    WriteLog($"Initializing scenario computing...")
                    EvaluacionPeligros(True, AS_ESC, -1)
                    WriteLog("Compute finished successfully")
            End Select
        Catch ex As Exception
            ' Only the message reaches the log and Main then returns normally.
            ErrorLog(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Maps the scenario file's extension, compared in lower case, to a slot of AS_ESC: ".est" 3,
    ''' ".esi" 5, ".esh" 6; an empty Scenario or any other extension gives -1.
    ''' </summary>
    Private Function getSceneraioType() As Int32
        Dim value As Int32 = -1

        If String.IsNullOrEmpty(_analysis.Scenario) Then
            Return value
        End If

        Dim ext = Path.GetExtension(_analysis.Scenario).ToLower()
        Select Case ext
            Case ".est"
                value = 3
            Case ".esi"
                value = 5
            Case ".esh"
                value = 6
        End Select

        Return value
    End Function

    Private Sub WriteLog(msg As String)
        Serilog.Log.Information(msg)
    End Sub

    Private Sub ErrorLog(msg As String)
        Serilog.Log.Error(msg)
    End Sub

    ''' <summary>
    ''' Derives Key and IV from fixed strings, decrypts and deserializes the activation JSON and
    ''' updates it. If it is not yet marked expired and the current time is past Vigencia, it is
    ''' marked expired and rewritten. A first-run time still at its default is replaced with now and
    ''' saved. Once Caduco is True, each later run only sets msjEx.
    ''' </summary>
    Private Sub loadSecurity()
        TripleDes = New TripleDESCryptoServiceProvider()
        ' KeySize and BlockSize are in bits, so dividing by 8 gives bytes: 192 bits gives a
        ' 24-byte key and the 64-bit block gives an 8-byte IV.
        TripleDes.Key = TruncateHash("<LICENSE_KEY_PLACEHOLDER>", TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("<LICENSE_IV_PLACEHOLDER>", TripleDes.BlockSize \ 8)
        Dim actFile As String = Path.Combine(localPath, "ERNARCCOMP.weltezo")
        Dim dec = DecryptAct(actFile)
        seg = JsonSerializer.Deserialize(Of Security)(dec)

        If seg.Caduco = False Then

            If DateTime.Now > seg.Vigencia Then
                msjEx = "The R-CORE has expired, please contact to WELTEZO."
                seg.Caduco = True
                seg.PrimeraEjecucion = DateTime.Now
                Dim val = JsonSerializer.Serialize(seg)
                EncryptActFile(val, actFile)
            End If

            ' Year 1 is the DateTime default, meaning no first-run time was ever stored.
            If seg.PrimeraEjecucion.Year = 1 Then
                seg.PrimeraEjecucion = DateTime.Now
                Dim val = JsonSerializer.Serialize(seg)
                EncryptActFile(val, actFile)
            Else
                ' This assignment is kept in memory only; nothing is written to the file on this
                ' branch.
                seg.PrimeraEjecucion = DateTime.Now
            End If


            If seg.PrimeraEjecucion > DateTime.Now Then
                msjEx = "The R-CORE has expired, please contact to WELTEZO."
                seg.Caduco = True
                Dim val = JsonSerializer.Serialize(seg)
                EncryptActFile(val, actFile)
            End If
        Else
            msjEx = "The R-CORE has expired, please contact to WELTEZO."
        End If
    End Sub

    ''' <summary>
    ''' Hashes the UTF-16 bytes of key with SHA-1 (20 bytes) and resizes the result: for length 8
    ''' the first 8 bytes are kept, for length 24 all 20 are kept and four zero bytes are appended.
    ''' </summary>
    Private Function TruncateHash(key As String, length As Integer) As Byte()
        Dim sha1 As New SHA1CryptoServiceProvider
        Dim keyBytes() As Byte = Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

    ''' <summary>
    ''' Returns only the first line of the decrypted text; cryptographic and access errors are
    ''' printed and give Nothing, and any other exception reaches Main.
    ''' </summary>
    Private Function DecryptAct(actFile As String) As String
        Try
            Dim value As String = String.Empty
            Dim fstr As FileStream = File.Open(actFile, FileMode.OpenOrCreate, FileAccess.Read, FileShare.Read)
            ' A new provider is used only to build the transform from the stored Key and IV, with
            ' its default CBC mode and PKCS7 padding.
            Dim crypt As CryptoStream = New CryptoStream(fstr, New TripleDESCryptoServiceProvider().CreateDecryptor(TripleDes.Key, TripleDes.IV), CryptoStreamMode.Read)
            Dim sr As StreamReader = New StreamReader(crypt)
            Dim line As String = sr.ReadLine()
            value = line
            sr.Close()
            crypt.Close()
            fstr.Close()
            Return value
        Catch e1 As CryptographicException
            Console.WriteLine("A Cryptographic error occurred: {0}", e1.Message)
            Return Nothing
        Catch e2 As UnauthorizedAccessException
            Console.WriteLine("A file error occurred: {0}", e2.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' FileMode.Create truncates any existing file; value is written without a line break, and
    ''' DecryptAct reads one line back, which matches the single-line output of
    ''' JsonSerializer.Serialize.
    ''' </summary>
    Public Sub EncryptActFile(value As String, resFile As String)
        Try
            Dim fstr As FileStream = File.Open(resFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim crypt As CryptoStream = New CryptoStream(fstr, New TripleDESCryptoServiceProvider().CreateEncryptor(TripleDes.Key, TripleDes.IV), CryptoStreamMode.Write)
            Dim sw As StreamWriter = New StreamWriter(crypt)
            sw.Write(value)
            ' Closing the writer first flushes its buffer into the CryptoStream so the final
            ' padded block is written before the file closes.
            sw.Close()
            crypt.Close()
            fstr.Close()

        Catch e1 As CryptographicException
            Console.WriteLine("A Cryptographic error occurred: {0}", e1.Message)
        Catch e2 As UnauthorizedAccessException
            Console.WriteLine("A file error occurred: {0}", e2.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Any read or parse failure is printed and gives False; on success _analysis is replaced by
    ''' the deserialized configuration.
    ''' </summary>
    Private Function checkConfig(cfgFile As String) As Boolean
        Dim res As Boolean = False
        Try
            Dim val = File.ReadAllText(cfgFile, Encoding.UTF8)
            _analysis = JsonSerializer.Deserialize(Of Assessment)(val)
            res = True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            res = False
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Each initialiser reads its own file from SystemPath\System; a missing file surfaces as an
    ''' exception from Main, outside its Try.
    ''' </summary>
    Private Sub loadHazard()
        '2. Iniciar topografia
        MDeclaracionesGlobales.Topografia.IniciaTopo(Path.Combine(_analysis.SystemPath, "System", "MDT_Gral.dat"), 2)
        '3. Iniciar factor de exposicion
        FactExp.IniciaTopo(Path.Combine(_analysis.SystemPath, "System", "MDF_Gral.dat"), 1)


        '4. Verificación del mapa de riesgo hidrometeorológicos
        FnPoligonos.IniciaVerifica(Path.Combine(_analysis.SystemPath, "System", "ERNM.mex"))
    End Sub

    ''' <summary>
    ''' All portfolio files must share one extension, compared exactly, so ".xml" and ".XML"
    ''' together raise the exception below. Returns 0 for XML, 1 for SQLite, 2 for Access, 3 for CSV
    ''' and -1 for an empty list or any other extension.
    ''' </summary>
    Private Function checkPortfolios()

        Dim listExt As New List(Of String)(), res As Integer = -1
        _analysis.Portfolios.ForEach(Sub(x) listExt.Add(Path.GetExtension(x.FileName)))
        Dim kount As Integer = listExt.Distinct().Count()
        If kount > 1 Then
            Throw New Exception($"The portfolios must be of the same type, they must contain the same extension ({String.Join("|", listExt.Distinct())})")
        End If

        Dim portfolioExt As String = listExt?.FirstOrDefault()

        Select Case portfolioExt
            Case ".xml"
                res = 0
            Case ".sqlite", ".sqlite3", ".db"
                res = 1
            Case ".accdb", ".mdb"
                res = 2
            Case ".csv"
                res = 3
        End Select

        Return res

    End Function

    ''' <summary>
    ''' Returns what the loader returns. A result of -1 matches no case, so nothing is loaded and
    ''' False is returned.
    ''' </summary>
    Public Function LoadPortfolio() As Boolean
        ' The mixed-extension exception from checkPortfolios is not caught here and ends in Main's
        ' Catch.
        Dim schemaState = checkPortfolios()

        Select Case schemaState
            Case 0
                Return loadPortfoliosXML()
            Case 1
                Return loadPortfoliosV2()
            Case 2
                Return loadPortfoliosAccess()
            Case 3
                Return loadOED()

        End Select
        Return False
    End Function

    ''' <summary>
    ''' Works only on the first portfolio entry and picks the branch from _analysis.PortfolioType,
    ''' not from each entry's Type.
    ''' </summary>
    Private Function loadPortfolios() As Boolean

        Select Case _analysis.PortfolioType
            Case PortfolioType.ind 'Escribe la cartera

                RutaCartera(0) = _analysis.Portfolios.FirstOrDefault().FileName

                Dim schemaPortfolio As String = Path.Combine(_analysis.SystemPath, "System", "Schema.xsd")
                Dim dSet As DataSet = getSchemeSQLite(RutaCartera(0), "RRC1")
                fillTableSQLite(RutaCartera(0), "RRC1", dSet)
                TBCarteraCompleta = dSet.Tables("RRC1")
                Dim Col As DataColumn, Fila As DataRow
                ' Index 38 is renamed to TAMAÑO_CRISTAL so later lookups by that name find it; the
                ' table needs at least 39 columns or this line throws.
                Col = TBCarteraCompleta.Columns(38)
                If Col.ColumnName = "TAMANO_CRISTAL" Then
                    Col.ColumnName = "TAMAÑO_CRISTAL"
                End If
                ' Rows(0) throws on an empty table, so an empty portfolio ends in an exception
                ' before the checks below.
                Fila = TBCarteraCompleta.Rows(0)
                RegistrosTBCartera += TBCarteraCompleta.Rows.Count
                TBResultados = OCHerramientas.CrearTablaErroresEstructura("TBErrores")
                TBAdvertencias = OCHerramientas.CrearTablaErroresEstructura("TBAdvertencias")
                RegistrosEvaluadosTBCartera = 0
                VerificaCarteraCampoXCampo(TBCarteraCompleta, "Independiente", 0, 0, 0, 0, 0)

                If TBCarteraCompleta.Rows.Count = 0 Then
                    EscribeArchivoErrores()
                    Return False
                End If

                ' If verification leaves a row count different from the one taken before it, the
                ' error file is written and loading stops.
                If TBCarteraCompleta.Rows.Count <> RegistrosTBCartera Then
                    EscribeArchivoErrores()
                    Return False
                End If

                ' The warning table must be handed to OIngresaDatos before CargaVarGlobCabecera
                ' reads the header data.
                OIngresaDatos.TBAdvert = TBAdvertencias
                OIngresaDatos.CargaVarGlobCabecera(TBCarteraCompleta)

            Case PortfolioType.col
                TBResultados = OCHerramientas.CrearTablaErroresEstructura("TBErrores")
                TBAdvertencias = OCHerramientas.CrearTablaErroresEstructura("TBAdvertencias")
                RegistrosTBCartera += 0
                RegistrosEvaluadosTBCartera = 0
                RutaCartera(1) = _analysis.Portfolios.FirstOrDefault().FileName
                ExisteAlMenosUnError = False

                VerificaCarteraCampoXCampoColectiva(True)
                If ExisteAlMenosUnError = True Then
                    EscribeArchivoErrores()
                    Return False
                End If

                If RegistrosTodosConErrores Then
                    EscribeArchivoErrores()
                    Return False '8. Creación de Archivo de Errores
                End If
        End Select

        EscribeValoresAsegIndem()

        Return True

    End Function

    ''' <summary>
    ''' Walks every portfolio entry in order; the first file that fails its checks returns False and
    ''' later entries are not read.
    ''' </summary>
    Private Function loadPortfoliosXML() As Boolean

        For Each portfolio In _analysis.Portfolios
            Select Case portfolio.Type
                Case PortfolioType.ind 'Escribe la cartera
                    RutaCartera(0) = portfolio.FileName

                    Dim schemaPortfolio As String = Path.Combine(_analysis.SystemPath, "System", "Schema.xsd")

                    TBCarteraCompleta = LeerBDXml(RutaCartera(0), schemaPortfolio, "RRC1")
                    Dim Col As DataColumn, Fila As DataRow

                    Col = TBCarteraCompleta.Columns(38)

                    If Col.ColumnName = "TAMANO_CRISTAL" Then
                        Col.ColumnName = "TAMAÑO_CRISTAL"
                    End If
                    Fila = TBCarteraCompleta.Rows(0)
                    ' Assigned, not added, so each individual file starts its own count for the
                    ' row-count comparison below.
                    RegistrosTBCartera = TBCarteraCompleta.Rows.Count
                    TBResultados = OCHerramientas.CrearTablaErroresEstructura("TBErrores")
                    TBAdvertencias = OCHerramientas.CrearTablaErroresEstructura("TBAdvertencias")
                    OIngresaDatos.TBAdvert = TBAdvertencias
                    RegistrosEvaluadosTBCartera = 0
                    VerificaCarteraCampoXCampo(TBCarteraCompleta, "Independiente", 0, 0, 0, 0, 0)

                    If TBCarteraCompleta.Rows.Count = 0 Then
                        EscribeArchivoErrores()
                        Return False
                    End If

                    If TBCarteraCompleta.Rows.Count <> RegistrosTBCartera Then
                        EscribeArchivoErrores()
                        Return False
                    End If

                    OIngresaDatos.CargaVarGlobCabecera(TBCarteraCompleta)

                Case PortfolioType.col
                    TBResultados = OCHerramientas.CrearTablaErroresEstructura("TBErrores")
                    TBAdvertencias = OCHerramientas.CrearTablaErroresEstructura("TBAdvertencias")
                    OIngresaDatos.TBAdvert = TBAdvertencias
                    RegistrosTBCartera = 0
                    RegistrosEvaluadosTBCartera = 0
                    RutaCartera(1) = portfolio.FileName
                    ExisteAlMenosUnError = False

                    VerificaCarteraCampoXCampoColectiva(True)
                    If ExisteAlMenosUnError = True Then
                        EscribeArchivoErrores()
                        Return False
                    End If

                    If RegistrosTodosConErrores Then
                        EscribeArchivoErrores()
                        Return False '8. Creación de Archivo de Errores
                    End If
            End Select
        Next

        EscribeValoresAsegIndem()

        Return True

    End Function

    ''' <summary>
    ''' Creates the error and warning tables once before the loop so findings from every file
    ''' collect together; rows are read ordered by CODIGO_POSTAL. No row-count checks stop the load
    ''' here; any exception is logged and gives False, which makes Main report that nothing was
    ''' saved.
    ''' </summary>
    Private Function loadPortfoliosV2() As Boolean
        TBResultados = OCHerramientas.CrearTablaErroresEstructura("TBErrores")
        TBAdvertencias = OCHerramientas.CrearTablaErroresEstructura("TBAdvertencias")
        OIngresaDatos.TBAdvert = TBAdvertencias

        Try
            For Each portfolio In _analysis.Portfolios
                Dim dSet As DataSet
                Select Case portfolio.Type
                    Case PortfolioType.ind 'Escribe la cartera
                        RutaCartera(0) = portfolio.FileName
                        Dim schemaPortfolio As String = Path.Combine(_analysis.SystemPath, "System", "Schema.xsd")
                        dSet = getSchemeSQLite(RutaCartera(0), "RRC1")

                        Dim dt = fillTableSQLite(RutaCartera(0), "RRC1", "SELECT * FROM RRC1 Order by CODIGO_POSTAL", dSet)
                        TBCarteraCompleta = dt

                        Dim Col As DataColumn, Fila As DataRow

                        Col = TBCarteraCompleta.Columns(38)

                        If Col.ColumnName = "TAMANO_CRISTAL" Then
                            Col.ColumnName = "TAMAÑO_CRISTAL"
                        End If
                        Fila = TBCarteraCompleta.Rows(0)
                        RegistrosTBCartera += TBCarteraCompleta.Rows.Count
                        RegistrosEvaluadosTBCartera += 0
                        VerificaCarteraCampoXCampo(TBCarteraCompleta, "Independiente", 0, ContadorPolizaTotal, InmSErrores, InmConErrores, InmConAdvertencias)

                        OIngresaDatos.CargaVarGlobCabecera(TBCarteraCompleta)

                    Case PortfolioType.col
                        RegistrosTBCartera += 0
                        RegistrosEvaluadosTBCartera += 0
                        RutaCartera(1) = portfolio.FileName
                        ExisteAlMenosUnError = False

                        ' The SQLite variant of the collective check is called without testing
                        ' ExisteAlMenosUnError afterwards.
                        VerificaCarteraCampoXCampoColectivaSQLite(True)
                End Select
            Next

            EscribeValoresAsegIndem()

            Return True
        Catch ex As Exception
            ErrorLog(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads every account (acc) and location (loc) file into one DataSet, then verifies it as
    ''' collective or individual. Colectiva wins when both flags are set; with neither set, only
    ''' EscribeValoresAsegIndem runs. Exceptions are rethrown to the caller.
    ''' </summary>
    Private Function loadOED() As Boolean
        Dim resDSet As New DataSet("Portfolio")
        loadOED = False
        TBResultados = OCHerramientas.CrearTablaErroresEstructura("TBErrores")
        TBAdvertencias = OCHerramientas.CrearTablaErroresEstructura("TBAdvertencias")

        OIngresaDatos.TBAdvert = TBAdvertencias
        ' The location loader turns OED occupancy codes into USO_INMUEBLE through this table.
        If dtOcc Is Nothing Then dtOcc = ConvertCSVtoDataTable(Path.Combine(_analysis.SystemPath, "System", "OEDOcc.csv"))

        Try

            For Each portfolio In _analysis.Portfolios
                Select Case portfolio.Type
                    Case PortfolioType.acc 'Escribe la cartera
                        loadAccountFile(portfolio.FileName, resDSet)
                    Case PortfolioType.loc
                        loadLocationFile(portfolio.FileName, resDSet)
                End Select
            Next

            If Colectiva Then
                RegistrosTBCartera += 0
                RegistrosEvaluadosTBCartera += 0
                RutaCartera(1) = _analysis.Portfolios.FirstOrDefault().FileName
                ExisteAlMenosUnError = False

                ' The collective check works directly on the merged DataSet rather than on a file
                ' path.
                VerificaCarteraCampoXCampoColectivaDataSet(resDSet, True)
            ElseIf Indep Then
                RutaCartera(0) = _analysis.Portfolios.FirstOrDefault().FileName
                Dim schemaPortfolio As String = Path.Combine(_analysis.SystemPath, "System", "Schema.xsd")

                ' Expects the location loader to have added a table named RRC1 to resDSet.
                TBCarteraCompleta = resDSet.Tables("RRC1")

                Dim Col As DataColumn, Fila As DataRow

                Col = TBCarteraCompleta.Columns(38)

                If Col.ColumnName = "TAMANO_CRISTAL" Then
                    Col.ColumnName = "TAMAÑO_CRISTAL"
                End If
                Fila = TBCarteraCompleta.Rows(0)
                RegistrosTBCartera += TBCarteraCompleta.Rows.Count
                RegistrosEvaluadosTBCartera += 0
                VerificaCarteraCampoXCampo(TBCarteraCompleta, "Independiente", 0, ContadorPolizaTotal, InmSErrores, InmConErrores, InmConAdvertencias)

                OIngresaDatos.CargaVarGlobCabecera(TBCarteraCompleta)
            End If

            EscribeValoresAsegIndem()
            loadOED = True
        Catch ex As Exception
            ' Rethrowing with Throw ex starts a new stack trace, and Main then logs only the
            ' message.
            Throw ex
        End Try
    End Function

    End Module
