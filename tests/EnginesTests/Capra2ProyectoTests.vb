Imports System.IO
Imports Crisis.Geometry
Imports WELTEZO.FileTypes
Imports WELTEZO.HazardGrid
Imports WELTEZO.LossFunctions
Imports WELTEZO.RandomFunctions
Imports Xunit

''' A project of part 003 read from its file and run as the program runs it: Lee, ComputeRisk, WriteResults.
Public Class Capra2ProyectoTests

    ' A probabilistic run adds frequency times loss over the scenarios, also where the hazard has only one
    <Theory>
    <InlineData(2)>
    <InlineData(1)>
    Public Sub ProjectReadFromItsFileComputesTheRiskAndNamesItsResultsByLossClass(ByVal escenariosViento As Integer)
        Dim d As String = Path.Combine(Path.GetTempPath(), "capra_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Dim viento As String = Path.Combine(d, "viento.ame"), inunda As String = Path.Combine(d, "inunda.ame")
        ' Scenarios of the same mean intensity everywhere (dispersion 0.5)
        Dim frecuencias() As Double = {0.01, 0.002}.Take(escenariosViento).ToArray()
        HazardTests.EscribeAMENormal(viento, TipoAmenaza.Viento, frecuencias, 100)
        HazardTests.EscribeAMENormal(inunda, TipoAmenaza.Inundación, {0.01, 0.002}, 3)
        ' Classes MUR and TEC: physical loss I / 1000 of the value, human loss I / 100000 of the occupants
        File.WriteAllText(Path.Combine(d, "f.fvu"), "F" & vbCrLf & "2" & vbCrLf & "0 0 0 0 0" & vbCrLf & "1000, 1, 0, 0.01, 0" & vbCrLf)
        File.WriteAllText(Path.Combine(d, "vul.dat"), "Clases" & vbCrLf & "2" & vbCrLf & "MUR,1,f.fvu" & vbCrLf & "TEC,1,f.fvu" & vbCrLf)

        Dim expo As String = Path.Combine(d, "expo")
        Dim shp As New Shape
        shp.OpenCreate(expo, TiposShape.Point, {Nothing, New DBFFieldDescriptor("VALFIS", "N"c, 12, 2), New DBFFieldDescriptor("VALHUM", "N"c, 12, 2),
                       New DBFFieldDescriptor("SE_VIENTO", "C"c, 10, 0), New DBFFieldDescriptor("SE_INUNDA", "C"c, 10, 0)})
        For Each e In {(-99.0, 19.0, "MUR"), (-98.5, 18.5, "TEC"), (-99.5, 19.5, "MUR")}
            Dim punto As New ShapeRecord(TiposShape.Point)
            punto.AddPoint(New PointType(e.Item1, e.Item2, 0))
            Dim dbf As New DBFRecord(True, 4)
            dbf(1) = 1000 : dbf(2) = 10 : dbf(3) = e.Item3 : dbf(4) = e.Item3
            shp.AddRecord(dbf, punto)
        Next
        shp.Close()

        ' Wind in temporality 1, flood in temporality 2
        Dim archivo As String = Path.Combine(d, "proyecto.prc")
        File.WriteAllLines(archivo, {"AMENAZAS 2", viento, inunda, Path.Combine(d, "vul.dat"), Path.Combine(d, "vul.dat"), " -1  0 ", " 0  -1 ",
                                     "EXPOSICIÓN 1", expo & ".shp", "", "", "", "TIPO_CALCULO 0"})

        Dim proyecto As New WELTEZO.Capra2.ClaseProyectoCapra
        Assert.Equal(0, UBound(proyecto.Lee(archivo)))
        Dim cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-MX")
        Try
            Assert.Empty(proyecto.ComputeRisk(1.0))
            Dim riesgo As New Shape
            Assert.True(riesgo.OpenRead(expo & "_Riesgo"))
            Assert.Equal(3, riesgo.NumRecords)
            riesgo.LeeRecord(2)
            Assert.Equal(frecuencias.Sum() * 100 * Math.Cosh(0.5), CDbl(riesgo.GetCurrentValueOfField("PF_T1")), 3)
            riesgo.Close()

            ' The results file of each loss class bears the class's name
            For Each clase In {ClaseDePerdida.Total, ClaseDePerdida.Humana}
                proyecto.WriteResults(Path.Combine(d, "resultado"), clase)
            Next
            Assert.Equal({"resultado_Humana.res", "resultado_Total.res"}, Directory.GetFiles(d, "resultado_*").Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
            proyecto.Close()
        End Try
    End Sub
End Class
