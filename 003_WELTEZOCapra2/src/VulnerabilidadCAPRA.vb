Imports WELTEZO.HazardGrid
Imports System.Collections
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.IO

''' <summary>Define the database of vulnerability functions</summary>
<Serializable()> <DesignerCategory("code")> Public Class VulnerabilidadCAPRA
    ''' <summary>Identificación del sistema expuesto</summary>
    Private mvarAbstract As String = "Empty description"
    ''' <summary>Nombre del archivo que se leyó para cargar la información</summary>
    Private mvarFileName As String = ""
    ''' <remarks>IMPORTANT! XML serialization does not serialize ANY Hashtable. 
    ''' It does not even compile.
    ''' The potential solution is to write a special serializer for Hashtables, but 
    ''' I don't have the time. In the future, there is more time to learn how to implement
    ''' IXmlSerializable</remarks>
    Private mvarElementos As Hashtable = New Hashtable
    ''' <summary>Hazard type of this datbase</summary>
    ''' <history>22-feb-2010</history>
    Private mvarHazardType As TipoAmenaza = Nothing
    Public Property Abstract() As String
        Get
            Return mvarAbstract
        End Get
        Set(ByVal Value As String)
            mvarAbstract = Value
        End Set
    End Property
    Public Property HazardType() As TipoAmenaza
        Get
            Return mvarHazardType
        End Get
        Set(ByVal Value As TipoAmenaza)
            mvarHazardType = Value
        End Set
    End Property

    ''' <summary>Converts the secondary fiels of this object to an XML-RW type</summary>
    ''' <history> 26-09-2016 Created </history>
    Public Function ToRw(absolutePaths As Boolean) As VulnerabilidadCapraRW
        Dim objeto As New VulnerabilidadCapraRW
        objeto.Abstract = Me.Abstract
        objeto.HazardType = Me.HazardType
        ' Hashtable order is not defined, so the written order can differ from the read order.
        For Each k As String In mvarElementos.Keys
            Dim s As New StructuralItem
            s.Name = k
            s.FileName = GetElemento(k).FileName
            If absolutePaths = False Then
                ' Relative mode keeps only the name. On reading, names are resolved against the
                ' XML's folder, so the function files must sit beside it.
                s.FileName = Path.GetFileName(s.FileName)
            End If
            s.IntensityMeasure = GetElemento(k).IntensityMeasure
            objeto.StructuralSystems.Add(s)
        Next
        Return objeto
    End Function

    ''' <summary>Writes to an XML file in the CAPRA2 formt</summary>
    ''' <param name="filename">Full name of the output file</param>
    ''' <param name="absolutePaths">True will use the full path of the files.
    ''' Otherwise, only the file name is used (and it is assumed that all files
    ''' are in the same directory) </param>
    ''' <history>
    ''' 23-sep-2016 Created
    ''' </history>
    Public Sub ExportToXml(filename As String, absolutePaths As Boolean)
        Dim objeto As VulnerabilidadCapraRW = Me.ToRw(absolutePaths)
        Dim serializer As New XmlSerializer(GetType(VulnerabilidadCapraRW))
        Dim xmlfile As New StreamWriter(filename)
        serializer.Serialize(xmlfile, objeto)
        xmlfile.Close()
    End Sub
    Public Sub New()
        'Le suministra el valor inicial del cambio.
        mvarAbstract = "Empty description"
        mvarElementos = New Hashtable
         mvarElementos.Clear()
        mvarHazardType = Nothing
    End Sub

    ''' <summary>Devuelve la función de vulnerabilidad física</summary>
    Public Function GetFVFisica(ByVal clave As String) As FuncionDeVulnerabilidad
        ' An unknown key returns Nothing instead of throwing.
        If mvarElementos.ContainsKey(clave) Then
            Dim elem As VulnerabilityItem = CType(mvarElementos(clave), VulnerabilityItem)
            Return elem.FVFisica
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>Devuelve la función de vulnerabilidad de vidas</summary>
    Public Function GetFVHumana(ByVal clave As String) As FuncionDeVulnerabilidad
        If mvarElementos.ContainsKey(clave) Then
            Dim elem As VulnerabilityItem = CType(mvarElementos(clave), VulnerabilityItem)
            Return elem.FVHumana
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>Devuelve un elemento de la matriz</summary>
    Public Function GetElemento(ByVal clave As String) As VulnerabilityItem
        If mvarElementos.ContainsKey(clave) Then
            Return CType(mvarElementos(clave), VulnerabilityItem)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>Lista las diferentes claves utilizadas</summary>
    <XmlIgnore()> Public ReadOnly Property Claves() As ArrayList
        Get
            Dim vec As New ArrayList
            Dim v As DictionaryEntry
            For Each o As Object In mvarElementos
                v = CType(o, DictionaryEntry)
                vec.Add(v.Key.ToString)
            Next o
            Return vec
        End Get
    End Property

    Public Sub Clear()
        'Inicializa todos los valores
        mvarAbstract = "Empty description"
        mvarFileName = ""
        mvarElementos.Clear()
        mvarHazardType = Nothing
    End Sub

    ''' <summary>
    ''' newVC must be another instance: with Me, Clear empties the table before the loop reads it.
    ''' Items are copied by reference, so both objects share the same VulnerabilityItem instances.
    ''' </summary>
    Public Sub IgualaCon(ByVal newVC As VulnerabilidadCAPRA)
        Dim o As Object
        Dim v As DictionaryEntry
        mvarAbstract = newVC.mvarAbstract
        mvarFileName = newVC.mvarFileName
        mvarHazardType = newVC.mvarHazardType
        mvarElementos.Clear()
        For Each o In newVC.mvarElementos
            v = CType(o, DictionaryEntry)
            mvarElementos.Add(v.Key, v.Value)
        Next  'o
    End Sub

    ''' <summary>
    ''' A repeated key is ignored and keeps the first element, with no error.
    ''' </summary>
    Public Sub AddVulnerabilityElement(ByVal clave As String, ByVal newElement As VulnerabilityItem)
        'ID no puede ser una clave duplicada, así que esto garantiza el ID
        If mvarElementos.ContainsKey(clave) = False Then mvarElementos.Add(clave, newElement)
    End Sub

    Public Sub RemoveVulnerabilityElement(ByVal clave As String)
        If mvarElementos.ContainsKey(clave) Then
            mvarElementos.Remove(clave)
        End If
    End Sub


    Public ReadOnly Property NumTipos() As Integer
        Get
            Return mvarElementos.Count
        End Get
    End Property

    ' es de solo lectura
    Public ReadOnly Property FileName() As String
        Get
            Return mvarFileName
        End Get
    End Property

    ''' <summary>
    ''' Format: description line, element count, then one "id,intensity,path" line per element, as
    ''' WriteToDat writes. The path is read to the end of the line, so it may contain commas but the
    ''' id may not. Elements are added to the current table, which is not cleared first.
    ''' </summary>
    Private Function LeeDat(ByVal Archivo As String) As Boolean
        Dim ArchivoBase As Integer
        Dim tipo As Integer
        Dim val1 As String
        Dim val2 As String
        Dim val3 As Integer
        Dim i As Integer
        Dim Archivo1 As String
        Dim rutafisica1 As String

        ArchivoBase = FreeFile()
        val3 = 0
        Try
            FileOpen(ArchivoBase, Archivo, OpenMode.Input, OpenAccess.Read)
            'Se lee el encabezado del fichero
            mvarAbstract = LineInput(ArchivoBase)
            'Se lee el tipo
            Input(ArchivoBase, tipo)
            'Se lee uno a uno los tipos, agregándolos a la lista
            For i = 1 To tipo
                'Se lee el identificador del tipo
                Input(ArchivoBase, val1)
                val1 = Trim(val1)
                'Se lee el nombre
                Input(ArchivoBase, val3)
                Archivo1 = LineInput(ArchivoBase)
                val2 = Trim(Archivo1)

                If Path.IsPathRooted(val2) Then
                Else
                    val2 = Path.Combine(If(Path.GetDirectoryName(Archivo), ""), val2)
                End If
                rutafisica1 = val2

                ' If the function file cannot be read, the whole read fails. Elements added before
                ' the failure stay in the table.
                Dim newElem As VulnerabilityItem = VulnerabilityItem.LeeFVU(rutafisica1)
                newElem.IntensityMeasure = val3
                AddVulnerabilityElement(val1, newElem)
            Next
            ' The file name is kept only after a complete read.
            mvarFileName = Archivo
            FileClose(ArchivoBase)
            Return True
        Catch Ex As Exception
            mvarFileName = ""
            FileClose(ArchivoBase)
            Return False
        End Try

    End Function

    ''' <summary>Lee el formato XML</summary>
    ''' <history>26-sep-2016 Created</history>
    Private Function LeeXml(ByVal Archivo As String) As Boolean
        Dim reader As StreamReader = Nothing
        Try
            'First, reads in the XML-RM style
            reader = New StreamReader(Archivo)
            Dim serializer As New XmlSerializer(GetType(VulnerabilidadCapraRW))
            Dim xml As VulnerabilidadCapraRW = CType(serializer.Deserialize(reader), VulnerabilidadCapraRW)
            'Converts to CAPRA format
            Dim errores As New ArrayList
            Dim objeto As VulnerabilidadCAPRA = xml.ToVulnerabilidadCapra(Archivo, errores)
            If errores.Count = 0 Then
                'Logra leer correctamente
                IgualaCon(objeto)
                Return True
            Else
                'No logró leer correctamente
                Return False
            End If
        Catch e As Exception
            Return False
        Finally
            If reader Is Nothing = False Then
                reader.Close()
            End If

        End Try
    End Function

    Public Function Lee(ByVal archivo As String) As Boolean
        Dim formato As String = "dat"
        Dim f As New StreamReader(archivo)
        Dim s As String = f.ReadLine
        f.Close()
        ' The check is case-sensitive and looks only at the first line. A DAT description
        ' containing "xml" is sent to the XML reader. An empty file gives Nothing here and the
        ' call throws.
        If s.Contains("xml") Then
            formato = "xml"
        Else
            formato = "dat"
        End If
        Select Case formato
            Case "dat"
                Return Me.LeeDat(archivo)
            Case "xml"
                Return Me.LeeXml(archivo)
            Case Else
                'No hay codigo especial para manejar archivos que no sean dat o xml 
        End Select
    End Function

    ' se escribe en un archivo .dat
    Public Sub WriteToDat(ByVal fileName As String, absolutePaths As Boolean)

        Dim ArchivoBase As Integer
        ArchivoBase = FreeFile()
        FileOpen(ArchivoBase, fileName, OpenMode.Output)
        'Escribe la descripción
        PrintLine(ArchivoBase, mvarAbstract)
        'Número de elementos
        PrintLine(ArchivoBase, NumTipos)
        Dim TVuln As DictionaryEntry
        ' Each line must match what LeeDat parses. Relative paths are read back from the .dat
        ' file's folder.
        For Each TVuln In mvarElementos
            Dim elem As VulnerabilityItem = CType(TVuln.Value, VulnerabilityItem)
            Dim rutaArchivo As String = ""
            If absolutePaths Then
                rutaArchivo = elem.FileName
            Else
                rutaArchivo = Path.GetFileName(elem.FileName)
            End If
            'Escribe una línea por elemento
            PrintLine(ArchivoBase, _
              TVuln.Key.ToString & "," & _
              elem.IntensityMeasure & "," & _
              rutaArchivo)
        Next TVuln
        FileClose(ArchivoBase)

    End Sub

    Public Sub SetFileName(ByVal newFileName As String)
        mvarFileName = newFileName
    End Sub

End Class
