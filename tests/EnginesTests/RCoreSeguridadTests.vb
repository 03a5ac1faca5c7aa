Imports R.Seguridad
Imports System.Text.Json
Imports Xunit

''' <summary>
''' The record sets two authorised models and two countries, and only México (key 52) has Cumulos
''' true; every expectation below follows from these entries.
''' </summary>
Public Class RCoreSeguridadTests

    <Fact>
    Public Sub LicenceRecordReadFromJsonGivesItsDerivedTables()
        RCoreDatos.Prepara()
        Dim json As String = "{""Vigencia"":""2027-01-31T00:00:00"",""Cliente"":""Prueba"",""AEP"":true,""RNV"":true," &
            """ModelosAutorizados"":[{""Clave"":1,""Nombre"":""SISMO""},{""Clave"":2,""Nombre"":""Hidro""}]," &
            """PaisesDisponibles"":[{""ClavePais"":52,""NombrePais"":""México"",""Cumulos"":true},{""ClavePais"":51,""NombrePais"":""Perú"",""Cumulos"":false}]," &
            """Ames"":[{""ID"":7,""Modelo"":""SISMO"",""Archivo"":""sismo.ame""}]}"
        Dim seg As Security = JsonSerializer.Deserialize(Of Security)(json)

        Assert.Equal(New Date(2027, 1, 31), seg.Vigencia)
        Assert.True(seg.RNV)
        Assert.True(seg.AalEnabled)
        Assert.Equal({"SISMO", "Hidro"}, seg.NombreModeloAutorizados.ToArray())
        ' The V2 lookup of authorised models is keyed in upper case, so the name "Hidro" is found
        ' under "HIDRO".
        Assert.True(seg.NombreModelosAutorizadosV2.ContainsKey("HIDRO"))
        ' the model switches compare the exact upper-case names
        Assert.True(seg.ModeloSismo)
        ' "Hidro" read as given does not match the upper-case name exactly, so the Hidro switch
        ' stays off.
        Assert.False(seg.ModeloHidro)
        Assert.False(seg.ModeloSismoHidro)
        Assert.Equal({52, 51}, seg.cvesPaisesAutorizados.ToArray())
        Assert.Equal({"México", "Perú"}, seg.NombrePaisesAutorizados)
        ' Only countries with Cumulos true enter this table, keyed by country name, so Perú is
        ' absent and the count is 1.
        Assert.Equal(1, seg.EvaluacionCumulosPorPais.Count)
        Assert.True(CBool(seg.EvaluacionCumulosPorPais("México")))
        Dim ames = seg.AmesPorPeligro()
        Assert.Equal("sismo.ame", ames(0).Nombre)
        Assert.Equal("SISMO", ames(0).Modelo)

        ' the authorised countries come from the country factory, narrowed to the current one
        seg.PaisesDisponibles.RemoveAt(1)
        ' With Perú removed, México is the only available country when the current one is set to
        ' 52.
        seg.PaisActual(52)
        Assert.IsType(Of R.ClasesVarias.Mexico)(seg.PaisesAutorizados(52))
    End Sub
End Class
