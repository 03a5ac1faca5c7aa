''' <summary>
''' Funciones de Visual Basic que las partes llaman por este módulo; cada una pasa a la de
''' Microsoft.VisualBasic con los mismos argumentos.
''' </summary>
<CLSCompliant(True)>
Public Module VBUtils

    ''' <summary>
    ''' As module constants, these values are copied into each caller when it is compiled.
    ''' </summary>
    Public Const vbTab As String = Microsoft.VisualBasic.Constants.vbTab
    Public Const vbCrLf As String = Microsoft.VisualBasic.Constants.vbCrLf

    ''' <summary>
    ''' Carpeta del programa que corre.
    ''' </summary>
    Public ReadOnly Property executablePath() As String
        Get
            ' The folder comes from the current AppDomain's base directory, not from the location
            ' of the assembly file that is running.
            Return AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property

    Public ReadOnly Property Today() As Date
        Get
            ' The result is the local date with its time part set to midnight.
            Return Microsoft.VisualBasic.DateAndTime.Today
        End Get
    End Property

    Public Function UBound(ByVal Array As System.Array, Optional ByVal Rank As Integer = 1) As Integer
        ' Rank counts from 1. Example: after Dim a(4), UBound(a) gives 4. Asking for a rank above
        ' the array's own rank throws.
        Return Microsoft.VisualBasic.Information.UBound(Array, Rank)
    End Function

    Public Function Trim(ByVal str As String) As String
        ' Only space characters are removed, at both ends. Tabs and line breaks stay.
        Return Microsoft.VisualBasic.Strings.Trim(str)
    End Function

    Public Function LCase(ByVal Value As String) As String
        Return Microsoft.VisualBasic.Strings.LCase(Value)
    End Function

    Public Function Split(ByVal Expression As String, Optional ByVal Delimiter As String = " ", Optional ByVal Limit As Integer = -1, Optional ByVal Compare As CompareMethod = CompareMethod.Binary) As String()
        ' A Limit of -1 returns every piece. Two delimiters in a row give an empty piece, so "a
        ' b" splits into "a", "" and "b". Binary comparison is case-sensitive.
        Return Microsoft.VisualBasic.Strings.Split(Expression, Delimiter, Limit, Compare)
    End Function

    Public Function Int(ByVal Number As Double) As Double
        ' Int rounds down toward negative infinity: Int(2.5) is 2 and Int(-2.5) is -3.
        Return Microsoft.VisualBasic.Conversion.Int(Number)
    End Function

    Public Function Rnd() As Single
        ' The result lies from 0 up to, but not including, 1. All callers share one sequence,
        ' which repeats on every run unless Randomize is called.
        Return Microsoft.VisualBasic.VBMath.Rnd()
    End Function

    Public Function Rnd(ByVal Number As Single) As Single
        ' A negative Number gives the same value for the same Number. Zero repeats the last value,
        ' and a positive Number gives the next value in the sequence.
        Return Microsoft.VisualBasic.VBMath.Rnd(Number)
    End Function

    Public Function IIf(ByVal Expression As Boolean, ByVal TruePart As Object, ByVal FalsePart As Object) As Object
        ' Both parts are ordinary arguments, so both are evaluated before the choice is made. The
        ' result comes back as Object.
        Return Microsoft.VisualBasic.Interaction.IIf(Expression, TruePart, FalsePart)
    End Function

    Public Function IsDBNull(ByVal Expression As Object) As Boolean
        ' Only DBNull.Value gives True; Nothing gives False.
        Return Microsoft.VisualBasic.Information.IsDBNull(Expression)
    End Function

    Public Function IsNothing(ByVal Expression As Object) As Boolean
        Return Microsoft.VisualBasic.Information.IsNothing(Expression)
    End Function

    Public Function FormatCurrency(ByVal Expression As Object, Optional ByVal NumDigitsAfterDecimal As Integer = -1, Optional ByVal IncludeLeadingDigit As TriState = TriState.UseDefault, Optional ByVal UseParensForNegativeNumbers As TriState = TriState.UseDefault, Optional ByVal GroupDigits As TriState = TriState.UseDefault) As String
        ' A digit count of -1 uses the current culture's default. The currency symbol and
        ' separators also follow the current culture.
        Return Microsoft.VisualBasic.Strings.FormatCurrency(Expression, NumDigitsAfterDecimal, IncludeLeadingDigit, UseParensForNegativeNumbers, GroupDigits)
    End Function

    Public Function FormatNumber(ByVal Expression As Object, Optional ByVal NumDigitsAfterDecimal As Integer = -1, Optional ByVal IncludeLeadingDigit As TriState = TriState.UseDefault, Optional ByVal UseParensForNegativeNumbers As TriState = TriState.UseDefault, Optional ByVal GroupDigits As TriState = TriState.UseDefault) As String
        Return Microsoft.VisualBasic.Strings.FormatNumber(Expression, NumDigitsAfterDecimal, IncludeLeadingDigit, UseParensForNegativeNumbers, GroupDigits)
    End Function

    Public Function FormatPercent(ByVal Expression As Object, Optional ByVal NumDigitsAfterDecimal As Integer = -1, Optional ByVal IncludeLeadingDigit As TriState = TriState.UseDefault, Optional ByVal UseParensForNegativeNumbers As TriState = TriState.UseDefault, Optional ByVal GroupDigits As TriState = TriState.UseDefault) As String
        Return Microsoft.VisualBasic.Strings.FormatPercent(Expression, NumDigitsAfterDecimal, IncludeLeadingDigit, UseParensForNegativeNumbers, GroupDigits)
    End Function

End Module
