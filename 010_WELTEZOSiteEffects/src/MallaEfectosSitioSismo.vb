Imports Crisis.Geometry
Imports WELTEZO.FileTypes

''' <summary>
''' Malla de efectos de sitio sísmicos: una grilla con el periodo fundamental del suelo y una
''' función de transferencia para cada periodo de sitio tabulado.
''' </summary>
''' <remarks>
''' OpenRead lee &lt;base&gt;.grd (la grilla de periodos de sitio, en cualquier formato de ModGRN)
''' y &lt;base&gt;.ft, binario: Int32 número de periodos de sitio, Int32 tipos de sismo, Int32
''' niveles de aceleración, Int32 periodos estructurales; los niveles y los periodos como
''' Double; luego, por cada periodo de sitio, su valor y las amplificaciones como Double,
''' recorriendo tipo, nivel y periodo (el periodo varía más rápido). En un punto, la función se
''' interpola linealmente entre los dos periodos de sitio que encierran el de la grilla.
''' </remarks>
<CLSCompliant(True)>
Public Class MallaEfectosSitioSismo : Implements IMallaEfectosSitio

    Private mvarTs As New ModGRN(Enumeraciones.TipoVariable.TipoVacio)
    Private mvarArchivoBase As String = ""
    Private mvarFT As New List(Of FTSitioSismo)
    Private mvarNiveles() As Double
    Private mvarPeriodos() As Double

    ''' <summary>Grilla de periodos fundamentales del suelo.</summary>
    Public ReadOnly Property PeriodoFundamental() As ModGRN
        Get
            Return mvarTs
        End Get
    End Property

    Public ReadOnly Property ArchivoBase() As String
        Get
            Return mvarArchivoBase
        End Get
    End Property

    Public ReadOnly Property MyGridHeader() As GridHeader Implements IMallaEfectosSitio.MyGridHeader
        Get
            Return mvarTs.MyGridHeader
        End Get
    End Property

    Public Function ContainsSite(ByVal punto As PointType) As Boolean
        Return mvarTs.InsideGrid(punto)
    End Function

    Public ReadOnly Property PeriodoDeSitio(ByVal punto As PointType) As Double Implements IMallaEfectosSitio.PeriodoDeSitio
        Get
            Return mvarTs.GetZValue(punto, TipoInterpolacion.BiCuadratic)
        End Get
    End Property

    ''' <summary>
    ''' Abre una malla; devuelve los mensajes de error, o una lista vacía.
    ''' </summary>
    ''' <param name="archivoBase">Nombre de los archivos .grd y .ft, sin extensión</param>
    Public Function OpenRead(ByVal archivoBase As String) As ArrayList Implements IMallaEfectosSitio.OpenRead
        Dim retorno As New ArrayList
        If Not System.IO.File.Exists(archivoBase + ".grd") Then retorno.Add(My.Resources.Texto.NoExisteElArchivo + archivoBase + ".grd")
        If Not System.IO.File.Exists(archivoBase + ".ft") Then retorno.Add(My.Resources.Texto.NoExisteElArchivo + archivoBase + ".ft")
        If retorno.Count > 0 Then Return retorno
        Dim err As String = mvarTs.ReadGRNFromFile(archivoBase + ".grd")
        If err <> "" Then
            retorno.Add(err)
            Return retorno
        End If
        Try
            Using br As New System.IO.BinaryReader(New System.IO.FileStream(archivoBase + ".ft", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read))
                Dim nTs As Integer = br.ReadInt32
                Dim nTipos As Integer = br.ReadInt32
                Dim nNiveles As Integer = br.ReadInt32
                Dim nPeriodos As Integer = br.ReadInt32
                ReDim mvarNiveles(nNiveles)
                ReDim mvarPeriodos(nPeriodos)
                For i As Integer = 1 To nNiveles
                    mvarNiveles(i) = br.ReadDouble
                Next
                For i As Integer = 1 To nPeriodos
                    mvarPeriodos(i) = br.ReadDouble
                Next
                mvarFT.Clear()
                For k As Integer = 1 To nTs
                    Dim ft As New FTSitioSismo(nTipos, mvarNiveles, mvarPeriodos)
                    ft.PeriodoDeSitio = br.ReadDouble
                    For iTipo As Integer = 1 To nTipos
                        For iNivel As Integer = 1 To nNiveles
                            For iPeriodo As Integer = 1 To nPeriodos
                                ft.SetFTValue(iTipo, iNivel, iPeriodo, br.ReadDouble)
                            Next
                        Next
                    Next
                    mvarFT.Add(ft)
                Next
            End Using
            mvarArchivoBase = archivoBase
        Catch ex As Exception
            retorno.Add(ex.Message)
        End Try
        Return retorno
    End Function

    Public Sub Close() Implements IMallaEfectosSitio.Close
        mvarTs.Clear()
        mvarFT.Clear()
        mvarArchivoBase = ""
    End Sub

    ''' <summary>
    ''' Amplificación en un punto para el periodo estructural número nInt.
    ''' </summary>
    ''' <param name="tipo">Tipo de sismo; 0 promedia todos</param>
    ''' <param name="aceleracion">Nivel de aceleración del terreno firme</param>
    Public Function getFTInterLevel(ByVal punto As PointType, ByVal tipo As Integer, ByVal aceleracion As Double, ByVal nInt As Integer) As Double
        Dim ts As IndexesAndWeights = PesosPeriodoSitio(punto)
        Return ts.W1 * mvarFT(ts.I1).GetAmplitude(nInt, aceleracion, tipo) + ts.W2 * mvarFT(ts.I2).GetAmplitude(nInt, aceleracion, tipo)
    End Function

    ''' <summary>
    ''' Amplificación en un punto para el periodo estructural T, interpolada entre los periodos
    ''' tabulados (fuera de ellos se toma el extremo).
    ''' </summary>
    Public Function GetFTInterLevelAndPeriod(ByVal punto As PointType, ByVal tipo As Integer, ByVal aceleracion As Double, ByVal T As Double) As Double
        Dim per As IndexesAndWeights = Pesos(mvarPeriodos, T)
        Return per.W1 * getFTInterLevel(punto, tipo, aceleracion, per.I1) + per.W2 * getFTInterLevel(punto, tipo, aceleracion, per.I2)
    End Function

    ''' <summary>
    ''' Función de transferencia del punto para los periodos pedidos (desde el índice 1); fuera de
    ''' la malla la amplificación es 1.
    ''' </summary>
    Public Function GetSiteEffectsFromGrid(ByVal punto As PointType, ByVal Periodos() As Double) As IREfectosSitio Implements IMallaEfectosSitio.GetSiteEffectsFromGrid
        Dim nTipos As Integer = If(mvarFT.Count > 0, mvarFT(0).NumTiposSismo, 1)
        Dim FT As New FTSitioSismo(nTipos, If(mvarNiveles, New Double() {0.0, 0.0}), Periodos)
        If mvarFT.Count = 0 OrElse Not ContainsSite(punto) Then
            FT.HazUnitaria()
            Return FT
        End If
        FT.PeriodoDeSitio = PeriodoDeSitio(punto)
        Dim ts As IndexesAndWeights = PesosPeriodoSitio(punto)
        For j As Integer = 1 To UBound(Periodos)
            Dim per As IndexesAndWeights = Pesos(mvarPeriodos, Periodos(j))
            For iTipo As Integer = 1 To FT.NumTiposSismo
                For iNivel As Integer = 1 To FT.NumNiveles
                    Dim z As Double = ts.W1 * (per.W1 * mvarFT(ts.I1).GetFTValue(iTipo, iNivel, per.I1) + per.W2 * mvarFT(ts.I1).GetFTValue(iTipo, iNivel, per.I2)) _
                                    + ts.W2 * (per.W1 * mvarFT(ts.I2).GetFTValue(iTipo, iNivel, per.I1) + per.W2 * mvarFT(ts.I2).GetFTValue(iTipo, iNivel, per.I2))
                    FT.SetFTValue(iTipo, iNivel, j, z)
                Next
            Next
        Next
        Return FT
    End Function

    ''' <summary>
    ''' Las dos funciones de transferencia (índices de mvarFT) que encierran el periodo de sitio
    ''' del punto, con sus pesos.
    ''' </summary>
    Private Function PesosPeriodoSitio(ByVal punto As PointType) As IndexesAndWeights
        Dim tabla(mvarFT.Count) As Double
        For k As Integer = 1 To mvarFT.Count
            tabla(k) = mvarFT(k - 1).PeriodoDeSitio
        Next
        Dim res As IndexesAndWeights = Pesos(tabla, PeriodoDeSitio(punto))
        res.I1 -= 1
        res.I2 -= 1
        Return res
    End Function

    ''' <summary>
    ''' Índices (desde 1) y pesos de interpolación lineal de x en la tabla ascendente; fuera de la
    ''' tabla, todo el peso en el extremo. Ejemplo: tabla 0.5, 1.0 y x = 0.6 dan 0.8 y 0.2.
    ''' </summary>
    Private Shared Function Pesos(ByVal tabla() As Double, ByVal x As Double) As IndexesAndWeights
        Dim n As Integer = UBound(tabla)
        Dim res As New IndexesAndWeights With {.I1 = 1, .I2 = 1, .W1 = 1, .W2 = 0}
        If x <= tabla(1) Then Return res
        res.I1 = n
        res.I2 = n
        If x >= tabla(n) Then Return res
        For i As Integer = 2 To n
            If x <= tabla(i) Then
                res.I1 = i - 1
                res.I2 = i
                res.W2 = (x - tabla(i - 1)) / (tabla(i) - tabla(i - 1))
                res.W1 = 1 - res.W2
                Exit For
            End If
        Next
        Return res
    End Function
End Class
