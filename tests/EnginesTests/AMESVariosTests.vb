Imports System.IO
Imports Crisis.Geometry
Imports Crisis2008.Hipocentro
Imports WELTEZO.AtenuacionDF
Imports WELTEZO.HazardGrid
Imports Xunit

''' <summary>
''' Runs the table attenuation models on tables that hold zero and negative cells, and takes the
''' Tortuga and Stuart hazard files through close, reopen and copy.
''' </summary>
Public Class AMESVariosTests
    ''' Magnitudes 6 and 8, distances 10 and 100 km, one period; at 100 km the cell of M6 is zero
    ''' and the cell of M8 negative
    Private Shared Function TablaConCeldasNulas(distancias As String) As String
        ' A GUID in the name keeps the files of concurrent runs apart; the table is left in the
        ' temporary folder.
        Dim Ruta As String = Path.Combine(Path.GetTempPath(), "tabla_" & Guid.NewGuid.ToString("N") & ".atn")
        ' The table has two magnitudes, then the distance line the caller gives, then one period
        ' line with a row per magnitude: 200 and 0 for M6, 2000 and -1 for M8.
        File.WriteAllText(Ruta, "# : DESCRIPTION : Test table" & vbCrLf & vbCrLf &
            "6.0 8.0 2" & vbCrLf & distancias & vbCrLf &
            "0.5 0.6 3" & vbCrLf & "200 0" & vbCrLf & "2000 -1" & vbCrLf)
        Return Ruta
    End Function

    <Fact>
    Public Sub ZeroAndNegativeTableCellsAreNearZeroAccelerations()
        ' M8 halfway in log distance between 10 and 100 km: the M6 row has no weight, the
        ' negative cell half of it
        Dim Foco As New Hypocenter(New PointType(0, 0, 0), 8.0)
        ' The focus is at the origin on the surface, so the distance is sqrt(1000) km; its log10
        ' of 1.5 lies halfway between log10(10) = 1 and log10(100) = 2.
        Dim Sitio As New PointType(Math.Sqrt(1000), 0, 0)
        Dim Subduccion As New TableDFSubduccion
        ' The subduction table takes a fourth number on its distance line and the normal table
        ' does not.
        Subduccion.Parameter("Attenuation Table").Value = TablaConCeldasNulas("10 100 2 2")
        Assert.Equal(2, Subduccion.Validate().Count)
        ' InRange fails on NaN, so this also rules out a NaN coming from the logarithm of a zero
        ' or negative cell.
        Assert.InRange(Subduccion.getAcceleration(0.5, Sitio, Sitio, Foco).Central, 0, 0.000001)
        Dim Normal As New TableDFNormal
        Normal.Parameter("Attenuation Table").Value = TablaConCeldasNulas("10 100 2")
        Assert.Equal(2, Normal.Validate().Count)
        Assert.InRange(Normal.getAcceleration(0.5, Sitio, Sitio, Foco).Central, 0, 0.000001)
    End Sub

    ''' The normal hazard file of HazardTests in folder d, converted to a Tortuga index and grids under d\xml
    Private Shared Function TortugaDeEjemplo(d As String) As String
        Directory.CreateDirectory(d)
        Dim normal As String = Path.Combine(d, "sismo.ame")
        HazardTests.EscribeAMENormal(normal)
        Dim origen As IAME = AMEFactory.getAME(normal)
        origen.OpenRead(normal)
        AMESVarios.AMETortuga.CovertToTortuga(origen, Path.Combine(d, "xml"), "sismo")
        origen.Close()
        ' The index is returned under the xml folder with a capitalised extension; on a
        ' case-sensitive file system this case must match the name the conversion writes.
        Return Path.Combine(d, "xml", "sismo.AME")
    End Function

    <Fact>
    Public Sub HazardFilesOpenAgainOnTheSameObject()
        Dim d As String = Path.Combine(Path.GetTempPath(), "ames_" & Guid.NewGuid().ToString("N"))
        Dim indice As String = TortugaDeEjemplo(d)
        Dim tortuga As New AMESVarios.AMETortuga
        ' Opening, closing and opening again on one instance checks that Close leaves the object
        ' ready for another OpenRead.
        Assert.True(tortuga.OpenRead(indice))
        tortuga.Close()
        Assert.True(tortuga.OpenRead(indice))
        Assert.Equal(202.0, tortuga.GetIntensidad(1, 1, 1, New PointType(-99, 19, 0), Nothing), 4)

        Dim stuart As New AMESVarios.AMEStuart
        Dim archivo As String = Path.Combine(d, "stuart.ame")
        stuart.OpenWrite(archivo)
        ' One scenario is enough to make a readable file, which is then opened twice, with a Close
        ' in between, before it is read.
        stuart.AddScenario()
        stuart.Close()
        stuart.OpenRead(archivo)
        stuart.Close()
        stuart.OpenRead(archivo)
        Assert.Equal(0.3, stuart.GetIntensidad(1, 1, 2, New PointType(2, 2, 0), Nothing), 6)
        stuart.Close()
    End Sub

    <Fact>
    Public Sub TortugaCopyKeepsOtherFilesAndItsOwnGrids()
        Dim d As String = Path.Combine(Path.GetTempPath(), "ames_" & Guid.NewGuid().ToString("N"))
        Dim indice As String = TortugaDeEjemplo(d)
        Dim tortuga As New AMESVarios.AMETortuga
        Assert.True(tortuga.OpenRead(indice))

        Dim copia As String = Path.Combine(d, "copia")
        Directory.CreateDirectory(copia)
        ' This unrelated file is placed first and must survive the copy.
        File.WriteAllText(Path.Combine(copia, "notas.txt"), "x")
        tortuga.WriteInNewDirectory(copia)
        Assert.True(File.Exists(Path.Combine(copia, "notas.txt")))
        ' into the folder that holds its own grids
        tortuga.WriteInNewDirectory(Path.Combine(d, "xml"))
        tortuga.Close()
        For Each i As String In {indice, Path.Combine(copia, "sismo.AME")}
            Dim leida As New AMESVarios.AMETortuga
            Assert.True(leida.OpenRead(i))
            Assert.Equal(202.0, leida.GetIntensidad(1, 1, 1, New PointType(-99, 19, 0), Nothing), 4)
            leida.Close()
        Next
    End Sub
End Class
