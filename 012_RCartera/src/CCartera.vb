' Loads the independent-policy table into memory as buildings of a single policy header, checking
' each row and gathering errors and warnings into the shared lists and counters.
' CargaIndependientes first reads only the table headers to confirm the required coverage columns
' exist. It then walks every record with one reused DataRow, filters rows by model, sums and
' reserve flag, and hands good rows to AgregaEdificio. Progress events are raised along the way,
' and the Matar flag can stop the load early. Only a completed load registers the policy, writes
' the error file and stores the threats.
Option Strict Off
Option Explicit On 

Imports WELTEZO.Seguro
Imports WELTEZO.FileTypes
Imports Crisis.Geometry
Imports R.ClasesGenerales
Imports Varias = R.ClasesVarias
Imports Microsoft.Data.Sqlite
Imports System.IO
Imports System.IO.MemoryMappedFiles
Imports System.Runtime.Serialization.Formatters.Binary

Partial Public Class CCartera

    ''' <summary>
    ''' Public list of building data, exposed directly to callers rather than through a property.
    ''' </summary>
    Public Edificios As List(Of R.Cartera.DatosEdificioInterno) = New List(Of R.Cartera.DatosEdificioInterno)

    Private RiesgosNoValuables As ArrayList = New ArrayList()
    Private mvarPolizas() As CabezaPoliza

    ''' <summary>
    ''' Starts as BoundingBox.Null so that the first real extent has nothing to merge with.
    ''' </summary>
    Private mvarLimites As BoundingBox = BoundingBox.Null

    ''' <summary>
    ''' Entries here carry the table name plus "*" as a prefix; the per-portfolio lists below hold
    ''' the same messages without that prefix.
    ''' </summary>
    Private mvarErrores As ArrayList = New ArrayList()
    Private mvarAdvertencias As ArrayList = New ArrayList()

    ' Arraylist para almacenar el numero de errores y advertencias por cartera

    Private mvarErroresIndependientes As ArrayList = New ArrayList()
    Private mvarAdvertenciasIndependientes As ArrayList = New ArrayList()

    Private mvarErroresColectivas As ArrayList = New ArrayList()
    Private mvarAdvertenciasColectivas As ArrayList = New ArrayList()

    Private mvarErroresRiesgosNoValuables As ArrayList = New ArrayList()
    Private mvarAdvertenciasRiesgosNoValuables As ArrayList = New ArrayList()

    Private mvarErroresCumulos As ArrayList = New ArrayList()
    Private mvarAdvertenciasCumulos As ArrayList = New ArrayList()

    ''' <summary>
    ''' Set at the start of each load and passed to EscribeErroresAdvertencias, so the error writer
    ''' knows which portfolio type produced the messages.
    ''' </summary>
    Private TipoErrAd As CCartera.TipoPoliza

    ' Coberturas

    Private mvarIndemRetIndependientes As Hashtable = New Hashtable()
    Private mvarIndemRetAgrupadas As Hashtable = New Hashtable()

    Private mvarIndemBrutoIndependientes As Hashtable = New Hashtable()
    Private mvarIndemBrutoColectivas As Hashtable = New Hashtable()

    Private mvarAsegurable As Hashtable = New Hashtable()
    Private mvarAsegurableRetenido As Hashtable = New Hashtable()

    Private mvarValorHumano As Hashtable = New Hashtable()

    Private mvarAdvertenciasHT As Hashtable = New Hashtable()
    Private mvarErroresHT As Hashtable = New Hashtable()

    Private mvarRiesgosNoValuables As Hashtable = New Hashtable()
    Public HashRiesgosNoValuables As Hashtable = New Hashtable()

    Private mvarTablaIndependientes As String = ""
    Private mvarTablaColectivas As String = ""
    Private mvarTablaCumulos As String = ""

    Private mvarTablaRiesgosNoValuables As String = ""

    Public Event Avance As AvanceEventHandler
    Public Event AvanceRegistros As AvanceRegistrosEventHandler
    Public Event NumeroPolizas As NumeroPolizasEventHandler
    Public Event NumAdvertencias As NumAdvertenciasEventHandler
    Public Event GeneraConteoErroresXCartera As GeneraConteoErroresXCarteraEventHandler

    Private mvarAmenzas As ArrayList = New ArrayList()


    ''' <summary>
    ''' Cancellation flag polled inside the row loop; when it is set, the load closes the
    ''' connection, writes the errors collected so far and exits without calling AgregaPoliza.
    ''' </summary>
    Public Matar As Boolean = False

    ''' <summary>
    ''' These running totals are not reset inside CargaIndependientes, so the final totals it
    ''' reports include anything counted before the call.
    ''' </summary>
    Private NumAdvertenciasGlobal As Integer = 0
    Private NumErroresGlobal As Integer = 0
    Private NumRevisadasGlobal As Integer = 0

    Private NumErrIndependientes As Integer = 0
    Private NumErrColectivas As Integer = 0
    Private NumErrRiesgosNoValuables As Integer = 0
    Private NumErrCumulos As Integer = 0

    ''' <summary>
    ''' Set to True when a row fails and cleared after each fully processed row and at the end of
    ''' the load.
    ''' </summary>
    Private TieneErrores As Boolean = False
    Private dsCartera As DataSet = Nothing

    Private con As SqliteConnection
    Private cmd As SqliteCommand
    Private rdr As SqliteDataReader
    Private cols As DataColumnCollection

    Private dicEdis As New Dictionary(Of Integer, Long)()

    Private fsCartera As FileStream
    Private brCartera As BinaryReader
    Private bfCartera As BinaryFormatter

    Private mmf As MemoryMappedFile
    Private mmv As MemoryMappedViewStream

