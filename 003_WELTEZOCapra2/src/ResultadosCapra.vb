Option Explicit On
Option Strict On

Imports WELTEZO.LossFunctions
Imports WELTEZO.FileTypes

''' <summary>Conserva todos los resultados de una corrida de CAPRA</summary>
''' <History>
''' 27-Feb-2007 Creado a partir del módulo CapraModule. 
''' </History>
Public Class ResultadosCapra

    ''' <summary>
    ''' Passed to ConvierteEnIndividual for every scenario written, so changing it changes the EP,
    ''' VarP, a and b columns of every report.
    ''' </summary>
    Const Rho As Double = 0.2
    ''' <summary>Dos resultados por amenaza, uno para físico y otro para vidas</summary>
    ''' <remarks>Esta matriz principal es realmente la única que necesita ser llenada.
    ''' Las otras que siguen pueden ser llenadas a demanda. Se conservan por consistencia
    ''' con versiones anteriores de las funciones</remarks>
    Public PerdidasPorAmenaza() As ResultadosAmenaza
    ''' <summary>Escala de pérdidas. Solo se incluyen una vez</summary>
    Public PerdidaAbscisasFis() As Double
    ''' <summary>La dimensión es número de pérdidas por temporalidades</summary>
    Public PerdidaTasasFis(,) As Double

    ''' <summary>Escala de pérdidas en vidas. Solo se incluyen una vez</summary>
    Public PerdidaAbscisasHum() As Double
    ''' <summary>La dimensión es número de pérdidas en vidas por temporalidades</summary>
    Public PerdidaTasasHum(,) As Double

    'AGREGADO 08-Jul-2016
    Public PeoresFisica As New ArrayList
    Public PeoresHumana As New ArrayList

    ''' <summary>
    ''' Curve arrays are used from index 1; index 0 of the abscissas is never read, so the point
    ''' count is the upper bound, not the length.
    ''' </summary>
    Public ReadOnly Property NumPuntosDeCurva() As Integer
        Get
            If PerdidaAbscisasFis Is Nothing Then
                Return 0
            Else
                Return UBound(PerdidaAbscisasFis)
            End If
        End Get
    End Property
    ''' <summary>Numero de temporalidades</summary>
    Public ReadOnly Property NumTemporalidades As Integer
        Get
            ' PerdidasPorAmenaza(0) is never read by the loops here; temporalities are numbered 1
            ' to the upper bound.
            If PerdidasPorAmenaza Is Nothing Then Return 0
            Return UBound(PerdidasPorAmenaza)
        End Get
    End Property

    ''' <summary>Prima total (todas las temporalidades y todos los archivos de exposición)</summary>
    ''' <remarks>En versiones anteriores de la función, la prima se calculaba en la
    ''' subrutina de carga, antes de hacer ajustes de las pérdidas, siguiendo reglas
    ''' que no son compatibles con la definición estándar. 
    ''' Ahora se calcula con la definición estándar, a partir de todas las pérdidas
    ''' individuales de todas las temporalidades</remarks>
    Public ReadOnly Property PrimaTotal As PrimaMultiple
        Get
            Dim i As Integer
            ' With zero temporalities the loop does not run and the cleared value is returned.
            Dim prima As PrimaMultiple = Nothing
            prima.Clear()
            For i = 1 To NumTemporalidades
                prima += PerdidasPorAmenaza(i).Prima
            Next
            Return prima
        End Get
    End Property


    ''' <summary>
    ''' Every array gets one extra slot 0. In the rate matrices, column 0 holds the curve for all
    ''' temporalities, which the report and NuABeta read as the total. Example: (10, 3) gives
    ''' abscissas 0..10 and rates (0..10, 0..3), so there are 10 points and 3 temporalities.
    ''' </summary>
    Public Sub New(ByVal numTemporalities As Integer, ByVal numValoresPerdida As Integer)
        ReDim PerdidasPorAmenaza(numTemporalities)
        ReDim PerdidaAbscisasFis(numValoresPerdida)
        ReDim PerdidaTasasFis(numValoresPerdida, numTemporalities)
        ReDim PerdidaAbscisasHum(numValoresPerdida)
        ReDim PerdidaTasasHum(numValoresPerdida, numTemporalities)
    End Sub


    ''' <summary>Escribe los datos para una clase de pérdida (física o humana)</summary>
    ''' <remarks>Es diferente de la que Comisiones produce</remarks>
    Public Sub EscribeResultados(ByVal ArchivoBase As String, _
                                                    ByVal clase As ClaseDePerdida, _
                                                    Optional ByVal PMLPorAmenaza As Boolean = True, _
                                                    Optional ByVal TiempoCalculo As String = "")

        Dim texto As String
        Dim numTmp, numEsc, i, Archivo As Integer
        ' For example, base "run" with the physical class writes "run_Total.res". OpenMode.Output
        ' overwrites an existing file.
        Dim Archivo1 As String = ArchivoBase & "_" & clase.ToString & ".res"


        Archivo = FreeFile()
        FileOpen(Archivo, Archivo1, OpenMode.Output, OpenAccess.Write)
        Try

            PrintLine(Archivo, "No. de temporalidades:             " & NumTemporalidades)
            PrintLine(Archivo, "No. de puntos:               " & NumPuntosDeCurva)
            PrintLine(Archivo, "Tiempo de cálculo:           " & TiempoCalculo)
            PrintLine(Archivo, "                             ")

            '11-abr-2006 agrego todos los lados
            '05-ago-2005 cambió totalmente el formato
            'Escenarios.
            PrintLine(Archivo, "Escenarios de todas las temporalidades. Lás pérdidas incluyen todos los archivos de exposición")
            PrintLine(Archivo, "Temporalidad            Escenario                           Frecuencia       EP          VarP        a           b          EXP")
            For numTmp = 1 To NumTemporalidades
                '**Para cada escenario**
                For numEsc = 1 To PerdidasPorAmenaza(numTmp).NumEscenarios
                    '*** 10-abr-2006 se hace una para cada tipo de pérdida
                    If PerdidasPorAmenaza(numTmp).Perdida(numEsc).PorClase(clase).Expuesto <= 0 Then Continue For

                    'Convierte la pérdida en individual para calcular los parámetros
                    Dim perdidaIndividual As PerdidaIndividual
                    ' A separate individual loss is built for each class, so physical and human lines
                    ' of the same scenario carry different parameters.
                    perdidaIndividual = PerdidasPorAmenaza(numTmp).Perdida(numEsc).PorClase(clase).ConvierteEnIndividual(Rho)
                    Dim a As Double
                    Dim b As Double
                    ' a and b come back through the ByRef arguments.
                    perdidaIndividual.ObtenerABFicticia(a, b)


                    'Descripción básica del escenario (números y nombre)
                    texto = "   " & Format(numTmp, "00") & "    " _
                      & Format(numEsc, "00000") & "  " _
                      & Mid(PerdidasPorAmenaza(numTmp).NombreEscenario(numEsc), 1, 40) _
                      & " "

                    'Parámetros estadísticos de la pérdida
                    Print(Archivo, texto, TAB(60), _
                        Format(PerdidasPorAmenaza(numTmp).Frecuencia(numEsc), " 0.00000E+00") _
                        & Format(perdidaIndividual.Esperanza, " 0.00000E+00") _
                        & Format(perdidaIndividual.DesviacionEstandar ^ 2, " 0.00000E+00") _
                        & Format(a, " 0.00000E+00") _
                        & Format(b, " 0.00000E+00") _
                        & Format(perdidaIndividual.ValorExpuesto, " 0.00000E+00"))

                    PrintLine(Archivo, " ")

                Next numEsc
            Next numTmp
            PrintLine(Archivo, "  ")
            PrintLine(Archivo, "  ")
            PrintLine(Archivo, "Curva de pérdidas globales (todos los archivos de exposición")

            '11-abr-2006 agrego todos los lados
            '05-ago-2005 manda imprimir los resultados para las pérdidas físicas
            'Global
            '**Encabezado**
            Print(Archivo, "Pérdida        Total    ")
            ' This test must match the one in the row loop, or the header and data columns stop lining
            ' up.
            If PMLPorAmenaza Then
                For numTmp = 1 To NumTemporalidades
                    Print(Archivo, "Temporalidad " & numTmp & "  ")
                Next numTmp
            End If
            PrintLine(Archivo, "  ")

            For i = 1 To NumPuntosDeCurva

                '11-abr-2006 hace un ciclo para los tres lados
                Select Case clase
                    ' Column 0 is the total curve. The per-temporality columns follow only when
                    ' PMLPorAmenaza is set.
                    Case ClaseDePerdida.Total
                        Print(Archivo, Format(PerdidaAbscisasFis(i), "scientific"), _
                          Format(PerdidaTasasFis(i, 0), "scientific") & "   ")
                    Case ClaseDePerdida.Humana
                        Print(Archivo, Format(PerdidaAbscisasHum(i), "scientific"), _
                           Format(PerdidaTasasHum(i, 0), "scientific") & "   ")
                End Select

                If PMLPorAmenaza Then
                    For numTmp = 1 To NumTemporalidades
                        If clase = ClaseDePerdida.Total Then
                            Print(Archivo, Format(PerdidaTasasFis(i, numTmp), "scientific") & "   ")
                        ElseIf clase = ClaseDePerdida.Humana Then
                            Print(Archivo, Format(PerdidaTasasHum(i, numTmp), "scientific") & "   ")
                        End If
                    Next numTmp
                End If

                PrintLine(Archivo, "  ")
            Next
            PrintLine(Archivo, "  ")
            PrintLine(Archivo, "  ")

            '11-abr-2006 imprime una todos los Archivos de exposición
            'ahora sí todas las Temporalidades
            PrintLine(Archivo, "Primas")
            For numTmp = 1 To NumTemporalidades
                PrintLine(Archivo, "  ")
                PrintLine(Archivo, "Amenaza ", numTmp)
                PrintLine(Archivo, "Prima total  :", Format(PerdidasPorAmenaza(numTmp).Prima.PorClase(clase), "currency"))
            Next
            PrintLine(Archivo, "  ")
            'Imprime la prima total
            PrintLine(Archivo, "Todas las temporalidades y archivos de exposición")
            ' PrimaTotal is recomputed on every read by summing all temporalities.
            PrintLine(Archivo, "Prima total  :", Format(PrimaTotal.PorClase(clase), "currency"))

            PrintLine(Archivo, "  ")
            PrintLine(Archivo, "  ")
            '5-ago-2005 Agrega escenarios críticos
            '**Muestra los escenarios críticos**
            PrintLine(Archivo, "Escenarios críticos")
            PrintLine(Archivo, " N   Tmp   Esc     Frec      E(P)    Nombre")
            ' At most five are printed. The count comes from PeoresFisica for both classes, so
            ' PeoresHumana needs at least as many entries. The lists are 0-based, hence i - 1.
            Dim numEscenariosCriticosAImprimir = Math.Min(5, PeoresFisica.Count)
            For i = 1 To numEscenariosCriticosAImprimir
                Dim critico As New ResultadosEscenarioParciales(New PerdidaColectivaMultiple(), Nothing, "", Nothing, Nothing)
                Select Case clase
                    Case ClaseDePerdida.Total
                        critico = CType(PeoresFisica(i - 1), ResultadosEscenarioParciales)
                    Case ClaseDePerdida.Humana
                        critico = CType(PeoresHumana(i - 1), ResultadosEscenarioParciales)
                End Select

                PrintLine(Archivo, _
                          Format(i, "000") & "  " _
                       & Format(critico.Tempo, "000") & "  " _
                       & Format(critico.Escenario, "00000") & "  " _
                       & Format(critico.Frecuencia, "scientific") & "  " _
                       & Format(critico.Perdida.PorClase(clase).Esperanza, "scientific") & "  " _
                       & critico.Nombre)
            Next i

        Finally
            FileClose(Archivo)
        End Try
    End Sub



    ''' <summary>Convierte una tasa de excedencia en abcisa (no. de amenazas) usando la escala total</summary>
    Public Function NuABeta(ByVal tasaObjetivo As Double, ByVal indexCurva As Integer, ByVal clase As ClaseDePerdida) As Double
        ' Index 0 is accepted and selects the total curve in column 0.
        If indexCurva < 0 Or indexCurva > Me.NumTemporalidades Then
            Throw New IndexOutOfRangeException("No existe la amenaza " & indexCurva)
        End If

        Dim indexUltimo As Integer = 0
        Dim nu(Me.NumPuntosDeCurva) As Double
        Dim TasaExed(Me.NumPuntosDeCurva) As Double
        Dim i As Integer
        For i = 1 To Me.NumPuntosDeCurva
            Select Case clase
                Case ClaseDePerdida.Total
                    nu(i) = PerdidaAbscisasFis(i)
                    TasaExed(i) = PerdidaTasasFis(i, indexCurva)
                Case ClaseDePerdida.Humana
                    nu(i) = PerdidaAbscisasHum(i)
                    TasaExed(i) = PerdidaTasasHum(i, indexCurva)
            End Select
            ' Only the leading run of positive rates is kept, because the logarithms below need
            ' them. Points after the first zero are dropped even if they are positive.
            If TasaExed(i) <= 0 Then Exit For
            indexUltimo = i

        Next i

        'Corta los arreglos en el último valor mayor que cero
        ReDim Preserve nu(indexUltimo)
        ReDim Preserve TasaExed(indexUltimo)


        ' With fewer than two positive points there is no segment to interpolate on, so 0 is
        ' returned.
        If indexUltimo < 2 Then
            'si el índice es uno o cero, se devuelve cero
            Return 0
        End If

        ' Outside the curve the result is clamped to the end abscissas. Rates are expected to fall
        ' as the abscissa grows.
        If tasaObjetivo > TasaExed(1) Then
            'esta condición falla solo para valores por encima del valor máximo o por debajo
            'del valor mínimo
            Return nu(1)

        ElseIf tasaObjetivo < TasaExed(indexUltimo) Then
            Return nu(indexUltimo)

        Else

            'Para los valores dentro de la curva. Se intenta que encuentre dos consecutivos
            'tales que el objetivo quede entre los dos
            For i = 1 To indexUltimo - 1
                'Si entre los dos valores

                If (tasaObjetivo - TasaExed(i)) * (tasaObjetivo - TasaExed(i + 1)) <= 0 Then
                    'encontró el par de valores entre los cuales intepolará
                    Dim m As Double = Math.Log(TasaExed(i + 1) / TasaExed(i))
                    ' This is a power-law fit between two points, rate proportional to nu^-beta.
                    ' Abscissas must be positive and distinct. Example: rates 0.1 and 0.01 at nu 1
                    ' and 10 give beta = 1, and a target of 0.05 gives 1 * (0.1 / 0.05)^1 = 2.
                    Dim n As Double = Math.Log(nu(i + 1) / nu(i))
                    Dim beta As Double = -m / n
                    Dim res As Double = nu(i) * (TasaExed(i) / tasaObjetivo) ^ (1 / beta)

                    Return res
                End If
            Next
            'si llega hasta aquí, no encontró un par de valores
            Throw New IndexOutOfRangeException("Falla inesperada en NuABeta " & indexCurva)
        End If

    End Function
End Class
