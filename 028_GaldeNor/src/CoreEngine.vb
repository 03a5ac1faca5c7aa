' Defines plain settings objects for an assessment run. Assessment carries the run parameters,
' perils, cutoff date, paths and a list of Portfolio entries, and each Portfolio pairs a
' portfolioType with a file name.
Imports System.Text.Json
Imports Microsoft.Data.Sqlite

Public Class Assessment
    Public Property ProcessType As String
    Public Property pIni As Integer
    Public Property pTot As Integer
    Public Property Perils As String
    Public Property CutOffDate As Date
    Public Property PortfolioType As portfolioType
    ''' <summary>
    ''' The constructor does not create this list, so it stays Nothing until it is assigned.
    ''' </summary>
    Public Property Portfolios As List(Of Portfolio)

    Public Property ResultsPath As String
    Public Property SystemPath As String
    Public Property Tr As String
    Public Property SubPerils As String
    Public Property Scenario As String
    Public Sub New()

    End Sub
End Class

Public Class Portfolio
    Public Property Type As portfolioType
    Public Property FileName As String
    Public Sub New()
    End Sub
End Class
