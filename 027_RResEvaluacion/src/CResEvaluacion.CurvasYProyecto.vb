' Computes the evaluation's loss curves, tables of critical scenarios and DBF field mappings, and
' saves or loads the whole project as a binary file. Each direct curve samples exceedance rates
' over a range of loss levels through BetaAnu. CalculaPMLInverso then reads those curves to seed
' NuaBeta at fixed return periods, so the direct curves must be built first. The curva* functions
' turn the stored curves into return period against percent of value for plotting, cut off at
' TRMax. cargarProyecto reads fields in the exact order guardarProyecto writes them, and then
' rebuilds the curves. Progress is reported through the AvanceCalculo event, with steps counted by
' a Relojito.
Option Strict Off
Option Explicit On

Imports WELTEZO.LossFunctions
Imports WELTEZO.LossFunctions.PMLFunctions
Imports WELTEZO.Seguro
Imports WELTEZO.MiniGraph
Imports System.Drawing
Imports System.ComponentModel
Imports System.IO
Imports WELTEZO.FileTypes
Imports R.ClasesVarias
Imports System.Reflection
Imports WELTEZO.Herramientas


Partial Public Class CResEvaluacion
    'esto es la fecha en la que se generan los resultados que se guardan en la BD


    'datos de seguro

    'Ressultados para la evaluacion


    'objeto para notificaciones

    'Declaración de las tablas
    'Para Definir formatos / tablas usar las definiciones en fileTypes

#Region "Generación de Información"
    ''' <summary>
    ''' Fills both tables with the same top N scenarios, once ranked by total loss and once by
    ''' retained loss; each EscenariosCriticos call raises its own progress events up to 100.
    ''' </summary>
    Public Sub generaTablasEscenariosCriticos(ByVal N As Integer, _
                                              ByRef TablaTotal As DataTable, _
                                              ByRef TablaRetenida As DataTable)
        TablaTotal = EscenariosCriticos(N, ClaseDePerdida.Total)
        TablaRetenida = EscenariosCriticos(N, ClaseDePerdida.Retenida)
    End Sub
    ''' <summary>
    ''' Tr is 1-based and slot 0 stays unused, so only Tr(1) is computed. For example, newTret = 500
    ''' becomes probability 1/500 = 0.002 inside CalculaPMLInverso. When results are flagged
    ''' correct, the direct PML curves must already exist.
    ''' </summary>
    Public Function generaPerdida(ByVal newTret As Single, ByVal clase As ClaseDePerdida) As Double
        Dim Tr(1) As Single

        Tr(1) = newTret
        Dim pr As PrimaMultiple() = CalculaPMLInverso(Tr)

        Return pr(1).PorClase(clase)
    End Function
    ''' <summary>
    ''' Element 0 of BetaAnu is used as the annual exceedance rate, and the return period is its
    ''' reciprocal: 0.004 gives 250. Because rp is a Double, a rate of 0 yields Infinity rather than
    ''' an exception.
    ''' </summary>
    Public Function generaPeriodoRetorno(ByVal newPerdida As Double, ByVal clase As ClaseDePerdida) As Double

        Dim rp As Double = BetaAnu(newPerdida, clase, mvarPerdidasPorAmenaza, mvarRho)(0)

        Return 1 / rp
    End Function
    Public Function generaCurvasEscenariosMaximos(ByVal N As Integer) As MiniGRAPH


        Return Nothing
    End Function
    Public Sub generaPrimasPorCapa(ByRef TablaRetenida As DataTable)


        Dim primasTotales As Double = 0
        For p As Integer = 1 To Me.NumPolizas
            Dim primapoliza As Double = 0
            For capas As Integer = 1 To Me(p).NumCapas
                Dim primacapa As Double = Me(p).Capas(capas).Prima
                primapoliza += primacapa

            Next
            Dim clv = Me(p).Clave

            primasTotales += primapoliza
        Next


    End Sub
#End Region

