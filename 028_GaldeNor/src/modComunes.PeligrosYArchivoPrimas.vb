' Routes work for hazard numbers 1 to 6 to the matching hazard routines, and writes one results
' row per building to a comma-separated file or a fixed-width text file. IniciaPeligro,
' PreparaPeligro, CierraPeligro and CalPerBruta all use the same numbering, and a number outside 1
' to 6 matches no Case and does nothing. The two writers share no state with the dispatchers. They
' read the global policy headers (G_CABEZA_POLIZA), building portfolio (G_CARTERA) and
' per-building results (G_PERDIDA), so those arrays must already be filled. Each writer returns at
' once, without touching the file, when bArchivoResultadosUbicacion is False.
Partial Module modComunes

    ''' <summary>
    ''' Selects the initialisation routine for hazard NPel and fills the caller's RES_PEL through
    ''' the ByRef Pel. Case 4 is the only one that does not pass TipoCorrida.
    ''' </summary>
    Public Sub IniciaPeligro(ByVal NPel As Integer, ByRef Pel As RES_PEL, ByVal TipoCorrida As Integer)
        Select Case NPel
            Case 1
                Call iniciaMarea(Pel, TipoCorrida)
            Case 2
                Call iniciaViento(Pel, TipoCorrida)

            Case 3
                Call iniciaTsunami(Pel, TipoCorrida)

            Case 4
                Call IniciaGranizo(Pel)

            Case 5
                Call iniciaInundacion(Pel, TipoCorrida)

            Case 6
                Call IniciaHuracan(Pel, TipoCorrida)

        End Select
    End Sub

    ''' <summary>
    ''' Forwards scenario index Kesce to the scenario-preparation routine of hazard Kpel. Cases 3
    ''' and 4 take only the scenario and do not receive TipoCorrida.
    ''' </summary>
    Public Sub PreparaPeligro(ByVal Kpel As Integer, ByVal Kesce As Integer, ByVal TipoCorrida As Integer)
        Select Case Kpel
            Case 1
                Call PreparaEscMarea(Kesce, TipoCorrida)
            Case 2
                Call PreparaEscViento(Kesce, TipoCorrida)

            Case 3
                Call PreparaEscTsunami(Kesce)


            Case 4

                Call PreparaEscGra(Kesce)

            Case 5
                Call PreparaEscInundacion(Kesce, TipoCorrida)

            Case 6
                Call PreparaEscHuracan(Kesce, TipoCorrida)

        End Select
    End Sub

    ''' <summary>
    ''' Calls the parameterless close routine of hazard Kpel. An unknown number leaves every hazard
    ''' as it was.
    ''' </summary>
    Public Sub CierraPeligro(ByVal Kpel As Integer)
        Select Case Kpel
            Case 1
                Call CierraMarea()
            Case 2
                Call CierraViento()
            Case 3
                Call CierraTsunami()
            Case 4
                Call CierraGranizo()
            Case 5
                Call CierraInundacion()
            Case 6
                Call CierraHuracan()
        End Select
    End Sub

    ''' <summary>
    ''' The selected hazard routine writes its results into the caller's PerdidaRubro and PerBruta,
    ''' since both are passed ByRef. Case 4 is the only branch that does not pass TipoPoliza.
    ''' </summary>
    Public Sub CalPerBruta(ByVal Kpel As Integer, ByVal Edificio As DATOS_EDIFICIO, ByVal Kesce As Integer, ByRef PerdidaRubro As DIST_RUBRO, ByRef PerBruta As DIST_PERDIDA, ByVal TipoPoliza As Int16)
        Select Case Kpel
            Case 1

                Call CalPerMarea(Edificio, Kesce, PerdidaRubro, PerBruta, TipoPoliza)

            Case 2
                Call CalPerViento(Edificio, Kesce, PerdidaRubro, PerBruta, TipoPoliza)

            Case 3
                Call CalPerTsu(Edificio, Kesce, PerdidaRubro, PerBruta, TipoPoliza)


            Case 4

                Call CalPerGra(Edificio, Kesce, PerdidaRubro, PerBruta)

            Case 5
                Call CalPerInundacion(Edificio, Kesce, PerdidaRubro, PerBruta, TipoPoliza)


            Case 6

                Call CalPerHuracan(Edificio, Kesce, PerdidaRubro, PerBruta, TipoPoliza)

        End Select
    End Sub


    ''' <summary>
    ''' Writes one comma-separated header line, then one line per building, grouped by policy in
    ''' G_CABEZA_POLIZA order.
    ''' </summary>
    Public Sub EscribeArchivoPrimasTotales(ByVal Archivo As String)
        If Not bArchivoResultadosUbicacion Then Exit Sub


        Dim stream As IO.FileStream
        Dim writer As IO.StreamWriter
        Dim NumPoliza, IndiceRubro, NumEdificio, NEdif As Integer
        ' FileMode.Create makes a new file or truncates an existing one, so each call replaces any
        ' earlier output.
        stream = New IO.FileStream(Archivo, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Write)
        writer = New IO.StreamWriter(stream)

        'ESCRIBE LOS ENCABEZADOS DE LAS COLUMNAS
        writer.Write(My.Resources.Multilenguaje.Grupo)
        ' There are 18 header columns, and the row loop writes the same 18 values in the same
        ' order. Adding or moving a column means changing both places.
        writer.Write("," & My.Resources.Multilenguaje.Numero_de_Poliza)
        writer.Write("," & My.Resources.Multilenguaje.No_Registro)
        writer.Write("," & My.Resources.Multilenguaje.ValorAsegurable_Pesos)
        writer.Write("," & My.Resources.Multilenguaje.ValorRetenido_Pesos)
        writer.Write("," & My.Resources.Multilenguaje.PrimaTotal_Pesos)
        writer.Write("," & My.Resources.Multilenguaje.PTot_milla)
        writer.Write("," & My.Resources.Multilenguaje.PPuraDeveng_Pesos)
        writer.Write("," & My.Resources.Multilenguaje.PPuraNoDeveng_Pesos)
        writer.Write("," & My.Resources.Multilenguaje.PrimaRetenida_Pesos)
        writer.Write("," & My.Resources.Multilenguaje.PRet_millar)
        writer.Write("," & My.Resources.Multilenguaje.PRetDevenga_Pesos)
        writer.Write("," & My.Resources.Multilenguaje.PRetNoDevenga_Pesos)
        writer.Write("," & My.Resources.Multilenguaje.Perd_Total_Moneda)
        writer.Write("," & My.Resources.Multilenguaje.Perd_Total_Porcent)
        writer.Write("," & My.Resources.Multilenguaje.Perd_Retenida_Moneda)
        writer.Write("," & My.Resources.Multilenguaje.Perd_Retenida_Porcent)
        writer.Write("," & My.Resources.Multilenguaje.Municipio)
        writer.WriteLine()


        ' A policy's buildings are contiguous in G_CARTERA and G_PERDIDA. For example,
        ' EdificioInicial 10 with NumEdificios 3 gives NEdif 10, 11 and 12.
        For NumPoliza = 1 To G_NUM_POLIZAS
            For NumEdificio = 1 To G_CABEZA_POLIZA(NumPoliza).NumEdificios
                NEdif = G_CABEZA_POLIZA(NumPoliza).EdificioInicial + NumEdificio - 1
                ' The first column is the policy's position in the loop, not the policy number
                ' stored in the portfolio, which is written next.
                writer.Write(CStr(NumPoliza) & ",")
                writer.Write(G_CARTERA(NEdif).NumPoliza & ",")
                writer.Write(CStr(G_CARTERA(NEdif).NumRegistro) & ",")
                writer.Write(CStr(G_CARTERA(NEdif).Equivalente.Asegurable) & ",")
                writer.Write(CStr(G_CARTERA(NEdif).Equivalente.IndemRet) & ",")
                writer.Write(CStr(G_PERDIDA(NEdif).PrimaIndPeltodos.Total) & ",")
                ' This is the total premium per thousand of insurable value. For example, a
                ' premium of 500 on an insurable value of 1,000,000 gives 0.5.
                writer.Write(CStr(G_PERDIDA(NEdif).PrimaIndPeltodos.Total / G_CARTERA(NEdif).Equivalente.Asegurable * 1000) & ",")
                ' The earned and unearned premium columns are the same premium multiplied by each
                ' building's FactorDevengado and FactorNoDevengado.
                writer.Write(CStr(G_PERDIDA(NEdif).PrimaIndPeltodos.Total * G_CARTERA(NEdif).FactorDevengado) & ",")
                writer.Write(CStr(G_PERDIDA(NEdif).PrimaIndPeltodos.Total * G_CARTERA(NEdif).FactorNoDevengado) & ",")
                writer.Write(CStr(G_PERDIDA(NEdif).PrimaIndPeltodos.Retenida) & ",")
                ' PrimaRespectoTotal selects the rate base, either insurable value or retained
                ' indemnity. The retained base is used only when it is positive; otherwise 0 is
                ' written.
                If PrimaRespectoTotal Then
                    writer.Write(CStr(G_PERDIDA(NEdif).PrimaIndPeltodos.Retenida / G_CARTERA(NEdif).Equivalente.Asegurable * 1000) & ",")
                Else
                    If G_CARTERA(NEdif).Equivalente.IndemRet > 0 Then
                        writer.Write(CStr(G_PERDIDA(NEdif).PrimaIndPeltodos.Retenida / G_CARTERA(NEdif).Equivalente.IndemRet * 1000) & ",")
                    Else
                        writer.Write(CStr(0) & ",")
                    End If
                End If
                writer.Write(CStr(G_PERDIDA(NEdif).PrimaIndPeltodos.Retenida * G_CARTERA(NEdif).FactorDevengado) & ",")
                writer.Write(CStr(G_PERDIDA(NEdif).PrimaIndPeltodos.Retenida * G_CARTERA(NEdif).FactorNoDevengado) & ",")
                writer.Write(CStr(G_PERDIDA(NEdif).PerdidasInd.Total) & ",")
                ' This ratio divides by the portfolio-wide Val_Aseg_Total rather than the
                ' building's own value, and it is not scaled to a percentage.
                writer.Write(CStr(G_PERDIDA(NEdif).PerdidasInd.Total / Val_Aseg_Total) & ",")
                writer.Write(CStr(G_PERDIDA(NEdif).PerdidasInd.Retenida) & ",")
                If PrimaRespectoTotal Then
                    ' The retained loss is shown as a percentage. For example, 2,000 over an
                    ' insurable value of 100,000 gives 2.
                    writer.Write(CStr(G_PERDIDA(NEdif).PerdidasInd.Retenida / G_CARTERA(NEdif).Equivalente.Asegurable * 100) & ",")
                Else
                    If Not PrimaRespectoTotal And G_CARTERA(NEdif).Equivalente.IndemRet > 0 Then
                        writer.Write(CStr(G_PERDIDA(NEdif).PerdidasInd.Retenida / G_CARTERA(NEdif).Equivalente.IndemRet * 100) & ",")
                    Else
                        writer.Write(CStr(0) & ",")
                    End If
                End If
                writer.Write(CStr(G_CARTERA(NEdif).Municipio) & ",")
                writer.WriteLine()
            Next NumEdificio
        Next NumPoliza

        ' Closing the writer flushes its buffered text to the stream before the stream itself is
        ' closed.
        writer.Close()
        stream.Close()

    End Sub

    ''' <summary>
    ''' Writes the same per-building figures as EscribeArchivoPrimasTotales, but as fixed-width text
    ''' through VB file-number I/O. Each value goes through MiFormato with a width argument.
    ''' </summary>
    Public Sub EscribeArchivoPrimasTotalesOrg(ByVal Archivo As String)
        If Not bArchivoResultadosUbicacion Then Exit Sub

        ' FreeFile supplies a file number that is not in use. That number must be used for every
        ' Print and for FileClose.
        Dim FF As Integer = FreeFile()
        Dim NumPoliza, NumEdificio, NEdif As Integer


        ' ESCRIBE LINEA DE ENCABEZADO ARCHIVO PERDIDAS
        FileOpen(FF, Archivo, OpenMode.Output)

        ' Each header width equals the width used for the same column in the row loop, including
        ' the optional extra columns, so values sit under their headers. Changing one width means
        ' changing its pair.
        Print(FF, MiFormato(My.Resources.Multilenguaje.Grupo, 5))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.Numero_de_Poliza, 30))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.No_Registro, 11))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.ValorAsegurable_Pesos, 19))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.ValorRetenido_Pesos, 19))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.PrimaTotal_Pesos, 15))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.PTot_milla, 11))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.PPuraDeveng_Pesos, 15))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.PPuraNoDeveng_Pesos, 16))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.PrimaRetenida_Pesos, 16))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.PRet_millar, 12))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.PRetDevenga_Pesos, 15))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.PRetNoDevenga_Pesos, 16))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.Perd_Total_Moneda, 19))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.Perd_Total_Porcent, 15))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.Perd_Retenida_Moneda, 19))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.Perd_Retenida_Porcent, 15))
        Print(FF, MiFormato(" " & My.Resources.Multilenguaje.Municipio, 8))
        ' With VersionWELTEZO set, nine extra columns are added to the header. Rows add the same
        ' columns under the same flag.
        If VersionWELTEZO Then
            Print(FF, MiFormato(" " & My.Resources.Multilenguaje.Pisos, 8))
            Print(FF, MiFormato(" " & My.Resources.Multilenguaje.Uso, 8))
            Print(FF, MiFormato(" " & My.Resources.Multilenguaje.LONGITUD, 15))
            Print(FF, MiFormato(" " & My.Resources.Multilenguaje.LATITUD, 15))
            Print(FF, MiFormato(" " & My.Resources.Multilenguaje.Altitud, 15))
            Print(FF, MiFormato(" " & My.Resources.Multilenguaje.FactExposición, 15))
            Print(FF, MiFormato(" " & My.Resources.Multilenguaje.FactRugosidad, 15))
            Print(FF, MiFormato(My.Resources.Multilenguaje.Estado, 8))
            Print(FF, MiFormato(My.Resources.Multilenguaje.Deducible, 10))

        End If
        PrintLine(FF)


        For NumPoliza = 1 To G_NUM_POLIZAS
            For NumEdificio = 1 To G_CABEZA_POLIZA(NumPoliza).NumEdificios
                NEdif = G_CABEZA_POLIZA(NumPoliza).EdificioInicial + NumEdificio - 1
                Print(FF, MiFormato(CStr(NumPoliza), 5))
                Print(FF, MiFormato(G_CARTERA(NEdif).NumPoliza, 30))
                Print(FF, MiFormato(Format(G_CARTERA(NEdif).NumRegistro, "#0"), 11))
                ' The "C" format produces currency text from the current culture's settings, so
                ' separators and symbol depend on the machine that runs it.
                Print(FF, MiFormato(Format(G_CARTERA(NEdif).Equivalente.Asegurable, "C"), 19))
                Print(FF, MiFormato(Format(G_CARTERA(NEdif).Equivalente.IndemRet, "C"), 19))
                Print(FF, MiFormato(Format(G_PERDIDA(NEdif).PrimaIndPeltodos.Total, "C"), 15))
                ' This is the same per-thousand rate as in the CSV writer, rounded here to three
                ' decimals by "#0.000".
                Print(FF, MiFormato(Format(G_PERDIDA(NEdif).PrimaIndPeltodos.Total / G_CARTERA(NEdif).Equivalente.Asegurable * 1000, "#0.000"), 11))
                Print(FF, MiFormato(Format(G_PERDIDA(NEdif).PrimaIndPeltodos.Total * G_CARTERA(NEdif).FactorDevengado, "C"), 15))
                Print(FF, MiFormato(Format(G_PERDIDA(NEdif).PrimaIndPeltodos.Total * G_CARTERA(NEdif).FactorNoDevengado, "C"), 16))
                Print(FF, MiFormato(Format(G_PERDIDA(NEdif).PrimaIndPeltodos.Retenida, "C"), 16))
                If PrimaRespectoTotal Then
                    Print(FF, MiFormato(Format(G_PERDIDA(NEdif).PrimaIndPeltodos.Retenida / G_CARTERA(NEdif).Equivalente.Asegurable * 1000, "#0.000"), 12))
                Else
                    If G_CARTERA(NEdif).Equivalente.IndemRet > 0 Then
                        Print(FF, MiFormato(Format(G_PERDIDA(NEdif).PrimaIndPeltodos.Retenida / G_CARTERA(NEdif).Equivalente.IndemRet * 1000, "#0.000"), 12))
                    Else
                        ' When there is no positive retained indemnity, a formatted zero keeps the
                        ' column at its fixed width of 12.
                        Print(FF, MiFormato(Format(0, "#0.000"), 12))
                    End If
                End If
                Print(FF, MiFormato(Format(G_PERDIDA(NEdif).PrimaIndPeltodos.Retenida * G_CARTERA(NEdif).FactorDevengado, "C"), 15))
                Print(FF, MiFormato(Format(G_PERDIDA(NEdif).PrimaIndPeltodos.Retenida * G_CARTERA(NEdif).FactorNoDevengado, "C"), 16))
                Print(FF, MiFormato(Format(G_PERDIDA(NEdif).PerdidasInd.Total, "C"), 19))
                ' "E" writes the portfolio share in scientific notation, because that share can be
                ' very small.
                Print(FF, MiFormato(Format(G_PERDIDA(NEdif).PerdidasInd.Total / Val_Aseg_Total, "E"), 15))
                Print(FF, MiFormato(Format(G_PERDIDA(NEdif).PerdidasInd.Retenida, "C"), 19))
                If PrimaRespectoTotal Then
                    Print(FF, MiFormato(Format(G_PERDIDA(NEdif).PerdidasInd.Retenida / G_CARTERA(NEdif).Equivalente.Asegurable * 100, "#0.00"), 15))
                Else
                    If Not PrimaRespectoTotal And G_CARTERA(NEdif).Equivalente.IndemRet > 0 Then
                        Print(FF, MiFormato(Format(G_PERDIDA(NEdif).PerdidasInd.Retenida / G_CARTERA(NEdif).Equivalente.IndemRet * 100, "#0.00"), 15))
                    Else
                        Print(FF, MiFormato(Format(0, "#0.00"), 15))
                    End If
                End If
                ' Municipio ends the standard columns. The extra columns follow only under the
                ' same flag that extended the header.
                Print(FF, MiFormato(Format(G_CARTERA(NEdif).Municipio, "#0"), 8))
                If VersionWELTEZO Then
                    Print(FF, MiFormato(Format(G_CARTERA(NEdif).NoPisos, "#0"), 8))
                    Print(FF, MiFormato(Format(G_CARTERA(NEdif).UsoInmueble, "#0"), 8))
                    ' Posicion.X is written under the LONGITUD header and Posicion.Y under
                    ' LATITUD, each with five decimals.
                    Print(FF, MiFormato(Format(G_CARTERA(NEdif).Posicion.X, "#0.00000"), 15))
                    Print(FF, MiFormato(Format(G_CARTERA(NEdif).Posicion.Y, "#0.00000"), 15))
                    Print(FF, MiFormato(Format(G_CARTERA(NEdif).Posicion.Z, "#0.00"), 15))
                    Print(FF, MiFormato(Format(G_CARTERA(NEdif).Posicion.FE, "#0.00"), 15))
                    Print(FF, MiFormato(Format(G_CARTERA(NEdif).Posicion.FR, "#0.00"), 15))
                    Print(FF, MiFormato(Format(G_CARTERA(NEdif).Estado, "#0"), 8))
                    ' The deductible is the last optional column, with a width of 10 to match its
                    ' header.
                    Print(FF, MiFormato(Format(G_CARTERA(NEdif).Equivalente.Deducible, "#0.00"), 10))
                End If
                PrintLine(FF)
            Next NumEdificio
        Next NumPoliza

        ' FileClose flushes the output and frees file number FF for later FreeFile calls.
        FileClose(FF)
    End Sub
    Public Sub EscribeArchivoPrimas(ByVal Archivo As String)

    End Sub


End Module
