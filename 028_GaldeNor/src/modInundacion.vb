' Computes a building's flood loss for each scenario from gridded water depths. iniciaInundacion
' must run first: it loads the fixed soil-use and runoff grids, opens the scenario sources and
' fills the scenario frequencies. The sources are either one sequential scenario file or seven
' binary grid files located through text offset indexes. For each scenario, PreparaEscInundacion
' loads that scenario's depth grids into module fields. CalPerInundacion then reads the cell under
' a building, adjusts depths from the general grid through a curve-number runoff step that uses
' UsoSuelo, and hands the depth to DañoInundacion. CierraInundacion closes the streams and
' releases the grids and indexes.
Imports System.IO

Module modInundacion

    Private M_kE As Integer, M_kE_NOH As Integer
    Private M_kE_SAB As Integer, M_kE_LAJ As Integer, M_kE_CAT As Integer
    '
    Private M_NArch As Integer, M_EscuArch As Integer
    '
    Private M_Cabeza_E As modTopo.Tipo_MALLA, M_Cabeza_E_SAB As modTopo.Tipo_MALLA, M_Cabeza_E_LAJ As modTopo.Tipo_MALLA, M_Cabeza_E_CAT As modTopo.Tipo_MALLA
    ''' <summary>
    ''' Headers for the soil-use grid (M_N) and the runoff grid (M_Escu), filled once by
    ''' iniciaInundacion; CalPerInundacion uses them to locate a building in each of the two grids
    ''' separately.
    ''' </summary>
    Private M_CabezaN As modTopo.Tipo_MALLA, M_CabezaEscu As modTopo.Tipo_MALLA
    ''' <summary>
    ''' Depth grid for the general area, stored as Int16 in thousandths of a metre (CalPerInundacion
    ''' divides by 1000), indexed (X column, Y row) and rebuilt on every PreparaEscInundacion call.
    ''' </summary>
    Private M_EV As Short(,)
    ''' <summary>
    ''' Hotspot depth grids are Single and are used as read, without the /1000 scaling or runoff
    ''' step applied to M_EV; each pairs with the M_Cabeza_E_* header of the same suffix.
    ''' </summary>
    Private M_EV_SAB As Single(,)
    Private M_EV_LAJ As Single(,)
    Private M_EV_CAT As Single(,)
    Private M_DesvV As Short(,)
    ''' <summary>
    ''' Soil-use code per cell, passed to UsoSuelo as its first argument.
    ''' </summary>
    Private M_N As Short(,)
    ''' <summary>
    ''' Runoff class per cell, passed to UsoSuelo as its second argument; only values 1 to 4 have
    ''' table entries there.
    ''' </summary>
    Private M_Escu As Short(,)
    'Esc:
    Private NumEsc As Integer, NumEsc_NOH As Integer
    Private NumEscTot As Integer
    '
    Private SigmaHPrecip As Single

    '
    Private M_kE_HUA As Integer
    ''' <summary>
    ''' Header and Single depth grid read from fs8, handled like the other hotspot grids and tested
    ''' fourth in CalPerInundacion.
    ''' </summary>
    Private M_Cabeza_E_HUA As modTopo.Tipo_MALLA
    Private M_EV_HUA As Single(,)

    ''' <summary>
    ''' Header and Single depth grid read from fs9, tested last among the hotspot grids in
    ''' CalPerInundacion.
    ''' </summary>
    Private M_kE_CAD As Integer
    Private M_Cabeza_E_CAD As modTopo.Tipo_MALLA
    Private M_EV_CAD As Single(,)
    '
    '
    ' NUEVO 16/07/2015: Indice cuando la lámina viene en shapes y se maneja toda en un solo archivo
    Dim fs3 As FileStream
    ''' <summary>
    ''' Each stream pair stays open from iniciaInundacion until CierraInundacion so that
    ''' PreparaEscInundacion can seek to any scenario's grid: pairs 3 and 4 hold the general grid,
    ''' and 5 to 9 hold the five hotspot grids.
    ''' </summary>
    Dim br3 As BinaryReader

    Dim fs4 As FileStream
    Dim br4 As BinaryReader

    Dim fs5 As FileStream
    Dim br5 As BinaryReader

    Dim fs6 As FileStream
    Dim br6 As BinaryReader

    Dim fs7 As FileStream
    Dim br7 As BinaryReader

    Dim fs8 As FileStream
    Dim br8 As BinaryReader

    Dim fs9 As FileStream
    Dim br9 As BinaryReader

    ''' <summary>
    ''' Sequential scenario source used when TipoCorrida is -1; grids are read back to back with no
    ''' index, so scenarios must be prepared in file order.
    ''' </summary>
    Dim fsScenario As FileStream
    Dim brScenario As BinaryReader

    ''' <summary>
    ''' Maps scenario number to the absolute byte offset of that scenario's grid header in the
    ''' matching fsN stream, loaded from the fsN.idx text files.
    ''' </summary>
    Private idx_fs3 As Dictionary(Of Integer, Long)
    Private idx_fs4 As Dictionary(Of Integer, Long)
    Private idx_fs5 As Dictionary(Of Integer, Long)
    Private idx_fs6 As Dictionary(Of Integer, Long)
    Private idx_fs7 As Dictionary(Of Integer, Long)
    Private idx_fs8 As Dictionary(Of Integer, Long)
    Private idx_fs9 As Dictionary(Of Integer, Long)

    ''' <summary>
    ''' Sets perbruta for one building in the scenario last loaded by PreparaEscInundacion. The
    ''' building's X and Y are tested against the hotspot grid bounds in a fixed order and then
    ''' against the general grid; the first grid that contains the point supplies the depth, so that
    ''' order settles overlaps. Only depths from the general grid go through the runoff and
    ''' shoreline adjustments. A building outside every grid, with FE 12, or with a final depth
    ''' under 0.01 gets a zero loss; any other building goes to DañoInundacion with a 0.05 threshold
    ''' and the module's SigmaHPrecip.
    ''' </summary>
    Public Sub CalPerInundacion(ByVal Edificio As modTiposComunes.DATOS_EDIFICIO,
                                   ByVal Kesce As Integer,
                                   ByVal perdrubro As modTiposComunes.DIST_RUBRO,
                                   ByRef perbruta As modTiposComunes.DIST_PERDIDA,
                                   ByVal TipoPoliza As Short)

        Dim dn As Single
        Dim Yi As Short, Xi As Short, tyi As Short, txi As Short
        'Variables nuevas:
        Dim Ci As Single
        Dim EstaEnFronteraFE0, esCY As Boolean
        Dim CN As Short
        Dim Nsuelo As Short, Escusuelo As Short
        Dim Qe As Single
        ' dn starts at zero as a Visual Basic local, so a building outside all grids reaches the
        ' final check with no depth.
        EstaEnFronteraFE0 = False
        '
        If (Edificio.Posicion.X >= M_Cabeza_E_CAT.Cabeza.Xlo) And (Edificio.Posicion.X <= M_Cabeza_E_CAT.Cabeza.Xhi) And
            (Edificio.Posicion.Y >= M_Cabeza_E_CAT.Cabeza.Ylo) And (Edificio.Posicion.Y <= M_Cabeza_E_CAT.Cabeza.Yhi) Then
            '
            tyi = Int((Edificio.Posicion.X - M_Cabeza_E_CAT.Cabeza.Xlo) / M_Cabeza_E_CAT.Dx)
            ' The cell index is the integer part of the offset divided by the cell size; for
            ' example, Xlo 0, Dx 10 and X 37 give 3.7, which becomes 3. The clamps keep X = Xhi
            ' and any rounding inside 0..Nx-1 and 0..Ny-1. The first index comes from X and the
            ' second from Y, matching how the grids are filled.
            If tyi < 0 Then tyi = 0
            If tyi > M_Cabeza_E_CAT.Cabeza.Nx - 1 Then tyi = M_Cabeza_E_CAT.Cabeza.Nx - 1
            txi = Int((Edificio.Posicion.Y - M_Cabeza_E_CAT.Cabeza.Ylo) / M_Cabeza_E_CAT.Dy)
            If txi < 0 Then txi = 0
            If txi > M_Cabeza_E_CAT.Cabeza.Ny - 1 Then txi = M_Cabeza_E_CAT.Cabeza.Ny - 1
            ' Hotspot values are taken directly as metres; esCY marks the depth as coming from a
            ' hotspot grid when it is passed to DañoInundacion.
            dn = M_EV_CAT(tyi, txi)
            esCY = True
            ' Depths under 0.01 are treated as dry here and again after the branches.
            If dn < 0.01 Then dn = 0
        ElseIf (Edificio.Posicion.X >= M_Cabeza_E_SAB.Cabeza.Xlo) And (Edificio.Posicion.X <= M_Cabeza_E_SAB.Cabeza.Xhi) And
            (Edificio.Posicion.Y >= M_Cabeza_E_SAB.Cabeza.Ylo) And (Edificio.Posicion.Y <= M_Cabeza_E_SAB.Cabeza.Yhi) Then
            '
            tyi = Int((Edificio.Posicion.X - M_Cabeza_E_SAB.Cabeza.Xlo) / M_Cabeza_E_SAB.Dx)
            ' Reached only when the point lies outside the grid tested above; the lookup is the
            ' same, on this grid's header.
            If tyi < 0 Then tyi = 0
            If tyi > M_Cabeza_E_SAB.Cabeza.Nx - 1 Then tyi = M_Cabeza_E_SAB.Cabeza.Nx - 1
            txi = Int((Edificio.Posicion.Y - M_Cabeza_E_SAB.Cabeza.Ylo) / M_Cabeza_E_SAB.Dy)
            If txi < 0 Then txi = 0
            If txi > M_Cabeza_E_SAB.Cabeza.Ny - 1 Then txi = M_Cabeza_E_SAB.Cabeza.Ny - 1
            dn = M_EV_SAB(tyi, txi)
            esCY = True
            If dn < 0.01 Then dn = 0
        ElseIf (Edificio.Posicion.X >= M_Cabeza_E_LAJ.Cabeza.Xlo) And (Edificio.Posicion.X <= M_Cabeza_E_LAJ.Cabeza.Xhi) And
            (Edificio.Posicion.Y >= M_Cabeza_E_LAJ.Cabeza.Ylo) And (Edificio.Posicion.Y <= M_Cabeza_E_LAJ.Cabeza.Yhi) Then
            '
            tyi = Int((Edificio.Posicion.X - M_Cabeza_E_LAJ.Cabeza.Xlo) / M_Cabeza_E_LAJ.Dx)
            ' Same lookup again; each later branch applies only if every earlier grid's bounds
            ' exclude the building.
            If tyi < 0 Then tyi = 0
            If tyi > M_Cabeza_E_LAJ.Cabeza.Nx - 1 Then tyi = M_Cabeza_E_LAJ.Cabeza.Nx - 1
            txi = Int((Edificio.Posicion.Y - M_Cabeza_E_LAJ.Cabeza.Ylo) / M_Cabeza_E_LAJ.Dy)
            If txi < 0 Then txi = 0
            If txi > M_Cabeza_E_LAJ.Cabeza.Ny - 1 Then txi = M_Cabeza_E_LAJ.Cabeza.Ny - 1
            dn = M_EV_LAJ(tyi, txi)
            esCY = True
            If dn < 0.01 Then dn = 0
            '
        ElseIf (Edificio.Posicion.X >= M_Cabeza_E_HUA.Cabeza.Xlo) And (Edificio.Posicion.X <= M_Cabeza_E_HUA.Cabeza.Xhi) And
            (Edificio.Posicion.Y >= M_Cabeza_E_HUA.Cabeza.Ylo) And (Edificio.Posicion.Y <= M_Cabeza_E_HUA.Cabeza.Yhi) Then
            '
            tyi = Int((Edificio.Posicion.X - M_Cabeza_E_HUA.Cabeza.Xlo) / M_Cabeza_E_HUA.Dx)
            ' Same lookup on the fs8 grid's header and array.
            If tyi < 0 Then tyi = 0
            If tyi > M_Cabeza_E_HUA.Cabeza.Nx - 1 Then tyi = M_Cabeza_E_HUA.Cabeza.Nx - 1
            txi = Int((Edificio.Posicion.Y - M_Cabeza_E_HUA.Cabeza.Ylo) / M_Cabeza_E_HUA.Dy)
            If txi < 0 Then txi = 0
            If txi > M_Cabeza_E_HUA.Cabeza.Ny - 1 Then txi = M_Cabeza_E_HUA.Cabeza.Ny - 1

            dn = M_EV_HUA(tyi, txi)
            esCY = True
            If dn < 0.01 Then dn = 0
            '
        ElseIf (Edificio.Posicion.X >= M_Cabeza_E_CAD.Cabeza.Xlo) And (Edificio.Posicion.X <= M_Cabeza_E_CAD.Cabeza.Xhi) And
            (Edificio.Posicion.Y >= M_Cabeza_E_CAD.Cabeza.Ylo) And (Edificio.Posicion.Y <= M_Cabeza_E_CAD.Cabeza.Yhi) Then
            '
            tyi = Int((Edificio.Posicion.X - M_Cabeza_E_CAD.Cabeza.Xlo) / M_Cabeza_E_CAD.Dx)
            ' Same lookup on the fs9 grid's header and array.
            If tyi < 0 Then tyi = 0
            If tyi > M_Cabeza_E_CAD.Cabeza.Nx - 1 Then tyi = M_Cabeza_E_CAD.Cabeza.Nx - 1
            txi = Int((Edificio.Posicion.Y - M_Cabeza_E_CAD.Cabeza.Ylo) / M_Cabeza_E_CAD.Dy)
            If txi < 0 Then txi = 0
            If txi > M_Cabeza_E_CAD.Cabeza.Ny - 1 Then txi = M_Cabeza_E_CAD.Cabeza.Ny - 1

            dn = M_EV_CAD(tyi, txi)

            esCY = True
            If dn < 0.01 Then dn = 0
            '
        ElseIf (Edificio.Posicion.X >= M_Cabeza_E.Cabeza.Xlo) And (Edificio.Posicion.X <= M_Cabeza_E.Cabeza.Xhi) And
            (Edificio.Posicion.Y >= M_Cabeza_E.Cabeza.Ylo) And (Edificio.Posicion.Y <= M_Cabeza_E.Cabeza.Yhi) Then
            '
            tyi = Int((Edificio.Posicion.X - M_Cabeza_E.Cabeza.Xlo) / M_Cabeza_E.Dx)
            ' General grid, used only when no hotspot grid contains the point.
            If tyi < 0 Then tyi = 0
            If tyi > M_Cabeza_E.Cabeza.Nx - 1 Then tyi = M_Cabeza_E.Cabeza.Nx - 1
            txi = Int((Edificio.Posicion.Y - M_Cabeza_E.Cabeza.Ylo) / M_Cabeza_E.Dy)
            If txi < 0 Then txi = 0
            If txi > M_Cabeza_E.Cabeza.Ny - 1 Then txi = M_Cabeza_E.Cabeza.Ny - 1

            ' General-grid values are thousandths of a metre, so a stored 500 becomes 0.5; a cell
            ' at or below zero skips every adjustment below and ends as zero loss.
            dn = M_EV(tyi, txi) / 1000
            If dn > 0 Then
                '[1]USO DE SUELO:
                Yi = Int((Edificio.Posicion.X - M_CabezaN.Cabeza.Xlo) / M_CabezaN.Dx)
                If Yi < 0 Then Yi = 0
                If Yi > M_CabezaN.Cabeza.Nx - 1 Then Yi = M_CabezaN.Cabeza.Nx - 1
                Xi = Int((Edificio.Posicion.Y - M_CabezaN.Cabeza.Ylo) / M_CabezaN.Dy)
                If Xi < 0 Then Xi = 0
                If Xi > M_CabezaN.Cabeza.Ny - 1 Then Xi = M_CabezaN.Cabeza.Ny - 1
                Nsuelo = M_N(Yi, Xi)
                '
                'Uso de suelo=Numero de Escurrimiento:
                Yi = Int((Edificio.Posicion.X - M_CabezaEscu.Cabeza.Xlo) / M_CabezaEscu.Dx)
                If Yi < 0 Then Yi = 0
                If Yi > M_CabezaEscu.Cabeza.Nx - 1 Then Yi = M_CabezaEscu.Cabeza.Nx - 1
                Xi = Int((Edificio.Posicion.Y - M_CabezaEscu.Cabeza.Ylo) / M_CabezaEscu.Dy)
                If Xi < 0 Then Xi = 0
                If Xi > M_CabezaEscu.Cabeza.Ny - 1 Then Xi = M_CabezaEscu.Cabeza.Ny - 1
                Escusuelo = M_Escu(Yi, Xi)
                '
                'Numero de Escurrimiento:
                CN = UsoSuelo(Nsuelo, Escusuelo)
                ' Converts metres to centimetres for the runoff formula; 0.5 becomes 50.
                dn *= 100
                'Ecuacion de Hewloet:
                Qe = ((dn - 508 / CN + 5.08) ^ 2) / (dn + (2032 / CN - 20.32))
                ' When the formula does not reduce the depth, 30% is kept instead. With CN 100 the
                ' formula reduces to dn squared over dn in exact arithmetic, so Qe is not below dn
                ' and this fallback applies.
                If Qe < dn Then
                    'Escurrimiento ecuacion de Chow:
                    dn = Qe
                Else
                    dn *= 0.3
                End If
                ' Back to metres: 43.11 becomes 0.4311.
                dn /= 100  'regresar a metros:
                '
                ' Coeficientes de profundidad según primera linea o FE
                If Edificio.PrimeraLineaLago = 1 Then
                    ' Edificio es Primera Linea de Frente del Lago
                    Ci = 1.2
                    dn *= Ci
                Else
                    ' Edificio no es Primera Linea de Frente del Lago
                    Select Case Edificio.Posicion.FE
                        Case 8
                            Ci = 1.2
                            dn *= Ci
                        Case 10
                            Ci = 1.0
                            dn *= Ci
                    End Select
                End If

                ' Depths from the general grid are flagged as not coming from a hotspot grid.
                esCY = False
            End If
        Else
            'El edificio está fuera del polígono de la lámina
            EstaEnFronteraFE0 = True
            esCY = False
        End If
        '
        'Corrección:
        If dn < 0.01 Then dn = 0
        'Verificar si puede sufrir daño por inundación (tiene lámina)
        'en caso de frontera FE = 12
        If (Edificio.Posicion.FE = 12) Or (EstaEnFronteraFE0) Or (dn <= 0) Then
            ' Zero-loss result, filled through Llena with the arguments shown.
            perbruta.Llena(0.0, 0.0, 0.0, 0.0, 1, 0.0)
        Else
            ' The depth and the 0.05 UmbralD go to DañoInundacion together with SigmaHPrecip (set
            ' by iniciaInundacion), the loss distribution by item, the policy type and esCY; that
            ' routine computes the loss itself.
            Dim UmbralD As Single = 0.05
            Funciones_Vulnerabilidad.DañoInundacion(Edificio, UmbralD, dn, SigmaHPrecip, perdrubro, perbruta, TipoPoliza, True, esCY)
        End If
    End Sub

    ''' <summary>
    ''' Must run before any PreparaEscInundacion or CalPerInundacion call. It loads the soil-use and
    ''' runoff grids, which stay fixed for all scenarios, then opens the scenario sources: for
    ''' TipoCorrida -1 a single sequential file named by the analysis, for any other value seven
    ''' indexed binary files. It sets Escenarios.NESC, fills Escenarios.Frec from index 1, and
    ''' chooses SigmaHPrecip by run type.
    ''' </summary>
    Public Sub iniciaInundacion(ByRef Escenarios As modTiposComunes.RES_PEL, TipoCorrida As Integer)

        ' NUEVO 16/07/2015: Indice cuando vienen los datos en archivos shape, no binarios por cada escenaio
        idx_fs3 = New Dictionary(Of Integer, Long)
        idx_fs4 = New Dictionary(Of Integer, Long)
        idx_fs5 = New Dictionary(Of Integer, Long)
        idx_fs6 = New Dictionary(Of Integer, Long)
        idx_fs7 = New Dictionary(Of Integer, Long)
        idx_fs8 = New Dictionary(Of Integer, Long)
        idx_fs9 = New Dictionary(Of Integer, Long)

        Dim Yi As Integer, NATxt As String, NATxt_NOH As String, NATxt_SAB As String, NATxt_LAJ As String, NATxt_CAT As String
        Dim ArchGRN As String
        Dim FR As FileStream, BR As BinaryReader
        Dim Xi As Integer, Arr() As Integer
        Dim NEsc3 As Integer, NEsc4 As Integer, NEsc5 As Integer
        'Leer N:
        ArchGRN = System.IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "ERNUSSOIL.GRN")

        ' Grid file layout: four ID bytes, Nx and Ny as Int16, and six Doubles for the X, Y and Z
        ' limits (a 56-byte header), followed by Nx times Ny Int16 values.
        FR = New FileStream(ArchGRN, FileMode.Open, FileAccess.Read, FileShare.Read)
        BR = New BinaryReader(FR)
        With M_CabezaN.Cabeza
            .ID1 = BR.ReadByte()
            .ID2 = BR.ReadByte()
            .ID3 = BR.ReadByte()
            .ID4 = BR.ReadByte()

            .Nx = BR.ReadInt16()
            .Ny = BR.ReadInt16()

            .Xlo = BR.ReadDouble()
            .Xhi = BR.ReadDouble()
            .Ylo = BR.ReadDouble()
            .Yhi = BR.ReadDouble()
            .Zlo = BR.ReadDouble()
            .Zhi = BR.ReadDouble()
        End With

        'se calculan las dimensiones de la arreglo de datos para N
        ReDim Arr(1)
        Arr(0) = M_CabezaN.Cabeza.Nx
        Arr(1) = M_CabezaN.Cabeza.Ny
        ' Array.CreateInstance with Arr builds an Nx by Ny Int16 array; the loops below fill it
        ' row by row with X varying fastest, matching the order in the file.
        M_N = Array.CreateInstance(Type.GetType("System.Int16"), Arr)

        '   SE LEE EL ARCHIVO DE DATOS POR COLUMNAS Y POR RENGLONES
        '    ************************************************************************************************
        '    ***** SE CICLA TODA LA MALLA *******************************************************************
        '    ************************************************************************************************
        For Yi = 0 To (M_CabezaN.Cabeza.Ny - 1)
            For Xi = 0 To (M_CabezaN.Cabeza.Nx - 1)
                M_N(Xi, Yi) = BR.ReadInt16()
            Next Xi
        Next Yi
        With M_CabezaN
            ' Dx divides the span into Nx-1 steps, so X = Xhi maps exactly to the last index Nx-1;
            ' for example, Xlo 0, Xhi 100 and Nx 11 give Dx 10.
            .Dx = (M_CabezaN.Cabeza.Xhi - M_CabezaN.Cabeza.Xlo) / (M_CabezaN.Cabeza.Nx - 1)
            .Dy = (M_CabezaN.Cabeza.Yhi - M_CabezaN.Cabeza.Ylo) / (M_CabezaN.Cabeza.Ny - 1)
            .Archivo = ArchGRN
        End With
        ' The soil-use file is read completely and closed; only the array and its header stay in
        ' memory.
        BR.Close()
        FR.Close()

        'Cuenca del Rio Santa Catarina: Escurrimiento y Uso de Suelo:
        'Leer EscurrimientoEscu (Cuencas) existente en la misma malla del uso de suelo
        ArchGRN = System.IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "ERNESCU.GRN")
        ' Same layout as the soil-use file; its own header lets its extents differ from the
        ' soil-use grid.
        FR = New FileStream(ArchGRN, FileMode.Open, FileAccess.Read, FileShare.Read)
        BR = New BinaryReader(FR)

        With M_CabezaEscu.Cabeza
            .ID1 = BR.ReadByte()
            .ID2 = BR.ReadByte()
            .ID3 = BR.ReadByte()
            .ID4 = BR.ReadByte()

            .Nx = BR.ReadInt16()
            .Ny = BR.ReadInt16()

            .Xlo = BR.ReadDouble()
            .Xhi = BR.ReadDouble()
            .Ylo = BR.ReadDouble()
            .Yhi = BR.ReadDouble()
            .Zlo = BR.ReadDouble()
            .Zhi = BR.ReadDouble()

        End With

        'se calculan las dimensiones de la arreglo de datos para Escu
        ReDim Arr(0 To 1)

        Arr(0) = M_CabezaEscu.Cabeza.Nx
        Arr(1) = M_CabezaEscu.Cabeza.Ny

        M_Escu = Array.CreateInstance(Type.GetType("System.Int16"), Arr)

        '   SE LEE EL ARCHIVO DE DATOS POR COLUMNAS Y POR RENGLONES
        '    ************************************************************************************************
        '    ***** SE CICLA TODA LA MALLA *******************************************************************
        '    ************************************************************************************************
        For Yi = 0 To M_CabezaEscu.Cabeza.Ny - 1
            For Xi = 0 To M_CabezaEscu.Cabeza.Nx - 1

                M_Escu(Xi, Yi) = BR.ReadInt16


            Next Xi
        Next Yi

        With M_CabezaEscu
            .Dx = (M_CabezaEscu.Cabeza.Xhi - M_CabezaEscu.Cabeza.Xlo) / (M_CabezaEscu.Cabeza.Nx - 1)
            .Dy = (M_CabezaEscu.Cabeza.Yhi - M_CabezaEscu.Cabeza.Ylo) / (M_CabezaEscu.Cabeza.Ny - 1)
            .Archivo = ArchGRN
        End With
        BR.Close()
        FR.Close()

        'Escenarios
        Dim Indxs() As String
        ' In this mode the stream stays open after the Int32 scenario count, positioned at the
        ' first grid header, which PreparaEscInundacion reads next.
        If TipoCorrida = -1 Then
            NATxt = Program._analysis.Scenario

            fsScenario = New FileStream(NATxt, FileMode.Open, FileAccess.Read, FileShare.Read)
            brScenario = New BinaryReader(fsScenario)

            NumEsc = brScenario.ReadInt32
            ' In planar mode NESC is the file's own count, with no second general file added.
            Escenarios.NESC = NumEsc
        Else
            ' Procesamos los archivos indice creados con la utilería Evreren.Shp2Grn
            For Each ln As String In System.IO.File.ReadLines(IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "fs3.idx"))
                Indxs = ln.Split(",")
                idx_fs3.Add(Convert.ToInt32(Indxs(0)), Convert.ToInt64(Indxs(1)))
            Next

            For Each ln As String In System.IO.File.ReadLines(IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "fs4.idx"))
                Indxs = ln.Split(",")
                idx_fs4.Add(Convert.ToInt32(Indxs(0)), Convert.ToInt64(Indxs(1)))
            Next

            For Each ln As String In System.IO.File.ReadLines(IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "fs5.idx"))
                Indxs = ln.Split(",")
                idx_fs5.Add(Convert.ToInt32(Indxs(0)), Convert.ToInt64(Indxs(1)))
            Next

            For Each ln As String In System.IO.File.ReadLines(IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "fs6.idx"))
                Indxs = ln.Split(",")
                idx_fs6.Add(Convert.ToInt32(Indxs(0)), Convert.ToInt64(Indxs(1)))
            Next

            For Each ln As String In System.IO.File.ReadLines(IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "fs7.idx"))
                Indxs = ln.Split(",")
                idx_fs7.Add(Convert.ToInt32(Indxs(0)), Convert.ToInt64(Indxs(1)))
            Next

            For Each ln As String In System.IO.File.ReadLines(IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "fs8.idx"))
                Indxs = ln.Split(",")
                idx_fs8.Add(Convert.ToInt32(Indxs(0)), Convert.ToInt64(Indxs(1)))
            Next

            For Each ln As String In System.IO.File.ReadLines(IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "fs9.idx"))
                Indxs = ln.Split(",")
                idx_fs9.Add(Convert.ToInt32(Indxs(0)), Convert.ToInt64(Indxs(1)))
            Next

            M_kE = FreeFile()
            'Leer numero de Escenarios:
            NATxt = System.IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "ESCPRECIP.BIN")

            fs3 = New FileStream(NATxt, FileMode.Open, FileAccess.Read, FileShare.Read)
            br3 = New BinaryReader(fs3)
            ' Each binary file starts with an Int32 scenario count before its grids; the index
            ' offsets are absolute stream positions of the grid headers.
            NumEsc = br3.ReadInt32()

            'Leer numero de Escenarios 2:
            NATxt_NOH = System.IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "ERNNORT.BIN")

            fs4 = New FileStream(NATxt_NOH, FileMode.Open, FileAccess.Read, FileShare.Read)
            br4 = New BinaryReader(fs4)
            NumEsc_NOH = br4.ReadInt32
            '
            Escenarios.NESC = NumEsc + NumEsc_NOH


            NATxt_SAB = System.IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "ERNSABINAL.GRN")
            fs5 = New FileStream(NATxt_SAB, FileMode.Open, FileAccess.Read, FileShare.Read)
            br5 = New BinaryReader(fs5)
            NEsc3 = br5.ReadInt32()
            ' Each hotspot file must carry one grid for every scenario in the combined count; a
            ' different count reaches Stop.
            If Escenarios.NESC <> NEsc3 Then Stop

            NATxt_LAJ = System.IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "ERNLAJAS.GRN")
            fs6 = New FileStream(NATxt_LAJ, FileMode.Open, FileAccess.Read, FileShare.Read)
            br6 = New BinaryReader(fs6)
            NEsc4 = br6.ReadInt32()
            If Escenarios.NESC <> NEsc4 Then Stop

            NATxt_CAT = System.IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "ERNCATARINA.GRN")
            fs7 = New FileStream(NATxt_CAT, FileMode.Open, FileAccess.Read, FileShare.Read)
            br7 = New BinaryReader(fs7)
            NEsc5 = br7.ReadInt32()
            If Escenarios.NESC <> NEsc5 Then Stop


            Dim NATxt_HUA As String
            NATxt_HUA = System.IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "Hualahuises_Inunda.grn")
            fs8 = New FileStream(NATxt_HUA, FileMode.Open, FileAccess.Read, FileShare.Read)
            br8 = New BinaryReader(fs8)
            Dim NEsc6 = br8.ReadInt32()
            If Escenarios.NESC <> NEsc6 Then Stop


            Dim NATxt_CAD As String
            NATxt_CAD = System.IO.Path.Combine(MDeclaracionesGlobales.systemPath, "System", "Cadereyta_Inunda.grn")
            fs9 = New FileStream(NATxt_CAD, FileMode.Open, FileAccess.Read, FileShare.Read)
            br9 = New BinaryReader(fs9)
            Dim NEsc7 = br9.ReadInt32()
            If Escenarios.NESC <> NEsc7 Then Stop
        End If
            '
            If TipoCorrida = 0 Then
                'Cargar Sigma de Precip.:
                SigmaHPrecip = 0.9
                ' Frequencies are assigned by 0-based scenario position in four bands: positions
                ' 0–245 and 483–505 get one value, 246–482 and 506 onward get the other. Frec is
                ' written from index 1, so Frec(1) belongs to position 0.
                For Yi = 0 To Escenarios.NESC - 1
                    If Yi <= 245 Then
                        Escenarios.Frec(Yi + 1) = 0.007042253521126761
                    ElseIf Yi <= 482 Then 'ACT: 02 Mayo 2018
                        Escenarios.Frec(Yi + 1) = 0.017543859649122806
                    ElseIf Yi <= 505 Then
                        Escenarios.Frec(Yi + 1) = 0.007042253521126761
                    Else
                        Escenarios.Frec(Yi + 1) = 0.017543859649122806
                    End If
                Next Yi
            Else
                ' Any run type other than 0, including -1, weights every scenario with frequency 1
                ' and uses the smaller sigma.
                SigmaHPrecip = 0.01
                For Yi = 0 To Escenarios.NESC - 1
                    Escenarios.Frec(Yi + 1) = 1
                Next Yi
            End If
    End Sub

    ''' <summary>
    ''' Releases what iniciaInundacion opened. The seven indexed streams, the grids and the indexes
    ''' are handled only when br3 exists, which iniciaInundacion arranges only for run types other
    ''' than -1. The planar stream is closed and cleared in its own block, so either mode closes
    ''' just its own sources.
    ''' </summary>
    Public Sub CierraInundacion()
        If Not br3 Is Nothing Then
            br3.Close()
            fs3.Close()

            br4.Close()
            fs4.Close()

            br5.Close()
            fs5.Close()

            br6.Close()
            fs6.Close()

            br7.Close()
            fs7.Close()

            ' Grids and indexes are dropped so that their memory can be reclaimed; a later run
            ' must call iniciaInundacion again before PreparaEscInundacion.
            M_EV = Nothing
            M_EV_SAB = Nothing
            M_EV_LAJ = Nothing
            M_EV_CAT = Nothing
            M_DesvV = Nothing

            M_N = Nothing
            M_Escu = Nothing

            br8.Close()
            fs8.Close()
            M_EV_HUA = Nothing

            br9.Close()
            fs9.Close()
            M_EV_CAD = Nothing

            idx_fs3 = Nothing
            idx_fs4 = Nothing
            idx_fs5 = Nothing
            idx_fs6 = Nothing
            idx_fs7 = Nothing
            idx_fs8 = Nothing
            idx_fs9 = Nothing

        End If
        If Not brScenario Is Nothing Then
            brScenario.Close()
            fsScenario.Close()
            ' Clearing the planar references lets a second call skip this block.
            brScenario = Nothing
            fsScenario = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Loads the depth grids for scenario Kesce into the module fields that CalPerInundacion reads,
    ''' so it must run once per scenario before that scenario's buildings are evaluated. With
    ''' TipoCorrida 0 it seeks every indexed file to the scenario's offset and reads the general
    ''' grid plus the five hotspot grids. With -1 it reads the next general grid from the planar
    ''' file and resets the hotspot headers. Any other value loads nothing and leaves the previous
    ''' grids in place.
    ''' </summary>
    Public Sub PreparaEscInundacion(ByVal Kesce As Short, ByVal TipoCorrida As Integer)
        '
        Dim Arr() As Integer
        Dim Yi As Integer, Xi As Integer

        ' Revision para malla segun sean archivos shape o archivos binarios
        If TipoCorrida = 0 Then

            ' Scenario numbers up to NumEsc come from ESCPRECIP.BIN and later ones from
            ' ERNNORT.BIN. The fs4 index is keyed by the same overall number, so with NumEsc 300,
            ' scenario 301 uses idx_fs4(301). A number missing from an index makes Item throw
            ' KeyNotFoundException.
            If Kesce <= NumEsc Then
                fs3.Position = idx_fs3.Item(Kesce)

                With M_Cabeza_E.Cabeza
                    .ID1 = br3.ReadByte()
                    .ID2 = br3.ReadByte()
                    .ID3 = br3.ReadByte()
                    .ID4 = br3.ReadByte()

                    .Nx = br3.ReadInt16()
                    .Ny = br3.ReadInt16()

                    .Xlo = br3.ReadDouble()
                    .Xhi = br3.ReadDouble()
                    .Ylo = br3.ReadDouble()
                    .Yhi = br3.ReadDouble()
                    .Zlo = br3.ReadDouble()
                    .Zhi = br3.ReadDouble()
                End With

                With M_Cabeza_E
                    .Dx = (.Cabeza.Xhi - .Cabeza.Xlo) / (.Cabeza.Nx - 1)
                    .Dy = (.Cabeza.Yhi - .Cabeza.Ylo) / (.Cabeza.Ny - 1)
                    ' No file name applies, since the grid is read at an offset within a stream
                    ' shared by all scenarios.
                    .Archivo = ""
                End With

                '
                'SEGUNDO EL N:
                Arr = New Integer() {M_Cabeza_E.Cabeza.Nx, M_Cabeza_E.Cabeza.Ny}
                ' A new Int16 array is built for each scenario because Nx and Ny come from that
                ' scenario's own header and can differ between scenarios.
                M_EV = Array.CreateInstance(Type.GetType("System.Int16"), Arr)
                '
                '   SE LEE EL ARCHIVO DE DATOS POR COLUMNAS Y POR RENGLONES
                '    ************************************************************************************************
                '    ***** SE CICLA TODA LA MALLA *******************************************************************
                '    ************************************************************************************************
                For Yi = 0 To (M_Cabeza_E.Cabeza.Ny - 1)
                    For Xi = 0 To (M_Cabeza_E.Cabeza.Nx - 1)
                        M_EV(Xi, Yi) = br3.ReadInt16()

                    Next Xi
                Next Yi

            Else
                ' Same header and Int16 body as the branch above, read from the second general
                ' file.
                fs4.Position = idx_fs4.Item(Kesce)

                With M_Cabeza_E.Cabeza
                    .ID1 = br4.ReadByte()
                    .ID2 = br4.ReadByte()
                    .ID3 = br4.ReadByte()
                    .ID4 = br4.ReadByte()

                    .Nx = br4.ReadInt16()
                    .Ny = br4.ReadInt16()

                    .Xlo = br4.ReadDouble()
                    .Xhi = br4.ReadDouble()
                    .Ylo = br4.ReadDouble()
                    .Yhi = br4.ReadDouble()
                    .Zlo = br4.ReadDouble()
                    .Zhi = br4.ReadDouble()
                End With

                With M_Cabeza_E
                    .Dx = (.Cabeza.Xhi - .Cabeza.Xlo) / (.Cabeza.Nx - 1)
                    .Dy = (.Cabeza.Yhi - .Cabeza.Ylo) / (.Cabeza.Ny - 1)
                    .Archivo = ""
                End With

                '
                'SEGUNDO EL N:
                Arr = New Integer() {M_Cabeza_E.Cabeza.Nx, M_Cabeza_E.Cabeza.Ny}
                M_EV = Array.CreateInstance(Type.GetType("System.Int16"), Arr)
                '
                '   SE LEE EL ARCHIVO DE DATOS POR COLUMNAS Y POR RENGLONES
                '    ************************************************************************************************
                '    ***** SE CICLA TODA LA MALLA *******************************************************************
                '    ************************************************************************************************
                For Yi = 0 To (M_Cabeza_E.Cabeza.Ny - 1)
                    For Xi = 0 To (M_Cabeza_E.Cabeza.Nx - 1)
                        M_EV(Xi, Yi) = br4.ReadInt16


                    Next Xi
                Next Yi
            End If
            'CARGAR DATOS SABINAL:
            fs5.Position = idx_fs5.Item(Kesce)

            ' Hotspot files share the header layout but store Single values at four bytes per
            ' cell, and they are keyed by the overall scenario number whichever general file
            ' supplied the scenario.
            With M_Cabeza_E_SAB.Cabeza
                .ID1 = br5.ReadByte()
                .ID2 = br5.ReadByte()
                .ID3 = br5.ReadByte()
                .ID4 = br5.ReadByte()

                .Nx = br5.ReadInt16()
                .Ny = br5.ReadInt16()

                .Xlo = br5.ReadDouble()
                .Xhi = br5.ReadDouble()
                .Ylo = br5.ReadDouble()
                .Yhi = br5.ReadDouble()
                .Zlo = br5.ReadDouble()
                .Zhi = br5.ReadDouble()
            End With

            With M_Cabeza_E_SAB
                .Dx = (.Cabeza.Xhi - .Cabeza.Xlo) / (.Cabeza.Nx - 1)
                .Dy = (.Cabeza.Yhi - .Cabeza.Ylo) / (.Cabeza.Ny - 1)
                .Archivo = ""
            End With

            'SEGUNDO EL N:
            Arr = New Integer() {M_Cabeza_E_SAB.Cabeza.Nx, M_Cabeza_E_SAB.Cabeza.Ny}
            ' A Single array, so the hotspot depths keep their fractional values as read.
            M_EV_SAB = Array.CreateInstance(Type.GetType("System.Single"), Arr)
            '
            '   SE LEE EL ARCHIVO DE DATOS POR COLUMNAS Y POR RENGLONES
            '    ************************************************************************************************
            '    ***** SE CICLA TODA LA MALLA *******************************************************************
            '    ************************************************************************************************
            For Yi = 0 To (M_Cabeza_E_SAB.Cabeza.Ny - 1)
                For Xi = 0 To (M_Cabeza_E_SAB.Cabeza.Nx - 1)
                    M_EV_SAB(Xi, Yi) = br5.ReadSingle

                Next Xi
            Next Yi
            'CARGAR DATOS LAJAS:
            fs6.Position = idx_fs6.Item(Kesce)

            With M_Cabeza_E_LAJ.Cabeza
                .ID1 = br6.ReadByte()
                .ID2 = br6.ReadByte()
                .ID3 = br6.ReadByte()
                .ID4 = br6.ReadByte()

                .Nx = br6.ReadInt16()
                .Ny = br6.ReadInt16()

                .Xlo = br6.ReadDouble()
                .Xhi = br6.ReadDouble()
                .Ylo = br6.ReadDouble()
                .Yhi = br6.ReadDouble()
                .Zlo = br6.ReadDouble()
                .Zhi = br6.ReadDouble()
            End With

            With M_Cabeza_E_LAJ
                .Dx = (.Cabeza.Xhi - .Cabeza.Xlo) / (.Cabeza.Nx - 1)
                .Dy = (.Cabeza.Yhi - .Cabeza.Ylo) / (.Cabeza.Ny - 1)
                .Archivo = ""
            End With

            'CARGAR MATRIZ LAJA
            Arr = New Integer() {M_Cabeza_E_LAJ.Cabeza.Nx, M_Cabeza_E_LAJ.Cabeza.Ny}
            M_EV_LAJ = Array.CreateInstance(Type.GetType("System.Single"), Arr)
            '
            '   SE LEE EL ARCHIVO DE DATOS POR COLUMNAS Y POR RENGLONES
            '    ************************************************************************************************
            '    ***** SE CICLA TODA LA MALLA *******************************************************************
            '    ************************************************************************************************
            For Yi = 0 To (M_Cabeza_E_LAJ.Cabeza.Ny - 1)
                For Xi = 0 To (M_Cabeza_E_LAJ.Cabeza.Nx - 1)
                    M_EV_LAJ(Xi, Yi) = br6.ReadSingle

                Next Xi
            Next Yi

            'LEER DATOS CATARINA
            fs7.Position = idx_fs7.Item(Kesce)

            ' CalPerInundacion tests this grid's bounds first, so where it overlaps the other
            ' grids its depth is the one used.
            With M_Cabeza_E_CAT.Cabeza
                .ID1 = br7.ReadByte()
                .ID2 = br7.ReadByte()
                .ID3 = br7.ReadByte()
                .ID4 = br7.ReadByte()

                .Nx = br7.ReadInt16()
                .Ny = br7.ReadInt16()

                .Xlo = br7.ReadDouble()
                .Xhi = br7.ReadDouble()
                .Ylo = br7.ReadDouble()
                .Yhi = br7.ReadDouble()
                .Zlo = br7.ReadDouble()
                .Zhi = br7.ReadDouble()
            End With

            With M_Cabeza_E_CAT
                .Dx = (.Cabeza.Xhi - .Cabeza.Xlo) / (.Cabeza.Nx - 1)
                .Dy = (.Cabeza.Yhi - .Cabeza.Ylo) / (.Cabeza.Ny - 1)
                .Archivo = ""
            End With

            'CARGAR MATRIZ CATARINA
            Arr = New Integer() {M_Cabeza_E_CAT.Cabeza.Nx, M_Cabeza_E_CAT.Cabeza.Ny}
            M_EV_CAT = Array.CreateInstance(Type.GetType("System.Single"), Arr)
            '
            '   SE LEE EL ARCHIVO DE DATOS POR COLUMNAS Y POR RENGLONES
            '    ************************************************************************************************
            '    ***** SE CICLA TODA LA MALLA *******************************************************************
            '    ************************************************************************************************
            For Yi = 0 To (M_Cabeza_E_CAT.Cabeza.Ny - 1)
                For Xi = 0 To (M_Cabeza_E_CAT.Cabeza.Nx - 1)
                    M_EV_CAT(Xi, Yi) = br7.ReadSingle

                Next Xi
            Next Yi

            'LEER DATOS HUALAHUISES
            fs8.Position = idx_fs8.Item(Kesce)

            ' Same read sequence as the grids above, from the fs8 stream at this scenario's
            ' offset.
            With M_Cabeza_E_HUA.Cabeza
                .ID1 = br8.ReadByte()
                .ID2 = br8.ReadByte()
                .ID3 = br8.ReadByte()
                .ID4 = br8.ReadByte()

                .Nx = br8.ReadInt16()
                .Ny = br8.ReadInt16()

                .Xlo = br8.ReadDouble()
                .Xhi = br8.ReadDouble()
                .Ylo = br8.ReadDouble()
                .Yhi = br8.ReadDouble()
                .Zlo = br8.ReadDouble()
                .Zhi = br8.ReadDouble()
            End With

            With M_Cabeza_E_HUA
                .Dx = (.Cabeza.Xhi - .Cabeza.Xlo) / (.Cabeza.Nx - 1)
                .Dy = (.Cabeza.Yhi - .Cabeza.Ylo) / (.Cabeza.Ny - 1)
                .Archivo = ""
            End With

            'CARGAR MATRIZ HUALAHUISES
            Arr = New Integer() {M_Cabeza_E_HUA.Cabeza.Nx, M_Cabeza_E_HUA.Cabeza.Ny}
            M_EV_HUA = Array.CreateInstance(Type.GetType("System.Single"), Arr)
            '
            '   SE LEE EL ARCHIVO DE DATOS POR COLUMNAS Y POR RENGLONES
            '    ************************************************************************************************
            '    ***** SE CICLA TODA LA MALLA *******************************************************************
            '    ************************************************************************************************
            For Yi = 0 To (M_Cabeza_E_HUA.Cabeza.Ny - 1)
                For Xi = 0 To (M_Cabeza_E_HUA.Cabeza.Nx - 1)
                    M_EV_HUA(Xi, Yi) = br8.ReadSingle
                Next Xi
            Next Yi

            'LEER DATOS CADEREYTA
            fs9.Position = idx_fs9.Item(Kesce)

            ' Same read sequence from the fs9 stream; this is the last hotspot grid that
            ' PreparaEscInundacion loads and that CalPerInundacion tests.
            With M_Cabeza_E_CAD.Cabeza
                .ID1 = br9.ReadByte()
                .ID2 = br9.ReadByte()
                .ID3 = br9.ReadByte()
                .ID4 = br9.ReadByte()

                .Nx = br9.ReadInt16()
                .Ny = br9.ReadInt16()

                .Xlo = br9.ReadDouble()
                .Xhi = br9.ReadDouble()
                .Ylo = br9.ReadDouble()
                .Yhi = br9.ReadDouble()
                .Zlo = br9.ReadDouble()
                .Zhi = br9.ReadDouble()
            End With

            With M_Cabeza_E_CAD
                .Dx = (.Cabeza.Xhi - .Cabeza.Xlo) / (.Cabeza.Nx - 1)
                .Dy = (.Cabeza.Yhi - .Cabeza.Ylo) / (.Cabeza.Ny - 1)
                .Archivo = ""
            End With

            'CARGAR MATRIZ CADEREYTA
            Arr = New Integer() {M_Cabeza_E_CAD.Cabeza.Nx, M_Cabeza_E_CAD.Cabeza.Ny}
            M_EV_CAD = Array.CreateInstance(Type.GetType("System.Single"), Arr)
            '
            '   SE LEE EL ARCHIVO DE DATOS POR COLUMNAS Y POR RENGLONES
            '    ************************************************************************************************
            '    ***** SE CICLA TODA LA MALLA *******************************************************************
            '    ************************************************************************************************
            For Yi = 0 To (M_Cabeza_E_CAD.Cabeza.Ny - 1)
                For Xi = 0 To (M_Cabeza_E_CAD.Cabeza.Nx - 1)
                    M_EV_CAD(Xi, Yi) = br9.ReadSingle
                Next Xi
            Next Yi
        ElseIf TipoCorrida = -1 Then
            'Planar
            With M_Cabeza_E.Cabeza
                ' Planar grids are read in stream order with no seek, so Kesce is not used and
                ' each call consumes exactly one grid. Calls beyond the count at the start of the
                ' file reach the end of the stream, where the reader throws EndOfStreamException.
                .ID1 = brScenario.ReadByte()
                .ID2 = brScenario.ReadByte()
                .ID3 = brScenario.ReadByte()
                .ID4 = brScenario.ReadByte()
                .Nx = brScenario.ReadInt16
                .Ny = brScenario.ReadInt16
                .Xlo = brScenario.ReadDouble
                .Xhi = brScenario.ReadDouble
                .Ylo = brScenario.ReadDouble
                .Yhi = brScenario.ReadDouble
                .Zlo = brScenario.ReadDouble
                .Zhi = brScenario.ReadDouble
            End With
            With M_Cabeza_E
                .Dx = (.Cabeza.Xhi - .Cabeza.Xlo) / (.Cabeza.Nx - 1)
                .Dy = (.Cabeza.Yhi - .Cabeza.Ylo) / (.Cabeza.Ny - 1)
                .Archivo = ""
            End With

            ' ReDim gives the same Nx by Ny shape as the indexed branches, with upper bounds Nx-1
            ' and Ny-1.
            ReDim M_EV(M_Cabeza_E.Cabeza.Nx - 1, M_Cabeza_E.Cabeza.Ny - 1)
            For Yi = 0 To (M_Cabeza_E.Cabeza.Ny - 1)
                For Xi = 0 To (M_Cabeza_E.Cabeza.Nx - 1)
                    M_EV(Xi, Yi) = brScenario.ReadInt16()
                Next
            Next
            'Limpia los Hotspots
            M_Cabeza_E_SAB.Cabeza.LimpiaCabeza()
            M_Cabeza_E_LAJ.Cabeza.LimpiaCabeza()
            M_Cabeza_E_CAT.Cabeza.LimpiaCabeza()
            M_Cabeza_E_HUA.Cabeza.LimpiaCabeza()
            M_Cabeza_E_CAD.Cabeza.LimpiaCabeza()
        Else
            'Todavía no es posible leer los datos de un Shape cuando es "dinámica" o "en tiempo real"!
        End If

    End Sub

    ''' <summary>
    ''' Maps a soil-use code and a runoff class to the curve number that CalPerInundacion feeds to
    ''' its runoff formula. For codes other than 7 within 1 to 16, a class outside 1 to 4 matches no
    ''' case and the function returns its default 0. Codes 2 and 12 share one row, as do codes 10
    ''' and 11. Within each row the number rises with the class; for example, code 1 with class 2
    ''' gives 80.
    ''' </summary>
    Public Function UsoSuelo(ByVal Nsuelo As Short, ByVal EscuSuelo As Short) As Short

        'NumSuelo
        'Escurrimiento
        Select Case Nsuelo
            Case 1
                Select Case EscuSuelo
                    Case 1
                        UsoSuelo = 70
                    Case 2
                        UsoSuelo = 80
                    Case 3
                        UsoSuelo = 87
                    Case 4
                        UsoSuelo = 90
                End Select
            Case 2
                Select Case EscuSuelo
                    Case 1
                        UsoSuelo = 64
                    Case 2
                        UsoSuelo = 76
                    Case 3
                        UsoSuelo = 84
                    Case 4
                        UsoSuelo = 88
                End Select
            Case 3
                Select Case EscuSuelo
                    Case 1
                        UsoSuelo = 36
                    Case 2
                        UsoSuelo = 60
                    Case 3
                        UsoSuelo = 73
                    Case 4
                        UsoSuelo = 79
                End Select
            Case 4
                Select Case EscuSuelo
                    Case 1
                        UsoSuelo = 72
                    Case 2
                        UsoSuelo = 82
                    Case 3
                        UsoSuelo = 87
                    Case 4
                        UsoSuelo = 89
                End Select
            Case 5
                Select Case EscuSuelo
                    Case 1
                        UsoSuelo = 77
                    Case 2
                        UsoSuelo = 86
                    Case 3
                        UsoSuelo = 91
                    Case 4
                        UsoSuelo = 94
                End Select
            Case 6
                Select Case EscuSuelo
                    Case 1
                        UsoSuelo = 36
                    Case 2
                        UsoSuelo = 60
                    Case 3
                        UsoSuelo = 70
                    Case 4
                        UsoSuelo = 76
                End Select
            Case 7
                ' Code 7 ignores the runoff class; CN 100 makes the runoff formula return the full
                ' depth, so CalPerInundacion keeps 30% of it instead.
                UsoSuelo = 100
            Case 8
                Select Case EscuSuelo
                    Case 1
                        UsoSuelo = 68
                    Case 2
                        UsoSuelo = 79
                    Case 3
                        UsoSuelo = 86
                    Case 4
                        UsoSuelo = 89
                End Select
            Case 9
                Select Case EscuSuelo
                    Case 1
                        UsoSuelo = 56
                    Case 2
                        UsoSuelo = 75
                    Case 3
                        UsoSuelo = 86
                    Case 4
                        UsoSuelo = 91
                End Select
            Case 10
                Select Case EscuSuelo
                    Case 1
                        UsoSuelo = 49
                    Case 2
                        UsoSuelo = 69
                    Case 3
                        UsoSuelo = 79
                    Case 4
                        UsoSuelo = 84
                End Select
            Case 11
                Select Case EscuSuelo
                    Case 1
                        UsoSuelo = 49
                    Case 2
                        UsoSuelo = 69
                    Case 3
                        UsoSuelo = 79
                    Case 4
                        UsoSuelo = 84
                End Select
            Case 12
                Select Case EscuSuelo
                    Case 1
                        UsoSuelo = 64
                    Case 2
                        UsoSuelo = 76
                    Case 3
                        UsoSuelo = 84
                    Case 4
                        UsoSuelo = 88
                End Select
            Case 13
                Select Case EscuSuelo
                    Case 1
                        UsoSuelo = 39
                    Case 2
                        UsoSuelo = 61
                    Case 3
                        UsoSuelo = 74
                    Case 4
                        UsoSuelo = 80

                End Select
            Case 14
                Select Case EscuSuelo
                        'Uso de Suelo 14, Catarina, Agave con Vegetación Mesófila:
                    Case 1
                        UsoSuelo = 15
                    Case 2
                        UsoSuelo = 44
                    Case 3
                        UsoSuelo = 54
                    Case 4
                        UsoSuelo = 61
                End Select
            Case 15
                Select Case EscuSuelo
                        'Uso de Suelo 15, Catarina, Urbano:
                    Case 1
                        UsoSuelo = 25
                    Case 2
                        UsoSuelo = 55
                    Case 3
                        UsoSuelo = 70
                    Case 4
                        UsoSuelo = 77

                End Select
            Case 16
                Select Case EscuSuelo
                        'Uso de Suelo 16, Catarina, Agricola de Temporal:
                    Case 1
                        UsoSuelo = 46
                    Case 2
                        UsoSuelo = 68
                    Case 3
                        UsoSuelo = 78
                    Case 4
                        UsoSuelo = 84

                End Select
            Case Else
                ' Any code outside 1 to 16, including 0 or a negative value, gives 15, which ties
                ' for the lowest number in the table.
                UsoSuelo = 15
        End Select


    End Function

End Module