#Region "Curvas"
    ''' <summary>
    ''' Plots total loss as percent of total value against return period.
    ''' </summary>
    Private Function curvaPMLTotal() As Curva
        Dim col As Color = Color.Blue
        ' All three conditions are evaluated because Or does not short-circuit. If any one is
        ' non-positive, a flat zero curve is drawn instead.
        If (mvarPMLTotal.Y(1) <= 0 Or Me.Prima.Total <= 0 Or mvarMaxExpuesto.Total <= 0) Then
            Return curvaPMLNula(col)

        Else

            ' Arrays are sized NumPuntos + 1 so that indexes run from 1; element 0 stays 0.
            Dim x() As Double = New Double(mvarPMLTotal.NumPuntos) {}
            Dim y() As Double = New Double(mvarPMLTotal.NumPuntos) {}

            For i As Integer = 1 To mvarPMLTotal.NumPuntos
                If mvarPMLTotal.Y(i) > 0 Then
                    ' The stored Y is a rate, so its reciprocal is the return period. A zero rate
                    ' is given 2 * TRMax = 9000, which guarantees the cut below.
                    x(i) = 1 / mvarPMLTotal.Y(i)
                Else
                    x(i) = 2 * TRMax
                End If
                ' Loss 2,000,000 over a total value of 100,000,000 plots as 2.
                y(i) = mvarPMLTotal.X(i) / mvarValores.Total * 100
                ' The first point beyond TRMax (4500) is kept as the last one: ReDim Preserve
                ' trims both arrays to indexes 0..i and the loop stops.
                If x(i) > TRMax Then
                    ReDim Preserve x(i)
                    ReDim Preserve y(i)
                    Exit For
                End If

            Next i

            Dim cm As New Curva(1, col)
            cm.SetValues(x, y)

            Return cm
        End If

    End Function
    ''' <summary>
    ''' Same construction as the total curve but for retained loss. usarTotal only chooses the
    ''' denominator, total or retained value, so both curves can share one scale.
    ''' </summary>
    Private Function curvaPMLRetenido(ByVal usarTotal As Boolean) As Curva
        Dim col As Color = Color.Red
        If (mvarPMLRetenido.Y(1) <= 0 Or Me.Prima.Retenida <= 0 Or mvarMaxExpuesto.Retenida <= 0) Then
            Return curvaPMLNula(col)

        Else

            Dim x() As Double = New Double(mvarPMLRetenido.NumPuntos) {}
            Dim y() As Double = New Double(mvarPMLRetenido.NumPuntos) {}

            Dim retorno As Integer = 0
            For i As Integer = 1 To mvarPMLRetenido.NumPuntos
                If mvarPMLRetenido.Y(i) > 0 Then
                    x(i) = 1 / mvarPMLRetenido.Y(i)
                Else
                    x(i) = 2 * TRMax
                End If
                If usarTotal Then
                    y(i) = mvarPMLRetenido.X(i) / mvarValores.Total * 100
                Else
                    y(i) = mvarPMLRetenido.X(i) / mvarValores.Retenida * 100
                End If
                If x(i) > TRMax Then
                    ReDim Preserve x(i)
                    ReDim Preserve y(i)
                    Exit For
                End If

            Next i

            Dim cm As New Curva(1, col)
            cm.SetValues(x, y)

            Return cm
        End If

    End Function
    ''' <summary>
    ''' Like the retained curve, but each gross retained loss first goes through cabpol.BrutaANeta
    ''' for QuienPaga.CIA, so y is the net loss as a percent of retained value.
    ''' </summary>
    Private Function curvaXL(ByVal cabpol As CabezaPoliza) As Curva
        Dim col As Color = Color.Red
        If (mvarPMLRetenido.Y(1) <= 0 Or Me.Prima.Retenida <= 0 Or mvarMaxExpuesto.Retenida <= 0) Then
            Return curvaPMLNula(col)

        Else

            Dim x() As Double = New Double(mvarPMLRetenido.NumPuntos) {}
            Dim y() As Double = New Double(mvarPMLRetenido.NumPuntos) {}

            Dim retorno As Integer = 0
            For i As Integer = 1 To mvarPMLRetenido.NumPuntos
                If mvarPMLRetenido.Y(i) > 0 Then
                    x(i) = 1 / mvarPMLRetenido.Y(i)
                Else
                    x(i) = 2 * TRMax
                End If
                Dim perdidaBruta As Double = mvarPMLRetenido.X(i)
                Dim perdidaNeta As Double = cabpol.BrutaANeta(perdidaBruta, QuienPaga.CIA)
                y(i) = perdidaNeta / mvarValores.Retenida * 100

                If x(i) > TRMax Then
                    ReDim Preserve x(i)
                    ReDim Preserve y(i)
                    Exit For
                End If

            Next i

            Dim cm As New Curva(1, col)
            cm.SetValues(x, y)

            Return cm
        End If

    End Function
    Private Function curvaPMLNula(ByVal cl As System.Drawing.Color) As Curva
        ' Placeholder curve at the default return periods 50 to 4500 with zero loss; np is 9 and
        ' slot 0 stays at 0.
        Dim pr() As Single = PeriodosRetornoDefault
        Dim np As Integer = UBound(pr)

        Dim TMLHost(np) As Double
        Dim TMLRetenido(np) As Double

        For i As Integer = 1 To np
            TMLHost(i) = pr(i)
            TMLRetenido(i) = 0
        Next

        Dim cm As New Curva(1, cl)
        cm.SetValues(TMLHost, TMLRetenido)

        Return cm
    End Function
    ''' <summary>
    ''' Samples 50 loss levels evenly from minX to 95% of the class's maximum exposure and stores
    ''' BetaAnu's rate at each one. For example, exposure 1,000,000 gives maxX = 950,000 and a step
    ''' of about 19,387.76. With zero exposure, the 2 * minX floor keeps maxX at 1.9e-5, so the step
    ''' stays positive.
    ''' </summary>
    Public Function getDirectLossCurve(ByVal clase As ClaseDePerdida) As Curva

        'funcion que halla PML para una clase de loss (en especial 
        'imponte a la función usada para hallar TRG
        Dim cm As New Curva

        Dim porCIa As Double = 0.95
        Dim NumPuntos As Integer = 50
        Dim x() As Double = New Double(NumPuntos) {}
        Dim y() As Double = New Double(NumPuntos) {}
        Dim paso As Double
        Dim minX As Double = 0.00001
        Dim maxX As Double = porCIa * Math.Max(mvarMaxExpuesto.PorClase(clase), 2 * minX)

        paso = (maxX - minX) / (NumPuntos - 1)

        Dim rt As New Relojito(NumPuntos, My.Resources.Idioma.PML_Directo)

        For i As Integer = 1 To NumPuntos
            x(i) = minX + (i - 1) * paso
            y(i) = BetaAnu(x(i), clase, mvarPerdidasPorAmenaza, mvarRho)(0)

            ' Progress is raised at every point, unlike CalculaPMLInverso, which raises it only
            ' when Dice returns True.
            RaiseEvent AvanceCalculo(rt.Mensaje(i), rt.AvancePorcentaje(i))
        Next

        RaiseEvent AvanceCalculo(My.Resources.Idioma.TerminoPML_Directo, 100.0#)

        cm.SetValues(x, y)
        Return cm
    End Function
    ''' <summary>
    ''' The order matters: CalculaPMLInverso reads these three curves through GetX when
    ''' mvarResultadosCorrectos is set.
    ''' </summary>
    Private Sub CalculaPML()

        mvarPMLTotal = getDirectLossCurve(ClaseDePerdida.Total)
        mvarPMLRetenido = getDirectLossCurve(ClaseDePerdida.Retenida)
        mvarPMLHumano = getDirectLossCurve(ClaseDePerdida.Humana)


        mvarPMLInverso = CalculaPMLInverso(PeriodosRetornoDefault)

    End Sub
    ''' <summary>
    ''' Works over indexes 1 to UBound(Tr), so Tr(0) is never read. Each return period becomes a
    ''' probability, the direct curves' loss at that probability is passed to NuaBeta as its last
    ''' argument, and the result is bounded by the class's maximum exposure. The seeds are 0 when
    ''' results are not flagged correct.
    ''' </summary>
    Private Function CalculaPMLInverso(ByVal Tr() As Single) As PrimaMultiple()
        Dim num As Integer = UBound(Tr)
        Dim r As Relojito = New Relojito(num, My.Resources.Idioma.CalculandoCurvaPMLInversa)
        Dim pr(num) As PrimaMultiple
        For i As Integer = 1 To num
            Dim prob As Single = 1 / Tr(i)
            Dim H As Double
            Dim Cia As Double
            Dim n As Double
            If (mvarResultadosCorrectos) Then
                H = mvarPMLTotal.GetX(prob)
                Cia = mvarPMLRetenido.GetX(prob)
                n = mvarPMLHumano.GetX(prob)

            Else
                H = 0
                Cia = 0
                n = 0
            End If
            Dim LT As Double = NuaBeta(prob, mvarMaxExpuesto.Total, ClaseDePerdida.Total, mvarPerdidasPorAmenaza, mvarRho, H)
            Dim LR As Double = NuaBeta(prob, mvarMaxExpuesto.Retenida, ClaseDePerdida.Retenida, mvarPerdidasPorAmenaza, mvarRho, Cia)
            Dim LH As Double = NuaBeta(prob, mvarMaxExpuesto.Humana, ClaseDePerdida.Humana, mvarPerdidasPorAmenaza, mvarRho, n)

            Dim x As New PrimaMultiple(LT, LR, LH)
            ' Each slot holds one PrimaMultiple with the total, retained and human losses for that
            ' return period, so callers select a class through PorClase.
            pr(i) = New PrimaMultiple(LT, LR, LH)
            If (r.Dice()) Then
                RaiseEvent AvanceCalculo(r.Mensaje(i), r.AvancePorcentaje(i))
            End If
        Next
        RaiseEvent AvanceCalculo(My.Resources.Idioma.TerminoCurvaPMLinversa, 100)
        Return pr
    End Function
    ''' <summary>
    ''' Takes at most 5 of the largest scenarios from each active tempo, sorts the pooled list for
    ''' the class, and writes the first N into a three-column text table. For example, 3 active
    ''' tempos give at most 15 candidates, and N = 10 keeps the first 10 after sorting.
    ''' </summary>
    Private Function EscenariosCriticos(ByVal N As Integer, ByVal clase As ClaseDePerdida) As DataTable
        Dim r As Relojito = New Relojito(Me.NumTempos, My.Resources.Idioma.CalculandoEscenariosMaximos)
        RaiseEvent AvanceCalculo(My.Resources.Idioma.CalculandoEscenariosMaximos, r.AvancePorcentaje(0))
        Dim RescParList As ArrayList = New ArrayList
        For tem As Integer = 1 To Me.NumTempos
            If (mvarPerdidasPorAmenaza(tem).Activa) Then
                Dim listaTemp As ArrayList = mvarPerdidasPorAmenaza(tem).GetMayoresEscenarios(clase, 5, tem, Criterio.normal)
                RescParList.AddRange(listaTemp)
            End If
            RaiseEvent AvanceCalculo(r.Mensaje(tem), r.AvancePorcentaje(tem))
        Next
        r = Nothing
        Dim cmp As ComparadorEscenariosParciales = New ComparadorEscenariosParciales(Criterio.normal, clase)
        RescParList.Sort(cmp)

        Dim table As System.Data.DataTable = New System.Data.DataTable

        ' Column names come from the localized resources, so headers follow the UI language and
        ' rows must be indexed by the same resource strings.
        table.Columns.Add(My.Resources.Idioma.Nombre, System.Type.GetType("System.String"))
        table.Columns.Add(My.Resources.Idioma.Esperanza, System.Type.GetType("System.String"))
        table.Columns.Add(My.Resources.Idioma.Expuesto, System.Type.GetType("System.String"))

        For i As Integer = 1 To N
            ' Stops early when there are fewer candidates than N, so the table can have fewer than
            ' N rows or none.
            If (RescParList.Count < i) Then Exit For

            Dim resPar As ResultadosEscenarioParciales = RescParList(i - 1)
            Dim newRow As DataRow = table.NewRow
            newRow(My.Resources.Idioma.Nombre) = resPar.Nombre
            ' Amounts are stored as currency text with 2 decimals, not as numbers.
            newRow(My.Resources.Idioma.Esperanza) = FormatCurrency(resPar.Perdida.PorClase(clase).Esperanza, 2, , , )
            newRow(My.Resources.Idioma.Expuesto) = FormatCurrency(resPar.Perdida.PorClase(clase).Expuesto, 2, , , )
            table.Rows.Add(newRow)

        Next

        RaiseEvent AvanceCalculo(My.Resources.Idioma.TerminoEscenariosMaximos, 100)
        Return table


    End Function
