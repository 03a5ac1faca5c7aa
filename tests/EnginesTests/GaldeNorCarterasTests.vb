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
    Public Sub LS_GroundUpPml_IsAtLeastTheTotalPmlAtEveryPeriod()
        ' Two collective policies: the ground-up loss takes neither their deductibles nor their layers.
        Dim a = T.Ajustes(Nothing, (2, "cartera_colectiva.sqlite"))
        T.CargaYTrozos(a)
        T.Corre(a, "LS")

        Dim pml As New DataSet()
        pml.ReadXml(T.Salida(a, "PML.xml"))
        Dim filas = pml.Tables("PML").Rows.Cast(Of DataRow)().Select(Function(r) (Total:=CDbl(r("Total")), GroundUp:=CDbl(r("GroundUp")))).ToList()
        Assert.True(filas.Last().Total > 0)
        Assert.All(filas, Sub(f) Assert.True(f.GroundUp >= f.Total, $"{f.GroundUp} < {f.Total}"))
    End Sub

End Class
