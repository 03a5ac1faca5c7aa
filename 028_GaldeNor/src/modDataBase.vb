' Reads OED CSV files into typed records through CsvHelper. A CsvToOED is built with a culture,
' then OpenCSV opens the file, registers the class map for the chosen file type and reads the
' first row. getHeader then takes that row as the header. After that, each HasRecords call
' advances one row and getRecord converts the current row to the record type for the same file
' type. OpenCSV must run before any other member because it creates the reader they all use.
Imports System.Text
Imports CsvHelper
Imports CsvHelper.Configuration
Imports System.Globalization

'OEDAttributes class for attributes use
Public Class OEDAttributes
    Inherits Attribute
    Public CSVHead As String
End Class

Public Class CsvToOED

    Private fs As IO.FileStream
    Private sr As IO.StreamReader
    Private csv As CsvReader
    Private cfg As CsvConfiguration
    Private oedFileType As FileTypeOED

    Sub New(ByVal culture As CultureInfo)
        cfg = New CsvConfiguration(culture)
        cfg.HasHeaderRecord = True
        cfg.Encoding = Encoding.Default
    End Sub

    Public Sub OpenCSV(ByVal csvFile As String, ByVal oedtype As FileTypeOED)
        fs = New IO.FileStream(csvFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        sr = New IO.StreamReader(fs, System.Text.Encoding.Default)
        csv = New CsvReader(sr, cfg)
        oedFileType = oedtype
        Mapping(oedtype)
        ' Loads the first row so that getHeader has a row to interpret as the header; data rows
        ' are then reached only through HasRecords.
        csv.Read()
    End Sub

    Public Sub Mapping(oedtype As FileTypeOED)
        Select Case oedtype
            Case FileTypeOED.Account
                csv.Context.RegisterClassMap(Of AccountMap)()
            Case FileTypeOED.Loaction
                csv.Context.RegisterClassMap(Of LocationMap)()
            Case FileTypeOED.ReinsuranceInfo
                csv.Context.RegisterClassMap(Of ReinsInfoMap)()
            Case FileTypeOED.ReinsuranceScope
                csv.Context.RegisterClassMap(Of ReinsScopeMap)()
        End Select
    End Sub

    Public Function getHeader() As String()
        If csv.ReadHeader() Then
            Return csv.HeaderRecord
        Else
            Return Nothing
        End If
    End Function


    Public Function HasRecords() As Boolean
        Return csv.Read()
    End Function

    Public Function getRecord() As Object

        Select Case oedFileType
            Case FileTypeOED.Account
                Return csv.GetRecord(Of Account)()
            Case FileTypeOED.Loaction
                Return csv.GetRecord(Of Location)()
            Case FileTypeOED.ReinsuranceScope
                Return csv.GetRecord(Of ReinsScope)()
            Case FileTypeOED.ReinsuranceInfo
                Return csv.GetRecord(Of ReinsInfo)()
        End Select
        ' Reached only when oedFileType matches none of the four cases, so callers can get Nothing
        ' for an unmapped file type.
        Return Nothing
    End Function

    Public Sub Close()
        ' Disposes in the reverse order of creation: the CSV reader first, then the stream reader,
        ' then the file stream it wraps.
        csv.Dispose()
        sr.Dispose()
        fs.Dispose()
    End Sub

End Class