#End Region


#Region "Funciones para camposNuestros"
    ''' <summary>
    ''' The output has one slot per input name and is placed by each DBF field's orden, not by input
    ''' order. Orden must lie between 1 and the input count, and unmatched slots keep a single
    ''' space.
    ''' </summary>
    Private Function camposNuestros(ByVal nombreCamposNuestros As ArrayList) As ArrayList
        'convierte una lista de nombres de campos en nuestra 
        'nomenclaruta en una lista de nombres de campos en la nomenclatura
        'de la DBF
        Dim salida As ArrayList = New ArrayList


        For Each c As String In nombreCamposNuestros
            salida.Add(" ")
        Next

        For Each c As String In nombreCamposNuestros
            Dim FD As CampoGeneralDBF = CType(mvarCamposDBF(c), CampoGeneralDBF)
            If mvarCamposDBF.Contains(c) Then salida(FD.orden - 1) = FD.Campo
        Next

        Return salida
    End Function
    ''' <summary>
    ''' Same mapping with empty-string slots, but the premium fields in the Case list are left out.
    ''' Empty slots are then squeezed out: inputs [A with orden 2, PR_T] give ["", colA] and then
    ''' [colA].
    ''' </summary>
    Private Function camposNuestros2(ByVal nombreCamposNuestros As ArrayList) As ArrayList
        'convierte una lista de nombres de campos en nuestra 
        'nomenclaruta en una lista de nombres de campos en la nomenclatura
        'de la DBF
        Dim salida As ArrayList = New ArrayList
        Dim aux As ArrayList = New ArrayList


        For Each c As String In nombreCamposNuestros
            salida.Add("")
        Next

        For Each c As String In nombreCamposNuestros


            Dim FD As CampoGeneralDBF = CType(mvarCamposDBF(c), CampoGeneralDBF)

            Select Case c
                Case "PR_T", "PR_R", "PR_T_AM", "PR_R_AM", "PR_T_DEV", "PR_R_DEV", "PR_T_NODEV", "PR_R_NODEV"

                Case Else
                    If mvarCamposDBF.Contains(c) Then salida(FD.orden - 1) = FD.Campo

            End Select


        Next

        For l As Integer = 0 To salida.Count - 1
            If salida(l).ToString = "" Then
                Continue For
            End If

            aux.Add(salida(l))

        Next
        salida = Nothing


        Return aux
    End Function
