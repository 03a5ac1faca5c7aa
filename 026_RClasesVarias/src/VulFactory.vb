' Finds vulnerability functions by reflection and keeps them in shared tables. AgregaClases loads
' the library file from a folder, creates every public class that implements IVul, and records
' each one by its short type name, also collecting the country each one reports. getVul, Count,
' ClasesAdmitidas and ClasesAmenaza read that table, so they find nothing until AgregaClases has
' run. Each AgregaClases call clears the class table, while the country table keeps growing across
' calls. loadCS separately opens a shapefile into the shared reader returned by Cs_Shape.
Imports System.IO
Imports WELTEZO.FileTypes
Imports WELTEZO.HazardGrid
Imports Crisis.Geometry
Imports R.ClasesGenerales
Imports WELTEZO.Seguro
Imports WELTEZO.SiteEffects
Imports Crisis2008.NewAttenuation
Imports WELTEZO.Herramientas

<Global.System.CLSCompliant(True)> Public Class VulFactory
    ''' <summary>
    ''' Only a file named exactly WELTEZO.Vulnerabilidad.dll, in the folder passed to AgregaClases, is
    ''' loaded.
    ''' </summary>
    Private Shared Libreria As String = "WELTEZO.Vulnerabilidad"
    ''' <summary>
    ''' The key is Type.Name without its namespace; when two exported types share a name, only the
    ''' first one found is kept.
    ''' </summary>
    Private Shared clasesValidas As Hashtable = New Hashtable()
    Private Shared newCs As LeerShapeCs = New LeerShapeCs

    Private Shared mvar_PaisesEncontrados As Hashtable = New Hashtable

    Public Enum TiposFun
        Parámetros = 1
        Puntos = 2
        ''' <summary>Names with which the vulnerability classes give a function by parameters.</summary>
        Param = Parámetros
        Parametrica = Parámetros
        Parametricas = Parámetros
        Paramétrica = Parámetros
        ''' <summary>Other kinds that the vulnerability classes give; nothing reads them.</summary>
        Continua = 3
        Curva = 4
        D_dt = 5
        Danio = 6
        Edificaciones = 7
        Estructural = 8
        Face = 9
        FragFun = 10
        FuncionesPressWave = 11
        Ind = 12
        Intensidades = 13
        Interp_Exp = 14
        Inundacion = 15
        Mecanica = 16
        PerdidaRelativa = 17
        Pesos = 18
        PorObservacion = 19
        PorSistemaR = 20
        Tsunami = 21
        Viento = 22
        danioDirecto = 23
        inmueble = 24
    End Enum


    Shared Sub New()
        clasesValidas.Clear()
    End Sub

    Public Shared Function AgregaClases(ByVal dirIni As String) As Hashtable
        Dim ensamblado As System.Reflection.Assembly
        Dim todoslosficheros() As String = IO.Directory.GetFiles(dirIni, libreria + ".dll")
        Dim a As Integer
        Dim tipos As System.Type()
        Dim b As Integer

        clasesValidas.Clear()

        For a = 0 To todoslosficheros.Length - 1
            Dim fichero As String = ""

            Try
                fichero = System.IO.Path.GetFileNameWithoutExtension(todoslosficheros(a))
                ensamblado = System.Reflection.Assembly.LoadFrom(todoslosficheros(a))
                tipos = ensamblado.GetExportedTypes
            Catch ex As Exception
                ' A file that cannot be loaded yields an empty type array, so it adds no classes
                ' instead of stopping the load.
                ReDim tipos(-1)
            End Try


            For b = 0 To VBUtils.UBound(tipos)
                If tipos(b).IsClass And tipos(b).IsPublic Then
                    Try
                        ' Each public class is created with its parameterless constructor; classes
                        ' without one, or that do not implement IVul, throw here and the empty
                        ' Catch skips them.
                        Dim iVir As IVul = CType(ensamblado.CreateInstance(tipos(b).FullName), IVul)

                        If clasesValidas.ContainsKey(tipos(b).Name) = False Then
                            clasesValidas.Add(tipos(b).Name, iVir)
                            ' Countries are keyed by their ToString text, so two values with the
                            ' same text are stored once.
                            If mvar_PaisesEncontrados.ContainsKey(iVir.Pais.ToString) = False Then
                                mvar_PaisesEncontrados.Add(iVir.Pais.ToString, iVir.Pais)
                            End If

                        End If

                    Catch ex As Exception
                    End Try

                End If

            Next

        Next

        GC.WaitForPendingFinalizers()
        GC.Collect()

        Return clasesValidas
    End Function


    Public Shared Sub loadCS(ByVal dirIni As String)
        ' Opens dirIni\System\System52\CS\CsMexico.Shp into the shared reader returned by
        ' Cs_Shape.
        newCs.AbrirShape(Path.Combine(dirIni, "System", "System52", "CS", "CsMexico.Shp"))
    End Sub

    Public Shared Function getVul(ByVal ID As String) As IVul
        If clasesValidas.Contains(ID) Then
            Return CType(clasesValidas(ID), IVul)
        Else
            ' The lookup uses ID exactly as given, case-sensitive and untrimmed, so " Foo" misses
            ' a class stored as "Foo", even though the message shows the trimmed name.
            Throw New InvalidCastException(String.Format(My.Resources.Textos.FuncVulNoExiste, chr(34) + Trim(ID) + chr(34)))
        End If


    End Function
    Public Shared ReadOnly Property Count As Integer
        Get
            Return clasesValidas.Count
        End Get
    End Property

    Public Shared ReadOnly Property Ubicacion As String
        Get
            ' Built from the application folder, not from the folder passed to AgregaClases.
            Return My.Application.Info.DirectoryPath + "\System\Parámetros.Cat"
        End Get
    End Property

    ''' <summary>
    ''' Clases disonibles en la libreria FuncionesVul
    ''' </summary>
    ''' <returns>Retorna una <see cref="Hashtable"></see> donde la key son los nombres de las clases y los values son clases que implementan <see cref="IVul"></see> </returns>
    Public Shared ReadOnly Property ClasesAdmitidas As Hashtable
        Get
            ' Returns the live table, not a copy: entries that callers add or remove change what
            ' getVul finds, and the next AgregaClases call clears it.
            Return clasesValidas
        End Get
    End Property

    ''' <summary>
    ''' Builds a new table on each read, holding the entries whose Amenaza equals tipo; the IVul
    ''' instances themselves are the same objects held in ClasesAdmitidas.
    ''' </summary>
    Public Shared ReadOnly Property ClasesAmenaza(ByVal tipo As TipoAmenaza) As Hashtable
        Get
            Dim resu As Hashtable = New Hashtable
            Dim de As IDictionaryEnumerator = clasesValidas.GetEnumerator

            While de.MoveNext
                Dim uno_de As Object = de.Current
                Dim item_de As DictionaryEntry = CType(uno_de, DictionaryEntry)
                Dim item_Vul As IVul = CType(item_de.Value, IVul)


                If item_Vul.Amenaza = tipo Then
                    resu.Add(item_de.Key, item_de.Value)
                End If

            End While

            Return resu
        End Get


    End Property

    ''' <summary>
    ''' Devuelve un Hashtable con todos los paises de los que se ha encontrado alguna libreria de Funciones de vulnerabilidad. Key=ToString del Pais(), Value = el pais.
    ''' </summary>
    Public Shared ReadOnly Property PaisesEncontrados As Hashtable
        Get
            Return mvar_PaisesEncontrados


        End Get
    End Property

    Public Shared ReadOnly Property Cs_Shape As LeerShapeCs
        Get
            Return newCs
        End Get
    End Property

End Class
