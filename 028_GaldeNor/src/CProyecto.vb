' Loads a project's saved results from an OLE DB database file into private arrays and fields, and
' writes them back. cargarProyecto reads each table in turn and sizes the per-hazard arrays from
' stored counts. cargarArchivosPerdidasPeligro then fills those arrays from zipped binary blobs,
' and the stored SQM blob is written to a temp file. guardarProyecto works in the other direction:
' it adds one row per array element and zips each per-hazard array back into
' TB_ArchEsceRetTotalFrec. The methods share objConn, custDA (the adapter of the most recent
' ObtenerDS call) and nomTablaArch/nomCampoArch (read by the blob insert/update helpers). For this
' reason, obtenerDataSetTabla for a table must run right before guardarDatos on that same table.
Imports GaldeNor.modTiposComunes
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Holds one project's state between cargarProyecto and guardarProyecto. Callers set sRutaProyecto
''' first, because both entry points open the connection from it. Results are then read or replaced
''' through the public properties at the end of the class.
''' </summary>
Public Class CProyecto

#Region "Propiedades"

#Region "Variables_G"


    ''' <summary>
    ''' Each name is used both in "SELECT * FROM" and as the DataSet table name, so it must match a
    ''' table in the project file exactly.
    ''' </summary>
    Private Const sTBPerdidaPeligro As String = "TBPerdidaPeligro" '13
    Private Const sTBPMLOrigen As String = "TBPMLOrigen" '17
    Private Const sTBDatosAdicionales As String = "TBDatosAdicionales" '18
    Private Const sTBTR As String = "TBTR" '19
    Private Const sTBBanderaPeligros As String = "TBBanderaPeligros" '20
    Private Const sTBArchSqm As String = "TBArchSqm" ' 21
    Private Const sTBDatosGenerales As String = "TBDatosGenerales" ' 22
    Private Const sTBArregloRetencionLimites As String = "TBArregloRetencionLimites" ' 23
    ''' <summary>
    ''' The plain error and warning tables are the ones guardarErrores and guardarAdvertencias write
    ''' to. The _Ing names are read instead by cargarProyecto when ObtenerCultura returns "en".
    ''' </summary>
    Private Const sTBErrores As String = "TBErrores"
    Private Const sTBAdvertencias As String = "TBAdvertencias"

    Private Const sTBErrores_Ing As String = "TBErrores_Ing"
    Private Const sTBAdvertencias_Ing As String = "TBAdvertencias_Ing"


    Private Const sTBEvalEscenarios As String = "TBEvalEscenarios" '
    ''' <summary>
    ''' When sTipoEval equals this value, cargarProyecto reads TBEvalEscenarios and guardarProyecto
    ''' adds a row to it. Any other value skips that table in both directions.
    ''' </summary>
    Public Const sEvalEscenarios As String = "EvalEscenarios"

    'Dirección del archivo del SQM que está en disco
    Public sRutaProyecto As String
    Public sERNFTSE_sqm As String

    'Fecha de corte del proyecto
    Public FechaCorte As String

    'Propiedades que existen en la base de datos de los proyectos
    Private ArregloRetencion As Double()
    ''' <summary>
    ''' ArregloRetencion and ArregloLimites are parallel arrays whose element 0 is left unused.
    ''' Loading fills them from index 1, and saving reads them from index 1.
    ''' </summary>
    Private ArregloLimites As Double()
    Private Val_Aseg_Total_G As Double
    Private Val_Indem_Ret_G As Double
    Private Indem_Ret_PC_G As Double
    ''' <summary>
    ''' Each element keeps the stored counts for its scenario arrays. Its EsceRetenido, EsceTotal
    ''' and Frec arrays are sized in cargarProyecto and filled from zipped blobs in
    ''' cargarArchivosPerdidasPeligro.
    ''' </summary>
    Private PerdidaPeligro_G() As RES_PEL
    Private TR_G() As Double
    Private PML_G() As TIPO_PRIMAS

    Private BanPel_G() As Boolean

    ''' <summary>
    ''' Set to Nothing when loading the table fails. guardarErrores and guardarAdvertencias then
    ''' have nothing to write and return at once.
    ''' </summary>
    Private TBErrores_G As DataTable
    Private TBAdvertencias_G As DataTable

    'Objetos de conexión con la base de datos
    Private objConn As OleDb.OleDbConnection


    'password Base de datos
    Private pwdBD As String

    ' Este es creado para cargar el DATASET con los relativos cambios que se han hecho desde la ultima vez que sea sido cargado
    Private custDA As OleDb.OleDbDataAdapter

    'Nombre de la tabla que se va a manipular
    Private nomTablaArch As String

    'Columna donde se va a hacer uso
    Private nomCampoArch As String

    'Ruta de la carpeta para la "Cartera Seleccionada". Independientes
    Private sRutaCarteraIndep As String

    'Ruta de la carpeta para la "Cartera Seleccionada". Independientes
    Private sRutaCarteraIndep2 As String

    'Ruta de la carpeta para la "Cartera Seleccionada". Colectividad
    Private sRutaCarteraColect As String

    'Ruta de la carpeta para la "Cartera Seleccionada". Colectividad
    Private sRutaCarteraColect2 As String
    Private sTipoEval As String
    Private sPeligroHistorico As String
    Private sEsenarioHistorico As String
    Private dblPPAnualTotal As Double
    Private dblPPAnualRetenida As Double

    ''' <summary>
    ''' Keyed by column name. Each entry records whether an optional TBDatosGenerales column is
    ''' present, so reading it cannot fail on files whose table lacks that column.
    ''' </summary>
    Private CamposExiste As Hashtable
    Private Const Tipo_Eval As String = ("TipoEval")

    ''' <summary>
    ''' Stored by value in CamposExiste, so changing a copy taken out of the table does not update
    ''' the entry. verificarCampoExisteDatosGenerales therefore builds a new table instead of
    ''' editing in place.
    ''' </summary>
    Public Structure ExisteCampo
        Public NombreCampo As String
        Public Existe As Boolean
    End Structure

    ''' <summary>
    ''' Seeds the map with TipoEval marked as absent. This must run before
    ''' verificarCampoExisteDatosGenerales, which only checks entries already in the map.
    ''' </summary>
    Private Sub initCamposExiste()
        Dim mTemp As ExisteCampo
        CamposExiste = New Hashtable

        mTemp = New ExisteCampo
        mTemp.NombreCampo = Tipo_Eval
        mTemp.Existe = False
        CamposExiste.Add(Tipo_Eval, mTemp)

    End Sub

#End Region

#End Region

#Region "Carga de proyecto y guarda de proyecto"

    ''' <summary>
    ''' Reads every project table into the fields in a fixed order and returns True. Any failure is
    ''' rethrown with the prefix 13020, and fields already loaded before the failure keep their new
    ''' values.
    ''' </summary>
    Public Function cargarProyecto() As Boolean


        Try

            initCamposExiste()


            Dim dataRowGenerales As DataRow
            Dim dataRowArchivo As DataRow = Nothing
            Dim NumRegistros As Integer = 0

            'verifica que el objeto este abierto
            abrirConexion()

            Dim dataSetArchivos As DataSet
            Dim dataSetBanderaPeligro As DataSet
            Dim dataSetDatosAdicionales As DataSet
            Dim dataSetArregloRetencionLimites As DataSet

            Dim dataSetDatosGenerales As DataSet

            Dim dataSetEvalEscenarios As DataSet

            Dim dtaTableArchivos As DataTable
            Dim dtaTableDERES As DataTable
            Dim dtaTableBanderaPeligro As DataTable
            Dim dtaTableDatosAdicionales As DataTable
            Dim dtaTableArchSqm As DataTable
            Dim dtaTableDatosGenerales As DataTable
            Dim dtaTableArregloRetencionLimites As DataTable

            Dim dtaTableEvalEscenarios As DataTable

            'Columnas donde se gestiona
            Dim nomTablaErrores As String
            Dim nomTablaAdvertencias As String

            Dim i As Integer = 0

            ' TBPerdidaPeligro must have at least one row. An empty table stops the load here,
            ' before any array is sized.
            dataSetArchivos = obtenerDataSetTabla(sTBPerdidaPeligro)
            dtaTableDERES = dataSetArchivos.Tables(sTBPerdidaPeligro)
            If (dtaTableDERES.Rows.Count <= 0) Then _
            Throw New Exception("(021) Table Name: TBPerdidaPeligro Rows Count is Cero.")

            ' The array gets one element fewer than the table has rows, so the last row is not
            ' loaded. For example, 5 rows give ReDim(3), indices 0 to 3; 1 row gives ReDim(-1), an
            ' empty array.
            ReDim PerdidaPeligro_G(dtaTableDERES.Rows.Count - 2)

            i = 1

            For x As Integer = 0 To dtaTableDERES.Rows.Count - 2

                dataRowArchivo = dtaTableDERES.Rows(x)

                PerdidaPeligro_G(x).PPAnual.Retenida = dataRowArchivo.Item("PPAnualRet")
                PerdidaPeligro_G(x).PPAnual.Total = dataRowArchivo.Item("PPAnualTot")

                PerdidaPeligro_G(x).PPDevengada.Retenida = dataRowArchivo.Item("PPDevengadaRet")
                PerdidaPeligro_G(x).PPDevengada.Total = dataRowArchivo.Item("PPDevengadaTot")

                PerdidaPeligro_G(x).PPNodevengada.Retenida = dataRowArchivo.Item("PPNodevengadaRet")
                PerdidaPeligro_G(x).PPNodevengada.Total = dataRowArchivo.Item("PPNodevengadaTot")

                PerdidaPeligro_G(x).NESC = dataRowArchivo.Item("NESC")

                ' Each stored count sizes its array, or leaves it Nothing when the count is zero
                ' or negative. For example, NumEsceRetenido = 10 gives ReDim(9), indices 0 to 9.
                ' These sizes must be set before cargarArchivosPerdidasPeligro writes into the
                ' arrays by index.
                NumRegistros = dataRowArchivo.Item("NumEsceRetenido")
                If (NumRegistros <= 0) Then PerdidaPeligro_G(x).EsceRetenido = Nothing Else ReDim PerdidaPeligro_G(x).EsceRetenido(NumRegistros - 1)

                NumRegistros = dataRowArchivo.Item("NumEsceTotal")
                If (NumRegistros <= 0) Then PerdidaPeligro_G(x).EsceTotal = Nothing Else ReDim PerdidaPeligro_G(x).EsceTotal(NumRegistros - 1)

                NumRegistros = dataRowArchivo.Item("NumFrec")
                If (NumRegistros <= 0) Then PerdidaPeligro_G(x).Frec = Nothing Else ReDim PerdidaPeligro_G(x).Frec(NumRegistros - 1)

            Next

            ' Fills the arrays sized just above from the blob table. It must run after the sizing
            ' loop because it writes up to index NESC - 1 of each array.
            cargarArchivosPerdidasPeligro()

            ' Se cargan errores
            i = 2
            ' The two-letter culture code picks the English-language error table when the code is
            ' "en", and the other table otherwise.
            If (ObtenerCultura() = "en") Then
                nomTablaErrores = sTBErrores_Ing
            Else
                nomTablaErrores = sTBErrores
            End If
            cargarErrores(nomTablaErrores)

            ' Se cargan advertencias
            i = 3
            If (ObtenerCultura() = "en") Then
                nomTablaAdvertencias = sTBAdvertencias_Ing
            Else
                nomTablaAdvertencias = sTBAdvertencias
            End If
            cargarAdvertencias(nomTablaAdvertencias)

            dataRowArchivo = Nothing
            dataSetArchivos = obtenerDataSetTabla(sTBArchSqm)
            dtaTableArchSqm = dataSetArchivos.Tables(sTBArchSqm)

            If (Not dtaTableArchSqm Is Nothing) Then

                ' The file has a fixed name in the temp folder and is deleted first. That way a
                ' copy left by an earlier load does not remain when the table has no rows.
                Dim nomArcWeltezoSqm As String = Path.Combine(Path.GetTempPath, "ERNFTSE.sqm")
                If File.Exists(nomArcWeltezoSqm) Then File.Delete(nomArcWeltezoSqm)

                Dim byteImagen As Byte()
                ' Only the first row's ERNFTSE bytes are written out. FileMode.Create truncates
                ' any existing file.
                If (dtaTableArchSqm.Rows.Count > 0) Then
                    dataRowArchivo = dtaTableArchSqm.Rows(0)
                    byteImagen = dataRowArchivo.Item("ERNFTSE")
                    Dim binWriter As New BinaryWriter(File.Open(nomArcWeltezoSqm, FileMode.Create))
                    binWriter.Write(byteImagen)
                    binWriter.Close()

                End If

            End If

            dataRowArchivo = Nothing
            dataSetDatosGenerales = obtenerDataSetTabla(sTBDatosGenerales)

            ' ''@Note : Verifica la existencia de los campos de la tabla.
            dtaTableDatosGenerales = dataSetDatosGenerales.Tables(sTBDatosGenerales)

            ' Must run before the TipoEval field is read below. It records whether the column
            ' exists, so older files without it give an empty sTipoEval instead of an error.
            verificarCampoExisteDatosGenerales(dtaTableDatosGenerales)

            If (Not dtaTableDatosGenerales Is Nothing) Then

                ' FechaCorte is cleared only when the table was returned. The folder paths below
                ' change only when a row exists, so with no rows they keep their previous values.
                FechaCorte = ""

                If (dtaTableDatosGenerales.Rows.Count > 0) Then

                    dataRowGenerales = dtaTableDatosGenerales.Rows(0)
                    sRutaCarteraIndep = dataRowGenerales.Item("RutaCarteraIndep")
                    sRutaCarteraIndep2 = dataRowGenerales.Item("RutaCarteraIndep2")

                    sRutaCarteraColect = dataRowGenerales.Item("RutaCarteraColect")
                    sRutaCarteraColect2 = dataRowGenerales.Item("RutaCarteraColect2")

                    FechaCorte = dataRowGenerales.Item("FechaCorte")

                    '
                    ' Verifica que el dato exista, en caso de no exitir lo integra con un valor fijo.
                    '
                    Dim _exist As ExisteCampo = CType(CamposExiste.Item(Tipo_Eval), ExisteCampo)
                    ' The flag comes from the map rebuilt by verificarCampoExisteDatosGenerales,
                    ' not from the row itself.
                    If (_exist.Existe) Then
                        sTipoEval = dataRowGenerales.Item(Tipo_Eval)
                    Else
                        sTipoEval = ""
                    End If

                End If
            End If

            ' sTipoEval stays unchanged from earlier use when TBDatosGenerales has no rows, so the
            ' scenario table is read only after a row named the scenario type.
            If (sTipoEval = sEvalEscenarios) Then

                dataRowArchivo = Nothing
                dataSetEvalEscenarios = obtenerDataSetTabla(sTBEvalEscenarios)
                dtaTableEvalEscenarios = dataSetEvalEscenarios.Tables(sTBEvalEscenarios)

                ' With no table or no row, the scenario fields keep whatever values they already
                ' held.
                If (dtaTableEvalEscenarios Is Nothing) Then
                Else

                    If (dtaTableEvalEscenarios.Rows.Count <= 0) Then
                    Else

                        dataRowArchivo = dtaTableEvalEscenarios.Rows(0)
                        sPeligroHistorico = dataRowArchivo.Item("Peligro")
                        sEsenarioHistorico = dataRowArchivo.Item("Escenario")

                        dblPPAnualTotal = dataRowArchivo.Item("Total")
                        dblPPAnualRetenida = dataRowArchivo.Item("Retenida")

                    End If

                End If


            End If

            dataRowArchivo = Nothing
            dataSetArchivos = obtenerDataSetTabla(sTBPMLOrigen)
            dtaTableArchivos = dataSetArchivos.Tables(sTBPMLOrigen)
            i = 4

            ' One element per row; a table with no rows leaves an empty array. PML_G and TR_G use
            ' every row, unlike PerdidaPeligro_G and BanPel_G.
            ReDim PML_G(0 To dtaTableArchivos.Rows.Count - 1)

            For x As Integer = 0 To dtaTableArchivos.Rows.Count - 1
                dataRowArchivo = dtaTableArchivos.Rows(x)

                PML_G(x).Retenida = dataRowArchivo.Item("Retenida")
                PML_G(x).Total = dataRowArchivo.Item("Total")
            Next

            dataRowArchivo = Nothing
            dataSetArchivos = obtenerDataSetTabla(sTBTR)
            dtaTableArchivos = dataSetArchivos.Tables(sTBTR)
            i = 5
            ReDim TR_G(0 To dtaTableArchivos.Rows.Count - 1)

            For x As Integer = 0 To dtaTableArchivos.Rows.Count - 1
                dataRowArchivo = dtaTableArchivos.Rows(x)
                TR_G(x) = dataRowArchivo.Item("Tr")
            Next

            dataRowArchivo = Nothing
            dataSetBanderaPeligro = obtenerDataSetTabla(sTBBanderaPeligros)
            dtaTableBanderaPeligro = dataSetBanderaPeligro.Tables(sTBBanderaPeligros)
            ' As with PerdidaPeligro_G, the last row is not loaded. For example, 4 rows give
            ' ReDim(2), so 3 flags are read from rows 0 to 2.
            ReDim BanPel_G(dtaTableBanderaPeligro.Rows.Count - 2)
            For x As Integer = 0 To dtaTableBanderaPeligro.Rows.Count - 2
                dataRowArchivo = dtaTableBanderaPeligro.Rows(x)
                BanPel_G(x) = dataRowArchivo.Item("BanPel")
            Next

            dataRowArchivo = Nothing
            dataSetDatosAdicionales = obtenerDataSetTabla(sTBDatosAdicionales)
            dtaTableDatosAdicionales = dataSetDatosAdicionales.Tables(sTBDatosAdicionales)

            i = 6

            ' Only the first row is read. With no rows, the three totals keep their previous
            ' values.
            If (dtaTableDatosAdicionales.Rows.Count > 0) Then
                dataRowArchivo = dtaTableDatosAdicionales.Rows(0)
                Val_Aseg_Total_G = dataRowArchivo.Item("Val_Aseg_Total")
                Val_Indem_Ret_G = dataRowArchivo.Item("Val_Indem_Ret")
                Indem_Ret_PC_G = dataRowArchivo.Item("Indem_Ret_PC")
            End If

            dataRowArchivo = Nothing
            dataSetArregloRetencionLimites = obtenerDataSetTabla(sTBArregloRetencionLimites)
            dtaTableArregloRetencionLimites = dataSetArregloRetencionLimites.Tables(sTBArregloRetencionLimites)
            i = 7

            ' The arrays get one more element than the table has rows, and row x goes to index x +
            ' 1. For example, 3 rows give length 4, with index 0 unused and indices 1 to 3 filled.
            ReDim ArregloRetencion(dtaTableArregloRetencionLimites.Rows.Count)
            ReDim ArregloLimites(dtaTableArregloRetencionLimites.Rows.Count)

            For x As Integer = 0 To dtaTableArregloRetencionLimites.Rows.Count - 1
                dataRowArchivo = dtaTableArregloRetencionLimites.Rows(x)
                ArregloRetencion(x + 1) = dataRowArchivo.Item("Retencion")
                ArregloLimites(x + 1) = dataRowArchivo.Item("Limites")
            Next

            i = 8
            ' Length 2 means the table had exactly one row. That single limit is then capped at
            ' Val_Indem_Ret_G. For example, a limit of 500 with Val_Indem_Ret_G = 300 becomes 300,
            ' while a limit of 200 stays 200.
            If (ArregloLimites.Length = 2) Then
                If (ArregloLimites(1) > Val_Indem_Ret_G) Then
                    ArregloLimites(1) = Val_Indem_Ret_G
                End If
            End If

            Return True


        Catch ex As System.Exception
            Throw New System.Exception("13020: " + ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Almacena los errores del archivo del proyecto en la propiedad TBErrores_G.
    ''' </summary>
    ''' <param name="NombreTBErrores">[in] Nombre de la tabla que contiene los errores.</param>
    ''' <remarks></remarks>
    Private Sub cargarErrores(ByVal NombreTBErrores As String)

        ' Reads the whole named table through ejecutarSQL_Bis. Any failure, including a missing
        ' table, leaves TBErrores_G as Nothing instead of throwing.
        Try
            Dim sSQL As String = "SELECT * FROM " & NombreTBErrores

            Dim dtbResultado As DataTable = ejecutarSQL_Bis(sSQL, NombreTBErrores)
            ' Keeps a copy of the returned table, so the original can be disposed without
            ' affecting the stored errors.
            TBErrores_G = dtbResultado.Copy
            dtbResultado.Dispose()
            dtbResultado = Nothing
        Catch ex As System.Exception
            TBErrores_G = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Almacena las advertencias del archivo del proyecto en la propiedad TBAdvertencias_G.
    ''' </summary>
    ''' <param name="NombreTBAdvertencias">[in] Nombre de la tabla que contiene las advertencias.</param>
    ''' <remarks></remarks>
    'ADVERTENCIAS: NO INVOLUCRA NINGUNA LOGICA, ES SOLO INFORMATIVA
    Private Sub cargarAdvertencias(ByVal NombreTBAdvertencias As String)

        Try
            Dim sSQL As String = "SELECT * FROM " & NombreTBAdvertencias

            ' Unlike cargarErrores, the returned table is stored directly without a copy.
            TBAdvertencias_G = ejecutarSQL_Bis(sSQL, NombreTBAdvertencias)

        Catch ex As System.Exception
            TBAdvertencias_G = Nothing
        End Try

    End Sub


    ''' <summary>
    ''' Writes every field back by adding new rows next to those already in each table, then calling
    ''' guardarDatos. The calls run in this order: scenario counts, blob files, errors, warnings,
    ''' SQM file, general data, then the remaining arrays.
    ''' </summary>
    Public Function guardarProyecto() As Boolean

        abrirConexion()

        ' The general-data row stores sTipoEval, so Nothing becomes an empty string here before it
        ' is written.
        If (sTipoEval Is Nothing) Then sTipoEval = ""

        Dim dataRowGenerales As DataRow = Nothing
        Dim drgEscenarios As DataRow = Nothing
        Dim dataSetDERES As DataSet = obtenerDataSetTabla(sTBPerdidaPeligro)
        Dim dtaTableDERES As DataTable = dataSetDERES.Tables(sTBPerdidaPeligro)

        Dim dtaTableDistPML As DataTable
        Dim dtaTableBanderas As DataTable
        Dim dtaTableDatosAdicionales As DataTable
        Dim dtaTableArrRetLimites As DataTable
        Dim dtaTableEvalEscenarios As DataTable
        ' NumId is the array index, and the same index is the Id under which
        ' guardarArchivosPerdidasPeligro stores that element's blobs.
        For i As Integer = 0 To PerdidaPeligro_G.Length - 1

            dataRowGenerales = dtaTableDERES.NewRow
            dataRowGenerales.Item("NumId") = i

            dataRowGenerales.Item("PPAnualRet") = PerdidaPeligro_G(i).PPAnual.Retenida
            dataRowGenerales.Item("PPAnualTot") = PerdidaPeligro_G(i).PPAnual.Total

            dataRowGenerales.Item("PPDevengadaRet") = PerdidaPeligro_G(i).PPDevengada.Retenida
            dataRowGenerales.Item("PPDevengadaTot") = PerdidaPeligro_G(i).PPDevengada.Total

            dataRowGenerales.Item("PPNodevengadaRet") = PerdidaPeligro_G(i).PPNodevengada.Retenida
            dataRowGenerales.Item("PPNodevengadaTot") = PerdidaPeligro_G(i).PPNodevengada.Total

            dataRowGenerales.Item("NESC") = PerdidaPeligro_G(i).NESC

            ' Each stored count is the current array length, or 0 for Nothing. cargarProyecto
            ' reads these counts back to size the arrays before it fills them.
            If (PerdidaPeligro_G(i).EsceRetenido Is Nothing) Then
                dataRowGenerales.Item("NumEsceRetenido") = 0
            Else
                dataRowGenerales.Item("NumEsceRetenido") = PerdidaPeligro_G(i).EsceRetenido.Count
            End If

            If (PerdidaPeligro_G(i).EsceTotal Is Nothing) Then
                dataRowGenerales.Item("NumEsceTotal") = 0
            Else
                dataRowGenerales.Item("NumEsceTotal") = PerdidaPeligro_G(i).EsceTotal.Count
            End If

            If (PerdidaPeligro_G(i).Frec Is Nothing) Then
                dataRowGenerales.Item("NumFrec") = 0
            Else
                dataRowGenerales.Item("NumFrec") = PerdidaPeligro_G(i).Frec.Count
            End If


            dtaTableDERES.Rows.Add(dataRowGenerales)

        Next

        ' No other ObtenerDS call has run since the TBPerdidaPeligro dataset was read, so custDA
        ' still belongs to that table when guardarDatos uses it.
        guardarDatos(dataSetDERES)

        ' Writes the blobs through direct commands on objConn, not through custDA, so it does not
        ' disturb the adapter order of the other saves.
        guardarArchivosPerdidasPeligro()


        ' Permite Guardar Errores
        guardarErrores(dataSetDERES)

        ' Permite Guardar advertencias
        guardarAdvertencias(dataSetDERES)


        'Guardar el archivo SQLite generado en la carpeta temporal
        Dim binReader As BinaryReader
        Dim byteImagen As Byte()

        ' The SQM file is stored only when sERNFTSE_sqm names an existing file; otherwise
        ' TBArchSqm is left untouched. The buffer is exactly as long as the file.
        If (File.Exists(sERNFTSE_sqm)) Then
            ' insertArchivoSqm builds its INSERT from these shared fields, so they must be set
            ' before the call.
            nomTablaArch = sTBArchSqm
            nomCampoArch = "ERNFTSE"
            binReader = New BinaryReader(New FileStream(sERNFTSE_sqm, FileMode.Open))
            ReDim byteImagen(CInt(binReader.BaseStream.Length) - 1)
            binReader.Read(byteImagen, 0, CInt(binReader.BaseStream.Length))
            binReader.Close()
            insertArchivoSqm(byteImagen)


        End If


        'Guardar datos generales, para la cartera seleccionada
        dataRowGenerales = Nothing
        'Guarda el dataset de la tabla (sTBDatosgenerales) en el dataset dataSetasegurado.
        Dim dataSetDatosGenerales As DataSet = obtenerDataSetTabla(sTBDatosGenerales)
        'Guarda la tabla
        Dim dtaTableDatosGenerales As DataTable = dataSetDatosGenerales.Tables(sTBDatosGenerales)
        'Crea un nuevo registro en el datasetSeguro
        dataRowGenerales = dtaTableDatosGenerales.NewRow
        'Guarda en el datasetSeguro,tabla sTBDatosGenerales, fila NumId la ruta de la carpeta de Independientes
        dataRowGenerales.Item("RutaCarteraIndep") = sRutaCarteraIndep
        ' The second halves hold any path text past the first 255 characters, as split by the
        ' RutaCarteraIndep and RutaCarteraColect setters.
        dataRowGenerales.Item("RutaCarteraIndep2") = sRutaCarteraIndep2
        'Guarda en el datasetSeguro,tabla sTBDatosGenerales, fila NumId la ruta de la carpeta de Colectividad
        dataRowGenerales.Item("RutaCarteraColect") = sRutaCarteraColect
        dataRowGenerales.Item("RutaCarteraColect2") = sRutaCarteraColect2

        dataRowGenerales.Item("FechaCorte") = FechaCorte
        '
        ' Se integra el tipo de evaluación 
        dataRowGenerales.Item(Tipo_Eval) = sTipoEval
        '
        'Comando de ADO que agrega la informacion de datarowsBienes a la tabla seleccionada
        dtaTableDatosGenerales.Rows.Add(dataRowGenerales)
        'Guarda los registros almacenados del datasetSeguro.
        guardarDatos(dataSetDatosGenerales)


        If (sTipoEval = sEvalEscenarios) Then

            drgEscenarios = Nothing

            ' Read and saved right after each other, so guardarDatos uses the adapter for
            ' TBEvalEscenarios.
            Dim dataSetDistPML As DataSet = obtenerDataSetTabla(sTBEvalEscenarios)
            dtaTableEvalEscenarios = dataSetDistPML.Tables(sTBEvalEscenarios)

            drgEscenarios = dtaTableEvalEscenarios.NewRow

            drgEscenarios.Item("Peligro") = sPeligroHistorico
            drgEscenarios.Item("Escenario") = sEsenarioHistorico

            drgEscenarios.Item("Total") = dblPPAnualTotal
            drgEscenarios.Item("Retenida") = dblPPAnualRetenida

            dtaTableEvalEscenarios.Rows.Add(drgEscenarios)
            guardarDatos(dataSetDistPML)

        End If


        ' (Pestaña: "Distribución PML")--> Distribuciones de PML. ---------------------------------------
        dataRowGenerales = Nothing
        ' A table with an empty PML_G gets no new rows. guardarDatos still runs, and it throws
        ' only if the table had no rows at all.
        Dim dataSetDistPML2 As DataSet = obtenerDataSetTabla(sTBPMLOrigen)
        dtaTableDistPML = dataSetDistPML2.Tables(sTBPMLOrigen)

        For i As Integer = 0 To PML_G.Length - 1
            dataRowGenerales = dtaTableDistPML.NewRow
            dataRowGenerales.Item("Retenida") = PML_G(i).Retenida
            dataRowGenerales.Item("Total") = PML_G(i).Total
            dtaTableDistPML.Rows.Add(dataRowGenerales)
        Next

        guardarDatos(dataSetDistPML2)

        ' (Pestaña: "Escenario")--> Tiempos de retorno. -------------------------------------------------
        dataRowGenerales = Nothing
        Dim dataSetDistTR As DataSet = obtenerDataSetTabla(sTBTR)
        Dim dtaTableDistTR As DataTable = dataSetDistTR.Tables(sTBTR)

        For i As Integer = 0 To TR_G.Length - 1
            dataRowGenerales = dtaTableDistTR.NewRow
            dataRowGenerales.Item("Tr") = TR_G(i)
            dtaTableDistTR.Rows.Add(dataRowGenerales)
        Next

        guardarDatos(dataSetDistTR)

        ' (Pestaña: "Terremoto") Está Habilitada --------------------------------------------------------
        dataRowGenerales = Nothing
        Dim dataSetPeligrosH As DataSet = obtenerDataSetTabla(sTBBanderaPeligros)
        dtaTableBanderas = dataSetPeligrosH.Tables(sTBBanderaPeligros)

        ' The flags are written from index 0 onward, matching the order in which cargarProyecto
        ' reads them back.
        For i As Integer = 0 To BanPel_G.Length - 1
            dataRowGenerales = dtaTableBanderas.NewRow
            dataRowGenerales.Item("BanPel") = BanPel_G(i)
            dtaTableBanderas.Rows.Add(dataRowGenerales)
        Next

        guardarDatos(dataSetPeligrosH)
        '
        ' Pestaña :  Resultados de Pérdidas por peligro y evento
        '
        dataRowGenerales = Nothing
        Dim dataSetDatosAdicionales As DataSet = obtenerDataSetTabla(sTBDatosAdicionales)
        dtaTableDatosAdicionales = dataSetDatosAdicionales.Tables(sTBDatosAdicionales)
        ' A single row holds all three totals, matching the first-row read in cargarProyecto.
        dataRowGenerales = dtaTableDatosAdicionales.NewRow

        dataRowGenerales.Item("Val_Aseg_Total") = Val_Aseg_Total_G
        dataRowGenerales.Item("Val_Indem_Ret") = Val_Indem_Ret_G
        dataRowGenerales.Item("Indem_Ret_PC") = Indem_Ret_PC_G

        dtaTableDatosAdicionales.Rows.Add(dataRowGenerales)
        guardarDatos(dataSetDatosAdicionales)
        '

        If (Not ArregloRetencion Is Nothing And Not ArregloLimites Is Nothing) Then

            ' Saved only when both arrays are set. Both are indexed from 1, so the loop below
            ' writes Length - 1 rows.
            dataRowGenerales = Nothing
            Dim dataSetArregloRetencionLimites As DataSet = obtenerDataSetTabla(sTBArregloRetencionLimites)
            dtaTableArrRetLimites = dataSetArregloRetencionLimites.Tables(sTBArregloRetencionLimites)

            For i As Integer = 1 To ArregloRetencion.Length - 1

                dataRowGenerales = dtaTableArrRetLimites.NewRow
                dataRowGenerales.Item("Retencion") = ArregloRetencion(i)
                dataRowGenerales.Item("Limites") = ArregloLimites(i)
                dtaTableArrRetLimites.Rows.Add(dataRowGenerales)

            Next

            guardarDatos(dataSetArregloRetencionLimites)

        End If

        Return True

    End Function

#Region "Guardar_Cargar: Archivos extra."

    ''' <summary>
    ''' For each PerdidaPeligro_G element, finds the blob row with the same Id. It writes each of
    ''' the three blobs to a zip file, extracts it to a folder named by the current time, and reads
    ''' the doubles back into the arrays sized by cargarProyecto.
    ''' </summary>
    Private Sub cargarArchivosPerdidasPeligro()

        Dim LogPath As String
        Dim LogTemporal As String = ""
        Dim LogName As String = ""
        Dim LogArchZip As String = ""

        Try

            Dim byteArchivo As Byte() = Nothing
            Dim NumRegistros As Integer

            Dim comando As OleDb.OleDbCommand
            Dim dataSetArchivos As DataSet
            Dim adapterDatos As OleDb.OleDbDataAdapter

            nomTablaArch = "TB_ArchEsceRetTotalFrec"

            '@Note : Ruta base de los archivos temporales
            LogPath = System.IO.Path.Combine(Path.GetTempPath, "ArchPerdPeligro")

            'Revisa si hay archivos adjuntos en el proyecto y genera los archivos temporales
            LogTemporal = System.IO.Path.Combine(Path.GetTempPath, "ArchPerdPeligro" & Now.Day & "_" & Now.Hour & Now.Minute)
            ' The folder name uses day, hour and minute, and the folder is deleted with its
            ' contents in the Finally block whether or not the load succeeds.
            If Not Directory.Exists(LogTemporal) Then Directory.CreateDirectory(LogTemporal)


            For i As Integer = 0 To PerdidaPeligro_G.Length - 1

                '
                ' Extreae Archivos PPAnualRet
                '
                nomCampoArch = "EsceRetenido"
                adapterDatos = Nothing
                dataSetArchivos = Nothing
                dataSetArchivos = New DataSet
                ' Rows are matched by the element index i, the same Id that
                ' guardarArchivosPerdidasPeligro uses when it inserts them.
                comando = New OleDb.OleDbCommand("SELECT * FROM " & nomTablaArch & " WHERE Id = " & i, objConn)

                adapterDatos = New OleDb.OleDbDataAdapter(comando)
                adapterDatos.Fill(dataSetArchivos, nomTablaArch)

                NumRegistros = dataSetArchivos.Tables(nomTablaArch).Rows.Count
                ' With no blob row for this Id, all three arrays become Nothing, even if
                ' cargarProyecto had sized them from nonzero counts.
                If (NumRegistros <= 0) Then

                    PerdidaPeligro_G(i).EsceRetenido = Nothing
                    PerdidaPeligro_G(i).EsceTotal = Nothing
                    PerdidaPeligro_G(i).Frec = Nothing

                Else

                    ' When several rows share this Id, the last one returned is used.
                    byteArchivo = dataSetArchivos.Tables(nomTablaArch).Rows(NumRegistros - 1).Item(nomCampoArch)
                    ' guardarArchivosPerdidasPeligro stores a 2-byte placeholder for a Nothing
                    ' array. That placeholder fails this length test, so it maps back to Nothing,
                    ' while any real zip archive is longer.
                    If (byteArchivo.Length > 2) Then
                        ' LogPath has no trailing separator, so the zip goes straight into the
                        ' temp folder with a name such as ArchPerdPeligroEsceRetenido103015.zip.
                        ' It is outside LogTemporal, so it is deleted separately.
                        LogArchZip = LogPath & "EsceRetenido" & Now.Hour & Now.Minute & Now.Second & ".zip"
                        Dim binWriter As New BinaryWriter(File.Open(LogArchZip, FileMode.Create))
                        binWriter.Write(byteArchivo)
                        binWriter.Close()

                        Descomprimir(LogTemporal, LogArchZip)

                        ' Takes the first .bin file in the folder. This is only the newly
                        ' extracted file because each earlier .bin is deleted right after it is
                        ' read.
                        LogName = Directory.GetFiles(LogTemporal, "*.bin")(0)
                        '
                        ' Con lectura Binaria reconstruye toda la estructura y se agrega a la base de datos
                        '
                        Dim fstream1 As FileStream = File.OpenRead(LogName)
                        Dim binReader As New BinaryReader(fstream1)

                        ' Reads NESC records of eight doubles each, in the same field order that
                        ' guardarArchivosPerdidasPeligro writes. For example, NESC = 3 reads 24
                        ' doubles, or 192 bytes. The array must have at least NESC elements.
                        For x As Integer = 0 To (PerdidaPeligro_G(i).NESC - 1)
                            With PerdidaPeligro_G(i).EsceRetenido(x)
                                .EP = binReader.ReadDouble
                                .Var = binReader.ReadDouble
                                .SumaSigma = binReader.ReadDouble
                                .Exp = binReader.ReadDouble
                                .PP0 = binReader.ReadDouble
                                .PP1 = binReader.ReadDouble
                                .a = binReader.ReadDouble
                                .B = binReader.ReadDouble
                            End With
                        Next
                        binReader.Close()
                        fstream1.Close()

                        '
                        ' Suprime el archivo si problema de eliminación.
                        '
                        Try
                            ' Deleting the .bin here keeps the next GetFiles call from picking up
                            ' this file again. Failures to delete are ignored.
                            File.Delete(LogName)
                            File.Delete(LogArchZip)
                        Catch ex As Exception

                        End Try

                    Else
                        PerdidaPeligro_G(i).EsceRetenido = Nothing
                    End If

                    '
                    ' Extreae Archivos PPAnualTot
                    '
                    nomCampoArch = "EsceTotal"
                    ' Uses the same row as EsceRetenido, since the save step puts all three fields
                    ' of one Id into a single row.
                    byteArchivo = dataSetArchivos.Tables(nomTablaArch).Rows(NumRegistros - 1).Item(nomCampoArch)
                    If (byteArchivo.Length > 2) Then
                        LogArchZip = LogPath & "EsceTotal" & Now.Hour & Now.Minute & Now.Second & ".zip"
                        Dim binWriter As New BinaryWriter(File.Open(LogArchZip, FileMode.Create))
                        binWriter.Write(byteArchivo)
                        binWriter.Close()

                        Descomprimir(LogTemporal, LogArchZip)

                        LogName = Directory.GetFiles(LogTemporal, "*.bin")(0)
                        '
                        ' Con lectura Binaria reconstruye toda la estructura y se agrega a la base de datos
                        '
                        Dim fstream1 As FileStream = File.OpenRead(LogName)
                        Dim binReader As New BinaryReader(fstream1)
                        For x As Integer = 0 To (PerdidaPeligro_G(i).NESC - 1)
                            With PerdidaPeligro_G(i).EsceTotal(x)
                                .EP = binReader.ReadDouble
                                .Var = binReader.ReadDouble
                                .SumaSigma = binReader.ReadDouble
                                .Exp = binReader.ReadDouble
                                .PP0 = binReader.ReadDouble
                                .PP1 = binReader.ReadDouble
                                .a = binReader.ReadDouble
                                .B = binReader.ReadDouble
                            End With
                        Next

                        binReader.Close()
                        fstream1.Close()

                        '
                        ' Suprime el archivo si problema de eliminación.
                        '
                        Try
                            File.Delete(LogName)
                            File.Delete(LogArchZip)
                        Catch ex As Exception

                        End Try

                    Else

                        PerdidaPeligro_G(i).EsceTotal = Nothing

                    End If

                    '
                    ' Extreae Archivos Frec
                    '
                    nomCampoArch = "Frec"

                    byteArchivo = dataSetArchivos.Tables(nomTablaArch).Rows(NumRegistros - 1).Item(nomCampoArch)
                    If (byteArchivo.Length > 2) Then
                        LogArchZip = LogPath & "Frec" & Now.Hour & Now.Minute & Now.Second & ".zip"
                        Dim binWriter As New BinaryWriter(File.Open(LogArchZip, FileMode.Create))
                        binWriter.Write(byteArchivo)
                        binWriter.Close()

                        Descomprimir(LogTemporal, LogArchZip)

                        LogName = Directory.GetFiles(LogTemporal, "*.bin")(0)
                        '
                        ' Con lectura Binaria reconstruye toda la estructura y se agrega a la base de datos
                        '
                        Dim fstream1 As FileStream = File.OpenRead(LogName)
                        Dim binReader As New BinaryReader(fstream1)
                        ' Frec holds plain doubles, so NESC values take 8 bytes each. For example,
                        ' NESC = 3 reads 24 bytes.
                        For x As Integer = 0 To (PerdidaPeligro_G(i).NESC - 1)
                            PerdidaPeligro_G(i).Frec(x) = binReader.ReadDouble
                        Next

                        binReader.Close()
                        fstream1.Close()

                        '
                        ' Suprime el o los archivo si problema de eliminación.
                        '
                        Try
                            File.Delete(LogName)
                            File.Delete(LogArchZip)
                        Catch ex As Exception

                        End Try

                    Else
                        PerdidaPeligro_G(i).Frec = Nothing
                    End If


                End If

            Next


        Catch ex As Exception
            ' Suprime el o los archivo si problema de eliminación.
            Try
                ' LogArchZip still holds the path of the last zip written, if any. The original
                ' message is then rethrown with the method name as a prefix.
                File.Delete(LogArchZip)
            Catch e As Exception

            End Try
            Throw New System.Exception("(cargarArchivosPerdidasPeligro) " & ex.Message())

        Finally
            Try
                Directory.Delete(LogTemporal, True)
            Catch ex As Exception

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' For each PerdidaPeligro_G element, writes EsceRetenido, EsceTotal and Frec to a .bin file,
    ''' zips it, and stores the zip bytes in one TB_ArchEsceRetTotalFrec row whose Id is the element
    ''' index.
    ''' </summary>
    Private Sub guardarArchivosPerdidasPeligro()

        Dim LogTemporal As String

        Try


            Dim PathArchBin As String
            Dim PathArchZip As String

            nomTablaArch = "TB_ArchEsceRetTotalFrec"

            ' Here LogTemporal is only a file-name prefix in the temp folder, not a folder of its
            ' own.
            LogTemporal = System.IO.Path.Combine(Path.GetTempPath, "ArchPerdPeligro")

            For i As Integer = 0 To PerdidaPeligro_G.Length - 1
                '
                ' Proceso de almacenamiento de archivo en la BD para el PPNAret
                '
                nomCampoArch = "EsceRetenido"
                If (Not PerdidaPeligro_G(i).EsceRetenido Is Nothing) Then
                    '
                    ' Genera el archivo binario
                    '
                    PathArchBin = LogTemporal & "EsceRetenido" & Now.Hour & Now.Minute & Now.Second & Now.Millisecond & ".bin"
                    ' The file names include milliseconds and differ only by extension. The zip
                    ' path is derived by swapping .bin for .zip.
                    PathArchZip = PathArchBin.Replace(".bin", ".zip")

                    Dim fstream1 As FileStream = File.OpenWrite(PathArchBin)
                    Dim binWriter As New BinaryWriter(fstream1)
                    ' Writes the same field order, eight doubles per element, that
                    ' cargarArchivosPerdidasPeligro reads back. Both loops must change together.
                    For x As Integer = 0 To (PerdidaPeligro_G(i).EsceRetenido.Length - 1)
                        binWriter.Write(PerdidaPeligro_G(i).EsceRetenido(x).EP)
                        binWriter.Write(PerdidaPeligro_G(i).EsceRetenido(x).Var)
                        binWriter.Write(PerdidaPeligro_G(i).EsceRetenido(x).SumaSigma)
                        binWriter.Write(PerdidaPeligro_G(i).EsceRetenido(x).Exp)
                        binWriter.Write(PerdidaPeligro_G(i).EsceRetenido(x).PP0)
                        binWriter.Write(PerdidaPeligro_G(i).EsceRetenido(x).PP1)
                        binWriter.Write(PerdidaPeligro_G(i).EsceRetenido(x).a)
                        binWriter.Write(PerdidaPeligro_G(i).EsceRetenido(x).B)
                    Next

                    binWriter.Close()
                    fstream1.Close()

                    '
                    ' Comprime el archivo
                    '
                    comprimirArchivo(PathArchBin, PathArchZip)
                    ' Reads the finished zip back into memory so it can be passed as a VarBinary
                    ' parameter.
                    Dim binReader As New BinaryReader(New FileStream(PathArchZip, FileMode.Open))
                    Dim ArchivoSeleccionadoByte(CInt(binReader.BaseStream.Length)) As Byte
                    binReader.Read(ArchivoSeleccionadoByte, 0, CInt(binReader.BaseStream.Length))
                    binReader.Close()

                    ' The INSERT for EsceRetenido creates the row for Id i. EsceTotal and Frec are
                    ' later written with UPDATE on that row, so this field must be stored first.
                    insertArchivoBD(ArchivoSeleccionadoByte, i)

                    Try
                        File.Delete(PathArchBin)
                        File.Delete(PathArchZip)
                    Catch ex As Exception
                    End Try

                Else
                    ' A Nothing array is stored as a 2-byte array with a zero first byte, which
                    ' the load step reads back as Nothing.
                    Dim Archivo(1) As Byte
                    Archivo.SetValue(CByte(0), 0)
                    insertArchivoBD(Archivo, i)
                End If

                '
                ' Proceso de almacenamiento de archivo en la BD para el PPAnualTot
                nomCampoArch = "EsceTotal"
                If (Not PerdidaPeligro_G(i).EsceTotal Is Nothing) Then
                    '
                    ' Genera el archivo binario
                    '
                    PathArchBin = LogTemporal & "EsceTotal" & Now.Hour & Now.Minute & Now.Second & Now.Millisecond & ".bin"
                    PathArchZip = PathArchBin.Replace(".bin", ".zip")

                    Dim fstream1 As FileStream = File.OpenWrite(PathArchBin)
                    Dim binWriter As New BinaryWriter(fstream1)
                    For x As Integer = 0 To (PerdidaPeligro_G(i).EsceTotal.Length - 1)
                        binWriter.Write(PerdidaPeligro_G(i).EsceTotal(x).EP)
                        binWriter.Write(PerdidaPeligro_G(i).EsceTotal(x).Var)
                        binWriter.Write(PerdidaPeligro_G(i).EsceTotal(x).SumaSigma)
                        binWriter.Write(PerdidaPeligro_G(i).EsceTotal(x).Exp)
                        binWriter.Write(PerdidaPeligro_G(i).EsceTotal(x).PP0)
                        binWriter.Write(PerdidaPeligro_G(i).EsceTotal(x).PP1)
                        binWriter.Write(PerdidaPeligro_G(i).EsceTotal(x).a)
                        binWriter.Write(PerdidaPeligro_G(i).EsceTotal(x).B)
                    Next
                    binWriter.Close()
                    fstream1.Close()

                    '
                    ' Comprime el archivo
                    '
                    comprimirArchivo(PathArchBin, PathArchZip)
                    Dim binReader As New BinaryReader(New FileStream(PathArchZip, FileMode.Open))
                    Dim ArchivoSeleccionadoByte(CInt(binReader.BaseStream.Length)) As Byte
                    binReader.Read(ArchivoSeleccionadoByte, 0, CInt(binReader.BaseStream.Length))
                    binReader.Close()

                    ' Fills EsceTotal in the row created by the EsceRetenido insert for the same
                    ' Id.
                    updateArchivoBD(ArchivoSeleccionadoByte, i)

                    Try
                        File.Delete(PathArchBin)
                        File.Delete(PathArchZip)
                    Catch ex As Exception
                    End Try

                Else
                    Dim Archivo(1) As Byte
                    Archivo.SetValue(CByte(0), 0)
                    updateArchivoBD(Archivo, i)
                End If
                '
                '
                ' Proceso de almacenamiento de archivo en la BD para el Frec
                nomCampoArch = "Frec"
                If (Not PerdidaPeligro_G(i).Frec Is Nothing) Then
                    '
                    ' Genera el archivo binario
                    '
                    PathArchBin = LogTemporal & "Frec" & Now.Hour & Now.Minute & Now.Second & Now.Millisecond & ".bin"
                    PathArchZip = PathArchBin.Replace(".bin", ".zip")

                    Dim fstream1 As FileStream = File.OpenWrite(PathArchBin)
                    Dim binWriter As New BinaryWriter(fstream1)
                    For x As Integer = 0 To (PerdidaPeligro_G(i).Frec.Length - 1)
                        binWriter.Write(PerdidaPeligro_G(i).Frec(x))
                    Next

                    binWriter.Close()
                    fstream1.Close()

                    '
                    ' Comprime el archivo
                    '
                    comprimirArchivo(PathArchBin, PathArchZip)
                    Dim binReader As New BinaryReader(New FileStream(PathArchZip, FileMode.Open))
                    Dim ArchivoSeleccionadoByte(CInt(binReader.BaseStream.Length)) As Byte
                    binReader.Read(ArchivoSeleccionadoByte, 0, CInt(binReader.BaseStream.Length))
                    binReader.Close()

                    ' Fills Frec in the same row as the other two blobs.
                    updateArchivoBD(ArchivoSeleccionadoByte, i)

                    '
                    ' Si hay problema con la supresión de archivos ignora la eliminación
                    ' 
                    Try
                        File.Delete(PathArchBin)
                        File.Delete(PathArchZip)
                    Catch ex As Exception
                    End Try
                Else
                    Dim Archivo(1) As Byte
                    Archivo.SetValue(CByte(0), 0)
                    updateArchivoBD(Archivo, i)
                End If

            Next


        Catch ex As Exception
            Throw New System.Exception(" guardarArchivosPerdidasPeligro: " & ex.Message())

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Copies the loaded errors into a freshly read error table and saves them. The copy stops
    ''' after 1000 rows, and the method returns without writing when no errors were loaded.
    ''' </summary>
    Private Sub guardarErrores(ByVal dataSetPrin As DataSet)

        Dim dtaTableDatosGenerales As DataTable

        Dim NombreTabla As String
        Dim NumReg As Integer

        Try

            'Si el data set de tb_errores_g no existe, sal de la rutina
            If TBErrores_G Is Nothing Then Exit Sub
            'Si el data set de tb_errores_g no tiene datos, sal de la rutina
            If TBErrores_G.Rows.Count <= 0 Then Exit Sub

            If (ObtenerCultura() = "en") Then
                NombreTabla = sTBErrores_Ing
                NombreTabla = sTBErrores
            Else
                NombreTabla = sTBErrores
            End If

            ' The dataSetPrin argument is replaced by a fresh read of the target table, so custDA
            ' belongs to that table for the guardarDatos call below.
            dataSetPrin = obtenerDataSetTabla(NombreTabla)
            dtaTableDatosGenerales = dataSetPrin.Tables(NombreTabla)
            NumReg = 0

            ' Source columns are found by the localized names in the resource strings. Target
            ' columns 1 to 7 are set by position and column 0 is left unset, the same layout
            ' GuardarError in CGeneradorReportes fills.
            For Each dataRowArchivo As System.Data.DataRow In TBErrores_G.Rows
                Dim dataRowGenerales As DataRow = dtaTableDatosGenerales.NewRow
                '
                dataRowGenerales(1) = dataRowArchivo(My.Resources.Multilenguaje.NUMEROPOLIZA)
                dataRowGenerales(2) = dataRowArchivo(My.Resources.Multilenguaje.NumeroRegistro)
                dataRowGenerales(3) = dataRowArchivo(My.Resources.Multilenguaje.NombreTabla)
                dataRowGenerales(4) = dataRowArchivo(My.Resources.Multilenguaje.DescripcionError)
                dataRowGenerales(5) = dataRowArchivo(My.Resources.Multilenguaje.TipoError)
                dataRowGenerales(6) = dataRowArchivo(My.Resources.Multilenguaje.ClaveError)
                dataRowGenerales(7) = dataRowArchivo(My.Resources.Multilenguaje.NumRegEliminado)

                dtaTableDatosGenerales.Rows.Add(dataRowGenerales)

                ' Counts copied rows. For example, 2500 loaded errors save only the first 1000.
                NumReg += 1
                'Se detiene el loop de conteo al llegar a 1000.
                If NumReg >= 1000 Then
                    Exit For
                End If

            Next

            'Guarda los elementos insertados
            guardarDatos(dataSetPrin)

            dtaTableDatosGenerales.Dispose()
            dtaTableDatosGenerales = Nothing

        Catch ex As System.Exception
            Throw New System.Exception(" guardarErrores: " & ex.Message())
        End Try

    End Sub
    'ADVERTENCIAS: NO INVOLUCRA NINGUNA LOGICA, ES SOLO INFORMATIVA
    Private Sub guardarAdvertencias(ByVal dataSetPrin As DataSet)

        ' Same copy as guardarErrores, applied to the loaded warnings, also capped at 1000 rows.
        Dim dtaTableDatosGenerales As DataTable
        Dim NombreTabla As String
        Dim NumReg As Integer

        Try

            'Si el data set de tb_advertencias_g no existe, sal de la rutina
            If TBAdvertencias_G Is Nothing Then Exit Sub
            'Si el data set de tb_advertencias_g no tiene datos, sal de la rutina
            If TBAdvertencias_G.Rows.Count() <= 0 Then Exit Sub

            If (ObtenerCultura() = "en") Then
                NombreTabla = sTBAdvertencias
            Else
                NombreTabla = sTBAdvertencias
            End If

            ' A fresh read of the target table also resets custDA to it before guardarDatos runs.
            dataSetPrin = obtenerDataSetTabla(NombreTabla)
            dtaTableDatosGenerales = dataSetPrin.Tables(NombreTabla)
            NumReg = 0


            For Each dataRowArchivo As System.Data.DataRow In TBAdvertencias_G.Rows
                Dim dataRowGenerales As DataRow = dtaTableDatosGenerales.NewRow
                '
                dataRowGenerales(1) = dataRowArchivo(My.Resources.Multilenguaje.NUMEROPOLIZA)
                dataRowGenerales(2) = dataRowArchivo(My.Resources.Multilenguaje.NumeroRegistro)
                dataRowGenerales(3) = dataRowArchivo(My.Resources.Multilenguaje.NombreTabla)
                dataRowGenerales(4) = dataRowArchivo(My.Resources.Multilenguaje.DescripcionError)
                dataRowGenerales(5) = dataRowArchivo(My.Resources.Multilenguaje.TipoError)
                dataRowGenerales(6) = dataRowArchivo(My.Resources.Multilenguaje.ClaveError)
                dataRowGenerales(7) = dataRowArchivo(My.Resources.Multilenguaje.NumRegEliminado)

                dtaTableDatosGenerales.Rows.Add(dataRowGenerales)

                NumReg += 1
                'Se detiene el loop de conteo al llegar a 1000.
                If NumReg >= 1000 Then
                    Exit For
                End If

            Next

            'Guarda los elementos insertados
            guardarDatos(dataSetPrin)

            dtaTableDatosGenerales.Dispose()
            dtaTableDatosGenerales = Nothing


        Catch ex As System.Exception
            Throw New System.Exception(" guardarAdvertencias: " & ex.Message())
        End Try

    End Sub


#End Region

#End Region

    ''' <summary>
    ''' Rebuilds CamposExiste by checking each tracked field name against the table's columns,
    ''' case-sensitively. Existe becomes True only on a match, and a new Hashtable replaces the old
    ''' one afterward.
    ''' </summary>
    Private Sub verificarCampoExisteDatosGenerales(ByRef TBDatosGenerales As DataTable)

        Dim column As System.Data.DataColumn
        Dim _existeCampo As Boolean
        Dim _Campo As ExisteCampo
        Dim NewHashtable As New Hashtable

        For Each item As System.Collections.DictionaryEntry In CamposExiste
            _Campo = CType(item.Value, ExisteCampo)
            _existeCampo = False

            ' A match adds the entry straight away, and the flag below stops the entry from being
            ' added again as absent.
            For Each column In TBDatosGenerales.Columns
                If (_Campo.NombreCampo = column.ColumnName) Then
                    _existeCampo = True
                    _Campo.Existe = True
                    NewHashtable.Add(_Campo.NombreCampo, _Campo)
                End If
            Next

            If (Not _existeCampo) Then
                NewHashtable.Add(_Campo.NombreCampo, _Campo)
            End If

        Next

        ' The old table is replaced, not edited, because the ExisteCampo values inside it are
        ' copies.
        CamposExiste.Clear()
        CamposExiste = NewHashtable

    End Sub


#Region "Funciones - Manejo de Conexiones con Base de Datos (ACCESS 2007)"

    ''' <summary>
    ''' Sends the new rows of the dataset's first table through custDA. The command builder derives
    ''' the INSERT from custDA's SELECT, so the last ObtenerDS call must have been for this same
    ''' table.
    ''' </summary>
    Public Function guardarDatos(ByRef dataSetParametro As DataSet) As Boolean

        If dataSetParametro Is Nothing Then _
        Throw New System.Exception("ExcDB 13005: The DataSet is empty.")

        If dataSetParametro.Tables.Count <= 0 Then _
        Throw New System.Exception("ExcDB 13006: There is no tables in Dataset.")

        ' A table with no rows at all is rejected. Adding even one row before the call passes this
        ' check.
        If dataSetParametro.Tables(0).Rows.Count <= 0 Then _
        Throw New System.Exception("ExcDB 13007: There is no items in the table '" & dataSetParametro.Tables(0).TableName & "'")

        Try
            ' Creating the builder attaches it to custDA, so Update can generate the commands it
            ' needs without setting them explicitly.
            Dim custCB As New OleDb.OleDbCommandBuilder(custDA)
            custDA.Update(dataSetParametro, dataSetParametro.Tables(0).TableName)


        Catch ex As Exception
            Throw New System.Exception("ExcDB 13008: " & ex.Message())
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Extrae los datos de la tabla solicitada midiante su nombre de fuente de datos.
    ''' Como resultado tiene la estructura dataTable de datos.
    ''' </summary>
    ''' <param name="nombreTabla">[in] Nombre de la tabla a extraer.</param>
    ''' <returns>(Table) Datos almacenados en la tabla solicitada.</returns>
    ''' <remarks></remarks>
    Public Function obtenerDataSetTabla(ByVal nombreTabla As String) As DataSet

        'Variable contenedor del dataSet caratula.
        Dim dataSetCaratula As DataSet = Nothing

        ' Wraps ObtenerDS and checks that the named table was filled. Every call also replaces
        ' custDA, which guardarDatos depends on.
        Try
            'Llena el dataset caratula
            ObtenerDS(dataSetCaratula, nombreTabla)

            If dataSetCaratula Is Nothing Then _
            Throw New System.Exception(Environment.NewLine & "dataSetCaratula Is Nothing")

            If dataSetCaratula.Tables(nombreTabla) Is Nothing Then
                Throw New System.Exception("The table " & nombreTabla & " is Nothing.")
            End If

        Catch ex As System.Exception
            Throw New System.Exception("ExcDB 13009: " & ex.Message())
        End Try

        Return dataSetCaratula

    End Function

    ''' <summary>
    ''' Fills a new DataSet with every row of the named table. It keeps its adapter in custDA so a
    ''' later guardarDatos can write that dataset back.
    ''' </summary>
    Public Function ObtenerDS(ByRef encabezadoDS As DataSet, ByVal PsNomTabla As String) As Boolean

        'Comando para hacer el SQL
        Dim encCMD As OleDb.OleDbCommand

        Try

            encCMD = New OleDb.OleDbCommand("SELECT * FROM " & PsNomTabla, objConn)
            ' custDA is overwritten on every call, so only the dataset from the latest call can be
            ' saved.
            custDA = New OleDb.OleDbDataAdapter
            custDA.SelectCommand = encCMD
            encabezadoDS = New DataSet
            custDA.Fill(encabezadoDS, PsNomTabla)
        Catch ex As System.Exception
            Throw New System.Exception(" -13004: (" & PsNomTabla & "). " & ex.Message())
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Requires sRutaProyecto to name an existing file. It opens objConn with the OLE DB provider
    ''' and throws 13001 only when the second attempt also fails.
    ''' </summary>
    Public Function abrirConexion() As Boolean


        If sRutaProyecto Is Nothing Then
            Throw New Exception("ExcDB 13002: The files is Nothing, Access denied.")
        End If

        If Not File.Exists(sRutaProyecto) Then
            Throw New Exception("ExcDB 13002 (a): File not found.")
        End If
        '
        ' Se define primero la intención de utilizar el driver 2012
        '
        Try
            ' A failure here is swallowed and leaves objConn as Nothing, which starts the attempt
            ' below.
            objConn = New OleDb.OleDbConnection("Data Source=" & sRutaProyecto & "; Provider=Microsoft.ACE.OLEDB.12.0; Jet OLEDB:Database Password = '';")
            objConn.Open()

        Catch ex As Exception
            objConn = Nothing
        End Try


        Try

            'Si la conexión con el driver 2012 no se logra.
            If objConn Is Nothing Then
                ' Runs only when the first attempt left objConn as Nothing.
                objConn = New OleDb.OleDbConnection("Data Source=" & sRutaProyecto & "; Provider=Microsoft.ACE.OLEDB.12.0; Jet OLEDB:Database Password = '';")
                objConn.Open()
            End If


        Catch ex As Exception
            Throw New System.Exception("ExcDB 13001: " & ex.Message())
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Does nothing when no connection was ever created, and wraps errors from Close as 13003.
    ''' </summary>
    Public Function cerrarConexion() As Boolean

        Try
            If objConn IsNot Nothing Then
                'Cerrar conexión database.
                objConn.Close()
            End If
        Catch ex As System.Exception
            Throw New System.Exception("ExcDB 13003: " & ex.Message())
        End Try

        Return True

    End Function

#Region "Manejo de Archivos - ADO.NET"

    ''' <summary>
    ''' Funcion que inserta un archivo
    ''' </summary>
    ''' <param name="byteArchivo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function insertArchivoBD(ByVal byteArchivo() As Byte, IdNum As Integer) As Boolean

        Try

            Dim comando As OleDb.OleDbCommand

            ' The ? placeholders are positional, so the parameters must be added in the same
            ' order: blob first, then Id. The target table and column come from the shared fields
            ' the caller set.
            Dim pruebaSqlQuery As String = "INSERT INTO " & nomTablaArch & " (" & nomCampoArch & ", Id) VALUES (?,?)"
            comando = New OleDb.OleDbCommand(pruebaSqlQuery, objConn)
            Dim parArchivo As New OleDb.OleDbParameter("@archivo", OleDb.OleDbType.VarBinary, byteArchivo.Length)
            parArchivo.Value = byteArchivo


            ' ID valor numerico de Id que nos permite identificar los archivos
            Dim parID As New OleDb.OleDbParameter("@Id", OleDb.OleDbType.UnsignedInt, byteArchivo.Length)

            parID.Value = IdNum
            ' Se agrega los parámetros al comando
            comando.Parameters.Add(parArchivo)
            comando.Parameters.Add(parID)

            comando.ExecuteNonQuery()

        Catch ex As Exception
            Throw New System.Exception("ExcDB 13010: " & ex.Message())
        End Try

        Return True

    End Function

    Private Function insertArchivoSqm(byteArchivo As Byte()) As Boolean
        Try

            Dim comando As OleDb.OleDbCommand

            ' Inserts a new row each time, holding only the blob column named by nomCampoArch.
            Dim pruebaSqlQuery = "INSERT INTO " & nomTablaArch & " (" & nomCampoArch & ") VALUES (?)"
            comando = New OleDb.OleDbCommand(pruebaSqlQuery, objConn)
            Dim parArchivo As New OleDb.OleDbParameter("@archivo", OleDb.OleDbType.VarBinary, byteArchivo.Length)
            parArchivo.Value = byteArchivo

            ' Se agrega los parámetros al comando
            comando.Parameters.Add(parArchivo)

            comando.ExecuteNonQuery()

        Catch ex As Exception
            Throw New System.Exception(" (13022) " & ex.Message())
        End Try
        Return True
    End Function

    Private Function updateArchivoBD(byteArchivo() As Byte, IdNum As Integer) As Boolean

        Try

            Dim comando As OleDb.OleDbCommand

            ' Writes the blob into the existing row whose Id is IdNum. A missing row means nothing
            ' is updated and no error is raised.
            Dim pruebaSqlQuery = "UPDATE " & nomTablaArch & " SET " & nomCampoArch & "  = (?) WHERE Id = " & IdNum
            comando = New OleDb.OleDbCommand(pruebaSqlQuery, objConn)
            Dim parArchivo As New OleDb.OleDbParameter("@archivo", OleDb.OleDbType.VarBinary, byteArchivo.Length)
            parArchivo.Value = byteArchivo

            ' Se agrega los parámetros al comando
            comando.Parameters.Add(parArchivo)
            comando.ExecuteNonQuery()

        Catch ex As Exception
            Throw New System.Exception(" (13011) " & ex.Message())
        End Try
        Return True

    End Function

    Private Function LeerArchivoBD() As Byte()

        Dim conection As OleDb.OleDbConnection
        Dim comando As OleDb.OleDbCommand
        Dim adapterDatos As OleDb.OleDbDataAdapter
        Dim dataSetArchivos As DataSet = New DataSet
        Dim byteArchivo As Byte() = Nothing
        conection = Nothing

        Try

            comando = New OleDb.OleDbCommand("SELECT * FROM " & nomTablaArch, conection)

            adapterDatos = New OleDb.OleDbDataAdapter(comando)
            adapterDatos.Fill(dataSetArchivos, nomTablaArch)

            Dim NumRegistros As Integer = dataSetArchivos.Tables(nomTablaArch).Rows.Count

            If (NumRegistros > 0) Then
                byteArchivo = dataSetArchivos.Tables(nomTablaArch).Rows(NumRegistros - 1).Item(nomCampoArch)
            Else
                Throw New System.Exception("(012): There is no data.")
            End If


        Catch ex As Exception
            Throw New System.Exception("ExcDB 13013: " & ex.Message())
        End Try

        Return byteArchivo

    End Function

#End Region

    ''' <summary>
    ''' Ejecuta una consulta.
    ''' </summary>
    ''' <param name="PsQuery">[in] Query que se va a consultar.</param>
    ''' <param name="PsNomTabla">[in] Tabla que se requiere obtener. Este dato también se utiliza como referencia para devolver la consulta de algún error.</param>
    ''' <returns>(DataTable) Regresa los datos de la consulta en estructura de DataTable.</returns>
    ''' <remarks></remarks>
    Public Function ejecutarSQL_Bis(ByVal PsQuery As String, ByVal PsNomTabla As String) As DataTable

        'Variables a utilizar: Comando a ejecutar en el OLEDb.
        Dim sqlCMD As OleDb.OleDbCommand
        'Variables a utilizar: Adaptador de datos del DataTable.
        Dim sqlDA As OleDb.OleDbDataAdapter
        'Variable a utilizar: Contenedor DataSet para expandir la información. 
        Dim ds As DataSet = Nothing

        ' Runs the query, fills a new DataSet under PsNomTabla and returns its first table.
        ' Failures are rethrown with the query text and code 12015.
        Try
            'Creando el comando con su select de sqlQuery.
            sqlCMD = New OleDb.OleDbCommand(PsQuery, objConn)
            'Se crea el comando para traer los datos
            sqlDA = New OleDb.OleDbDataAdapter
            sqlDA.SelectCommand = sqlCMD
            ds = New DataSet  'Crea el nuevo dataSet del encabezado
            sqlDA.Fill(ds, PsNomTabla)

            Return ds.Tables(0)

        Catch ex As Exception
            Throw New Exception("ExcDB 12015: (" & PsQuery & "). " & ex.Message())

        Finally
            ' Tables.Clear detaches the table that is being returned before ds.Clear runs. The
            ' returned table therefore keeps its rows after the DataSet is cleared and disposed.
            If ds IsNot Nothing Then
                ds.Tables.Clear()
                ds.Clear()
                ds.Dispose()

                ds = Nothing
            End If

        End Try

    End Function

#End Region

#Region "Propiedades publicas"

    ''' <summary>
    ''' Joins the two stored halves of the path, treating a missing half as empty.
    ''' </summary>
    Public Property RutaCarteraIndep() As String
        Get
            If sRutaCarteraIndep Is Nothing Then sRutaCarteraIndep = ""
            If sRutaCarteraIndep2 Is Nothing Then sRutaCarteraIndep2 = ""
            Return sRutaCarteraIndep & sRutaCarteraIndep2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                sRutaCarteraIndep = ""
                sRutaCarteraIndep2 = ""
            ElseIf value.Length > 255 Then
                sRutaCarteraIndep = value.Substring(0, 255)
                sRutaCarteraIndep2 = value.Substring(255, value.Length - 255)
            Else
                sRutaCarteraIndep = value
                sRutaCarteraIndep2 = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same two-field split as RutaCarteraIndep. For example, a 256-character value leaves 1
    ''' character in sRutaCarteraColect2.
    ''' </summary>
    Public Property RutaCarteraColect() As String
        Get
            If sRutaCarteraColect Is Nothing Then sRutaCarteraColect = ""
            If sRutaCarteraColect2 Is Nothing Then sRutaCarteraColect2 = ""
            Return sRutaCarteraColect & sRutaCarteraColect2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                sRutaCarteraColect = ""
                sRutaCarteraColect2 = ""
            ElseIf value.Length > 255 Then
                sRutaCarteraColect = value.Substring(0, 255)
                sRutaCarteraColect2 = value.Substring(255, value.Length - 255)
            Else
                sRutaCarteraColect = value
                sRutaCarteraColect2 = ""
            End If
        End Set
    End Property

    Public Property pVal_Aseg_Total_G() As Double
        Get
            Return Val_Aseg_Total_G
        End Get
        Set(ByVal value As Double)
            Val_Aseg_Total_G = value
        End Set
    End Property

    Public Property pVal_Indem_Ret_G() As Double
        Get
            Return Val_Indem_Ret_G
        End Get
        Set(ByVal value As Double)
            Val_Indem_Ret_G = value
        End Set
    End Property

    Public Property pIndem_Ret_PC_G() As Double
        Get
            Return Indem_Ret_PC_G
        End Get
        Set(ByVal value As Double)
            Indem_Ret_PC_G = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the live array. The setter copies each element into a new array and
    ''' ignores Nothing or empty input, keeping the previous value.
    ''' </summary>
    Public Property pPML() As TIPO_PRIMAS()
        Get
            Return PML_G
        End Get
        Set(ByVal value As TIPO_PRIMAS())
            If value Is Nothing Then Exit Property
            If value.Length <= 0 Then Exit Property
            ReDim PML_G(value.Length - 1)
            For i As Integer = 0 To value.Length - 1
                PML_G(i).Retenida = value(i).Retenida
                PML_G(i).Total = value(i).Total
            Next
        End Set
    End Property

    Public Property pBanPel_G() As Boolean()
        Get
            Return BanPel_G
        End Get
        Set(ByVal value As Boolean())
            ' Nothing or an empty array is ignored, so the previous flags remain.
            If value Is Nothing Then Exit Property
            If value.Length <= 0 Then Exit Property
            ReDim BanPel_G(value.Length)
            For i As Integer = 0 To value.Length - 1
                BanPel_G(i) = value(i)
            Next
        End Set
    End Property

    Public Property pPerdidaPeligro() As RES_PEL()
        Get
            Return PerdidaPeligro_G
        End Get
        Set(ByVal value As RES_PEL())
            ' Copies each element field by field, but the scenario arrays inside each element are
            ' assigned, so they are shared with the caller's array.
            If value Is Nothing Then Exit Property
            If value.Length <= 0 Then Exit Property
            ReDim PerdidaPeligro_G(value.Length)
            For i As Integer = 0 To value.Length - 1
                PerdidaPeligro_G(i).EsceRetenido = value(i).EsceRetenido
                PerdidaPeligro_G(i).EsceTotal = value(i).EsceTotal
                PerdidaPeligro_G(i).Frec = value(i).Frec
                PerdidaPeligro_G(i).NESC = value(i).NESC
                PerdidaPeligro_G(i).PPAnual = value(i).PPAnual
                PerdidaPeligro_G(i).PPDevengada = value(i).PPDevengada
                PerdidaPeligro_G(i).PPNodevengada = value(i).PPNodevengada
            Next
        End Set
    End Property

    ''' <summary>
    ''' Copies the values into a new array of the same length, so later changes to the caller's
    ''' array do not affect TR_G.
    ''' </summary>
    Public Property pTR() As Double()
        Get
            Return TR_G
        End Get
        Set(ByVal value As Double())
            If value Is Nothing Then Exit Property
            If value.Length <= 0 Then Exit Property
            ReDim TR_G(value.Length - 1)
            For i As Integer = 0 To value.Length - 1
                TR_G(i) = value(i)
            Next
        End Set
    End Property

    ''' <summary>
    ''' The array is stored as passed, not copied. Callers must keep element 0 unused, because
    ''' saving writes from index 1.
    ''' </summary>
    Public Property pArregloRetencion() As Double()
        Get
            Return ArregloRetencion
        End Get
        Set(ByVal value As Double())
            ArregloRetencion = value
        End Set
    End Property

    Public Property pArregloLimites() As Double()
        Get
            Return ArregloLimites
        End Get
        Set(ByVal value As Double())
            ArregloLimites = value
        End Set
    End Property

    ''' <summary>
    ''' Both the getter and the setter work on copies, so callers cannot change TBErrores_G through
    ''' a table they hold.
    ''' </summary>
    Public Property pTBErrores() As DataTable
        Get
            If TBErrores_G Is Nothing Then
                Return Nothing
            Else
                Return TBErrores_G.Copy()
            End If
        End Get
        Set(ByVal value As DataTable)
            If value IsNot Nothing Then TBErrores_G = value.Copy()
        End Set
    End Property

    ''' <summary>
    ''' The getter returns a copy, but the setter keeps the caller's table itself.
    ''' </summary>
    Public Property pTBAdvertencias() As DataTable
        Get
            If TBAdvertencias_G Is Nothing Then
                Return Nothing
            Else
                Return TBAdvertencias_G.Copy()
            End If
        End Get
        Set(ByVal value As DataTable)
            If value IsNot Nothing Then TBAdvertencias_G = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing is normalized to an empty string in both directions, so comparisons with
    ''' sEvalEscenarios never see Nothing.
    ''' </summary>
    Public Property TipoEvaluacion() As String
        Get
            If sTipoEval Is Nothing Then sTipoEval = ""
            Return sTipoEval
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                sTipoEval = ""
            Else
                sTipoEval = value
            End If
        End Set
    End Property

    Public Property PeligroHistorico() As String
        Get
            If sPeligroHistorico Is Nothing Then sPeligroHistorico = ""
            Return sPeligroHistorico
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                sPeligroHistorico = ""
            Else
                sPeligroHistorico = value
            End If
        End Set
    End Property

    Public Property EsenarioHistorico() As String
        Get
            If sEsenarioHistorico Is Nothing Then sEsenarioHistorico = ""
            Return sEsenarioHistorico
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                sEsenarioHistorico = ""
            Else
                sEsenarioHistorico = value
            End If
        End Set
    End Property

    Public Property PPAnualTotal() As Double
        Get
            Return dblPPAnualTotal
        End Get
        Set(ByVal value As Double)
            dblPPAnualTotal = value
        End Set
    End Property

    Public Property PPAnualRetenida() As Double
        Get
            Return dblPPAnualRetenida
        End Get
        Set(ByVal value As Double)
            dblPPAnualRetenida = value
        End Set
    End Property

#End Region

#Region "Manejo de Archivos - Zip & Decompress"

    ''' <summary>
    ''' Writes pFileToZip as the single entry of a new zip at pFileNameZip, using compression level
    ''' 9. The whole source file is read into memory first.
    ''' </summary>
    Private Function comprimirArchivo(ByVal pFileToZip As String, ByVal pFileNameZip As String) As Boolean

        Try
            Dim zipStream As New ZipOutputStream(File.Create(pFileNameZip))
            zipStream.SetLevel(9)

            'Leer el archivo en binario
            Dim fichero As FileStream = File.OpenRead(pFileToZip)
            Dim buffer(fichero.Length - 1) As Byte
            fichero.Read(buffer, 0, buffer.Length)

            ' The entry is named with the full source path. Descomprimir keeps only the file name
            ' part, so the file is extracted flat into the target folder.
            Dim entry As New ZipEntry(pFileToZip)
            entry.DateTime = DateTime.Now
            entry.Size = fichero.Length

            fichero.Close()

            zipStream.PutNextEntry(entry)
            zipStream.Write(buffer, 0, buffer.Length)

            zipStream.Finish()
            zipStream.Close()

        Catch ex As Exception
            Throw New Exception("Zip 13016: " & ex.Message())

        End Try

        Return True
    End Function

    ''' <summary>
    ''' Proceso de descompresión de archivos.
    ''' </summary>
    ''' <param name="directorio">Directorio donde se almacenara el archivo Zip</param>
    ''' <param name="zipFic">Nombre del archivo zip</param>
    ''' <param name="eliminar">Falso si no elimina el zip. Verdadero si elimina.</param>
    ''' <param name="renombrar">Falso si no cambia el nombre. Verdadero si cambia.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Descomprimir(ByVal directorio As String, Optional ByVal zipFic As String = "", _
                          Optional ByVal eliminar As Boolean = False, Optional ByVal renombrar As Boolean = False) As Boolean

        ' Extracts every entry of a zip into directorio. If zipFic is neither .zip nor .cab but
        ' names an existing folder, the first .zip file inside that folder is used.
        Dim tipo As String = zipFic.ToLower

        If tipo.EndsWith(".zip") Then

        ElseIf tipo.EndsWith(".cab") Then

        Else

            If Directory.Exists(tipo) Then
                zipFic = Directory.GetFiles(zipFic, "*.zip")(0)
            End If

        End If

        If Not File.Exists(zipFic) Then
            Throw New Exception("Unzip 13014: File not found." & Environment.NewLine & zipFic)
        End If

        ' An empty target folder means the current directory.
        If directorio = "" Then directorio = "."

        Dim fic As String

        Dim steamOut As FileStream  'Stream de Salida
        Try

            Dim entry As ZipEntry
            Dim compresor As New ZipInputStream(File.OpenRead(zipFic))

            Do

                entry = compresor.GetNextEntry()

                If entry IsNot Nothing Then

                    ' Path.GetFileName drops any folders stored in the entry name, so every entry
                    ' lands directly in directorio, and a later entry with the same name
                    ' overwrites an earlier one.
                    fic = Path.Combine(directorio, Path.GetFileName(entry.Name))
                    Try
                        ' If the folder is missing, it is created and the file is created again.
                        ' Access errors are rethrown with the entry name.
                        steamOut = File.Create(fic)  'No existe se crea
                    Catch ex As DirectoryNotFoundException
                        Directory.CreateDirectory(Path.GetDirectoryName(fic))
                        steamOut = File.Create(fic)
                    Catch ex As UnauthorizedAccessException
                        Throw New System.Exception(" (13017) " & ex.Message & Environment.NewLine & Path.GetFileName(entry.Name))
                    End Try

                    Const bloque As Integer = 2048
                    Dim size As Integer
                    ' The buffer has 2049 elements, since the bound is an index, and each read
                    ' asks for up to that many bytes.
                    Dim data(bloque) As Byte

                    Do
                        size = compresor.Read(data, 0, data.Length)

                        If size > 0 Then
                            ' Copies bytes until Read returns 0, which marks the end of the
                            ' current entry.
                            If steamOut IsNot Nothing Then steamOut.Write(data, 0, size)
                        Else
                            Exit Do
                        End If

                    Loop

                    If steamOut IsNot Nothing Then steamOut.Close()

                Else
                    Exit Do
                End If

            Loop

            compresor.Close()

        Catch ex As Exception

            Throw New Exception("Unzip 13018: " & ex.Message())

        End Try

        ' en caso de renombrar
        If (renombrar) Then
            ' Copies the zip, keeping the original and adding a ".descomprimido" suffix to the
            ' copy, and fails if that copy already exists.
            File.Copy(zipFic, zipFic & ".descomprimido")
        End If

        ' opcion paara eliminar
        If eliminar Then
            File.Delete(zipFic)
        End If


        Return True

    End Function

#End Region

    ''' <summary>
    ''' Returns the lowercase two-letter culture code that cargarProyecto compares with "en" to
    ''' choose the error and warning tables.
    ''' </summary>
    Private Function ObtenerCultura() As String
        Dim Temp As String
        Temp = System.Globalization.CultureInfo.CurrentCulture.Name
        ' First two letters of CurrentCulture.Name, lowercased: "es-MX" gives "es" and "en-US"
        ' gives "en".
        If Temp.Length >= 2 Then Temp = Temp.Substring(0, 2)
        Return LCase(Temp)
    End Function

End Class
