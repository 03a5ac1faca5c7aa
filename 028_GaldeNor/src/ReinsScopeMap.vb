' Builds the CsvHelper mapping for ReinsScope rows. Automatic mapping runs first, then explicit
' maps override it.
Imports System.Globalization
Imports CsvHelper.Configuration

Public Class ReinsScopeMap
    Inherits ClassMap(Of ReinsScope)

    Public Sub New()
        ' Auto-mapping covers every property not listed below, and the later Map calls replace its
        ' entries for the listed ones.
        AutoMap(CultureInfo.InvariantCulture)
        ' Only this listed column stays required, so a file without this header fails to read.
        Map(Function(f) f.ReinsNumber).Name("ReinsNumber")
        ' With Optional, reading continues when the header is absent, and the property keeps its
        ' default.
        Map(Function(f) f.PortNumber).Name("PortNumber").Optional
        Map(Function(f) f.AccNumber).Name("AccNumber").Optional
        Map(Function(f) f.PolNumber).Name("PolNumber").Optional
        Map(Function(f) f.LocGroup).Name("LocGroup").Optional
        Map(Function(f) f.LocNumber).Name("LocNumber").Optional
        Map(Function(f) f.CedantName).Name("CedantName").Optional
        Map(Function(f) f.ProducerName).Name("ProducerName").Optional
        Map(Function(f) f.LOB).Name("LOB").Optional
        Map(Function(f) f.CountryCode).Name("CountryCode").Optional
        Map(Function(f) f.ReinsTag).Name("ReinsTag").Optional
        Map(Function(f) f.CededPercent).Name("CededPercent").Optional
        Map(Function(f) f.OEDVersion).Name("OEDVersion").Optional
    End Sub
End Class
