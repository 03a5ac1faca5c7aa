Imports System.Globalization
Imports System.IO
Imports Microsoft.Data.Sqlite
Imports Xunit
Imports T = EnginesTests.GaldeNorTrabajosTests

''' <summary>
''' Part 028 (SistemaR.exe): ground-up losses, chunks beyond a hazard's scenarios, and collective
''' portfolios in XML and Access, through the jobs as Main runs them.
''' </summary>
<Collection("GaldeNor")>
Public Class GaldeNorCarterasTests

    <Fact>
    Public Sub LS_GroundUpPml_IsAtLeastTheTotalPmlAtEveryPeriod_AndTheCededLossIsGrossLessRetained()
        ' Two collective policies: the ground-up loss takes neither their deductibles nor their layers.
        Dim a = T.Ajustes(Nothing, (2, "cartera_colectiva.sqlite"))
        T.CargaYTrozos(a)
        T.Corre(a, "LS", resultadosOED:=True)

        Dim pml As New DataSet()
        pml.ReadXml(T.Salida(a, "PML.xml"))
        Dim filas = pml.Tables("PML").Rows.Cast(Of DataRow)().Select(Function(r) (Total:=CDbl(r("Total")), GroundUp:=CDbl(r("GroundUp")))).ToList()
        Assert.True(filas.Last().Total > 0)
        Assert.All(filas, Sub(f) Assert.True(f.GroundUp >= f.Total, $"{f.GroundUp} < {f.Total}"))
        ' The ceded loss is what the policies' layers take from the gross one, hazard by hazard; the
        ' tsunami's is 0 (not NaN), although its gross loss is not.
        For Each f In File.ReadAllLines(T.Salida(a, "AAL_Peril.csv")).Skip(1).Select(Function(l) l.Split(","c).Skip(1).Select(Function(v) Double.Parse(v, CultureInfo.InvariantCulture)).ToArray())
            Assert.Equal(f(0) - f(1), f(3), 2)
        Next
    End Sub

    <Fact>
    Public Sub LS_TsunamiWithFewerRangesThanChunks_GivesTheSameTotalPremiumAsOneChunk()
        ' The sample's System with a tsunami catalogue (the first hazard evaluated) of 12 scenarios: one
        ' range for two chunks, while hail, flood and hurricane have two.
        Dim sistema = Path.Combine(Path.GetTempPath(), $"galdenor_sistema_{Guid.NewGuid():N}")
        Directory.CreateDirectory(Path.Combine(sistema, "System"))
        For Each archivo In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "System"))
            File.Copy(archivo, Path.Combine(sistema, "System", Path.GetFileName(archivo)))
        Next
        Dim tsunami = Path.Combine(sistema, "System", "WELTEZO-TS.bin")
        Dim ts = File.ReadAllBytes(tsunami)
        Dim nesc = BitConverter.ToInt32(ts, 0), npc = BitConverter.ToInt32(ts, 4)
        Using bw As New BinaryWriter(File.Create(tsunami))
            bw.Write(12)
            bw.Write(npc)
            bw.Write(ts, 8, 16 * 12)
            bw.Write(ts, 8 + 16 * nesc, 8 * npc)
            bw.Write(ts, 8 + 16 * nesc + 8 * npc, 4 * npc * 12)
        End Using

        Dim prima = Function(n As Integer)
                        Dim a = T.Ajustes(Nothing, (1, "cartera.xml"))
                        File.WriteAllText(a, File.ReadAllText(a).Replace($"""SystemPath"":""{AppDomain.CurrentDomain.BaseDirectory}""", $"""SystemPath"":""{sistema}"""))
                        T.Corre(a, "L")
                        For i = 1 To n
                            T.Corre(a, "LC", i, n)
                        Next
                        T.Corre(a, "LS")
                        Return T.ValorXml(T.Salida(a, "Resultados.xml"), 1)
                    End Function
        Assert.Equal(prima(1), prima(2), 6)
    End Sub

    <Fact>
    Public Sub L_CollectiveXml_LoadsBothPolicies()
        ' The sample's collective portfolio written as XML under the program's schema.
        Dim datos As New DataSet()
        datos.ReadXmlSchema(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "System", "Schema.xsd"))
        Using con As New SqliteConnection("Data Source=" & T.Ejemplo("cartera_colectiva.sqlite") & ";Pooling=False")
            con.Open()
            For Each tabla As DataTable In datos.Tables
                Using lector = New SqliteCommand("SELECT * FROM " & tabla.TableName, con).ExecuteReader()
                    While lector.Read()
                        tabla.Rows.Add(Enumerable.Range(0, lector.FieldCount).Select(Function(i) If("".Equals(lector(i)), DBNull.Value, lector(i))).ToArray())
                    End While
                End Using
            Next
        End Using
        Dim xml = Path.Combine(Path.GetTempPath(), $"galdenor_colectiva_{Guid.NewGuid():N}.xml")
        datos.WriteXml(xml)
        Dim a = T.Ajustes(Nothing, (2, xml))
        T.Corre(a, "L")

        Assert.Contains("Ubicaciones no evaluadas por errores:0", File.ReadAllText(T.Salida(a, "Archivo de Errores.txt")))
        Assert.Equal(3 * 1700000.0 + 2 * 17000000.0, T.ValorXml(T.Salida(a, "Valores.xml"), 1))
    End Sub

    <Fact>
    Public Sub L_CollectiveAccess_PolicyWithALayerError_LeavesTheNextPolicyLoaded()
        ' The sample's collective portfolio as an Access file (the stand-in's format, dates missing as
        ' Access gives them), POL-C01's top layer above its insured sum (3 x 1,700,000).
        Dim accdb = Path.Combine(Path.GetTempPath(), $"galdenor_colectiva_{Guid.NewGuid():N}.accdb")
        File.Copy(T.Ejemplo("cartera_colectiva.sqlite"), accdb)
        Using con As New SqliteConnection("Data Source=" & accdb & ";Pooling=False")
            con.Open()
            Call New SqliteCommand("UPDATE RRC1 SET FECHA_INICIO = NULL, FECHA_FIN = NULL; " &
                                   "UPDATE TB_Capas SET LimiteMaximo = 6000000 WHERE NumeroPoliza = 'POL-C01' AND NumeroCapa = 'Capa 2'", con).ExecuteNonQuery()
        End Using
        Dim a = T.Ajustes(Nothing, (2, accdb))
        T.Corre(a, "L")

        Assert.Contains("POL-C01", File.ReadAllText(T.Salida(a, "Archivo de Errores.txt")))
        Assert.Equal(2 * 17000000.0, T.ValorXml(T.Salida(a, "Valores.xml"), 1))
    End Sub

End Class
