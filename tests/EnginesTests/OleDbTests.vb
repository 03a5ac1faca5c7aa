Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Microsoft.Data.Sqlite
Imports Xunit

''' <summary>
''' The Access result project (.resrh) that part 028's job LS saves through CProyecto and part 008
''' reopens, on the OLE DB stand-in of stubs/OleDb: the project file is a SQLite file.
''' </summary>
<Collection("GaldeNor")>
Public Class OleDbTests
    Implements IDisposable

    ''' <summary>
    ''' Captured by the field initializer before the constructor body sets es-MX, so Dispose puts
    ''' back whatever culture the thread had; xUnit builds and disposes one instance per test.
    ''' </summary>
    Private ReadOnly _cultura As CultureInfo = Thread.CurrentThread.CurrentCulture

    Public Sub New()
        ' Main runs the jobs under es-MX; CProyecto picks its error tables by the culture's language.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.CurrentThread.CurrentCulture = _cultura
    End Sub

    ''' <summary>A copy of the empty project that job LS copies (System/ProyectoRH_Mex.sys), less the tables named.</summary>
    Private Shared Function ProyectoVacio(ParamArray sinTablas As String()) As String
        ' Each project is a fresh copy at a GUID-named temp path, so tests never write to the
        ' shipped empty project or to each other's files.
        Dim ruta = Path.Combine(Path.GetTempPath(), $"proyecto_{Guid.NewGuid():N}.resrh")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "System", "ProyectoRH_Mex.sys"), ruta)
        ' Pooling=False makes disposing the connection actually release the file, so CProyecto can
        ' open it afterwards.
        Using conexion As New SqliteConnection("Data Source=" & ruta & ";Pooling=False")
            conexion.Open()
            For Each tabla In sinTablas
                Using comando = conexion.CreateCommand()
                    ' Names are pasted into the SQL and come only from the test's own arguments;
                    ' with none given the copy is left whole.
                    comando.CommandText = "DROP TABLE " & tabla
                    comando.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return ruta
    End Function

    ''' <summary>The project as GuardarProyectoRH_Mex fills it at the end of job LS: two hazards, the first with three scenarios.</summary>
    Private Shared Function ProyectoConResultados(ruta As String) As GaldeNor.CProyecto
        ' NESC = 3 matches the three-element scenario arrays and the three frequencies below.
        Dim marea As New GaldeNor.RES_PEL With {.NESC = 3}
        marea.PPAnual.Total = 1500.5
        marea.PPAnual.Retenida = 700.25
        marea.PPDevengada.Total = 1200
        marea.PPNodevengada.Retenida = 33
        ' Scenario k has EP k / 4, Var k and B -k, so the read-back EP is 0.25, 0.5, 0.75 and B is
        ' -1, -2, -3.
        marea.EsceRetenido = Enumerable.Range(1, 3).Select(Function(k) New GaldeNor.DIST_PERDIDA With {.EP = k / 4, .Var = k, .B = -k}).ToArray()
        marea.EsceTotal = Enumerable.Range(1, 3).Select(Function(k) New GaldeNor.DIST_PERDIDA With {.EP = k * 10, .PP1 = 0.5}).ToArray()
        marea.Frec = {0.1, 0.01, 0.001}
        ' The second hazard sets only PPAnual.Total, leaving its scenario and frequency arrays
        ' Nothing, which the read-back checks as Null.
        Dim viento As New GaldeNor.RES_PEL
        viento.PPAnual.Total = 9

        Return New GaldeNor.CProyecto With {
            .sRutaProyecto = ruta,
            .pPerdidaPeligro = {marea, viento},
            .pTR = {100, 250, 1500},
            .pPML = {New GaldeNor.TIPO_PRIMAS With {.Total = 5000, .Retenida = 4000}, New GaldeNor.TIPO_PRIMAS With {.Total = 8000, .Retenida = 6000}},
            .pBanPel_G = {True, False},
            .pVal_Aseg_Total_G = 2000000.0,
            .pVal_Indem_Ret_G = 1500000.0,
            .pIndem_Ret_PC_G = 0.75,
            .RutaCarteraIndep = "/carteras/individual.sqlite",
            .RutaCarteraColect = "",
            .FechaCorte = "30/06/2024"}
    End Function

    <Fact>
    Public Sub ResultProject_SavedByCProyecto_ReadsBackTheSameResults()
        Dim ruta = ProyectoVacio()
        Dim guardado = ProyectoConResultados(ruta)
        guardado.guardarProyecto()
        guardado.cerrarConexion()

        ' Saving and closing come before a second instance, given only the path, loads the file,
        ' so the two share nothing but the file.
        Dim leido As New GaldeNor.CProyecto With {.sRutaProyecto = ruta}
        leido.cargarProyecto()
        leido.cerrarConexion()

        Dim perdidas = leido.pPerdidaPeligro
        Assert.Equal(2, perdidas.Length)
        Assert.Equal(1500.5, perdidas(0).PPAnual.Total)
        Assert.Equal(700.25, perdidas(0).PPAnual.Retenida)
        Assert.Equal(1200.0, perdidas(0).PPDevengada.Total)
        Assert.Equal(33.0, perdidas(0).PPNodevengada.Retenida)
        Assert.Equal(3, perdidas(0).NESC)
        ' The scenario blobs (zipped, bound as ? parameters) come back value by value.
        Assert.Equal({0.25, 0.5, 0.75}, perdidas(0).EsceRetenido.Select(Function(d) d.EP))
        Assert.Equal({-1.0, -2.0, -3.0}, perdidas(0).EsceRetenido.Select(Function(d) d.B))
        Assert.Equal({10.0, 20.0, 30.0}, perdidas(0).EsceTotal.Select(Function(d) d.EP))
        Assert.Equal({0.1, 0.01, 0.001}, perdidas(0).Frec)
        Assert.Equal(9.0, perdidas(1).PPAnual.Total)
        Assert.Null(perdidas(1).EsceRetenido)
        Assert.Null(perdidas(1).Frec)

        Assert.Equal({100.0, 250.0, 1500.0}, leido.pTR)
        Assert.Equal({5000.0, 8000.0}, leido.pPML.Select(Function(p) p.Total))
        Assert.Equal({4000.0, 6000.0}, leido.pPML.Select(Function(p) p.Retenida))
        Assert.Equal({True, False}, leido.pBanPel_G)
        Assert.Equal(2000000.0, leido.pVal_Aseg_Total_G)
        Assert.Equal(1500000.0, leido.pVal_Indem_Ret_G)
        Assert.Equal(0.75, leido.pIndem_Ret_PC_G)
        Assert.Equal("/carteras/individual.sqlite", leido.RutaCarteraIndep)
        Assert.Equal("30/06/2024", leido.FechaCorte)
    End Sub

    <Fact>
    Public Sub ResultProject_WithoutATable_FailsWithTheTablesError()
        ' TBTR is dropped from the copy, so saving finds one table missing.
        Dim proyecto = ProyectoConResultados(ProyectoVacio("TBTR"))
        ' ThrowsAny accepts any exception type; only the message is checked.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() proyecto.guardarProyecto())
        ' The connection is closed even though the save failed, before the message is examined.
        proyecto.cerrarConexion()
        Assert.StartsWith("ExcDB 13009:  -13004: (TBTR).", ex.Message)
    End Sub

End Class
