' Reads a project's saved results from an Access database over OLE DB into in-memory arrays and
' tables, then builds an XL object from them that the public methods work on. LoadResRH is the
' entry point and must succeed first. It opens objConn, reads each table through
' obtenerDataSetTabla and ObtenerDS, and restores compressed per-hazard arrays through
' cargarArchivosPerdidasPeligro and Descomprimir using temporary files. It disposes the connection
' in its Finally block. After that, AgregaCapa, EliminaCapa, ActualizaCapa and the getters only
' call objXL and never touch the database.
Imports System.Data.OleDb
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports WELTEZO.MiniGraph
Namespace RH_Mex.Utils
''' <summary>
''' All state is per instance and is filled by LoadResRH, so each project needs its own successful
''' load before any capa method or getter is called.
''' </summary>
Public Class Utils
    ''' <summary>
    ''' Holds one element per TBPerdidaPeligro row except the last row; its scenario and frequency
    ''' arrays are sized in LoadResRH and then filled from blobs.
    ''' </summary>
    Private PerdidaPeligro_G() As RES_PEL
    ''' <summary>
    ''' Maps each optional TBDatosGenerales column name to an ExisteCampo record, so a column can be
    ''' read only when the project file actually has it.
    ''' </summary>
    Private CamposExiste As Hashtable
    Private Const Tipo_Eval As String = "TipoEval"

    ''' <summary>
    ''' Set by LoadResRH, and read by both abrirConexion overloads for their null and existence
    ''' checks.
    ''' </summary>
    Public sRutaProyecto As String
    ''' <summary>
    ''' Root folder under which System\Structure.bin is resolved when objXL is built.
    ''' </summary>
    Private SystemPath As String

    ''' <summary>
    ''' Shared by every reader in the class; LoadResRH disposes it at the end, so the readers are
    ''' only usable while a load is running.
    ''' </summary>
    Private objConn As OleDbConnection
    Private pwdBD As String
    Private custDA As OleDbDataAdapter
    ''' <summary>
    ''' Stays Nothing until LoadResRH gets through every table, so the capa methods and getters
    ''' throw NullReferenceException if the load failed or never ran.
    ''' </summary>
    Private objXL As XL

    Private Const sTBPerdidaPeligro As String = "TBPerdidaPeligro"
    Private Const sTBPMLOrigen As String = "TBPMLOrigen"
    Private Const sTBDatosAdicionales As String = "TBDatosAdicionales"
    Private Const sTBTR As String = "TBTR"
    Private Const sTBBanderaPeligros As String = "TBBanderaPeligros"
    Private Const sTBArchSqm As String = "TBArchSqm"
    Private Const sTBDatosGenerales As String = "TBDatosGenerales"
    Private Const sTBArregloRetencionLimites As String = "TBArregloRetencionLimites"
    Private Const sTBErrores As String = "TBErrores"
    Private Const sTBAdvertencias As String = "TBAdvertencias"
    Private Const sTBErrores_Ing As String = "TBErrores_Ing"
    Private Const sTBAdvertencias_Ing As String = "TBAdvertencias_Ing"
    Private Const sTBEvalEscenarios As String = "TBEvalEscenarios"

    ''' <summary>
    ''' When TBDatosGenerales.TipoEval holds this value, LoadResRH also reads the historical
    ''' scenario row from TBEvalEscenarios.
    ''' </summary>
    Public Const sEvalEscenarios As String = "EvalEscenarios"

    ''' <summary>
    ''' Reset to an empty string only when the TBDatosGenerales table is present; otherwise it keeps
    ''' its earlier value.
    ''' </summary>
    Public FechaCorte As String
    Private nomTablaArch As String
    Private nomCampoArch As String

    Private TBErrores_G As DataTable
    Private TBAdvertencias_G As DataTable
    Private sRutaCarteraIndep As String
    Private sRutaCarteraIndep2 As String
    Private sRutaCarteraColect As String
    Private sRutaCarteraColect2 As String
    ''' <summary>
    ''' Stays Nothing when TBDatosGenerales has no rows; VB string comparison then treats it as
    ''' empty, so the scenario branch is skipped.
    ''' </summary>
    Private sTipoEval As String

    ' Trabajo con la evaluacion historica con escenarios
    Private sPeligroHistorico As String
    ''' <summary>
    ''' This field and the two totals below are filled only on the scenario branch and otherwise
    ''' keep their earlier values.
    ''' </summary>
    Private sEsenarioHistorico As String
    Private dblPPAnualTotal As Double
    Private dblPPAnualRetenida As Double

    ''' <summary>
    ''' One return-period value per TBTR row, in table order.
    ''' </summary>
    Private TR_G As Double()
    Private PML_G As TIPO_PRIMAS()
    ''' <summary>
    ''' Skips the last table row, just as PerdidaPeligro_G does, so index i of both arrays refers to
    ''' the same row.
    ''' </summary>
    Private BanPel_G As Boolean()
    Private Val_Aseg_Total_G As Double
    Private Val_Indem_Ret_G As Double
    Private Indem_Ret_PC_G As Double
    ''' <summary>
    ''' This array and ArregloLimites are 1-based: index 0 stays 0 and table row k lands at index k
    ''' + 1.
    ''' </summary>
    Private ArregloRetencion As Double()
    Private ArregloLimites As Double()
    ''' <summary>
    ''' This array and PMLPorcentajeTotal have a fixed 8 elements (indices 0 to 7).
    ''' </summary>
    Private PMLPorcentajeRet(7) As Double
    Private PMLPorcentajeTotal(7) As Double

    Public Sub New(ByVal rutaSystemRH As String)
        SystemPath = rutaSystemRH
    End Sub

    ''' <summary>
    ''' Reads the tables in a fixed order: hazard losses and their blobs, messages, the binary file,
    ''' general data, optional scenarios, PML, return periods, flags, additional data, then
    ''' retention and limits. Any failure is rethrown with the prefix "13020: ", and Nothing is
    ''' returned on success except True.
    ''' </summary>
    Public Function LoadResRH(ByVal rutaArchivo As String) As Boolean
        sRutaProyecto = rutaArchivo
        Try
            initCamposExiste()
            abrirConexion()
            Dim dataSetDatosCaratula As DataSet
            Dim row As DataRow

            Dim TBPerdPel As DataTable
            Dim TBTR As DataTable
            Dim tbBanderaPel As DataTable
            Dim TBDatosAdicionales As DataTable
            Dim TBArchSqm As DataTable
            Dim TBDatosGenerales As DataTable
            Dim TBArregloRetencionLimites As DataTable
            Dim TBEvalEscenarios As DataTable

            Dim numRegCursor As Integer

            numRegCursor = 0
            dataSetDatosCaratula = obtenerDataSetTabla(sTBPerdidaPeligro)
            TBPerdPel = dataSetDatosCaratula.Tables(sTBPerdidaPeligro)
            ' An empty TBPerdidaPeligro aborts the load; a single row is accepted and gives an
            ' empty PerdidaPeligro_G.
            If TBPerdPel.Rows.Count <= 0 Then
                Throw New Exception("(021) Table Name: TBPerdidaPeligro Rows Count is Cero.")
            End If

            ' The last row is left out: with 5 rows the upper bound is 3, so indices 0 to 3 are
            ' filled from rows 0 to 3.
            ReDim PerdidaPeligro_G(TBPerdPel.Rows.Count - 2)
            numRegCursor = 1
            For i As Integer = 0 To TBPerdPel.Rows.Count - 2
                row = TBPerdPel.Rows(i)
                PerdidaPeligro_G(i).PPAnual.Retenida = row.Item("PPAnualRet")
                PerdidaPeligro_G(i).PPAnual.Total = row.Item("PPAnualTot")
                PerdidaPeligro_G(i).PPDevengada.Retenida = row.Item("PPDevengadaRet")
                PerdidaPeligro_G(i).PPDevengada.Total = row.Item("PPDevengadaTot")
                PerdidaPeligro_G(i).PPNodevengada.Retenida = row.Item("PPNodevengadaRet")
                PerdidaPeligro_G(i).PPNodevengada.Total = row.Item("PPNodevengadaTot")

                PerdidaPeligro_G(i).NESC = row.Item("NESC")

                ' A positive count n sizes EsceRetenido to indices 0 to n-1; FileGet later reads
                ' into the array at its current size, so this sets how many values are restored. A
                ' count of 0 or less leaves it Nothing.
                Dim NumEsceRetenido As Integer = row.Item("NumEsceRetenido")
                If NumEsceRetenido <= 0 Then
                    PerdidaPeligro_G(i).EsceRetenido = Nothing
                Else
                    ReDim PerdidaPeligro_G(i).EsceRetenido(NumEsceRetenido - 1)
                End If

                Dim NumEsceTotal As Integer = row.Item("NumEsceTotal")
                If NumEsceTotal <= 0 Then
                    PerdidaPeligro_G(i).EsceTotal = Nothing
                Else
                    ReDim PerdidaPeligro_G(i).EsceTotal(NumEsceTotal - 1)
                End If

                Dim NumFrec As Integer = row.Item("NumFrec")
                If NumFrec <= 0 Then
                    PerdidaPeligro_G(i).Frec = Nothing
                Else
                    ReDim PerdidaPeligro_G(i).Frec(NumFrec - 1)
                End If
            Next

            ' Must run after the loop above, because it indexes PerdidaPeligro_G by Id and relies
            ' on the array sizes set there.
            cargarArchivosPerdidasPeligro()

            numRegCursor = 2
            Dim tabErrores As String
            ' The current culture's two-letter prefix picks the message table: "en-US" gives "en"
            ' and the English tables, while "es-MX" or any other prefix gives the Spanish ones.
            If ObtenerCultura() = "en" Then
                tabErrores = sTBErrores_Ing
            Else
                tabErrores = sTBErrores
            End If
            ' A missing or unreadable table does not stop the load; cargarErrores leaves
            ' TBErrores_G as Nothing.
            cargarErrores(tabErrores)

            numRegCursor = 3
            Dim tabAdvertencias As String
            If ObtenerCultura() = "en" Then
                tabAdvertencias = sTBAdvertencias_Ing
            Else
                tabAdvertencias = sTBAdvertencias
            End If
            cargarAdvertencias(tabAdvertencias)

            ''carga binario
            row = Nothing
            ' Only the first row's ERNFTSE column is written to the temp file; an existing file is
            ' deleted first so a stale copy cannot outlive a project with no rows.
            dataSetDatosCaratula = obtenerDataSetTabla(sTBArchSqm)
            TBArchSqm = dataSetDatosCaratula.Tables(sTBArchSqm)
            If Not TBArchSqm Is Nothing Then
                Dim bytes As Byte()
                Dim bw As BinaryWriter
                Dim rutaArchivoSqm As String

                rutaArchivoSqm = System.IO.Path.Combine(Path.GetTempPath, "ERNFTSE.sqm")
                If System.IO.File.Exists(rutaArchivoSqm) Then
                    System.IO.File.Delete(rutaArchivoSqm)
                End If

                If TBArchSqm.Rows.Count > 0 Then
                    row = TBArchSqm.Rows(0)
                    bytes = CType(row("ERNFTSE"), Byte())

                    bw = New BinaryWriter(File.Open(rutaArchivoSqm, FileMode.Create))
                    bw.Write(bytes)
                    bw.Close()
                End If
            End If

            row = Nothing
            dataSetDatosCaratula = obtenerDataSetTabla(sTBDatosGenerales)
            TBDatosGenerales = dataSetDatosCaratula.Tables(sTBDatosGenerales)
            ' Must run before the TipoEval read below, because it sets Existe for each optional
            ' column found in this table.
            verificarCampoExisteDatosGenerales(TBDatosGenerales)

            If Not TBDatosGenerales Is Nothing Then
                FechaCorte = ""
                If TBDatosGenerales.Rows.Count > 0 Then
                    row = TBDatosGenerales.Rows(0)
                    ' These values are converted to String directly, so a DBNull in any of these
                    ' columns throws and aborts the load.
                    sRutaCarteraIndep = row.Item("RutaCarteraIndep")
                    sRutaCarteraIndep2 = row.Item("RutaCarteraIndep2")
                    sRutaCarteraColect = row.Item("RutaCarteraColect")
                    sRutaCarteraColect2 = row.Item("RutaCarteraColect2")
                    FechaCorte = row.Item("FechaCorte")

                    Dim EstCampoTipoEval As ExisteCampo = CamposExiste.Item(Tipo_Eval)
                    If EstCampoTipoEval.Existe Then
                        sTipoEval = row.Item(Tipo_Eval)
                    Else
                        sTipoEval = ""
                    End If
                End If
            End If
            ''
            If sTipoEval = sEvalEscenarios Then
                row = Nothing
                dataSetDatosCaratula = obtenerDataSetTabla(sTBEvalEscenarios)
                TBEvalEscenarios = dataSetDatosCaratula.Tables(sTBEvalEscenarios)
                If Not TBEvalEscenarios Is Nothing Then
                    If TBEvalEscenarios.Rows.Count > 0 Then
                        row = TBEvalEscenarios.Rows(0)
                        sPeligroHistorico = row.Item("Peligro")
                        sEsenarioHistorico = row.Item("Escenario")
                        dblPPAnualTotal = row.Item("Total")
                        dblPPAnualRetenida = row.Item("Retenida")
                    End If
                End If
            End If

            row = Nothing
            ' The TBTR variable is reused for the PML table; with zero rows, ReDim to -1 gives an
            ' empty PML_G.
            dataSetDatosCaratula = obtenerDataSetTabla(sTBPMLOrigen)
            TBTR = dataSetDatosCaratula.Tables(sTBPMLOrigen)
            numRegCursor = 4

            ReDim PML_G(TBTR.Rows.Count - 1)
            For i As Integer = 0 To TBTR.Rows.Count - 1
                row = TBTR.Rows(i)
                PML_G(i).Retenida = row.Item("Retenida")
                PML_G(i).Total = row.Item("Total")
            Next

            row = Nothing
            dataSetDatosCaratula = obtenerDataSetTabla(sTBTR)
            TBTR = dataSetDatosCaratula.Tables(sTBTR)
            numRegCursor = 5
            ReDim TR_G(TBTR.Rows.Count - 1)
            For i As Integer = 0 To TBTR.Rows.Count - 1
                row = TBTR.Rows(i)
                TR_G(i) = row.Item("Tr")
            Next

            row = Nothing
            dataSetDatosCaratula = obtenerDataSetTabla(sTBBanderaPeligros)
            tbBanderaPel = dataSetDatosCaratula.Tables(sTBBanderaPeligros)
            ' Drops the last row in the same way as TBPerdidaPeligro, keeping the flag and hazard
            ' indices aligned.
            ReDim BanPel_G(tbBanderaPel.Rows.Count - 2)
            For i As Integer = 0 To tbBanderaPel.Rows.Count - 2
                row = tbBanderaPel.Rows(i)
                BanPel_G(i) = row.Item("BanPel")
            Next

            row = Nothing
            dataSetDatosCaratula = obtenerDataSetTabla(sTBDatosAdicionales)
            TBDatosAdicionales = dataSetDatosCaratula.Tables(sTBDatosAdicionales)
            numRegCursor = 6

            ' With no rows, the three totals keep their previous values (0 on the first load).
            If TBDatosAdicionales.Rows.Count > 0 Then
                row = TBDatosAdicionales.Rows(0)
                Val_Aseg_Total_G = row.Item("Val_Aseg_Total")
                Val_Indem_Ret_G = row.Item("Val_Indem_Ret")
                Indem_Ret_PC_G = row.Item("Indem_Ret_PC")
            End If

            row = Nothing
            dataSetDatosCaratula = obtenerDataSetTabla(sTBArregloRetencionLimites)
            TBArregloRetencionLimites = dataSetDatosCaratula.Tables(sTBArregloRetencionLimites)
            numRegCursor = 7

            ' Sized to the row count, not count - 1, to make room for the unused index 0: with 3
            ' rows, both arrays have indices 0 to 3.
            ReDim ArregloRetencion(TBArregloRetencionLimites.Rows.Count)
            ReDim ArregloLimites(TBArregloRetencionLimites.Rows.Count)

            For i As Integer = 0 To TBArregloRetencionLimites.Rows.Count - 1
                row = TBArregloRetencionLimites.Rows(i)
                ArregloRetencion(i + 1) = row.Item("Retencion")
                ArregloLimites(i + 1) = row.Item("Limites")
            Next

            numRegCursor = 8
            ' Length 2 means exactly one row. Its limit is clamped to Val_Indem_Ret_G: for
            ' example, a limit of 500 with Val_Indem_Ret_G at 300 becomes 300.
            If ArregloLimites.Length = 2 Then
                If ArregloLimites(1) > Val_Indem_Ret_G Then
                    ArregloLimites(1) = Val_Indem_Ret_G
                End If
            End If
            ' Built only after every array above is filled; a first capa is added with
            ' Val_Indem_Ret_G and 100, and then Calcula runs.
            objXL = New XL(Path.Combine(SystemPath, "System", "Structure.bin"), PerdidaPeligro_G, BanPel_G, Val_Indem_Ret_G)
            objXL.AgregarUnaCapa(Val_Indem_Ret_G, 100)
            objXL.Calcula()
            Return True

        Catch ex As Exception
            Throw New Exception("13020: " & ex.Message)
        Finally
            ' Runs on success and on failure alike; after this point, no method in the class reads
            ' the database again.
            If Not objConn Is Nothing Then objConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Each mutator calls Calcula right after changing objXL, so the getters below return results
    ''' that include the change.
    ''' </summary>
    Public Sub AgregaCapa(ByVal LimiteCapa As Double, ByVal Retencion As Double)
        objXL.AgregarUnaCapa(LimiteCapa, Retencion)
        objXL.Calcula()
    End Sub
    ''' <summary>
    ''' The Double index goes through CInt, which rounds half to even: 2.5 becomes 2 and 3.5 becomes
    ''' 4.
    ''' </summary>
    Public Sub EliminaCapa(ByVal indiceCapa As Double)
        objXL.EliminarCapa(CInt(indiceCapa))
        objXL.Calcula()
    End Sub
    Public Sub ActualizaCapa(ByVal indiceCapa As Double, ByVal limite As Double, ByVal retencion As Double)
        objXL.ActualizaCapa(CInt(indiceCapa), limite, retencion)
        objXL.Calcula()
    End Sub
    ''' <summary>
    ''' The getters return whatever objXL produces and need a successful LoadResRH first.
    ''' </summary>
    Public Function getDataTablePML() As DataTable
        Return objXL.getXLData()
    End Function
    Public Function getXLCurveTrs() As Double(,)
        Return objXL.curvaPerdidaBruta()
    End Function
    Public Function getXLCurveTasas() As Double(,)
        Return objXL.curvaPerdidaBrutaTasas()
    End Function
    Public Function getPrimas() As DataTable
        Return objXL.getPrimas()
    End Function
    ''' <summary>
    ''' Every optional column starts with Existe = False; a new optional column must be added here
    ''' to be detected.
    ''' </summary>
    Private Sub initCamposExiste()
        Dim estCampo As ExisteCampo
        CamposExiste = New Hashtable

        'Agregar aqui los nuevos campos.
        estCampo.NombreCampo = Tipo_Eval
        estCampo.Existe = False
        CamposExiste.Add(Tipo_Eval, estCampo)
    End Sub
