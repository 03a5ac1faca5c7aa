Imports System.IO
Imports WELTEZO.HazardGrid
Imports WELTEZO.FileTypes
Imports WELTEZO.SiteEffects
Imports R.ClasesGenerales

''' <summary>
''' Loads everything from DirInicial\System\System&lt;code&gt;. Any load error makes the constructor
''' throw.
''' </summary>
Public Class Mexico : Inherits PaisBase : Implements Ipais
    Private mvar_zonaAgrupSismo As String 'nombre del directorio y archivo de la zonificación
    'de agrupación para el sismo en el país, que contiene la información a agregar en el archivo de vulnerabilidades
    Private mvarShapePaisOHG As claseRegion 'mallasombramiento para qye vaya más rápido la rutina
    Private mvarShapePaisX As Shape 'objeto Shape sobre el que se calculará
    Public Sub New(ByVal DirInicial As String)
        ' CStr of the enum gives the numeric value, so the folder is System52.
        Dim DirSis As String = CStr(Path.Combine(DirInicial, "System", "System" + CStr(Clave)))
        Dim Arrer As New ArrayList
        Try
            ' The culture is set first, so every message collected below comes out in the chosen
            ' language.
            AsignarCultura()
            'crea la base Del CUL
            mvarCatalogoCUL = New Hashtable
            ' Builds CUL_52.bin from CUL_52.dat on first run.
            mvarCatalogoCUL = AgregaCul(CStr(Path.Combine(DirSis, String.Format("CUL_{0}.bin", CInt(Clave)))))
            'obtiene los nombres de los archivos de cumulo para cada ramo
            mvarNombreTablasCumulo.Add("SISMO_Comercial", Path.Combine(DirSis, "TMSismoComercial.mdb"))
            mvarNombreTablasCumulo.Add("SISMO_Hipotecaria", Path.Combine(DirSis, "TMSismoHipotecaria.mdb"))
            mvarNombreTablasCumulo.Add("SISMO_Hotel", Path.Combine(DirSis, "TMSismoHotel.mdb"))
            mvarNombreTablasCumulo.Add("SISMO_Industrial", Path.Combine(DirSis, "TMSismoIndustrial.mdb"))
            mvarNombreTablasCumulo.Add("SISMO_Residencial", Path.Combine(DirSis, "TMSismoResidencial.mdb"))
            'carga los archivos de limites de la subcarpeta "mapas"
            Dim nombreSHm As String = Path.Combine(DirSis, "Limites")
            mvarShapePais = New Shape
            If Not mvarShapePais.OpenReadH(nombreSHm) Then Arrer.Add(String.Format(My.Resources.Textos.NoExisteArchivo, nombreSHm))
            Dim err2 As New ArrayList
            'crea una variante malla, para que sea mas rapido 
            mvarShapePaisOHG = claseRegion.CreaDeShape(mvarShapePais, 10000, "OID_1", err2)
            mvarShapePaisOHG.InicializaRegiones()
            If err2.Count > 0 Then
                'error
                Arrer.Add(String.Format(My.Resources.Textos.NoExisteArchivo, nombreSHm))
            End If

            ' carga los archivos de zonificación asociados al país, solo las que sean afectaspas por la amenaza
            'filtra los archivos que pertenecen a ese pais
            'establece por defecto el archivo de la zonificación para efectos del diseño sismico
            '--------------------------------------------
            'datos para sismo
            'zona para diseño sísmico
            Dim nombreSH As String = Path.Combine(DirSis, "AGSismo")
            ' The same AGSismo files serve as the design zones (ZONA_AMIS) and, below, as the
            ' grouping zones (ZONA_SISMO).
            mvarShapePaisX = New Shape
            Dim shpNOH As New Shape
            If Not shpNOH.OpenRead(nombreSH) Then
                Arrer.Add(String.Format(My.Resources.Textos.NoExisteArchivo, nombreSH))
            Else
                mvarShapePaisX.OpenReadH(nombreSH)
                Dim err3 As New ArrayList
                mvarZonasDiseñoSismico = claseRegion.CreaDeShape(shpNOH, 10000, "ZONA_AMIS", err3)
                mvarZonasDiseñoSismicoSHP = mvarShapePaisX
            End If
            mvarShapesAgrupacion.Clear()
            'zonas afectadas por la amenaza
            mvar_zonaAgrupSismo = Path.Combine(DirSis, "AGSismo")
            Dim ShpNH As New Shape
            If Not ShpNH.OpenReadH(zonaAgrupSismo) Then
                Arrer.Add(String.Format(My.Resources.Textos.NoExisteArchivo, zonaAgrupSismo))
            Else
                Dim errReg As New ArrayList
                Dim Reg As claseRegion = claseRegion.CreaDeShape(ShpNH, 10000, "ZONA_SISMO", errReg)
                Reg.InicializaRegiones()
                ' Only SISMO is registered, so ZonaAgrupacion throws for any other model key.
                mvarShapesAgrupacion.Add("SISMO", Reg)
            End If
            'carga los archivos de efectos de sitio
            'carga los archivos de efectos de sitio asociados al pais
            'crea las carpetas apropiadas
            Dim Di As New DirectoryInfo(DirSis)
            ' The search pattern ignores case on Windows, but the Contains test below does not, so
            ' a lowercase "es" folder is skipped.
            Dim DI2() As DirectoryInfo = Di.GetDirectories("ES*")
            'para cada carpeta carga los archivos, que tienen que llamarse _Ta
            'funciones de transferencia amplificacion del suelo _Tf funciones de transferencia
            For Each d As DirectoryInfo In DI2
                If d.Name.Contains("ES") Then
                    ' The two characters after "ES" must convert to a threat value. A shorter or
                    ' non-numeric name throws and aborts construction.
                    Dim Amen As TipoAmenaza = CType(d.Name.Trim.Substring(2, 2), TipoAmenaza)
                    'busca subcarpetas de nombre ES_Sismo, o ES_Hidro
                    Dim Archivos() As IO.FileInfo = d.GetFiles("*.ft")
                    For Each a As IO.FileInfo In Archivos
                        Dim dirr As String = a.DirectoryName
                        Dim NombreA As String = Path.GetFileNameWithoutExtension(a.Name)
                        Dim DirES As String = Path.Combine(dirr, NombreA)
                        Dim Malla As IMallaEfectosSitio
                        Select Case Amen
                            Case TipoAmenaza.Viento, TipoAmenaza.Inundación
                                ' The hazards of the hydrometeorological model (Hidro: wind and
                                ' flood) take the grid of transfer functions alone, with no site
                                ' period (MallaSimple).
                                Malla = New MallaSimple
                            Case Else
                                Malla = New MallaEfectosSitioSismo
                        End Select
                        ' A grid that reports errors is not registered. Its errors still make the
                        ' constructor throw at the end.
                        Dim Ee As ArrayList = Malla.OpenRead(DirES)
                        If Ee.Count > 0 Then
                            Arrer.AddRange(Ee)
                        Else
                            Me.AgregaEfectosDeSitio(Amen, Malla)
                        End If
                    Next
                End If
            Next
            Try
                Dim ioparam As New IOParametros
                ' Errors here are collected rather than thrown, so that all load problems are
                ' gathered together.
                ioparam.LeerParametrosNewV2(VulFactory.ClasesAdmitidas, Path.Combine(DirSis, "Param.txt"))
            Catch ex As Exception
                Arrer.Add(ex.Message)
            End Try

            ' Any collected error aborts construction. The catch below rethrows it with the
            ' ErroresInicializacionPais message.
            If Arrer.Count > 0 Then
                Throw New Exception()
            End If
            '------------------
            Exit Sub
        Catch ex As Exception
            Arrer.Add(ex.Message)
            Throw New Exception(My.Resources.Textos.ErroresInicializacionPais)
        End Try
    End Sub
    ''' <summary>
    ''' The culture is English when the current culture name starts with "en", and Spanish
    ''' otherwise.
    ''' </summary>
    Private Sub AsignarCultura()
        Dim cul As System.Globalization.CultureInfo            'Establecer el lenguaje de la aplicación
        Dim lang As String                'la cultura por defecto es español
        lang = System.Globalization.CultureInfo.CurrentCulture.Name
        If lang.Length > 2 Then lang = lang.Substring(0, 2)
        lang = lang.ToLower
        cul = New System.Globalization.CultureInfo("es")
        If lang = "en" Then _
            cul = New System.Globalization.CultureInfo("en")
        My.Resources.Textos.Culture = cul
    End Sub
    ReadOnly Property Clave() As ID_Pais Implements IPaisParticular.Clave
        Get
            Return ID_Pais.México
        End Get
    End Property
    ReadOnly Property Nombre() As String Implements IPaisParticular.Nombre
        Get
            Return ID_Pais.México.ToString
        End Get
    End Property
    ReadOnly Property NumEstados() As Integer Implements IPaisParticular.NumEstados
        Get
            Return 32
        End Get
    End Property
    ''' <summary>
    ''' Coordinates inside the country win. Otherwise the catalogue point is used and a warning is
    ''' added. errores is always replaced, but advertencias is only appended to, so the caller must
    ''' supply that list.
    ''' </summary>
    Public Function Localiza(ByVal Posicion As Crisis.Geometry.PointType, ByVal claveLocalizacion As Object, _
    ByVal PrimeraLineaMar As Object, ByVal PrimeraLineaLago As Object, ByVal ramo As String, ByRef errores As ArrayList, ByRef advertencias As ArrayList) As Crisis.Geometry.PointType _
    Implements IPaisParticular.Localiza
        Dim punto As Crisis.Geometry.PointType
        errores = New ArrayList
        If Posicion Is Nothing Then
            If claveLocalizacion Is Nothing Then
                errores.Add(My.Resources.Textos.ImposibleLocalizarInmueble)
                Return Nothing
            End If
            If PrimeraLineaMar Is Nothing Then
                errores.Add(My.Resources.Textos.NoSeHanDadoCoordenadasErr)
                Return Nothing
            End If
            ' A missing lake flag converts to False.
            punto = LocalizaPorCatalogo(CInt(claveLocalizacion), CBool(PrimeraLineaMar), CBool(PrimeraLineaLago))
            If punto Is Nothing Then
                errores.Add(String.Format(My.Resources.Textos.NoSeHanDadoCoordenadasErr02, claveLocalizacion.ToString, Nombre))
                Return Nothing
            End If
            Return punto
        End If
        Dim registro As DBFRecord
        Dim regiso As DBFRecord
        ' se han dado coordenadas comprobar si caen en el país
        'es algo más lento localizar con el shape que con la malla sombra, pero si 
        'luego se va a tener que abrir el shape de todas formas...optimizar abriendo el shape 
        'y luego pasándolo a malla sombra 
        registro = mvarShapePaisOHG.SacaAtributo(Posicion)
        regiso = mvarShapePais.SacaAtributoV3(Posicion)
        If Not registro Is Nothing Then
            Return Posicion
        Else
            'no coincide con ninguna shape, intenta por códigos de Localización
            'localiza el estado rural
            If claveLocalizacion Is Nothing Then
                errores.Add(My.Resources.Textos.NoEsPosibleLocalizarInmueble)
                Return Nothing
            End If
            If PrimeraLineaMar Is Nothing Then
                errores.Add(My.Resources.Textos.NoSeHanDadoCoordenadasErr)
                Return Nothing
            End If
            Dim nuevopunto As Crisis.Geometry.PointType = LocalizaPorCatalogo(CInt(claveLocalizacion), CBool(PrimeraLineaMar), CBool(PrimeraLineaLago))
            If nuevopunto Is Nothing Then
                errores.Add(String.Format(My.Resources.Textos.NoSeHanDadoCoordenadasErr02, claveLocalizacion.ToString, Nombre))
                Return Nothing
            End If
            advertencias.Add("Las coordenadas no se encuentran en el país, las nuevas coordenadas se obtuvieron del código de localización")
            Return nuevopunto
        End If
    End Function
    ''' <summary>
    ''' Ts ≤ 0.5 gives 1, Ts ≥ 1 gives 3, and anything in between gives 2. For example, 0.7 gives 2,
    ''' and the 0 returned when no grid covers the point gives 1.
    ''' </summary>
    ReadOnly Property TipoDeSuelo(ByVal Ts As Double) As Byte Implements Ipais.TipoDeSuelo
        Get
            Select Case Ts
                Case Is <= 0.5
                    Return 1
                Case Is >= 1
                    Return 3
                Case Else
                    Return 2
            End Select
        End Get
    End Property
    ReadOnly Property zonaAgrupSismo() As String Implements IPaisParticular.zonaAgrupSismo
        Get
            Return mvar_zonaAgrupSismo
        End Get
    End Property

End Class
