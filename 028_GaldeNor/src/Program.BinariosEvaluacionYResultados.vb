Imports System.IO
Imports System.Xml
Imports System.Data

Partial Module Program

    ''' <summary>
    ''' Saves G_CARTERA to buildings.bin in the results folder, in the layout that loadPortfolioBin
    ''' reads: an Int32 element count, then each element as a BinaryFormatter object, all on one
    ''' FileStream. If the file already exists the method returns without writing, so the first save
    ''' of a run is kept. Any failure, including a G_CARTERA of Nothing when Length is read, is
    ''' rethrown as a Win32Exception whose message starts with "9005: ".
    ''' </summary>
    Private Sub savePortfolio()
        Dim archivo As String = Path.Combine(_analysis.ResultsPath, "buildings.bin")
        Dim stream As FileStream = Nothing
        Dim bwriter As BinaryWriter = Nothing
        Try
            ' Returning here still runs the Finally block, but stream and bwriter are still
            ' Nothing, so nothing is closed.
            If File.Exists(archivo) Then
                Return
            End If

            ' The file is only created once the existence check has passed, and FileMode.Create
            ' truncates anything that appears in between.
            stream = New FileStream(archivo, FileMode.Create)
            Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()

            bwriter = New BinaryWriter(stream)
            ' The count must come first because the loader reads it to size the array before
            ' deserializing. The writer and the formatter share the stream, so the count's four
            ' bytes come before the first serialized object.
            bwriter.Write(G_CARTERA.Length)
            For j As Integer = 0 To G_CARTERA.Length - 1
                ' Each element is a separate serialized object graph, written back to back with no
                ' separators; the loader depends on reading exactly Length objects in the same
                ' order.
                formatter.Serialize(stream, G_CARTERA(j))
            Next
        Catch ex As Exception
            ' Every exception is wrapped the same way, so callers can only tell the failures apart
            ' by the text after the "9005: " prefix.
            Throw New ComponentModel.Win32Exception("9005: " + ex.Message)
        Finally
            If stream IsNot Nothing Then stream.Close()
            If bwriter IsNot Nothing Then bwriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Saves the portfolio totals and the G_CABEZA_POLIZA array to portfolioData.bin, using the
    ''' same early return when the file already exists and the same "9005: " error wrapping. The
    ''' field order written here is the contract with loadPoliciesBin, so any new field must be
    ''' added in the same place in both methods.
    ''' </summary>
    Private Sub savePolicies()
        Dim archivo As String = Path.Combine(_analysis.ResultsPath, "portfolioData.bin")
        Dim stream As FileStream = Nothing
        Dim bwriter As BinaryWriter = Nothing
        Try
            If File.Exists(archivo) Then
                Return
            End If

            stream = New FileStream(archivo, FileMode.Create)
            Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()

            bwriter = New BinaryWriter(stream)
            ' loadPoliciesBin reads these four values back with ReadDouble and the next three with
            ' ReadInt32. The fields must therefore be written through those overloads, or every
            ' later value is read at the wrong offset.
            bwriter.Write(Val_Aseg_Total)
            bwriter.Write(Val_Indem_Ret)
            bwriter.Write(Indem_Ret_PC)
            bwriter.Write(Val_Ind_Total)
            bwriter.Write(G_NUM_POLIZAS)
            bwriter.Write(G_NUM_EDIFICIOS)
            ' The array length is written after the two counters. It gives the number of
            ' CABEZA_POLIZA objects that follow, independent of G_NUM_POLIZAS.
            bwriter.Write(G_CABEZA_POLIZA.Length)
            For j As Integer = 0 To G_CABEZA_POLIZA.Length - 1
                formatter.Serialize(stream, G_CABEZA_POLIZA(j))
            Next
        Catch ex As Exception
            Throw New ComponentModel.Win32Exception("9005: " + ex.Message)
        Finally
            If stream IsNot Nothing Then stream.Close()
            If bwriter IsNot Nothing Then bwriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds G_CARTERA from buildings.bin as written by savePortfolio. It reads the Int32 count,
    ''' resizes the array, then deserializes that many objects in order. A missing or truncated file
    ''' surfaces as a "9005: " Win32Exception.
    ''' </summary>
    Private Sub loadPortfolioBin()
        Dim archivo As String = Path.Combine(_analysis.ResultsPath, "buildings.bin")
        Dim stream As FileStream = Nothing
        Dim bwriter As BinaryReader = Nothing
        Try
            ' The file is opened read-only with FileShare.Read, so other readers can open it at
            ' the same time but writers are blocked until it is closed.
            stream = New FileStream(archivo, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            bwriter = New BinaryReader(stream)
            Dim bandera As Integer = bwriter.ReadInt32()
            ' Array.Resize keeps old elements up to the new size, but the loop overwrites all of
            ' them. With a stored count of 3 the loop fills indices 0 to 2, and with a count of 0
            ' the array becomes empty and nothing is deserialized.
            Array.Resize(G_CARTERA, bandera)
            For j As Integer = 0 To G_CARTERA.Length - 1
                ' DirectCast throws InvalidCastException unless the deserialized object is a
                ' DATOS_EDIFICIO, so a file written from a different type fails here and is
                ' reported as 9005.
                G_CARTERA(j) = DirectCast(formatter.Deserialize(stream), DATOS_EDIFICIO)
            Next
        Catch ex As Exception
            Throw New ComponentModel.Win32Exception("9005: " + ex.Message)
        Finally
            If stream IsNot Nothing Then stream.Close()
            If bwriter IsNot Nothing Then bwriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Restores the portfolio totals, the policy and building counters and G_CABEZA_POLIZA from
    ''' portfolioData.bin, reading in the exact order that savePolicies wrote them.
    ''' </summary>
    Private Sub loadPoliciesBin()
        Dim archivo As String = Path.Combine(_analysis.ResultsPath, "portfolioData.bin")
        Dim stream As FileStream = Nothing
        Dim bwriter As BinaryReader = Nothing
        Try
            stream = New FileStream(archivo, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            bwriter = New BinaryReader(stream)
            Val_Aseg_Total = bwriter.ReadDouble()
            Val_Indem_Ret = bwriter.ReadDouble()
            Indem_Ret_PC = bwriter.ReadDouble()
            Val_Ind_Total = bwriter.ReadDouble()
            G_NUM_POLIZAS = bwriter.ReadInt32()
            G_NUM_EDIFICIOS = bwriter.ReadInt32()
            ' This is the array length written after the two counters. It alone decides how many
            ' CABEZA_POLIZA objects are deserialized.
            Dim bandera As Integer = bwriter.ReadInt32()
            Array.Resize(G_CABEZA_POLIZA, bandera)
            For j As Integer = 0 To G_CABEZA_POLIZA.Length - 1
                G_CABEZA_POLIZA(j) = DirectCast(formatter.Deserialize(stream), CABEZA_POLIZA)
            Next
        Catch ex As Exception
            Throw New ComponentModel.Win32Exception("9005: " + ex.Message)
        Finally
            If stream IsNot Nothing Then stream.Close()
            If bwriter IsNot Nothing Then bwriter.Close()
        End Try
    End Sub


    'FUNCION PARA EVALUAR LAS PERDIDAS POR PELIGRO PARA LA CARTERA
    Private Sub EvaluacionPeligros(ByVal Escenario As Boolean, ByVal TipoPeligro() As Short, ByVal NumEsc As Short)
        ' Sets up a Carteras_Hidro with result file paths for hazard indices 0 to 6, selects which
        ' hazards take part through BanPel, then lets EvalPerdida fill PerdidaPeligro.
        ' PerdidaPeligro and BanPel are module-level and are read later by the XML writer and the
        ' project saver.
        Dim Carteras_Hidro As New Carteras_Hidro
        Dim i As Integer
        Dim num_pelig As Integer
        Dim RutaResultados As String
        Dim strRes As String = ""
        Dim strFuentes As String = ""
        Dim strEscenarios As String = ""

        RutaResultados = _analysis.ResultsPath

        strRes = My.Resources.Multilenguaje.ResultadosXUbicacion

        strFuentes = My.Resources.Multilenguaje.ResultadosDeFuentesDelPeligroDe
        strEscenarios = My.Resources.Multilenguaje.ResultadosPorEscenariosDelPeligroDe
        ' Indices 1 to 6 each have a hazard name, and index 0 has its own paths, so every
        ' per-hazard array here is sized num_pelig + 1 = 7.
        num_pelig = 6
        Carteras_Hidro.Inicializa(num_pelig)
        Carteras_Hidro.ArchivoPolizas = System.IO.Path.Combine(_analysis.SystemPath, "bd1.mdb")

        ' Array.Resize keeps any losses already stored in indices that still fit, so this call
        ' does not clear earlier results.
        Array.Resize(PerdidaPeligro, num_pelig + 1)     'REDIMENSIONA EL VECTOR PARA IR GUARDANDO LAS PERDIDAS POR PELIGRO
        Array.Resize(BanPel, num_pelig + 1)

        'CARGA TODOS LOS ARCHIVOS DE RESULTADOS DE LA EVALUACION PARA MANIPULARLOS
        For i = 0 To num_pelig
            ' All seven flags start False. Index 0 is never set True later, so BanPel(0) stays
            ' False in every mode.
            BanPel(i) = False       'INICIALIZA LA BANDERA
            Select Case i
                Case Is = 0
                    ' For index 0 the number is concatenated directly, e.g. the localized prefix
                    ' followed by "0.res", with no space. The .res path set here is replaced after
                    ' the loop.
                    Carteras_Hidro.ArchPrimasIndivPeligro(i) = System.IO.Path.Combine(RutaResultados, strRes & i & ".res")               'ARCHIVOS DE RESULTADOS DE PERDIDAS
                    Carteras_Hidro.ArchPrimasFuentesPeligro(i) = System.IO.Path.Combine(RutaResultados, strFuentes & i & ".dat")    'ARCHIVO DE RESULTADOS DE LAS FUENTES DE PELIGRO
                    Carteras_Hidro.ArchEscenarios5Mayores(i) = System.IO.Path.Combine(RutaResultados, strEscenarios & i & ".dat")
                Case Is = 1
                    ' Hazard file names are built from localized resource strings, e.g. prefix + "
                    ' " + DelPeligroDe + " " + Marea + ".res". The names therefore depend on the
                    ' active resource culture and must match the names used when the files were
                    ' written.
                    Carteras_Hidro.ArchPrimasIndivPeligro(i) = System.IO.Path.Combine(RutaResultados, strRes & " " & My.Resources.Multilenguaje.DelPeligroDe & " " & My.Resources.Multilenguaje.Marea & ".res")               'ARCHIVOS DE RESULTADOS DE PERDIDAS
                    Carteras_Hidro.ArchPrimasFuentesPeligro(i) = System.IO.Path.Combine(RutaResultados, strFuentes & My.Resources.Multilenguaje.Marea & ".dat")    'ARCHIVO DE RESULTADOS DE LAS FUENTES DE PELIGRO
                    Carteras_Hidro.ArchEscenarios5Mayores(i) = System.IO.Path.Combine(RutaResultados, strEscenarios & My.Resources.Multilenguaje.Marea & ".dat")
                Case Is = 2
                    Carteras_Hidro.ArchPrimasIndivPeligro(i) = System.IO.Path.Combine(RutaResultados, strRes & " " & My.Resources.Multilenguaje.DelPeligroDe & " " & My.Resources.Multilenguaje.Viento & ".res")               'ARCHIVOS DE RESULTADOS DE PERDIDAS
                    Carteras_Hidro.ArchPrimasFuentesPeligro(i) = System.IO.Path.Combine(RutaResultados, strFuentes & My.Resources.Multilenguaje.Viento & ".dat")    'ARCHIVO DE RESULTADOS DE LAS FUENTES DE PELIGRO
                    Carteras_Hidro.ArchEscenarios5Mayores(i) = System.IO.Path.Combine(RutaResultados, strEscenarios & My.Resources.Multilenguaje.Viento & ".dat")
                Case Is = 3
                    Carteras_Hidro.ArchPrimasIndivPeligro(i) = System.IO.Path.Combine(RutaResultados, strRes & " " & My.Resources.Multilenguaje.DelPeligroDe & " " & My.Resources.Multilenguaje.Tsunami & ".res")               'ARCHIVOS DE RESULTADOS DE PERDIDAS
                    Carteras_Hidro.ArchPrimasFuentesPeligro(i) = System.IO.Path.Combine(RutaResultados, strFuentes & My.Resources.Multilenguaje.Tsunami & ".dat")    'ARCHIVO DE RESULTADOS DE LAS FUENTES DE PELIGRO
                    Carteras_Hidro.ArchEscenarios5Mayores(i) = System.IO.Path.Combine(RutaResultados, strEscenarios & My.Resources.Multilenguaje.Tsunami & ".dat")
                Case Is = 4
                    Carteras_Hidro.ArchPrimasIndivPeligro(i) = System.IO.Path.Combine(RutaResultados, strRes & " " & My.Resources.Multilenguaje.DelPeligroDe & " " & My.Resources.Multilenguaje.Granizo & ".res")               'ARCHIVOS DE RESULTADOS DE PERDIDAS
                    Carteras_Hidro.ArchPrimasFuentesPeligro(i) = System.IO.Path.Combine(RutaResultados, strFuentes & My.Resources.Multilenguaje.Granizo & ".dat")    'ARCHIVO DE RESULTADOS DE LAS FUENTES DE PELIGRO
                    Carteras_Hidro.ArchEscenarios5Mayores(i) = System.IO.Path.Combine(RutaResultados, strEscenarios & My.Resources.Multilenguaje.Granizo & ".dat")
                Case Is = 5
                    Carteras_Hidro.ArchPrimasIndivPeligro(i) = System.IO.Path.Combine(RutaResultados, strRes & " " & My.Resources.Multilenguaje.DelPeligroDe & " " & My.Resources.Multilenguaje.Inundacion & ".res")               'ARCHIVOS DE RESULTADOS DE PERDIDAS
                    Carteras_Hidro.ArchPrimasFuentesPeligro(i) = System.IO.Path.Combine(RutaResultados, strFuentes & My.Resources.Multilenguaje.Inundacion & ".dat")    'ARCHIVO DE RESULTADOS DE LAS FUENTES DE PELIGRO
                    Carteras_Hidro.ArchEscenarios5Mayores(i) = System.IO.Path.Combine(RutaResultados, strEscenarios & My.Resources.Multilenguaje.Inundacion & ".dat")
                Case Is = 6
                    Carteras_Hidro.ArchPrimasIndivPeligro(i) = System.IO.Path.Combine(RutaResultados, strRes & " " & My.Resources.Multilenguaje.DelPeligroDe & " " & My.Resources.Multilenguaje.Huracan & ".res")               'ARCHIVOS DE RESULTADOS DE PERDIDAS
                    Carteras_Hidro.ArchPrimasFuentesPeligro(i) = System.IO.Path.Combine(RutaResultados, strFuentes & My.Resources.Multilenguaje.Huracan & ".dat")    'ARCHIVO DE RESULTADOS DE LAS FUENTES DE PELIGRO
                    Carteras_Hidro.ArchEscenarios5Mayores(i) = System.IO.Path.Combine(RutaResultados, strEscenarios & My.Resources.Multilenguaje.Huracan & ".dat")
            End Select
        Next
        ' Replaces the index-0 loss file path set in the loop with the one returned by
        ' obtenerRutaArchivo. The index-0 sources and scenario paths from the loop are kept.
        Carteras_Hidro.ArchPrimasIndivPeligro(0) = obtenerRutaArchivo(6, False)
        Carteras_Hidro.ArchReporteador = obtenerRutaArchivo(8, False)

        ' In scenario mode a hazard is enabled only when TipoPeligro(i) equals i, so TipoPeligro
        ' needs at least 7 elements. For example, TipoPeligro = {0,0,2,0,0,0,0} enables only index
        ' 2 and sets PeligroEvaluadoEscen to 2. With several matches, PeligroEvaluadoEscen ends as
        ' the highest matching index.
        If Escenario = True Then        'SI EL ANALISIS ES UN ESCENARIO POR PELIGRO
            For i = 1 To num_pelig
                BanPel(i) = False
                If i = TipoPeligro(i) Then
                    BanPel(i) = True
                    PeligroEvaluadoEscen = i
                End If
            Next
        Else                                            'SI EL ANALISIS INVOLUCRA VARIOS PELIGROS
            ' In multi-hazard mode the selection is fixed: indices 3 to 6 on, 1 and 2 off,
            ' whatever TipoPeligro holds.
            BanPel(1) = False
            BanPel(2) = False
            BanPel(3) = True        'TSUNAMI
            BanPel(4) = True        'GRANIZO
            BanPel(5) = True
            BanPel(6) = True        'HURACAN
        End If

        ' EvalPerdida receives the configured paths, the flags and the scenario count, and writes
        ' its per-hazard losses into PerdidaPeligro.
        EvalPerdida(Carteras_Hidro, PerdidaPeligro, NumEsc, BanPel, _analysis.pIni, _analysis.pTot)      'OBTIENE LAS PERDIDAS POR PELIGRO PARA LAS DIFERENTES FRECUENCIAS DE OCURRENCIA
    End Sub

    'FUNCION PARA EVALUAR LAS PERDIDAS POR PELIGRO PARA LA CARTERA
    Private Sub Results(ByVal Escenario As Boolean, ByVal TipoPeligro() As Short, ByVal NumEsc As Short)
        ' Builds the same Carteras_Hidro paths and BanPel flags as EvaluacionPeligros, but hands
        ' them to SumBinaries instead of EvalPerdida. It also differs in multi-hazard mode, where
        ' the fixed hazard selection is skipped for two version flags.
        Dim Carteras_Hidro As New Carteras_Hidro
        Dim i As Integer
        Dim num_pelig As Integer
        Dim RutaResultados As String
        Dim strRes As String = ""
        Dim strFuentes As String = ""
        Dim strEscenarios As String = ""

        RutaResultados = _analysis.ResultsPath

        strRes = My.Resources.Multilenguaje.ResultadosXUbicacion
        strFuentes = My.Resources.Multilenguaje.ResultadosDeFuentesDelPeligroDe
        strEscenarios = My.Resources.Multilenguaje.ResultadosPorEscenariosDelPeligroDe
        num_pelig = 6

        ' Inicializa is called before any path is assigned, as in EvaluacionPeligros, so the path
        ' arrays exist when the loop indexes them.
        Carteras_Hidro.Inicializa(num_pelig)

        Carteras_Hidro.ArchivoPolizas = System.IO.Path.Combine(_analysis.SystemPath, "bd1.mdb")

        Array.Resize(PerdidaPeligro, num_pelig + 1)     'REDIMENSIONA EL VECTOR PARA IR GUARDANDO LAS PERDIDAS POR PELIGRO
        Array.Resize(BanPel, num_pelig + 1)

        'CARGA TODOS LOS ARCHIVOS DE RESULTADOS DE LA EVALUACION PARA MANIPULARLOS

        For i = 0 To num_pelig
            ' This reset also matters for the multi-hazard branch below: when that branch sets no
            ' flags, every hazard stays False.
            BanPel(i) = False       'INICIALIZA LA BANDERA

            Select Case i
                Case Is = 0
                    Carteras_Hidro.ArchPrimasIndivPeligro(i) = System.IO.Path.Combine(RutaResultados, strRes & i & ".res")               'ARCHIVOS DE RESULTADOS DE PERDIDAS
                    Carteras_Hidro.ArchPrimasFuentesPeligro(i) = System.IO.Path.Combine(RutaResultados, strFuentes & i & ".dat")    'ARCHIVO DE RESULTADOS DE LAS FUENTES DE PELIGRO
                    Carteras_Hidro.ArchEscenarios5Mayores(i) = System.IO.Path.Combine(RutaResultados, strEscenarios & i & ".dat")
                Case Is = 1
                    Carteras_Hidro.ArchPrimasIndivPeligro(i) = System.IO.Path.Combine(RutaResultados, strRes & " " & My.Resources.Multilenguaje.DelPeligroDe & " " & My.Resources.Multilenguaje.Marea & ".res")               'ARCHIVOS DE RESULTADOS DE PERDIDAS
                    Carteras_Hidro.ArchPrimasFuentesPeligro(i) = System.IO.Path.Combine(RutaResultados, strFuentes & My.Resources.Multilenguaje.Marea & ".dat")    'ARCHIVO DE RESULTADOS DE LAS FUENTES DE PELIGRO
                    Carteras_Hidro.ArchEscenarios5Mayores(i) = System.IO.Path.Combine(RutaResultados, strEscenarios & My.Resources.Multilenguaje.Marea & ".dat")
                Case Is = 2
                    Carteras_Hidro.ArchPrimasIndivPeligro(i) = System.IO.Path.Combine(RutaResultados, strRes & " " & My.Resources.Multilenguaje.DelPeligroDe & " " & My.Resources.Multilenguaje.Viento & ".res")               'ARCHIVOS DE RESULTADOS DE PERDIDAS
                    Carteras_Hidro.ArchPrimasFuentesPeligro(i) = System.IO.Path.Combine(RutaResultados, strFuentes & My.Resources.Multilenguaje.Viento & ".dat")    'ARCHIVO DE RESULTADOS DE LAS FUENTES DE PELIGRO
                    Carteras_Hidro.ArchEscenarios5Mayores(i) = System.IO.Path.Combine(RutaResultados, strEscenarios & My.Resources.Multilenguaje.Viento & ".dat")
                Case Is = 3
                    Carteras_Hidro.ArchPrimasIndivPeligro(i) = System.IO.Path.Combine(RutaResultados, strRes & " " & My.Resources.Multilenguaje.DelPeligroDe & " " & My.Resources.Multilenguaje.Tsunami & ".res")               'ARCHIVOS DE RESULTADOS DE PERDIDAS
                    Carteras_Hidro.ArchPrimasFuentesPeligro(i) = System.IO.Path.Combine(RutaResultados, strFuentes & My.Resources.Multilenguaje.Tsunami & ".dat")    'ARCHIVO DE RESULTADOS DE LAS FUENTES DE PELIGRO
                    Carteras_Hidro.ArchEscenarios5Mayores(i) = System.IO.Path.Combine(RutaResultados, strEscenarios & My.Resources.Multilenguaje.Tsunami & ".dat")
                Case Is = 4
                    Carteras_Hidro.ArchPrimasIndivPeligro(i) = System.IO.Path.Combine(RutaResultados, strRes & " " & My.Resources.Multilenguaje.DelPeligroDe & " " & My.Resources.Multilenguaje.Granizo & ".res")               'ARCHIVOS DE RESULTADOS DE PERDIDAS
                    Carteras_Hidro.ArchPrimasFuentesPeligro(i) = System.IO.Path.Combine(RutaResultados, strFuentes & My.Resources.Multilenguaje.Granizo & ".dat")    'ARCHIVO DE RESULTADOS DE LAS FUENTES DE PELIGRO
                    Carteras_Hidro.ArchEscenarios5Mayores(i) = System.IO.Path.Combine(RutaResultados, strEscenarios & My.Resources.Multilenguaje.Granizo & ".dat")
                Case Is = 5
                    Carteras_Hidro.ArchPrimasIndivPeligro(i) = System.IO.Path.Combine(RutaResultados, strRes & " " & My.Resources.Multilenguaje.DelPeligroDe & " " & My.Resources.Multilenguaje.Inundacion & ".res")               'ARCHIVOS DE RESULTADOS DE PERDIDAS
                    Carteras_Hidro.ArchPrimasFuentesPeligro(i) = System.IO.Path.Combine(RutaResultados, strFuentes & My.Resources.Multilenguaje.Inundacion & ".dat")    'ARCHIVO DE RESULTADOS DE LAS FUENTES DE PELIGRO
                    Carteras_Hidro.ArchEscenarios5Mayores(i) = System.IO.Path.Combine(RutaResultados, strEscenarios & My.Resources.Multilenguaje.Inundacion & ".dat")
                Case Is = 6
                    Carteras_Hidro.ArchPrimasIndivPeligro(i) = System.IO.Path.Combine(RutaResultados, strRes & " " & My.Resources.Multilenguaje.DelPeligroDe & " " & My.Resources.Multilenguaje.Huracan & ".res")               'ARCHIVOS DE RESULTADOS DE PERDIDAS
                    Carteras_Hidro.ArchPrimasFuentesPeligro(i) = System.IO.Path.Combine(RutaResultados, strFuentes & My.Resources.Multilenguaje.Huracan & ".dat")    'ARCHIVO DE RESULTADOS DE LAS FUENTES DE PELIGRO
                    Carteras_Hidro.ArchEscenarios5Mayores(i) = System.IO.Path.Combine(RutaResultados, strEscenarios & My.Resources.Multilenguaje.Huracan & ".dat")
            End Select
        Next

        ' The index-0 loss path from the loop is overwritten here, exactly as in
        ' EvaluacionPeligros.
        Carteras_Hidro.ArchPrimasIndivPeligro(0) = obtenerRutaArchivo(6, False)
        Carteras_Hidro.ArchReporteador = obtenerRutaArchivo(8, False)


        If Escenario = True Then        'SI EL ANALISIS ES UN ESCENARIO POR PELIGRO
            For i = 1 To num_pelig
                BanPel(i) = False
                ' Same rule as in EvaluacionPeligros: only positions where TipoPeligro(i) = i are
                ' enabled, and PeligroEvaluadoEscen keeps the last match.
                If i = TipoPeligro(i) Then
                    BanPel(i) = True
                    PeligroEvaluadoEscen = i
                End If
            Next
        Else                                            'SI EL ANALISIS INVOLUCRA VARIOS PELIGROS
            ' When VersionAlneNor or VersionEVBEREL is True, no flag is set here, so BanPel(0) to
            ' BanPel(6) all remain False from the loop above.
            If VersionAlneNor = True Or VersionEVBEREL = True Then
            Else
                BanPel(1) = False
                BanPel(2) = False
                BanPel(3) = True        'TSUNAMI
                BanPel(4) = True        'GRANIZO
                BanPel(5) = True
                BanPel(6) = True        'HURACAN
            End If


        End If

        ' SumBinaries receives the same arguments that EvalPerdida gets in EvaluacionPeligros and
        ' fills PerdidaPeligro through them.
        SumBinaries(Carteras_Hidro, PerdidaPeligro, NumEsc, BanPel, _analysis.pIni, _analysis.pTot)      'OBTIENE LAS PERDIDAS POR PELIGRO PARA LAS DIFERENTES FRECUENCIAS DE OCURRENCIA
    End Sub

    ''' <summary>
    ''' Writes two XML files to the results folder: a three-row summary and a PML table. There is no
    ''' error handling, so a missing PerdidaPeligro(0) or PML(6) raises an exception to the caller.
    ''' When it completes it returns True.
    ''' </summary>
    Private Function EscribeResultadosProcAutXML() As Boolean

        Dim ResultadosXML As New DataSet("GeneralResults")
        Dim tablaResultados As DataTable
        Dim DRResultados As DataRow

        ' The table name, the file name and two column names come from resources, so the element
        ' names in the XML change with the language.
        tablaResultados = ResultadosXML.Tables.Add(My.Resources.Multilenguaje.Resultados)

        With tablaResultados

            ' ID is a Byte column, so row IDs must stay between 0 and 255.
            .Columns.Add("ID", Type.GetType("System.Byte"))
            .Columns.Add(My.Resources.Multilenguaje.NombreCampo, Type.GetType("System.String"))
            .Columns.Add(My.Resources.Multilenguaje.Valor, Type.GetType("System.Double"))

        End With

        DRResultados = tablaResultados.NewRow()
        DRResultados("ID") = 1
        DRResultados(My.Resources.Multilenguaje.NombreCampo) = My.Resources.Multilenguaje.PrimaTotal
        DRResultados(My.Resources.Multilenguaje.Valor) = PerdidaPeligro(0).PPAnual.Total
        tablaResultados.Rows.Add(DRResultados)

        DRResultados = tablaResultados.NewRow()
        DRResultados("ID") = 2
        DRResultados(My.Resources.Multilenguaje.NombreCampo) = My.Resources.Multilenguaje.PrimaRetenida
        DRResultados(My.Resources.Multilenguaje.Valor) = PerdidaPeligro(0).PPAnual.Retenida
        tablaResultados.Rows.Add(DRResultados)

        DRResultados = tablaResultados.NewRow()
        DRResultados("ID") = 3
        DRResultados(My.Resources.Multilenguaje.NombreCampo) = "PML"
        ' The summary row uses element 6 of PML, so PML must have at least seven entries when this
        ' runs.
        DRResultados(My.Resources.Multilenguaje.Valor) = PML(6).Total
        tablaResultados.Rows.Add(DRResultados)

        ResultadosXML.WriteXml(System.IO.Path.Combine(_analysis.ResultsPath, My.Resources.Multilenguaje.Resultados & ".xml"))

        'Guardaremos los PML
        Dim PMLXML As New DataSet(My.Resources.Multilenguaje.ResultadosPML)
        Dim TablaPML As DataTable
        TablaPML = New DataTable("PML")
        With TablaPML

            .Columns.Add("TR", Type.GetType("System.Int32"))
            .Columns.Add("Total", Type.GetType("System.Double"))
            .Columns.Add("Ret", Type.GetType("System.Double"))
            .Columns.Add("GroundUp", Type.GetType("System.Double"))

        End With
        Dim DRPML As DataRow
        ' The loop starts at 1, so PML(0) is never exported. With eight entries, rows are written
        ' for indices 1 to 7 in order.
        For i As Integer = 1 To PML.Count - 1
            DRPML = TablaPML.NewRow()
            DRPML("TR") = PML(i).TR
            DRPML("Total") = PML(i).Total
            DRPML("Ret") = PML(i).Retenida
            DRPML("GroundUp") = PML(i).GroundUp
            TablaPML.Rows.Add(DRPML)
        Next

        ' The PML table is built on its own and attached only now, so the DataSet takes its name
        ' from the resource string while the table is named "PML".
        PMLXML.Tables.Add(TablaPML)
        PMLXML.WriteXml(System.IO.Path.Combine(_analysis.ResultsPath, "PML.xml"))

        Return True

    End Function

    ''' <summary>
    ''' Saves the current results as a .resrh project. It copies the ProyectoRH_Mex.sys template to
    ''' the target path, fills a CProyecto with module-level results and calls guardarProyecto. It
    ''' returns silently when the template is missing, PerdidaPeligro is Nothing, the path already
    ''' has a .resrh extension or anything in that preparation fails. Failures after the copy are
    ''' rethrown as "9005: " errors.
    ''' </summary>
    Private Sub GuardarProyectoRH_Mex(ByVal ruta As String)
        Dim myProy As CProyecto = Nothing
        Dim sRutaProyecto As String

        '------ Obtención del nombre del proyecto -----

        Dim RutaVacio As String = System.IO.Path.Combine(_analysis.SystemPath, "System", "ProyectoRH_Mex.sys")

        Try

            ' A missing template or the absence of computed losses ends the method without an
            ' error or a file.
            If Not File.Exists(RutaVacio) Then Exit Sub
            If PerdidaPeligro Is Nothing Then Exit Sub
            sRutaProyecto = ruta
            Dim ext As String = Path.GetExtension(sRutaProyecto)
            ext = ext.ToLower()

            ' GetExtension includes the leading dot and the value has been lowercased, so
            ' "C:\p\proj.RESRH" returns here, while "C:\p\proj" gives "" and continues.
            If ext = ".resrh".Replace(".", "") Then Exit Sub
            If ext = ".resrh" Then Exit Sub

            ' Paths that reach this point do not end in ".resrh", so the suffix is added. For
            ' example, proj.dat becomes proj.dat.resrh.
            If Not sRutaProyecto.EndsWith(".resrh") Then
                sRutaProyecto = sRutaProyecto & ".resrh"
            End If


            ' The old project is removed because the two-argument File.Copy below throws when the
            ' destination exists. If the delete fails, the Catch simply ends the method.
            If File.Exists(sRutaProyecto) Then
                File.Delete(sRutaProyecto)
            End If
        Catch
            Exit Sub
        End Try
        ' -------- Fin de la obtención del nombre

        myProy = Nothing
        Try

            ' The template supplies the empty project structure that guardarProyecto then fills
            ' through the CProyecto connection.
            File.Copy(RutaVacio, sRutaProyecto)

            myProy = New CProyecto
            myProy.sRutaProyecto = sRutaProyecto
            myProy.pPerdidaPeligro = PerdidaPeligro
            myProy.pTR = TR
            myProy.pPML = PML
            myProy.pVal_Aseg_Total_G = Val_Aseg_Total
            myProy.pVal_Indem_Ret_G = Val_Indem_Ret
            myProy.pIndem_Ret_PC_G = Indem_Ret_PC
            myProy.pBanPel_G = BanPel
            myProy.pTBErrores = TBResultados
            myProy.pTBAdvertencias = TBAdvertencias

            Dim escribir As Boolean = False

            myProy.sERNFTSE_sqm = Funciones_Generales.obtenerRutaArchivo(2, False)
            myProy.RutaCarteraIndep = RutaCartera(0)
            myProy.RutaCarteraColect = RutaCartera(1)

            ' ToShortDateString formats the date with the current culture, so the stored text
            ' depends on the machine's regional settings.
            myProy.FechaCorte = _analysis.CutOffDate.ToShortDateString

            Dim sobreescribir As Boolean = True

            If sobreescribir Then

                ' The retention and limit arrays are cleared before saving, so guardarProyecto
                ' receives them as Nothing.
                myProy.pArregloRetencion = Nothing
                myProy.pArregloLimites = Nothing
                myProy.guardarProyecto()

            End If
        Catch ex As Exception
            Throw New ComponentModel.Win32Exception("9005: " + ex.Message)
        Finally
            ' The connection is closed whether or not saving succeeded, and a collection is forced
            ' afterwards.
            If myProy IsNot Nothing Then
                myProy.cerrarConexion()
            End If
            GC.Collect()
        End Try

    End Sub

    ''' <summary>
    ''' Loads one CSV file through ClsCSV, using the current culture and UTF-8, and returns it as a
    ''' DataSet holding that single table.
    ''' </summary>
    Private Function cargaCSVIndep(ByVal archivo As String) As DataSet
        Dim ds As New DataSet
        Dim CSVfile As New ClsCSV(Globalization.CultureInfo.CurrentCulture, True, System.Text.Encoding.UTF8)
        Dim dt As DataTable = CSVfile.toDataTable(archivo)
        ds.Tables.Add(dt)
        Return ds
    End Function

    ''' <summary>
    ''' Builds a DataSet from several CSV files that tipoArchivos classifies by numeric type. Type 1
    ''' is read whole as a results table. Type 2 account records are grouped by policy number into
    ''' one TB_DatosGeneralesCartera row per policy and one TB_Capas row per record. Any other type
    ''' is opened and closed without adding rows. The Ramo column is never filled, so it stays
    ''' DBNull.
    ''' </summary>
    Private Function cargaCSVCol(ByVal archivos() As String) As DataSet
        Dim ds As New DataSet
        Dim CSVfile As New ClsCSV(Globalization.CultureInfo.CurrentCulture, True, System.Text.Encoding.UTF8)
        Dim TBCart As New DataTable("TB_DatosGeneralesCartera")
        Dim TBCapa As New DataTable("TB_Capas")
        Dim TBResRRC1 As New DataTable("RRC1")

        TBCart.Columns.Add("NumeroPoliza", Type.GetType("System.String"))
        TBCart.Columns.Add("TipoPoliza", Type.GetType("System.Int32"))
        TBCart.Columns.Add("FechaInicio", Type.GetType("System.DateTime"))
        TBCart.Columns.Add("FechaFin", Type.GetType("System.DateTime"))
        TBCart.Columns.Add("Ramo", Type.GetType("System.String"))
        TBCapa.Columns.Add("NumeroPoliza", Type.GetType("System.String"))
        TBCapa.Columns.Add("NumeroCapa", Type.GetType("System.String"))
        TBCapa.Columns.Add("Retencion", Type.GetType("System.Double"))
        TBCapa.Columns.Add("LimiteMaximo", Type.GetType("System.Double"))
        TBCapa.Columns.Add("Coaseguro", Type.GetType("System.Double"))
        ' The dictionary keys are file types, so at most one file of each type is processed; the
        ' loop visits them in the dictionary's enumeration order.
        Dim indice As Dictionary(Of Integer, String) = tipoArchivos(archivos)

        For Each j As Integer In indice.Keys
            Dim CSVFile2 As New ClsCSV(System.Threading.Thread.CurrentThread.CurrentCulture, True, System.Text.Encoding.UTF8)

            ' Type 1 is not opened here because toDataTable takes the path itself. This is also
            ' why the Finally block skips Close for it.
            If j = 1 Then
                'resultados, ignorar
            Else
                CSVFile2.OpenRead(indice(j), j)
                Dim c() As String = CSVFile2.getHeader()
            End If

            Try
                Select Case j
                    Case 1  'TB_Resultados

                        ' This replaces the empty RRC1 table. The returned table's name comes from
                        ' toDataTable, not from the "RRC1" given above.
                        TBResRRC1 = CSVFile2.toDataTable(indice(j))

                    Case 2  'Carteras

                        Dim ls As New List(Of AccountOld)
                        ' Every account record is read into memory before grouping, so grouping
                        ' works even when the file is not sorted by policy.
                        Do While CSVFile2.HasRecords
                            Dim acc As AccountOld = CSVFile2.getAccRecord
                            ls.Add(acc)
                        Loop

                        ' GroupBy keeps policies in first-appearance order and records in file
                        ' order within each group. Records P1/C1, P2/C1, P1/C2 give policy rows
                        ' P1, P2 and layer rows P1-C1, P1-C2, P2-C1.
                        Dim z = ls.GroupBy(Function(f) f.NUMEROPOLIZA)
                        For Each z1 In z
                            ' Policy-level fields come only from the first record of each group;
                            ' later records of the same policy only add layer rows.
                            Dim pol As AccountOld = z1.FirstOrDefault()
                            Dim drPol As DataRow = TBCart.NewRow
                            drPol("NumeroPoliza") = pol.NUMEROPOLIZA
                            drPol("TipoPoliza") = pol.TIPOPOLIZA
                            drPol("FechaInicio") = pol.FECHAINICIO
                            drPol("FechaFin") = pol.FECHAFIN
                            TBCart.Rows.Add(drPol)
                            For Each z2 In z1
                                Dim drCapa As DataRow = TBCapa.NewRow
                                drCapa("NumeroPoliza") = z2.NUMEROPOLIZA
                                drCapa("NumeroCapa") = z2.NUMEROCAPA
                                ' Empty nullable values are stored as DBNull.Value explicitly,
                                ' because a DataRow field does not accept Nothing.
                                If z2.RETENCION.HasValue Then
                                    drCapa("Retencion") = z2.RETENCION
                                Else
                                    drCapa("Retencion") = DBNull.Value
                                End If
                                drCapa("LimiteMaximo") = z2.LIMITEMAXIMO
                                If z2.COASEGURO.HasValue Then
                                    drCapa("Coaseguro") = z2.COASEGURO
                                Else
                                    drCapa("Coaseguro") = DBNull.Value
                                End If
                                TBCapa.Rows.Add(drCapa)
                            Next
                        Next

                End Select
            Finally
                ' Only readers opened with OpenRead are closed, and this runs even when reading or
                ' grouping throws.
                If j <> 1 Then CSVFile2.Close()
            End Try

        Next

        ' The tables are added in this order. If no type-1 file was given, RRC1 is added as an
        ' empty table with no columns.
        ds.Tables.Add(TBCapa)
        ds.Tables.Add(TBCart)
        ds.Tables.Add(TBResRRC1)
        Return ds
    End Function

End Module
