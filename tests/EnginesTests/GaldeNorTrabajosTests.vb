Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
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

    Private Shared Function Programa(nombre As String, ParamArray args() As Object) As Object
        Dim metodo = GetType(GaldeNor.Program).GetMethod(nombre, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        Try
            Return metodo.Invoke(Nothing, args)
        Catch ex As TargetInvocationException
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Return Nothing
        End Try
    End Function

    Public Sub Ejecuta(ajustes As String, tipo As String, pIni As Integer, pTot As Integer)
        Dim cultura = New CultureInfo("es-MX")
        Thread.CurrentThread.CurrentCulture = cultura
        Thread.CurrentThread.CurrentUICulture = cultura
        GaldeNor.My.Resources.Multilenguaje.ResourceManager.IgnoreCase = True
        GaldeNor.My.Resources.Multilenguaje.Culture = cultura
        GaldeNor.MDeclaracionesGlobales.VersionSistemaAutomatico = True
        If Not CBool(Programa("checkConfig", ajustes)) Then Throw New InvalidDataException(ajustes)
        Dim analisis = GaldeNor.Program._analysis
        analisis.ProcessType = tipo
        analisis.pIni = pIni
        analisis.pTot = pTot
        Directory.CreateDirectory(analisis.ResultsPath)
        Log.Logger = New LoggerConfiguration().WriteTo.File(Path.Combine(analisis.ResultsPath, $"rcore_rh_{tipo}_{pIni}.log")).CreateLogger()
        Try
            GaldeNor.MDeclaracionesGlobales.systemPath = analisis.SystemPath
            GaldeNor.MDeclaracionesGlobales.cutoffdate = analisis.CutOffDate
            Programa("loadHazard")
            GaldeNor.MDeclaracionesGlobales.bArchivoResultadosUbicacion = True
            Select Case tipo
                Case "L"
                    Programa("LoadPortfolio")
                    Programa("savePolicies")
                    Programa("savePortfolio")
                    Programa("EscribeArchivoErrores")
                Case "LC"
                    Programa("loadPoliciesBin")
                    Programa("loadPortfolioBin")
                    Dim AS_ESC(6) As Short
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
                    Dim tipoEscenario = CInt(Programa("getSceneraioType"))
                    AS_ESC(tipoEscenario) = CShort(tipoEscenario)
                    Programa("EvaluacionPeligros", True, AS_ESC, CShort(-1))
            End Select
        Finally
            Log.CloseAndFlush()
        End Try
    End Sub
End Class

<Collection("GaldeNor")>
Public Class GaldeNorTrabajosTests

    ''' <summary>The program's output folder: System/ and Ejemplo/ ship there.</summary>
    Private Shared ReadOnly Programa As String = AppDomain.CurrentDomain.BaseDirectory

    Private Shared Function Ejemplo(nombre As String) As String
        Return Path.Combine(Programa, "Ejemplo", nombre)
    End Function

    ''' <summary>Writes a settings file for a fresh results folder and returns its path.</summary>
    Private Shared Function Ajustes(resultados As String, escenario As String, ParamArray carteras() As (Tipo As Integer, Archivo As String)) As String
        Directory.CreateDirectory(resultados)
        Dim lista = String.Join(",", carteras.Select(Function(c) $"{{""Type"":{c.Tipo},""FileName"":{Json(Ejemplo(c.Archivo))}}}"))
        Dim archivo = Path.Combine(resultados, "ajustes.json")
        File.WriteAllText(archivo, $"{{""CutOffDate"":""2024-06-30T00:00:00"",""Portfolios"":[{lista}],""ResultsPath"":{Json(resultados)}," &
                                   $"""SystemPath"":{Json(Programa)},""Scenario"":{Json(If(escenario Is Nothing, "", Ejemplo(escenario)))}}}")
        Return archivo
    End Function

    Private Shared Function Json(texto As String) As String
        Return """" & texto.Replace("\", "\\") & """"
    End Function

    Private Shared Function Resultados(nombre As String) As String
        Dim carpeta = Path.Combine(Path.GetTempPath(), $"galdenor_{nombre}_{Guid.NewGuid():N}")
        Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    Friend Shared Sub Corre(ajustes As String, tipo As String, Optional pIni As Integer = 1, Optional pTot As Integer = 1)
        ' Without shadow copies, so that SQLite finds its native library beside its assembly.
        Dim preparacion = AppDomain.CurrentDomain.SetupInformation
        preparacion.ShadowCopyFiles = "false"
        Dim dominio = AppDomain.CreateDomain("GaldeNor_" & tipo, Nothing, preparacion)
        Try
            Dim ejecutor = CType(dominio.CreateInstanceAndUnwrap(GetType(GaldeNorEjecutor).Assembly.FullName, GetType(GaldeNorEjecutor).FullName), GaldeNorEjecutor)
            ejecutor.Ejecuta(ajustes, tipo, pIni, pTot)
        Finally
            AppDomain.Unload(dominio)
        End Try
    End Sub

    <Fact>
    Public Sub L_XmlPortfolio()
        Dim carpeta = Resultados("L_xml")
        Corre(Ajustes(carpeta, Nothing, (1, "cartera.xml")), "L")
        Dim errores = File.ReadAllText(Path.Combine(carpeta, "Archivo de Errores.txt"))
        Console.WriteLine(errores)
        Assert.True(File.Exists(Path.Combine(carpeta, "portfolioData.bin")))
        Assert.True(File.Exists(Path.Combine(carpeta, "buildings.bin")))
    End Sub


    <Fact>
    Public Sub Tmp_Esc()
        For Each esc In {"escenario.est", "escenario.esi", "escenario.esh"}
            Dim carpeta = Resultados("esc")
            Dim a = Ajustes(carpeta, esc, (1, "cartera.xml"))
            Corre(a, "L")
            Try
                Corre(a, "esc")
            Catch ex As Exception
                Console.WriteLine(esc & ": " & ex.ToString())
            End Try
            Console.WriteLine(esc & " " & String.Join(" ", Directory.GetFiles(carpeta).Select(Function(f) Path.GetFileName(f) & ":" & New FileInfo(f).Length)))
        Next
    End Sub

    <Fact>
    Public Sub Tmp_Otros()
        For Each c In {(1, "cartera.sqlite"), (2, "cartera_colectiva.sqlite")}
            Dim carpeta = Resultados("L_tmp")
            Try
                Corre(Ajustes(carpeta, Nothing, c), "L")
            Catch ex As Exception
                Console.WriteLine(c.Item2 & ": " & ex.ToString())
            End Try
            Console.WriteLine(String.Join(" ", Directory.GetFiles(carpeta).Select(Function(f) Path.GetFileName(f))))
        Next
        Dim oed = Resultados("L_tmp")
        Try
            Corre(Ajustes(oed, Nothing, (7, "cuenta_oed.csv"), (8, "ubicaciones_oed.csv")), "L")
        Catch ex As Exception
            Console.WriteLine("oed: " & ex.ToString())
        End Try
        Console.WriteLine(String.Join(" ", Directory.GetFiles(oed).Select(Function(f) Path.GetFileName(f))))
    End Sub

    <Fact>
    Public Sub LC_Tmp()
        Dim carpeta = Resultados("LC")
        Dim a = Ajustes(carpeta, Nothing, (1, "cartera.xml"))
        Corre(a, "L")
        Corre(a, "LC", 1, 2)
        Corre(a, "LC", 2, 2)
        Corre(a, "LS")
        For Each f In Directory.GetFiles(carpeta)
            Console.WriteLine(f & " " & New FileInfo(f).Length)
        Next
    End Sub

End Class
