Imports System.Data
Imports System.Globalization

''' <summary>
''' Tools shared by the engines: dates written to and read from text, and tables for reports.
''' </summary>
Public Class CHerramientas
    Private Const FormatoFecha As String = "dd/MM/yyyy HH:mm:ss"
    Private Shared ReadOnly FormatosAceptados() As String = {FormatoFecha, "dd/MM/yyyy", "d/M/yyyy", "d/M/yyyy H:mm:ss", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}

    ''' <summary>
    ''' The date as day/month/year hours:minutes:seconds, the same whatever the culture, so that
    ''' files written on one machine read on any other.
    ''' </summary>
    Public Shared Function FechaToString(ByVal Fecha As Date) As String
        Return Fecha.ToString(FormatoFecha, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads a date written by FechaToString, or given as day/month/year (with or without time)
    ''' or year-month-day.
    ''' </summary>
    Public Shared Function StringToDate(ByVal Texto As String) As Date
        Return Date.ParseExact(Texto.Trim, FormatosAceptados, CultureInfo.InvariantCulture, DateTimeStyles.None)
    End Function

    ''' <summary>
    ''' Empty table for the probability of ruin: a column for the return period, one for the total
    ''' PML and one for each number of years ("&lt;n&gt; Años").
    ''' </summary>
    Public Shared Function CrearTablaProbabilidadQuiebra(ByVal Años As ArrayList) As DataTable
        Dim Tabla As New DataTable("ProbabilidadQuiebra")
        Tabla.Columns.Add("Tr (Años)")
        Tabla.Columns.Add("PML Tot. (%)")
        For Each Año As Object In Años
            Tabla.Columns.Add(CStr(Año) & " Años")
        Next
        Return Tabla
    End Function
End Class
