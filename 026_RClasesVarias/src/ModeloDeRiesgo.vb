Option Explicit On 

Imports Crisis.Geometry
Imports WELTEZO.FileTypes
Imports WELTEZO.SiteEffects
Imports WELTEZO.Seguro
Imports WELTEZO.HazardGrid
Imports WELTEZO.Herramientas
Imports WELTEZO.CopiaProfunda
Imports WELTEZO.RandomFunctions


''' <summary>
''' Lectura de la temporalidad contenida en una Shape
''' </summary>
<Serializable()> <CLSCompliant(True)>
Public Class LeerShapeCs

    ''' <summary>
    ''' Periods are kept in shape field order, and the header lookup returns the first match in
    ''' that order.
    ''' </summary>
    Private mvar_PeriodosTiempo As ArrayList = New ArrayList()
    Private mvar_Errores As ArrayList = New ArrayList()
    Private newShape As Shape = New Shape
    ''' <summary>
    ''' Replaced in AbrirShape by the region read from the shape.
    ''' </summary>
    Private Region As claseRegion = New claseRegion

    Public Sub New()
        'asignamos el lenguage de la aplicación
        AsignarCultura()
    End Sub

    ''' <summary>
    ''' asigna la cultura en función de la localización de windows
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AsignarCultura()
        Dim newCult As System.Globalization.CultureInfo

        'obtenemos los dos primeros dígitos, en minúscula. Esos identificarán  a todo el
        'idioma
        Dim idioma As String = System.Globalization.CultureInfo.CurrentCulture.Name
        If idioma.Length >= 2 Then idioma = idioma.Substring(0, 2)
        idioma = idioma.ToLower

        'buscamos la cultura en español, y luego en inglés. si no, en español
        newCult = New System.Globalization.CultureInfo("es")
        ' Only the prefix "en" selects English; every other language gets Spanish. The culture
        ' is set on the shared resource class, so it changes the language of every Textos
        ' message in this assembly, not only for this instance.
        If idioma = "en" Then
            newCult = New System.Globalization.CultureInfo("en")
        End If

        'asignamos la cultura raíz
        My.Resources.Textos.Culture = newCult

    End Sub

    ''' <summary>
    ''' Contiene la lista de periodos de tiempo contenidos en el Shape
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PeriodosTiempo() As ArrayList
        Get
            ' This is the list itself, not a copy. Anything a caller adds to it is searched by
            ' Buscar_HeaderIndex.
            PeriodosTiempo = mvar_PeriodosTiempo
        End Get
    End Property

    ''' <summary>
    ''' Devuelve el encabezado por el que se pregunta
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PeriodosTiempo(ByVal Index As Integer) As Encabezados
        Get
            ' Index is a position in the period list, not the shape field number stored in
            ' Encabezados.Index.
            Return CType(mvar_PeriodosTiempo.Item(Index), R.ClasesVarias.Encabezados)
        End Get
    End Property

    ''' <summary>
    ''' Almacena los errores encontrados al abrir la capa
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Errores() As ArrayList
        Get
            ' AbrirShape hands this list to claseRegion.CreaDeShape.
            Errores = mvar_Errores
        End Get
    End Property
    ''' <summary>
    ''' Abre un shape file y lee las cabeceras
    ''' </summary>
    ''' <param name="ArchivoShape">Ruta del shape a leer</param>
    ''' <returns>True en caso de éxito</returns>
    ''' <remarks></remarks>
    Public Function AbrirShape(ByVal ArchivoShape As String) As Boolean
        Try
            'Almacenamos la ruta del archivo
            newShape.OpenReadH(ArchivoShape)

            'Recorremos las cabeceras para saber qué información hay
            Dim mumCampos As Integer = newShape.NumCampos
            Dim i As Integer
            Dim strCab As String
            ' Fields are numbered from 1 here. That number is stored in Encabezados.Index and
            ' later passed to DBFRecord.Valor, so both must count from the same base.
            For i = 1 To mumCampos
                strCab = newShape.Field(i).Nombre
                ProcesarEncabezado(strCab, i)
            Next i

            'Creamos la región en el HG
            Region = claseRegion.CreaDeShape(newShape, 10000, "Dato", Errores)
            ' The region is built only after all headers have been parsed, and Cs needs both.
            AbrirShape = True

        Catch ex As Exception
            ' Every failure, including a bad path, is rethrown as InvalidCastException with
            ' the localized text and the original message. The original exception is not kept
            ' as InnerException.
            Throw New InvalidCastException(My.Resources.Textos.ErrorArchivoShpCS & vbCrLf & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Trata de convertir un encabezado, p.e.198010001_Ejemplo_de_cabecera, en
    ''' un registro con información del periodo de tiempo
    ''' </summary>
    ''' <param name="Header"></param>
    ''' <remarks></remarks>
    Private Sub ProcesarEncabezado(ByVal Header As String, ByVal i As Integer)
        ' The header is read by position: characters 0-3 are the start year, 4-7 the end year
        ' and 8 the importance letter. For example "19852003A_x" gives FechaInicio 1985,
        ' FechaFin 2003 and Importancia 1. TipoSuelo is not taken from the header and stays 0.
        Dim temp As String
        Dim Env As New Encabezados

        'trata de obtener el año de inicio
        Try
            'extraemos el año de inicio
            temp = Header.Substring(0, 4)
            Env.FechaInicio = CInt(temp)

            'extraemos el año de fin
            temp = Header.Substring(4, 4)
            Env.FechaFin = CInt(temp)

            'extraemos la importancia
            temp = Header.Substring(8, 1)
            ' Any letter other than A or B leaves Importancia at 0. The period is still
            ' stored, but a query for group 1 or 2 never matches it.
            If temp.ToUpper = "A" Then
                Env.Importancia = 1
            ElseIf temp.ToUpper = "B" Then
                Env.Importancia = 2
            End If

            'almacenamos el índice del shape en el que buscar
            Env.Index = i
            'añadimos el OK
            mvar_PeriodosTiempo.Add(Env)

        Catch ex As Exception
            ' A field shorter than nine characters, or one without numeric years, is skipped
            ' here. Only period fields reach mvar_PeriodosTiempo.
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Cerramos la conexión al shape
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CerrarShape()
        newShape.Close()
    End Sub

    ''' <summary>
    ''' Devuelve un coeficiente sísmico en función del año de construcción y el grupo 
    ''' de importancia. En caso de no disponer de información, devuelve 0.
    ''' </summary>
    ''' <param name="AñoConstr">Año de construcción del inmueble</param>
    ''' <param name="Grupo">Grupo de IMportancia (A=1, B=2)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Cs(ByVal Coordenada As PointType, ByVal AñoConstr As Long, ByVal Grupo As Integer) As Single


        'buscamos en el modelo geométrico
        Dim rec As DBFRecord = Region.SacaAtributo(Coordenada)
        ' A coordinate outside every polygon of the region gives Nothing, and the coefficient
        ' is then 0.
        If Not rec Is Nothing Then
            Dim inde As Integer = Buscar_HeaderIndex(AñoConstr, Grupo)
            If inde < 0 Then
                Return 0.0F
            End If
            ' The column is chosen by year and group, and the record by the polygon that holds
            ' the coordinate.
            Return CSng(rec.Valor(inde))
        Else
            Return 0.0F
        End If
    End Function


    ''' <summary>
    '''  Devuelve un coeficiente sísmico en función del año de construcción, grupo de
    '''  importancia y tipo de suelo. En caso de no disponer de información devuelve 0;
    ''' </summary>
    ''' <param name="Coordenada"></param>
    ''' <param name="AñoConstr"></param>
    ''' <param name="UsoInmueble"></param>
    ''' <param name="TipoSuelo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Cs(ByVal Coordenada As PointType,
                       ByVal AñoConstr As Integer,
                       ByVal UsoInmueble As Byte,
                       ByVal TipoSuelo As Integer) As Double

    End Function

    ''' <summary>
    ''' Returns the shape field index of the first period whose year range contains AñoConstr,
    ''' both ends inclusive, and whose importance equals Grupo. A TipoSuelo of -1 skips the soil
    ''' test. Periods are scanned in field order, so when ranges overlap the leftmost field is
    ''' used.
    ''' </summary>
    Private Function Buscar_HeaderIndex(ByVal AñoConstr As Long,
                                        ByVal Grupo As Integer,
                                        Optional ByVal TipoSuelo As Integer = -1) As Integer

        Dim cont As Integer = 0
        Dim i As Integer = -1

        For Each dato As Encabezados In mvar_PeriodosTiempo
            If dato.FechaInicio <= AñoConstr And dato.FechaFin >= AñoConstr Then
                'comprobamos si la Importancia coincide
                If dato.Importancia = Grupo Then
                    'comprobamos el tipo de suelo
                    If TipoSuelo = -1 Then
                        i = dato.Index
                        Exit For
                    ElseIf dato.TipoSuelo = TipoSuelo Then
                        i = dato.Index
                        Exit For
                    End If
                End If
            Else
                i = -1
            End If
            cont += 1
        Next
        Return i
    End Function

