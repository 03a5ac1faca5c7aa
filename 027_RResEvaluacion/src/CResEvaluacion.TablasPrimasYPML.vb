' Turns this class's premium figures (Prima, PrimaDevengada, PrimaNoDevengada) and its PMLInverso
' array into DataTables for display and reporting, along with small parsing and arithmetic
' helpers. Some builders fill the table returned by ObtenerDS after a connection call and
' overwrite the shared dataSetGeneral field. Others create their own columns and touch no
' connection. Premium tables get three rows (total, earned, unearned), and PML tables get one row
' per entry of PeriodosRetornoDefault after index 0. Most ratios go through DivideDouble, so a
' zero divisor never produces Infinity or NaN. The _numeric builders store raw Doubles instead of
' formatted strings.
Imports WELTEZO.FileTypes
Imports WELTEZO.LossFunctions

Partial Public Class CResEvaluacion

#Region "Variables"

    ' Variable con un Set de Prima Multiple.

#End Region

    ' Constantes

#Region "Funciones"
    Public Function GetExceptionType(ByVal ex As Exception) As String

        ' The type name loses its namespace prefix: LastIndexOf finds the last dot and Substring
        ' keeps what follows, so System.InvalidCastException gives InvalidCastException. A name
        ' with no dot gives -1 + 1 = 0, and the whole name is kept.
        Dim fullName As String = ex.GetType().ToString()
        Dim formattedName As String = fullName.Substring(fullName.LastIndexOf("."c) + 1)
        Return formattedName
    End Function


    ' convierte un string de notacion numerica (N#,##0.00 o C#,##0.00) en un double
    Public Function ConvertToDoubleRegional(ByVal numericStr As String, ByVal provider As IFormatProvider, ByVal signo As Integer) As Double

        ' Removes the current culture's currency symbol, and for signo 2 a percent sign. For a
        ' fixed list of cultures it then rewrites separators, parses with Convert.ToDecimal under
        ' the current culture, and returns that first parse.
        Dim newstr As String = Nothing
        Dim cadena As String = Nothing
        Dim position As Integer = 0
        Dim strCulture As String = Nothing

        cadena = numericStr.Trim()
        strCulture = Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol

        ' cadena keeps the trimmed original text, while numericStr loses every occurrence of the
        ' currency symbol. For signo 1 the two branches below therefore both end up using
        ' numericStr.
        numericStr = cadena.Replace(strCulture, "").Trim()

        Select Case signo
            Case 1 '  $
                position = cadena.IndexOf(strCulture)
            Case 2 '  %
                ' The index is searched in numericStr but removed from cadena below. With no
                ' currency symbol in the text the two strings are equal, so "50%" gives position 2
                ' and becomes "50".
                position = numericStr.IndexOf("%")
        End Select

        ' Position 0 (sign first) and -1 (not found) both keep numericStr unchanged. Any signo
        ' other than 1 or 2 leaves position at 0 and takes this branch too.
        If position = 0 Then
            newstr = numericStr
        ElseIf position > -1 Then
            Select Case signo
                Case 1
                    newstr = numericStr
                Case 2
                    newstr = cadena.Remove(position, 1)
            End Select
        Else
            newstr = numericStr
        End If

        Dim dbld As Object
        Dim db As Object

        Try
            Select Case Globalization.CultureInfo.CurrentCulture.ToString()
                ' For these cultures every dot is dropped before parsing, so "1.234,5" becomes
                ' "1234,5".
                Case "sv-SE", "dsb-DE", "tr-TR", "nl-BE", "de-AT"
                    'convertir string to double (con formato especifico alemania,...)
                    newstr = newstr.Replace(".", "")
                ' For these cultures commas are dropped, so "1,234.5" becomes "1234.5".
                Case "ta-IN", "mt-MT"
                    'convertir string to double (con formato especifico India,...)
                    newstr = newstr.Replace(",", "")
                ' For these cultures commas become dots, so "1234,5" becomes "1234.5" before the
                ' culture-aware parse.
                Case "de-CH", "de-LI"
                    'convertir string to double (con formato especifico Suiza,...)
                    newstr = newstr.Replace(",", ".")
            End Select
            ' Convert.ToDecimal without a provider uses the current culture, and the boxed Decimal
            ' is what gets returned.
            dbld = Convert.ToDecimal(newstr)
        Catch ex As Exception
            ' On failure dbld holds 0.
            dbld = 0.0
        End Try
        Try
            db = Convert.ToDecimal(newstr, provider)
        Catch ex As Exception
            db = GetExceptionType(ex)
        End Try
        ' dbld holds either a Decimal or 0.0, and it is converted to Double on return.
        Return dbld
    End Function

    Private Function ConvierteADouble(ByVal cadena As String, ByVal signo As Integer) As Double
        ' dblValue starts at 0, and Double.TryParse also sets it to 0 when parsing fails.
        ' Unparseable text therefore yields 0 without an exception.
        Dim dblValue As Double = 0.0
        Dim newstr As String = Nothing
        Dim position As Integer = 0

        ' Only signo 1 or 2 searches for a sign. Any other value leaves position at 0, so the
        ' first character is removed: "12.5" becomes "2.5", and an empty string makes Remove
        ' throw.
        Select Case signo
            Case 1 '  $
                position = cadena.IndexOf("$")
            Case 2 '  %
                position = cadena.IndexOf("%")
        End Select

        If position > -1 Then
            ' Only the first "$" or "%" is removed. A second one stays in the text and makes
            ' TryParse fail, which yields 0.
            newstr = cadena.Remove(position, 1)
        Else
            newstr = cadena
        End If

        Double.TryParse(newstr, dblValue)
        ' TryParse accepts the culture's NaN text. Mapping NaN to 0 keeps it out of later
        ' arithmetic, but infinities pass through unchanged.
        If Double.IsNaN(dblValue) Then
            dblValue = 0
        Else
            dblValue = dblValue
        End If

        Return dblValue
    End Function

    ''' <summary>
    ''' Returns 10 for zero errors and 6 for any positive count. A negative count reaches the empty
    ''' Case Else, so color keeps its Integer default of 0.
    ''' </summary>
    Private Function DeterminaColorCelda(ByVal NumeroErrores As Integer) As Integer
        Dim color As Integer 'Marca de Color
        Select Case NumeroErrores
            Case 0
                color = 10 ' Verde
            Case Is > 0
                color = 6 '  Rojo
            Case Else

        End Select

        Return color
    End Function

    Private Function AgregaValorCampo(ByVal o As Object) As String
        ' A DBNull field becomes Nothing instead of the string CStr would produce. Any other value
        ' goes through CStr.
        If DBNull.Value.Equals(o) Then Return Nothing

        Return CStr(o)
    End Function

    ' Genera un DataTable para poder acceder a las primas.
    Public Function generaTablaDePrimas() As DataTable

        Dim dtPrima As DataTable
        Dim drwPrima As DataRow
        ' VerificarConexion runs before ObtenerDS. The table named sTBPrimas must already have
        ' every column written below, because Item with an unknown column name throws
        ' ArgumentException.
        VerificarConexion()

        ' Obtengo la tabla
        dataSetGeneral = ObtenerDS(sTBPrimas)
        dtPrima = dataSetGeneral.Tables(sTBPrimas)

        ' vr, the retained value, is the divisor for both the retained and the Humana per-thousand
        ' columns. Total per-thousand divides by mvarValores.Total instead.
        Dim vr As Double = mvarValores.Retenida

        ' Agrego la fila de totales
        drwPrima = dtPrima.NewRow()
        drwPrima.Item("Primas") = My.Resources.Idioma.Total
        drwPrima.Item("Total (Moneda)") = FormatCurrency(Prima.Total, 2)
        ' Per-thousand rate: 2,500 over 1,000,000 gives 0.0025, and times 1000 that is 2.50. If
        ' mvarValores.Total is 0, DivideDouble returns the dividend, giving 2,500,000.00.
        drwPrima.Item("Total (Millar)") = FormatNumber(DivideDouble(Prima.Total, mvarValores.Total) * 1000, 2)
        drwPrima.Item("Retenida (Moneda)") = FormatCurrency(Me.Prima.Retenida, 2)
        drwPrima.Item("Retenida (Millar)") = FormatNumber(DivideDouble(Me.Prima.Retenida, vr) * 1000, 2)
        ' Humana is formatted as a plain number with two decimals, not as currency.
        drwPrima.Item("Humana (Personas)") = FormatNumber(Me.Prima.Humana, 2)
        drwPrima.Item("Humana (Millar)") = FormatNumber(DivideDouble(Me.Prima.Humana, vr) * 1000, 2)

        dtPrima.Rows.Add(drwPrima)

        ' Agrego la fila de primas devengadas
        drwPrima = dtPrima.NewRow()
        drwPrima.Item("Primas") = My.Resources.Idioma.Devengada
        drwPrima.Item("Total (Moneda)") = FormatCurrency(Me.PrimaDevengada.Total, 2)
        drwPrima.Item("Total (Millar)") = FormatNumber(DivideDouble(Me.PrimaDevengada.Total, mvarValores.Total) * 1000, 2)
        drwPrima.Item("Retenida (Moneda)") = FormatCurrency(Me.PrimaDevengada.Retenida, 2)
        drwPrima.Item("Retenida (Millar)") = FormatNumber(DivideDouble(Me.PrimaDevengada.Retenida, vr) * 1000, 2)
        ' These rows address the Humana columns through resource strings, while the total row uses
        ' literal names. The values land in the same columns only when the resources equal "Humana
        ' (Personas)" and "Humana (Millar)".
        drwPrima.Item(My.Resources.Idioma.Humana_Personas) = FormatNumber(Me.PrimaDevengada.Humana, 2)
        drwPrima.Item(My.Resources.Idioma.Humana_Millar) = FormatNumber(DivideDouble(Me.PrimaDevengada.Humana, vr) * 1000, 2)
        dtPrima.Rows.Add(drwPrima)

        ' Agrego la fila de primas no devengadas
        drwPrima = dtPrima.NewRow()
        drwPrima.Item("Primas") = My.Resources.Idioma.NoDevengada
        drwPrima.Item("Total (Moneda)") = FormatCurrency(Me.PrimaNoDevengada.Total, 2)
        drwPrima.Item("Total (Millar)") = FormatNumber(DivideDouble(Me.PrimaNoDevengada.Total, mvarValores.Total) * 1000, 2)
        drwPrima.Item("Retenida (Moneda)") = FormatCurrency(Me.PrimaNoDevengada.Retenida, 2)
        drwPrima.Item("Retenida (Millar)") = FormatNumber(DivideDouble(Me.PrimaNoDevengada.Retenida, vr) * 1000, 2)
        drwPrima.Item(My.Resources.Idioma.Humana_Personas) = FormatNumber(Me.PrimaNoDevengada.Humana, 2)
        drwPrima.Item(My.Resources.Idioma.Humana_Millar) = FormatNumber(DivideDouble(Me.PrimaNoDevengada.Humana, vr) * 1000, 2)
        dtPrima.Rows.Add(drwPrima)

        Return dtPrima
    End Function

    ' Genera un DataTable para JsReporting
    Public Function generaTablaDePrimas_numeric() As DataTable

        ' Creates its own table with no connection call. "Primas" defaults to a String column, and
        ' the three value columns are typed Double.
        Dim dtPrima As New DataTable("Primas")
        Dim drwPrima As DataRow

        dtPrima.Columns.Add("Primas")
        dtPrima.Columns.Add("Tot", Type.GetType("System.Double"))
        dtPrima.Columns.Add("Ret", Type.GetType("System.Double"))
        dtPrima.Columns.Add("Hum", Type.GetType("System.Double"))

        ' Agrego la fila de totales

        drwPrima = dtPrima.NewRow()
        drwPrima.Item("Primas") = My.Resources.Idioma.Total
        ' Values are stored unrounded and without any per-thousand conversion, so the report side
        ' does its own formatting.
        drwPrima.Item("Tot") = Prima.Total
        drwPrima.Item("Ret") = Prima.Retenida
        drwPrima.Item("Hum") = Prima.Humana
        dtPrima.Rows.Add(drwPrima)

        ' Agrego la fila de primas devengadas
        drwPrima = dtPrima.NewRow()
        drwPrima.Item("Primas") = My.Resources.Idioma.Devengada
        drwPrima.Item("Tot") = PrimaDevengada.Total
        drwPrima.Item("Ret") = PrimaDevengada.Retenida
        drwPrima.Item("Hum") = PrimaDevengada.Humana
        dtPrima.Rows.Add(drwPrima)

        ' Agrego la fila de primas no devengadas
        drwPrima = dtPrima.NewRow()
        drwPrima.Item("Primas") = My.Resources.Idioma.NoDevengada
        drwPrima.Item("Tot") = PrimaNoDevengada.Total
        drwPrima.Item("Ret") = PrimaNoDevengada.Retenida
        drwPrima.Item("Hum") = PrimaNoDevengada.Humana
        dtPrima.Rows.Add(drwPrima)

        Return dtPrima
    End Function

    ''' <summary>
    ''' Uses the premium fields of the passed PrimaRiesgoNovaluables instead of this instance's
    ''' premiums. Total rates divide by VARiesgoNoValuable and retained rates by VRRiesgoNoValuable,
    ''' and no Humana column is written.
    ''' </summary>
    Public Function generaTablaDePrimasRiesgosNoValuables(ByVal VARiesgoNoValuable As Double, ByVal VRRiesgoNoValuable As Double, ByVal PrimasRiesgosNoValuables As R.ClasesVarias.DatosRiesgosNoValuables.PrimaRiesgoNovaluables) As DataTable

        Dim dtPrima As DataTable
        Dim drwPrima As DataRow
        VerificarConexion()

        ' Obtengo la tabla
        dataSetGeneral = ObtenerDS(sTBPrimas)
        dtPrima = dataSetGeneral.Tables(sTBPrimas)

        Dim vrRet As Double = DivideDouble(Me.Prima.Retenida, mvarValores.Retenida) * 1000
        Dim vrRetDevengada As Double = DivideDouble(Me.PrimaDevengada.Retenida, mvarValores.Retenida) * 1000
        Dim vrRetNoDevengada As Double = DivideDouble(Me.PrimaNoDevengada.Retenida, mvarValores.Retenida) * 1000
        Dim vrRiesNoval As Double = VRRiesgoNoValuable


        ' Agrego la fila de totales
        drwPrima = dtPrima.NewRow()
        drwPrima.Item("Primas") = My.Resources.Idioma.Total
        drwPrima.Item("Total (Moneda)") = FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, 2)
        ' Example: an issued total of 3,000 over VARiesgoNoValuable 1,500,000 gives 0.002, shown
        ' as 2.00. A zero divisor returns 3,000 × 1000 instead.
        drwPrima.Item("Total (Millar)") = FormatNumber(DivideDouble(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, VARiesgoNoValuable) * 1000, 2)
        drwPrima.Item("Retenida (Moneda)") = FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2)
        drwPrima.Item("Retenida (Millar)") = FormatNumber(DivideDouble(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, vrRiesNoval) * 1000, 2)
        dtPrima.Rows.Add(drwPrima)

        ' Agrego la fila de primas devengadas
        drwPrima = dtPrima.NewRow()
        drwPrima.Item("Primas") = My.Resources.Idioma.Devengada
        drwPrima.Item("Total (Moneda)") = FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, 2)
        drwPrima.Item("Total (Millar)") = FormatNumber(DivideDouble(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, VARiesgoNoValuable) * 1000, 2)
        drwPrima.Item("Retenida (Moneda)") = FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada, 2)
        drwPrima.Item("Retenida (Millar)") = FormatNumber(DivideDouble(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada, vrRiesNoval) * 1000, 2)
        dtPrima.Rows.Add(drwPrima)

        ' Agrego la fila de primas no devengadas
        drwPrima = dtPrima.NewRow()
        drwPrima.Item("Primas") = My.Resources.Idioma.NoDevengada

        drwPrima.Item("Total (Moneda)") = FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalNoDevengada, 2)
        drwPrima.Item("Total (Millar)") = FormatNumber(DivideDouble(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalNoDevengada, VARiesgoNoValuable) * 1000, 2)
        drwPrima.Item("Retenida (Moneda)") = FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, 2)
        drwPrima.Item("Retenida (Millar)") = FormatNumber(DivideDouble(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, vrRiesNoval) * 1000, 2)

        dtPrima.Rows.Add(drwPrima)

        Return dtPrima

    End Function

    ''' <summary>
    ''' Produces the same three rows as generaTablaDePrimasRiesgosNoValuables, but in a fresh table
    ''' with five string columns. It needs no connection and leaves dataSetGeneral untouched.
    ''' </summary>
    Public Function generaTablaDePrimasRiesgosNoValuables_v2(ByVal VARiesgoNoValuable As Double, ByVal VRRiesgoNoValuable As Double, ByVal PrimasRiesgosNoValuables As R.ClasesVarias.DatosRiesgosNoValuables.PrimaRiesgoNovaluables) As DataTable

        ' Genera un DataTable para JsReporting
        Dim dtPrima As New DataTable("Primas")

        dtPrima.Columns.Add("Primas")
        dtPrima.Columns.Add("Total (Moneda)")
        dtPrima.Columns.Add("Total (Millar)")
        dtPrima.Columns.Add("Retenida (Moneda)")
        dtPrima.Columns.Add("Retenida (Millar)")

        Dim drwPrima As DataRow
        Dim vrRet As Double = DivideDouble(Me.Prima.Retenida, mvarValores.Retenida) * 1000
        Dim vrRetDevengada As Double = DivideDouble(Me.PrimaDevengada.Retenida, mvarValores.Retenida) * 1000
        Dim vrRetNoDevengada As Double = DivideDouble(Me.PrimaNoDevengada.Retenida, mvarValores.Retenida) * 1000
        Dim vrRiesNoval As Double = VRRiesgoNoValuable

        ' Agrego la fila de totales
        drwPrima = dtPrima.NewRow()
        drwPrima.Item("Primas") = My.Resources.Idioma.Total
        drwPrima.Item("Total (Moneda)") = FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, 2)
        drwPrima.Item("Total (Millar)") = FormatNumber(DivideDouble(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotal, VARiesgoNoValuable) * 1000, 2)
        drwPrima.Item("Retenida (Moneda)") = FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, 2)
        drwPrima.Item("Retenida (Millar)") = FormatNumber(DivideDouble(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenida, vrRiesNoval) * 1000, 2)

        dtPrima.Rows.Add(drwPrima)

        ' Agrego la fila de primas devengadas
        drwPrima = dtPrima.NewRow()
        drwPrima.Item("Primas") = My.Resources.Idioma.Devengada

        drwPrima.Item("Total (Moneda)") = FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, 2)
        drwPrima.Item("Total (Millar)") = FormatNumber(DivideDouble(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalDevengada, VARiesgoNoValuable) * 1000, 2)
        drwPrima.Item("Retenida (Moneda)") = FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada, 2)
        drwPrima.Item("Retenida (Millar)") = FormatNumber(DivideDouble(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaDevengada, vrRiesNoval) * 1000, 2)

        dtPrima.Rows.Add(drwPrima)

        ' Agrego la fila de primas no devengadas
        drwPrima = dtPrima.NewRow()
        drwPrima.Item("Primas") = My.Resources.Idioma.NoDevengada

        drwPrima.Item("Total (Moneda)") = FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalNoDevengada, 2)
        drwPrima.Item("Total (Millar)") = FormatNumber(DivideDouble(PrimasRiesgosNoValuables.mvarPrimaEmitidaTotalNoDevengada, VARiesgoNoValuable) * 1000, 2)
        drwPrima.Item("Retenida (Moneda)") = FormatCurrency(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, 2)
        drwPrima.Item("Retenida (Millar)") = FormatNumber(DivideDouble(PrimasRiesgosNoValuables.mvarPrimaEmitidaRetenidaNoDevengada, vrRiesNoval) * 1000, 2)
        dtPrima.Rows.Add(drwPrima)

        Return dtPrima

    End Function

    Private Function DivideDouble(ByVal dividendo As Double, ByVal divisor As Double) As Double
        Dim cociente As Double = 0
        ' Double division does not throw on zero, so the cases are sorted afterwards. 5 / 0 gives
        ' Infinity and returns 5, and 0 / 0 gives NaN and returns 0.
        cociente = dividendo / divisor

        If Double.IsInfinity(cociente) Then
            cociente = dividendo
        ElseIf Double.IsNaN(cociente) Then
            cociente = 0
        End If

        Return cociente
    End Function

    ' Genera un DataTable para acceder a los PMLs
    Public Function generaTablaPML() As DataTable

        Dim dtPML As DataTable
        Dim drwPML As DataRow

        ' Obtengo la tabla
        VerificarConexion()
        dataSetGeneral = ObtenerDS(PmlTableName)
        dtPML = dataSetGeneral.Tables(PmlTableName)

        Dim pml As PrimaMultiple()
        pml = PMLInverso

        Dim dblTotal As Double
        Dim dblRetenido As Double
        Dim dblHumana As Double

        ' Index 0 of PeriodosRetornoDefault is skipped. pml(i) is paired with
        ' PeriodosRetornoDefault(i), so PMLInverso needs at least as many entries as
        ' PeriodosRetornoDefault or the loop throws IndexOutOfRangeException.
        For i As Integer = 1 To (PeriodosRetornoDefault.Count - 1)
            drwPML = dtPML.NewRow()
            drwPML.Item("TR") = PeriodosRetornoDefault(i)
            drwPML.Item("PMLTotal (Moneda)") = FormatCurrency(pml(i).Total, 2)
            ' If mvarValores.Total is 0, DivideDouble returns the raw PML amount. FormatPercent
            ' then multiplies that amount by 100.
            dblTotal = Me.DivideDouble(pml(i).Total, mvarValores.Total)
            drwPML.Item("PMLTotal (%)") = FormatPercent(dblTotal, 2)
            drwPML.Item("PMLRetenido (Moneda)") = FormatCurrency(pml(i).Retenida, 2)
            dblRetenido = Me.DivideDouble(pml(i).Retenida, mvarValores.Retenida)
            ' The Humana percentage is divided by the retained value, the same denominator as the
            ' retained percentage. It is not divided by a separate human total.
            dblHumana = Me.DivideDouble(pml(i).Humana, mvarValores.Retenida)
            drwPML.Item("PMLRetenido (%)") = FormatPercent(dblRetenido, 2)
            drwPML.Item("PMLHumana (Personas)") = FormatNumber(pml(i).Humana, 2)
            drwPML.Item("PMLHumana (%)") = FormatPercent(dblHumana, 2)

            dtPML.Rows.Add(drwPML)
        Next

        Return dtPML
    End Function

    ' Genera un DataTable para JsReporting.
    Public Function generaTablaPML_v2() As DataTable
        ' Any exception while building the table makes the method return Nothing, so callers must
        ' check for Nothing before using the result.
        Try
            ' Genera un DataTable para JsReporting
            Dim dtPML As New DataTable("PML")
            dtPML.Columns.Add("TR")
            dtPML.Columns.Add("PMLTotal (Moneda)")
            dtPML.Columns.Add("PMLTotal (%)")
            dtPML.Columns.Add("PMLRetenido (Moneda)")
            dtPML.Columns.Add("PMLRetenido (%)")
            dtPML.Columns.Add("PMLHumana (Personas)")
            dtPML.Columns.Add("PMLHumana (%)")
            dtPML.Columns.Add("GroundUp")

            Dim drwPML As DataRow

            Dim pml As PrimaMultiple()
            pml = PMLInverso

            Dim dblTotal As Double
            Dim dblRetenido As Double
            Dim dblHumana As Double

            For i As Integer = 1 To (PeriodosRetornoDefault.Count - 1)
                drwPML = dtPML.NewRow()
                drwPML.Item("TR") = PeriodosRetornoDefault(i)
                ' ToString("N2") applies the current culture's group separator and two decimals
                ' without a currency symbol. For example, 1234567.891 becomes "1,234,567.89" in an
                ' English culture.
                drwPML.Item("PMLTotal (Moneda)") = pml(i).Total.ToString("N2")
                dblTotal = Me.DivideDouble(pml(i).Total, mvarValores.Total)
                drwPML.Item("PMLTotal (%)") = FormatPercent(dblTotal, 2)
                drwPML.Item("PMLRetenido (Moneda)") = pml(i).Retenida.ToString("N2")
                dblRetenido = Me.DivideDouble(pml(i).Retenida, mvarValores.Retenida)
                dblHumana = Me.DivideDouble(pml(i).Humana, mvarValores.Retenida)
                drwPML.Item("PMLRetenido (%)") = FormatPercent(dblRetenido, 2)
                drwPML.Item("PMLHumana (Personas)") = FormatNumber(pml(i).Humana, 2)
                drwPML.Item("PMLHumana (%)") = FormatPercent(dblHumana, 2)

                dtPML.Rows.Add(drwPML)
            Next

            Return dtPML
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ' Genera un DataTable para JsReporting
    Public Function generaTablaPML_numeric() As DataTable

        Dim dtPML As New DataTable("PML")
        Dim drwPML As DataRow
        Dim pml As PrimaMultiple()

        ' Typed columns let the report sort and compute directly. TR is stored as Int32, and the
        ' amounts are stored as Double.
        dtPML.Columns.Add("TR", Type.GetType("System.Int32"))
        dtPML.Columns.Add("Tot", Type.GetType("System.Double"))
        dtPML.Columns.Add("Ret", Type.GetType("System.Double"))
        dtPML.Columns.Add("Hum", Type.GetType("System.Double"))

        pml = PMLInverso

        Dim nCount As Integer = pml.Length
        Dim totalRounded As Double
        Dim retRounded As Double
        Dim humRounded As Double

        For i As Integer = 0 To (nCount - 1)
            totalRounded = Math.Round(pml(i).Total, 2)
            retRounded = Math.Round(pml(i).Retenida, 2)
            humRounded = Math.Round(pml(i).Humana, 2)
        Next

        For i As Integer = 1 To (PeriodosRetornoDefault.Count - 1)
            drwPML = dtPML.NewRow()
            ' Convert.ToInt32 rounds a fractional return period to the nearest integer, with
            ' halves going to the even neighbour, so 2.5 becomes 2.
            drwPML.Item("TR") = Convert.ToInt32(PeriodosRetornoDefault(i))
            ' Math.Round uses banker's rounding by default, so 0.125 becomes 0.12 and 0.135
            ' becomes 0.14. Hum is stored unrounded.
            drwPML.Item("Tot") = Math.Round(pml(i).Total, 2)
            drwPML.Item("Ret") = Math.Round(pml(i).Retenida, 2)
            drwPML.Item("Hum") = pml(i).Humana

            dtPML.Rows.Add(drwPML)
        Next

        Return dtPML
    End Function


    Public Function generaTablaPMLRiesgosNoValuablesPura(ByVal VaRiesgoNoValuable As Double, ByVal VarRRiesgoNoValuable As Double) As DataTable

        Dim dtPML As DataTable
        Dim drwPML As DataRow
        ' Calls abrirConexion2 before ObtenerDS, unlike the other table builders here, which call
        ' VerificarConexion.
        abrirConexion2()

        ' Obtengo la tabla
        dataSetGeneral = ObtenerDS(PmlTableName)
        dtPML = dataSetGeneral.Tables(PmlTableName)

        ' Every row gets the same figures whatever the return period: the fixed factor 0.09 times
        ' the passed values. For example, VaRiesgoNoValuable 2,000,000 gives 180,000.00, and both
        ' Humana columns are zero.
        For i As Integer = 1 To (PeriodosRetornoDefault.Count - 1)

            drwPML = dtPML.NewRow()
            drwPML.Item("TR") = PeriodosRetornoDefault(i)
            drwPML.Item("PMLTotal (Moneda)") = FormatCurrency(VaRiesgoNoValuable * 0.09, 2)
            drwPML.Item("PMLTotal (%)") = FormatPercent(0.09, 2)
            drwPML.Item("PMLRetenido (Moneda)") = FormatCurrency(0.09 * VarRRiesgoNoValuable, 2)
            drwPML.Item("PMLRetenido (%)") = FormatPercent(0.09, 2)
            drwPML.Item("PMLHumana (Personas)") = FormatNumber(0.0, 2)
            drwPML.Item("PMLHumana (%)") = FormatPercent(0.0, 2)

            dtPML.Rows.Add(drwPML)
        Next

        Return dtPML

    End Function

    ''' <summary>
    ''' PMLTotalBruto is read at i - 1 while pml is read at i, so the row for
    ''' PeriodosRetornoDefault(1) uses PMLTotalBruto(0). PMLTotalBruto therefore needs at least
    ''' PeriodosRetornoDefault.Count - 1 entries.
    ''' </summary>
    Public Function generaTablaPMLRiesgoNoValuables(ByVal ValAsegRiesNoValua As Double, ByVal ValRetRiesNoValua As Double, ByVal PMLTotalBruto As Double(), ByVal SumasAseguradasTotales As Double) As DataTable

        Dim dtPML As DataTable
        Dim drwPML As DataRow
        Dim pml As PrimaMultiple()
        VerificarConexion()

        ' Obtengo la tabla
        dataSetGeneral = ObtenerDS(PmlTableName)
        dtPML = dataSetGeneral.Tables(PmlTableName)

        Dim dblTotal As Double
        Dim dblRetenido As Double
        Dim dblHumana As Double

        pml = PMLInverso

        For i As Integer = 1 To (PeriodosRetornoDefault.Count - 1)
            drwPML = dtPML.NewRow()
            drwPML.Item("TR") = PeriodosRetornoDefault(i)

            Dim PMLRiesgNovalua As Double = 0
            ' The gross ratio is applied to the passed values. PMLTotalBruto(0) 40,000 over
            ' SumasAseguradasTotales 800,000 gives 0.05, so ValAsegRiesNoValua 200,000 yields
            ' 10,000.00 total and ValRetRiesNoValua 150,000 yields 7,500.00 retained.
            PMLRiesgNovalua = Me.DivideDouble(PMLTotalBruto((i - 1)), SumasAseguradasTotales)
            drwPML.Item("PMLTotal (Moneda)") = FormatCurrency(PMLRiesgNovalua * ValAsegRiesNoValua, 2)
            ' FormatPercent scales by 100, so 0.05 shows as "5.00%".
            drwPML.Item("PMLTotal (%)") = FormatPercent(PMLRiesgNovalua, 2)

            dblRetenido = Me.DivideDouble(pml(i).Retenida, mvarValores.Retenida)
            dblTotal = ValRetRiesNoValua
            dblHumana = Me.DivideDouble(pml(i).Humana, mvarValores.Retenida)

            drwPML.Item("PMLRetenido (Moneda)") = FormatCurrency(PMLRiesgNovalua * ValRetRiesNoValua, 2)
            ' Shows the ratio of the gross PML entry to SumasAseguradasTotales.
            drwPML.Item("PMLRetenido (%)") = FormatPercent(PMLRiesgNovalua, 2)
            ' The Humana columns still come from this instance's PMLInverso and
            ' mvarValores.Retenida, not from the passed values.
            drwPML.Item("PMLHumana (Personas)") = FormatNumber(pml(i).Humana, 2)
            drwPML.Item("PMLHumana (%)") = FormatPercent(dblHumana, 2)
            dtPML.Rows.Add(drwPML)
        Next

        Return dtPML
    End Function

    ''' <summary>
    ''' Fills the same columns with the same values as generaTablaPMLRiesgoNoValuables, but in a
    ''' newly created table with no connection call. It has the same PMLTotalBruto length
    ''' requirement.
    ''' </summary>
    Public Function generaTablaPMLRiesgoNoValuables_v2(ByVal ValAsegRiesNoValua As Double, ByVal ValRetRiesNoValua As Double, ByVal PMLTotalBruto As Double(), ByVal SumasAseguradasTotales As Double) As DataTable

        ' Genera un DataTable para JsReporting
        Dim dtPML As New DataTable("PML")
        dtPML.Columns.Add("TR")
        dtPML.Columns.Add("PMLTotal (Moneda)")
        dtPML.Columns.Add("PMLTotal (%)")
        dtPML.Columns.Add("PMLRetenido (Moneda)")
        dtPML.Columns.Add("PMLRetenido (%)")
        dtPML.Columns.Add("PMLHumana (Personas)")
        dtPML.Columns.Add("PMLHumana (%)")
        dtPML.Columns.Add("GroundUp")

        Dim drwPML As DataRow
        Dim pml As PrimaMultiple()

        Dim dblTotal As Double
        Dim dblRetenido As Double
        Dim dblHumana As Double

        pml = PMLInverso

        For i As Integer = 1 To (PeriodosRetornoDefault.Count - 1)
            drwPML = dtPML.NewRow()
            drwPML.Item("TR") = PeriodosRetornoDefault(i)

            Dim PMLRiesgNovalua As Double = 0
            ' The same i - 1 offset pairs PMLTotalBruto(0) with the first return period. A zero
            ' SumasAseguradasTotales makes DivideDouble return the raw gross PML amount as the
            ' ratio.
            PMLRiesgNovalua = Me.DivideDouble(PMLTotalBruto((i - 1)), SumasAseguradasTotales)
            drwPML.Item("PMLTotal (Moneda)") = FormatCurrency(PMLRiesgNovalua * ValAsegRiesNoValua, 2)
            drwPML.Item("PMLTotal (%)") = FormatPercent(PMLRiesgNovalua, 2)
            dblRetenido = Me.DivideDouble(pml(i).Retenida, mvarValores.Retenida)
            dblTotal = ValRetRiesNoValua
            dblHumana = Me.DivideDouble(pml(i).Humana, mvarValores.Retenida)
            drwPML.Item("PMLRetenido (Moneda)") = FormatCurrency(PMLRiesgNovalua * ValRetRiesNoValua, 2)
            drwPML.Item("PMLRetenido (%)") = FormatPercent(PMLRiesgNovalua, 2)
            drwPML.Item("PMLHumana (Personas)") = FormatNumber(pml(i).Humana, 2)
            ' The Humana percentage uses the retained value as its denominator. A zero retained
            ' value therefore shows the raw Humana figure scaled by 100.
            drwPML.Item("PMLHumana (%)") = FormatPercent(dblHumana, 2)
            dtPML.Rows.Add(drwPML)
        Next

        Return dtPML
    End Function

#End Region

End Class
