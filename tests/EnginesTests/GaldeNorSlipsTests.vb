Imports System.Globalization
Imports System.IO
Imports GaldeNor.modTiposComunes
Imports Xunit
Imports T = EnginesTests.GaldeNorTrabajosTests

''' <summary>
''' Runs SistemaR.exe's jobs as GaldeNorEjecutor does, with the OEDResults option of the licence on:
''' Main sets VersionJalnoZo from it once the check has passed.
''' </summary>
Public Class GaldeNorEjecutorOED
    Inherits GaldeNorEjecutor

    Public Sub ConResultadosOED()
        GaldeNor.MDeclaracionesGlobales.VersionJalnoZo = True
    End Sub
End Class

''' <summary>
''' Part 028 (SistemaR.exe): the loads of several portfolio files and the sums of LS, over the
''' chunks and the hazards, through the jobs as Main runs them.
''' </summary>
<Collection("GaldeNor")>
Public Class GaldeNorSlipsTests

    Private Shared Sub CorreOED(ajustes As String, tipo As String, Optional pIni As Integer = 1, Optional pTot As Integer = 1)
        Dim preparacion = AppDomain.CurrentDomain.SetupInformation
        preparacion.ShadowCopyFiles = "false"
        Dim dominio = AppDomain.CreateDomain("GaldeNorOED", Nothing, preparacion)
        Try
            Dim e = CType(dominio.CreateInstanceAndUnwrap(GetType(GaldeNorEjecutorOED).Assembly.FullName, GetType(GaldeNorEjecutorOED).FullName), GaldeNorEjecutorOED)
            e.ConResultadosOED()
            e.Ejecuta(ajustes, tipo, pIni, pTot)
        Finally
            AppDomain.Unload(dominio)
        End Try
    End Sub

    ''' <summary>The rows of the fixed-width per-location file, split into their fields.</summary>
    Private Shared Function Ubicaciones(ajustes As String) As List(Of String())
        Return File.ReadAllLines(T.Salida(ajustes, "Resultados por ubicación.res")).Skip(1).Where(Function(l) l.Trim().Length > 0).
            Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).ToList()
    End Function

    Private Shared Function Moneda(texto As String) As Double
        Return Double.Parse(texto.Trim("$"c).Replace(",", ""), CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Csv(ajustes As String, nombre As String) As List(Of String())
        Return File.ReadAllLines(T.Salida(ajustes, nombre)).Where(Function(l) l.Length > 0).Select(Function(l) l.Split(","c)).ToList()
    End Function

    <Fact>
    Public Sub LC_TwoIndividualPortfolioFiles_EvaluateEachBuildingOnce()
        ' The second file holds the sample's buildings under another policy number.
        Dim segunda = Path.Combine(Path.GetTempPath(), $"galdenor_cartera2_{Guid.NewGuid():N}.xml")
        File.WriteAllText(segunda, File.ReadAllText(T.Ejemplo("cartera.xml")).Replace("POL-001", "POL-002"))
        Dim a = T.Ajustes(Nothing, (1, "cartera.xml"), (1, segunda))
        T.Corre(a, "L")
        T.Corre(a, "LC")

        Assert.Equal(Enumerable.Repeat("POL-001", 4).Concat(Enumerable.Repeat("POL-002", 4)), Ubicaciones(a).Select(Function(f) f(1)))
    End Sub

End Class