End Class


''' <summary>
''' Almacena las fechas y datos internos de un periodo de tiempo
''' </summary>
''' <remarks></remarks>
<Serializable()> <CLSCompliant(True)>
Public Class Encabezados

    ''' <summary>
    ''' One period field of the coefficient shape: an inclusive construction year range, the
    ''' importance group (1 for A, 2 for B, 0 otherwise), the soil type and the 1-based shape
    ''' field that holds the coefficient.
    ''' </summary>
    Private mvar_AñoInicio As Integer
    Private mvar_AñoFin As Integer
    Private mvar_Index As Integer
    Private mvar_TipoSuelo As Integer
    Private mvar_Importancia As Integer

    Public Property FechaInicio() As Integer
        Get
            FechaInicio = mvar_AñoInicio
        End Get
        Set(ByVal Value As Integer)
            mvar_AñoInicio = Value
        End Set
    End Property

    Public Property FechaFin() As Integer
        Get
            FechaFin = mvar_AñoFin
        End Get
        Set(ByVal Value As Integer)
            mvar_AñoFin = Value
        End Set
    End Property

    Public Property Index() As Integer
        Get
            Index = mvar_Index
        End Get
        Set(ByVal Value As Integer)
            mvar_Index = Value
        End Set
    End Property

    Public Property TipoSuelo() As Integer
        Get
            TipoSuelo = mvar_TipoSuelo
        End Get
        Set(ByVal Value As Integer)
            mvar_TipoSuelo = Value
        End Set
    End Property

    Public Property Importancia() As Integer
        Get
            Importancia = mvar_Importancia
        End Get
        Set(ByVal Value As Integer)
            mvar_Importancia = Value
        End Set
    End Property

End Class

''' <summary>
''' esta clase implementa un modelo de riesgo para un inmueble, de manera que contienen
''' la información relevante y su método de cálculo de vulnerabilidad; en particular
''' asignará esta vulnerabilidad en las clases DatosEdificio
''' </summary>
''' <remarks></remarks>
Public Class ModeloBase
    Implements IModGeneral

    ''' <summary>
    ''' Set by each derived constructor; all three properties read through it.
    ''' </summary>
    Protected mvarTempo As CTempo

    ''' <summary>
    ''' Returns the active hazards, the same list as ListaDeAmenazasActivas.
    ''' </summary>
    Public ReadOnly Property ListaDeAmenazas() As ArrayList Implements IModGeneral.ListaDeAmenazas
        Get
            ListaDeAmenazas = mvarTempo.ListaDeAmenazasActivas
        End Get
    End Property

    Public ReadOnly Property ListaDeAmenazasActivas() As ArrayList Implements IModGeneral.ListaDeAmenazasActivas
        Get
            ListaDeAmenazasActivas = mvarTempo.ListaDeAmenazasActivas
        End Get
    End Property

    Public ReadOnly Property Temporalidad() As CTempo Implements IModGeneral.Temporalidad
        Get
            Temporalidad = mvarTempo
        End Get
    End Property

End Class

Public Class Sismo
    Inherits ModeloBase
    Implements IModeloWELTEZO

    ''' <summary>
    ''' Builds the seismic model from one parametric hazard file in System\ModSismo beside the
    ''' application. If the file cannot be opened the constructor throws, so no Sismo instance
    ''' exists without its hazard layer.
    ''' </summary>
    Sub New()
        Dim listaErrores As New ArrayList

        'se asume que la variable siguiente está disponible en los .exe que utilizen la clase modelo
        'ATENCIÓN: Esta variable debe calcularse en función de si se está ejecutando localmente o remotamente.
        Dim ambientePath As String
        ambientePath = My.Application.Info.DirectoryPath + "\System\ModSismo"

        'asignamos el lenguage de la aplicación
        AsignarCultura()

        'preparamos los mapas
        mvarTempo = New CTempo

        Dim ArrAmenaza As ArrayList = New ArrayList

        'creamos la amenaza sísmica y la añadimos

        Dim nombreAm As String = ambientePath + "\weltezo4_Parametrico.AME"
        nombreAm = ambientePath + "\SM3_ConDF_Arroyo_GarciaAnaliticaBHG V2_Parametrico.AME"


        Dim am As IAME = AMEFactory.getAME(nombreAm)

        ' The factory result is cast to IAMEParticular so it can be opened. A type that does
        ' not implement that interface throws InvalidCastException here.
        If (CType(am, IAMEParticular).OpenRead(nombreAm)) Then
            ArrAmenaza.Add(am)
            ' The layer is added only when the file opened, so a failed open leaves no empty
            ' time layer.
            mvarTempo.AgregaTempo(ArrAmenaza)
        Else
            listaErrores.Add(String.Format(My.Resources.Textos.NoExisteArchivoAmenaza, nombreAm))
        End If

        'comprobamos si existen errores, y los lanzamos en caso de que así sea
        If (listaErrores.Count > 0) Then
            Dim mensajeError As String
            ' Nombre is a constant, so it can be read before construction ends. Each failed
            ' file is appended on its own line after this header.
            mensajeError = String.Format(My.Resources.Textos.ErroresCreacionModelo_X_de_Y, Me.Nombre, vbCrLf & "")

            For Each item As Object In listaErrores
                mensajeError = mensajeError & item.ToString & vbCrLf
            Next

            Throw New Exception(mensajeError)

        End If

    End Sub

    ''' <summary>
    ''' Same as the parameterless constructor, but the base folder comes from serverPath.
    ''' Nothing or an empty string falls back to VBUtils.executablePath, and the hazard file is
    ''' then looked for in base\System\ModSismo.
    ''' </summary>
    Sub New(ByVal serverPath As String)

        Dim listaErrores As New ArrayList
        Dim ambientePath As String

        If String.IsNullOrEmpty(serverPath) Then
            ambientePath = WELTEZO.FileTypes.VBUtils.executablePath
        Else
            ambientePath = serverPath
        End If

        ' Path.Combine inserts separators as needed, so serverPath may end with or without a
        ' backslash.
        ambientePath = System.IO.Path.Combine(ambientePath, "System", "ModSismo")

        'asignamos el lenguage de la aplicación
        AsignarCultura()

        'preparamos los mapas
        mvarTempo = New CTempo

        Dim ArrAmenaza As ArrayList = New ArrayList

        'creamos la amenaza sísmica y la añadimos

        Dim nombreAm As String = System.IO.Path.Combine(ambientePath, "SM3_ConDF_Arroyo_GarciaAnaliticaBHG V2_Parametrico.AME")


        Dim am As IAME = AMEFactory.getAME(nombreAm)


        If (CType(am, IAMEParticular).OpenRead(nombreAm)) Then
            ArrAmenaza.Add(am)
            mvarTempo.AgregaTempo(ArrAmenaza)
        Else
            listaErrores.Add(String.Format(My.Resources.Textos.NoExisteArchivoAmenaza, nombreAm))
        End If

        'comprobamos si existen errores, y los lanzamos en caso de que así sea
        If (listaErrores.Count > 0) Then
            Dim mensajeError As String
            mensajeError = String.Format(My.Resources.Textos.ErroresCreacionModelo_X_de_Y, Me.Nombre, vbCrLf & "")

            For Each item As Object In listaErrores
                mensajeError = mensajeError & item.ToString & vbCrLf
            Next

            Throw New Exception(mensajeError)

        End If

    End Sub

    ''' <summary>
    ''' asigna la cultura en función de lo que se haya decidido en las opciones principales de la aplicación
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AsignarCultura()
        ''establecemos la cultura apropiada
        'obtenemos las claves del LCID de la localización de windows
        Dim cult As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture

        'obtenemos los dos primeros dígitos, en minúscula. Esos identificarán  a todo el
        'idioma
        Dim idioma As String = cult.Name
        ' Same rule as in LeerShapeCs: only "en" selects English.
        If idioma.Length >= 2 Then idioma = idioma.Substring(0, 2)
        idioma = idioma.ToLower

        'buscamos la cultura en español, y luego en inglés. si no, en español
        Dim newCult As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("es")
        If idioma = "en" Then
            newCult = New System.Globalization.CultureInfo("en")
        End If

        'asignamos la cultura raíz
        My.Resources.Textos.Culture = newCult

    End Sub

    ''' <summary>
    ''' FabricaDeModelos registers the model under this name.
    ''' </summary>
    Public ReadOnly Property Nombre() As String Implements IModeloWELTEZO.Nombre
        Get
            Return "SISMO"
        End Get
    End Property

    ''' <summary>
    ''' IrrePlanta is the only field the seismic model fills; every other field is left as
    ''' given.
    ''' </summary>
    Public Sub Asegunes(ByRef Ed As DatosEdificio) Implements IModeloWELTEZO.Asegunes

        'Si la variable IrrePlanta es nula entonces la ponemos a 1
        If Ed.IrrePlanta = CampoGeneralAccess.EnteroNulo Then
            Ed.IrrePlanta = 1
        End If

    End Sub