#Region "ENTORNO"

    ''' <summary>
    ''' Selects the resource culture once, so every message built later uses that language.
    ''' </summary>
    Public Sub New()
        AsignarCultura()
    End Sub
    ''' <summary>
    ''' Passing -1 for both limits asks Windows to trim the process working set. Any failure is
    ''' swallowed, because trimming only helps memory use and must never stop a load.
    ''' </summary>
    Private Sub ClearMemory()
        Try
            Dim currentProcess As Process = Process.GetCurrentProcess()

            SetProcessWorkingSetSize(currentProcess.Handle, -1, -1)
        Catch ex As Exception

        End Try

    End Sub
    Private Declare Auto Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal procHandle As IntPtr, ByVal min As Int32, ByVal max As Int32) As Boolean

    ''' <summary>
    ''' Only the two-letter language prefix matters. For example, "en-US" becomes "en" and selects
    ''' English, while "fr-FR" becomes "fr" and falls back to Spanish.
    ''' </summary>
    Private Sub AsignarCultura()
        Dim CultureName As String = Globalization.CultureInfo.CurrentCulture.Name
        If CultureName.Length >= 2 Then CultureName = CultureName.Substring(0, 2)
        CultureName = CultureName.ToLower

        Dim cultura As New System.Globalization.CultureInfo("es")

        If CultureName = "en" Then cultura = New System.Globalization.CultureInfo("en")

        My.Resources.Idioma.Culture = cultura
    End Sub
#End Region


#Region "CARTERA"

    Public Sub CargaIndependientes(ByVal tablaIndependientes As String, ByVal fechaDeCorte As Date, _
    ByVal listaAmenazas As ArrayList, ByVal paisesAutorizados As Hashtable, _
    ByVal modelosAutorizados As Hashtable, ByVal archivoErrores As String, ByVal nombreTablaInd As String, _
    ByVal VersionCompleta As Boolean, Optional ByVal NumCorrida As Byte = 0, Optional ByVal RealizandoEvaluacionEsc As Boolean = False, Optional RealizandoVerificacion As Boolean = False)
        '************************************************************************************************************
        '* DESCRIPCION: Subrutina que mete la cartera a memoria
        '* PARAMETROS: cartera independientes, fecha de corte, lista de amenazas, paises autorizados,
        '*             modelos de vulnerabilidad autorizados, archivo para escribir errores, tabla de errores
        '*
        '* HISTORIA DE CAMBIOS
        '* dd/mm/aaaa - nombre - cambio
        '* 31/08/2007 - adaptar a R4.6
        '* 26/10/2009 - No procesar polizas independientes sin coberturas
        '*************************************************************************************************************

        Dim nombreTablaInde As String = Nothing
        TipoErrAd = CCartera.TipoPoliza.independiente
        ' With no table name given, the default table "TB_Incisos" is read.
        If Not nombreTablaInd Is Nothing Then
            nombreTablaInde = nombreTablaInd
        Else
            nombreTablaInde = "TB_Incisos"
        End If

        ' A short-lived connection reads only the column headers, so missing coverages are found
        ' before any record is loaded.
        Dim ordenColumnas As DataColumnCollection = Nothing
        Dim BD As BDClass = New BDClass()
        BD.AbrirConexion(tablaIndependientes)
        BD.ObtieneEncabezados(nombreTablaInde, ordenColumnas)
        BD.CerrarConexion()

        BD = Nothing
        GC.Collect()

        Dim coberturasFaltantes As ArrayList = VerificaEncabezadoDeTabla(modelosAutorizados, ordenColumnas)
        ' If any required column is missing, one error per column is logged and the method
        ' returns. No rows are loaded, no policy is added, and the table path is not stored.
        If coberturasFaltantes.Count > 0 Then
            'manda los errores indicando las coberturas que se necesitan
            For Each col As String In coberturasFaltantes
                mvarErrores.Add(nombreTablaInde & "*" & My.Resources.Idioma.CarteraIndependiente & My.Resources.Idioma.PolizasIndependientes_ & col)
                mvarErroresIndependientes.Add(My.Resources.Idioma.PolizasIndependientes_ & col)

                NumErroresGlobal += 1
            Next
            EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)

            Exit Sub

        End If

        ' One header collects every accepted building from this table and is registered once,
        ' after the loop ends.
        Dim pol As CabezaPoliza = New CabezaPoliza(TiposPoliza.independiente, "INDEP", "INDEP", False)

        Dim NumRevisadas As Integer = 0
        Dim BD2 As BDClass = New BDClass()
        Dim Revisadas As Integer = 0

        BD2.AbrirConexion(tablaIndependientes)

        BD2.Obtener_NumReg(nombreTablaInde)
        BD2.CrearColumnas(nombreTablaInde)

        Dim NumReg As Integer = BD2.NumReg

        Dim infSS As Varias.Relojito = New Varias.Relojito(NumReg, My.Resources.Idioma.CargandoIndependientes)

        ' One row object is refilled by ObtenerRegistro on each pass, so no value from a row may
        ' be kept after its pass ends.
        Dim fila As DataRow = BD2.miDataTable.NewRow()

        Dim tPAgr As Double = 0
        Dim tPAsgEdif As Double = 0
        Dim sInc As Double = 0
        Dim sEdi As Double = 0

        For I As Integer = 1 To NumReg Step 1

            BD2.ObtenerRegistro(fila)

            Dim modelo As String = fila.Item("RAMO").ToString.Trim
            ' Rows whose RAMO is not a key of modelosAutorizados are logged and skipped. Revisadas
            ' is not advanced for them, so the progress figure stays where it was.
            If modelosAutorizados.Contains(modelo) = False Then

                mvarErrores.Add(nombreTablaInde & "*" & My.Resources.Idioma.CarteraIndependiente & _
                                                    String.Format(My.Resources.Idioma.ElRegistroNoEstaDentroModelosAutorizados, fila.Item("NUM_REGISTRO").ToString))
                mvarErroresIndependientes.Add(String.Format(My.Resources.Idioma.ElRegistroNoEstaDentroModelosAutorizados, fila.Item("NUM_REGISTRO").ToString))
                NumErroresGlobal += 1
                NumErrIndependientes += 1
                TieneErrores = True
                If Matar Then
                    BD2.CerrarConexion()
                    EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
                    Exit Sub
                End If
                RaiseEvent Avance(infSS.Mensaje(Revisadas), infSS.AvancePorcentaje(Revisadas))
                GoTo Siguiente
            End If

            Dim poliz As String = fila.Item("NUM_POLIZA").ToString.Trim
            Try
                ' The limit sum treats DBNull as 0, but the insurable-value sum has no null guard.
                ' A null or non-numeric value there throws, both sums reset to 0, and the 0 > 0
                ' check lets the row through. Example: limits 100+50+0+0 = 150 against insurable
                ' values 120+20+0+0 = 140 gives 150 > 140, so the row is rejected.
                sInc = CDbl(VBUtils.IIf(VBUtils.IsDBNull(fila.Item("INM_LIMITE_MAXIMO")), 0, fila.Item("INM_LIMITE_MAXIMO"))) + CDbl(VBUtils.IIf(VBUtils.IsDBNull(fila.Item("CONT_LIMITE_MAXIMO")), 0, fila.Item("CONT_LIMITE_MAXIMO"))) + CDbl(VBUtils.IIf(VBUtils.IsDBNull(fila.Item("CONSEC_LIMITE_MAXIMO")), 0, fila.Item("CONSEC_LIMITE_MAXIMO"))) + CDbl(VBUtils.IIf(VBUtils.IsDBNull(fila.Item("CONVENIO_LIMITE_MAXIMO")), 0, fila.Item("CONVENIO_LIMITE_MAXIMO")))
                sEdi = CType(fila.Item("INM_VALOR_ASEGURABLE"), Double) + CType(fila.Item("CONT_VALOR_ASEGURABLE"), Double) + CType(fila.Item("CONSEC_VALOR_ASEGURABLE"), Double) + CType(fila.Item("CONVENIO_VALOR_ASEGURABLE"), Double)
            Catch ex As Exception
                sInc = 0
                sEdi = 0
            End Try

            If sInc > sEdi Then
                mvarErrores.Add(nombreTablaInde & "*" & My.Resources.Idioma.CarteraIndependiente & String.Format(My.Resources.Idioma.SumaAsegMayorValAseg, poliz))
                mvarErroresIndependientes.Add(String.Format(My.Resources.Idioma.SumaAsegMayorValAseg, poliz))
                NumErroresGlobal += 1
                NumErrIndependientes += 1
                TieneErrores = True
                GoTo Siguiente
            Else
                sInc = 0
                sEdi = 0
                Dim res As Byte = 0

                Try
                    ' TryParse leaves res at 0 for unparsable text. The Catch only runs when the
                    ' CType itself throws, for example when RESERVA is DBNull.
                    Byte.TryParse(CType(fila.Item("RESERVA"), String), res)
                Catch ex As Exception
                    mvarErrores.Add(nombreTablaInde & "*" & My.Resources.Idioma.CarteraIndependiente & String.Format(My.Resources.Idioma.NoCampoReserva, poliz))
                    mvarErroresIndependientes.Add(String.Format(My.Resources.Idioma.NoCampoReserva, poliz))
                    NumErroresGlobal += 1
                    NumErrIndependientes += 1
                    GoTo Siguiente
                End Try

                ' Only in the full version and outside evaluation and verification runs: run 1
                ' keeps only rows whose reserve flag is not 0, and run 2 keeps only rows whose
                ' flag is not 1. Any other run number keeps every row. Skipped rows bypass all
                ' counters, including the counter that triggers memory cleanup.
                If VersionCompleta Then
                    If Not RealizandoEvaluacionEsc And Not RealizandoVerificacion Then
                        Select Case NumCorrida
                            Case 2
                                If res = 1 Then Continue For
                            Case 1
                                If res = 0 Then Continue For
                        End Select
                    End If

                End If


                Dim Edifs As Varias.DatosEdificio = New Varias.DatosEdificio(modelo)
                Dim tInic As Double

                tInic = My.Computer.Clock.TickCount
                ' The building is added only when filling it produced no errors; its warnings are
                ' recorded either way.
                Dim resultVal = Edifs.LlenaEdificioAccess(fila, fechaDeCorte, pol, paisesAutorizados, modelosAutorizados)
                tPAgr = tPAgr + (My.Computer.Clock.TickCount - tInic)

                If resultVal.Errores.Count = 0 Then
                    tInic = My.Computer.Clock.TickCount
                    AgregaEdificio(Edifs, fechaDeCorte, pol)
                    tPAsgEdif = tPAsgEdif + (My.Computer.Clock.TickCount - tInic)
                Else
                    For Each strError As String In resultVal.Errores
                        mvarErrores.Add(nombreTablaInde & "*" & My.Resources.Idioma.CarteraIndependiente & My.Resources.Idioma.ErrorEnElRegistro & fila.Item("NUM_REGISTRO").ToString & ": " & strError)
                        mvarErroresIndependientes.Add(My.Resources.Idioma.ErrorEnElRegistro & fila.Item("NUM_REGISTRO").ToString & ": " & strError)
                        NumErroresGlobal += 1
                        NumErrIndependientes += 1

                        TieneErrores = True
                    Next
                End If

                For Each strAdvertencia As String In resultVal.Advertencias
                    mvarAdvertencias.Add(nombreTablaInde & "*" & My.Resources.Idioma.CarteraIndependiente & My.Resources.Idioma.AdverEnElRegistro & fila.Item("NUM_REGISTRO").ToString & ": " & strAdvertencia)
                    mvarAdvertenciasIndependientes.Add(My.Resources.Idioma.AdverEnElRegistro & fila.Item("NUM_REGISTRO").ToString & ": " & strAdvertencia)
                    NumAdvertenciasGlobal += 1
                Next

                ' Counts rows that reached this point even when filling them produced errors, so
                ' Revisadas is not the same as the number of buildings added.
                Revisadas = Revisadas + 1
                NumRevisadasGlobal += 1
                TieneErrores = False

                ' Relojito decides when a progress update is due, which limits how many Avance
                ' events are raised.
                If infSS.Dice Then
                    RaiseEvent Avance(infSS.Mensaje(Revisadas), infSS.AvancePorcentaje(Revisadas))
                End If

                RaiseEvent NumeroPolizas(String.Format(My.Resources.Idioma.NumPoliza, poliz))
                RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.RegistrosNdeM, Revisadas, NumReg), String.Format(My.Resources.Idioma.RegistrosConErrores, Me.NumErroresGlobal))
                RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.RegistrosAdvertencia, CStr(Me.NumAdvertenciasGlobal)))

                ' Checked after each processed row, so a cancellation takes effect at most one row
                ' late.
                If Matar Then
                    BD2.CerrarConexion()
                    EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
                    Exit Sub
                End If

                NumRevisadas = NumRevisadas + 1
                resultVal = Nothing
            End If


            ' After about 50 processed rows, finalizers run, memory is collected and the working
            ' set is trimmed. The counter restarts at 1, so later cycles happen every 49 rows.
            If NumRevisadas >= 50 Then
                System.GC.WaitForPendingFinalizers()
                System.GC.Collect()
                ClearMemory()
                NumRevisadas = 1
            End If
' Jump target for rejected rows; they skip the memory-cleanup counter above.
Siguiente:
        Next

        fila = Nothing
        BD2.CerrarConexion()
        BD2 = Nothing

        ClearMemory()

        System.GC.Collect()

        ' The totals use the global counters, not the counts for this table alone.
        RaiseEvent AvanceRegistros(String.Format(My.Resources.Idioma.TotalRegistros, (NumRevisadasGlobal)), String.Format(My.Resources.Idioma.TotalErrores, (NumErroresGlobal)))
        RaiseEvent NumAdvertencias(String.Format(My.Resources.Idioma.TotalAdvertencias, (NumAdvertenciasGlobal)))

        ' Reports this table's own error count, its record count NumReg and its warning count,
        ' with 1 as the first argument.
        RaiseEvent GeneraConteoErroresXCartera(1, NumErrIndependientes, NumReg, mvarAdvertenciasIndependientes.Count)

        ' Reached only when the loop finishes without being cancelled.
        AgregaPoliza(pol)

        mvarTablaIndependientes = tablaIndependientes

        ' In a normal run, run 1 passes its number to the writer and run 2 passes 0. For any other
        ' run number, including the default 0, no file is written here. Evaluation and
        ' verification runs always write with 0.
        If Not RealizandoEvaluacionEsc And Not RealizandoVerificacion Then
            Select Case NumCorrida
                Case 1
                    EscribeErroresAdvertencias(archivoErrores, TipoErrAd, NumCorrida)
                Case 2
                    EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
            End Select
        Else
            EscribeErroresAdvertencias(archivoErrores, TipoErrAd, 0)
        End If
        TieneErrores = False
        RaiseEvent Avance(My.Resources.Idioma.RegistrosIndependientesCargados, 100)

        ' Threats are stored only after a completed load, as the last step.
        AlmacenaAmenazas(listaAmenazas)


    End Sub


#End Region
End Class