#End Region

#Region "Funciones para CamposEstáticos"
    'Declaraciones de texto y posiciones
    Private Function GetCampo(ByVal nombreCampo As String, ByVal tipo As Type) As DBFFieldDescriptor
        Dim tipoDato As Char
        Dim longitud As Byte
        Dim decimales As Byte

        ' Maps the value's .NET type to a DBF type, width and decimals. Dates are stored as
        ' 11-character text, strings as 20 characters (25 for NUM_POLIZA), and Int32 as numeric
        ' width 9. Doubles are float width 15 with 6 decimals for LONGITUD and LATITUD, otherwise
        ' 2. Byte is numeric width 4, Single is float 15 with 2 decimals, and any other type is
        ' 20-character text.
        Select Case tipo.Name
            Case "DateTime"
                tipoDato = "C"c
                longitud = 11
                decimales = 0
            Case "String"
                tipoDato = "C"c
                longitud = 20
                decimales = 0
                If nombreCampo = "NUM_POLIZA" Then longitud = 25
            Case "Int32"
                tipoDato = "N"c
                longitud = 9
                decimales = 0
            Case "Double"
                tipoDato = "F"c
                longitud = 15
                If nombreCampo = "LONGITUD" Or nombreCampo = "LATITUD" Then
                    decimales = 6
                Else
                    decimales = 2
                End If
            Case "Byte"
                tipoDato = "N"c
                longitud = 4
                decimales = 0
            Case "Single"
                tipoDato = "F"c
                longitud = 15
                decimales = 2
            Case Else
                tipoDato = "C"c
                longitud = 20
                decimales = 0
        End Select

        Return New DBFFieldDescriptor(nombreCampo, tipoDato, longitud, decimales)

    End Function
    ''' <summary>
    ''' Looks up a reflected method registered under nombre in the shared mvarMetodos and invokes it
    ''' on mini. Every argument is Nothing, sized to the parameter count. An unknown name or any
    ''' exception raised by the call returns Nothing.
    ''' </summary>
    Public Shared ReadOnly Property ValorParaDBF(ByVal nombre As String, ByVal mini As MiniEdificio) As Object
        Get
            If Not mvarMetodos.ContainsKey(nombre) Then Return Nothing

            Dim refMethod As MethodInfo = mvarMetodos(nombre)
            Dim CG As CampoGeneralDBF = mvarCamposDBF(nombre)
            Dim prm() As ParameterInfo = refMethod.GetParameters
            Dim count As Integer = prm.Count

            Dim parm(count - 1) As Object
            Try
                Dim o As Object = refMethod.Invoke(mini, parm)
                Return o
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the first method whose name matches exactly, so with overloads the one listed first
    ''' wins. Returns Nothing if none matches.
    ''' </summary>
    Private Shared Function GetMetodo(ByVal metodo As String, ByVal mi() As MethodInfo) As MethodInfo
        For Each m As MethodInfo In mi
            If m.Name = metodo Then Return m
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Invokes refMethod on clase with index as the first argument when the method takes
    ''' parameters; any further arguments are Nothing. A failing call returns Nothing instead of
    ''' throwing.
    ''' </summary>
    Private Shared Function GetValorObjeto(ByVal refMethod As MethodInfo, ByVal clase As Object, ByVal metodo As String, ByVal index As Integer) As Object
        Dim prm() As ParameterInfo = refMethod.GetParameters


        Dim count As Integer = prm.Count

        Dim parm(count - 1) As Object
        If count > 0 Then
            parm(0) = index
        End If

        Try
            Dim o As Object = refMethod.Invoke(clase, parm)
            Return o
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