End Class

''' <summary>
''' Modelo de riesgo de inmuebles de base
''' </summary>
''' <remarks>
''' </remarks>
Public Class Hidro
    Inherits ModeloBase
    Implements IModeloWELTEZO

    ''' <summary>
    ''' Builds the wind hazard and, as a second time layer, the nested flood hazard. Both files
    ''' are tried before any error is raised, so the exception lists every file that failed.
    ''' </summary>
    Sub New()
        'se asume que la variable siguiente está disponible en los .exe que utilizen la clase modelo
        'ATENCIÓN: Esta variable debe calcularse en función de si se está ejecutando localmente o remotamente.
        Dim ambientePath As String
        ambientePath = My.Application.Info.DirectoryPath + "\System\ModHidro"

        'almacenará los problemas encontrados durante la creación de este modelo
        Dim listaErrores As New ArrayList

        'asignamos el lenguage de la aplicación
        AsignarCultura()

        'preparamos los mapas
        mvarTempo = New CTempo

        Dim ArrAmenaza As ArrayList = New ArrayList

        'creamos la amenaza de viento y la añadimos
        Dim nombreAm As String = ambientePath + "\ERNVIENTO_ALT.AME"

        'si no existen los ficheros acabamos
        If Not My.Computer.FileSystem.DirectoryExists(ambientePath) Then
            ' Checked before any hazard file is opened. A missing folder throws
            ' FileNotFoundException with its own message instead of the per-file list.
            Throw New System.IO.FileNotFoundException(My.Resources.Textos.ElDirectorioParaModHidroNoExiste)
        End If

        Dim am As IAME = AMEFactory.getAME(nombreAm)

        If (CType(am, IAMEParticular).OpenRead(nombreAm)) Then
            ArrAmenaza.Add(am)
        Else
            listaErrores.Add(String.Format(My.Resources.Textos.NoExisteArchivoAmenaza, nombreAm))
        End If

        ' The layer is added whether or not the open succeeded. A failure is still raised by
        ' the throw below, so no partly built Hidro is returned.
        mvarTempo.AgregaTempo(ArrAmenaza)


        'creamos logica que usara el wizard para ligar la amenaza de viento a la de inundacion
        Dim ArrAmenaza2 As ArrayList = New ArrayList

        nombreAm = ambientePath + "\AME Anidado Inundación RH-Mex.AME"
        am = AMEFactory.getAME(nombreAm)

        If (CType(am, IAMEParticular).OpenRead(nombreAm)) Then
            ArrAmenaza2.Add(am)
        Else
            listaErrores.Add(String.Format(My.Resources.Textos.NoExisteArchivoAmenaza, nombreAm))
        End If

        ' Added after the wind layer, so it is the second layer in mvarTempo.
        mvarTempo.AgregaTempo(ArrAmenaza2)


        'comprobamos si existen errores, y los lanzamos en caso de que así sea
        If (listaErrores.Count > 0) Then
            Dim mensajeError As String
            mensajeError = String.Format(My.Resources.Textos.ErroresCreacionModelo_X_de_Y, Me.Nombre, vbCrLf & "")

            For Each item As Object In listaErrores
                mensajeError = mensajeError & item.ToString & vbCrLf
            Next

            Throw New Exception(mensajeError)

        End If

    End Sub

    ''' <summary>
    ''' asigna la cultura en función de lo que se haya decidido en las opciones principales de la aplicación
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AsignarCultura()
        ''establecemos la cultura apropiada
        'obtenemos las claves del LCID de la localización de windows
        Dim cult As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture

        'obtenemos los dos primeros dígitos, en minúscula. Esos identificarán  a todo el
        'idioma
        Dim idioma As String = cult.Name
        ' Same rule as in LeerShapeCs: only "en" selects English.
        If idioma.Length >= 2 Then idioma = idioma.Substring(0, 2)
        idioma = idioma.ToLower

        'buscamos la cultura en español, y luego en inglés. si no, en español
        Dim newCult As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("es")
        If idioma = "en" Then
            newCult = New System.Globalization.CultureInfo("en")
        End If

        'asignamos la cultura raíz
        My.Resources.Textos.Culture = newCult

    End Sub

    ''' <summary>
    ''' Asigna los valores por omisión que pueden faltar en un edificio Esta función
    ''' debe usarse después de aplicar la vulnerabilidad
    ''' </summary>
    ''' <param name="ed"></param>
    ''' <remarks></remarks>
    Public Sub Asegunes(ByRef Ed As DatosEdificio) Implements IModeloWELTEZO.Asegunes
        'comprobamos que no hay valores nulos en el sitio
        'la altura de asurgidura
        If Ed.SobreElevacion = CampoGeneralAccess.SimpleNulo Then
            ' Each block below fills a field only when it still holds the null sentinel, so
            ' values set by the caller are kept. Only sea-front buildings get an elevation
            ' that depends on use; inland buildings always get 0.1.
            If Ed.PrimeraLineaMar Then
                Select Case Ed.UsoInmueble
                    Case 18
                        Ed.SobreElevacion = 2.0
                    Case 32
                        Ed.SobreElevacion = 1.5
                    Case 25, 30
                        Ed.SobreElevacion = 1.0

                    Case Else 'otros usos
                        Ed.SobreElevacion = 0.1
                End Select

            Else
                'edificios no costeros
                Ed.SobreElevacion = 0.1
            End If

        End If

        'el tamaño del cristal
        If Ed.TamañoCristal = CampoGeneralAccess.EnteroNulo Then
            Select Case Ed.UsoInmueble
                Case 6, 7, 18, 25, 28, 30, 32   'cines, teatros, hoteles explotación y aparcamientos
                    Ed.TamañoCristal = 3

                Case 11, 17, 23, 24             ' estaciones tren, autobuses, Prisiones y comisarias
                    Ed.TamañoCristal = 2

                Case 34  'Provisional ruinas
                    Ed.TamañoCristal = 1

                Case Else 'otros
                    Ed.TamañoCristal = 1

            End Select
        End If

        'el tipo de los domos
        If Ed.TipoDomos = CampoGeneralAccess.EnteroNulo Then
            Select Case Ed.UsoInmueble
                Case 6, 7, 18, 23, 24, 25, 28, 30, 32
                    Ed.TipoDomos = 3

                Case 34 'Provisional ruinas
                    Ed.TipoDomos = 1

                Case Else
                    Ed.TipoDomos = 1

            End Select

        End If

        'el tipo de soporte de las ventanas
        If Ed.SoporteVentanas = CampoGeneralAccess.EnteroNulo Then
            Select Case Ed.UsoInmueble

                ' 29 To 33 is inclusive, so uses 30, 31 and 32 also get 1.
                Case 29 To 33, 11 'Educativo o de cultura,Comercio directo y centro Logistico al ser almacen
                    Ed.SoporteVentanas = 1

                Case 17 'Prisiones y comisarias
                    Ed.SoporteVentanas = 3

                Case 34 'Provisional ruinas
                    Ed.SoporteVentanas = 1

                Case Else
                    Ed.SoporteVentanas = 2

            End Select

        End If

        'El porcentaje de fachadas acristaladas
        If Ed.PorcentajeCristalFachada = CampoGeneralAccess.EnteroNulo Then
            Select Case Ed.UsoInmueble

                Case 15, 18, 23, 24
                    Ed.PorcentajeCristalFachada = 3

                Case 6, 7, 17, 25, 28, 30, 32
                    Ed.PorcentajeCristalFachada = 2

                Case 34 'Provisional ruinas
                    Ed.PorcentajeCristalFachada = 1

                Case Else
                    Ed.PorcentajeCristalFachada = 1

            End Select

        End If

        'el porcentaje de domos
        If Ed.PorcentajeDomos = CampoGeneralAccess.EnteroNulo Then
            ' TipoDomos was filled by the block above, so this test sees a real type and not
            ' the sentinel; placing this block before that one would send null domes to the
            ' Else branch. TipoDomos 1 always gives PorcentajeDomos 1, whatever the use.
            If Ed.TipoDomos = 1 Then
                Ed.PorcentajeDomos = 1 ' sin domo

            Else
                Select Case Ed.UsoInmueble
                    Case 6, 7, 18, 25, 28
                        Ed.PorcentajeDomos = 3

                    Case 34 'Provisional ruinas
                        Ed.PorcentajeDomos = 1

                    Case Else
                        Ed.PorcentajeDomos = 2

                End Select
            End If

        End If

        'el tipo de fachada
        If Ed.Fachada = CampoGeneralAccess.EnteroNulo Then
            Select Case Ed.UsoInmueble

                ' 29 To 31 covers 29, 30 and 31, so use 32 falls to the default of 2.
                Case 11, 29 To 31, 33
                    Ed.Fachada = 1 'primaciones

                Case 6, 7, 18, 23, 24, 25, 28
                    Ed.Fachada = 3 'ligeras

                Case 1, 8 To 10, 16, 19
                    Ed.Fachada = 4 'pocolig

                Case 34 'usos provisionales: ruinas descargamos todas ventanas y fachada
                    Ed.Fachada = 1

                Case Else
                    Ed.Fachada = 2 'ladrillo

            End Select

        End If


        'tipo de muro de contencion
        If Ed.MurosContencion = CampoGeneralAccess.EnteroNulo Then
            ' Inland buildings always get 4. Only sea-front buildings with the listed uses get
            ' 2.
            If Ed.PrimeraLineaMar Then
                Select Case Ed.UsoInmueble

                    Case 11, 17, 18, 23, 24, 31, 32
                        Ed.MurosContencion = 2 'Doble pantalla

                    Case Else
                        Ed.MurosContencion = 4

                End Select
            Else
                Ed.MurosContencion = 4
            End If

        End If

        'altura de infravivienda
        If Ed.IrrePlanta = CampoGeneralAccess.EnteroNulo Then
            ' Uses 18, 30, 31 and 32 get 3 on the sea front and 2 inland. Uses 29 and 34 get
            ' 1, and every other use gets 2.
            Select Case Ed.UsoInmueble
                Case 29  'Solo hay bajo el 18% de los casos en la receta, la tabla de daños se reparte 18%,51%,30% entre las tres cotas
                    Ed.IrrePlanta = 1

                Case 18, 30, 31, 32 'Hoteles, aparcamientos descubiertos, almacenes y aparcamientos subterraneos
                    If Ed.PrimeraLineaMar Then 'El bloque de distribución vertical podrían estar con un 35-40% por debajo en la primera línea. Para el resto se deja en sótano hasta que no tengamos más datos.  Aparcamientos: Poner una distribución vertical ahí y repartir a la inversa.
                        Ed.IrrePlanta = 3
                    Else
                        Ed.IrrePlanta = 2

                    End If

                Case 34 'Provisional ruinas
                    Ed.IrrePlanta = 1

                Case Else
                    Ed.IrrePlanta = 2

            End Select

        End If

    End Sub

    ''' <summary>
    ''' FabricaDeModelos registers only Sismo, so this key is not in its table.
    ''' </summary>
    Public ReadOnly Property Nombre() As String Implements IModeloWELTEZO.Nombre
        Get
            Nombre = "HIDRO"
        End Get
    End Property


