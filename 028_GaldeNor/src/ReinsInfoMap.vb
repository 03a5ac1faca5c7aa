' Maps ReinsInfo properties to CSV columns of the same names, using invariant culture.
Imports CsvHelper.Configuration
Imports System.Globalization

Public Class ReinsInfoMap
    Inherits ClassMap(Of ReinsInfo)

    Public Sub New()
        AutoMap(CultureInfo.InvariantCulture)
    End Sub
End Class