#Region "Funciones para guardar"
    Public Sub guardarProyecto(ByVal archivoBinario As String)
        ' Results are indexed from 1, so a length of 1 or less means no tempo results exist to
        ' save.
        If (mvarPerdidasPorAmenaza Is Nothing) Then _
            Throw New InvalidOperationException(My.Resources.Idioma.LostByAMENothing)

        If (mvarPerdidasPorAmenaza.Length <= 1) Then _
            Throw New InvalidOperationException(My.Resources.Idioma.LossByAMELength1)

        Dim fs As FileStream = Nothing
        Dim bw As BinaryWriter = Nothing
        Try
            Dim r As Relojito = New Relojito(NumTempos + NumEdificios, My.Resources.Idioma.SalvandoProyecto)
            RaiseEvent AvanceCalculo(My.Resources.Idioma.SalvandoProyecto, 0)
            Dim contador As Integer = 0

            ' FileMode.Create replaces any existing file.
            fs = New FileStream(archivoBinario, FileMode.Create)
            bw = New BinaryWriter(fs)

            ' Write order: header, policies, per-tempo results, maximum-loss scenario,
            ' per-building premiums, XL policy. cargarProyecto reads in the same order, so the two
            ' must change together.
            GuardarDatosUnicos(bw)

            'guardando datos por poliza
            For j As Integer = 1 To NumPolizas
                mvarPolizas(j).EscribeBinario(bw)
            Next

            'guardando datos por tempoalr
            For i As Integer = 1 To NumTempos
                mvarPerdidasPorAmenaza(i).GuardarDatos(bw)
                contador += 1
                RaiseEvent AvanceCalculo(r.Mensaje(contador), r.AvancePorcentaje(contador))
            Next

            mvarEPMax.GuardarBinario(bw)

            For i As Integer = 1 To NumEdificios
                mvarPrimasEdificio(i).GuardarBinario(bw)
                contador += 1
                If (r.Dice()) Then
                    RaiseEvent AvanceCalculo(r.Mensaje(contador), r.AvancePorcentaje(contador))
                End If
            Next

            mvarPolizaXL.EscribeBinario(bw)
            RaiseEvent AvanceCalculo(My.Resources.Idioma.ProyectoSalvado, 100)

        Catch ex As Exception
            ' Every failure, including file I/O errors, surfaces as a Win32Exception whose message
            ' starts with "9000: ".
            Throw New Win32Exception("9000: " + ex.Message)
        Finally
            If Not fs Is Nothing Then fs.Close()
            If Not bw Is Nothing Then bw.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Header fields. cargarProyecto reads them as three Int32 values, a Double, two
    ''' length-prefixed strings, a PrimaMultiple, a Boolean and a PrimaMultiple, so each type
    ''' written here must keep matching.
    ''' </summary>
    Private Sub GuardarDatosUnicos(ByRef bw As BinaryWriter)
        Try
            'guardando datos específicos de los resultados
            bw.Write(NumTempos)
            bw.Write(NumEdificios)
            bw.Write(NumPolizas)

            bw.Write(mvarRho)
            bw.Write(mvarModelo)
            ' The date is saved as text through FechaToString and parsed back with StringToDate.
            Dim cad As String = CHerramientas.FechaToString(mvarFechaCorte)
            bw.Write(cad)

            mvarValores.GuardarBinario(bw)
            bw.Write(mvarResultadosCorrectos)
            mvarMaxExpuesto.GuardarBinario(bw)
        Catch ex As Exception
            Throw New Win32Exception("9003 " + ex.Message)
        End Try


    End Sub
#End Region

#Region "Funciones para cargar"
    Public Shared Function cargarProyecto(ByVal archivoBinario As String) As CResEvaluacion
        Dim fs As FileStream = Nothing
        Dim br As BinaryReader = Nothing
        Dim i As Integer
        ' A missing file is reported before the Try block, so it surfaces as FileNotFoundException
        ' "9004" rather than being wrapped.
        If Not My.Computer.FileSystem.FileExists(archivoBinario) Then Throw _
                        New System.IO.FileNotFoundException("9004 " + My.Resources.Idioma.ArchivoNoDisponibleParaAcceso)
        Try
            fs = New FileStream(archivoBinario, FileMode.Open, FileAccess.Read)
            br = New BinaryReader(fs)

            'leyendo datos de los resultados
            Dim tempos As Integer = br.ReadInt32
            Dim numE As Integer = br.ReadInt32
            Dim numP As Integer = br.ReadInt32
            Dim rho As Double = br.ReadDouble
            Dim modelo As String = br.ReadString
            Dim auxFecha As String = br.ReadString
            Dim fechaCorte As Date = CHerramientas.StringToDate(auxFecha)
            Dim PrimasTot As PrimaMultiple = PrimaMultiple.LeerBinario(br)
            Dim correctos As Boolean = br.ReadBoolean
            Dim maxExp As PrimaMultiple = PrimaMultiple.LeerBinario(br)

            'Declarando escenarios
            Dim polizas(numP) As CabezaPoliza


            'Leyendo datos del Portafolio
            For i = 1 To numP
                polizas(i) = CabezaPoliza.LeeBinario(br)
            Next i

            ' The constructor receives the header values. The flag and maximum exposure are set
            ' afterwards, and maximum exposure is updated through IgualaCon on the instance the
            ' constructor created.
            cargarProyecto = New CResEvaluacion(tempos, numE, fechaCorte, rho, PrimasTot, modelo, polizas)
            cargarProyecto.mvarResultadosCorrectos = correctos
            cargarProyecto.mvarMaxExpuesto.IgualaCon(maxExp)

            'leyendo datos por temporada
            For tem As Integer = 1 To cargarProyecto.NumTempos
                ' Each tempo's results are read in the same order guardarProyecto wrote them.
                cargarProyecto.AgregaResAme(tem, ResultadosAmenaza.CargarDatos(br))
            Next tem

            'Leyendo el escenario de perdida Máxima
            cargarProyecto.mvarEPMax = ResultadosEscenario.LeeBinario(br)

            'leyendo datos por edificio
            For edif As Integer = 1 To cargarProyecto.NumEdificios
                cargarProyecto.mvarPrimasEdificio(edif) = PrimaMultiple.LeerBinario(br)
            Next

            'Leyendo datos para los valores de XL
            cargarProyecto.mvarPolizaXL = CabezaPoliza.LeeBinario(br)

            ' The PML curves are not stored in the file. They are rebuilt from the loaded tempo
            ' results, which also refills mvarPMLInverso, and only when results were saved as
            ' correct.
            If cargarProyecto.mvarResultadosCorrectos Then cargarProyecto.CalculaPML()


        Catch ex As Exception
            ' Any read or format error surfaces as a Win32Exception prefixed "9006: ".
            Throw New Win32Exception("9006: " + ex.Message)
        Finally
            If Not fs Is Nothing Then fs.Close()
            If Not br Is Nothing Then br.Close()
        End Try

    End Function
#End Region

    Public Shared ReadOnly Property PeriodosRetornoDefault() As Single()
        Get
            ' Slot 0 holds a 0 placeholder so that callers loop from 1. A new array is built on
            ' every read.
            Dim pr() As Single = {0, 50, 100, 200, 500, 1000, 1500, 2000, 2500, 4500}
            Return pr
        End Get
    End Property

    Public Shared ReadOnly Property TRMax() As Single
        Get
            ' The last default period, 4500, is the cutoff for every plotted curve.
            Return PeriodosRetornoDefault(UBound(PeriodosRetornoDefault))
        End Get
    End Property

    Private Sub InitBD()
        ' The database path is the application folder plus System\DefTb.accdb. The cached dataset
        ' is cleared so it will be reloaded.
        rutaBaseDatos = My.Application.Info.DirectoryPath & "\System\DefTb.accdb"
        dataSetGeneral = Nothing
    End Sub

    Private Sub VerificarConexion()
        ' With no connection object, the path is set up before opening. A closed connection is
        ' just reopened, and any other state is left as it is.
        If objConn Is Nothing Then
            InitBD()
            abrirConexion()
        ElseIf objConn.State = ConnectionState.Closed Then
            abrirConexion()
        End If
    End Sub

End Class
