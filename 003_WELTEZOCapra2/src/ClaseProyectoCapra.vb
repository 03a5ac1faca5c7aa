' Holds a multi-hazard loss-evaluation project: hazard, vulnerability, exposure, base-map and
' site-effect file lists, plus a boolean temporality matrix saying which hazards act together. Lee
' and SaveData read and write a keyword-based text project file, and the Add/Remove methods keep
' the parallel one-based arrays in step. ComputeRisk drives evaluation: for each active exposure
' file it loads records with CargaUnArchivoExpo, evaluates every selected temporality through
' EvaluaUnaTemporalidad and EvaluaRiesgoTemporalidad, and writes a risk shapefile, per-unit text
' tables and XML metadata. CalculaResultadosGeneralesTempo then merges all files into loss curves.
' Progress goes out through shared events, and DetenerEvaluacion makes the loops return early.
Imports WELTEZO.FileTypes.VBUtils
Imports WELTEZO.FileTypes
Imports WELTEZO.FileTypes.Global_MEthods_and_enumerations
Imports WELTEZO.HazardGrid
Imports System.ComponentModel
Imports WELTEZO.SiteEffects
Imports WELTEZO.LossFunctions
Imports Crisis.Geometry
Imports WELTEZO.RandomFunctions
Imports WELTEZO.FileTypes.Enumeraciones
Imports WELTEZO.CopiaProfunda
Imports WELTEZO.MetadatosCAPRA
Imports WELTEZO.Capra2.ClaseProyectoCapra
Imports System.IO


