Imports System.IO

''' <summary>
''' Descriptive data of a hazard or risk file: its geographic bounds, a date and the text fields
''' of the metadata standard. Hazard files carry it in binary (escribirBinario / leerBinario), and
''' the XML index of an AME carries it through XmlSerializer.
''' </summary>
<Serializable()>
Public Class MetaDatosCAPRA
    Public Property WestBound As Double
    Public Property EastBound As Double
    Public Property NorthBound As Double
    Public Property SouthBound As Double
    Public Property Fecha As Date
    Public Property Abstract As String
    Public Property AccessConstrains As String
    Public Property Address As String
    Public Property AdministrativeArea As String
    Public Property CharacterSet As String
    Public Property City As String
    Public Property Country As String
    Public Property Email As String
    Public Property Fax As String
    Public Property IndividualName As String
    Public Property KeyWord As String
    Public Property Language As String
    Public Property Organization As String
    Public Property Phone As String
    Public Property PositionName As String
    Public Property Title As String
    Public Property Url As String
    Public Property UseConstrains As String
    Public Property Version As String
    Public Property ZipCode As String

    ''' <summary>The text fields in the order of the binary record.</summary>
    Private Shared ReadOnly CamposTexto() As String = {"Abstract", "AccessConstrains", "Address", "AdministrativeArea", "CharacterSet",
        "City", "Country", "Email", "Fax", "IndividualName", "KeyWord", "Language", "Organization", "Phone", "PositionName",
        "Title", "Url", "UseConstrains", "Version", "ZipCode"}
    Private Const Marca As String = "MetaDatosCAPRA"

    Sub New()
        Clear()
    End Sub

    ''' <summary>
    ''' Empty texts, today's date and empty bounds (west and south above east and north), so
    ''' that the first grid widened into them gives its own bounds.
    ''' </summary>
    Public Sub Clear()
        For Each Campo As String In CamposTexto
            CallByName(Me, Campo, CallType.Let, "")
        Next
        Fecha = Date.Today
        WestBound = 1.0E+20 : SouthBound = 1.0E+20
        EastBound = -1.0E+20 : NorthBound = -1.0E+20
    End Sub

    Public Function DateToString() As String
        Return Fecha.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function SuperClon() As MetaDatosCAPRA
        Return CopiaProfunda.SuperClon(Me)
    End Function

    ''' <summary>Shows the metadata on the console, one field a line.</summary>
    Public Sub Display(ByVal Editable As Boolean)
        Console.WriteLine("Metadata (West " & WestBound & ", East " & EastBound & ", South " & SouthBound & ", North " & NorthBound & ", " & DateToString() & ")")
        For Each Campo As String In CamposTexto
            Console.WriteLine(Campo & ": " & CStr(CallByName(Me, Campo, CallType.Get)))
        Next
    End Sub

    Public Sub escribirBinario(ByVal bw As BinaryWriter)
        bw.Write(Marca)
        bw.Write(WestBound) : bw.Write(EastBound) : bw.Write(NorthBound) : bw.Write(SouthBound)
        bw.Write(Fecha.ToBinary)
        For Each Campo As String In CamposTexto
            bw.Write(CStr(CallByName(Me, Campo, CallType.Get)))
        Next
    End Sub

    ''' <summary>Reads a record written by escribirBinario; False when the stream holds none.</summary>
    Public Function leerBinario(ByVal br As BinaryReader) As Boolean
        Try
            If br.ReadString() <> Marca Then Return False
            WestBound = br.ReadDouble : EastBound = br.ReadDouble : NorthBound = br.ReadDouble : SouthBound = br.ReadDouble
            Fecha = Date.FromBinary(br.ReadInt64)
            For Each Campo As String In CamposTexto
                CallByName(Me, Campo, CallType.Let, br.ReadString())
            Next
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function
End Class
