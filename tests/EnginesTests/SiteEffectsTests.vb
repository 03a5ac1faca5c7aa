Imports System.IO
Imports Crisis.Geometry
Imports WELTEZO.FileTypes
Imports WELTEZO.SiteEffects
Imports Xunit

''' <summary>
''' Each test writes a grid and its .ft table into a fresh temp folder, opens them through a
''' site-effects grid, and checks the amplification at points inside and outside the grid.
''' </summary>
Public Class SiteEffectsTests
    ''' 3 x 2 grid over 0..10 whose value grows from 0.5 at x = 0 to 1.5 at x = 10, and a .ft
    ''' of the given counts (Int32) followed by the given values (Double)
    Private Shared Function Base(enteros() As Integer, dobles() As Double) As String
        ' A GUID-named folder keeps tests that run in parallel from sharing files.
        Dim d As String = Path.Combine(Path.GetTempPath(), "sitio_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Dim b As String = Path.Combine(d, "zona")
        Dim g As New ModGRN(Enumeraciones.TipoVariable.TipoSingle, 3, 2, 0, 10, 0, 10, 1.0E+20, -1.0E+20)
        For i As Integer = 1 To 3
            For j As Integer = 1 To 2
                ' With three columns over 0..10, column i sits at x = 5(i - 1), so a point at x =
                ' 5 reads exactly 1.0.
                g.SetZValue(i, j, 0.5 * i)
            Next
        Next
        g.WriteToFile(b & ".grd")
        ' BinaryWriter writes each Int32 and Double raw and little-endian, with no length prefix,
        ' so the reader sees only these counts and values in this order.
        Using bw As New BinaryWriter(File.Create(b & ".ft"))
            For Each n As Integer In enteros
                bw.Write(n)
            Next
            For Each v As Double In dobles
                bw.Write(v)
            Next
        End Using
        ' The path has no extension because OpenRead adds .grd and .ft itself, as the missing-file
        ' error naming b & "_no.grd" shows.
        Return b
    End Function

    <Fact>
    Public Sub SimpleGridAmplifiesInsideAndNotOutside()
        ' .ft of MallaSimple: a count, then (period, amplification) pairs: 0.1 -> 1 and 1.0 -> 4
        Dim b As String = Base({2}, {0.1, 1.0, 1.0, 4.0})
        Dim m As IMallaEfectosSitio = New MallaSimple
        Assert.Empty(m.OpenRead(b))
        ' GetAmplitude(k) reads element k of the period array, so element 0 is never asked for.
        ' Sqrt(0.1) is the geometric mean of 0.1 and 1, and the expected 2 is the geometric mean
        ' of 1 and 4. Periods below 0.1 or above 1.0 keep the end amplifications.
        Dim ft As IREfectosSitio = m.GetSiteEffectsFromGrid(New PointType(5, 5, 0), {0, 0.05, Math.Sqrt(0.1), 2})
        Assert.Equal(1.0, ft.GetAmplitude(1), 5)
        Assert.Equal(2.0, ft.GetAmplitude(2), 5)
        Assert.Equal(4.0, ft.GetAmplitude(3), 5)
        ' At x = 50 the point lies outside the 0..10 grid, where the amplification stays 1.
        Assert.Equal(1.0, m.GetSiteEffectsFromGrid(New PointType(50, 5, 0), {0, 2}).GetAmplitude(1))
        Assert.Equal(10.0, m.MyGridHeader.Xhi)
        m.Close()
        Assert.NotEmpty(New MallaSimple().OpenRead(b & "_no"))
    End Sub

    <Fact>
    Public Sub SeismicSiteEffectsFollowTheSitePeriodOfTheGrid()
        ' two site periods (0.5, 1.5), one quake type, levels 0.1 and 0.3, periods 0.2 and 1.0
        Dim b As String = Base({2, 1, 2, 2}, {0.1, 0.3, 0.2, 1.0,
                                              0.5, 2, 3, 1, 1,
                                              1.5, 4, 5, 2, 2})
        Dim malla As New MallaEfectosSitioSismo
        Assert.Empty(malla.OpenRead(b))
        Assert.Equal(b, malla.ArchivoBase)
        Dim p As New PointType(5, 5, 0)
        Assert.True(malla.ContainsSite(p))
        Assert.False(malla.ContainsSite(New PointType(-1, 5, 0)))
        Assert.Equal(1.0, malla.PeriodoDeSitio(p), 5)
        ' halfway between both site periods
        Assert.Equal(3.0, malla.getFTInterLevel(p, 0, 0.05, 1), 5)
        Assert.Equal(2.25, malla.getFTInterLevel(p, 1, 0.2, 1), 5)
        Assert.Equal(3.5, malla.GetFTInterLevelAndPeriod(p, 1, 0.05, 0.6), 5)
        ' at the lowest site period only its own curve counts
        Assert.Equal(3.0, malla.getFTInterLevel(New PointType(0, 0, 0), 0, 0.05, 2), 5)
        Dim m As IMallaEfectosSitio = malla
        Assert.Equal(3.5, m.GetSiteEffectsFromGrid(p, {0, 0.6}).GetAmplitude(1, 0.05), 5)
        Assert.Equal(1.0, m.GetSiteEffectsFromGrid(New PointType(20, 5, 0), {0, 0.6}).GetAmplitude(1, 0.05))
        m.Close()
        Dim errores As ArrayList = New MallaEfectosSitioSismo().OpenRead(b & "_no")
        ' A missing base yields two errors, and the first one names the .grd file.
        Assert.Equal(2, errores.Count)
        Assert.Contains(b & "_no.grd", CStr(errores(0)))
    End Sub
End Class