''' <summary>
''' Most lists are one-based arrays whose slot 0 is left unused, so UBound gives the count.
''' ArchExpoEval and the per-exposure accumulator arrays are zero-based instead, so exposure k pairs
''' with index k - 1.
''' </summary>
Public Class ClaseProyectoCapra
    ''' <summary>
    ''' Hazard objects. Index i pairs with Vulnerabilidad(i) and mvarTemporalidades(i), and
    ''' AddAmenaza grows all three together.
    ''' </summary>
    Public Peligro() As IAME
    ''' <summary>
    ''' Vulnerability set per hazard. Each exposure record finds its function by the code stored in
    ''' the matching SE_ field.
    ''' </summary>
    Public Vulnerabilidad() As VulnerabilidadCAPRA
    ''' <summary>
    ''' Site-effect grids. The first grid whose fundamental-period grid contains a point supplies
    ''' that point's seismic amplification, so list order matters.
    ''' </summary>
    Public MicroZona() As MallaEfectosSitioSismo
    ''' <summary>
    ''' Exposure shapefile paths. Path_Resulatos is keyed by these same strings.
    ''' </summary>
    Public Exposicion() As String
    '---- Lista de archivos de exposición que va a evaluarse los archivos no
    'seleccionados son ignorados en el procesamiento, aunque si se está evaluando 
    'contra polígonos reductores, el listado de unidades de riesgo es calculado
    Public ExpoActiva() As Boolean

    Public MapasBaseVect() As String
    Public MapasBaseRast() As String
    Public MapasRiesgo() As String
    ''' <summary>
    ''' Zero-based. ArchExpoEval(k - 1) turns True once the risk-unit list for Exposicion(k) has
    ''' been cached in CarpetaUR, so later runs read the cache instead of reassigning polygons.
    ''' </summary>
    Public ArchExpoEval() As Boolean
    ''' <summary>
    ''' Folder for the per-exposure .txt files that cache one risk-unit name per exposure record.
    ''' </summary>
    Public CarpetaUR As String
    ''' <summary>
    ''' Exposure shapefile being evaluated. ComputeRisk opens it, and the loading and evaluation
    ''' steps read from it while it is open.
    ''' </summary>
    Private mvarExpo As Shape
    ''' <summary>
    ''' Output risk shapefile for the current exposure, created with the temporality field layout of
    ''' GeneraTablaDBFRiesgoTemporalidad.
    ''' </summary>
    Private mvarRiesgo As Shape
    ''' <summary>
    ''' Compact in-memory copy of each exposure record, indexed by record number. Valor(0) is 1 when
    ''' the record is evaluated and 0 otherwise, and the other columns follow
    ''' GeneraTablaDBFCompacto.
    ''' </summary>
    Private mvarExpoRAM() As DBFRecord
    ''' <summary>
    ''' Output attribute rows, one per exposure record. Expected-loss fields are accumulated into
    ''' them scenario by scenario before the shapefile is written.
    ''' </summary>
    Private mvarRiesgoRAM() As DBFRecord
    ''' <summary>
    ''' Weighted sample points per exposure record. Each point's z holds its subdivision weight.
    ''' </summary>
    Private mvarMultiPunto() As ShapeRecord
    ''' <summary>
    ''' File number of the run log opened by ComputeRisk and closed by it or by Close.
    ''' </summary>
    Private IFileLog As Integer
    ''' <summary>
    ''' Combined results built by CalculaResultadosGeneralesTempo and exposed through
    ''' ResultadosRiesgo.
    ''' </summary>
    Private Resultados As ResultadosCapra
    ''' <summary>
    ''' Path of the reduction-polygon shapefile. An empty string means records are evaluated without
    ''' risk units.
    ''' </summary>
    Private mvarNombrePolReductor As String
    Private mvarPolReductor As New Shape
    Private mvarFileName As String
    ''' <summary>
    ''' One boolean list per hazard: element t says whether the hazard takes part in temporality t.
    ''' </summary>
    Private mvarTemporalidades() As Temporalidad
    ''' <summary>
    ''' Zero means every temporality is evaluated; any other value selects just that one.
    ''' </summary>
    Private mvarActiveTempo As Integer = 0
    'Añadidas para calerador de Pérdidas FVH_HV
    Private mvar_DetenerEvaluacion As Boolean
    ''' <summary>
    ''' Maps each exposure path to its three result paths (Path_Res), as read by Lee and written by
    ''' SaveData.
    ''' </summary>
    Private mvar_Path_Resulatos As New Hashtable
    ''' <summary>
    ''' Set when an evaluated exposure record has no vulnerability entry for an active hazard.
    ''' ComputeRisk then stops before creating output for that file.
    ''' </summary>
    Private mvar_ErroresFV As Boolean
    ''' <summary>
    ''' Chooses which per-unit .aur tables are written and whether per-unit totals are kept.
    ''' </summary>
    Private mvar_CalEscenario As CalculandoEsc
    Private mvar_TipoCalculo As Tipo_Calculo
    ''' <summary>
    ''' Attribute of the reduction polygons that names each risk unit.
    ''' </summary>
    Private mvar_NomCampoUR As String = "NOM_MUN"
    ''' <summary>
    ''' Zero-based by exposure. Holds the per-unit physical expectation of the scenario being
    ''' evaluated, and is updated only in physical-scenario mode.
    ''' </summary>
    Private mvar_P_ACUM_F() As Hashtable
    ''' <summary>
    ''' Zero-based by exposure. Holds the per-unit human expectation, updated in physical- and
    ''' human-scenario modes.
    ''' </summary>
    Private mvar_P_ACUM_H() As Hashtable
    ''' <summary>
    ''' Writer for the physical per-unit .aur table; ComputeRisk opens it for each exposure
    ''' according to CalEscenario.
    ''' </summary>
    Private GuardarUR As System.IO.StreamWriter
    Private GuardarUR_Hum As System.IO.StreamWriter
    ''' <summary>
    ''' Risk-unit name per exposure record, with a blank at index 0 so the list index equals the
    ''' record number. A blank entry means the record lies in no unit.
    ''' </summary>
    Private UnidadRiesgo As ArrayList
    ''' <summary>
    ''' Set of risk-unit names (keys only) read from the reduction polygons. It is empty when no
    ''' reduction polygon is used.
    ''' </summary>
    Private NombresEstados As Hashtable
    ''' <summary>
    ''' Sorted unit names set by Escribe_Encabezados_ArchivoUR. Escribe_Perd_ArchivoUR writes its
    ''' columns in this order, so headers must be written before rows.
    ''' </summary>
    Private ListaSort As ArrayList

    ''' <summary>
    ''' The events are Shared, so a handler attached to the class hears every instance. The progress
    ''' argument is a percentage from 0 to 100.
    ''' </summary>
    Public Shared Event TerminoAmenaza(ByVal AvanceEnPorcentaje As Double)
    Public Shared Event TerminoEscenario(ByVal AvanceEnPorcentaje As Double)
    Public Shared Event TerminoEscribirRegistroRiesgo(ByVal AvanceEnPorcentaje As Double)
    Public Shared Event TerminoLeerRegistro(ByVal AvanceEnPorcentaje As Double)
    Public Shared Event TerminoProcesarExposicion(ByVal AvanceEnPorcentaje As Double)

    ''' <summary>
    ''' Shared text events for status displays.
    ''' </summary>
    Public Shared Event Mensaje(ByVal Texto As String)
    Public Shared Event MensajeBarraTexto(ByVal Texto As String)
    ''' <summary>
    ''' Estimated seconds remaining, computed from elapsed time per processed item.
    ''' </summary>
    Public Shared Event MensajeTiempoRestante(ByVal Tiempo As Double)


    ''' <summary>
    ''' Sizes each array to n, so slots 1 to n exist and slot 0 is unused. Entries stay Nothing
    ''' until assigned, yet the Num properties report n at once. ExpoActiva and ArchExpoEval are not
    ''' sized here.
    ''' </summary>
    Public Sub New(ByVal numAmenazas As Integer, ByVal numArchExp As Integer, ByVal numMapaBaseVectorial As Integer, ByVal numMapasBaseRaster As Integer, ByVal numMapasRiesgo As Integer, ByVal numMicrozonas As Integer)
        '%%% Instanciar los vectores haciendo caso omiso del cero que se
        'no se usa
        ReDim Peligro(numAmenazas)
        ReDim Vulnerabilidad(numAmenazas)
        ReDim Exposicion(numArchExp)
        ReDim MapasBaseVect(numMapaBaseVectorial)
        ReDim MapasBaseRast(numMapasBaseRaster)
        ReDim MapasRiesgo(numMapasRiesgo)
        ReDim MicroZona(numMicrozonas)
    End Sub

    ''' <summary>
    ''' Leaves every list with only the unused slot 0, so each Num property reports 0.
    ''' </summary>
    Public Sub New()
        'Hay que definir un constructor sin argumentos.
        ReDim Peligro(0)
        ReDim Vulnerabilidad(0)
        ReDim Exposicion(0)
        ReDim MapasBaseVect(0)
        ReDim MapasBaseRast(0)
        ReDim MapasRiesgo(0)
        ReDim MicroZona(0)
    End Sub

    ''' <summary>
    ''' Closes open files first, then each hazard through IAMEParticular and each vulnerability. It
    ''' then resets every list, the results, the result paths and the calculation type to an empty
    ''' project. ArchExpoEval becomes a zero-length array because it is zero-based.
    ''' </summary>
    Public Sub Clear()
        Me.Close()
        For i = 1 To NumAmenazas
            CType(Peligro(i), IAMEParticular).Close()
        Next
        ReDim Peligro(0)
        For i = 1 To NumVulnera
            Call Vulnerabilidad(i).Clear()
        Next
        ReDim Vulnerabilidad(0)
        ReDim Exposicion(0)
        ReDim ExpoActiva(0)
        ReDim ArchExpoEval(-1)
        ReDim MapasBaseVect(0)
        ReDim MapasBaseRast(0)
        ReDim MapasRiesgo(0)
        ' Results reset to an object sized for zero temporalities and zero rates.
        Resultados = New ResultadosCapra(0, 0)
        mvarNombrePolReductor = ""
        ReDim mvarTemporalidades(-1)
        Me.Path_Resulatos = New Hashtable
        Me.TipoCalculo = Tipo_Calculo.Ninguno
    End Sub


    ''' <summary>
    ''' Releases file handles and in-memory record buffers; ReDim x(-1) leaves zero-length arrays
    ''' rather than Nothing. Site-effect grids are closed and the list reset. The reduction-polygon
    ''' shapefile is closed only when a name is set and it reports records.
    ''' </summary>
    Public Sub Close()
        If Not mvarExpo Is Nothing Then mvarExpo.Close()
        If Not mvarRiesgo Is Nothing Then mvarRiesgo.Close()
        If Not mvarExpoRAM Is Nothing Then ReDim mvarExpoRAM(-1)
        If Not mvarRiesgoRAM Is Nothing Then ReDim mvarRiesgoRAM(-1)
        If Not mvarMultiPunto Is Nothing Then ReDim mvarMultiPunto(-1)
        If Not MicroZona Is Nothing Then
            For i = 1 To NumMicroZonasSismicas
                MicroZona(i).Close()
            Next
        End If
        ReDim MicroZona(0)
        FileClose(IFileLog)
        If mvarNombrePolReductor <> "" And mvarPolReductor.NumRecords > 0 Then
            mvarPolReductor.Close()

        End If

    End Sub

    ''' <summary>
    ''' Removes temporality columns that no hazard uses, keeping the order of the rest. Example:
    ''' hazard 1 = [True, False, False] and hazard 2 = [False, False, True]; column 2 is False for
    ''' both, so the lists become [True, False] and [False, True]. If every column is empty, each
    ''' hazard gets a single True column, so there is still one temporality to evaluate.
    ''' </summary>
    Public Sub CompactaTemporalidad()
        ' Nothing to compact with no hazards or with at most one temporality.
        If NumAmenazas <= 0 Or NumTemporalidades <= 1 Then Exit Sub
        Dim vTempo(,) As Boolean
        ReDim vTempo(NumAmenazas, NumTemporalidades)
        Dim incluidaCadaT() As Boolean

        Dim nuevoNumTemp, indexTempNueva As Integer
        ' The matrix is snapshotted first because the lists are cleared before being rebuilt.
        ' Temporalidad returns False past a hazard's list end, so shorter lists are padded with
        ' False here.
        For IAme As Integer = 1 To NumAmenazas
            For T As Integer = 1 To NumTemporalidades
                vTempo(IAme, T) = Me.Temporalidad(IAme, T)
            Next
        Next
        ReDim incluidaCadaT(NumTemporalidades)
        'Mostrar cuáles de las temporalidades está incluida al menos para una amenaza
        For T As Integer = 1 To NumTemporalidades
            incluidaCadaT(T) = False
            For IAme As Integer = 1 To NumAmenazas
                If vTempo(IAme, T) Then
                    incluidaCadaT(T) = True
                    Exit For
                End If
            Next
        Next

        nuevoNumTemp = NumTemporalidades
        ' Each list is emptied and refilled with Add, so afterwards every hazard has the same
        ' number of columns.
        For Amenaza As Integer = 1 To NumAmenazas
            Me.mvarTemporalidades(Amenaza).Clear()
        Next
        indexTempNueva = 0
        For T = 1 To nuevoNumTemp
            If incluidaCadaT(T) Then
                indexTempNueva += 1
                For Amenaza As Integer = 1 To NumAmenazas
                    Me.mvarTemporalidades(Amenaza).Add(vTempo(Amenaza, T))
                Next
            End If

        Next
        If indexTempNueva = 0 Then
            For Amenaza As Integer = 1 To NumAmenazas
                Me.mvarTemporalidades(Amenaza).Add(True)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stores a fresh Temporalidad of the same size and copies elements 1 to Count into it. Throws
    ''' when numAmenaza is outside 1 to NumAmenazas.
    ''' </summary>
    Public Sub SetTemporalidad(ByVal numAmenaza As Integer, ByVal tempo As Temporalidad)
        If Not (numAmenaza > 0 And numAmenaza <= NumAmenazas) Then
            Throw New System.IndexOutOfRangeException("Se ha tratado de recuperar la temporalidad asociada a una amenaza que no existe")
        End If

        Dim count As Integer = tempo.Count

        mvarTemporalidades(numAmenaza) = New Temporalidad(count)

        For t As Integer = 1 To count
            mvarTemporalidades(numAmenaza).SetValue(t, tempo(t))
        Next
    End Sub

    ''' <summary>
    ''' Appends a hazard with its vulnerability and temporality list at index NumAmenazas + 1 in all
    ''' three parallel arrays. A seismic hazard must have the same class name as AMEParametrico,
    ''' because evaluation casts seismic hazards to AMEParametrico to read their periods.
    ''' </summary>
    Public Sub AddAmenaza(ByVal Ame As IAME, ByVal Vul As VulnerabilidadCAPRA, ByVal tempo As Temporalidad)
        Dim Utilizado As Integer
        'Validar que la amenaza sea del tipo parametrico, para el caso sísmico
        If Ame.HazardType = TipoAmenaza.Sismo Then
            Dim amp As New AMEParametrico
            If Not Ame.MyClassName = amp.MyClassName Then
                Throw New System.InvalidCastException("Para sismo, no se deben usar AMES que no sean paramétricos")
            End If
        End If

        Utilizado = Me.NumAmenazas
        ReDim Preserve Peligro(Utilizado + 1)
        Peligro(Utilizado + 1) = Ame

        ReDim Preserve Vulnerabilidad(Utilizado + 1)
        Vulnerabilidad(Utilizado + 1) = Vul

        ReDim Preserve mvarTemporalidades(Utilizado + 1)
        ' The new Temporalidad is replaced on the next line, so the slot ends up holding the tempo
        ' object passed in.
        mvarTemporalidades(Utilizado + 1) = New Temporalidad
        mvarTemporalidades(Utilizado + 1) = tempo


    End Sub
    ''' <summary>
    ''' Resets the three parallel arrays together so their indices stay aligned. Unlike Clear, this
    ''' method does not close the hazard or vulnerability objects.
    ''' </summary>
    Public Sub RemoveAllHazards()
        ReDim Peligro(0)
        ReDim Vulnerabilidad(0)
        ReDim mvarTemporalidades(0)
    End Sub

    ''' <summary>
    ''' Appends an exposure file and marks it active. It also grows the zero-based ArchExpoEval so
    ''' index NumArch, the new file's position minus one, exists and starts False.
    ''' </summary>
    Public Sub AddExpo(ByVal newExpoFile As String)
        Dim NumArch As Integer
        NumArch = Me.NumArchivosExpo
        ReDim Preserve Exposicion(NumArch + 1)
        ReDim Preserve ExpoActiva(NumArch + 1)
        ReDim Preserve ArchExpoEval(NumArch)
        Exposicion(NumArch + 1) = newExpoFile
        ExpoActiva(NumArch + 1) = True

    End Sub
    ''' <summary>
    ''' Empties the exposure lists; ArchExpoEval becomes zero-length.
    ''' </summary>
    Public Sub RemoveAllExpos()
        ReDim Exposicion(0)
        ReDim ExpoActiva(0)
        ReDim ArchExpoEval(-1)
    End Sub

    ''' <summary>
    ''' Appends a risk-map path. ComputeRisk relies on the new entry's index being NumArchivosRiesgo
    ''' when it writes metadata.
    ''' </summary>
    Public Sub AddMapaRiesgo(ByVal newRiskMapFile As String)
        Dim NumArch As Integer
        NumArch = Me.NumArchivosRiesgo
        ReDim Preserve MapasRiesgo(NumArch + 1)
        MapasRiesgo(NumArch + 1) = newRiskMapFile
    End Sub

    ''' <summary>
    ''' Appends a base vector map path at the next one-based slot.
    ''' </summary>
    Public Sub AddMapaVectorial(ByVal newMapFile As String)
        Dim NumArch As Integer
        NumArch = Me.NumMapasVectoriales
        ReDim Preserve MapasBaseVect(NumArch + 1)
        MapasBaseVect(NumArch + 1) = newMapFile
    End Sub

    Public Sub RemoveAllMapasVectoriales()
        ReDim MapasBaseVect(0)
    End Sub

    ''' <summary>
    ''' Appends a raster path. Lee calls this only after the file has been read successfully.
    ''' </summary>
    Public Sub AddRaster(ByVal newRasterFile As String)
        Dim NumArch As Integer
        NumArch = Me.NumMapasRaster
        ReDim Preserve MapasBaseRast(NumArch + 1)
        MapasBaseRast(NumArch + 1) = newRasterFile
    End Sub

    Public Sub RemoveAllMapasRaster()
        ReDim MapasBaseRast(0)
    End Sub

    ''' <summary>
    ''' Replaces the vulnerability of an existing hazard. Throws when the index is outside 1 to
    ''' NumAmenazas.
    ''' </summary>
    Private Sub SetVulnerabilidad(ByVal numAmenaza As Integer, ByVal Vul As VulnerabilidadCAPRA)
        If Not (numAmenaza > 0 And numAmenaza <= NumAmenazas) Then
            Throw New System.IndexOutOfRangeException("Se ha hecho referencia a una amenaza que no existe")
        End If

        Me.Vulnerabilidad(numAmenaza) = Vul
    End Sub


    ''' <summary>
    ''' Appends an already opened site-effect grid. Earlier entries take priority in the
    ''' amplification lookups.
    ''' </summary>
    Public Sub AddMicroZonaSismo(ByVal newZona As MallaEfectosSitioSismo)
        Dim NumEntr As Integer
        NumEntr = Me.NumMicroZonasSismicas
        ReDim Preserve MicroZona(NumEntr + 1)
        MicroZona(NumEntr + 1) = newZona
    End Sub

    ''' <summary>
    ''' Closes each grid before discarding the list.
    ''' </summary>
    Public Sub RemoveAllMicrozones()
        Dim NumEntr As Integer
        NumEntr = Me.NumMicroZonasSismicas
        For i = 1 To NumEntr
            MicroZona(i).Close()
        Next
        ReDim MicroZona(0)
    End Sub

    ''' <summary>
    ''' Sets the path without opening the file, whereas Lee checks that the file opens and contains
    ''' polygons.
    ''' </summary>
    Public Sub SetNombrePoligonoReductor(ByVal fileName As String)
        mvarNombrePolReductor = fileName
    End Sub

    ''' <summary>
    ''' Default indexed property. Returns the base file of site-effect grid index, or an empty
    ''' string outside 1 to NumMicroZonasSismicas.
    ''' </summary>
    Default Public ReadOnly Property ArchivoEfectosDeSitio(ByVal index As Integer) As String
        Get
            If index > 0 And index <= NumMicroZonasSismicas Then
                Return MicroZona(index).ArchivoBase
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns one less than the number of values declared in TipoAmenaza.
    ''' </summary>
    Public Shared Function GetNumeroAmenazasEnCatalogo() As Integer
        Dim enumType As Type = GetType(TipoAmenaza)
        Return [Enum].GetValues(enumType).Length - 1
    End Function

    ''' <summary>
    ''' Writes an XML metadata file next to risk map numExpoFile, named as its path plus .xml, and
    ''' returns a list of error strings. An index outside 1 to NumArchivosRiesgo, or a shapefile
    ''' that cannot be opened, gives one error and no file. Each active hazard used in any
    ''' temporality adds its own metadata fields, prefixed with Amenaza i. The tree is built with
    ''' addKE(name, value, parent, container), and each returned node number serves as the parent of
    ''' later children.
    ''' </summary>
    Private Function WriteRiskMetadata(ByVal numExpoFile As Integer, ByVal tipoAnalisis As String) As ArrayList
        Dim errores As New ArrayList
        Dim p As Integer
        If numExpoFile < 1 Or numExpoFile > NumArchivosRiesgo Then
            errores.Add("Invalid exposure file number: " & numExpoFile)
        End If

        If errores.Count > 0 Then Return errores


        Dim RiskShape As New Shape
        If Not RiskShape.OpenRead(MapasRiesgo(numExpoFile)) Then
            errores.Add("Risk file " & MapasRiesgo(numExpoFile) & " could not be opened")
            Return errores
        End If

        ' Example with two hazards and two temporalities: the line reads "Temporalidad 1:  1 0"
        ' when only hazard 1 takes part in temporality 1.
        Dim abstract As String = "Descripción de temporalidades:" & vbCrLf
        Dim ameCounted As New Hashtable
        For T = 1 To NumTemporalidades
            Dim Line As String = "Temporalidad " & T & ": "
            For iAme = 1 To NumAmenazas
                Line = Line & IIf(mvarTemporalidades(iAme).Elemento(T), " 1", " 0").ToString
                If mvarTemporalidades(iAme).Elemento(T) And Peligro(iAme).Active Then
                    ' Keyed by hazard file, so a hazard in several temporalities is described only
                    ' once; the value is its index. Hashtable enumeration is unordered, so the
                    ' Amenaza blocks below can come in any order.
                    If Not ameCounted.ContainsKey(Peligro(iAme).FileName) Then
                        ameCounted.Add(Peligro(iAme).FileName, iAme)
                    End If

                End If
            Next
            abstract = abstract & Line & vbCrLf
        Next

        Dim xmlGuardar As New xmlRW
        'Poner valores por default
        Dim mDataCAPRA As New MetadatosCAPRA.MetaDatosCAPRA
        mDataCAPRA.Clear()
        mDataCAPRA.Abstract = abstract

        ' keywords and ameDate collect hazard types and hazard dates in the same "Amenaza i:"
        ' prefixed form as the other fields.
        Dim keywords As String = ""
        Dim ameDate As String = ""
        Dim x As System.Collections.IDictionaryEnumerator = ameCounted.GetEnumerator
        While x.MoveNext
            Dim kv As DictionaryEntry = CType(x.Current, DictionaryEntry)
            Dim iame As Integer = CInt(kv.Value)
            Dim ameFile As String = kv.Key.ToString

            'A continuación se copian los metadatos porque esos son los que están en los archivos
            'de la interfase de usuario, aunque se debería verificar es la información del objeto
            'CAPRA
            Dim ameMetadata As MetadatosCAPRA.MetaDatosCAPRA = Peligro(iame).Metadata

            mDataCAPRA.Abstract = mDataCAPRA.Abstract & "Amenaza " & iame & ": " & ameMetadata.Abstract & vbCrLf
            mDataCAPRA.AccessConstrains = mDataCAPRA.AccessConstrains & "Amenaza " & iame & ": " & ameMetadata.AccessConstrains & vbCrLf
            mDataCAPRA.Address = mDataCAPRA.Address & "Amenaza " & iame & ": " & ameMetadata.Address & vbCrLf
            mDataCAPRA.AdministrativeArea = mDataCAPRA.AdministrativeArea & "Amenaza " & iame & ": " & ameMetadata.AdministrativeArea & vbCrLf
            mDataCAPRA.CharacterSet = mDataCAPRA.CharacterSet & "Amenaza " & iame & ": " & ameMetadata.CharacterSet & vbCrLf
            mDataCAPRA.City = mDataCAPRA.City & "Amenaza " & iame & ": " & ameMetadata.City & vbCrLf
            mDataCAPRA.Country = mDataCAPRA.Country & "Amenaza " & iame & ": " & ameMetadata.Country & vbCrLf
            ameDate = ameDate & "Amenaza " & iame & ": " & ameMetadata.DateToString & vbCrLf
            mDataCAPRA.Email = mDataCAPRA.Email & "Amenaza " & iame & ": " & ameMetadata.Email & vbCrLf
            mDataCAPRA.Fax = mDataCAPRA.Fax & "Amenaza " & iame & ": " & ameMetadata.Fax & vbCrLf
            mDataCAPRA.IndividualName = mDataCAPRA.IndividualName & "Amenaza " & iame & ": " & ameMetadata.IndividualName & vbCrLf
            mDataCAPRA.KeyWord = mDataCAPRA.KeyWord & "Amenaza " & iame & ": " & ameMetadata.KeyWord & vbCrLf
            mDataCAPRA.Language = mDataCAPRA.Language & "Amenaza " & iame & ": " & ameMetadata.Language & vbCrLf
            mDataCAPRA.Organization = mDataCAPRA.Organization & "Amenaza " & iame & ": " & ameMetadata.Organization & vbCrLf
            mDataCAPRA.Phone = mDataCAPRA.Phone & "Amenaza " & iame & ": " & ameMetadata.Phone & vbCrLf
            mDataCAPRA.PositionName = mDataCAPRA.PositionName & "Amenaza " & iame & ": " & ameMetadata.PositionName & vbCrLf
            mDataCAPRA.Title = mDataCAPRA.Title & "Amenaza " & iame & ": " & ameMetadata.Title & vbCrLf
            mDataCAPRA.Url = mDataCAPRA.Url & "Amenaza " & iame & ": " & ameMetadata.Url & vbCrLf
            mDataCAPRA.UseConstrains = mDataCAPRA.UseConstrains & "Amenaza " & iame & ": " & ameMetadata.UseConstrains & vbCrLf
            mDataCAPRA.Version = mDataCAPRA.Version & "Amenaza " & iame & ": " & ameMetadata.Version & vbCrLf
            mDataCAPRA.ZipCode = mDataCAPRA.ZipCode & "Amenaza " & iame & ": " & ameMetadata.ZipCode & vbCrLf

            keywords = keywords & "Amenaza " & iame & ": " & Peligro(iame).HazardType.ToString & vbCrLf
        End While

        Dim name, path, CAPRAver, lang As String
        name = System.IO.Path.GetFileName(Me.FileName)
        path = System.IO.Path.GetDirectoryName(Me.FileName)
        CAPRAver = My.Application.Info.Version.ToString
        lang = My.Application.UICulture.DisplayName
        ' p starts at zero and is replaced by the root metadata node number, under which every
        ' top-level section is added.
        p = xmlGuardar.addKE("metadata", "", p, True)
        Dim weltezoNodo As Integer = xmlGuardar.addKE("weltezo", "", p, True)
        Dim capraData As Integer = xmlGuardar.addKE("capragis", "", weltezoNodo, True)
        Dim projData As Integer = xmlGuardar.addKE("proj", "", capraData, True)
        xmlGuardar.addKE("name", name, projData, False)
        xmlGuardar.addKE("path", path, projData, False)
        xmlGuardar.addKE("type", tipoAnalisis, projData, False)
        xmlGuardar.addKE("CreaDate", Date.Now.ToShortDateString, projData, False)
        xmlGuardar.addKE("CreaTime", Date.Now.ToShortTimeString, projData, False)
        xmlGuardar.addKE("version", CAPRAver, capraData, False)
        xmlGuardar.addKE("lang", lang, capraData, False)
        Dim idinfo As Integer = xmlGuardar.addKE("idinfo", "", p, True)
        Dim descript As Integer = xmlGuardar.addKE("descript", "", idinfo, True)
        xmlGuardar.addKE("langdata", lang, descript, False)
        xmlGuardar.addKE("abstract", mDataCAPRA.Abstract, descript, False)
        xmlGuardar.addKE("purpose", "Presenta los resultados del análisis de riesgos calculados con CAPRA GIS", descript, False)
        Dim citation As Integer = xmlGuardar.addKE("citation", "", idinfo, True)
        Dim citeinfo As Integer = xmlGuardar.addKE("citeinfo", "", citation, True)
        xmlGuardar.addKE("origin", mDataCAPRA.PositionName, citeinfo, False)
        xmlGuardar.addKE("pubdate", ameDate, citeinfo, False)
        xmlGuardar.addKE("title", mDataCAPRA.Title, citeinfo, False)
        xmlGuardar.addKE("geoform", "vector digital data", citeinfo, False)
        xmlGuardar.addKE("onlink", path, citeinfo, False)

        Dim timeperd As Integer = xmlGuardar.addKE("timeperd", "", idinfo, True)
        xmlGuardar.addKE("current", ameDate, timeperd, False)
        Dim timeinfo As Integer = xmlGuardar.addKE("timeinfo", "", timeperd, True)
        Dim sngdate As Integer = xmlGuardar.addKE("sngdate", "", timeinfo, True)
        xmlGuardar.addKE("caldate", Date.Now.ToShortDateString, sngdate, False)
        xmlGuardar.addKE("time", Date.Now.ToShortTimeString, sngdate, False)
        Dim status As Integer = xmlGuardar.addKE("status", "", idinfo, True)
        xmlGuardar.addKE("progress", "Complete", status, False)
        xmlGuardar.addKE("update", "As needed", status, False)

        Dim spdom As Integer = xmlGuardar.addKE("spdom", "", idinfo, True)
        Dim bounding As Integer = xmlGuardar.addKE("bounding", "", spdom, True)
        ' Bounding coordinates come from the risk shapefile extent: west and east from X, north
        ' and south from Y.
        xmlGuardar.addKE("westbc", RiskShape.Bounds.Xmin.ToString, bounding, False)
        xmlGuardar.addKE("eastbc", RiskShape.Bounds.Xmax.ToString, bounding, False)
        xmlGuardar.addKE("northbc", RiskShape.Bounds.Ymax.ToString, bounding, False)
        xmlGuardar.addKE("southbc", RiskShape.Bounds.Ymin.ToString, bounding, False)
        Dim keywordsData As Integer = xmlGuardar.addKE("keywords", "", idinfo, True)
        Dim theme As Integer = xmlGuardar.addKE("theme", "", keywordsData, True)
        xmlGuardar.addKE("themekt", "GIS", theme, False)
        xmlGuardar.addKE("themekey", "Evaluación de riesgo", theme, False)
        xmlGuardar.addKE("themekey", "CAPRAGIS", theme, False)
        xmlGuardar.addKE("themekey", keywords, theme, False)

        xmlGuardar.addKE("accconst", "None", idinfo, False)
        xmlGuardar.addKE("useconst", mDataCAPRA.UseConstrains, idinfo, False)
        xmlGuardar.addKE("natvform", "Shapefile", idinfo, False)


        Dim ptcontac As Integer = xmlGuardar.addKE("ptcontac", "", idinfo, True)
        Dim cntinfo_ As Integer = xmlGuardar.addKE("cntinfo", "", ptcontac, True)
        Dim cntinfo_cntorgp As Integer = xmlGuardar.addKE("cntorgp", "", cntinfo_, True)
        xmlGuardar.addKE("cntorg", mDataCAPRA.Organization, cntinfo_cntorgp, False)
        xmlGuardar.addKE("cntper", mDataCAPRA.IndividualName, cntinfo_cntorgp, False)

        xmlGuardar.addKE("cntpos", mDataCAPRA.PositionName, cntinfo_, False)
        xmlGuardar.addKE("cntvoice", mDataCAPRA.Phone, cntinfo_, False)
        xmlGuardar.addKE("cntfax", mDataCAPRA.Fax, cntinfo_, False)
        xmlGuardar.addKE("cntemail", mDataCAPRA.Email, cntinfo_, False)

        Dim dataqual As Integer = xmlGuardar.addKE("dataqual", "", p, True)

        Dim spdoinfo As Integer = xmlGuardar.addKE("spdoinfo", "", p, True)
        ' Polygon and polyline maps are described as Vector; any other shape type is described as
        ' Point.
        If RiskShape.ShapeType = TiposShape.Polygon Or RiskShape.ShapeType = TiposShape.PolyLine Then

            xmlGuardar.addKE("direct", "Vector", spdoinfo, False)

        Else

            xmlGuardar.addKE("direct", "Point", spdoinfo, False)

        End If

        Dim ptvctinf As Integer = xmlGuardar.addKE("ptvctinf", "", spdoinfo, True)
        Dim sdtsterm As Integer = xmlGuardar.addKE("sdtsterm", "", ptvctinf, True)
        xmlGuardar.addKE("sdtstype", "String", sdtsterm, False)
        xmlGuardar.addKE("ptvctcnt", RiskShape.NumRecords.ToString, sdtsterm, False)

        Dim spref As Integer = xmlGuardar.addKE("spref", "", p, True)

        Dim eainfo As Integer = xmlGuardar.addKE("eainfo", "", p, True)
        Dim detailed As Integer = xmlGuardar.addKE("detailed", "", eainfo, True)
        Dim enttyp As Integer = xmlGuardar.addKE("enttyp", "", detailed, True)
        xmlGuardar.addKE("enttypl", RiskShape.FileName, enttyp, False)

        'Aquí hay que agregar un nodo por cada campo
        Dim attr, attrdomv As Integer
        Dim dbf As DBFFieldDescriptor
        Dim NombCampos As String
        Dim day As String
        ' One attribute node per risk field. The field name's prefix chooses the description, and
        ' its last character is read as the temporality, so PF_T3 gives "Pérdida
        ' Física-Temporalidad 3".
        For i = 1 To RiskShape.NumCampos
            dbf = RiskShape.Field(i)
            NombCampos = dbf.Nombre
            day = NombCampos.Substring(NombCampos.Length - 1)
            attr = xmlGuardar.addKE("attr", "", detailed, True)

            xmlGuardar.addKE("attrlabl", NombCampos, attr, False)


            Dim vattrdef, vattrdefs, vudom As String
            vattrdef = ""
            vattrdefs = "WELTEZO"
            vudom = ""
            ' Only names longer than three characters are matched, on their first three
            ' characters. PMAXF and CLAVE_DEPE match no case and keep empty definitions.
            If NombCampos.Length > 3 Then
                Select Case NombCampos.Substring(0, 3)
                    Case "OID"
                        vattrdef = "Consecutivo automático"
                        vudom = "Valores enteros secuenciales"
                    Case "PF_"
                        vattrdef = "Pérdida Física-Temporalidad " & day
                        vudom = "Valores de pérdida física en unidades monetarias para la temporalidad " & day
                    Case "PH_"
                        vattrdef = "Pérdida Humana-Temporalidad " & day
                        vudom = "Valores de pérdida humana, en número de víctimas, para la temporalidad " & day
                    Case "PRF"
                        vattrdef = "Pérdida Relativa Física-Temporalidad " & day
                        vudom = "Valores de pérdida relativa física en unidades monetarias para la temporalidad " & day
                    Case "PRU", "PRH"
                        vattrdef = "Pérdida Relativa Humana-Temporalidad " & day
                        vudom = "Valores de pérdida relativa humana, en número de víctimas, para la temporalidad " & day

                End Select

            End If


            xmlGuardar.addKE("attrdef", vattrdef, attr, False)
            xmlGuardar.addKE("attrdefs", vattrdefs, attr, False)
            attrdomv = xmlGuardar.addKE("attrdomv", "", attr, True)
            xmlGuardar.addKE("udom", vudom, attrdomv, False)

        Next


        Dim distinfo As Integer = xmlGuardar.addKE("distinfo", "", p, True)
        Dim distrib As Integer = xmlGuardar.addKE("distrib", "", distinfo, True)
        Dim cntinfo As Integer = xmlGuardar.addKE("cntinfo", "", distrib, True)
        Dim cntorgp As Integer = xmlGuardar.addKE("cntorgp", "", cntinfo, True)
        xmlGuardar.addKE("cntorg", mDataCAPRA.Organization, cntorgp, False)
        xmlGuardar.addKE("cntper", mDataCAPRA.IndividualName, cntorgp, False)

        xmlGuardar.addKE("cntpos", mDataCAPRA.PositionName, cntinfo, False)
        xmlGuardar.addKE("cntvoice", mDataCAPRA.Phone, cntinfo, False)
        xmlGuardar.addKE("cntfax", mDataCAPRA.Fax, cntinfo, False)
        xmlGuardar.addKE("cntemail", mDataCAPRA.Email, cntinfo, False)
        xmlGuardar.addKE("resdesc", "Analisis de Riesgos", distinfo, False)
        xmlGuardar.addKE("websource", "http://www.riskwiki.example/wiki/es_wiki", distinfo, False)

        Dim metainfo As Integer = xmlGuardar.addKE("metainfo", "", p, True)
        xmlGuardar.addKE("metd", Date.Now.ToShortDateString, metainfo, False)
        Dim metc As Integer = xmlGuardar.addKE("metc", "", metainfo, True)
        cntinfo = xmlGuardar.addKE("cntinfo", "", metc, True)
        cntorgp = xmlGuardar.addKE("cntorgp", "", cntinfo, True)
        xmlGuardar.addKE("cntorg", mDataCAPRA.Organization, cntorgp, False)
        xmlGuardar.addKE("cntper", mDataCAPRA.IndividualName, cntorgp, False)

        xmlGuardar.addKE("cntpos", mDataCAPRA.PositionName, cntinfo, False)
        xmlGuardar.addKE("cntvoice", mDataCAPRA.Phone, cntinfo, False)
        xmlGuardar.addKE("cntfax", mDataCAPRA.Fax, cntinfo, False)
        xmlGuardar.addKE("cntemail", mDataCAPRA.Email, cntinfo, False)
        xmlGuardar.addKE("metstdn", "FGDC Content Standards for Digital Geospatial Metadata", metainfo, False)
        xmlGuardar.addKE("metstdv", "FGDC-STD-001-1998", metainfo, False)
        xmlGuardar.addKE("mettc", Date.Now.ToString, metainfo, False)

        ' The shapefile is closed before the XML is written, since only its file name is needed
        ' afterwards.
        Dim arch As String = RiskShape.FileName & ".xml"
        RiskShape.Close()

        xmlGuardar.writeXML(arch)

        Return errores

    End Function


    ''' <summary>
    ''' Returns errors for temporality numTemp; an empty list means it can be evaluated. Its hazards
    ''' are those marked for numTemp and Active. With two or more, each is compared with the first:
    ''' a different scenario count gives one error, and otherwise the first mismatching frequency
    ''' gives one. Example: frequencies [0.01, 0.002] against [0.01, 0.003] differ at j = 2.
    ''' </summary>
    Private Function ValidarTemporalidad(ByVal numTemp As Integer) As ArrayList
        '''Validar temporalidad
        'validarTemporalidad verifica que la temporalidad seleccionada tenga al menos una amenaza, 
        'tenga la misma cantidad de escenarios y estén todos en el mismo orden de frecuencias

        'Verificar que la temporalidad existe
        Dim errores As New ArrayList
        If numTemp < 0 Or numTemp > NumTemporalidades Then
            errores.Add("Error. No existe la temporalidad " & numTemp)
            Return errores
        End If

        'Verificar que existan entradas
        If Not NumAmenazas > 0 Then
            errores.Add("Error. No existe ninguna amenaza")
            Return errores
        End If

        'mantener el indice de las amenazas que están incluidas
        Dim index As Integer = 0
        ' One-based list of the included hazard indices; slot 0 is unused.
        Dim ID_amenaza(0) As Integer
        For IAme As Integer = 1 To NumAmenazas
            If Temporalidad(IAme, numTemp) And Peligro(IAme).Active Then
                index += 1
                ReDim Preserve ID_amenaza(index)
                ID_amenaza(index) = IAme
            End If
        Next

        'Validar que hay amenazas incluidas
        If index = 0 Then
            errores.Add("La temporalidad " & numTemp & " no incluye ninguna amenaza activa")
            Return errores
        End If

        'Verificar que solo hay un amenaza
        If index = 1 Then Return errores

        'Verificar que todas las amenazas tienen lo mismo.
        'Dos requisitos: mismo numero de escenarios y mismo orden de frecuencias

        Dim nmes1 As Integer = ID_amenaza(1)
        Dim n1 As Integer = Peligro(nmes1).NumScenarios

        For i = 2 To index
            Dim ia As Integer = ID_amenaza(i)
            Dim n2 As Integer = Peligro(ia).NumScenarios

            If n2 <> n1 Then
                errores.Add("No. de escenarios base: " & n1 & " ; No. de escenarios amenaza " & ia & ": " & n2)
            Else
                Dim noMatchings As Boolean = False
                ' Exact equality is required, so frequencies that differ only by rounding also
                ' fail.
                For j = 1 To n1
                    Dim f1 As Double = Peligro(nmes1).Frequency(j)
                    Dim f2 As Double = Peligro(ia).Frequency(j)

                    If f1 <> f2 Then
                        noMatchings = True
                        Exit For
                    End If
                Next

                If noMatchings Then
                    errores.Add("Existen algunas frecuencias de escenario diferentes entre las amenazas " & ia & " y " & nmes1)
                End If

            End If

        Next

        Return errores

    End Function


    ''' <summary>
    ''' Reads a text project file and adds its contents to this object; existing lists are not
    ''' cleared first. Each section starts with a keyword line whose last token is a count, followed
    ''' by that many lines. Files are then checked in this order: vector maps, rasters, hazards,
    ''' exposure, site effects, reduction polygon. Only readable items are added. The returned error
    ''' array has an empty slot 0, so no errors means UBound 0. Any exception closes the file and
    ''' adds its message.
    ''' </summary>
    Public Function Lee(ByVal Archivo As String) As String()
        Dim Str, InStr As String
        Dim ArchEnt As Integer
        Dim errores() As String = New String(0) {}
        Dim Amenaza() As String = New String(0) {}
        Dim vulnera() As String = New String(0) {}
        Dim i, j, k, n, o, p, q, r, s As Integer
        Dim Split() As String
        Dim polRed As String = ""
        Dim Expo() As String = New String(0) {}
        Dim Vect() As String = New String(0) {}
        Dim Ras() As String = New String(0) {}
        Dim CapasSism() As String = New String(0) {}
        Dim ListaTempo As New ArrayList
        Dim Vul As New VulnerabilidadCAPRA
        Dim shp As New Shape
        Dim grn As New ModGRN(CType(4, TipoVariable))
        Dim auxArray(0) As Integer
        Dim erroresExpo As New ArrayList
        Dim rutas As Path_Res

        ' Classic VB file number; the same handle is closed on success and in the Catch.
        ArchEnt = FreeFile()

        With Me
            Try
                FileOpen(ArchEnt, Archivo, OpenMode.Input)

                Do
                    InStr = LineInput(ArchEnt)
                    Split = VBUtils.Split(InStr, " ")
                    k = UBound(Split)
                    ' Keywords are compared upper-cased; lines with any other first token are
                    ' skipped.
                    Select Case UCase(Split(0))
                        ' AMENAZAS n is followed by n hazard paths, then n vulnerability paths,
                        ' then n temporality lines, in that order.
                        Case "AMENAZAS"
                            n = CInt(Split(k))
                            ReDim Amenaza(n)
                            ReDim vulnera(n)
                            For i = 1 To n
                                Str = LineInput(ArchEnt)
                                Amenaza(i) = Str
                            Next
                            For i = 1 To n
                                Str = LineInput(ArchEnt)
                                vulnera(i) = Str

                            Next
                            For i = 1 To n
                                ListaTempo.Add(LineInput(ArchEnt))
                            Next
                        Case "MAPAS_VECTORIALES"
                            q = CInt(Split(k))
                            ReDim Vect(q)
                            For i = 1 To q
                                Str = LineInput(ArchEnt)
                                Vect(i) = Str
                            Next

                        ' Each exposure path is followed by three result paths (risk, physical
                        ' scenario, human scenario). A repeated exposure path makes Hashtable.Add
                        ' throw, and that exception is handled by the Catch below.
                        Case "EXPOSICIÓN"
                            p = CInt(Split(k))
                            ReDim Expo(p)
                            For i = 1 To p
                                Str = LineInput(ArchEnt)
                                Expo(i) = Str

                                'Esto lo estoy haciendo para mantener compatibilidad con la forma
                                'que se utiliza en la ventana de captura de proyecto
                                'Así se tiene acceso a la estructura de path para calcular o consultar los resultados
                                rutas.Path_Res_Riesgo = LineInput(ArchEnt)
                                rutas.Path_Res_EscenarioFIS = LineInput(ArchEnt)
                                rutas.Path_Res_EscenarioHUM = LineInput(ArchEnt)
                                Path_Resulatos.Add(Expo(i), rutas)
                            Next
                        Case "MAPAS_RASTER"
                            r = CInt(Split(k))
                            ReDim Ras(r)
                            For i = 1 To r
                                Str = LineInput(ArchEnt)
                                Ras(i) = Str
                            Next
                        Case "EFSIT_SISMO"
                            s = CInt(Split(k))
                            ReDim CapasSism(s)
                            For i = 1 To s
                                Str = LineInput(ArchEnt)
                                CapasSism(i) = Str
                            Next

                        Case "POL_REDUCTOR"
                            polRed = LineInput(ArchEnt)

                        ' The last token is stored as the Tipo_Calculo number, matching how
                        ' SaveData writes it.
                        Case "TIPO_CALCULO"
                            Me.TipoCalculo = CType(CInt(Split(k)), Tipo_Calculo)

                    End Select
                Loop Until EOF(ArchEnt)

                FileClose(ArchEnt)

                'Cargar los archivos la base de datos
                For i = 1 To q

                    If (shp.OpenRead(Vect(i))) Then
                        Me.AddMapaVectorial(Vect(i))
                        shp.Close()
                    Else
                        AddErrorUU("Imposible leer archivo " & Vect(i), errores)
                    End If
                Next

                For i = 1 To r

                    ' Rasters are accepted by extension. Grid files must parse with an empty
                    ' message from ReadGRNFromFile, and images must load as a Bitmap. Other
                    ' extensions are dropped without an error.
                    Select Case UCase(Path.GetExtension(Ras(i)))

                        Case ".GRD", ".GRN"
                            grn = New ModGRN(TipoVariable.Ninguno)
                            If grn.ReadGRNFromFile(Ras(i)) = "" Then
                                Me.AddRaster(Ras(i))
                            Else
                                AddErrorUU("Imposible leer archivo " & Ras(i), errores)
                            End If

                            grn.Clear()
                        Case ".BMP", ".JPG", ".JPEG"
                            Try
                                Dim nImage As New System.Drawing.Bitmap(Ras(i))
                                nImage.Dispose()
                                Me.AddRaster(Ras(i))
                            Catch ex As Exception
                                AddErrorUU("Imposible leer archivo " & Ras(i), errores)
                            End Try

                    End Select
                Next

                ' Hazards are added before exposure because NombreCamposObligatorios, used to
                ' validate exposure files, needs the hazard types. A hazard is added only if both
                ' its hazard file and its vulnerability file open.
                For i = 1 To n
                    Dim retLeeImagen As Boolean = True
                    'Abrir el archivo de amenaza
                    Dim ame As IAME = AMEFactory.getAME(Amenaza(i))
                    If CType(ame, IAMEParticular).OpenRead(Amenaza(i)) Then
                    Else
                        retLeeImagen = False
                        AddErrorUU("Error al abrir el archivo de amenaza " & Amenaza(i), errores)
                    End If

                    'Leer el archivo de vulnerabilidad
                    Vul = New VulnerabilidadCAPRA
                    If Vul.Lee(vulnera(i)) Then
                    Else
                        AddErrorUU("Imposible leer archivo " & vulnera(i), errores)
                        retLeeImagen = False
                    End If
                    Dim tempo As Temporalidad = New Temporalidad
                    ' Temporality lines are stored zero-based in ListaTempo, while hazards count
                    ' from 1.
                    Str = CStr(ListaTempo(i - 1))
                    Split = VBUtils.Split(Str, " ")
                    k = UBound(Split)
                    For j = 0 To k
                        ' Tokens are split on spaces, with blanks and lone commas skipped. Each
                        ' remaining token is converted with CBool, so 0 is False and any other
                        ' number, such as the -1 SaveData writes, is True.
                        If Split(j) <> "" And Split(j) <> "," Then
                            tempo.Add(CBool(Split(j)))
                        End If
                    Next

                    If retLeeImagen Then
                        Me.AddAmenaza(ame, Vul, tempo)

                    Else
                        AddErrorUU("No se añadió la amenaza " & Amenaza(i), errores)
                    End If
                Next

                Dim Extension As String
                ' Each exposure file must pass ValidaArchivoExposicion; otherwise its messages are
                ' copied into the error array.
                For i = 1 To p
                    erroresExpo = ValidaArchivoExposicion(Expo(i))
                    If erroresExpo.Count <= 0 Then
                        Extension = VBUtils.LCase(Path.GetExtension(Expo(i)))
                        Me.AddExpo(Expo(i))
                    Else
                        For j = 1 To erroresExpo.Count
                            AddErrorUU(CStr(erroresExpo(j - 1)), errores)
                        Next
                    End If

                Next

                'Cargar shapefiles para efectos de sitio
                For i = 1 To s

                    Dim mUrs As New MallaEfectosSitioSismo
                    erroresExpo.Clear()
                    erroresExpo = mUrs.OpenRead(CapasSism(i))

                    If erroresExpo.Count <= 0 Then
                        Me.AddMicroZonaSismo(mUrs)
                    Else
                        For j = 1 To erroresExpo.Count
                            AddErrorUU(CStr(erroresExpo(j - 1)), errores)
                        Next
                    End If

                Next

                ' The reduction polygon is kept only if it opens and its shape type is polygon.
                ' Otherwise the name is cleared and an error added.
                If polRed <> "" Then
                    Dim shpPolRed As New Shape
                    If shpPolRed.OpenRead(polRed) Then
                        If shpPolRed.ShapeType <> TipoShape.Poligono Then
                            shpPolRed.Close()
                            Me.mvarNombrePolReductor = ""
                            AddErrorUU("El polígono reductor " & polRed & " no contiene polígonos", errores)
                        Else
                            Me.mvarNombrePolReductor = polRed
                            shpPolRed.Close()
                        End If
                    Else
                        Me.mvarNombrePolReductor = ""
                        AddErrorUU("No pudo abrirse el polígono reductor " & polRed, errores)
                    End If
                End If

                ' Remembered so ComputeRisk can place result files in the project's folder.
                Me.mvarFileName = Archivo
                Return errores

            Catch e As Exception
                FileClose(ArchEnt)

                AddErrorUU("Leyendo proyecto: " & e.Message, errores)

                Return errores
            End Try

        End With
    End Function

    ''' <summary>
    ''' Returns error messages for a candidate exposure shapefile. An unreadable file is reported
    ''' alone. Otherwise it reports a geometry other than point, polyline or polygon (with or
    ''' without Z), and each required field that GetFieldIndex reports as 0. The geometry error does
    ''' not stop the field checks, so several messages can come back. Required fields depend on the
    ''' hazards loaded at the time.
    ''' </summary>
    Public Function ValidaArchivoExposicion(ByVal FileName As String) As ArrayList
        Dim errores As New ArrayList
        Dim shapInfo As New Shape
        'Verificar que existe
        If Not shapInfo.OpenRead(FileName) Then
            errores.Add("Imposible leer archivo " & FileName)
            Return errores
        End If

        'Verificar el tipo de geometría

        Select Case shapInfo.ShapeType
            Case TiposShape.Point, TiposShape.PolyLine, TiposShape.Polygon, TiposShape.PointZ, TiposShape.PolyLineZ, TiposShape.PolygonZ
            Case Else
                errores.Add("El archivo de exposición " & FileName & " no es del tipo punto, polilínea o polígono")
        End Select

        'Verificar que tiene los campos necesarios
        Dim camposObligatorios() As String
        Dim n As Integer
        camposObligatorios = NombreCamposObligatorios()
        n = UBound(camposObligatorios)

        For j As Integer = 1 To n
            If shapInfo.GetFieldIndex(camposObligatorios(j)) = 0 Then
                errores.Add("No existe el campo " & camposObligatorios(j) & " en el archivo " & FileName)
            End If
        Next

        shapInfo.Close()
        Return errores

    End Function
    ''' <summary>
    ''' Delegates to the results object built by the last ComputeRisk.
    ''' </summary>
    Public Sub WriteResults(ByVal resultsFile As String, ByVal clase As LossFunctions.ClaseDePerdida, Optional ByVal PMLByHazard As Boolean = True, Optional ByVal TiempoCalculo As String = "")
        Resultados.EscribeResultados(resultsFile, clase, PMLByHazard, TiempoCalculo)
    End Sub

    ''' <summary>
    ''' Writes a reduced project file with exposure paths only (no result paths), base maps and the
    ''' reduction polygon. Hazards, site effects and calculation type are omitted. The written path
    ''' becomes the project file name.
    ''' </summary>
    Public Sub SaveAgro(ByVal Archivo As String)
        Dim ArchSal As Integer
        Dim i As Integer
        ArchSal = FreeFile()
        FileOpen(ArchSal, Archivo, OpenMode.Output, OpenAccess.Write)
        PrintLine(ArchSal, "EXPOSICIÓN         " & NumArchivosExpo)
        For i = 1 To NumArchivosExpo
            PrintLine(ArchSal, Exposicion(i))
        Next
        PrintLine(ArchSal, "MAPAS_VECTORIALES  " & NumMapasVectoriales)
        For i = 1 To NumMapasVectoriales
            PrintLine(ArchSal, MapasBaseVect(i))
        Next
        PrintLine(ArchSal, "MAPAS_RASTER       " & NumMapasRaster)
        For i = 1 To NumMapasRaster
            PrintLine(ArchSal, MapasBaseRast(i))
        Next
        If PoligonoReductor <> "" Then
            PrintLine(ArchSal, "POL_REDUCTOR")
            PrintLine(ArchSal, PoligonoReductor)
        End If
        mvarFileName = Archivo
        FileClose(ArchSal)
    End Sub

    ''' <summary>
    ''' Writes the full project file in the section format Lee reads, and makes Archivo the project
    ''' path.
    ''' </summary>
    Public Sub SaveData(ByVal Archivo As String)
        Dim ArchSal As Integer
        Dim i, j As Integer
        Dim rutas As Path_Res
        ArchSal = FreeFile()
        FileOpen(ArchSal, Archivo, OpenMode.Output, OpenAccess.Write)
        PrintLine(ArchSal, "AMENAZAS           " & NumAmenazas)
        For i = 1 To NumAmenazas
            PrintLine(ArchSal, CType(Peligro(i), IAMEGeneral).FileName)
        Next
        For i = 1 To NumAmenazas
            PrintLine(ArchSal, Vulnerabilidad(i).FileName)
        Next

        ' One line per hazard. CInt(True) is -1 and CInt(False) is 0; Print writes each value in
        ' turn, and a final PrintLine ends the row. Temporalidad returns False past a hazard's
        ' list end, so every row has NumTemporalidades values.
        For i = 1 To NumAmenazas
            For j = 1 To NumTemporalidades
                Print(ArchSal, CInt(Temporalidad(i, j)))
            Next
            PrintLine(ArchSal, " ")
        Next

        PrintLine(ArchSal, "EXPOSICIÓN         " & NumArchivosExpo)
        For i = 1 To NumArchivosExpo
            PrintLine(ArchSal, Exposicion(i))
            rutas = New Path_Res
            ' Result paths are looked up by exposure path in Path_Resulatos.
            rutas = CType(Path_Resulatos.Item(Exposicion(i)), Path_Res)
            PrintLine(ArchSal, rutas.Path_Res_Riesgo)
            PrintLine(ArchSal, rutas.Path_Res_EscenarioFIS)
            PrintLine(ArchSal, rutas.Path_Res_EscenarioHUM)

        Next
        PrintLine(ArchSal, "MAPAS_VECTORIALES  " & NumMapasVectoriales)
        For i = 1 To NumMapasVectoriales
            PrintLine(ArchSal, MapasBaseVect(i))
        Next
        PrintLine(ArchSal, "MAPAS_RASTER       " & NumMapasRaster)
        For i = 1 To NumMapasRaster
            PrintLine(ArchSal, MapasBaseRast(i))
        Next
        If PoligonoReductor <> "" Then
            PrintLine(ArchSal, "POL_REDUCTOR")
            PrintLine(ArchSal, PoligonoReductor)
        End If
        PrintLine(ArchSal, "EFSIT_SISMO       " & NumMicroZonasSismicas)
        For i = 1 To NumMicroZonasSismicas
            PrintLine(ArchSal, MicroZona(i).ArchivoBase)
        Next
        PrintLine(ArchSal, "TIPO_CALCULO    " & CInt(TipoCalculo))

        mvarFileName = Archivo
        FileClose(ArchSal)
    End Sub


    ''' <summary>
    ''' Returns required exposure field names, one-based: VALFIS, VALHUM, then SE_ plus the database
    ''' name of each hazard's type, in hazard order. A seismic and a wind hazard give VALFIS,
    ''' VALHUM, SE_SISMO, SE_VIENTO. Two hazards of the same type give the same name twice.
    ''' </summary>
    Private Function NombreCamposObligatorios() As String()
        Dim NumAme As Integer = 2 + Me.NumAmenazas
        Dim NombError(NumAme) As String
        Dim j As Integer

        NombError(1) = "VALFIS"
        NombError(2) = "VALHUM"

        For j = 3 To NumAme
            NombError(j) = "SE_" & Me.DBHazardName(CType(Peligro(j - 2), IAMEGeneral).HazardType)
        Next
        Return NombError

    End Function


    ''' <summary>
    ''' Maps each distinct required field name to its column index in mvarExpo, which must already
    ''' be open.
    ''' </summary>
    Private Function GeneraTablaDBFORiginal() As Hashtable
        Dim tablaNombreCampos As New Hashtable
        Dim campoObligatorio() As String
        Dim j As Int32
        campoObligatorio = NombreCamposObligatorios()
        For j = 1 To UBound(campoObligatorio)
            If Not tablaNombreCampos.ContainsKey(campoObligatorio(j)) Then
                tablaNombreCampos.Add(campoObligatorio(j), mvarExpo.GetFieldIndex(campoObligatorio(j)))

            End If
        Next
        Return tablaNombreCampos
    End Function

    ''' <summary>
    ''' Column layout of the compact in-memory records: VALFIS 1, VALHUM 2, then one column per
    ''' distinct SE_ name from 3 onward, in hazard order. Column 0 is kept for the evaluated flag.
    ''' Example: seismic, wind, seismic gives SE_SISMO 3 and SE_VIENTO 4.
    ''' </summary>
    Private Function GeneraTablaDBFCompacto() As Hashtable
        Dim ht As New Hashtable
        'Valores básicos
        ht.Add("VALFIS", 1)
        ht.Add("VALHUM", 2)
        Dim ind As Int32 = 2
        'Valores para cada amenza
        Dim campoObligatorio() As String
        Dim K As Int32

        campoObligatorio = NombreCamposObligatorios()

        For K = 1 To UBound(campoObligatorio)
            Select Case campoObligatorio(K)
                Case "VALFIS", "VALHUM"
                Case Else
                    Dim llave As String = campoObligatorio(K)
                    If Not ht.ContainsKey(llave) Then
                        ind += 1
                        ht.Add(llave, ind)
                    End If

            End Select
        Next

        Return ht

    End Function
    ''' <summary>
    ''' Layout with four loss columns per distinct hazard type after OID at 1, using the text after
    ''' SE_. SE_SISMO gives PF_SISMO 2, PRF_SISMO 3, PH_SISMO 4 and PRU_SISMO 5.
    ''' </summary>
    Private Function GeneraTablaDBFRiesgo() As Hashtable
        Dim ht As New Hashtable
        'Valores básicos
        ht.Add("OID", 1)
        Dim ind As Int32 = 1
        'Valores para cada amenza
        Dim campoObligatorio() As String
        Dim K As Int32

        campoObligatorio = NombreCamposObligatorios()

        For K = 1 To UBound(campoObligatorio)
            Select Case campoObligatorio(K)
                Case "VALFIS", "VALHUM"
                Case Else
                    Dim llave As String = Mid(campoObligatorio(K), 4)
                    Dim mypf As String = "PF_" & llave
                    Dim myprf As String = "PRF_" & llave
                    Dim myph As String = "PH_" & llave
                    Dim myprh As String = "PRU_" & llave
                    If Not ht.ContainsKey(mypf) Then
                        ind += 1
                        ht.Add(mypf, ind)
                        ind += 1
                        ht.Add(myprf, ind)
                        ind += 1
                        ht.Add(myph, ind)
                        ind += 1
                        ht.Add(myprh, ind)
                    End If

            End Select
        Next

        Return ht

    End Function


    ''' <summary>
    ''' Column layout of the risk shapefile: OID at 1, then PF_T, PRF_T, PH_T and PRH_T for each
    ''' temporality, then PMAXF, PMAXH and CLAVE_DEPE. With two temporalities: PF_T1 2, PRF_T1 3,
    ''' PH_T1 4, PRH_T1 5, PF_T2 6 through PRH_T2 9, PMAXF 10, PMAXH 11, CLAVE_DEPE 12.
    ''' EvaluaRiesgoTemporalidad writes relative values in the column after PF_T and PH_T, so this
    ''' order must be kept.
    ''' </summary>
    Private Function GeneraTablaDBFRiesgoTemporalidad() As Hashtable
        Dim ht As New Hashtable
        'Valores basicos
        ht.Add("OID", 1)

        Dim ind As Int32 = 1
        'Valores Para cada temporalidad
        For t = 1 To NumTemporalidades
            Dim llave As String = "PF_T" & t
            Dim myprf As String = "PRF_T" & t
            Dim myph As String = "PH_T" & t
            Dim myprh As String = "PRH_T" & t
            If Not ht.ContainsKey(llave) Then
                ind += 1
                ht.Add(llave, ind)
                ind += 1
                ht.Add(myprf, ind)
                ind += 1
                ht.Add(myph, ind)
                ind += 1
                ht.Add(myprh, ind)
            End If
        Next

        'Valores globales
        ind += 1
        ht.Add("PMAXF", ind)
        ind += 1
        ht.Add("PMAXH", ind)
        ind += 1
        ht.Add("CLAVE_DEPE", ind)

        Return ht

    End Function

    ''' <summary>
    ''' Turns the compact layout into field descriptors indexed by column number, leaving slot 0
    ''' empty. VALFIS and VALHUM become floats of width 15 with 2 decimals; SE_ fields become
    ''' 10-character text.
    ''' </summary>
    Private Function GeneraCamposDBFCompacto() As DBFFieldDescriptor()
        Dim Ht As Hashtable
        Ht = GeneraTablaDBFCompacto()
        Dim ndesc As Int32 = Ht.Count
        Dim Campos(ndesc) As DBFFieldDescriptor
        Dim dbCampo As DictionaryEntry
        Dim NumCampo As Int32
        Dim tipo As Char
        Dim longitud, dec As Byte
        Dim myenu As System.Collections.IDictionaryEnumerator = Ht.GetEnumerator
        While myenu.MoveNext
            dbCampo = CType(myenu.Current, DictionaryEntry)
            Select Case CStr(dbCampo.Key)
                Case "VALFIS", "VALHUM"
                    tipo = "F"c
                    longitud = 15
                    dec = 2
                Case Else
                    tipo = "C"c
                    longitud = 10
                    dec = 0
            End Select
            NumCampo = CInt(dbCampo.Value)
            Campos(NumCampo) = New DBFFieldDescriptor(CStr(dbCampo.Key), tipo, longitud, dec)

        End While
        Return Campos


    End Function

    ''' <summary>
    ''' Builds descriptors from a name-to-column table, placing each at its column index. OID is
    ''' numeric with width 10, CLAVE_DEPE is text with width 30, and every other field is a float of
    ''' width 15 with 4 decimals.
    ''' </summary>
    Private Function GeneraCamposDBFRiesgo(ByVal Ht As Hashtable) As DBFFieldDescriptor()


        Dim ndesc As Int32 = Ht.Count
        Dim Campos(ndesc) As DBFFieldDescriptor
        Dim dbCampo As DictionaryEntry
        Dim NumCampo As Int32
        Dim tipo As Char
        Dim longitud, dec As Byte
        Dim myenu As System.Collections.IDictionaryEnumerator = Ht.GetEnumerator
        While myenu.MoveNext
            dbCampo = CType(myenu.Current, DictionaryEntry)
            NumCampo = CInt(dbCampo.Value)
            Select Case CStr(dbCampo.Key)
                Case "OID"
                    tipo = "N"c
                    longitud = 10
                    dec = 0
                Case "CLAVE_DEPE"
                    tipo = "C"c
                    longitud = 30
                    dec = 0
                Case Else
                    tipo = "F"c
                    longitud = 15
                    dec = 4
            End Select

            Campos(NumCampo) = New DBFFieldDescriptor(CStr(dbCampo.Key), tipo, longitud, dec)

        End While
        Return Campos


    End Function


    ''' <summary>
    ''' Merges per-exposure scenario losses into one result per temporality and builds exceedance
    ''' curves. For each temporality, active exposure files must share a scenario count, and
    ''' frequencies and names come from the first active file. Losses of the same scenario are
    ''' summed across files. The largest exposed physical and human values seen set each curve's
    ''' range. Each curve has 50 log-spaced losses, and PMLFunctions.BetaAnu gives a rate at each
    ''' for index 0 and each temporality. Finally the worst scenarios by expectation are stored for
    ''' each loss class.
    ''' </summary>
    Private Sub CalculaResultadosGeneralesTempo(ByVal Res(,) As ResultadosAmenaza)
        'Esta función inicializa la curva de riesgo y la llena
        'La curva de riesgo debe empezar por la minima perdida que pueda existir
        'La perdida maxima pudiera acumularse escenario por escenario, pero resulta más facil si realmente
        'se revisa polígono por polígono. mediante una pasada previa por las perdidas máximas.
        'Esta idea de buscar el máximo tiene el problema de que las primas pudieran no ser exactamente
        'consistentes-->Las primas se acumulan correctamente por archivo de exposición, de manera que no
        'hay que revaluar archivo por archivo. Podrían resultar inconsistentemente PMLS totales que no
        'estén cubiertos por PMLs de archivo particulares. Para corregirPMLs podrían tomarse los máximos,
        'pero hay que estar conscientuese de que esos máximos corresponderían a PMLS de archivos individuales
        'y no al PML total sobre todas las instituciones. >>> OK, en este cambio ya están todos los PMLs totales
        'En cuanto a los cálculos generales, el principal problema consiste en que
        'sólo está disponible el cálculo de la función de pérdida. Es el mismo problema
        'que teníamos en la actualización condicional de la curva
        'de riesgo, la cuál hubo que hacer monte-carlo.

        'En resumen el algoritmo a implementar es el siguiente:
        '1.-Generar ejes con números equiespaciados, de Prima media por Edificio en Escala logaritmica.
        '-El eje vertical de peligro es el mismo, Escala logarítmica por amenaza
        '-El eje temporal debe tomarse solamente del conjunto de archivos de exposición evaluados
        '2.-Para cada valor de Prima media por edificio se calcula, de 0 a NumTemp el hazard
        '   -Prima media por Edificio - Amenaza Temp1 - AmenazaTemp2.....
        '   -Esas primas medias por edificio son el eje de pérdidas posteriormente

        Dim NumTasas As Integer = 50
        Dim LogMin, LogMax, Paso, Pmedia As Double
        Dim PLMin As Double = 0.2                           'Límite mínimo se debe hacer parámetro
        Dim VectPT() As Double

        ' Replaces any earlier results, so an early exit below leaves a partly filled object.
        Resultados = New ResultadosCapra(NumTemporalidades, NumTasas)

        '-----Calcular Valores Mínimos y máximos
        'PérdidaFísica
        Dim PDFMin As Double = -1.0E+20
        'Pérdida Humana
        Dim PDHMin As Double = -1.0E+20

        For T = 1 To NumTemporalidades
            Resultados.PerdidasPorAmenaza(T) = New ResultadosAmenaza(0, 0)

            'Esta bandera verifica la consistencia del No. de Escenarios
            Dim escenariosIguales As Boolean = True
            Dim loteRevisado As Boolean = True

            'guarda el no. de escenarios de algún archivo incluido en la revisión
            Dim NumEsc As Integer = 0
            'Variable para que haga que el cálculo ocurra solamente delante del primer
            'archivo que es evaluado
            Dim primerArchivo As Integer = 0
            ' The first active file fixes NumEsc and primerArchivo; any later file with a
            ' different count clears escenariosIguales.
            For Expo = 1 To NumArchivosExpo
                If ExpoActiva(Expo) Then
                    If loteRevisado Then
                        NumEsc = Res(Expo, T).NumEscenarios
                        loteRevisado = False
                        primerArchivo = Expo
                    Else
                        If NumEsc = Res(Expo, T).NumEscenarios Then
                        Else
                            escenariosIguales = False
                        End If

                    End If
                End If
            Next

            ' Shows a message box and leaves without building curves for any temporality.
            If Not escenariosIguales Then
                MsgBox("Inconsistencia en el número de escenarios, temporalidad" & T, MsgBoxStyle.Critical, "Escribiendo resultados")
                Exit Sub
            End If

            Resultados.PerdidasPorAmenaza(T) = New ResultadosAmenaza(NumEsc, 0)

            For Esc As Integer = 1 To NumEsc

                ' Scenario frequency and name come from the first active file, and losses of every
                ' active file are added into res_Esc.
                Dim res_Esc As New ResultadosEscenario(Res(primerArchivo, T).Frecuencia(Esc), Res(primerArchivo, T).NombreEscenario(Esc), 0)

                For Expo = 1 To NumArchivosExpo
                    If ExpoActiva(Expo) Then
                        'para cada archivo que evalúo....
                        res_Esc.AgregaPerdidaDePoliza(Res(Expo, T).Perdida(Esc))

                        ' Despite the Min names, these variables keep the largest exposed value
                        ' seen across files and scenarios.
                        PDFMin = Math.Max(PDFMin, Res(Expo, T).Perdida(Esc).Total.Expuesto)
                        PDHMin = Math.Max(PDHMin, Res(Expo, T).Perdida(Esc).Humana.Expuesto)
                    End If
                Next

                Resultados.PerdidasPorAmenaza(T).AgregaEscenario(Esc, res_Esc)

            Next
        Next

        '-----Definir los precios mínimos de las curvas. Arbitrio WELTEZO: Precios mínimos 1/1000000
        '-----del valor máximo
        If PDFMin <= 0 Then PDFMin = 100
        ' Axis ends are max/1,000,000 and 0.8 × max; with no positive value, 100 is used as max.
        ' Example: max 1,000,000 gives an axis from 1 to 800,000, and Paso = (ln 800000 − ln 1) /
        ' 49 ≈ 0.2774.
        Dim PDFMinAdmin As Double = PDFMin / 1000000
        PDFMin = PDFMin * 0.8

        '-----Crear la abscisa logarítmica para la pérdida física
        LogMin = System.Math.Log(PDFMinAdmin)
        LogMax = System.Math.Log(PDFMin)
        Paso = (LogMax - LogMin) / (NumTasas - 1)
        ReDim VectPT(NumTemporalidades)

        'Construcción de las coordenadas de las perdidas
        '                                de las tasaz medias de Pérdida y de las tasas
        '                                de excedencia
        For i = 1 To NumTasas
            ' Point i sits at exp(LogMin + (i − 1)·Paso), so i = 1 gives the lower end and i = 50
            ' the upper end.
            Pmedia = LogMin + (i - 1) * Paso        'Nueva posición en el eje logarítmico
            Pmedia = System.Math.Exp(Pmedia)        'Esta es la nueva pérdida
            Resultados.PerdidaAbscisasFis(i) = Pmedia
            ' BetaAnu returns one value for each index from 0 to NumTemporalidades, and each is
            ' stored under the same index.
            VectPT = PMLFunctions.BetaAnu(Pmedia, ClaseDePerdida.Total, Resultados.PerdidasPorAmenaza, PLMin)
            For T = 0 To NumTemporalidades
                Resultados.PerdidaTasasFis(i, T) = VectPT(T)
            Next
        Next

        ' Same construction for human losses, with its own range.
        If PDHMin <= 0 Then PDHMin = 100
        Dim PDHMinAdmin As Double = PDHMin / 1000000
        PDHMin = PDHMin * 0.8

        '-----Crear la abscisa logarítmica para la pérdida humana
        LogMin = System.Math.Log(PDHMinAdmin)
        LogMax = System.Math.Log(PDHMin)
        Paso = (LogMax - LogMin) / (NumTasas - 1)
        ReDim VectPT(NumTemporalidades)

        'Construcción de las coordenadas de las perdidas
        '                                de las tasaz medias de Pérdida y de las tasas
        '                                de excedencia
        For i = 1 To NumTasas

            Pmedia = LogMin + (i - 1) * Paso        'Nueva posición en el eje logarítmico
            Pmedia = System.Math.Exp(Pmedia)        'Esta es la nueva pérdida
            Resultados.PerdidaAbscisasHum(i) = Pmedia

            VectPT = PMLFunctions.BetaAnu(Pmedia, ClaseDePerdida.Humana, Resultados.PerdidasPorAmenaza, PLMin)

            For T = 0 To NumTemporalidades
                Resultados.PerdidaTasasHum(i, T) = VectPT(T)
            Next
        Next

        ' Each list can hold up to five scenarios per active temporality, sorted together.
        Resultados.PeoresFisica = PeoresEscenarios(5, LossFunctions.ClaseDePerdida.Total)
        Resultados.PeoresHumana = PeoresEscenarios(5, LossFunctions.ClaseDePerdida.Humana)

    End Sub

    ''' <summary>
    ''' Collects the N largest scenarios by expectation from each active temporality and sorts the
    ''' combined list with ComparadorEscenariosParciales on the same criterion. The list is not cut
    ''' back to N.
    ''' </summary>
    Private Function PeoresEscenarios(ByVal N As Integer, ByVal clase As LossFunctions.ClaseDePerdida) As ArrayList
        Dim PEparcial As ArrayList
        Dim pt As New ArrayList
        For T As Integer = 1 To NumTemporalidades
            ' Temporalities left inactive through ActiveTempo are skipped.
            If Resultados.PerdidasPorAmenaza(T).Activa Then
                PEparcial = Resultados.PerdidasPorAmenaza(T).GetMayoresEscenarios(clase, N, T, LossFunctions.Criterio.Esperanza)
                pt.AddRange(PEparcial)
            End If
        Next

        Dim mycomparer As New ComparadorEscenariosParciales(LossFunctions.Criterio.Esperanza, clase)
        pt.Sort(mycomparer)
        Return pt


    End Function

    ''' <summary>
    ''' Loads exposure file Id_Expo + 1 (Id_Expo is zero-based) from the open mvarExpo into
    ''' mvarExpoRAM and mvarMultiPunto. It assigns risk units when a reduction polygon is set and
    ''' checks vulnerability codes. It writes the Multipunto shapefile and returns the total VALFIS
    ''' and VALHUM of evaluated records through SumaValores. It returns messages about records
    ''' without a vulnerability entry, setting ErroresFV.
    ''' </summary>
    Private Function CargaUnArchivoExpo(ByVal Id_Expo As Integer, ByVal TamMin As Double, ByRef SumaValores As LossFunctions.PrimaMultiple) As ArrayList

        Dim SubObj As New ObjectSubdivision
        Dim MissName As New ArrayList
        Dim SumVALFIS As Double = 0
        Dim SumVALHUM As Double = 0
        Dim Region As New claseRegion
        Dim ListaPoligonos As New ArrayList
        ErroresFV = False
        NombresEstados = New Hashtable
        Dim i_UR As Integer

        ' With a reduction polygon, the region is built from its shapes and the unit-name field,
        ' and every unit name is collected into NombresEstados.
        If mvarNombrePolReductor <> "" Then

            mvarPolReductor.OpenRead(mvarNombrePolReductor)
            i_UR = mvarPolReductor.GetFieldIndex(NomCampoUR)
            Region = claseRegion.CreaDeShape(mvarPolReductor, 10000, NomCampoUR, ListaPoligonos)


            ' Anything the region builder put into ListaPoligonos is returned at once as this
            ' function's message list, before any record is loaded.
            If ListaPoligonos.Count > 0 Then
                mvarPolReductor.Close()
                Return ListaPoligonos

            End If


            Dim dbrpol As DBFRecord

            For k As Integer = 1 To mvarPolReductor.NumRecords
                mvarPolReductor.LeeRecord(k, System.Text.Encoding.Default)
                dbrpol = mvarPolReductor.RecordDBF
                Try
                    ' Hashtable.Add throws on a repeated name, and the empty Catch keeps one entry
                    ' per name.
                    NombresEstados.Add(VBUtils.Trim(CStr(dbrpol.Valor(i_UR))), Nothing)
                Catch ex As Exception

                End Try
            Next

            ' Per-exposure unit totals are kept only in physical- and human-scenario modes. Each exposure gets
            ' its own deep copy of the name table.
            If mvar_CalEscenario = ClaseProyectoCapra.CalculandoEsc.EscFisico Or mvar_CalEscenario = ClaseProyectoCapra.CalculandoEsc.EscHumana Then
                ReDim Preserve mvar_P_ACUM_F(Id_Expo)
                ReDim Preserve mvar_P_ACUM_H(Id_Expo)
                mvar_P_ACUM_F(Id_Expo) = CopiaProfunda.CopiaProfunda.SuperClon(Of Hashtable)(NombresEstados)
                mvar_P_ACUM_H(Id_Expo) = CopiaProfunda.CopiaProfunda.SuperClon(Of Hashtable)(NombresEstados)
            End If

        End If

        'Crear tabla que relaciona los campos de la BD original con los campos de la BD compacta
        Dim TablaCamposOriginal As Hashtable
        Dim TablaCamposCalculo As Hashtable
        TablaCamposOriginal = GeneraTablaDBFORiginal()
        TablaCamposCalculo = GeneraTablaDBFCompacto()

        ' Arrays sized to the record count with slot 0 unused, so indices match record numbers.
        ReDim mvarExpoRAM(mvarExpo.NumRecords)
        ReDim mvarMultiPunto(mvarExpo.NumRecords)

        ' A blank at index 0 so entry i belongs to record i.
        UnidadRiesgo = New ArrayList
        UnidadRiesgo.Add("")

        Dim HoraInicial As DateTime = DateTime.Now
        'Ciclo para cargar multipunto y BD
        If ArchExpoEval(Id_Expo) And mvarNombrePolReductor <> "" Then
            UnidadRiesgo = ObtenerListaPoligonosUR(Exposicion(Id_Expo + 1))
        End If


        For i As Integer = 1 To mvarExpo.NumRecords

            mvarExpo.LeeRecord(i, Nothing)
            ' Columns 1 to Count follow GeneraTablaDBFCompacto and column 0 holds the evaluated
            ' flag; the deletion flag of the original record is kept.
            mvarExpoRAM(i) = New DBFRecord(mvarExpo.RecordDBF.DeletionFlag, TablaCamposCalculo.Count)
            'Valor default falso
            mvarMultiPunto(i) = New ShapeRecord(ShapeClass.TipoShape.Multipunto)
            ' Each record's geometry is split into weighted points by ObjectSubdivision at size
            ' TamMin, with messages going to the log.
            SubObj.Initialize(TamMin)
            SubObj.Subdivide(mvarExpo.RecordSHP, IFileLog)
            Dim evaluado As Boolean = False
            ' Without reduction polygons every record is evaluated. With them, only records whose
            ' unit name is non-blank are evaluated, whether the name comes from the cache or from
            ' AsignaPoligono.
            If mvarNombrePolReductor = "" Then
                'Archivo tal cual sin polígonos reductores
                UnidadRiesgo.Add("")
                evaluado = True

            Else
                If ArchExpoEval(Id_Expo) Then
                    'Las unidades de riesgo se leen de la lista guardada
                    If UnidadRiesgo(i).ToString <> "" Then
                        evaluado = True
                    End If
                Else
                    'Calculo las unidades de riesgo que le tocan
                    Dim ur As String = AsignaPoligono(SubObj, Region, i_UR)
                    If ur <> "" Then
                        evaluado = True

                    End If
                    UnidadRiesgo.Add(ur)

                End If
            End If

            'multipunto
            For Id_Pt As Integer = 1 To SubObj.NumPoints
                If Not SubObj.Point(Id_Pt).Posicion Is Nothing Then
                    SubObj.Point(Id_Pt).Posicion.z = SubObj.Point(Id_Pt).Peso
                    mvarMultiPunto(i).AddPoint(SubObj.Point(Id_Pt).Posicion, 0)
                End If
            Next

            If evaluado Then
                ' Only evaluated records count toward the totals returned in SumaValores.
                SumVALFIS += CDbl(mvarExpo.GetCurrentValueOfField("VALFIS", True))
                SumVALHUM += CDbl(mvarExpo.GetCurrentValueOfField("VALHUM", True))

                'BD REDUCIDA
                Dim EnumEntry As System.Collections.IDictionaryEnumerator

                'Cálculo de las primas totales. no se puede
                'calcular con escenario porque no varía de acuerdo al escenario.
                'Los PMLS se leen directamente del archivo DBF original.


                EnumEntry = TablaCamposOriginal.GetEnumerator
                Dim kv As DictionaryEntry
                Dim iOriginal, iCalculo As Integer
                While EnumEntry.MoveNext
                    kv = CType(EnumEntry.Current, DictionaryEntry)
                    iOriginal = CInt(kv.Value)
                    iCalculo = CInt(TablaCamposCalculo.Item(kv.Key))
                    ' Copies each required field into its compact column, so duplicate names
                    ' collapse into one column.
                    mvarExpoRAM(i).Valor(iCalculo) = mvarExpo.RecordDBF.Valor(iOriginal)

                End While

                ' Evaluation flag read by EvaluaRiesgoTemporalidad; records flagged 0 are skipped
                ' there.
                mvarExpoRAM(i).Valor(0) = 1

                'Añadir los código de sismo
                For j As Integer = 1 To NumAmenazas
                    If CType(Peligro(j), IAMEGeneral).Active = True Then

                        Dim vul_dbf As String
                        Dim Id_vuln As Integer = CInt(TablaCamposCalculo.Item("SE_" & Me.DBHazardName(CType(Peligro(j), IAMEGeneral).HazardType)))
                        vul_dbf = VBUtils.Trim(CStr(mvarExpoRAM(i).Valor(Id_vuln)))
                        Dim el_vul As VulnerabilityItem
                        el_vul = Vulnerabilidad(j).GetElemento(vul_dbf)
                        If el_vul Is Nothing Then
                            MissName.Add("Registro: " & Format(i, "0000000") & "; Archivo: " & mvarExpo.FileName _
                                               & " no tiene sistema estructural para amenaza " & Peligro(j).HazardType.ToString)
                            ErroresFV = True
                        End If
                    End If
                Next

            Else
                mvarExpoRAM(i).Valor(0) = 0

            End If

            Dim DifHoras As TimeSpan = DateTime.Now - HoraInicial
            ' Remaining time = elapsed / records done × records left. Example: 5 s after 10 of 100
            ' records gives 45 s.
            Dim TiempoEstimado As Double = DifHoras.TotalSeconds / i * (mvarExpo.NumRecords - i)
            RaiseEvent MensajeTiempoRestante(TiempoEstimado)
            RaiseEvent TerminoLeerRegistro(i / mvarExpo.NumRecords * 100)
            ' A stop request returns the messages gathered so far; the Multipunto file is not
            ' written.
            If mvar_DetenerEvaluacion Then
                If mvarNombrePolReductor <> "" Then mvarPolReductor.Close()
                Return MissName
            End If
        Next


        ' The first pass with a reduction polygon caches the unit list and marks the file
        ' evaluated, so later runs skip polygon assignment.
        If Not ArchExpoEval(Id_Expo) And mvarNombrePolReductor <> "" Then
            EscribirListaPoligonosUR(Exposicion(Id_Expo + 1), UnidadRiesgo)
            ArchExpoEval(Id_Expo) = True
        End If

        If mvarNombrePolReductor <> "" Then
            mvarPolReductor.Close()

        End If
        'Creación del archivo multipunto
        Dim ArchMPunto As Shape = New Shape
        RaiseEvent Mensaje("Escribiendo multipunto")
        Dim lcmpDBF() As DBFFieldDescriptor
        lcmpDBF = GeneraCamposDBFCompacto()
        ' Written to a fixed path in the application folder, so each exposure file overwrites the
        ' previous one.
        ArchMPunto.OpenCreate(My.Application.Info.DirectoryPath & "\Multipunto", _
                                        ShapeClass.TipoShape.Multipunto, lcmpDBF)
        Dim totRegs As Integer = UBound(mvarExpoRAM)
        For i = 1 To totRegs
            ArchMPunto.AddRecord(mvarExpoRAM(i), mvarMultiPunto(i))
            RaiseEvent TerminoLeerRegistro(i / totRegs * 100)
        Next

        ArchMPunto.Close()

        SumaValores = New LossFunctions.PrimaMultiple(SumVALFIS, 0, SumVALHUM)

        Return MissName

    End Function

    ''' <summary>
    ''' Reads the cached unit list for an exposure from CarpetaUR, in a file named after the
    ''' exposure without extension plus .txt. A blank is put at index 0 so line k maps to record k.
    ''' Uses the fixed file number 22.
    ''' </summary>
    Private Function ObtenerListaPoligonosUR(ByVal NameBD As String) As ArrayList
        Dim ArchUR As String = CarpetaUR & "\" & Path.GetFileNameWithoutExtension(NameBD) & ".txt"
        Dim LeLinea As String = ""
        Dim ListaPUR As New ArrayList
        ListaPUR.Add("")
        FileOpen(22, ArchUR, OpenMode.Input)
        While Not EOF(22)
            LeLinea = LineInput(22)
            ListaPUR.Add(LeLinea)

        End While
        FileClose(22)

        Return ListaPUR

    End Function
    ''' <summary>
    ''' Writes entries 1 onward, one per line, in the system default encoding; it is the counterpart
    ''' of ObtenerListaPoligonosUR and returns False.
    ''' </summary>
    Private Function EscribirListaPoligonosUR(ByVal NameBD As String, ByVal PoligonosUR As ArrayList) As Boolean
        Dim cc As String
        Dim ArchEscUR As StreamWriter

        cc = CarpetaUR & "\" & Path.GetFileNameWithoutExtension(NameBD) & ".txt"
        ArchEscUR = New StreamWriter(cc, False, System.Text.Encoding.Default)

        For i As Integer = 1 To PoligonosUR.Count - 1
            ArchEscUR.WriteLine(PoligonosUR(i).ToString)
        Next

        ArchEscUR.Close()

        Return False

    End Function
    ''' <summary>
    ''' True when the value converts to a blank or whitespace-only string.
    ''' </summary>
    Private Function FieldIsEmpty(ByVal field As Object) As Boolean
        If Not Trim(CStr(field)) <> "" Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Blank fields read as 0. Otherwise CDbl converts under the current culture and throws on text
    ''' that is not a number.
    ''' </summary>
    Private Function GetDouble(ByVal field As Object) As Double
        Dim a As String
        a = Trim(CStr(field))
        If a = "" Then Return 0 Else Return CDbl(a)
    End Function

    ''' <summary>
    ''' Blank fields read as 0. Otherwise CInt converts the text, rounding any fraction.
    ''' </summary>
    Private Function GetInteger(ByVal field As Object) As Integer
        Dim a As String
        a = Trim(CStr(field))
        If a = "" Then Return 0 Else Return CInt(a)
    End Function

    ''' <summary>
    ''' Closes each site-effect grid but keeps them in the list.
    ''' </summary>
    Private Sub CloseSiteEffects()
        Dim numEntr As Integer = Me.NumMicroZonasSismicas

        For i = 1 To numEntr
            MicroZona(i).Close()
        Next
    End Sub


    ''' <summary>
    ''' Amplification at a site for a given intensity and structural period. The first grid whose
    ''' fundamental-period grid contains the site answers through GetFTInterLevelAndPeriod at level
    ''' 1. Returns 1 when there are no grids or none covers the site, so values stay unchanged.
    ''' </summary>
    Private Function GetSeismicAmplificationPeriodo(ByVal Site As PointType, ByVal Amax As Double, ByVal Periodo As Double) As Double
        'Cargar la funciòn de transferencia perperteneciente a la región
        If NumMicroZonasSismicas <= 0 Then Return 1

        For i = 1 To NumMicroZonasSismicas
            'Inicialmente verifica si la coordenada está dentro de la malla
            If MicroZona(i).PeriodoFundamental.InsideGrid(Site) Then

                Return MicroZona(i).GetFTInterLevelAndPeriod(Site, 1, Amax, Periodo)

            End If
        Next

        'Caso por defecto Fact = 1
        Return 1

    End Function


    ''' <summary>
    ''' Same search as GetSeismicAmplificationPeriodo, but by intensity-measure number through
    ''' getFTInterLevel. Returns 1 when no grid covers the site.
    ''' </summary>
    Private Function GetSeismicAmplification(ByVal Site As PointType, ByVal Amax As Double, ByVal numMedInt As Integer) As Double
        'Cargar la funciòn de transferencia perperteneciente a la región
        If NumMicroZonasSismicas <= 0 Then Return 1

        For i = 1 To NumMicroZonasSismicas
            'Inicialmente verifica si la coordenada está dentro de la malla
            If MicroZona(i).PeriodoFundamental.InsideGrid(Site) Then

                Return MicroZona(i).getFTInterLevel(Site, 1, Amax, numMedInt)

            End If
        Next

        'Caso por defecto Fact = 1
        Return 1
    End Function

    ''' <summary>
    ''' Appends to a string array whose slot 0 is unused. Starting from an array of length 1, the
    ''' first error lands at index 1.
    ''' </summary>
    Private Shared Sub AddErrorUU(ByVal newerror As String, ByRef errorArray() As String)
        Dim N As Integer = UBound(errorArray)
        ReDim Preserve errorArray(0 To N + 1)
        errorArray(N + 1) = newerror
    End Sub


    ''' <summary>
    ''' Evaluates every record of the current exposure for the scenarios of one temporality. Iames
    ''' lists included hazard indices, one-based, and CampoSE their SE_ columns in the compact
    ''' records. The first hazard sets scenario count, frequencies and names. Escenario 0 runs all
    ''' scenarios; any other value runs only that one. Per scenario it computes weighted point
    ''' losses, combines hazards per record, updates expected-loss fields in mvarRiesgoRAM,
    ''' accumulates per-unit totals and writes .aur rows.
    ''' </summary>
    Private Function EvaluaRiesgoTemporalidad(ByVal Id_expo As Integer, ByVal Iames() As Integer, _
                                            ByVal Escenario As Integer, ByVal CampoSE() As Integer, _
                                            ByVal CampoPrimaFisica As Integer, ByVal CampoPrimaHumana As Integer, _
                                            ByVal indexTemp As Integer, _
                                            ByRef Errores As ArrayList) As ResultadosAmenaza
        Dim NumEsc As Integer
        Dim NumReg As Integer
        Dim IAPrincipal As Integer 'quien hace el papel principal de la amenza
        IAPrincipal = Iames(1)

        NumEsc = Peligro(IAPrincipal).NumScenarios
        NumReg = UBound(mvarExpoRAM)
        Dim tope As Integer = UBound(Iames)

        Dim Resultados As New ResultadosAmenaza(NumEsc, NumReg)

        Dim inicioCiclo As Integer = 0
        Dim finCiclo As Integer = 0

        If Escenario = 0 Then
            inicioCiclo = 1
            finCiclo = NumEsc
        Else
            inicioCiclo = Escenario
            finCiclo = Escenario
        End If
        Dim HoraInicial As DateTime = DateTime.Now
        ' Per-unit accumulators restart each scenario with one entry per unit name. With no
        ' reduction polygon they stay empty.
        For IFE As Integer = inicioCiclo To finCiclo
            Dim AcumuladorF As New Hashtable
            Dim AcumulodorH As New Hashtable

            If Not Me.NombresEstados Is Nothing Then
                Dim auxEnum As System.Collections.IDictionaryEnumerator = Me.NombresEstados.GetEnumerator
                While auxEnum.MoveNext
                    Dim kv As DictionaryEntry = CType(auxEnum.Current, DictionaryEntry)
                    AcumuladorF.Add(kv.Key, New PerdidaColectiva)
                    AcumulodorH.Add(kv.Key, New PerdidaColectiva)
                End While
            End If

            ' The per-scenario result uses the principal hazard's frequency and name, with one
            ' slot per record.
            Dim resPorIE As New ResultadosEscenario(Peligro(IAPrincipal).Frequency(IFE), Peligro(IAPrincipal).ScenarioName(IFE), NumReg)
            'Solo establecer las perdidas sì existe valor
            Dim SolapamientoAmenaza As Boolean = False
            ' A scenario is read only if the exposure extent intersects the grid extent of at
            ' least one included hazard.
            For IAPuntual As Integer = 1 To tope
                Dim iame As Integer = Iames(IAPuntual)
                Dim SolAmtmp As Boolean = mvarExpo.Bounds.Intersects(Peligro(iame).GetOnlyScenarioGridHeader(IFE).ToBoundingBox())
                SolapamientoAmenaza = SolapamientoAmenaza Or SolAmtmp

            Next

            ' When nothing overlaps, records keep their current field values, and .aur rows are
            ' still written with the empty accumulators.
            If SolapamientoAmenaza Then

                For IAPuntual = 1 To tope
                    Dim iame As Integer = Iames(IAPuntual)
                    ' All included hazards load this scenario before any record is evaluated,
                    ' because intensities are then read from the current scenario.
                    Peligro(iame).ReadScenario(IFE)

                Next
                'Loop over the point shapefile
                RaiseEvent TerminoLeerRegistro(0)

                For noPuntos As Int32 = 1 To NumReg
                    'Si el punto ha sido evaluado
                    If CInt(mvarExpoRAM(noPuntos).Valor(0)) > 0 Then

                        ' Compact columns 1 and 2 are VALFIS and VALHUM, as fixed by
                        ' GeneraTablaDBFCompacto.
                        Dim VALFIS As Double = GetDouble(mvarExpoRAM(noPuntos).Valor(1))
                        Dim VALHUM As Double = GetDouble(mvarExpoRAM(noPuntos).Valor(2))

                        Dim VectorVulnerabilidad As VulnerabilityItem() = New VulnerabilityItem(tope) {}

                        ' Copies the vulnerability entry for this record's code. A hazard whose
                        ' code is not found stays Nothing and adds no loss.
                        For IAPuntual = 1 To tope

                            Dim iame As Integer = Iames(IAPuntual)                 'Identificador de la amenaza dentro de la estructura del proyecto
                            Dim lcodSE As String = Trim(CStr(mvarExpoRAM(noPuntos).Valor(CampoSE(IAPuntual))))

                            Dim autoind As VulnerabilityItem = Vulnerabilidad(iame).GetElemento(lcodSE)

                            If autoind IsNot Nothing Then

                                VectorVulnerabilidad(IAPuntual) = New VulnerabilityItem
                                VectorVulnerabilidad(IAPuntual).IgualaCon(autoind)

                            End If

                        Next

                        Dim PerdidasIndividualesPorIA() As PerdidaIndividualMultiple = New PerdidaIndividualMultiple(tope) {}  'Pérdidas individuales para cada amenaza

                        For IAPuntual = 1 To tope
                            Dim iame As Integer = Iames(IAPuntual)                 'Identificador de la amenaza dentro de la estructura del proyecto
                            'Recorrer cada amenaza

                            PerdidasIndividualesPorIA(IAPuntual) = New PerdidaIndividualMultiple
                            If Not VectorVulnerabilidad(IAPuntual) Is Nothing Then
                                Dim medInt As Integer = VectorVulnerabilidad(IAPuntual).IntensityMeasure

                                '-----Calcular las pérdidas individuales en áreas cubiertas por los multipuntos

                                Dim numMPts As Integer = mvarMultiPunto(noPuntos).NumPoints
                                ' A sample point outside the hazard grid, or with a NaN central
                                ' intensity, adds nothing.
                                For k As Integer = 1 To numMPts
                                    Dim ptActual As PerdidaIndividualMultiple = New PerdidaIndividualMultiple
                                    Dim ptPosic As PointType = mvarMultiPunto(noPuntos).GetPoint(k, 0)
                                    Dim wi As Double = ptPosic.z

                                    If Peligro(iame).CurrentScenarioGridHeader(medInt, 1).InsideGrid(ptPosic) Then
                                        Dim RVA As New RandomFunctions.VariableAleatoria
                                        ' Level 1 of the intensity measure is the central value
                                        ' and level 2 is the dispersion.
                                        RVA.Central = Peligro(iame).GetIntensidad(IFE, medInt, 1, ptPosic, Nothing)
                                        If Not Double.IsNaN(RVA.Central) Then
                                            RVA.Dispersion = Peligro(iame).GetIntensidad(IFE, medInt, 2, ptPosic, Nothing)
                                            RVA.Tipo = Peligro(iame).RandomVariableType
                                            ' Seismic central values are multiplied by a site
                                            ' amplification. It is found from intensity measure 1
                                            ' at the point and the period of the vulnerability's
                                            ' measure; outside all grids the factor is 1.
                                            If Peligro(iame).HazardType = TipoAmenaza.Sismo Then
                                                'Son tres puntos, 1, periodo fundamental
                                                '                 2, factor por efectos de sitio
                                                '                 3, generalidad de Coef_Sismo
                                                Dim RVAEfecSitio As New RandomFunctions.VariableAleatoria
                                                Dim amp_Sismico As Double = 1.0
                                                RVAEfecSitio.Central = Peligro(iame).GetIntensidad(IFE, 1, 1, ptPosic, Nothing)
                                                Dim ame As AMEParametrico = CType(Peligro(iame), AMEParametrico)

                                                Dim Tn As Double = ame.Periodos(medInt)
                                                amp_Sismico = GetSeismicAmplificationPeriodo(ptPosic, RVAEfecSitio.Central, Tn)

                                                RVA.Central *= amp_Sismico
                                            End If
                                            'Las Pérdidas Humana y Física
                                            Dim ValizFis As Double = VALFIS * wi
                                            Dim ValizHum As Double = VALHUM * wi
                                            ' CalPerBruta turns the intensity variable and the
                                            ' weighted values into the point's physical and human
                                            ' loss, and the points add up per hazard.
                                            ptActual = VectorVulnerabilidad(IAPuntual).CalPerBruta(RVA, ValizFis, ValizHum)
                                            'Las pérdidas multipunto
                                            PerdidasIndividualesPorIA(IAPuntual) += ptActual
                                        End If
                                    End If
                                Next
                            Else
                                'Caso en que la vulnerabildad no se ha definido, y por tanto la 
                                'exposición no tiene ningún efecto
                            End If
                        Next

                        Dim PerdidaIndividual As PerdidaIndividualMultiple
                        ' The losses of the included hazards are merged into one loss per record
                        ' by CombinaVariasAmenazas.
                        PerdidaIndividual = PerdidaIndividualMultiple.CombinaVariasAmenazas(PerdidasIndividualesPorIA)

                        resPorIE.AgregaPerdidaIndividual(PerdidaIndividual)


                        ' Records with a blank unit name are not accumulated. The stored unit
                        ' value is the accumulator's running expectation, so it holds this
                        ' scenario's total and is overwritten in the next scenario.
                        If CStr(UnidadRiesgo(noPuntos)) <> "" Then
                            Dim llave As String = VBUtils.Trim(CStr(UnidadRiesgo(noPuntos)))

                            Dim AF As PerdidaColectiva = CType(AcumuladorF.Item(llave), PerdidaColectiva)
                            Dim AH As PerdidaColectiva = CType(AcumulodorH.Item(llave), PerdidaColectiva)

                            AF.AgregaIndividual(PerdidaIndividual.Total)
                            AH.AgregaIndividual(PerdidaIndividual.Humana)

                            If mvar_CalEscenario = ClaseProyectoCapra.CalculandoEsc.EscFisico Then
                                mvar_P_ACUM_F(Id_expo).Item(llave) = AF.Esperanza
                                mvar_P_ACUM_H(Id_expo).Item(llave) = AH.Esperanza
                            End If
                            If mvar_CalEscenario = ClaseProyectoCapra.CalculandoEsc.EscHumana Then
                                mvar_P_ACUM_H(Id_expo).Item(llave) = AH.Esperanza
                            End If
                        End If

                        Dim primaTotal As New PrimaMultiple

                        primaTotal.AgregaIndividualMultiple(PerdidaIndividual)

                        ' In single-scenario mode the loss is divided by the frequency, so the
                        ' field update below, which multiplies by it, stores the scenario loss
                        ' itself. Example with loss 1,000 and frequency 0.002: all-scenario mode
                        ' adds 2 to PF_T, building a frequency-weighted sum; single-scenario mode
                        ' stores 500,000 in the scenario result and adds 1,000.
                        If Escenario <> 0 Then primaTotal = primaTotal * (1 / Peligro(IAPrincipal).currentScenarioFrequency)
                        resPorIE.SetEPEdificio(noPuntos, primaTotal, 1, 1)

                        'Actualizar el cálculo de la prima esperada
                        mvarRiesgoRAM(noPuntos).Valor(CampoPrimaFisica) = CDbl(mvarRiesgoRAM(noPuntos).Valor(CampoPrimaFisica)) + primaTotal.Total * Peligro(IAPrincipal).currentScenarioFrequency

                        If VALFIS > 0 Then
                            ' The relative value goes in the column right after PF_T, so this
                            ' relies on the field order from GeneraTablaDBFRiesgoTemporalidad.
                            ' Records with zero value keep 0 there.
                            mvarRiesgoRAM(noPuntos).Valor(CampoPrimaFisica + 1) = CDbl(mvarRiesgoRAM(noPuntos).Valor(CampoPrimaFisica)) / VALFIS
                        End If

                        mvarRiesgoRAM(noPuntos).Valor(CampoPrimaHumana) = CDbl(mvarRiesgoRAM(noPuntos).Valor(CampoPrimaHumana)) + (primaTotal.Humana * Peligro(IAPrincipal).currentScenarioFrequency)
                        If VALHUM > 0 Then
                            mvarRiesgoRAM(noPuntos).Valor(CampoPrimaHumana + 1) = CDbl(mvarRiesgoRAM(noPuntos).Valor(CampoPrimaHumana)) / VALHUM
                        End If

                    Else
                        'Requiere limpiar el punto donde no hizo evaluación
                        mvarRiesgoRAM(noPuntos).Valor(CampoPrimaFisica) = 0
                        mvarRiesgoRAM(noPuntos).Valor(CampoPrimaHumana) = 0
                    End If

                    ' Progress is raised every 500 records, and once more at 100 after the loop.
                    If noPuntos Mod 500 = 0 Then RaiseEvent TerminoLeerRegistro(noPuntos / NumReg * 100)
                Next

                RaiseEvent TerminoLeerRegistro(100)
            Else
            End If
            'Escritores por unidad de riesgo
            Select Case CalEscenario
                Case ClaseProyectoCapra.CalculandoEsc.EscFisico
                    Escribe_Perd_ArchivoUR(GuardarUR, AcumuladorF, IFE, IAPrincipal, indexTemp)
                    Escribe_Perd_ArchivoUR(GuardarUR_Hum, AcumulodorH, IFE, IAPrincipal, indexTemp)
                Case ClaseProyectoCapra.CalculandoEsc.EscTodos
                    Escribe_Perd_ArchivoUR(GuardarUR, AcumuladorF, IFE, IAPrincipal, indexTemp)
                    Escribe_Perd_ArchivoUR(GuardarUR_Hum, AcumulodorH, IFE, IAPrincipal, indexTemp)
                Case ClaseProyectoCapra.CalculandoEsc.EscHumana
                    Escribe_Perd_ArchivoUR(GuardarUR_Hum, AcumulodorH, IFE, IAPrincipal, indexTemp)

            End Select
            RaiseEvent TerminoLeerRegistro(100)

            ' Progress over the scenario range. Running scenarios 3 to 7, finishing scenario 5
            ' reports 3/5 = 60%.
            RaiseEvent TerminoEscenario((IFE - inicioCiclo + 1) / (finCiclo - inicioCiclo + 1) * 100)
            RaiseEvent Mensaje("Evaluando escenario " & IFE & " /" & finCiclo & "   (" & Math.Round(IFE / finCiclo * 100, 1) & "%)")

            Dim DifHoras As TimeSpan = DateTime.Now - HoraInicial
            ' Remaining time is the mean time per finished scenario times the scenarios left.
            Dim TiempoEstimado As Double = DifHoras.TotalSeconds / (IFE - inicioCiclo + 1) * (finCiclo - IFE)
            RaiseEvent MensajeTiempoRestante(TiempoEstimado)

            Resultados.AgregaEscenario(IFE, resPorIE)

            ' A stop request returns the results gathered so far, including this scenario.
            If mvar_DetenerEvaluacion Then Return Resultados
        Next

        Return Resultados

    End Function


    ''' <summary>
    ''' Writes one tab-separated row. It holds the temporality as two digits, then the scenario
    ''' number as five digits with its name, then its frequency. It then writes the expectation,
    ''' SumaSigma and SumaVar of each unit, in ListaSort order. Example start: 01, 00007  name,
    ''' 1.00000E-03.
    ''' </summary>
    Private Sub Escribe_Perd_ArchivoUR(ByVal Archivo As StreamWriter, ByVal Agrup As Hashtable, _
                                       ByVal I As Integer, _
                                       ByVal IPeligroBase As Integer, ByVal indexTemp As Integer)
        Dim cadTmp As String
        cadTmp = Format(I, "00000").ToString() & "  " & Peligro(IPeligroBase).ScenarioName(I)
        Archivo.Write(Format(indexTemp, "00").ToString() & VBUtils.vbTab)

        Archivo.Write(cadTmp & VBUtils.vbTab)
        Archivo.Write(Format(CType(Peligro(IPeligroBase), IAMEGeneral).Frequency(I), "0.00000E+00").ToString() & VBUtils.vbTab)

        Dim finName As String
        For Each finName In ListaSort
            Dim myPt As PerdidaColectiva = CType(Agrup.Item(finName), PerdidaColectiva)
            Archivo.Write(Format(myPt.Esperanza, "0.00000E+00").ToString() & VBUtils.vbTab)
            Archivo.Write(Format(myPt.SumaSigma, "0.00000E+00").ToString() & VBUtils.vbTab)
            Archivo.Write(Format(myPt.SumaVar, "0.00000E+00").ToString() & VBUtils.vbTab)
        Next


        Archivo.Write(VBUtils.vbCrLf)
    End Sub

    ''' <summary>
    ''' Writes the column titles and sets ListaSort from the unit names, which the row writer then
    ''' follows. It is called once per evaluated temporality, so the header repeats before each
    ''' temporality's rows.
    ''' </summary>
    Private Sub Escribe_Encabezados_ArchivoUR(ByVal Archivo As StreamWriter)

        Archivo.Write("Temporalidad" & VBUtils.vbTab)
        Archivo.Write("Escenario" & VBUtils.vbTab)
        Archivo.Write("Frecuencia" & VBUtils.vbTab)
        If Me.NombresEstados IsNot Nothing Then
            ListaSort = OrdenarListaPoligonosAgrupacion(Me.NombresEstados)
            Dim finName As String
            For Each finName In ListaSort
                Archivo.Write(finName & " E" & VBUtils.vbTab)
                Archivo.Write(finName & " S" & VBUtils.vbTab)
                Archivo.Write(finName & " V" & VBUtils.vbTab)
            Next

        End If

        Archivo.WriteLine("")

    End Sub


    ''' <summary>
    ''' Title lines of an .aur file, written once when ComputeRisk opens it.
    ''' </summary>
    Private Sub Abre_ArchivoUR(ByVal Archivo As StreamWriter, ByVal TipoPerdida As String)
        Archivo.WriteLine("Pérdidas " & TipoPerdida & " por Unidad de Riesgo")
        Archivo.WriteLine("No. de temporalidades:         " & NumTemporalidades)
        Archivo.WriteLine("Fecha       : " & DateTime.Now)
        Archivo.WriteLine("Hora        : " & TimeOfDay)

    End Sub

    ''' <summary>
    ''' Marked obsolete as an error, so calls to it no longer compile. It forwards to ComputeRisk.
    ''' </summary>
    <Obsolete("Está función debe sustituirse por ComputeRisk", True)> _
    Public Function ComputeRiskTemporalidad(ByVal TamMin As Double, Optional ByVal Escenario As Integer = 0) As ArrayList
        Return ComputeRisk(TamMin, Escenario)
    End Function


    ''' <summary>
    ''' Runs the whole evaluation and returns error messages. It opens a log in the application
    ''' folder, clears earlier risk maps, compacts temporalities and resets the stop flag. For each
    ''' active exposure it loads records, then stops on a stop request or a missing vulnerability.
    ''' It then creates a risk shapefile next to the project file (ending _Riesgo, or _Escenario_N
    ''' for one scenario), evaluates each selected temporality, and writes records and metadata.
    ''' Merged curves are built at the end.
    ''' </summary>
    Public Function ComputeRisk(ByVal TamMin As Double, Optional ByVal Escenario As Integer = 0) As ArrayList
        Dim ListaPoligono As New ArrayList
        Dim Errores As New ArrayList
        Dim NombRiesgo As String
        Dim TemporalidadesEncabezado(0) As DBFFieldDescriptor
        IFileLog = FreeFile()
        FileOpen(IFileLog, My.Application.Info.DirectoryPath _
            & "\CAPRA.log", OpenMode.Output, OpenAccess.Write)

        ' Emptied so each new risk map is appended at a known index, which WriteRiskMetadata uses.
        ReDim MapasRiesgo(0)
        ' Unused temporality columns are dropped before the result arrays and field layouts are
        ' sized.
        CompactaTemporalidad()
        DetenerEvaluacion = False
        ' Rows are indexed by one-based exposure and columns by temporality; inactive cells keep
        ' an empty result.
        Dim resultadosAmeTemp(NumArchivosExpo, NumTemporalidades) As ResultadosAmenaza


        'Inicializa las estructuras que van a acumular los resultados
        For k = 1 To NumArchivosExpo
            For j = 1 To NumTemporalidades
                resultadosAmeTemp(k, j) = New ResultadosAmenaza(0, 0)
            Next
        Next

        'Crea la estructura de la tabla compacta
        Dim TablaCamposCalculo As Hashtable

        TablaCamposCalculo = GeneraTablaDBFCompacto()

        PrintLine(IFileLog, "Inicio cálculo", TAB(50), Timer)
        RaiseEvent TerminoProcesarExposicion(0)


        For Id_expo = 1 To NumArchivosExpo
            If ExpoActiva(Id_expo) Then
                RaiseEvent TerminoLeerRegistro(0)
                RaiseEvent MensajeBarraTexto("Evaluando << Escenario: " & mvar_CalEscenario.ToString & " >>  << Exposición: " & Exposicion(Id_expo) & " >>")

                System.Windows.Forms.Application.DoEvents()
                RaiseEvent Mensaje("Leyendo archivo de exposición")

                System.Windows.Forms.Application.DoEvents()
                mvarExpo = New Shape()
                mvarExpo.OpenRead(Exposicion(Id_expo))

                Dim PrimaTotalizada As New LossFunctions.PrimaMultiple
                ' The exposure index is passed zero-based, matching ArchExpoEval and the
                ' accumulator arrays.
                ListaPoligono = CargaUnArchivoExpo(Id_expo - 1, TamMin, PrimaTotalizada)


                For c = 1 To ListaPoligono.Count
                    Errores.Add(ListaPoligono.Item(c - 1))
                Next
                If mvar_DetenerEvaluacion = True Then
                    FileClose(IFileLog)
                    mvarExpo.Close()
                    Return Errores
                End If
                ' Records lacking a vulnerability entry stop the run before any output is created
                ' for this file.
                If ErroresFV = True Then
                    FileClose(IFileLog)
                    mvarExpo.Close()
                    Return Errores
                End If
                PrintLine(IFileLog, "Cargo archivo Expo " & Id_expo, TAB(50), Timer)

                'Creación de los archivos de salida

                mvarRiesgo = New Shape()
                If Escenario = 0 Then
                    NombRiesgo = Path.GetDirectoryName(mvarFileName) & "\" & Path.GetFileNameWithoutExtension(Exposicion(Id_expo)) _
                        & "_Riesgo"
                Else
                    NombRiesgo = Path.GetDirectoryName(mvarFileName) & "\" & Path.GetFileNameWithoutExtension(Exposicion(Id_expo)) _
                        & "_Escenario_" & VBUtils.Trim(CStr(Escenario))
                End If

                ' The field layout depends on NumTemporalidades, so it must follow
                ' CompactaTemporalidad.
                TemporalidadesEncabezado = GeneraCamposDBFRiesgo(GeneraTablaDBFRiesgoTemporalidad)
                mvarRiesgo.OpenCreate(NombRiesgo, mvarExpo.ShapeType, TemporalidadesEncabezado)

                'Creación de los registros de la BD

                ReDim mvarRiesgoRAM(mvarExpo.NumRecords)

                ' Each output row starts with OID = record number, zero losses and the exposure's
                ' CLAVE_DEPE text, so the exposure shapefile needs a CLAVE_DEPE field.
                For i = 1 To mvarExpo.NumRecords
                    mvarRiesgoRAM(i) = New DBFRecord(True, mvarRiesgo.NumCampos)
                    mvarRiesgoRAM(i).Valor(1) = i
                    For j = 2 To mvarRiesgo.NumCampos
                        mvarRiesgoRAM(i).Valor(j) = 0
                    Next

                    'SE AÑADE EL DATO CLAVE_DEPE
                    Dim indClave As Integer = mvarExpo.GetFieldIndex("CLAVE_DEPE")
                    mvarExpo.LeeRecord(i, Nothing)
                    Dim cadena As String = CStr(mvarExpo.RecordDBF.Valor(indClave))
                    Dim indClaveRiesgo As Integer = mvarRiesgo.GetFieldIndex("CLAVE_DEPE")
                    mvarRiesgoRAM(i).Valor(indClaveRiesgo) = VBUtils.Trim(cadena)

                Next

                RaiseEvent Mensaje("Calculando riesgo")

                ' Per-unit table names are the exposure name plus the mode name (EscTodos,
                ' EscFisico, EscHumana) and a suffix, in the project folder. Physical mode also
                ' writes a human table named EscHumana.aur.
                NombRiesgo = Path.GetDirectoryName(mvarFileName) & "\" & Path.GetFileNameWithoutExtension(Exposicion(Id_expo))
                Select Case CalEscenario
                    Case ClaseProyectoCapra.CalculandoEsc.EscTodos
                        GuardarUR = New StreamWriter(NombRiesgo & CalEscenario.ToString & "_F.aur", False, System.Text.Encoding.Default)
                        Abre_ArchivoUR(GuardarUR, "FÍSICAS")
                        GuardarUR_Hum = New StreamWriter(NombRiesgo & CalEscenario.ToString & "_H.aur", False, System.Text.Encoding.Default)
                        Abre_ArchivoUR(GuardarUR_Hum, "HUMANAS")
                    Case ClaseProyectoCapra.CalculandoEsc.EscFisico
                        GuardarUR = New StreamWriter(NombRiesgo & CalEscenario.ToString & ".aur", False, System.Text.Encoding.Default)
                        Abre_ArchivoUR(GuardarUR, "FÍSICAS")
                        'También se calculan las pérdidas humanas en el escenario seleccionado
                        GuardarUR_Hum = New StreamWriter(NombRiesgo & "EscHumana.aur", False, System.Text.Encoding.Default)

                        Abre_ArchivoUR(GuardarUR_Hum, "HUMANAS")

                    Case ClaseProyectoCapra.CalculandoEsc.EscHumana
                        GuardarUR_Hum = New StreamWriter(NombRiesgo & CalEscenario.ToString & ".aur", False, System.Text.Encoding.Default)
                        Abre_ArchivoUR(GuardarUR_Hum, "HUMANAS")
                End Select

                RaiseEvent TerminoAmenaza(0)

                For T = 1 To NumTemporalidades
                    ' ActiveTempo 0 evaluates every temporality; otherwise only the chosen one is
                    ' evaluated.
                    If Me.ActiveTempo = 0 Or Me.ActiveTempo = T Then
                        resultadosAmeTemp(Id_expo, T).Activa = True

                        Select Case CalEscenario
                            Case ClaseProyectoCapra.CalculandoEsc.EscFisico
                                Escribe_Encabezados_ArchivoUR(GuardarUR)
                                Escribe_Encabezados_ArchivoUR(GuardarUR_Hum)
                            Case ClaseProyectoCapra.CalculandoEsc.EscTodos
                                Escribe_Encabezados_ArchivoUR(GuardarUR)
                                Escribe_Encabezados_ArchivoUR(GuardarUR_Hum)
                            Case ClaseProyectoCapra.CalculandoEsc.EscHumana
                                Escribe_Encabezados_ArchivoUR(GuardarUR_Hum)

                        End Select
                        resultadosAmeTemp(Id_expo, T) = EvaluaUnaTemporalidad(Id_expo - 1, T, TablaCamposCalculo, Escenario, Errores)
                    Else
                        resultadosAmeTemp(Id_expo, T).Activa = False
                    End If
                    RaiseEvent TerminoAmenaza(T / NumTemporalidades * 100)
                    ' On a stop request, the log, the writers and both shapefiles are closed and
                    ' the errors returned.
                    If mvar_DetenerEvaluacion = True Then
                        FileClose(IFileLog)
                        If GuardarUR IsNot Nothing Then GuardarUR.Close()
                        GuardarUR_Hum.Close()
                        mvarRiesgo.Close()
                        mvarExpo.Close()

                        Return Errores
                    End If

                Next

                If GuardarUR IsNot Nothing Then GuardarUR.Close()
                GuardarUR_Hum.Close()

                RaiseEvent Mensaje("Escribiendo archivo de riesgo " & Id_expo)
                System.Windows.Forms.Application.DoEvents()


                ' Geometry is copied record by record from the exposure, so output records match
                ' exposure records one to one.
                For i = 1 To mvarExpo.NumRecords
                    Me.mvarExpo.LeeRecordSHP(i)
                    Me.mvarRiesgo.AddRecord(mvarRiesgoRAM(i), Me.mvarExpo.RecordSHP)
                    RaiseEvent TerminoEscribirRegistroRiesgo(i / mvarExpo.NumRecords * 100)
                Next

                ' The risk map is registered before closing; its path is what WriteRiskMetadata
                ' reopens.
                AddMapaRiesgo(mvarRiesgo.FileName)
                mvarRiesgo.Close()
                mvarExpo.Close()
                PrintLine(IFileLog, "Escribo archivo de riesgo " & Id_expo, TAB(50), Timer)

                ' The map just added is the last one, so NumArchivosRiesgo is its index. The
                ' analysis type is Probabilista, or Escenario N for a single scenario.
                Errores.AddRange(Me.WriteRiskMetadata(NumArchivosRiesgo, IIf(Escenario = 0, "Probabilista", "Escenario " & Escenario).ToString))
            End If
            RaiseEvent TerminoProcesarExposicion(Id_expo / NumArchivosExpo * 100)

        Next
        RaiseEvent Mensaje("Cálculo terminado")
        PrintLine(IFileLog, "Cálculo terminado ", TAB(50), Timer)
        FileClose(IFileLog)

        ' Runs after all exposures, merging their per-temporality results.
        CalculaResultadosGeneralesTempo(resultadosAmeTemp)
        Return Errores

    End Function

    ''' <summary>
    ''' Returns the table's keys as a sorted list.
    ''' </summary>
    Private Function OrdenarListaPoligonosAgrupacion(ByVal Nombres As Hashtable) As ArrayList
        Dim ListaPolig As New ArrayList
        Dim InvEnum As System.Collections.IDictionaryEnumerator
        InvEnum = Nombres.GetEnumerator
        While InvEnum.MoveNext
            Dim kv As DictionaryEntry = CType(InvEnum.Current, DictionaryEntry)
            ListaPolig.Add(kv.Key)
        End While
        ListaPolig.Sort()

        Return ListaPolig

    End Function

    ''' <summary>
    ''' Evaluates one temporality of one exposure. If ValidarTemporalidad reports errors, they are
    ''' added to errores and an empty result with zero scenarios is returned. Otherwise it builds
    ''' one-based arrays of included hazard indices and their SE_ column positions in the compact
    ''' table. It then finds the PF_T and PH_T columns of the output shapefile and runs
    ''' EvaluaRiesgoTemporalidad.
    ''' </summary>
    Private Function EvaluaUnaTemporalidad(ByVal Id_Expo As Integer, ByVal indexTemp As Integer, ByVal TablaCampos As Hashtable, ByVal Escenario As Integer, ByRef errores As ArrayList) As LossFunctions.ResultadosAmenaza
        Dim Salida As New LossFunctions.ResultadosAmenaza(0, 0)
        Dim erroresTemp As ArrayList = ValidarTemporalidad(indexTemp)
        If erroresTemp.Count = 0 Then
            Dim iamenazas(0) As Integer
            Dim indicesSE(0) As Integer
            Dim contademe As Integer = 0
            'Crear el vector de amenazas incluidas
            For IAme As Integer = 1 To NumAmenazas
                'Verificar si la amenaza está incluida.
                If Temporalidad(IAme, indexTemp) And Peligro(IAme).Active Then

                    contademe += 1
                    ReDim Preserve iamenazas(contademe)
                    ReDim Preserve indicesSE(contademe)
                    iamenazas(contademe) = IAme
                    indicesSE(contademe) = CInt(TablaCampos.Item("SE_" & Me.DBHazardName(CType(Peligro(IAme), IAMEGeneral).HazardType)))

                End If
            Next

            RaiseEvent Mensaje("Calculando riesgo para temporalidad " & indexTemp)
            System.Windows.Forms.Application.DoEvents()

            Dim CampoPrimaFisica, CampoPrimaHumana As Integer
            CampoPrimaFisica = mvarRiesgo.GetFieldIndex("PF_T" & indexTemp)
            CampoPrimaHumana = mvarRiesgo.GetFieldIndex("PH_T" & indexTemp)

            Salida = EvaluaRiesgoTemporalidad(Id_Expo, iamenazas, Escenario, indicesSE, CampoPrimaFisica, CampoPrimaHumana, indexTemp, errores)
            PrintLine(IFileLog, "Evalúo temporalidad " & indexTemp, TAB(50), Timer)

            If mvar_DetenerEvaluacion = True Then Return Salida
        Else
            errores.AddRange(erroresTemp)
            PrintLine(IFileLog, "Errores en la temporalidad " & indexTemp, TAB(50), Timer)

        End If

        Return Salida

    End Function


    ''' <summary>
    ''' Values of 0 or less, or above NumTemporalidades, are stored as 0, meaning all temporalities.
    ''' The check uses the temporality count at the moment of assignment.
    ''' </summary>
    Public Property ActiveTempo() As Integer
        Get
            Return mvarActiveTempo
        End Get
        Set(ByVal value As Integer)
            If Not value > 0 Then
                mvarActiveTempo = 0
            Else
                If value > Me.NumTemporalidades Then
                    mvarActiveTempo = 0
                Else
                    mvarActiveTempo = value
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Short name used after SE_ in exposure field names; any type not listed throws.
    ''' </summary>
    Public ReadOnly Property DBHazardName(ByVal tipo As TipoAmenaza) As String
        Get
            Select Case tipo
                Case TipoAmenaza.Sismo
                    Return "SISMO"
                Case TipoAmenaza.Viento
                    Return "VIENTO"
                Case TipoAmenaza.Deslizamiento
                    Return "DESLIZ"
                Case TipoAmenaza.MareaDeTormenta
                    Return "MAREA"
                Case TipoAmenaza.LluviaNoHuracanada
                    Return "LLUVIAN"
                Case TipoAmenaza.LluviaHuracanada
                    Return "LLUVIAH"
                Case TipoAmenaza.VolcánCenizas
                    Return "VOLCANC"
                Case TipoAmenaza.Tsunami
                    Return "TSUNAMI"
                Case TipoAmenaza.DeslizamientoSismo
                    Return "DESLIZS"
                Case TipoAmenaza.DeslizamientoLluvia
                    Return "DESLIZL"
                Case TipoAmenaza.Inundación
                    Return "INUNDA"
                Case TipoAmenaza.Socavación
                    Return "SOCAVA"
                Case TipoAmenaza.VolcánLava
                    Return "VOLCANL"
                Case TipoAmenaza.VolcánFlujos
                    Return "VOLCANF"
                Case TipoAmenaza.Otros
                    Return "OTROS"
                Case Else
                    Throw New System.IndexOutOfRangeException("Clave de amenaza fuera de rango (desde DBHAzardName)")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Throws for hazard numbers outside 1 to NumAmenazas.
    ''' </summary>
    Public ReadOnly Property Temporalidades(ByVal numAmenaza As Integer) As Temporalidad
        Get
            If Not (numAmenaza > 0 And numAmenaza <= NumAmenazas) Then
                Throw New System.IndexOutOfRangeException("Se ha tratado de recuperar la temporalidad asociada a una amenaza que no existe")
            End If

            Return mvarTemporalidades(numAmenaza)
        End Get
    End Property

    ''' <summary>
    ''' Returns False for any temporality past this hazard's list, so lists of unequal length behave
    ''' as if padded with False.
    ''' </summary>
    Public ReadOnly Property Temporalidad(ByVal numAmenaza As Integer, ByVal numTemporalidad As Integer) As Boolean
        Get
            If Not (numAmenaza > 0 And numAmenaza <= NumAmenazas) Then
                Throw New System.IndexOutOfRangeException("Se ha tratado de recuperar la temporalidad asociada a una amenaza que no existe")
            End If

            If numTemporalidad > mvarTemporalidades(numAmenaza).Count Then Return False
            Return mvarTemporalidades(numAmenaza)(numTemporalidad)
        End Get
    End Property

    ''' <summary>
    ''' Largest list length over all hazards, or 0 when the array has not been created.
    ''' </summary>
    Public ReadOnly Property NumTemporalidades() As Integer
        Get
            If mvarTemporalidades Is Nothing Then Return 0
            Dim maxNumTemp As Integer = 0
            For amenaza As Integer = 1 To NumAmenazas
                maxNumTemp = Math.Max(mvarTemporalidades(amenaza).Count, maxNumTemp)
            Next
            Return maxNumTemp
        End Get
    End Property

    Public ReadOnly Property PoligonoReductor() As String
        Get
            PoligonoReductor = mvarNombrePolReductor
        End Get
    End Property
    ''' <summary>
    ''' Like the other Num properties, counts exclude slot 0: UBound is the count, and an array
    ''' sized (0) reports 0.
    ''' </summary>
    Public ReadOnly Property NumMicroZonasSismicas() As Integer
        Get
            If MicroZona Is Nothing Then
                NumMicroZonasSismicas = 0
            Else
                NumMicroZonasSismicas = UBound(MicroZona)
            End If
        End Get
    End Property
    Public ReadOnly Property NumVulnera() As Integer
        Get
            If Vulnerabilidad Is Nothing Then
                NumVulnera = 0
            Else
                NumVulnera = UBound(Vulnerabilidad)
            End If
        End Get
    End Property
    Public ReadOnly Property NumAmenazas() As Integer
        Get
            If Peligro Is Nothing Then
                NumAmenazas = 0
            Else
                NumAmenazas = UBound(Peligro)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Exposure count is UBound(Exposicion). ExpoActiva must be at least as long, which AddExpo
    ''' keeps.
    ''' </summary>
    Public ReadOnly Property NumArchivosExpo() As Integer
        Get
            If Exposicion Is Nothing Then
                NumArchivosExpo = 0
            Else
                NumArchivosExpo = UBound(Exposicion)
            End If
        End Get
    End Property
    Public ReadOnly Property NumArchivosRiesgo() As Integer
        Get
            If MapasRiesgo Is Nothing Then
                NumArchivosRiesgo = 0
            Else
                NumArchivosRiesgo = UBound(MapasRiesgo)
            End If
        End Get
    End Property
    Public ReadOnly Property NumMapasVectoriales() As Integer
        Get
            If MapasBaseVect Is Nothing Then
                NumMapasVectoriales = 0
            Else
                NumMapasVectoriales = UBound(MapasBaseVect)
            End If
        End Get
    End Property
    Public ReadOnly Property NumMapasRaster() As Integer
        Get
            If MapasBaseRast Is Nothing Then
                NumMapasRaster = 0
            Else
                NumMapasRaster = UBound(MapasBaseRast)
            End If
        End Get
    End Property
    Public Property FileName() As String
        Get
            FileName = mvarFileName
        End Get
        Set(ByVal Value As String)
            mvarFileName = Value
        End Set
    End Property

    Public ReadOnly Property ResultadosRiesgo() As ResultadosCapra
        Get
            Return Resultados
        End Get
    End Property

#Region "Propiedades de CAPRAGIS 2.0"


    ''' <summary>
    ''' Polled by the loading and evaluation loops; ComputeRisk resets it to False at start.
    ''' </summary>
    Public Property DetenerEvaluacion() As Boolean
        Get
            Return mvar_DetenerEvaluacion
        End Get
        Set(ByVal Value As Boolean)
            mvar_DetenerEvaluacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Result paths stored per exposure in Path_Resulatos. Lee reads them in the order risk,
    ''' physical scenario, human scenario, and SaveData writes the same order.
    ''' </summary>
    Public Structure Path_Res
        Dim Path_Res_Riesgo As String
        Dim Path_Res_EscenarioHUM As String
        Dim Path_Res_EscenarioFIS As String
    End Structure

    Public Property Path_Resulatos() As Hashtable
        Get
            Return mvar_Path_Resulatos
        End Get
        Set(ByVal Value As Hashtable)
            mvar_Path_Resulatos = Value
        End Set
    End Property

    Public Property CalEscenario() As ClaseProyectoCapra.CalculandoEsc
        Get
            Return mvar_CalEscenario
        End Get
        Set(ByVal Value As ClaseProyectoCapra.CalculandoEsc)
            mvar_CalEscenario = Value
        End Set
    End Property

    ''' <summary>
    ''' EscTodos writes both per-unit tables with _F and _H suffixes. EscFisico writes a physical
    ''' and a human table and keeps both unit totals. EscHumana writes and keeps only human values.
    ''' </summary>
    Public Enum CalculandoEsc
        EscTodos = 0
        EscFisico = 1
        EscHumana = 2
    End Enum

    Public Property TipoCalculo() As Tipo_Calculo
        Get
            Return mvar_TipoCalculo
        End Get
        Set(ByVal Value As ClaseProyectoCapra.Tipo_Calculo)
            mvar_TipoCalculo = Value
        End Set
    End Property


    ''' <summary>
    ''' Saved and read as its integer value after the TIPO_CALCULO keyword.
    ''' </summary>
    Public Enum Tipo_Calculo

        Ninguno = 0
        Completo = 1
        Escenario = 2

    End Enum

    ''' <summary>
    ''' Defaults to NOM_MUN and must name a field of the reduction polygons.
    ''' </summary>
    Public Property NomCampoUR() As String
        Get
            Return mvar_NomCampoUR
        End Get
        Set(ByVal Value As String)
            mvar_NomCampoUR = Value
        End Set
    End Property

    Public Property ErroresFV() As Boolean
        Get
            Return mvar_ErroresFV
        End Get
        Set(ByVal Value As Boolean)
            mvar_ErroresFV = Value
        End Set
    End Property

    ''' <summary>
    ''' The index is zero-based by exposure; the arrays grow only in physical- and human-scenario
    ''' modes.
    ''' </summary>
    Public Property P_ACUM_F(ByVal Index As Integer) As Hashtable
        Get
            Return mvar_P_ACUM_F(Index)
        End Get
        Set(ByVal Value As Hashtable)
            mvar_P_ACUM_F(Index) = Value
        End Set
    End Property

    Public Property P_ACUM_H(ByVal Index As Integer) As Hashtable
        Get
            Return mvar_P_ACUM_H(Index)
        End Get
        Set(ByVal Value As Hashtable)
            mvar_P_ACUM_H(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Sums the stored unit values of every exposure. It starts from a copy of the unit-name table,
    ''' whose values are Nothing and become 0 through CDbl. For each unit it adds mvar_P_ACUM_F(0)
    ''' through mvar_P_ACUM_F(NumArchivosExpo − 1), so a table must exist for every exposure index.
    ''' </summary>
    Public ReadOnly Property P_ACUM_FIS_Suma() As Hashtable
        Get
            Dim HT As New Hashtable
            HT = CopiaProfunda.CopiaProfunda.SuperClon(Of Hashtable)(Me.NombresEstados)
            Dim InvEnum As System.Collections.IDictionaryEnumerator
            InvEnum = NombresEstados.GetEnumerator
            While InvEnum.MoveNext
                Dim kv As DictionaryEntry = CType(InvEnum.Current, DictionaryEntry)
                For i As Integer = 1 To NumArchivosExpo
                    HT.Item(kv.Key) = CDbl(HT.Item(kv.Key)) + CDbl(mvar_P_ACUM_F(i - 1).Item(kv.Key))
                Next
            End While
            Return HT
        End Get
    End Property

    ''' <summary>
    ''' Human counterpart of P_ACUM_FIS_Suma, summing mvar_P_ACUM_H over every exposure index.
    ''' </summary>
    Public ReadOnly Property P_ACUM_HUM_Suma() As Hashtable
        Get
            Dim HT As New Hashtable
            HT = CopiaProfunda.CopiaProfunda.SuperClon(Of Hashtable)(Me.NombresEstados)
            Dim InvEnum As System.Collections.IDictionaryEnumerator
            InvEnum = NombresEstados.GetEnumerator
            While InvEnum.MoveNext
                Dim kv As DictionaryEntry = CType(InvEnum.Current, DictionaryEntry)
                For i As Integer = 1 To NumArchivosExpo
                    HT.Item(kv.Key) = CDbl(HT.Item(kv.Key)) + CDbl(mvar_P_ACUM_H(i - 1).Item(kv.Key))
                Next
            End While
            Return HT
        End Get
    End Property

    ''' <summary>
    ''' Assigns a record to the risk unit holding the largest share of its sample-point weight.
    ''' Points outside every region polygon are ignored, and a blank string means none matched. A
    ''' unit replaces the leader only with a strictly larger total, so ties keep the earlier one.
    ''' Example: weight 0.5 in B, then 0.3 and 0.2 in A; A reaches 0.5, not more than B's 0.5, so B
    ''' is returned.
    ''' </summary>
    Private Function AsignaPoligono(ByVal Puntos As ObjectSubdivision, ByVal Region As claseRegion, ByVal Index_UR As Integer) As String
        Dim Pol_UR As New Hashtable
        Dim MaxValue As String
        Dim Maximo As Double
        MaxValue = ""
        Maximo = 0
        For j As Integer = 1 To Puntos.NumPoints
            If Not Puntos.Point(j).Posicion Is Nothing Then
                Dim Atributo As DBFRecord = Region.SacaAtributo(Puntos.Point(j).Posicion)
                If Not Atributo Is Nothing Then
                    Dim Valor As String

                    Valor = CStr(Atributo.Valor(Index_UR)).Trim
                    If Pol_UR.Contains(Valor) Then
                        Pol_UR.Item(Valor) = CDbl(Pol_UR.Item(Valor)) + Puntos.Point(j).Peso
                    Else
                        Pol_UR.Add(Valor, Puntos.Point(j).Peso)
                    End If

                    If CDbl(Pol_UR.Item(Valor)) > Maximo Then
                        Maximo = CDbl(Pol_UR.Item(Valor))
                        MaxValue = Valor
                    End If

                End If
            End If
        Next

        Return MaxValue

    End Function


#End Region

End Class
