' Describes one row of an older account file and how CsvHelper reads it. AccountMapOld binds each
' property to a header that may carry either an English or a Spanish name.
Imports CsvHelper.Configuration

Public Class AccountOld

    Public Property NUMEROPOLIZA As String

    Public Property TIPOPOLIZA As Integer

    Public Property FECHAINICIO As Date

    Public Property FECHAFIN As Date

    Public Property NUMEROCAPA As String

    ''' <summary>
    ''' Nullable, unlike the layer limit, so a row may leave retention without a value.
    ''' </summary>
    Public Property RETENCION As Double?

    Public Property LIMITEMAXIMO As Double

    Public Property COASEGURO As Double?

End Class

Public NotInheritable Class AccountMapOld
    Inherits ClassMap(Of AccountOld)

    Public Sub New()
        ' Each mapping accepts either listed header when reading, and writing uses the first name.
        Map(Function(x) x.NUMEROPOLIZA).Name("POLICYNUMBER", "NUMEROPOLIZA")
        Map(Function(x) x.TIPOPOLIZA).Name("POLICYTYPE", "TIPOPOLIZA")
        Map(Function(x) x.FECHAINICIO).Name("INCEP_DATE", "FECHAINICIO")
        Map(Function(x) x.FECHAFIN).Name("EXPIRE_DATE", "FECHAFIN")
        Map(Function(x) x.NUMEROCAPA).Name("LAYER", "NUMEROCAPA")
        Map(Function(x) x.RETENCION).Name("RETENTION", "RETENCION")
        Map(Function(x) x.LIMITEMAXIMO).Name("LAYERLIMIT", "LIMITEMAXIMO")
        Map(Function(x) x.COASEGURO).Name("COINSURANCE", "COASEGURO")
    End Sub
End Class
