Imports System.Globalization
Imports System.IO
Imports R.ResEvaluacion
Imports WELTEZO.LossFunctions
Imports WELTEZO.MiniGraph
Imports WELTEZO.Seguro

''' <summary>
''' The XL programme of one model: its layers are the model's PolizaXL (a CabezaPoliza whose layer 1
''' starts at 0 and each layer at the limit of the one below), over the retained loss of the
''' portfolio. A layer keeps Retencion % of the loss in its band (less its Coaseguro %); a loss above
''' the top limit is outside the programme and stays with the insurer.
''' </summary>
Public Class XL

    Private ReadOnly mvarResultados As CResEvaluacion

    Friend Sub New(ByVal resultados As CResEvaluacion)
        mvarResultados = resultados
    End Sub

    Public ReadOnly Property Modelo As String
        Get
            Return mvarResultados.ModeloAsociado
        End Get
    End Property

    Public ReadOnly Property Poliza As CabezaPoliza
        Get
            Return mvarResultados.PolizaXL
        End Get
    End Property

    ''' <summary>The layer the model's programme starts with: the whole retained value, kept at 100 %.</summary>
    Friend ReadOnly Property CapaInicial As Capa
        Get
            Dim cpa As New Capa
            cpa.Llena(mvarResultados.Valores.Retenida, 100, 0, 0)
            Return cpa
        End Get
    End Property

    ''' <summary>The loss the insurer keeps of a gross loss: what the layers leave it, and all of what lies above the top limit.</summary>
    Public Function PerdidaNeta(ByVal perdidaBruta As Double) As Double
        Dim tope As Double = Poliza(Poliza.NumCapas).Limite
        Return Poliza.BrutaANeta(perdidaBruta, QuienPaga.Asegurador) + Math.Max(perdidaBruta - tope, 0)
    End Function

