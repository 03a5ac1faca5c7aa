Option Explicit On

Imports System.IO
Imports NetTopologySuite.IO
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports System.Runtime.Serialization.Formatters.Binary
Imports GaldeNor.modTiposComunes
Partial Module modComunes
    ''' <summary>
    ''' Merges the per-hazard chunk files found under the results path into Perdida and the global
    ''' building arrays, then builds the aggregate outputs. Perdida(1) up to its upper bound receive
    ''' each selected hazard's scenarios and premiums, and Perdida(0) collects the premium sums of
    ''' all of them. The PML curve, the CSV tables and the results workbook are then built from
    ''' those totals. Banpeligro needs an entry for every index up to Perdida's upper bound, and
    ''' Perdida(0) is only added to here, never reset.
    ''' </summary>
    Public Sub SumBinaries(ByVal Cartera As Carteras_Hidro, ByRef Perdida() As RES_PEL, ByVal TipoCorrida As Integer, ByVal Banpeligro() As Boolean, pIni As Integer, pTot As Integer)
        Dim búfer As DATOS_EDIFICIO
        Dim Ed As Integer, EdPol As Integer, EdIni As Integer, edFin As Integer, NumEscMax As Integer, pel As Integer
        Dim NombrePelig As String, Ncias As Integer
        Dim DatPel As DATOS_PERDIDA(), rBin As RES_PEL, CabPol As CABEZA_POLIZA, Siniestro(0) As TIPO_PRIMAS
        Dim Retenida As DIST_PERDIDA, Cedida As DIST_PERDIDA, GroundUp As DIST_PERDIDA, RetenidoG As DIST_RUBRO
        Dim TotalRetenida() As DIST_PERDIDA, TotalCedida() As DIST_PERDIDA, TotalGroundUp() As DIST_PERDIDA
        Dim ei As Integer, ej As Integer, j As Integer, Rn As Integer, Kodtrans As Integer
        Dim ResumenDetallado As Double, ValorEventoProm As Double, FactorDelta As Double
        Dim Archivo As String
        ' The bound 0..G_NUM_EDIFICIOS lets the building numbers taken from the policy headers
        ' below index G_PERDIDA directly. ReDim Preserve keeps what G_PERDIDA already held, and
        ' premiums are added onto it with AgregaPrima.
        ReDim Preserve G_PERDIDA(G_NUM_EDIFICIOS)

        Dim Esc As Integer
        Dim Banescmax As Boolean
        Dim EP As Single, PelMAX As Integer, EscMAX As Integer, EscMAX_aux As Integer
        Dim TRmax As Integer, edifMaxTR As Integer, aTRmax As Integer, aEdifMaxTR As Integer, Ejeq As Integer
        Dim NumPelTotal As Integer
        'We need to iterate all banpeligro, leyendo cada peligro por separado
        'No todos los peligros indicados en banpeligro tienen resultados
        Dim Phurac As CHerramientas = New CHerramientas
        Dim Leyenda As String
        Dim NumPelActual As Integer = CInt(0)
        Dim Periodo As Integer = CInt(0)
        Dim Kpel_PeligroActual As Single
        Dim pel_PeligEncontrados As Integer = 0
        ResumenDetallado = 0.2

        ' Index 0 of Perdida is the all-hazard total, so hazards run from 1 to the upper bound;
        ' with Perdida(0 To 6) there are six hazards.
        NumPelTotal = Perdida.GetUpperBound(0) 'Numero total de peligros
        NumEscMax = 1000
        Dim kpel_PeligrosEncontrados As Integer = CInt(0)
        Dim kpel_contadorPeligros As Integer = CInt(0)
        ' Counts the selected hazards; the count is raised to 1 when none are selected.
        For pel = 1 To NumPelTotal
            If Banpeligro(pel) Then kpel_PeligrosEncontrados += 1
        Next
        If kpel_PeligrosEncontrados <= 0 Then kpel_PeligrosEncontrados = 1
        Esc = NumPelTotal
        ' Holds one building array per hazard index. Each stays Nothing unless VersionJalnoZo
        ' allocates it below, and every later use, in the per-building sums and the per-location
        ' premium CSV, sits behind the same flag.
        Dim TotalRetenida_peltodos(NumPelTotal)() As DATOS_PERDIDA
        ' Each inner array gets G_NUM_EDIFICIOS + 1 slots, so building numbers 1..G_NUM_EDIFICIOS
        ' index it directly.
        If VersionJalnoZo Then
            For pel = 0 To NumPelTotal
                ReDim Preserve TotalRetenida_peltodos(pel)(G_NUM_EDIFICIOS)

            Next
        End If
        ' Every hazard is reinitialized with 1000 scenario slots, selected or not, so unselected
        ' hazards are reset too. Only selected ones are then read from disk.
        For pel = 1 To NumPelTotal
            Dim rBin_1Peligro As RES_PEL = New RES_PEL
            Perdida(pel).Initialize(NumEscMax)
            rBin_1Peligro.Initialize(NumEscMax)
            If Banpeligro(pel) Then
                Dim carpeta As String = Program._analysis.ResultsPath
                ' Chunk files for a hazard are named pRH followed by its index; for example, pel 2
                ' matches pRH2*.rhb. When no file matches, the per-file loop does not run.
                Dim SearchPattern As String = String.Format("pRH{0}*.rhb", pel)
                Dim pel_ArchivosBin() As String = Directory.GetFiles(carpeta, SearchPattern)
                kpel_contadorPeligros += 1
                Select Case pel
                    Case 1
                        Leyenda = My.Resources.Multilenguaje.Marea
                    Case 2
                        Leyenda = My.Resources.Multilenguaje.Viento
                    Case 3
                        Leyenda = My.Resources.Multilenguaje.Tsunami
                    Case 4
                        Leyenda = My.Resources.Multilenguaje.Granizo
                    Case 5
                        Leyenda = My.Resources.Multilenguaje.Inundacion
                    Case 6
                        Leyenda = My.Resources.Multilenguaje.Huracan
                    Case Else
                        Leyenda = ""
                End Select
                ' IniciaPeligro prepares Perdida(pel) for this run type and supplies the
                ' frequencies and scenario count copied into the per-hazard accumulator.
                ' CierraPeligro closes the same hazard at the end of this branch.
                IniciaPeligro(pel, Perdida(pel), TipoCorrida)
                rBin_1Peligro.Frec = Perdida(pel).Frec
                rBin_1Peligro.NESC = Perdida(pel).NESC
                ' ReDim Preserve allocates new arrays, so from here on the accumulator's Frec no
                ' longer shares Perdida(pel)'s array. Frec is 0-based with NESC entries, while the
                ' scenario arrays get NESC + 1 slots so that scenarios 1..NESC index them
                ' directly.
                ReDim Preserve rBin_1Peligro.Frec(rBin_1Peligro.NESC - 1)
                ReDim Preserve rBin_1Peligro.EsceTotal(rBin_1Peligro.NESC)
                ReDim Preserve rBin_1Peligro.EsceRetenido(rBin_1Peligro.NESC)
                ReDim Preserve rBin_1Peligro.EsceGUP(rBin_1Peligro.NESC)
                ReDim Preserve rBin_1Peligro.EsceCesion(rBin_1Peligro.NESC)
                NumPelActual += Perdida(pel).NESC
                Kpel_PeligroActual = 0

                Dim DatosEdificioSst() As DATOS_PERDIDA

                ' Created fresh for each hazard, so the building maxima and sums below never mix
                ' hazards. Its G_CARTERA.Length + 1 slots bound how many building records a chunk
                ' file may hold.
                ReDim DatosEdificioSst(G_CARTERA.Length)
                'lee Ncias, PML y perdidas por edificio
                Ncias = G_NUM_POLIZAS
                ' Sums and maxima come out the same in any file order. The maximum-scenario pick,
                ' however, keeps the first file on a tie, and Directory.GetFiles guarantees no
                ' order.
                For pol As Integer = 0 To pel_ArchivosBin.Length - 1
                    ' The BinaryReader and the BinaryFormatter read the same stream, so each read
                    ' continues where the previous one stopped. The layout is two Int32, one
                    ' RES_PEL, an Int32 count, that many DATOS_PERDIDA, then four Int32, and the
                    ' reads must follow the writer's order exactly. The first two values are read
                    ' only to move past them.
                    Dim FileStr As IO.FileStream = New FileStream(pel_ArchivosBin(pol), FileMode.Open, FileAccess.Read, FileShare.Read)
                    Dim TokenFile As New BinaryReader(FileStr)
                    Dim serializaobjeto As New BinaryFormatter
                    Dim EscInicial = TokenFile.ReadInt32
                    Dim EscFinal = TokenFile.ReadInt32
                    Dim rBin_aux As RES_PEL
                    rBin_aux = serializaobjeto.Deserialize(FileStr)
                    ' An array declared with bound numElem has numElem + 1 elements, and only
                    ' 0..numElem - 1 are filled.
                    Dim numElem As Integer = TokenFile.ReadInt32
                    Dim DatosEdificioBin As DATOS_PERDIDA() = New DATOS_PERDIDA(numElem) {}
                    For contDato As Integer = 0 To numElem - 1
                        DatosEdificioBin(contDato) = serializaobjeto.Deserialize(FileStr)
                    Next
                    ' Each trailing value is maximized on its own across every file and hazard,
                    ' starting from 0, so TRmax and edifMaxTR can come from different files.
                    Dim enteroMax As Integer = TokenFile.ReadInt32
                    Dim edifMax As Integer = TokenFile.ReadInt32
                    Dim enteroMax2 As Integer = TokenFile.ReadInt32
                    Dim edifMax2 As Integer = TokenFile.ReadInt32
                    If enteroMax > TRmax Then
                        TRmax = enteroMax
                    End If
                    If edifMax > edifMaxTR Then
                        edifMaxTR = edifMax
                    End If
                    If enteroMax2 > aTRmax Then
                        aTRmax = enteroMax2
                    End If
                    If edifMax2 > aEdifMaxTR Then
                        aEdifMaxTR = edifMax2
                    End If
                    For Ed = 0 To numElem - 1
                        ' Each chunk file holds the building losses of its own scenarios: the largest stays.
                        If DatosEdificioBin(Ed).PerdidasInd.Total > DatosEdificioSst(Ed).PerdidasInd.Total Then DatosEdificioSst(Ed).PerdidasInd.Total = DatosEdificioBin(Ed).PerdidasInd.Total
                        If DatosEdificioBin(Ed).PerdidasInd.Retenida > DatosEdificioSst(Ed).PerdidasInd.Retenida Then DatosEdificioSst(Ed).PerdidasInd.Retenida = DatosEdificioBin(Ed).PerdidasInd.Retenida
                        ' Premiums, unlike losses, are summed over the chunk files.
                        DatosEdificioSst(Ed).PrimaIndPeltodos.AgregaPrima(DatosEdificioBin(Ed).PrimaIndPeltodos)
                        DatosEdificioSst(Ed).PrimaInd.AgregaPrima(DatosEdificioBin(Ed).PrimaInd)
                    Next

                    ' Each scenario of the chunk is added into the same scenario index of the
                    ' hazard, for total, retained, ground-up and ceded loss alike.
                    For Kesc = 1 To rBin_aux.NESC ' in rBin_aux (each archBin) NESC=1
                        Perdida(pel).EsceTotal(Kesc).Agrega(rBin_aux.EsceTotal(Kesc))
                        Perdida(pel).EsceRetenido(Kesc).Agrega(rBin_aux.EsceRetenido(Kesc))
                        Perdida(pel).EsceGUP(Kesc).Agrega(rBin_aux.EsceGUP(Kesc))
                        Perdida(pel).EsceCesion(Kesc).Agrega(rBin_aux.EsceCesion(Kesc))
                        ' EP is never reset between hazards, so after the loop PelMAX and EscMAX
                        ' point to the scenario with the largest EP across all selected hazards.
                        ' The strict comparison keeps the first one found on ties, and both stay 0
                        ' if no scenario exceeds 0.
                        If rBin_aux.EsceTotal(Kesc).EP > EP Then
                            Banescmax = True
                            EP = CSng(rBin_aux.EsceTotal(Kesc).EP)
                            PelMAX = pel
                            EscMAX = Kesc
                            EscMAX_aux = Kesc
                        End If
                    Next Kesc
                    ' A hazard's premiums are first summed over its chunk files, then added once
                    ' into Perdida(pel) after the file loop.
                    rBin_1Peligro.PPAnual.AgregaPrima(rBin_aux.PPAnual)
                    rBin_1Peligro.PPDevengada.AgregaPrima(rBin_aux.PPDevengada)
                    rBin_1Peligro.PPNodevengada.AgregaPrima(rBin_aux.PPNodevengada)
                    TokenFile.Close()
                    FileStr.Close()
                Next pol


                Perdida(pel).PPAnual.AgregaPrima(rBin_1Peligro.PPAnual)
                Perdida(pel).PPDevengada.AgregaPrima(rBin_1Peligro.PPDevengada)
                Perdida(pel).PPNodevengada.AgregaPrima(rBin_1Peligro.PPNodevengada)
                ' Policy headers map each policy to a run of consecutive buildings; for example,
                ' EdificioInicial 5 with NumEdificios 3 gives buildings 5, 6 and 7. G_PERDIDA
                ' premiums build up across hazards through AgregaPrima.
                For Pol = 1 To Ncias
                    CabPol = G_CABEZA_POLIZA(Pol)
                    ei = CabPol.EdificioInicial
                    Ed = CabPol.NumEdificios
                    For EdPol = 1 To CabPol.NumEdificios
                        j = ei + EdPol - 1
                        G_PERDIDA(j).PrimaInd.AgregaPrima(DatosEdificioSst(j).PrimaInd)
                        G_PERDIDA(j).PrimaIndPeltodos.AgregaPrima(DatosEdificioSst(j).PrimaIndPeltodos)
                        If VersionJalnoZo Then
                            TotalRetenida_peltodos(pel)(j).PerdidasInd.AgregaPrima(DatosEdificioSst(j).PerdidasInd)
                            TotalRetenida_peltodos(pel)(j).PrimaInd.AgregaPrima(DatosEdificioSst(j).PrimaInd)
                            TotalRetenida_peltodos(pel)(j).PrimaIndPeltodos.AgregaPrima(DatosEdificioSst(j).PrimaIndPeltodos)
                        End If
                    Next EdPol
                Next Pol
                ' Losses are assigned, not added, so after the hazard loop G_PERDIDA holds the
                ' building maxima of the last selected hazard only.
                For j = 0 To G_PERDIDA.Length - 1
                    G_PERDIDA(j).PerdidasInd = DatosEdificioSst(j).PerdidasInd
                Next
                ' Perdida(0) gathers each selected hazard's annual, earned and unearned premiums
                ' field by field, for the total, retained, ground-up and ceded amounts.
                Perdida(0).PPAnual.Total += Perdida(pel).PPAnual.Total
                Perdida(0).PPDevengada.Total += Perdida(pel).PPDevengada.Total
                Perdida(0).PPNodevengada.Total += Perdida(pel).PPNodevengada.Total
                Perdida(0).PPAnual.Retenida += Perdida(pel).PPAnual.Retenida
                Perdida(0).PPDevengada.Retenida += Perdida(pel).PPDevengada.Retenida
                Perdida(0).PPNodevengada.Retenida += Perdida(pel).PPNodevengada.Retenida
                Perdida(0).PPAnual.GroundUp += Perdida(pel).PPAnual.GroundUp
                Perdida(0).PPDevengada.GroundUp += Perdida(pel).PPDevengada.GroundUp
                Perdida(0).PPNodevengada.GroundUp += Perdida(pel).PPNodevengada.GroundUp
                Perdida(0).PPAnual.Cesion += Perdida(pel).PPAnual.Cesion
                Perdida(0).PPDevengada.Cesion += Perdida(pel).PPDevengada.Cesion
                Perdida(0).PPNodevengada.Cesion += Perdida(pel).PPNodevengada.Cesion

                ' Source files are written only under these version flags.
                ' EscribeArchivoCincoEscenarios rewrites the obtenerRutaArchivo(2, False) file for
                ' each selected hazard, and EscribeArchivoResultadosGeneralesXls reads that file
                ' back: it skips one header line and then parses ten more.
                If VersionWELTEZO Or VersionFull Or VersionReaseguro Or VersionSistemaAutomatico Then
                    EscribeArchivoFuentesTotales(Funciones_Generales.obtenerRutaArchivo(3, False), Perdida(pel), pel)
                    EscribeArchivoFuentesRetenidas(Funciones_Generales.obtenerRutaArchivo(4, False), Perdida(pel), pel)
                    EscribeArchivoCincoEscenarios(Funciones_Generales.obtenerRutaArchivo(2, False))
                    EscribeArchivoFuentesGUP(Funciones_Generales.obtenerRutaArchivo(10, False), Perdida(pel), pel)
                    If EscribirPerdidasDetalladas Then
                        EscribeArchivoFuentesTotalesSinTruncar(Funciones_Generales.obtenerRutaArchivo(3, True), Perdida(pel), pel)
                        EscribeArchivoFuentesRetenidasSinTruncar(Funciones_Generales.obtenerRutaArchivo(4, True), Perdida(pel), pel)
                    End If
                End If
                ' Runs only for selected hazards, pairing with the IniciaPeligro call made at the
                ' start of the branch.
                CierraPeligro(pel)
            End If
        Next

        'Resultados agregados
        If Cartera.ArchPrimasIndivPeligro(0) Is Nothing Then
            ' A default name is set only when the caller left none. Its .csv or .res extension
            ' matches which premium writer runs after EvalPerdidaEscMAX.
            If Not VersionJalnoZo Then
                Cartera.ArchPrimasIndivPeligro(0) = IO.Path.Combine(Program._analysis.ResultsPath, My.Resources.Multilenguaje.ResultadosPorUbicacion & ".res")
            Else
                Cartera.ArchPrimasIndivPeligro(0) = IO.Path.Combine(Program._analysis.ResultsPath, My.Resources.Multilenguaje.ResultadosPorUbicacion & ".csv")
            End If

        End If
        ' Receives the maximum scenario picked while reading the chunks; if none was found, hazard
        ' 0 and scenario 0 are passed.
        EvalPerdidaEscMAX(PelMAX, EscMAX, Cartera, Perdida, TipoCorrida, Banpeligro, 0, 0)
        If VersionJalnoZo Then
            EscribeArchivoPrimasTotales(Cartera.ArchPrimasIndivPeligro(0))
        Else
            EscribeArchivoPrimasTotalesOrg(Cartera.ArchPrimasIndivPeligro(0))
        End If

        ' Uses seven return periods by default and 25 under VersionJalnoZo.
        ' EscribeArchivoResultadosGeneralesXls reads TR(1..7) and PML(1..7), which exist in both
        ' cases.
        Rn = CByte(7)
        If VersionJalnoZo Then
            Rn = 25
        End If
        Ejeq = 500          'numero de simulaciones eventuales
        ' Both arrays span 0..Rn, and results are read from index 1. sacaTR has to fill TR before
        ' PMLNuevo uses it with 500 simulations.
        ReDim Preserve TR(Rn), PML(Rn)
        modPML.sacaTR(TR)
        modPML.PMLNuevo(Ejeq, Perdida, TR, Rn, PML, Banpeligro, 0, 0)
        If VersionJalnoZo Then
            Dim dtLECporPeril As New DataTable("PML")
            With dtLECporPeril
                .Columns.Add("Peril", Type.GetType("System.String"))
                .Columns.Add("TR", Type.GetType("System.Int32"))
                .Columns.Add("Gross", Type.GetType("System.Double"))
                .Columns.Add("Retained", Type.GetType("System.Double"))
                .Columns.Add("GroundUp", Type.GetType("System.Double"))
                .Columns.Add("Ceeded", Type.GetType("System.Double"))
            End With
            ' Passing False overwrites any existing file, and Encoding.UTF8 writes a byte order
            ' mark.
            Dim swLEC = New StreamWriter(Path.Combine(Program._analysis.ResultsPath, "LossesCurvesByPeril.csv"), False, System.Text.Encoding.UTF8)
            swLEC.WriteLine("Peril,Tr,Gross,Retained,GroundUp,Ceeded")
            For pel = 1 To NumPelTotal
                If Not Banpeligro(pel) Then Continue For
                'Construccion correspondiente tabla salida LossesCurvesByPeril
                Dim pmlPorPeligro(7) As TIPO_PRIMAS
                ' Grows the 8-slot array to Rn + 1 slots, for example 26 for Rn 25, so that
                ' PMLPeligro can fill indexes 1..Rn.
                Array.Resize(pmlPorPeligro, Rn + 1)
                modPML.PMLPeligro(pel, Perdida, TR, Rn, pmlPorPeligro, Banpeligro, 0, 0)
                Select Case pel
                    Case 1
                        Leyenda = My.Resources.Multilenguaje.Marea
                    Case 2
                        Leyenda = My.Resources.Multilenguaje.Viento
                    Case 3
                        Leyenda = My.Resources.Multilenguaje.Tsunami
                    Case 4
                        Leyenda = My.Resources.Multilenguaje.Granizo
                    Case 5
                        Leyenda = My.Resources.Multilenguaje.Inundacion
                    Case 6
                        Leyenda = My.Resources.Multilenguaje.Huracan
                    Case Else
                        Leyenda = ""
                End Select
                ' PML.Count - 1 equals Rn, so each selected hazard adds Rn rows; two hazards with
                ' Rn 25 give 50 data rows. The DataTable receives the same rows as the CSV.
                For contTR_PML As Integer = 1 To PML.Count - 1
                    Dim dr As DataRow

                    dr = dtLECporPeril.NewRow
                    dr("Peril") = Leyenda
                    dr("TR") = pmlPorPeligro(contTR_PML).TR
                    dr("Gross") = pmlPorPeligro(contTR_PML).Total
                    dr("Retained") = pmlPorPeligro(contTR_PML).Retenida
                    dr("GroundUp") = pmlPorPeligro(contTR_PML).GroundUp
                    dr("Ceeded") = pmlPorPeligro(contTR_PML).Cesion
                    dtLECporPeril.Rows.Add(dr)
                    swLEC.WriteLine($"{Leyenda},{pmlPorPeligro(contTR_PML).TR},{pmlPorPeligro(contTR_PML).Total},{pmlPorPeligro(contTR_PML).Retenida},{pmlPorPeligro(contTR_PML).GroundUp},{pmlPorPeligro(contTR_PML).Cesion}")
                Next contTR_PML
            Next pel
            swLEC.Close()
        End If

        Dim rutaAnt As String
        Dim rutaNew As String
        ' Copies the four source files into the obtenerRutaArchivo_SQM folder, overwriting
        ' existing copies. File.Copy throws if a source is absent, which stops the method before
        ' the workbook is written.
        rutaAnt = Funciones_Generales.obtenerRutaArchivo(3, False)
        rutaNew = IO.Path.Combine(Funciones_Generales.obtenerRutaArchivo_SQM(False), My.Resources.Multilenguaje.ArchivoFuentesTotal & ".csv")
        File.Copy(rutaAnt, rutaNew, True)
        rutaAnt = Funciones_Generales.obtenerRutaArchivo(4, False)
        rutaNew = IO.Path.Combine(Funciones_Generales.obtenerRutaArchivo_SQM(False), My.Resources.Multilenguaje.ArchivoFuentesRetenido & ".csv")
        File.Copy(rutaAnt, rutaNew, True)
        rutaAnt = Funciones_Generales.obtenerRutaArchivo(2, False)
        rutaNew = IO.Path.Combine(Funciones_Generales.obtenerRutaArchivo_SQM(False), "ERNFTSE.dat")
        File.Copy(rutaAnt, rutaNew, True)
        rutaAnt = Funciones_Generales.obtenerRutaArchivo(10, False)
        rutaNew = IO.Path.Combine(Funciones_Generales.obtenerRutaArchivo_SQM(False), My.Resources.Multilenguaje.ArchivoFuentesGrounUp & ".csv")
        File.Copy(rutaAnt, rutaNew, True)


        ' The workbook path is set here, but the VersionJalnoZo CSV files are written before the
        ' workbook.
        Archivo = IO.Path.Combine(Program._analysis.ResultsPath, My.Resources.Multilenguaje.ResultadosGenerales & ".xlsx")
        If VersionJalnoZo Then
            Dim dtPML As New DataTable("PML")
            Dim AppPath As String = Program._analysis.ResultsPath
            With dtPML
                .Columns.Add("TR", Type.GetType("System.Int32"))
                .Columns.Add("Total", Type.GetType("System.Double"))
                .Columns.Add("Ret", Type.GetType("System.Double"))
                .Columns.Add("GroundUp", Type.GetType("System.Double"))

            End With
            ' This writer uses the StreamWriter default encoding, UTF-8 without a byte order mark,
            ' unlike the other CSV files here. It writes one row per return period 1..Rn.
            Dim sw = New StreamWriter(Path.Combine(AppPath, "PML.csv"))
            sw.WriteLine("Tr,Gross,Retained,GroundUp")
            For k = 1 To PML.Count - 1
                Dim dr As DataRow

                dr = dtPML.NewRow
                dr("TR") = PML(k).TR
                dr("Total") = PML(k).Total
                dr("Ret") = PML(k).Retenida
                dr("GroundUp") = PML(k).GroundUp
                dtPML.Rows.Add(dr)
                sw.WriteLine($"{PML(k).TR},{PML(k).Total},{PML(k).Retenida},{PML(k).GroundUp}")

            Next
            sw.Close()

            'Agregamos tabla de AAL total por peril
            sw = New StreamWriter(Path.Combine(AppPath, "AAL_Peril.csv"), False, System.Text.Encoding.UTF8)
            ' Writes one row per selected hazard with its annual premiums, then a Total row taken
            ' from Perdida(0).
            sw.WriteLine("Peril,Gross,Retained,GroundUp,Ceeded")
            For pel = 1 To NumPelTotal
                If Not Banpeligro(pel) Then Continue For
                Select Case pel
                    Case 1
                        Leyenda = My.Resources.Multilenguaje.Marea
                    Case 2
                        Leyenda = My.Resources.Multilenguaje.Viento
                    Case 3
                        Leyenda = My.Resources.Multilenguaje.Tsunami
                    Case 4
                        Leyenda = My.Resources.Multilenguaje.Granizo
                    Case 5
                        Leyenda = My.Resources.Multilenguaje.Inundacion
                    Case 6
                        Leyenda = My.Resources.Multilenguaje.Huracan
                    Case Else
                        Leyenda = ""
                End Select

                sw.WriteLine($"{Leyenda},{Perdida(pel).PPAnual.Total},{Perdida(pel).PPAnual.Retenida},{Perdida(pel).PPAnual.GroundUp},{Perdida(pel).PPAnual.Cesion}")
            Next
            sw.WriteLine($"{"Total"},{Perdida(0).PPAnual.Total},{Perdida(0).PPAnual.Retenida},{Perdida(0).PPAnual.GroundUp},{Perdida(0).PPAnual.Cesion}")
            sw.Close()

            ' The header has LocID, then four columns for each selected hazard. Each data row
            ' follows the same order, and every line ends with a trailing comma.
            sw = New StreamWriter(Path.Combine(AppPath, "PremiumsLocByPeril.csv"), False, System.Text.Encoding.UTF8)
            sw.Write("LocID,")
            Dim PELIGROLEYENDA As String
            For pel = 1 To NumPelTotal
                If Not Banpeligro(pel) Then Continue For
                Select Case pel
                    Case 1
                        PELIGROLEYENDA = My.Resources.Multilenguaje.Marea
                        ' Only the short code literal is kept as the column prefix, because it
                        ' replaces the resource text assigned just before it.
                        PELIGROLEYENDA = "WWS"
                    Case 2
                        PELIGROLEYENDA = My.Resources.Multilenguaje.Viento
                        PELIGROLEYENDA = "WW1"
                    Case 3
                        PELIGROLEYENDA = My.Resources.Multilenguaje.Tsunami
                        PELIGROLEYENDA = "QTS"
                    Case 4
                        PELIGROLEYENDA = My.Resources.Multilenguaje.Granizo
                        PELIGROLEYENDA = "XHL"
                    Case 5
                        PELIGROLEYENDA = My.Resources.Multilenguaje.Inundacion
                        PELIGROLEYENDA = "OO1"
                    Case 6
                        PELIGROLEYENDA = My.Resources.Multilenguaje.Huracan
                        PELIGROLEYENDA = "WW2"
                    Case Else
                        PELIGROLEYENDA = ""
                End Select
                sw.Write($"{PELIGROLEYENDA}_Gross,{PELIGROLEYENDA}_Net(Pre-CAT),{PELIGROLEYENDA}_GroundUp,{PELIGROLEYENDA}_Ceeded,")
            Next pel
            sw.WriteLine()

            ' Covers buildings 1..G_NUM_EDIFICIOS, matching the slots allocated under
            ' VersionJalnoZo; slot 0 is not written.
            For jLoc = 1 To G_NUM_EDIFICIOS
                Dim dato As String = String.Empty
                For pel = 1 To NumPelTotal
                    If Not Banpeligro(pel) Then Continue For
                    dato &= $"{TotalRetenida_peltodos(pel)(jLoc).PrimaInd.Total},{TotalRetenida_peltodos(pel)(jLoc).PrimaInd.Retenida},{TotalRetenida_peltodos(pel)(jLoc).PrimaInd.GroundUp},{TotalRetenida_peltodos(pel)(jLoc).PrimaInd.Cesion},"

                Next pel
                sw.WriteLine($"{G_CARTERA(jLoc).NumRegistro},{dato}")
            Next
            sw.Close()
        End If

        ' The results workbook is built from the aggregate Perdida(0), and any exception raised
        ' there comes back with its message.
        EscribeArchivoResultadosOpenXML(Archivo, Perdida(0))

    End Sub
    ''' <summary>
    ''' Writes one point feature per building of every policy, placed at the building's position,
    ''' carrying its policy and record numbers, insured and retained values, and the per-building
    ''' losses and premiums from G_PERDIDA. G_PERDIDA therefore has to be filled first, as
    ''' SumBinaries does. ShapefileDataWriter uses shpResults as the base name for its files.
    ''' </summary>
    Private Sub EscribeShpPorUbicacion()
        Dim shpPath As String = IO.Path.Combine(Program._analysis.ResultsPath, "shpResults")
        Dim shapeFileWriter As ShapefileDataWriter
        shapeFileWriter = New ShapefileDataWriter(shpPath)

        'Set RetHeader
        Dim retHeader As New DbaseFileHeader
        ' In these dBase fields, C is text and N is numeric with the given width and number of
        ' decimals. Every name stays within the 10-character dBase limit.
        retHeader.AddColumn("POLICY_NUM", "C"c, 254, 0)
        retHeader.AddColumn("RECORD_NUM", "N"c, 10, 0)
        retHeader.AddColumn("TIV", "N"c, 20, 2)
        retHeader.AddColumn("RETAINED", "N"c, 20, 2)

        retHeader.AddColumn("AAL_T", "N"c, 20, 2)
        retHeader.AddColumn("AAL_R", "N"c, 20, 2)
        retHeader.AddColumn("PMAX_T", "N"c, 20, 2)
        retHeader.AddColumn("PMAX_R", "N"c, 20, 2)
        ' The record count is G_CARTERA.Length - 1, which treats slot 0 of G_CARTERA as holding no
        ' building.
        retHeader.NumRecords = G_CARTERA.Length - 1
        shapeFileWriter.Header = retHeader

        'Write data
        Dim lstFeats2 As New List(Of IFeature)()
        Dim jLoc As Integer
        ' Walks buildings through the policy headers, with the same consecutive-run mapping that
        ' SumBinaries uses.
        For Pol = 1 To G_NUM_POLIZAS

            For Ed = 1 To G_CABEZA_POLIZA(Pol).NumEdificios
                jLoc = G_CABEZA_POLIZA(Pol).EdificioInicial + Ed - 1

                Dim aTable As New AttributesTable()
                aTable.Add("POLICY_NUM", G_CARTERA(jLoc).NumPoliza)
                aTable.Add("RECORD_NUM", G_CARTERA(jLoc).NumRegistro)
                aTable.Add("TIV", G_CARTERA(jLoc).Equivalente.Asegurable)
                aTable.Add("RETAINED", G_CARTERA(jLoc).Equivalente.IndemRet)
                ' The PMAX columns carry the loss maxima left by the last hazard SumBinaries
                ' processed. The AAL columns carry the premiums summed over all hazards.
                aTable.Add("PMAX_T", G_PERDIDA(jLoc).PerdidasInd.Total)
                aTable.Add("AAL_T", G_PERDIDA(jLoc).PrimaIndPeltodos.Total)
                aTable.Add("PMAX_R", G_PERDIDA(jLoc).PerdidasInd.Retenida)
                aTable.Add("AAL_R", G_PERDIDA(jLoc).PrimaIndPeltodos.Retenida)


                lstFeats2.Add(New Feature(New Point(G_CARTERA(jLoc).Posicion.X, G_CARTERA(jLoc).Posicion.Y), aTable))
            Next
        Next
        ' All features are written in a single call once the list is complete.
        shapeFileWriter.Write(lstFeats2)

    End Sub
    ''' <summary>
    ''' Splits scenarios 1..escFinal into consecutive blocks and returns them as (first, last)
    ''' pairs. NumGrupos must be at least 1: zero makes the floating division infinite, and CInt
    ''' then overflows. escFinal must also be at least 1, since zero scenarios leave an empty block
    ''' whose Max throws.
    ''' </summary>
    Public Function chunksEscenarios(ByVal escInicial As Integer, ByVal escFinal As Integer, ByVal NumGrupos As Integer) As List(Of Tuple(Of Integer, Integer))
        Dim cuartitoPuntoSeguro As Integer
        Dim NumGruposAjustado As Integer
        Dim kconta As Integer
        Dim escInicial_aux As Integer
        Dim escFinal_aux As Integer
        Dim groupStops As List(Of Integer())
        Dim vecGrupos As List(Of Integer)()
        Dim vecGruposCompletos As List(Of Integer)

        cuartitoPuntoSeguro = 10
        NumGruposAjustado = NumGrupos

        kconta = 0
        'Calculamos cuantos escenarios por hilo son aceptables
        While 10 = 10
            ' Halves the block count by integer division until each block gets at least 10
            ' scenarios or only one block remains. For escFinal 100 and NumGrupos 16, 100/16
            ' floors to 6, so the count drops to 8 blocks of 12.
            kconta = CInt(Math.Floor(escFinal / NumGruposAjustado))
            If kconta >= cuartitoPuntoSeguro Or NumGruposAjustado = 1 Then
                Exit While
            End If
            NumGruposAjustado \= 2
        End While
        'calculamos los chunks en donde hacemos cambio de hilos
        ReDim vecGrupos(NumGruposAjustado - 1)

        ' Blocks are laid end to end from scenario 1; with 12 per block, the eight blocks are
        ' 1–12, 13–24 and so on up to 85–96.
        escInicial_aux = 0
        escFinal_aux = 0
        For i = 0 To NumGruposAjustado - 1
            vecGrupos(i) = New List(Of Integer)
            escInicial_aux = escFinal_aux + 1
            escFinal_aux = escInicial_aux + kconta - 1
            For j = escInicial_aux To escFinal_aux
                vecGrupos(i).Add(j)
            Next
        Next
        ' Scenarios left over by the floor join the last block; in the same example, 97–100 are
        ' added to 85–96.
        If vecGrupos(vecGrupos.Count - 1).Max() < escFinal Then
            Dim ultimoValor As Integer
            ultimoValor = vecGrupos(vecGrupos.Count - 1).Max() + 1
            For k = ultimoValor To escFinal
                vecGrupos(vecGrupos.Count - 1).Add(k)
            Next
        End If
        ' Each pair holds the lowest and highest scenario of its block, in block order; the
        ' example ends with (85, 100).
        Return (From s In vecGrupos Select Tuple.Create(s.Min, s.Max)).ToList

    End Function
    Private Sub setPorcentaje(ByVal xNum As Byte)
    End Sub
    Private Sub LlenaBarraPorcAvanceTotal(NumPeligSel As Integer, NumPeligEval As Integer, nValor As Single, Kpel_PeligroActual As Integer)
    End Sub
    Public Function obtieneNumeroLabelProceTiempoRestante() As Long
        obtieneNumeroLabelProceTiempoRestante = 0
    End Function
    Public Function obtieneNumeroLabelProceTiempoTranscurrido() As Long
        obtieneNumeroLabelProceTiempoTranscurrido = 0
    End Function

End Module
