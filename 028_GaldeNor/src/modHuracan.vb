' Computes probable hurricane losses for a building by combining a wind component read from a
' regular grid with a storm-surge component taken from the nearest calculation point, one
' hurricane scenario at a time. IniciaHuracan must run first: it opens the binary hazard files (or
' a single scenario file when TipoCorrida is -1), reads the calculation-point coordinates and
' fills the scenario frequencies. PreparaEscHuracan then loads scenario Kesce's wind mean and
' deviation grids and its surge heights and variances into module fields. CalPerHuracan reads
' those fields for each building. CierraHuracan closes the readers and drops the arrays, so
' IniciaHuracan has to run again before further use.
Option Strict On
Option Explicit On

Imports GaldeNor.modTiposComunes
Imports GaldeNor.Funciones_Vulnerabilidad
Imports GaldeNor.modTopo
Imports Serilog

Module modHuracan

    '-------------------------------VARIABLES GLOBALES --------------------------------------------------

    Public Structure Peligro
        ''' <summary>
        ''' Hazard summary filled from a damage result. E and V are the expected loss and its
        ''' variance, SS is the square root of V and EXP is copied from the result's Exp. Every
        ''' no-hazard branch sets all values to zero with P0 = 1, while computed results set P0 = 0.
        ''' </summary>
        Dim E As Double
        Dim V As Double
        Dim SS As Double
        Dim EXP As Double
        Dim P0 As Double
        Dim P1 As Double
    End Structure


    Private M_kE_Viento As Integer
    Private M_Cabeza_E As Tipo_MALLA
    ''' <summary>
    ''' Wind grids for the current scenario, indexed (x node, y node) and filled by
    ''' PreparaEscHuracan; M_DesvV is always allocated with M_EV's dimensions.
    ''' </summary>
    Private M_EV(,) As Short
    Private M_DesvV(,) As Short
    Private Viento As Peligro
    Private M_kE_Marea As Integer

    Private M_NumPC As Integer 'Número de puntos de calculo
    Private M_NumEsc As Integer 'Numero de escenarios
    Private M_Frec() As Single
    ''' <summary>
    ''' Parallel arrays indexed by calculation point 0 to M_NumPC - 1: coordinates come from
    ''' IniciaHuracan, and surge maximum height and its variance come from PreparaEscHuracan for the
    ''' current scenario.
    ''' </summary>
    Private M_PCalculo() As Punto
    Private M_MaxH() As Single
    Private M_Var() As Single
    ''' <summary>
    ''' Cache of the last building position and its nearest calculation point. IniciaHuracan resets
    ''' X_ant and Y_ant to NaN, which equals nothing, so the first lookup always searches.
    ''' </summary>
    Private X_ant As Double
    Private Y_ant As Double
    Private R_ant As Double
    Private Kmin_ant As Integer
    Private Vulnera As ParamProb
    Private Marea As Peligro
    Private fsH As System.IO.FileStream
    Private brH As System.IO.BinaryReader
    Private fsM As System.IO.FileStream
    Private brM As System.IO.BinaryReader

    ''' <summary>
    ''' Map a scenario number to the byte offset of its block in ERNVED.CAF and ERNMEV.CAF, loaded
    ''' from the .idx text files.
    ''' </summary>
    Private idx_fsH As Dictionary(Of Integer, Long)
    Private idx_fsM As Dictionary(Of Integer, Long)

    Private fsScenario As System.IO.FileStream
    Private brScenario As System.IO.BinaryReader
    '-----------------------------------CalPerHuracan---------------------------------------------------
    Public Sub CalPerHuracan(Edificio As DATOS_EDIFICIO, Kesce As Integer, PR As DIST_RUBRO, ByRef perbruta As DIST_PERDIDA, TipoPoliza As Short)
        'Calcula la Perdida Probable por Huracán

        Dim Prima As Single 'Tasa de la prima
        Dim Q As Short
        Dim i, j, K As Integer
        Dim Tmax As Single
        Dim J1, j2 As Short
        Dim R_Cr As Double
        Dim PRV As DIST_RUBRO
        Dim PM As DIST_RUBRO
        Dim perViento As DIST_PERDIDA
        Dim perMarea As DIST_PERDIDA


        ' Five slots are allocated but only rubros 1 to 4 are used, and each is reset before the
        ' damage routines run.
        ReDim PRV.rubro(4)
        ReDim PM.rubro(4)

        For Q = 1 To 4
            PRV.rubro(Q).Initialize()
            PM.rubro(Q).Initialize()
        Next Q


        Prima = 0.05
        ' Storm surge is skipped for sites above 15 m or with PrimeraLineaMar = 2. PM is then
        ' never passed to DañoInundacion and keeps the values set by Initialize.
        If (Edificio.Posicion.Z > 15 Or Edificio.PrimeraLineaMar = 2) Then
            'Si la Cota de desplante es mayor que 15 msnm la marea por huracán es cero                       
            Marea.E = 0
            Marea.V = 0
            Marea.SS = 0
            Marea.EXP = 0
            Marea.P0 = 1
            Marea.P1 = 0
        Else
            'Buscar el punto de calculo mas cercano
            If (Edificio.Posicion.X = X_ant And Edificio.Posicion.Y = Y_ant) Then
                'Verificar si mi edificio es el mismo costado con el que le llama el programa
                R_Cr = R_ant
                K = Kmin_ant
            Else
                ' Linear scan for the nearest calculation point by Euclidean distance. The huge
                ' start value makes the first point win at once, and ties keep the earlier index.
                R_Cr = 1.0E+20
                For i = 0 To M_NumPC - 1
                    Dim Rr = Math.Sqrt((Edificio.Posicion.X - M_PCalculo(i).X) ^ 2 + (Edificio.Posicion.Y - M_PCalculo(i).Y) ^ 2)
                    If (Rr < R_Cr) Then
                        R_Cr = Rr
                        K = i 'Punto de calculo mas cercano con valores de marea diferentes de cero 
                    End If
                Next
                X_ant = Edificio.Posicion.X
                Y_ant = Edificio.Posicion.Y
                R_ant = R_Cr
                Kmin_ant = K
            End If
            ' Surge applies only when the building lies within 0.1 coordinate units of a
            ' calculation point and that point's maximum height exceeds 0.01; Or evaluates both
            ' sides, so M_MaxH(K) is always read.
            If R_Cr >= 0.1 Or M_MaxH(K) <= 0.01 Then
                'No interpola por Marea
                Marea.E = 0
                Marea.V = 0
                Marea.SS = 0
                Marea.EXP = 0
                Marea.P0 = 1
                Marea.P1 = 0
            Else
                ' The height's standard deviation is the square root of the stored variance. PM
                ' goes into DañoInundacion here, and its per-rubro values are merged with wind
                ' below.
                Dim SS As Double = Math.Sqrt(M_Var(K))
                DañoInundacion(Edificio, Prima, M_MaxH(K), SS, PM, perMarea, TipoPoliza, False, False)
                Marea.E = perMarea.EP
                Marea.V = perMarea.Var
                Marea.SS = Math.Sqrt(Marea.V)
                Marea.EXP = perMarea.Exp
                Marea.P0 = 0
                Marea.P1 = 0
            End If
        End If
        '--------------------------- Viento --------------------------------------
        Dim e, desvv As Single
        ' Wind is ignored outside the grid's bounding box and for UsoInmueble 26 or 34.
        If (Edificio.Posicion.X < M_Cabeza_E.Cabeza.Xlo) Or (Edificio.Posicion.X > M_Cabeza_E.Cabeza.Xhi) Or (Edificio.Posicion.Y < M_Cabeza_E.Cabeza.Ylo) Or (Edificio.Posicion.Y > M_Cabeza_E.Cabeza.Yhi) Or Edificio.UsoInmueble = 26 Or Edificio.UsoInmueble = 34 Then
            'Está fuera del rectangulo de datos
            Viento.E = 0
            Viento.V = 0
            Viento.SS = 0
            Viento.EXP = 0
            Viento.P0 = 1
            Viento.P1 = 0

        Else
            ' Cell index from the grid origin and node spacing, truncated by Int; e.g. Xlo = 0, Dx
            ' = 0.5, X = 1.3 gives 2.6 and J1 = 2. Because Dx divides by Nx - 1, X = Xhi maps to
            ' the last node, Nx - 1.
            J1 = CShort(Int((Edificio.Posicion.X - M_Cabeza_E.Cabeza.Xlo) / M_Cabeza_E.Dx))
            j2 = CShort(Int((Edificio.Posicion.Y - M_Cabeza_E.Cabeza.Ylo) / M_Cabeza_E.Dy))
            e = M_EV(J1, j2)
            ' A zero or negative grid value means no wind hazard at that node.
            If (e <= 0 Or Edificio.UsoInmueble = 26) Then
                Viento.E = 0
                Viento.V = 0
                Viento.SS = 0
                Viento.EXP = 0
                Viento.P0 = 1
                Viento.P1 = 0
            Else 'Está dentro del rectangulo de datos
                ' A missing deviation becomes 1% of the mean and a large one is capped at three
                ' times the mean; e.g. e = 200 with desvv = 0 gives 2, and with desvv = 900 gives
                ' 600.
                desvv = M_DesvV(J1, j2)
                If (desvv <= 0) Then desvv = e / 100 'Para que tenga una desviación chica
                If desvv / e > 3 Then desvv = 3 * e 'para que no se tenga desviaciones extremas
                ' Mean and deviation both scale by FE / 10, so FE = 10 leaves the grid value
                ' unchanged.
                e = e * Edificio.Posicion.FE / 10
                desvv = desvv * Edificio.Posicion.FE / 10
                'factor por rugosidad y altura 
                Dim fav As Single = FactorRugosidadAltura(Edificio)
                e *= fav
                desvv *= fav
                ' Height factor falls from 1 at Z = 0 toward 0.8 for high Z; at Z = 600 it is 0.8
                ' + 0.2·e^-1, about 0.874.
                Dim FrAltura As Single = CSng(0.8 + 0.2 * Math.Exp(-(Edificio.Posicion.Z / 600) ^ 2))
                e *= FrAltura
                desvv *= FrAltura

                ' PRV goes into DañoViento here and is merged per rubro with PM below, while
                ' perViento supplies the wind summary.
                DañoViento(Edificio, Prima, e, desvv, PRV, perViento, TipoPoliza)

                Viento.E = perViento.EP
                Viento.V = perViento.Var
                Viento.SS = Math.Sqrt(Viento.V)
                Viento.EXP = perViento.Exp
                Viento.P0 = 0
                Viento.P1 = 0
            End If
        End If

        Dim pml1 As Double 'valor maximo asegurable
        Dim pml2 As Double


        Dim s, r, z As Double
        s = 0
        r = 0
        z = 0

        ' For each rubro, wind and surge losses are first capped at the insurable share pml1
        ' (Asegurable times the rubro weight), then merged according to the rubro.
        For Q = 1 To 4
            Select Case Q
                Case 1 'Inmueble
                    pml1 = Edificio.Equivalente.Asegurable * Edificio.PesoInm

                Case 2 'Contenido
                    pml1 = Edificio.Equivalente.Asegurable * Edificio.PesoCont

                Case 3 'Consecuenciales
                    pml1 = Edificio.Equivalente.Asegurable * Edificio.PesoConsec

                Case 4 'Convenio
                    pml1 = Edificio.Equivalente.Asegurable * Edificio.PesoConvenio
            End Select

            'verificar en Inmueble si el zonceraje no es mayor que el PML1
            If PM.rubro(Q).EP > pml1 Then
                PM.rubro(Q).EP = pml1
            End If
            If PRV.rubro(Q).EP > pml1 Then
                PRV.rubro(Q).EP = pml1
            End If

            Select Case Q
                Case 2
                    If PM.rubro(Q).EP > 0 Then
                        Dim num_pis_dan As Integer
                        'Verificar si es en Nivel ?
                        If Edificio.Piso = 0 Then
                            ' Wind contents loss is scaled by num_pis_dan / NoPisos before adding
                            ' surge loss. With Piso = 0, NoPisos = 5 and EP/Exp = 0.3, Int(1.5) =
                            ' 1, so num_pis_dan = 5 - 2 = 3 and 3/5 of the wind loss is added.
                            ' Otherwise, with EP below Exp, Int gives 0, num_pis_dan is 0 and only
                            ' surge loss remains.
                            num_pis_dan = CInt(Edificio.NoPisos - (Int(Edificio.NoPisos * PM.rubro(Q).EP / PM.rubro(Q).Exp) + 1))
                        Else
                            num_pis_dan = CInt((1 - (Int(PM.rubro(Q).EP / PM.rubro(Q).Exp) + 1)))
                        End If
                        'la perdida esperada del contenido sera
                        PR.rubro(Q).EP = num_pis_dan * PRV.rubro(Q).EP / Edificio.NoPisos + PM.rubro(Q).EP
                        ' Standard deviations are added rather than variances, treating wind and
                        ' surge as fully correlated; e.g. variances 4 and 9 give (2 + 3)^2 = 25.
                        ' Exposure takes the larger of the two.
                        PR.rubro(Q).Var = (Math.Sqrt(PM.rubro(Q).Var) + Math.Sqrt(PRV.rubro(Q).Var)) ^ 2
                        If PM.rubro(Q).Exp > PRV.rubro(Q).Exp Then
                            PR.rubro(Q).Exp = PM.rubro(Q).Exp
                        Else
                            PR.rubro(Q).Exp = PRV.rubro(Q).Exp
                        End If
                    Else
                        PR.rubro(Q).EP = PRV.rubro(Q).EP
                        PR.rubro(Q).Var = PRV.rubro(Q).Var
                        PR.rubro(Q).Exp = PRV.rubro(Q).Exp
                    End If

                Case 4
                    'Para Bienes con Convenio de Admisión Marina, se quiere la perdida de marina 
                    'más los daños de viento si no se excedió el Deducible de Marina
                    If (PRV.rubro(Q).EP > PM.rubro(Q).EP) Then
                        PR.rubro(Q).EP = PRV.rubro(Q).EP 'o bien el dañode Viento
                        PR.rubro(Q).Var = PRV.rubro(Q).Var
                        PR.rubro(Q).Exp = PRV.rubro(Q).Exp
                    Else
                        PR.rubro(Q).EP = PM.rubro(Q).EP
                        PR.rubro(Q).Var = PM.rubro(Q).Var
                        PR.rubro(Q).Exp = PM.rubro(Q).Exp
                    End If
                Case Else
                    ' Inmueble and Consecuenciales add both expected losses and combine variances
                    ' the same way as contents.
                    PR.rubro(Q).EP = PM.rubro(Q).EP + PRV.rubro(Q).EP
                    PR.rubro(Q).Var = (Math.Sqrt(PM.rubro(Q).Var) + Math.Sqrt(PRV.rubro(Q).Var)) ^ 2
                    If PM.rubro(Q).Exp > PRV.rubro(Q).Exp Then
                        PR.rubro(Q).Exp = PM.rubro(Q).Exp
                    Else
                        PR.rubro(Q).Exp = PRV.rubro(Q).Exp
                    End If

            End Select

            'Verificar si la perdida esperada es mayor que el PML1
            If (PR.rubro(Q).EP < 0) Then
                PR.rubro(Q).EP = 0
            End If
            If (PR.rubro(Q).EP > pml1) Then
                PR.rubro(Q).EP = pml1
            End If
            If (PR.rubro(Q).EP = 0) And (PR.rubro(Q).Exp = 0) Then
                PR.rubro(Q).Llena(0, 0, 0, 0, 1, 0)
            ElseIf (PR.rubro(Q).EP = 0) And (PR.rubro(Q).Exp > 0) Then
                PR.rubro(Q).Llena(0, 0, 0, PR.rubro(Q).Exp, 1, 0)
            Else
                ' Llena's arguments follow the Peligro order: expected loss, variance, its square
                ' root, exposure, P0, P1.
                PR.rubro(Q).Llena(PR.rubro(Q).EP, PR.rubro(Q).Var, Math.Sqrt(PR.rubro(Q).Var), PR.rubro(Q).Exp, 0, 0)
            End If

            ' Totals across rubros add expected losses, standard deviations and exposures, so the
            ' total variance r^2 again assumes full correlation; e.g. deviations 3 and 4 give r =
            ' 7 and variance 49.
            s += PR.rubro(Q).EP
            r += System.Math.Sqrt(PR.rubro(Q).Var)
            z += PR.rubro(Q).Exp
        Next Q

        perbruta.Llena(s, r ^ 2, r, z, 0, 0)

    End Sub

    '------------------------------------ IniciaHuracan ----------------------------------------
    Public Sub IniciaHuracan(ByRef Escenarios As RES_PEL, TipoCorrida As Integer)
        'Prepara la información de huracanes
        idx_fsH = New Dictionary(Of Integer, Long)
        ' Offsets are rebuilt on every start. Each .idx line is "scenario,offset", and a repeated
        ' scenario number makes Dictionary.Add throw.
        idx_fsM = New Dictionary(Of Integer, Long)
        ' NaN never compares equal, so the first CalPerHuracan after a start always searches for
        ' the nearest point.
        X_ant = Double.NaN
        Y_ant = Double.NaN

        Dim k, Nesc As Integer

        If TipoCorrida = 0 Then
            'ERNVED.CAF
            For Each line In IO.File.ReadLines(IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "fsH.idx"))
                Dim tmp() As String = line.Split(","c)
                idx_fsH.Add(Convert.ToInt32(tmp(0)), Convert.ToInt64(tmp(1)))
            Next

            'ERNMEV.CAF
            For Each line In IO.File.ReadLines(IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "fsM.idx"))
                Dim tmp() As String = line.Split(","c)
                idx_fsM.Add(Convert.ToInt32(tmp(0)), Convert.ToInt64(tmp(1)))
            Next


            Dim archivoENRVED As String = System.IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "ERNVED.CAF")
            fsH = New System.IO.FileStream(archivoENRVED, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
            brH = New System.IO.BinaryReader(fsH)
            ' ERNVED.CAF starts with a scenario count; Nesc is later replaced by the fixed 157
            ' used to assign frequencies.
            Nesc = brH.ReadInt32()

            Dim archivoENRMEV As String = System.IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "ERNMEV.CAF")
            fsM = New System.IO.FileStream(archivoENRMEV, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
            brM = New System.IO.BinaryReader(fsM)
            ' ERNMEV.CAF header: scenario count, point count, then X and Y as Single for each
            ' point. That is 8 + 8·M_NumPC bytes, the base for the offsets computed in
            ' PreparaEscHuracan.
            M_NumEsc = brM.ReadInt32()
            Escenarios.NESC = M_NumEsc
            M_NumPC = brM.ReadInt32()
            ReDim Preserve M_MaxH(0 To M_NumPC - 1)
            ReDim Preserve M_Var(0 To M_NumPC - 1)
            ReDim Preserve M_PCalculo(0 To M_NumPC - 1)

            For k = 0 To (M_NumPC - 1)
                M_PCalculo(k).X = brM.ReadSingle()
                M_PCalculo(k).Y = brM.ReadSingle()
            Next k

            'Se les asigna frecuencia para poder utilizar las mismas rutinas de calculo de perdida esperada que se usan para sismo en terremoto
            Nesc = 157
            ' Frec is 1-based: scenarios 1 to 157 get one frequency and scenarios 158 to M_NumEsc
            ' get another. If M_NumEsc is 157 or less, the second loop does not run.
            For k = 0 To Nesc - 1
                Escenarios.Frec(k + 1) = 0.006802721088435374 'Se tiene que ver la frecuencia unitaria
            Next k

            For k = Nesc To M_NumEsc - 1
                Escenarios.Frec(k + 1) = 0.017241379310344827
            Next k

        ElseIf TipoCorrida = -1 Then

            ' With TipoCorrida = -1, a single file named by the analysis holds the header, the
            ' surge blocks and the wind grids, and each scenario is weighted 1.
            Dim archivoScenario As String = Program._analysis.Scenario
            fsScenario = New System.IO.FileStream(Program._analysis.Scenario, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
            brScenario = New System.IO.BinaryReader(fsScenario)

            Nesc = brScenario.ReadInt32()
            Escenarios.NESC = Nesc
            M_NumEsc = Nesc


            ' Same header layout as ERNMEV.CAF, so the layout offsets in PreparaEscHuracan apply
            ' to this file too.
            M_NumPC = brScenario.ReadInt32()
            ReDim M_MaxH(0 To M_NumPC - 1)
            ReDim M_Var(0 To M_NumPC - 1)
            ReDim M_PCalculo(0 To M_NumPC - 1)
            For k = 0 To (M_NumPC - 1)
                M_PCalculo(k).X = brScenario.ReadSingle()
                M_PCalculo(k).Y = brScenario.ReadSingle()
            Next

            For k = 0 To M_NumEsc - 1
                Escenarios.Frec(k + 1) = 1
            Next
        Else
            'Aquí se prepara para leer archivos simplificados para acumulación
        End If
    End Sub

    ''' <summary>
    ''' Each reader is closed before its stream, and only when it exists, so this works for either
    ''' run type. Arrays and offset maps are dropped, so IniciaHuracan must run before the next
    ''' PreparaEscHuracan.
    ''' </summary>
    Public Sub CierraHuracan()
        'Cerramos archivos de huracán
        If (Not (brH Is Nothing)) Then
            brH.Close()
            fsH.Close()
        End If

        M_EV = Nothing
        M_DesvV = Nothing

        If (Not (brM Is Nothing)) Then
            brM.Close()
            fsM.Close()
        End If

        If (Not (brScenario Is Nothing)) Then
            brScenario.Close()
            fsScenario.Close()
        End If

        M_PCalculo = Nothing
        M_MaxH = Nothing
        M_Var = Nothing

        idx_fsH = Nothing
        idx_fsM = Nothing
    End Sub

    ''' <summary>
    ''' Must follow IniciaHuracan with the same TipoCorrida, since it reads through the readers and
    ''' arrays set up there; other TipoCorrida values load nothing.
    ''' </summary>
    Public Sub PreparaEscHuracan(Kesce As Short, TipoCorrida As Int32)

        'Prepara el escenario Kesce
        Dim ca As Head_Surfer
        Dim byt0, bytM, byt0Var As Integer
        Dim kp As Integer
        Dim I As Integer
        Dim j As Integer

        'Leer Archivo ERNVED.CAF
        If (TipoCorrida = 0) Then


            ' Jumps to the scenario's wind block; a scenario absent from fsH.idx throws
            ' KeyNotFoundException.
            fsH.Position = idx_fsH(Kesce)


            ' Grid header: four ID bytes, Nx and Ny as Int16, then six Doubles for the x, y and z
            ' ranges, 56 bytes in all.
            Dim id1 As Byte = brH.ReadByte()
            Dim id2 As Byte = brH.ReadByte()
            Dim id3 As Byte = brH.ReadByte()
            Dim id4 As Byte = brH.ReadByte()
            Dim nx As Short = brH.ReadInt16()
            Dim ny As Short = brH.ReadInt16()
            Dim xlo As Double = brH.ReadDouble()
            Dim xhi As Double = brH.ReadDouble()
            Dim ylo As Double = brH.ReadDouble()
            Dim yhi As Double = brH.ReadDouble()
            Dim zlo As Double = brH.ReadDouble()
            Dim zhi As Double = brH.ReadDouble()

            With M_Cabeza_E.Cabeza
                .ID1 = id1
                .ID2 = id2
                .ID3 = id3
                .ID4 = id4
                .Nx = nx
                .Ny = ny
                .Xhi = xhi
                .Xlo = xlo
                .Yhi = yhi
                .Ylo = ylo
                .Zhi = zhi
                .Zlo = zlo
            End With

            ' Spacing between nodes, so Nx nodes span Xlo to Xhi; e.g. Xlo = 0, Xhi = 10, Nx = 21
            ' gives Dx = 0.5.
            M_Cabeza_E.Dx = (M_Cabeza_E.Cabeza.Xhi - M_Cabeza_E.Cabeza.Xlo) / (M_Cabeza_E.Cabeza.Nx - 1)
            M_Cabeza_E.Dy = (M_Cabeza_E.Cabeza.Yhi - M_Cabeza_E.Cabeza.Ylo) / (M_Cabeza_E.Cabeza.Ny - 1)
            M_Cabeza_E.Archivo = ""

            'Leer Malla EV 
            Dim dimsEv() As Integer

            dimsEv = {M_Cabeza_E.Cabeza.Nx, M_Cabeza_E.Cabeza.Ny}
            M_EV = CType(Array.CreateInstance(Type.GetType("System.Int16"), dimsEv), Short(,))

            ' Values are stored row by row, with y outer and x inner, and kept as M_EV(x, y).
            For kp = 0 To M_Cabeza_E.Cabeza.Ny - 1
                For I = 0 To M_Cabeza_E.Cabeza.Nx - 1
                    M_EV(I, kp) = brH.ReadInt16()
                Next I
            Next kp

            'Leer Malla DV 
            With ca
                ' The deviation grid's header is read into ca only to move past it. The grid is
                ' allocated with the wind grid's Nx and Ny, so both grids must match in the file.
                .ID1 = brH.ReadByte()
                .ID2 = brH.ReadByte()
                .ID3 = brH.ReadByte()
                .ID4 = brH.ReadByte()
                .Nx = brH.ReadInt16()
                .Ny = brH.ReadInt16()
                .Xlo = brH.ReadDouble()
                .Xhi = brH.ReadDouble()
                .Ylo = brH.ReadDouble()
                .Yhi = brH.ReadDouble()
                .Zlo = brH.ReadDouble()
                .Zhi = brH.ReadDouble()
            End With

            dimsEv = {M_Cabeza_E.Cabeza.Nx, M_Cabeza_E.Cabeza.Ny}
            M_DesvV = CType(Array.CreateInstance(Type.GetType("System.Int16"), dimsEv), Short(,))

            For kp = 0 To M_Cabeza_E.Cabeza.Ny - 1
                For I = 0 To M_Cabeza_E.Cabeza.Nx - 1
                    M_DesvV(I, kp) = brH.ReadInt16()
                Next I
            Next kp


            'Leer Archivo  ERNMEV
            byt0 = 8 + 8 * M_NumPC + (Kesce - 1) * 4 * M_NumPC + 1
            ' Layout offset of scenario Kesce's height block: the header, then one 4·M_NumPC block
            ' per scenario, counted from byte 1. With M_NumPC = 100 and Kesce = 3 this is 8 + 800
            ' + 800 + 1 = 1609, position 1608. Reading actually starts at the indexed offset set
            ' next.
            fsM.Position = byt0 - 1
            fsM.Position = idx_fsM(Kesce)

            'Se obtiene el Archivo de las Alturas Maximas
            For j = 0 To M_NumPC - 1
                M_MaxH(j) = brM.ReadSingle()
            Next

            'Se obtiene el Archivo de las Varianzas de las Alturas Maximas 
            byt0Var = 8 + 8 * M_NumPC + M_NumEsc * 4 * M_NumPC + (Kesce - 1) * 4 * M_NumPC + 1
            ' Variances follow all M_NumEsc height blocks and are located by layout, not by the
            ' index. With M_NumPC = 100, M_NumEsc = 10 and Kesce = 3 this is 8 + 800 + 4000 + 800
            ' + 1 = 5609, position 5608.
            fsM.Position = byt0Var - 1

            For j = 0 To M_NumPC - 1
                M_Var(j) = brM.ReadSingle()
            Next

        ElseIf TipoCorrida = -1 Then

            ' Same layout arithmetic as for ERNMEV.CAF, applied to the scenario file.
            byt0 = 8 + 8 * M_NumPC + (Kesce - 1) * 4 * M_NumPC + 1
            fsScenario.Position = byt0 - 1

            'Se obtiene el Archivo de las Alturas Maximas
            For j = 0 To M_NumPC - 1
                M_MaxH(j) = brScenario.ReadSingle()
            Next

            'Se obtiene el Archivo de las Varianzas de las Alturas Maximas 
            byt0Var = 8 + 8 * M_NumPC + M_NumEsc * 4 * M_NumPC + (Kesce - 1) * 4 * M_NumPC + 1
            fsScenario.Position = byt0Var - 1

            For j = 0 To M_NumPC - 1
                M_Var(j) = brScenario.ReadSingle()
            Next


            ' 8 + 8*M_NumPC + 8*M_NumEsc*M_NumPC lands just after all height blocks and all variance
            ' blocks, following the layout above.
            byt0 = 8 + 8 * M_NumPC + 8 * M_NumEsc * M_NumPC + 1
            fsScenario.Position = byt0 - 1


            'Leer Malla EV 
            With M_Cabeza_E.Cabeza
                .ID1 = brScenario.ReadByte()
                .ID2 = brScenario.ReadByte()
                .ID3 = brScenario.ReadByte()
                .ID4 = brScenario.ReadByte()
                .Nx = brScenario.ReadInt16()
                .Ny = brScenario.ReadInt16()
                .Xlo = brScenario.ReadDouble()
                .Xhi = brScenario.ReadDouble()
                .Ylo = brScenario.ReadDouble()
                .Yhi = brScenario.ReadDouble()
                .Zlo = brScenario.ReadDouble()
                .Zhi = brScenario.ReadDouble()
            End With

            M_Cabeza_E.Dx = (M_Cabeza_E.Cabeza.Xhi - M_Cabeza_E.Cabeza.Xlo) / (M_Cabeza_E.Cabeza.Nx - 1)
            M_Cabeza_E.Dy = (M_Cabeza_E.Cabeza.Yhi - M_Cabeza_E.Cabeza.Ylo) / (M_Cabeza_E.Cabeza.Ny - 1)
            M_Cabeza_E.Archivo = ""

            ReDim M_EV(0 To M_Cabeza_E.Cabeza.Nx - 1, 0 To M_Cabeza_E.Cabeza.Ny - 1)
            ' Position right after the 56-byte header, where the Nx·Ny Int16 values start.
            fsScenario.Position = byt0 + 56 - 1 'se incluye la cabeza

            For kp = 0 To M_Cabeza_E.Cabeza.Ny - 1
                For I = 0 To M_Cabeza_E.Cabeza.Nx - 1
                    M_EV(I, kp) = brScenario.ReadInt16()
                Next
            Next

            ' Skips the header and the wind grid's 2 bytes per value to reach the deviation grid.
            ' CInt makes the product an Integer rather than a Short; e.g. Nx = 200, Ny = 150 gives
            ' 60000 bytes, beyond Short's range.
            byt0 = byt0 + 56 + CInt(M_Cabeza_E.Cabeza.Nx) * M_Cabeza_E.Cabeza.Ny * 2
            fsScenario.Position = byt0 - 1

            With ca
                .ID1 = brScenario.ReadByte()
                .ID2 = brScenario.ReadByte()
                .ID3 = brScenario.ReadByte()
                .ID4 = brScenario.ReadByte()
                .Nx = brScenario.ReadInt16()
                .Ny = brScenario.ReadInt16()
                .Xlo = brScenario.ReadDouble()
                .Xhi = brScenario.ReadDouble()
                .Ylo = brScenario.ReadDouble()
                .Yhi = brScenario.ReadDouble()
                .Zlo = brScenario.ReadDouble()
                .Zhi = brScenario.ReadDouble()
            End With

            ' The deviation grid reuses the wind grid's dimensions, and ca only consumes its
            ' header.
            ReDim M_DesvV(0 To M_Cabeza_E.Cabeza.Nx - 1, 0 To M_Cabeza_E.Cabeza.Ny - 1)

            For kp = 0 To M_Cabeza_E.Cabeza.Ny - 1
                For I = 0 To M_Cabeza_E.Cabeza.Nx - 1
                    M_DesvV(I, kp) = brScenario.ReadInt16()
                Next
            Next

        Else
            'Aquí falta definir si se lee algún archivo para estimar si existe punto de calculo para acumulación
        End If
    End Sub

End Module