#Region "Primas"

    ''' <summary>
    ''' One row per layer (Capa i) and one for the retention (Retención, the sum over the layers).
    ''' Columns: legend, net premium (the expected annual loss of the band that the insurer keeps, as
    ''' 027's generaPrimasXL puts it on the layer), gross premium (the whole expected annual loss of
    ''' the band, the same computation with the layer kept at 100 %), rate on line (009's ROL of the
    ''' layer), number of reinstatements (empty; see TablaReinstalaciones).
    ''' </summary>
    Public Function TablaPrimas() As DataTable
        Dim tabla As New DataTable("TBPrimaxCapasXL")
        tabla.Columns.Add("Capa", GetType(String))
        tabla.Columns.Add("PrimaNeta", GetType(Double))
        tabla.Columns.Add("PrimaBruta", GetType(Double))
        tabla.Columns.Add("ROL", GetType(Double))
        tabla.Columns.Add("Reinstalaciones", GetType(Double))

        Dim poliza As CabezaPoliza = Me.Poliza
        Dim grafica As MiniGRAPH = Nothing
        mvarResultados.generaPrimasXL(poliza, grafica)
        Dim bruta As CabezaPoliza = poliza.SuperClon()
        For i As Integer = 1 To bruta.NumCapas
            Dim cpa As Capa = bruta(i)
            cpa.Retencion = 100
            cpa.Coaseguro = 0
            bruta(i) = cpa
        Next
        mvarResultados.generaPrimasXL(bruta, grafica)

        Dim neta As Double = 0, total As Double = 0
        For i As Integer = 1 To poliza.NumCapas
            tabla.Rows.Add("Capa " & i, poliza(i).Prima, bruta(i).Prima, poliza.ROL(i), DBNull.Value)
            neta += poliza(i).Prima
            total += bruta(i).Prima
        Next
        tabla.Rows.Add("Retención", neta, total, DBNull.Value, DBNull.Value)
        Return tabla
    End Function

    ''' <summary>
    ''' The premium table with the number of reinstatements of each layer: the layer's loss in the
    ''' worst of the simulated years, in whole layer widths.
    ''' </summary>
    Public Function TablaReinstalaciones(ByVal numeroSimulaciones As Integer, ByVal semilla As Integer) As DataTable
        Dim tabla As DataTable = TablaPrimas()
        Dim años As List(Of Double)() = Simula(numeroSimulaciones, semilla)
        For i As Integer = 1 To Poliza.NumCapas
            Dim piso As Double = Poliza(i - 1).Limite
            Dim ancho As Double = Poliza.AnchoCapa(i)
            Dim peor As Double = 0
            For Each año As List(Of Double) In años
                Dim enCapa As Double = 0
                For Each perdida As Double In año
                    enCapa += Math.Min(Math.Max(perdida - piso, 0), ancho)
                Next
                peor = Math.Max(peor, enCapa)
            Next
            tabla.Rows(i - 1)(4) = Int(peor / ancho)
        Next
        Return tabla
    End Function

#End Region

#Region "Curvas"

    ''' <summary>Rows of (return period, retained loss of the portfolio) at 027's default return periods.</summary>
    Public Function CurvaBruta() As Double(,)
        Dim tr() As Single = CResEvaluacion.PeriodosRetornoDefault
        Dim curva(UBound(tr) - 1, 1) As Double
        For i As Integer = 1 To UBound(tr)
            curva(i - 1, 0) = tr(i)
            curva(i - 1, 1) = mvarResultados.generaPerdida(tr(i), ClaseDePerdida.Retenida)
        Next
        Return curva
    End Function

    ''' <summary>The gross curve with each loss net of the layers (PerdidaNeta).</summary>
    Public Function CurvaNeta() As Double(,)
        Dim curva(,) As Double = CurvaBruta()
        For i As Integer = 0 To curva.GetUpperBound(0)
            curva(i, 1) = PerdidaNeta(curva(i, 1))
        Next
        Return curva
    End Function

    ''' <summary>
    ''' Rows of (return period, annual aggregate loss) at 027's default return periods: the loss of
    ''' the simulated years exceeded in one year of every return period (the largest where the years
    ''' are fewer than the period).
    ''' </summary>
    Public Function CurvaAcumuladaAnual(ByVal numeroSimulaciones As Integer, ByVal semilla As Integer) As Double(,)
        Dim anuales As List(Of Double) = Simula(numeroSimulaciones, semilla).Select(Function(a) a.Sum()).OrderByDescending(Function(p) p).ToList()
        Dim tr() As Single = CResEvaluacion.PeriodosRetornoDefault
        Dim curva(UBound(tr) - 1, 1) As Double
        For i As Integer = 1 To UBound(tr)
            Dim k As Integer = Math.Max(CInt(Math.Floor(numeroSimulaciones / tr(i))), 1)
            curva(i - 1, 0) = tr(i)
            curva(i - 1, 1) = anuales(k - 1)
        Next
        Return curva
    End Function

#End Region

#Region "Simulación"

    ''' <summary>
    ''' The events of numeroSimulaciones years: they come at the annual rate of every loss (the
    ''' retained loss curve of the model at its smallest loss), each with a loss drawn from the curve,
    ''' with Visual Basic's random numbers from the seed. One list of losses per year.
    ''' </summary>
    Private Function Simula(ByVal numeroSimulaciones As Integer, ByVal semilla As Integer, Optional ByVal tiempos As List(Of Double) = Nothing) As List(Of Double)()
        Dim curva As Curva = mvarResultados.getDirectLossCurve(ClaseDePerdida.Retenida)
        Dim tasa As Double = curva.Y(1)
        Dim años(numeroSimulaciones - 1) As List(Of Double)
        For a As Integer = 0 To numeroSimulaciones - 1
            años(a) = New List(Of Double)
        Next
        If tasa <= 0 Then Return años

        Rnd(-1)
        Randomize(semilla)
        Dim t As Double = 0
        Do
            t += -Math.Log(Rnd()) / tasa
            If t >= numeroSimulaciones Then Exit Do
            Dim perdida As Double = curva.GetX(Rnd() * tasa)
            años(CInt(Math.Floor(t))).Add(perdida)
            If tiempos IsNot Nothing Then tiempos.Add(t)
        Loop
        Return años
    End Function

    ''' <summary>
    ''' Writes the simulated events: number, time in years, loss before and after the layers, with
    ''' the header of 027's simulation file.
    ''' </summary>
    Public Sub EscribeSimulacion(ByVal archivo As String, ByVal numeroSimulaciones As Integer, ByVal semilla As Integer)
        Dim tiempos As New List(Of Double)
        Dim perdidas As List(Of Double) = Simula(numeroSimulaciones, semilla, tiempos).SelectMany(Function(a) a).ToList()
        Using sw As New StreamWriter(archivo)
            sw.WriteLine("    N     Time      Before XL   After XL")
            For i As Integer = 0 To perdidas.Count - 1
                sw.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0} {1:F4} {2:F2} {3:F2}", i + 1, tiempos(i), perdidas(i), PerdidaNeta(perdidas(i))))
            Next
        End Using
    End Sub

#End Region

End Class
