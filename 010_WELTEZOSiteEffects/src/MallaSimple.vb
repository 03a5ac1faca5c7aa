' Loads a site-effects grid from a ".grd" file plus a binary ".ft" table of period and
' amplification pairs, then answers point queries with a transfer function. OpenRead must run
' before GetSiteEffectsFromGrid, because the query needs both the grid inside-test and the period
' and amplification arrays. Those arrays are 1-based, with slot 0 unused. Close clears the grid
' and both arrays.
Imports crisis.Geometry
Imports WELTEZO.FileTypes

''' <summary>
''' Malla de Efectos de Sitio que usa funciones de transferencia
''' </summary>
<CLSCompliant(True)> _
Public Class MallaSimple : Implements IMallaEfectosSitio

#Region "Cuestiones del archivo de datos"
    Private mvarTs As New ModGRN(Enumeraciones.TipoVariable.TipoVacio) ' periodo de rocas
    Public ReadOnly Property PeriodoDeSitio(ByVal posicion As PointType) As Double Implements IMallaEfectosSitio.PeriodoDeSitio
        Get
            ' Returns 0.5 for every point; the position is never read.
            Return 0.5
        End Get
    End Property
    Private mvarArchivoBase As String ' archivos .grd y .ft
    Private mvarPeriodos() As Double ' vector de periodos
    Private mvarAmpli() As Double ' amplificación

    ''' <summary>Cierra un proyecto</summary>
    Public Sub Close() Implements IMallaEfectosSitio.Close
        Me.mvarTs.Clear()
        ' Leaves empty arrays rather than Nothing, so NumPeriodos then yields UBound = -1, not 0.
        ReDim Me.mvarPeriodos(-1)
        ReDim Me.mvarAmpli(-1)
        Me.mvarArchivoBase = ""
    End Sub

    ''' <summary>El número de periodos</summary>
    Public ReadOnly Property NumPeriodos() As Integer
        Get
            If Me.mvarPeriodos Is Nothing Then Return 0
            Return UBound(Me.mvarPeriodos)
        End Get
    End Property

    ''' <summary>
    ''' Aporta los efectos de sitio en un punto
    ''' </summary>
    ''' <param name="punto">Punto en coordenadas de la malla</param>
    ''' <param name="PeriodosDeseados">Vector de periodos</param>
    ''' <returns>Función de transferencia con un sólo nivel</returns>
    Public Function GetSiteEffectsFromGrid(ByVal punto As PointType, ByVal PeriodosDeseados() As Double) As IREfectosSitio _
Implements IMallaEfectosSitio.GetSiteEffectsFromGrid
        ' The constructor zeroes every entry, and only level 1 is filled below, so level 2 (10000)
        ' keeps its zeros.
        Dim niveles As Double() = {0.0, 10000.0}
        Dim FT As New FTSitioSismo(1, niveles, PeriodosDeseados)
        ' Points outside the grid get amplification 1 at every period, meaning no site effect.
        If Not Me.mvarTs.InsideGrid(punto) Then
            FT.HazUnitaria()
            FT.TipoDeSuelo = 1
            Return FT
        End If
        FT.PeriodoDeSitio = Me.PeriodoDeSitio(punto)
        FT.TipoDeSuelo = 1
        Dim z As Double
        ' Starts at 1 because index 0 of the period vector is unused and SetFTValue rejects index
        ' 0.
        For i As Integer = 1 To UBound(PeriodosDeseados)
            z = Interpola(PeriodosDeseados(i))
            FT.SetFTValue(1, 1, i, z)
        Next
        Return FT
    End Function

    ''' <summary>
    ''' Interpola amplificaciones
    ''' </summary>
    ''' <param name="T">Período</param>
    ''' <returns>Amplificación</returns>
    Private Function Interpola(ByVal T As Double) As Double
        ' Periods outside the tabulated range take the first or last amplification, with no
        ' extrapolation.
        If T <= Me.mvarPeriodos(1) Then Return Me.mvarAmpli(1)
        If T >= Me.mvarPeriodos(Me.NumPeriodos) Then Return Me.mvarAmpli(Me.NumPeriodos)
        For i As Integer = 2 To Me.NumPeriodos
            If T <= Me.mvarPeriodos(i) Then
                ' Linear in log-log space: periods 0.1 and 1 with amplifications 1 and 10 give,
                ' for T = 0.316, x = -0.5, m = 1, y = 0.5, so about 3.16. Periods and
                ' amplifications must be positive for Log10.
                Dim x As Double = Math.Log10(T)
                Dim x1 As Double = Math.Log10(Me.mvarPeriodos(i - 1))
                Dim x2 As Double = Math.Log10(Me.mvarPeriodos(i))
                Dim y1 As Double = Math.Log10(Me.mvarAmpli(i - 1))
                Dim y2 As Double = Math.Log10(Me.mvarAmpli(i))
                Dim m As Double = (y2 - y1) / (x2 - x1)
                Dim y As Double = y1 + m * (x - x1)
                Return 10 ^ y
            End If
        Next
        ' Reached only when no comparison holds, for example with a NaN period.
        Throw New Exception(My.Resources.Texto.ErrorInterpolandoFT_simple)
    End Function

    ''' <summary>
    ''' Devuelve la cabecera de la malla
    ''' </summary>
    Public ReadOnly Property MyGridHeader() As GridHeader Implements IMallaEfectosSitio.MyGridHeader
        Get
            Return Me.mvarTs.MyGridHeader
        End Get
    End Property

    ''' <summary>
    ''' Abre un archivo Grid de efectos de sitio simples
    ''' </summary>
    ''' <param name="archivoBase">Nombre del archivo sin extensión</param>
    ''' <returns>Los mensajes de error o vacío</returns>
    Public Function OpenRead(ByVal archivoBase As String) As System.Collections.ArrayList Implements IMallaEfectosSitio.OpenRead
        Dim retorno As New ArrayList
        ' Both files are checked and each missing one is reported before anything is read.
        If Not System.IO.File.Exists(archivoBase + ".grd") Then retorno.Add(My.Resources.Texto.NoExisteElArchivo + archivoBase + ".grd")
        If Not System.IO.File.Exists(archivoBase + ".ft") Then retorno.Add(My.Resources.Texto.NoExisteElArchivo + archivoBase + ".ft")
        If retorno.Count > 0 Then Return retorno
        ' The grid is loaded and the base name stored even if reading the ".ft" file fails
        ' afterwards.
        Me.mvarTs.ReadGRNFromFile(archivoBase + ".grd")
        Me.mvarArchivoBase = archivoBase
        Dim BinaryInFile As System.IO.FileStream = Nothing
        Dim BinaryInStream As System.IO.BinaryReader = Nothing
        Try
            BinaryInFile = New System.IO.FileStream(archivoBase + ".ft", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
            BinaryInStream = New System.IO.BinaryReader(BinaryInFile)
            Dim nval As Integer = 0
            ' The ".ft" layout is an Int32 count, then that many pairs of Double period and Double
            ' amplification.
            nval = BinaryInStream.ReadInt32
            ' Sizing to nval leaves nval + 1 slots, so the pairs fill indices 1 to nval.
            ReDim Preserve Me.mvarPeriodos(nval)
            ReDim Preserve Me.mvarAmpli(nval)
            For i As Integer = 1 To nval
                Me.mvarPeriodos(i) = BinaryInStream.ReadDouble
                Me.mvarAmpli(i) = BinaryInStream.ReadDouble
            Next
            Return retorno
        Catch ex As Exception
            ' Read errors come back as messages instead of exceptions, and the arrays may be left
            ' partly filled.
            retorno.Add(ex.Message)
            Return retorno
        Finally
            If BinaryInStream IsNot Nothing Then BinaryInStream.Dispose()
            If BinaryInFile IsNot Nothing Then BinaryInFile.Dispose()
            If BinaryInStream IsNot Nothing Then BinaryInStream.Close()
            If BinaryInFile IsNot Nothing Then BinaryInFile.Close()
        End Try
    End Function

#End Region

End Class