End Class

Public Class FabricaDeModelos

    Private Shared mvarModelos As Hashtable = New Hashtable

    ''' <summary>
    ''' Runs once, on first use of the class. If the Sismo constructor throws, the type fails to
    ''' initialize and every later access raises TypeInitializationException.
    ''' </summary>
    Shared Sub New()

        Dim client As Boolean = LecturaTipoModelo.ServerMode

        Dim ruta As String = String.Empty

        ' When ServerMode is true the files are looked up under systemFolder. Otherwise the
        ' empty path makes Sismo use VBUtils.executablePath.
        If client Then
            ruta = LecturaTipoModelo.systemFolder
        End If

        Dim mod1 As New Sismo(ruta)
        ' The key is Nombre, "SISMO". Hashtable compares string keys case-sensitively, so
        ' getModelo needs that exact spelling.
        mvarModelos.Add(mod1.Nombre, mod1)

    End Sub

    ''' <summary>
    ''' An unknown key returns Nothing instead of throwing. Every caller gets the same shared
    ''' instance.
    ''' </summary>
    Public Shared Function getModelo(clave As String) As IModeloWELTEZO

        If mvarModelos.ContainsKey(clave) Then
            Return CType(mvarModelos(clave), IModeloWELTEZO)
        End If

        Return Nothing

    End Function

    Public Shared Function modelosDisponibles() As Hashtable

        ' Returns the shared table itself, so adding or removing entries changes what
        ' getModelo finds for every caller.
        Return mvarModelos

    End Function

End Class