#Region "Subroutines relacionadas con las Tablas madres"
    ''' <summary>
    ''' Abre la conexion a la base de datos del proyecto.
    ''' </summary>
    Private Function abrirConexion() As Boolean

        ' Both checks apply to sRutaProyecto. If the first Open fails, the same connection string
        ' is tried once more, and only the second failure is thrown as ExcDB 13001.
        If sRutaProyecto Is Nothing Then
            Throw New Exception("ExcDB 13002: The files is Nothing, Access denied.")
        End If

        If File.Exists(sRutaProyecto) = False Then
            Throw New Exception("ExcDB 13002 (a): File not found.")
        End If

        Try
            objConn = New OleDbConnection("Data Source=" & sRutaProyecto & "; Provider=Microsoft.ACE.OLEDB.12.0; Jet OLEDB:Database Password = '';")
            objConn.Open()
        Catch ex As Exception
            objConn = Nothing
        End Try

        If (objConn Is Nothing) = True Then
            Try
                objConn = New OleDbConnection("Data Source=" & sRutaProyecto & "; Provider=Microsoft.ACE.OLEDB.12.0; Jet OLEDB:Database Password = '';")
                objConn.Open()
            Catch ex As Exception
                Throw New Exception("ExcDB 13001: " & ex.Message)
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' The first attempt opens rutaArchivo and the fallback opens sRutaProyecto; the null and
    ''' existence checks apply only to sRutaProyecto.
    ''' </summary>
    Private Function abrirConexion(ByVal rutaArchivo As String) As Boolean

        If sRutaProyecto Is Nothing Then
            Throw New Exception("ExcDB 13002: The files is Nothing, Access denied.")
        End If

        If File.Exists(sRutaProyecto) = False Then
            Throw New Exception("ExcDB 13002 (a): File not found.")
        End If

        Try
            objConn = New OleDbConnection("Data Source=" & rutaArchivo & "; Provider=Microsoft.ACE.OLEDB.12.0; Jet OLEDB:Database Password = '';")
            objConn.Open()
        Catch ex As Exception
            objConn = Nothing
        End Try

        If (objConn Is Nothing) = True Then
            Try
                objConn = New OleDbConnection("Data Source=" & sRutaProyecto & "; Provider=Microsoft.ACE.OLEDB.12.0; Jet OLEDB:Database Password = '';")
                objConn.Open()
            Catch ex As Exception
                Throw New Exception("ExcDB 13001: " & ex.Message)
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Throws ExcDB 13009 when the named table is missing from the DataSet; an empty table passes
    ''' through, and callers deal with zero rows.
    ''' </summary>
    Private Function obtenerDataSetTabla(ByVal nombreTabla As String) As DataSet
        Dim dataSetDatosCaratula As DataSet = Nothing
        Try
            ObtenerDS(dataSetDatosCaratula, nombreTabla)
            If dataSetDatosCaratula Is Nothing Then
                Throw New Exception(Environment.NewLine & "dataSetCaratula Is Nothing")
            End If
            If dataSetDatosCaratula.Tables(nombreTabla) Is Nothing Then
                Throw New Exception("The table " & nombreTabla & " is Nothing.")
            End If
            If dataSetDatosCaratula.Tables(nombreTabla).Rows.Count <= 0 Then
            End If
        Catch ex As Exception
            Throw New Exception("ExcDB 13009: " & ex.Message)
        End Try
        Return dataSetDatosCaratula
    End Function

    ''' <summary>
    ''' The table name is concatenated into the SELECT and also used as the DataSet table name, so
    ''' callers can look the table up by that same name.
    ''' </summary>
    Private Function ObtenerDS(ByRef encabezadoDS As DataSet, ByVal PsNomTabla As String) As Boolean
        Try
            Dim oleCmd As New OleDbCommand("SELECT * FROM " & PsNomTabla, objConn)
            custDA = New OleDbDataAdapter()
            custDA.SelectCommand = oleCmd
            encabezadoDS = New DataSet()
            custDA.Fill(encabezadoDS, PsNomTabla)
        Catch ex As Exception
            Throw New Exception(" -13004: (" & PsNomTabla & "). " & ex.Message)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' For each hazard index i, reads the TB_ArchEsceRetTotalFrec rows whose Id equals i. It then
    ''' restores EsceRetenido, EsceTotal and Frec from zipped blobs in the last such row by writing
    ''' each blob to a temp zip, extracting it into DirTemp and reading the .bin with FileGet.
    ''' </summary>
    Private Sub cargarArchivosPerdidasPeligro()
        Dim DirTemp As String
        Dim rutaArchdatos As String
        Dim rutaZip As String
        Dim rutaArchAEliminar As String = ""
        Dim Datos() As Byte
        Dim busquedaSql As String
        Dim numFileBIN As Integer

        rutaArchAEliminar = ""
        rutaArchdatos = ""
        rutaZip = ""

        Try
            Datos = Nothing
            nomTablaArch = "TB_ArchEsceRetTotalFrec"
            rutaArchdatos = Path.Combine(Path.GetTempPath, "ArchPerdPeligro")

            ' The folder name carries day, hour and minute: on day 5 at 14:07 it is
            ' ArchPerdPeligro5_14_7 under the temp path, and it is removed in Finally.
            DirTemp = Path.Combine(Path.GetTempPath, "ArchPerdPeligro" & Day(Now) & "_" & Hour(Now) & "_" & Minute(Now))

            If System.IO.Directory.Exists(DirTemp) = False Then
                'MUST CONTAIN A DIRECTORY PATH!!!!
                System.IO.Directory.CreateDirectory(DirTemp) ' INSTEAD OF CREATEFILE
            End If

            For i As Integer = 0 To PerdidaPeligro_G.Length - 1
                nomCampoArch = "EsceRetenido"
                Dim Adaptador As OleDbDataAdapter = Nothing
                Dim dsref As DataSet = Nothing

                dsref = New DataSet
                ' The array index itself is the Id, so row Id k feeds PerdidaPeligro_G(k).
                busquedaSql = "SELECT * FROM " & nomTablaArch & " WHERE Id = " & i
                Dim dataCommand As New OleDbCommand(busquedaSql, objConn)

                Adaptador = New OleDbDataAdapter(dataCommand)
                Adaptador.Fill(dsref, nomTablaArch)

                Dim numRegs As Integer
                numRegs = dsref.Tables(nomTablaArch).Rows.Count
                ' With no matching row, all three arrays become Nothing, overriding the sizes set
                ' in LoadResRH.
                If numRegs <= 0 Then
                    PerdidaPeligro_G(i).EsceRetenido = Nothing
                    PerdidaPeligro_G(i).EsceTotal = Nothing
                    PerdidaPeligro_G(i).Frec = Nothing
                Else
                    ' When several rows share an Id, only the last one returned is used.
                    Datos = CType(dsref.Tables(nomTablaArch).Rows(numRegs - 1)(nomCampoArch), Byte())

                    ' A blob of 2 bytes or fewer is treated as empty, and the array becomes
                    ' Nothing.
                    If Datos.Length > 2 Then
                        ' rutaArchdatos has no trailing separator, so this gives a file such as
                        ' ArchPerdPeligroEsceRetenido14_7_33.zip directly in the temp folder.
                        rutaArchAEliminar = rutaArchdatos & "EsceRetenido" & Hour(Now) & "_" & Minute(Now) & "_" & Second(Now) & ".zip"
                        Dim bw = New BinaryWriter(File.Open(rutaArchAEliminar, FileMode.Create))
                        bw.Write(Datos)
                        bw.Close()

                        Descomprimir(DirTemp, rutaArchAEliminar, False, False)

                        ' Takes the first .bin in DirTemp; deleting each .bin after it is read
                        ' stops the next lookup from picking up an earlier extract.
                        rutaZip = Directory.GetFiles(DirTemp, "*.bin")(0)
                        numFileBIN = FreeFile()
                        FileOpen(numFileBIN, rutaZip, OpenMode.Binary)
                        ' FileGet fills the array at the size ReDim gave it in LoadResRH.
                        FileGet(numFileBIN, PerdidaPeligro_G(i).EsceRetenido)
                        FileClose(numFileBIN)

                        ' Cleanup failures are ignored, so a locked file does not abort the load.
                        Try
                            System.IO.File.Delete(rutaZip)
                            System.IO.File.Delete(rutaArchAEliminar)
                        Catch ex As Exception
                        End Try

                    Else
                        PerdidaPeligro_G(i).EsceRetenido = Nothing
                    End If

                    ' Same steps as EsceRetenido, applied to the EsceTotal column of the same row.
                    nomCampoArch = "EsceTotal"
                    Datos = CType(dsref.Tables(nomTablaArch).Rows(numRegs - 1)(nomCampoArch), Byte())
                    If Datos.Length > 2 Then
                        rutaArchAEliminar = rutaArchdatos & "EsceTotal" & Hour(Now) & "_" & Minute(Now) & "_" & Second(Now) & ".zip"
                        Dim bw = New BinaryWriter(File.Open(rutaArchAEliminar, FileMode.Create))
                        bw.Write(Datos)
                        bw.Close()

                        Descomprimir(DirTemp, rutaArchAEliminar, False, False)

                        rutaZip = Directory.GetFiles(DirTemp, "*.bin")(0)
                        numFileBIN = FreeFile()
                        FileOpen(numFileBIN, rutaZip, OpenMode.Binary)
                        FileGet(numFileBIN, PerdidaPeligro_G(i).EsceTotal)
                        FileClose(numFileBIN)

                        Try
                            System.IO.File.Delete(rutaZip)
                            System.IO.File.Delete(rutaArchAEliminar)
                        Catch ex As Exception
                        End Try
                    Else
                        PerdidaPeligro_G(i).EsceTotal = Nothing
                    End If

                    ' Same steps again, for the Frec column.
                    nomCampoArch = "Frec"
                    Datos = CType(dsref.Tables(nomTablaArch).Rows(numRegs - 1)(nomCampoArch), Byte())
                    If Datos.Length > 2 Then
                        rutaArchAEliminar = rutaArchdatos & "Frec" & Hour(Now) & "_" & Minute(Now) & "_" & Second(Now) & ".zip"
                        Dim bw = New BinaryWriter(File.Open(rutaArchAEliminar, FileMode.Create))
                        bw.Write(Datos)
                        bw.Close()

                        Descomprimir(DirTemp, rutaArchAEliminar, False, False)

                        rutaZip = Directory.GetFiles(DirTemp, "*.bin")(0)
                        numFileBIN = FreeFile()
                        FileOpen(numFileBIN, rutaZip, OpenMode.Binary)
                        FileGet(numFileBIN, PerdidaPeligro_G(i).Frec)
                        FileClose(numFileBIN)

                        Try
                            System.IO.File.Delete(rutaZip)
                            System.IO.File.Delete(rutaArchAEliminar)
                        Catch ex As Exception
                        End Try

                    Else
                        PerdidaPeligro_G(i).Frec = Nothing
                    End If
                End If
            Next

        Catch ex As Exception
            Try
                System.IO.File.Delete(rutaArchAEliminar)
            Catch ex3 As Exception

            End Try

            Throw New Exception("(cargarArchivosPerdidasPeligro) " & ex.Message)
        Finally
            ' Releases the file handle if an exception struck between FileOpen and FileClose.
            FileClose(numFileBIN)
            Try
                ' Deletes the extraction folder and its contents; a failure here is ignored.
                System.IO.Directory.Delete(DirTemp, True)
            Catch ex2 As Exception

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Returns the lower-cased first two letters of the current culture name, such as "en" for
    ''' "en-GB".
    ''' </summary>
    Private Function ObtenerCultura() As String
        Dim cult As String
        Dim cultAbrev As String

        cult = System.Globalization.CultureInfo.CurrentCulture.Name
        cultAbrev = Strings.Left(cult, 2)
        Return LCase(cultAbrev)
    End Function

    ''' <summary>
    ''' Copies the result and disposes the original; any failure leaves TBErrores_G as Nothing
    ''' instead of throwing.
    ''' </summary>
    Private Sub cargarErrores(ByVal NombreTBErrores As String)
        Try
            Dim SQL As String
            SQL = "SELECT * FROM " & NombreTBErrores
            Dim tblResults As DataTable
            tblResults = ejecutarSQL_Bis(SQL, NombreTBErrores)
            TBErrores_G = tblResults.Copy
            tblResults.Dispose()
            tblResults = Nothing
        Catch ex As Exception
            TBErrores_G = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the returned table itself rather than a copy; any failure leaves TBAdvertencias_G as
    ''' Nothing.
    ''' </summary>
    Private Sub cargarAdvertencias(ByVal NombreTBAdvertencias As String)
        Try
            Dim SQL As String
            SQL = "SELECT * FROM " & NombreTBAdvertencias
            TBAdvertencias_G = ejecutarSQL_Bis(SQL, NombreTBAdvertencias)
        Catch ex As Exception
            TBAdvertencias_G = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Returns the first table of the filled DataSet. In Finally, Tables.Clear runs before Clear,
    ''' which detaches the returned table so clearing the set does not wipe its rows.
    ''' </summary>
    Private Function ejecutarSQL_Bis(ByVal PsQuery As String, ByVal PsNomTabla As String) As DataTable
        Dim oleCmd As OleDbCommand
        Dim oledr As OleDbDataAdapter
        Dim dtresp As DataSet = Nothing

        Try
            oleCmd = New OleDbCommand(PsQuery, objConn)
            oledr = New OleDbDataAdapter()
            oledr.SelectCommand = oleCmd
            dtresp = New DataSet()
            oledr.Fill(dtresp, PsNomTabla)
            Return dtresp.Tables(0)
        Catch ex As Exception
            Throw New Exception("ExcDB 12015: (" & PsQuery & "). " & ex.Message)
        Finally
            If Not dtresp Is Nothing Then
                dtresp.Tables.Clear()
                dtresp.Clear()
                dtresp.Dispose()
                dtresp = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' ExisteCampo is a value type, as its use without New in initCamposExiste shows, so changing a
    ''' copy cannot update the boxed entry. The map is therefore rebuilt, which also avoids changing
    ''' the Hashtable while it is being enumerated.
    ''' </summary>
    Private Sub verificarCampoExisteDatosGenerales(ByRef TBDatosGenerales As DataTable)
        Dim campo As DataColumn
        Dim campoExiste As Boolean
        Dim EstCampoExiste As ExisteCampo
        Dim hsNuevoCampoExiste As New Hashtable

        For Each de As DictionaryEntry In CamposExiste
            EstCampoExiste = CType(de.Value, ExisteCampo)
            campoExiste = False
            For Each campo In TBDatosGenerales.Columns
                If EstCampoExiste.NombreCampo = campo.ColumnName Then
                    campoExiste = True
                    EstCampoExiste.Existe = True
                    hsNuevoCampoExiste.Add(EstCampoExiste.NombreCampo, EstCampoExiste)
                End If
            Next
            If campoExiste = False Then
                hsNuevoCampoExiste.Add(EstCampoExiste.NombreCampo, EstCampoExiste)
            End If
        Next
        CamposExiste.Clear()
        CamposExiste = hsNuevoCampoExiste
    End Sub

    ''' <summary>
    ''' Accepts a .zip or .cab path, or a folder, in which case the first .zip inside is used. It
    ''' extracts every entry into directorio, then copies the archive to ".descomprimido" when
    ''' renombrar is set and deletes it when eliminar is set.
    ''' </summary>
    Private Function Descomprimir(directorio As String, Optional zipFic As String = "", Optional eliminar As Boolean = False, Optional renombrar As Boolean = False) As Boolean
        Dim tempo As String = zipFic.ToLower

        If tempo.EndsWith(".zip") Then
            tempo = tempo
        ElseIf tempo.EndsWith(".cab") Then
            tempo = tempo
        Else
            If Directory.Exists(tempo) Then
                zipFic = Directory.GetFiles(zipFic, "*.zip")(0)
            End If
        End If

        If File.Exists(zipFic) = False Then
            Throw New Exception("Unzip 13014: File not found." & Environment.NewLine & zipFic)
        End If

        ' An empty target folder means the current directory.
        If directorio = "" Then
            directorio = "."
        End If

        Dim inputstream As ICSharpCode.SharpZipLib.Zip.ZipInputStream = Nothing
        Dim streamWriter As FileStream = Nothing
        Try
            inputstream = New ICSharpCode.SharpZipLib.Zip.ZipInputStream(System.IO.File.OpenRead(zipFic))
            Dim entrada As ICSharpCode.SharpZipLib.Zip.ZipEntry

            Do While True
                'Saca el siguiente fichero del zip
                entrada = inputstream.GetNextEntry()
                If entrada Is Nothing Then Exit Do

                'Procesa el próximo path y fichero extrayendo éste último
                Dim ficheroFinal As String
                ' Entry paths are flattened to the file name alone, so "a/b/x.bin" goes to
                ' directorio\x.bin and entries with the same name overwrite each other.
                ficheroFinal = Path.Combine(directorio, Path.GetFileName(entrada.Name))

                streamWriter = Nothing
                Try
                    streamWriter = File.Create(ficheroFinal)
                Catch ex As System.IO.DirectoryNotFoundException
                    ' If the target folder is missing, it is created and the file creation is
                    ' tried once more.
                    System.IO.Directory.CreateDirectory(Path.GetDirectoryName(ficheroFinal))
                    streamWriter = File.Create(ficheroFinal)
                Catch ex2 As UnauthorizedAccessException
                    Throw New Exception(" (13017) " & ex2.Message & Environment.NewLine & Path.GetFileName(entrada.Name))
                End Try

                'descomprime por bloques
                Dim data(2048) As Byte
                Do While True
                    Dim len As Integer = inputstream.Read(data, 0, data.Length)
                    If len > 0 Then
                        If Not streamWriter Is Nothing Then
                            streamWriter.Write(data, 0, len)
                        End If
                    Else
                        Exit Do
                    End If
                Loop
                If Not streamWriter Is Nothing Then
                    streamWriter.Close()
                End If
            Loop

            ' Closing here, and again in Finally, releases the archive whether extraction succeeds
            ' or throws "Unzip 13018".
            inputstream.Close()
        Catch ex As Exception
            Throw New Exception("Unzip 13018: " & ex.Message)
        Finally
            If Not streamWriter Is Nothing Then streamWriter.Close()
            If Not inputstream Is Nothing Then inputstream.Close()
        End Try

        If renombrar = True Then
            System.IO.File.Copy(zipFic, zipFic & ".descomprimido")
        End If

        If eliminar = True Then
            System.IO.File.Delete(zipFic)
        End If
        Return True
    End Function


#End Region


End Class
End Namespace
