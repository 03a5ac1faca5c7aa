Imports WELTEZO.HazardGrid
Imports System.Xml.Serialization
Imports System.IO

''' <summary>Stores the information that will be read and writen to XML files</summary>
''' <History>
''' 26-39-2016: Created
''' </History>
Public Class VulnerabilidadCapraRW
    ''' <summary>Description of the vulnerability database</summary>
    Public [Abstract] As String = ""
    ''' <summary>Hazard type</summary>
    Public HazardType As TipoAmenaza = Nothing
    ''' <summary>Colelction of structural systems</summary>
    Public StructuralSystems As New List(Of StructuralItem)
    ''' <summary>Converts to a normal DAT-file object</summary>
    ''' <param name="archivoRW">File name of the XML file. Used to decide if the path is absolute or relative.</param>
    ''' <param name="errores">Return the list of errors</param>
    ''' <history>26-09-2016: Created</history>
    Public Function ToVulnerabilidadCapra(ByVal archivoRW As String, ByRef errores As ArrayList) As VulnerabilidadCAPRA
        ' Any list passed in is replaced, so the caller only sees errors from this call.
        errores = New ArrayList
        Dim objeto As New VulnerabilidadCAPRA
        objeto.SetFileName(archivoRW)
        objeto.Abstract = [Abstract]
        objeto.HazardType = Me.HazardType
        For Each item As StructuralItem In Me.StructuralSystems
            Dim archivo As String = item.FileName
            ' A relative name is taken from the XML file's folder. Example: "C:\data\db.xml" with
            ' "wall.fvu" gives "C:\data\wall.fvu".
            If Path.IsPathRooted(archivo) Then
            Else
                archivo = Path.Combine(If(Path.GetDirectoryName(archivoRW), ""), archivo)
            End If
            Dim elemento As VulnerabilityItem

            elemento = VulnerabilityItem.LeeFVU(archivo)

            ' An unreadable file is recorded and skipped, so one call reports every failing file.
            If elemento Is Nothing Then
                'No lo logra leer
                errores.Add("Imposible leer archivo de vulnerabilidad " + archivo)
            Else
                elemento.IntensityMeasure = item.IntensityMeasure
                ' A repeated Name keeps the first item; later ones are dropped without an error.
                objeto.AddVulnerabilityElement(item.Name, elemento)
            End If
        Next item
        Return objeto
    End Function
End Class
