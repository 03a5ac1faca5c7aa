Imports System.IO
Imports Microsoft.Data.Sqlite
Imports R.ClasesVarias
Imports R.Evaluacion
Imports R.ResEvaluacion
Imports WELTEZO.LossFunctions
Imports Xunit

Public Class RCoreResEvaluacionTests

    <Fact>
    Public Sub PmlTableFollowsTheKnownScenarioLoss()
        RCoreDatos.Prepara()
        Dim d As String = Path.Combine(RCoreDatos.Carpeta, "pml_" & Guid.NewGuid().ToString("N"))
        Dim cartera = RCoreCarteraTests.CargaCartera(d, RCoreCarteraTests.Registro(1, 52))
        Dim ev As New CEvaluacion(RCoreDatos.Modelos, RCoreDatos.FechaCorte, AppDomain.CurrentDomain.BaseDirectory)
        ev.CalculaPerdidaTotal(cartera)
        Dim res As CResEvaluacion = ev("SISMO")
        ' one scenario of frequency 0.01 whose loss is 212 000 (84 800 retained): the annual premium is
        ' 0.01 of it; below 100 years nothing is exceeded that often, beyond it the whole loss is
        Assert.Equal(2120.0, res.Prima.Total, 3)
        Assert.Equal(848.0, res.Prima.Retenida, 3)
        Dim t As DataTable = res.generaTablaPML_numeric()
        Assert.Equal({50, 100, 200, 500, 1000, 1500, 2000, 2500, 4500}, t.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("TR"))).ToArray())
        Assert.Equal(0.0, CDbl(t.Rows(0)("Tot")))
        Assert.InRange(CDbl(t.Rows(1)("Tot")), 1.0, 211999.0)
        For i As Integer = 2 To t.Rows.Count - 1
            Assert.Equal(212000.0, CDbl(t.Rows(i)("Tot")), 0)
            Assert.Equal(84800.0, CDbl(t.Rows(i)("Ret")), 0)
        Next
        ' a loss below the scenario's is exceeded 0.01 times a year: once in 100 years
        Assert.Equal(100.0, res.generaPeriodoRetorno(100000.0, ClaseDePerdida.Total), 6)
    End Sub

    ''' The full general results of both writers with the non-valuable risks hidden: no G cell keeps a non-valuable figure
    <Fact>
    Public Sub FullResultsWithHiddenNonValuableRisksBlankTheirCells()
        RCoreDatos.Prepara()
        Dim d As String = Path.Combine(RCoreDatos.Carpeta, "cnsf_" & Guid.NewGuid().ToString("N"))
        Dim cartera = RCoreCarteraTests.CargaCartera(d, RCoreCarteraTests.Registro(1, 52))
        Dim ev As New CEvaluacion(RCoreDatos.Modelos, RCoreDatos.FechaCorte, AppDomain.CurrentDomain.BaseDirectory)
        ev.CalculaPerdidaTotal(cartera)
        Dim primas As New DatosRiesgosNoValuables.PrimaRiesgoNovaluables With {.mvarPrimaEmitidaTotal = 300.0, .mvarPrimaEmitidaRetenida = 75.0}
        Dim valores(13) As Double, cuentas() As Integer = {0, 1, 1, 1, 1}
        valores(0) = 1500000.0 : valores(1) = 1500000.0 : valores(2) = 600000.0 : valores(11) = 600000.0
        ' the template both writers copy (the OLE DB one from the program's folder): two sheets of 45 blank rows
        Dim bin As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "System", "ERNCVASEGCOMP.bin")
        Directory.CreateDirectory(Path.GetDirectoryName(bin))
        Using con As New SqliteConnection("Data Source=" & bin & ";Pooling=False")
            con.Open()
            Dim cmd = con.CreateCommand()
            For Each hoja In {"Resultados Generales", "Resultados Generales Completo"}
                cmd.CommandText = "DROP TABLE IF EXISTS """ & hoja & """; CREATE TABLE """ & hoja & """ (A TEXT, B TEXT, C TEXT, D TEXT, E TEXT, F TEXT, G TEXT); " &
                    "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 45) INSERT INTO """ & hoja & """ (A) SELECT NULL FROM n"
                cmd.ExecuteNonQuery()
            Next
        End Using
        ' and the OLE DB one's database, whose PML and premium tables it fills
        Using con As New SqliteConnection("Data Source=" & Path.Combine(Path.GetDirectoryName(bin), "DefTb.accdb") & ";Pooling=False")
            con.Open()
            Dim cmd = con.CreateCommand()
            cmd.CommandText = "DROP TABLE IF EXISTS TBPML; DROP TABLE IF EXISTS TBPrimas; " &
                "CREATE TABLE TBPML (TR INTEGER, ""PMLTotal (Moneda)"" TEXT, ""PMLTotal (%)"" TEXT, ""PMLRetenido (Moneda)"" TEXT, ""PMLRetenido (%)"" TEXT, ""PMLHumana (Personas)"" TEXT, ""PMLHumana (%)"" TEXT); " &
                "CREATE TABLE TBPrimas (Primas TEXT, ""Total (Moneda)"" TEXT, ""Total (Millar)"" TEXT, ""Retenida (Moneda)"" TEXT, ""Retenida (Millar)"" TEXT)"
            cmd.ExecuteNonQuery()
        End Using
        Directory.CreateDirectory(Path.Combine(d, "System"))
        File.Copy(bin, Path.Combine(d, "System", "ERNCVASEGCOMP.bin"), True)

        ev("SISMO").generaArchivoCNSF_Reg(d, Path.Combine(d, "reg.xls"), Nothing, Nothing, Nothing, Nothing, True, 200000.0, 50000.0, primas,
                                          600000.0, 1500000.0, cuentas, cuentas, cuentas, valores, False)
        ev("SISMO").generaArchivoCNSF(Path.Combine(d, "oledb.xls"), Nothing, Nothing, Nothing, Nothing, True, 200000.0, 50000.0, primas,
                                      600000.0, 1500000.0, cuentas, cuentas, cuentas, valores, False)
        For Each libro In {"reg.xls", "oledb.xls"}
            Using con As New SqliteConnection("Data Source=" & Path.Combine(d, libro) & ";Pooling=False")
                con.Open()
                Dim cmd = con.CreateCommand()
                ' sheet row n is the (n - 1)-th row of its table; E16, the total insured sum, keeps the non-valuable one
                cmd.CommandText = "SELECT rowid + 1, E, G FROM ""Resultados Generales Completo"" WHERE rowid < 40 ORDER BY rowid"
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Assert.True(r.IsDBNull(2) OrElse r.GetString(2) = "", libro & " G" & r.GetInt64(0) & ": " & r.GetValue(2).ToString())
                        If r.GetInt64(0) = 16 Then Assert.Contains("1,700,000", r.GetString(1))
                    End While
                End Using
            End Using
        Next
    End Sub
End Class
