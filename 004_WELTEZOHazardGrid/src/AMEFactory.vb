Imports WELTEZO.FileTypes
Imports System.IO
Imports System.Reflection

''' <summary> 
''' This class is a progammatic way to create an IAME object from an AME filename
''' </summary>
''' <remarks>
''' The static method getAME will return an IAME; the class to be created is chosen by the first string found in the file.
''' </remarks>
''' <example>
''' Dim ame As IAME = AMEFactory.getAME("filename.ame")
''' </example>

Public Class AMEFactory

    'static
    Private Shared clasesValidas As Hashtable

    ''' <summary> 
    ''' Gets an IAME object from a filename
    ''' </summary>
    ''' <param name="filename">String. The filename (properly speaking full filename)</param>
    ''' <returns>An IAME object. To be used only as IAMEGeneral or IAMEParticular</returns>
    ''' <remarks>Static method. The method first reads the first string in the file: "ModeloSismicoNormal", "ModeloSismicoLineal"...
    ''' Then it uses reflection to create an instance of the registered class with that name.</remarks>
    Public Shared Function getAME(ByVal filename As String) As IAME

        ' Throws InvalidCastException when the file is missing or its class name is not
        ' registered.
        Dim ret As IAME
        Dim kind As String = ""
        If Not (File.Exists(filename)) Then
            Throw New InvalidCastException("AME file " & filename & " does not exist. An IAME object cannot be generated")
#Disable Warning BC42105 ' La función no devuelve un valor en todas las vías de acceso del código
        End If
#Enable Warning BC42105 ' La función no devuelve un valor en todas las vías de acceso del código
        Dim fs As New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim br As New BinaryReader(fs)
        Try
            ' A binary AME file starts with a length-prefixed class name. A read failure
            ' leaves kind empty, which sends the file to the text-line path below.
            kind = br.ReadString()
        Catch ex As Exception
            kind = ""
        End Try

        fs.Close()

        ' Any header containing xml is handled by the AMETortuga class.
        If kind.Contains("xml") Then kind = "AMESVarios.AMETortuga"

        If clasesValidas.Contains(kind) Then
            Dim rutaDll As String = clasesValidas(kind).ToString()

            Dim ensamblado As Assembly
            ' The table value is the DLL path recorded by AgregaAMES.
            ensamblado = Assembly.LoadFile(rutaDll)
            Dim ame As IAME
            ' If creation through LoadFile throws, the same DLL is loaded again with LoadFrom,
            ' which also resolves dependencies from the DLL's folder.
            Try
                Dim instancia As Object = ensamblado.CreateInstance(kind)
                ame = ensamblado.CreateInstance(kind)
                Return ame
            Catch ex As Exception
                GoTo tryagain
            End Try


tryagain:
            ensamblado = Assembly.LoadFrom(rutaDll)
            ame = ensamblado.CreateInstance(kind)
            Return ame

        Else
            ' Text-based files name their class on the first line.
            Dim sr As New StreamReader(filename, False)
            kind = If(sr.ReadLine, "")
            sr.Close()
            If (clasesValidas.Contains(kind)) Then
                Dim rutaDll As String = clasesValidas(kind).ToString()
                Dim ame As IAME
                Dim ensamblado As Assembly
                ensamblado = Assembly.LoadFile(rutaDll)
                ame = ensamblado.CreateInstance(kind)
                Return ame
            Else
                Dim message As String
                message = "AME object of this class is not supported: " + Trim(kind)
                Throw New InvalidCastException(message)
#Disable Warning BC42105 ' La función no devuelve un valor en todas las vías de acceso del código
            End If
#Enable Warning BC42105 ' La función no devuelve un valor en todas las vías de acceso del código
        End If


    End Function

    ''' <summary> 
    ''' counts the number of IAME objects in Crisis and add ins
    ''' </summary>
    ''' <remarks>
    ''' This method might be used for debugging purposes.
    ''' </remarks>

    Public Shared ReadOnly Property Count() As Integer
        Get
            Return clasesValidas.Count()

        End Get
    End Property

    ''' <summary> 
    ''' Gets the list of all classe labels admitted as IAME classes.
    ''' </summary>
    ''' <remarks>
    ''' This method might be usec for debugging.
    ''' </remarks>
    Public Shared ReadOnly Property ClasesAdmitidas() As Hashtable
        Get
            Return clasesValidas
        End Get
    End Property

    ''' <summary>
    ''' Runs once before first use and registers the AME classes found next to this assembly.
    ''' </summary>
    Shared Sub New()

        clasesValidas = New Hashtable
        clasesValidas.Clear()
        Dim directorioSalida As String
        directorioSalida = Directory.GetParent(Reflection.Assembly.GetExecutingAssembly.Location).FullName
        'Loads the list of valid classes.
        'first include all DLLs that reside in the Executing Assembly's directory
        AgregaAMES(directorioSalida)
    End Sub

    ''' <summary> 
    ''' Search all DLLs in a given directory and checks wether any object implements IAME
    ''' </summary>
    ''' <param name="Directorio">String. The full path of the directory that contains the DLL files. </param>
    ''' <remarks>For each dll, all public classes are instantiated and those that implement IAME are registered.
    ''' </remarks>
    Public Shared Sub AgregaAMES(ByVal Directorio As String)

        ' A DLL that matches several patterns is listed more than once, and the ContainsKey
        ' check keeps only its first registration.
        Dim archivos1 As String() = Directory.GetFiles(Directorio, "*AME*.dll")
        Dim archivos2 As String() = Directory.GetFiles(Directorio, "*WELTEZO*Atenua*.dll")
        Dim archivos3 As String() = Directory.GetFiles(Directorio, "*Hazard*.dll")
        Dim archivos As New List(Of String)
        archivos.AddRange(archivos1)
        archivos.AddRange(archivos2)
        archivos.AddRange(archivos3)

        For i As Integer = 0 To archivos.Count - 1
            'search all classes
            Dim kind As String = ""
            Dim aIAME As Assembly
            aIAME = Nothing
            Dim kinds As Type() = Nothing
            Try
                ' A DLL that cannot be loaded, or whose types cannot be listed, contributes no
                ' classes.
                aIAME = Assembly.LoadFrom(archivos(i))  'loads the file.
                kinds = aIAME.GetExportedTypes  'loads the  classes included in the file
            Catch ex As Exception
                kinds = {}
            End Try

            'Kinds contains the list of classes included in the  dll.
            For j As Integer = 0 To kinds.Length - 1

                If kinds(j).IsClass And kinds(j).IsPublic Then

                    ' Every public class is created with its parameterless constructor, so its
                    ' constructor runs here. Classes without one, or that do not implement
                    ' IAME, IAMEGeneral and IAMEParticular, throw on creation or conversion
                    ' and are not registered.
                    Try
                        Dim tostr As Object
                        tostr = aIAME.CreateInstance(kinds(j).FullName)

                        Dim ame As IAME
                        ame = aIAME.CreateInstance(kinds(j).FullName)

                        Dim iamea As IAMEGeneral = ame
                        Dim iamep As IAMEParticular = ame

                        ' The key is the full type name, and the value is the DLL path that
                        ' getAME loads later.
                        If Not clasesValidas.ContainsKey(kinds(j).FullName) Then clasesValidas.Add(kinds(j).FullName, archivos(i))
                    Catch ex As Exception
                        Debug.WriteLine(ex.Message)
                    End Try
                End If
            Next
        Next

        ' Collects the probe instances created above.
        GC.WaitForPendingFinalizers()
        GC.Collect()

    End Sub

End Class
