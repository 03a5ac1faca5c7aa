Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Runtime.Serialization.Formatters.Binary
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Microsoft.Data.Sqlite
Imports Serilog
Imports Xunit

''' <summary>
''' Runs the jobs of SistemaR.exe (part 028) as Main runs them once the licence check has passed:
''' no licence file is made; each run gets what Main sets up after that check (culture, settings,
''' logger, hazard files), in an application domain of its own, since the program keeps its state
''' in modules for one run.
''' </summary>
Public Class GaldeNorEjecutor
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Calls a member of the module Program by name, as Main does (most of them are Private).
    ''' </summary>
    Friend Shared Function Programa(nombre As String, ParamArray args() As Object) As Object
        Dim metodo = GetType(GaldeNor.Program).GetMethod(nombre, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        Try
            ' Private members are reached with NonPublic; a name that matches no member leaves
            ' metodo as Nothing, and Invoke then fails with NullReferenceException.
            Return metodo.Invoke(Nothing, args)
        Catch ex As TargetInvocationException
            ' Rethrows the method's own exception with its original stack, so tests see the real
            ' exception type and not TargetInvocationException.
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Return Nothing
        End Try
    End Function

    ''' <param name="resultadosOED">What Main sets when the licence grants the option OEDResults.</param>
    Public Sub Ejecuta(ajustes As String, tipo As String, pIni As Integer, pTot As Integer, Optional resultadosOED As Boolean = False)
        ' Every global below is module state inside the current application domain, so each run
        ' has to set it again before the settings are checked.
        GaldeNor.MDeclaracionesGlobales.VersionJalnoZo = resultadosOED
        Dim cultura = New CultureInfo("es-MX")
        Thread.CurrentThread.CurrentCulture = cultura
        Thread.CurrentThread.CurrentUICulture = cultura
        GaldeNor.My.Resources.Multilenguaje.ResourceManager.IgnoreCase = True
        GaldeNor.My.Resources.Multilenguaje.Culture = cultura
        GaldeNor.MDeclaracionesGlobales.VersionSistemaAutomatico = True
        ' A False result from checkConfig stops the run before any folder or log is made, with the
        ' settings path as the message.
        If Not CBool(Programa("checkConfig", ajustes)) Then Throw New InvalidDataException(ajustes)
        Dim analisis = GaldeNor.Program._analysis
        analisis.ProcessType = tipo
        analisis.pIni = pIni
        analisis.pTot = pTot
        ' The log file is created inside ResultsPath, so the folder must exist before the logger
        ' is built.
        Directory.CreateDirectory(analisis.ResultsPath)
        ' The log name holds the job type and chunk start, so the two LC chunks of one settings
        ' file write separate logs.
        Log.Logger = New LoggerConfiguration().WriteTo.File(Path.Combine(analisis.ResultsPath, $"rcore_rh_{tipo}_{pIni}.log")).CreateLogger()
        Try
            GaldeNor.MDeclaracionesGlobales.systemPath = analisis.SystemPath
            GaldeNor.MDeclaracionesGlobales.cutoffdate = analisis.CutOffDate
            ' loadHazard runs only after systemPath and cutoffdate are set from the settings, and
            ' before any job type.
            Programa("loadHazard")
            GaldeNor.MDeclaracionesGlobales.bArchivoResultadosUbicacion = True
            Select Case tipo
                Case "L"
                    ' As Main does, a load that returns False stops the job before anything is saved.
                    If False.Equals(Programa("LoadPortfolio")) Then Throw New InvalidDataException("LoadPortfolio")
                    Programa("savePolicies")
                    Programa("savePortfolio")
                    Programa("EscribeArchivoErrores")
                Case "LC"
                    ' LC, LS and esc load the .bin files that an earlier L run saved into
                    ' ResultsPath, so an L run must precede them.
                    Programa("loadPoliciesBin")
                    Programa("loadPortfolioBin")
                    ' Seven elements, indices 0 to 6, one per hazard number, since hazard files
                    ' run from 3 to 6.
                    Dim AS_ESC(6) As Short
                    ' False and 0 differ from the esc branch, which passes True and -1 with one
                    ' slot set.
                    Programa("EvaluacionPeligros", False, AS_ESC, CShort(0))
                Case "LS"
                    Programa("loadPoliciesBin")
                    Programa("loadPortfolioBin")
                    Dim AS_ESC(6) As Short
                    Programa("Results", False, AS_ESC, CShort(0))
                    Programa("EscribeResultadosProcAutXML")
                    Programa("GuardarProyectoRH_Mex", Path.Combine(analisis.ResultsPath, GaldeNor.My.Resources.Multilenguaje.ProyectoResultado))
                Case "esc"
                    Programa("loadPoliciesBin")
                    Programa("loadPortfolioBin")
                    Dim AS_ESC(6) As Short
                    ' The scenario type from the settings both indexes the array and is written
                    ' into that slot, e.g. a type of 5 sets AS_ESC(5) = 5 and leaves the other
                    ' slots at 0.
                    Dim tipoEscenario = CInt(Programa("getSceneraioType"))
                    AS_ESC(tipoEscenario) = CShort(tipoEscenario)
                    Programa("EvaluacionPeligros", True, AS_ESC, CShort(-1))
            End Select
        Finally
            ' Flushing in Finally releases the log file even when a job throws, before the domain
            ' is unloaded.
            Log.CloseAndFlush()
        End Try
    End Sub

    ''' <summary>First value of a query on a SQLite file (the stand-in's Access files).</summary>
    Public Function Consulta(archivo As String, sql As String) As Object
        ' Using closes the connection before the value is returned, so the file is not left open.
        Using con As New SqliteConnection("Data Source=" & archivo)
            con.Open()
            Return New SqliteCommand(sql, con).ExecuteScalar()
        End Using
    End Function
End Class

<Collection("GaldeNor")>
Public Class GaldeNorTrabajosTests

    ''' <summary>The program's output folder, where System/ and Ejemplo/ ship.</summary>
    Private Shared ReadOnly Programa As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Rooted paths, such as temp copies made by a test, pass through unchanged; bare names resolve
    ''' into the Ejemplo folder of the output directory.
    ''' </summary>
    Friend Shared Function Ejemplo(nombre As String) As String
        Return If(Path.IsPathRooted(nombre), nombre, Path.Combine(Programa, "Ejemplo", nombre))
    End Function

    Private Shared Function Json(texto As String) As String
        ' Only backslashes are doubled, so that Windows paths stay valid JSON strings.
        Return """" & texto.Replace("\", "\\") & """"
    End Function

    ''' <summary>A fresh results folder with a settings file for the sample portfolios given.</summary>
    Friend Shared Function Ajustes(escenario As String, ParamArray carteras() As (Tipo As Integer, Archivo As String)) As String
        ' Each settings file gets its own GUID folder, which also serves as ResultsPath, so all
        ' outputs land beside ajustes.json, where Salida looks for them.
        Dim carpeta = Path.Combine(Path.GetTempPath(), $"galdenor_{Guid.NewGuid():N}")
        Directory.CreateDirectory(carpeta)
        ' Each (Tipo, Archivo) pair becomes a JSON object with Type and FileName, the file name
        ' resolved through Ejemplo; the pairs are joined by commas into the array.
        Dim lista = String.Join(",", carteras.Select(Function(c) $"{{""Type"":{c.Tipo},""FileName"":{Json(Ejemplo(c.Archivo))}}}"))
        Dim archivo = Path.Combine(carpeta, "ajustes.json")
        ' A Nothing scenario is written as an empty string, while jobs other than esc leave
        ' Scenario unused.
        File.WriteAllText(archivo, $"{{""CutOffDate"":""2024-06-30T00:00:00"",""Portfolios"":[{lista}],""ResultsPath"":{Json(carpeta)}," &
                                   $"""SystemPath"":{Json(Programa)},""Scenario"":{Json(If(escenario Is Nothing, "", Ejemplo(escenario)))}}}")
        Return archivo
    End Function

    ''' <summary>Calls the executor in an application domain of its own, as a fresh SistemaR.exe would run.</summary>
    Friend Shared Function EnDominio(Of T)(accion As Func(Of GaldeNorEjecutor, T)) As T
        ' Mono crashes when a domain sets up OpenXml's SpreadsheetDocument after another domain that
        ' did so was unloaded, unless this domain did it first.
        RuntimeHelpers.RunClassConstructor(GetType(SpreadsheetDocument).TypeHandle)
        ' Without shadow copies, so that SQLite finds its native library beside its assembly.
        Dim preparacion = AppDomain.CurrentDomain.SetupInformation
        ' The new domain copies the current domain's setup, including its base directory, and
        ' changes only shadow copying.
        preparacion.ShadowCopyFiles = "false"
        ' Each run gets a fresh domain, so module state left by one job never reaches the next.
        Dim dominio = AppDomain.CreateDomain("GaldeNor", Nothing, preparacion)
        Try
            ' GaldeNorEjecutor derives from MarshalByRefObject, so the unwrapped object is a proxy
            ' and Ejecuta runs inside the new domain.
            Return accion(CType(dominio.CreateInstanceAndUnwrap(GetType(GaldeNorEjecutor).Assembly.FullName, GetType(GaldeNorEjecutor).FullName), GaldeNorEjecutor))
        Finally
            ' Unloading in Finally drops the domain's module state even when the job throws; the
            ' exception still reaches the caller.
            AppDomain.Unload(dominio)
        End Try
    End Function

    ''' <summary>
    ''' By default a single chunk of one is used, e.g. pIni 1 of pTot 1.
    ''' </summary>
    Friend Shared Sub Corre(ajustes As String, tipo As String, Optional pIni As Integer = 1, Optional pTot As Integer = 1, Optional resultadosOED As Boolean = False)
        EnDominio(Function(e)
                      e.Ejecuta(ajustes, tipo, pIni, pTot, resultadosOED)
                      Return True
                  End Function)
    End Sub

    Friend Shared Function Salida(ajustes As String, nombre As String) As String
        ' Output files sit in the folder of the settings file, since Ajustes makes that folder
        ' ResultsPath.
        Return Path.Combine(Path.GetDirectoryName(ajustes), nombre)
    End Function

    ''' <summary>Value of row ID of a results XML written by the program (Valores.xml, Resultados.xml).</summary>
    Friend Shared Function ValorXml(archivo As String, id As Integer) As Double
        Dim ds As New DataSet()
        ds.ReadXml(archivo)
        ' DataSet.ReadXml infers the columns as strings, so the ID is compared as quoted text;
        ' only the first match is read, and a missing ID throws IndexOutOfRangeException.
        Return CDbl(ds.Tables(0).Select($"ID = '{id}'")(0)("Valor"))
    End Function

    ''' <summary>The two leading Int32 of a chunk file (hazard, chunk) and its RES_PEL.</summary>
    Friend Shared Function Trozo(archivo As String) As (Peligro As Integer, Inicio As Integer, Res As Object)
        Using fs As New FileStream(archivo, FileMode.Open, FileAccess.Read)
            ' The reader is not disposed and so leaves the stream open; after the two Int32 the
            ' formatter goes on reading at byte 8.
            Dim br As New BinaryReader(fs)
            Dim peligro = br.ReadInt32()
            Dim inicio = br.ReadInt32()
            Return (peligro, inicio, New BinaryFormatter().Deserialize(fs))
        End Using
    End Function

    Friend Shared Sub CargaYTrozos(ajustes As String)
        ' L saves the .bin files first; each LC run then evaluates one of two chunks, each in its
        ' own domain.
        Corre(ajustes, "L")
        Corre(ajustes, "LC", 1, 2)
        Corre(ajustes, "LC", 2, 2)
    End Sub

    <Theory>
    <InlineData("cartera.xml", 4)>
    <InlineData("cartera.sqlite", 5)>
    <InlineData("cartera.accdb", 5)>
    Public Sub L_IndividualPortfolio_SavesBuildings_ReportsErrorsAndWarnings(cartera As String, registros As Integer)
        ' XML has four records and the other two formats five, the fifth in error, so the error
        ' count is registros − 4: 0 or 1.
        Dim a = Ajustes(Nothing, (1, cartera))
        Corre(a, "L")

        Assert.True(File.Exists(Salida(a, "portfolioData.bin")))
        Assert.True(File.Exists(Salida(a, "buildings.bin")))
        Dim reporte = File.ReadAllText(Salida(a, "Archivo de Errores.txt"))
        Assert.Contains($"Número de registros:{registros}", reporte)
        ' Record 5 (SQLite and Access samples) has an unknown use; record 4 names another state
        ' than its postal code's.
        Assert.Contains($"Ubicaciones no evaluadas por errores:{registros - 4}", reporte)
        ' The use-out-of-limits message appears exactly when there are five records.
        Assert.Equal(registros = 5, reporte.Contains("El valor de 'USO_INMUEBLE' está fuera de límites"))
        Assert.Contains("El código postal pertenece a un estado diferente al especificado", reporte)
        ' Four buildings of 1,000,000 + 500,000 + 200,000 each.
        Assert.Equal(6800000.0, ValorXml(Salida(a, "Valores.xml"), 1))
    End Sub

    <Fact>
    Public Sub L_XmlPortfolioWithARecordInError_StopsWithoutSavingThePortfolio()
        ' The XML loader stops at a record in error (here an unknown use): the job saves no portfolio.
        Dim doc = XDocument.Load(Ejemplo("cartera.xml"))
        ' Only the first RRC1 element of the sample is changed.
        doc.Root.Element("RRC1").Element("USO_INMUEBLE").Value = "99"
        Dim xml = Path.Combine(Path.GetTempPath(), $"galdenor_{Guid.NewGuid():N}.xml")
        doc.Save(xml)
        Dim a = Ajustes(Nothing, (1, xml))

        ' The exception crosses back from the job's domain; Ejecuta throws before its
        ' EscribeArchivoErrores call, yet the report is still read below.
        Assert.ThrowsAny(Of Exception)(Sub() Corre(a, "L"))
        Assert.Contains("El valor de 'USO_INMUEBLE' está fuera de límites", File.ReadAllText(Salida(a, "Archivo de Errores.txt")))
        Assert.False(File.Exists(Salida(a, "buildings.bin")))
    End Sub

    <Theory>
    <InlineData("CODIGO_POSTAL = ''", "El valor de 'CODIGO_POSTAL' está fuera de límites")>
    <InlineData("FECHA_INICIO = NULL", "El campo 'FECHA_INICIO' está vacío")>
    Public Sub L_SQLiteRecordWithAnEmptyField_IsListedInError_AndTheOthersLoad(cambio As String, mensaje As String)
        ' The SQLite sample (record 5 in error) with record 1 changed.
        Dim sqlite = Path.Combine(Path.GetTempPath(), $"galdenor_{Guid.NewGuid():N}.sqlite")
        File.Copy(Ejemplo("cartera.sqlite"), sqlite)
        ' Pooling=False closes the file for real when the connection is disposed, before the job
        ' reads the copy in another domain.
        Using con As New SqliteConnection("Data Source=" & sqlite & ";Pooling=False")
            con.Open()
            Call New SqliteCommand($"UPDATE RRC1 SET {cambio} WHERE NUM_REGISTRO = 1", con).ExecuteNonQuery()
        End Using
        Dim a = Ajustes(Nothing, (1, sqlite))
        Corre(a, "L")

        Dim reporte = File.ReadAllText(Salida(a, "Archivo de Errores.txt"))
        ' Two records in error: the changed record 1 and the sample's record 5, so three of the
        ' five load.
        Assert.Contains("Ubicaciones no evaluadas por errores:2", reporte)
        Assert.Contains(mensaje, reporte)
        Assert.Equal(3 * 1700000.0, ValorXml(Salida(a, "Valores.xml"), 1))
    End Sub

    <Fact>
    Public Sub L_CollectiveSQLite_LoadsBothPolicies()
        ' Declared types VARCHAR(50) and DATETIME, layers stored highest first.
        Dim a = Ajustes(Nothing, (2, "cartera_colectiva.sqlite"))
        Corre(a, "L")

        Dim reporte = File.ReadAllText(Salida(a, "Archivo de Errores.txt"))
        Assert.Contains("Ubicaciones no evaluadas por errores:0", reporte)
        ' Three POL-C01 buildings of 1,700,000 and two POL-C02 buildings of 17,000,000, the same
        ' policies checked by the per-location rows in the next tests.
        Assert.Equal(3 * 1700000.0 + 2 * 17000000.0, ValorXml(Salida(a, "Valores.xml"), 1))
    End Sub

    <Fact>
    Public Sub L_OedAccountAndLocations_LoadTheCollectivePolicy()
        ' Types 7 and 8 are given as two portfolios in one settings file and loaded together by
        ' one L run.
        Dim a = Ajustes(Nothing, (7, "cuenta_oed.csv"), (8, "ubicaciones_oed.csv"))
        Corre(a, "L")

        Dim reporte = File.ReadAllText(Salida(a, "Archivo de Errores.txt"))
        ' Both locations of the account (1,000,000 + 500,000 + 200,000 each).
        Assert.Contains("Número de registros:2", reporte)
        Assert.Contains("Ubicaciones no evaluadas por errores:0", reporte)
        Assert.Contains("El campo 'Retencion' debe estar vacío en el renglón que tiene el menor límite máximo", reporte)
        Assert.Equal(2 * 1700000.0, ValorXml(Salida(a, "Valores.xml"), 1))
    End Sub

    <Fact>
    Public Sub L_OedAccountWithoutItsLocations_ReportsThePolicyWithoutRecords()
        ' The sample locations under another account number.
        Dim ubicaciones = Path.Combine(Path.GetTempPath(), $"galdenor_ubicaciones_{Guid.NewGuid():N}.csv")
        ' Every occurrence of the account number in the locations file is replaced, so no location
        ' matches the account.
        File.WriteAllText(ubicaciones, File.ReadAllText(Ejemplo("ubicaciones_oed.csv")).Replace("POL-O01", "POL-O99"))
        Dim a = Ajustes(Nothing, (7, "cuenta_oed.csv"), (8, ubicaciones))
        Corre(a, "L")

        Dim reporte = File.ReadAllText(Salida(a, "Archivo de Errores.txt"))
        Assert.Contains("Esta póliza no tiene ningún registro en la tabla donde están las carteras", reporte)
        ' With no matching location, nothing is insured, and the value with ID 1 is 0.
        Assert.Equal(0.0, ValorXml(Salida(a, "Valores.xml"), 1))
    End Sub

    <Fact>
    Public Sub LC_TwoChunks_SplitTheScenariosOfEachHazard()
        Dim a = Ajustes(Nothing, (1, "cartera.xml"))
        CargaYTrozos(a)

        For peligro = 3 To 6
            For inicio = 1 To 2
                ' Each chunk file is named pRH{hazard}_{chunk start}.rhb, and its two leading
                ' Int32 must repeat those numbers.
                Dim t = Trozo(Salida(a, $"pRH{peligro}_{inicio}.rhb"))
                Assert.Equal((peligro, inicio), (t.Peligro, t.Inicio))
            Next
        Next
        ' Hail has 24 scenarios: chunk 1 evaluates 1 to 12, chunk 2 evaluates 13 to 24.
        Dim primero = Trozo(Salida(a, "pRH4_1.rhb")).Res
        Dim segundo = Trozo(Salida(a, "pRH4_2.rhb")).Res
        ' EsceTotal is read per scenario number, from 1 to 24; the first chunk holds losses only
        ' in 1 to 12, and the second only in 13 to 24.
        Assert.True(Enumerable.Range(1, 12).Sum(Function(k) CDbl(primero.EsceTotal(k).EP)) > 0)
        Assert.Equal(0.0, Enumerable.Range(13, 12).Sum(Function(k) CDbl(primero.EsceTotal(k).EP)))
        Assert.Equal(0.0, Enumerable.Range(1, 12).Sum(Function(k) CDbl(segundo.EsceTotal(k).EP)))
        Assert.True(Enumerable.Range(13, 12).Sum(Function(k) CDbl(segundo.EsceTotal(k).EP)) > 0)
    End Sub

    <Fact>
    Public Sub LC_CollectivePortfolio_KeepsEachBuildingsLossUnderItsOwnNumber()
        Dim a = Ajustes(Nothing, (2, "cartera_colectiva.sqlite"))
        Corre(a, "L")
        ' One chunk of one covers every scenario, so the per-location file holds all five
        ' buildings.
        Corre(a, "LC", 1, 1)

        ' POL-C02 (buildings 4 and 5) sets the largest losses; its buildings must hold them.
        Dim filas = File.ReadAllLines(Salida(a, "Resultados por ubicación.res")).Skip(1).
            Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).ToList()
        ' The second field of each row is the policy, in load order, so rows 4 and 5 (indexes 3
        ' and 4) belong to POL-C02.
        Assert.Equal({"POL-C01", "POL-C01", "POL-C01", "POL-C02", "POL-C02"}, filas.Select(Function(f) f(1)))
        ' Field 13 is the total loss, written with a dollar sign and thousands commas; both are
        ' stripped before parsing with the invariant culture.
        Dim perdidaTotal = filas.Select(Function(f) Double.Parse(f(13).Trim("$"c).Replace(",", ""), CultureInfo.InvariantCulture)).ToList()
        Assert.True(perdidaTotal(3) > 0 AndAlso perdidaTotal(4) > 0)
    End Sub

    <Fact>
    Public Sub LC_FullyCededPortfolio_GivesARetainedRateOfZero()
        ' The sample's individual portfolio with nothing retained.
        Dim sqlite = Path.Combine(Path.GetTempPath(), $"galdenor_cedida_{Guid.NewGuid():N}.sqlite")
        File.Copy(Ejemplo("cartera.sqlite"), sqlite)
        Using con As New SqliteConnection("Data Source=" & sqlite & ";Pooling=False")
            con.Open()
            ' Setting PORCENTAJE_RETENCION to 0 for every record leaves no retained value on any
            ' building.
            Call New SqliteCommand("UPDATE RRC1 SET PORCENTAJE_RETENCION = 0", con).ExecuteNonQuery()
        End Using
        Dim a = Ajustes(Nothing, (1, sqlite))
        Corre(a, "L")
        Corre(a, "LC", 1, 1)

        ' Column 10 is the retained premium per thousand of the retained value.
        Dim filas = File.ReadAllLines(Salida(a, "Resultados por ubicación.res")).Skip(1).
            Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).ToList()
        Assert.NotEmpty(filas)
        ' The field is compared as text, so any other formatting of zero also fails.
        Assert.All(filas, Sub(f) Assert.Equal("0.000", f(10)))
    End Sub

    <Fact>
    Public Sub LS_AddsTheChunks_AndWritesTheReportsAndTheProject()
        Dim a = Ajustes(Nothing, (1, "cartera.xml"))
        CargaYTrozos(a)
        ' LS sums the four chunk files of each hazard left by CargaYTrozos; it needs both LC runs
        ' to be done first.
        Corre(a, "LS")

        ' The total premium is the sum of the annual premiums of every hazard and chunk.
        Dim primas = 0.0
        For Each archivo In Directory.GetFiles(Path.GetDirectoryName(a), "pRH*.rhb")
            ' Reading RES_PEL members late-bound through Object needs Option Strict Off in this
            ' file.
            primas += CDbl(Trozo(archivo).Res.PPAnual.Total)
        Next
        Dim prima = ValorXml(Salida(a, "Resultados.xml"), 1)
        Assert.True(prima > 0)
        ' The comparison is rounded to six decimal places, since the two sums may add in a
        ' different order.
        Assert.Equal(primas, prima, 6)
        Assert.True(ValorXml(Salida(a, "Resultados.xml"), 2) <= prima)

        ' PML grows with the return period; the "PML" result is the sixth period's.
        Dim pml As New DataSet()
        pml.ReadXml(Salida(a, "PML.xml"))
        ' Each PML row is taken as a pair of its return period TR and its Total, in file order.
        Dim periodos = pml.Tables("PML").Rows.Cast(Of DataRow)().Select(Function(r) (TR:=CInt(r("TR")), Total:=CDbl(r("Total")))).ToList()
        Assert.Equal(7, periodos.Count)
        For k = 1 To 6
            ' Each of the seven rows must have a longer period than the one before, and a total no
            ' smaller.
            Assert.True(periodos(k).TR > periodos(k - 1).TR AndAlso periodos(k).Total >= periodos(k - 1).Total)
        Next
        ' Index 5 is the sixth period, whose Total must equal the value with ID 3 of
        ' Resultados.xml.
        Assert.Equal(periodos(5).Total, ValorXml(Salida(a, "Resultados.xml"), 3), 6)

        ' One line a scenario of the four hazards (20 + 24 + 24 + 20) under the header.
        Assert.Equal(1 + 88, File.ReadAllLines(Salida(a, "Archivo fuentes Total.csv")).Count(Function(l) l.Length > 0))
        Assert.True(File.Exists(Salida(a, "Archivo fuentes Retenido.csv")))
        Assert.True(File.Exists(Salida(a, "Archivo fuentes GroundUp.csv")))
        Assert.True(File.Exists(Salida(a, "ERNFTSE.dat")))

        Using libro = SpreadsheetDocument.Open(Salida(a, "Resultados Generales.xlsx"), False)
            Dim hoja = libro.WorkbookPart.WorksheetParts.First().Worksheet
            ' Cells are found by their A1 reference; a reference missing from the sheet makes
            ' First throw.
            Dim celda = Function(r As String) hoja.Descendants(Of Cell)().First(Function(c) c.CellReference.Value = r).CellValue.Text
            Assert.Equal(6800000.0, Double.Parse(celda("D22"), CultureInfo.InvariantCulture))
            Assert.Equal(prima, Double.Parse(celda("D23"), CultureInfo.InvariantCulture), 6)
        End Using

        ' The project (.resrh, in the OleDb stand-in's format) holds the hazard premiums and totals.
        Dim consulta = Function(sql As String) EnDominio(Function(e) e.Consulta(Salida(a, "ProyectoResultado.resrh"), sql))
        Assert.Equal(prima, CDbl(consulta("SELECT PPAnualTot FROM TBPerdidaPeligro WHERE NumId = 0")), 6)
        Assert.Equal(6800000.0, CDbl(consulta("SELECT Val_Aseg_Total FROM TBDatosAdicionales")))
    End Sub

    <Theory>
    <InlineData("escenario.est", 3)>
    <InlineData("escenario.esi", 5)>
    <InlineData("escenario.esh", 6)>
    Public Sub Esc_EvaluatesTheScenarioFileOfItsHazard(escenario As String, peligro As Integer)
        ' The scenario file is given in the settings; the esc job takes the hazard from it, not
        ' from the test.
        Dim a = Ajustes(escenario, (1, "cartera.xml"))
        Corre(a, "L")
        Corre(a, "esc")

        Dim t = Trozo(Salida(a, $"pRH{peligro}_1.rhb"))
        Assert.Equal((peligro, 1), (t.Peligro, t.Inicio))
        Assert.Equal(1, CInt(t.Res.NESC))
        ' A header plus one row for each of the four buildings of cartera.xml.
        Assert.Equal(5, File.ReadAllLines(Salida(a, "Resultados por ubicación.res")).Count(Function(l) l.Length > 0))
    End Sub

    <Fact>
    Public Sub Esc_HurricaneFileWithTwoScenarios_GivesTheLossOfItsFirst()
        ' The sample's hurricane file with its heights and variances given twice: the wind grids
        ' follow every height and variance block.
        Dim esh = File.ReadAllBytes(Ejemplo("escenario.esh"))
        ' The Int32 at byte 4 is npc, and the blocks start at cabeza; e.g. npc = 10 gives cabeza =
        ' 88, and each block is 40 bytes.
        Dim npc = BitConverter.ToInt32(esh, 4), cabeza = 8 + 8 * npc
        Dim dos = Path.Combine(Path.GetTempPath(), $"galdenor_{Guid.NewGuid():N}.esh")
        Using bw As New BinaryWriter(File.Create(dos))
            ' A 2 replaces the file's leading Int32; the rest of the header is copied from byte 4
            ' on.
            bw.Write(2)
            bw.Write(esh, 4, cabeza - 4)
            bw.Write(esh, cabeza, 4 * npc)
            bw.Write(esh, cabeza, 4 * npc)
            bw.Write(esh, cabeza + 4 * npc, 4 * npc)
            ' The variance block is written a second time, followed by everything after it in the
            ' original file.
            bw.Write(esh, cabeza + 4 * npc, esh.Length - cabeza - 4 * npc)
        End Using

        Dim perdida = Function(escenario As String)
                          Dim a = Ajustes(escenario, (1, "cartera.xml"))
                          Corre(a, "L")
                          Corre(a, "esc")
                          Return CDbl(Trozo(Salida(a, "pRH6_1.rhb")).Res.EsceTotal(1).EP)
                      End Function
        Dim una = perdida("escenario.esh")
        Assert.True(una > 0)
        ' Both files must give the same loss for scenario 1, to six decimal places.
        Assert.Equal(una, perdida(dos), 6)
    End Sub

    <Fact>
    Public Sub EventFile_TideAndWindFlags_WriteARowForEachScenario()
        Dim per(6) As GaldeNor.modTiposComunes.RES_PEL, banderas(6) As Boolean
        For pel = 1 To 2
            ' Only hazards 1 and 2 are given two scenarios and a raised flag; elements 0 and 3 to
            ' 6 stay empty and unflagged.
            per(pel).Initialize(2)
            per(pel).NESC = 2
            banderas(pel) = True
        Next
        Dim archivo = Path.Combine(Path.GetTempPath(), $"galdenor_eventos_{Guid.NewGuid():N}.csv")
        GaldeNor.modComunes.EscribeArchivoEventos(archivo, per, banderas)

        ' Two hazards with two scenarios each give four rows after the header, whose first fields
        ' run 1, 1, 2, 2.
        Assert.Equal({"1", "1", "2", "2"}, File.ReadAllLines(archivo).Skip(1).Where(Function(l) l.Length > 0).Select(Function(l) l.Split(","c)(0)))
    End Sub

    <Fact>
    Public Sub GeneralResultsXls_MissingTemplate_TellsTheCaller()
        ' This test runs in the test domain itself, not through EnDominio, so the shared
        ' systemPath is saved here and restored in Finally.
        Dim sistema = GaldeNor.MDeclaracionesGlobales.systemPath
        GaldeNor.MDeclaracionesGlobales.systemPath = Path.Combine(Path.GetTempPath(), $"galdenor_{Guid.NewGuid():N}")
        Try
            ' An IOException, or any type derived from it, must come from the missing template
            ' folder.
            Assert.ThrowsAny(Of IOException)(
                Sub() GaldeNor.modComunes.EscribeArchivoResultadosGeneralesXls(Path.GetTempFileName(), New GaldeNor.modTiposComunes.RES_PEL()))
        Finally
            GaldeNor.MDeclaracionesGlobales.systemPath = sistema
        End Try
    End Sub

End Class
