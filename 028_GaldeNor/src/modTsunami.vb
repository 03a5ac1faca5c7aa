' Computes tsunami losses for buildings from a binary catalogue of scenarios and calculation
' points. iniciaTsunami opens the file, keeps it open, and reads the counts, magnitudes,
' frequencies, epicentres and point coordinates. PreparaEscTsunami then seeks to one scenario's
' block of flood heights and loads it into M_MaxH. CalPerTsu finds the point nearest a building
' and passes that height to DañoInundacion. The calls must follow this order, because CalPerTsu
' reads the M_MaxH values left by the latest PreparaEscTsunami call.
Imports GaldeNor.Funciones_Vulnerabilidad
Imports GaldeNor.modTiposComunes

Module modTsunami

    'Módulo de Tsunamis
    'RH-México 2010

    'Variables locales
    Private M_kE As Integer

    ' Datos de cada escenario del catálogo
    Private M_CoordEpi() As Punto
    Private M_NumEsc As Integer
    Private M_NumPC As Integer
    Private M_Mag() As Single
    Private M_Frec() As Single

    ' Puntos de cálculo (Alturas de inundación por escenario)
    Private M_PCalculo() As Punto
    Private M_MaxH() As Single

    ' Vulnerabilidad por tipo de inmueble y por rango de altura de inundación
    Private Vulnera As ParamProb
    Private X_ant As Single
    Private Y_ant As Single
    Private R_ant As Single
    Private Kmin_ant As Integer

    'Incertidumbre sobre las alturas de inundación
    Private SigmaH As Double

    'Archivos
    Private fsT As System.IO.FileStream
    Private brT As System.IO.BinaryReader

    Public Sub CalPerTsu(Edificio As DATOS_EDIFICIO, Kesce As Integer, ByRef perRubro As DIST_RUBRO, ByRef perbruta As DIST_PERDIDA, TipoPoliza As Short)
        Dim DistEpi, R_min As Double
        Dim i, Kmin As Integer
        Const Sigma_R = 0.05F

        'Busca Punto de cálculo más próximo
        If Edificio.Posicion.Z > 15 Or Edificio.PrimeraLineaMar = 2 Then
            ' Buildings with elevation above 15 or PrimeraLineaMar equal to 2 return with the same
            ' Llena fill used by the other no-damage exits, without any search.
            perbruta.Llena(0, 0, 0, 0, 1, 0)
            Return
        End If

        ' Consecutive buildings at the same X,Y reuse the previous nearest point. iniciaTsunami
        ' sets X_ant and Y_ant to NaN, so the first comparison is false and the search runs.
        If Edificio.Posicion.X = X_ant And Edificio.Posicion.Y = Y_ant Then
            R_min = R_ant
            Kmin = Kmin_ant
        Else
            R_min = 1.0E+20
            ' Linear search by planar distance; on ties the lower index is kept because the test
            ' is strictly less-than.
            For i = 0 To M_NumPC - 1
                DistEpi = Math.Sqrt((Edificio.Posicion.X - M_PCalculo(i).X) ^ 2 + (Edificio.Posicion.Y - M_PCalculo(i).Y) ^ 2)
                If DistEpi < R_min Then
                    R_min = DistEpi
                    Kmin = i
                End If
            Next

            X_ant = Edificio.Posicion.X
            Y_ant = Edificio.Posicion.Y
            R_ant = R_min
            Kmin_ant = Kmin
        End If
        If R_min >= 0.15 Or M_MaxH(Kmin) <= 0.1 Then
            perbruta.Llena(0, 0, 0, 0, 1, 0)
            Return
        End If

        DañoInundacion(Edificio, Sigma_R, M_MaxH(Kmin), SigmaH, perRubro, perbruta, TipoPoliza, False, False)
    End Sub

    Public Sub iniciaTsunami(ByRef Escenarios As RES_PEL, TipoCorrida As Integer)
        Dim i As Integer
        Dim Basename As String = String.Empty

        'Lee catálogo de escenarios y puntos de cálculo
        If TipoCorrida = -1 Then
            ' A TipoCorrida of -1 reads the scenario file named by the analysis, while any other
            ' value reads the fixed system catalogue.
            Basename = Program._analysis.Scenario
        Else
            Basename = System.IO.Path.Combine(systemPath, "System", "WELTEZO-TS.bin")
        End If
        fsT = New System.IO.FileStream(Basename, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
        brT = New System.IO.BinaryReader(fsT)
        M_NumEsc = brT.ReadInt32
        Escenarios.NESC = M_NumEsc
        M_NumPC = brT.ReadInt32
        X_ant = Single.NaN
        Y_ant = Single.NaN

        ReDim Preserve M_Frec(M_NumEsc - 1)
        ReDim Preserve M_Mag(M_NumEsc - 1)
        ReDim Preserve M_CoordEpi(M_NumEsc - 1)

        For i = 0 To M_NumEsc - 1
            M_Mag(i) = brT.ReadSingle
            M_Frec(i) = brT.ReadSingle
            M_CoordEpi(i).X = brT.ReadSingle
            M_CoordEpi(i).Y = brT.ReadSingle
            ' Escenarios.Frec is indexed from 1. For any TipoCorrida other than 0, every scenario
            ' gets weight 1 instead of its catalogue frequency.
            Escenarios.Frec(i + 1) = M_Frec(i)
            If TipoCorrida <> 0 Then Escenarios.Frec(i + 1) = 1
        Next

        ReDim Preserve M_MaxH(M_NumPC - 1)
        ReDim Preserve M_PCalculo(M_NumPC - 1)
        For i = 0 To M_NumPC - 1
            M_PCalculo(i).X = brT.ReadSingle
            M_PCalculo(i).Y = brT.ReadSingle
        Next

        If TipoCorrida = 0 Then
            ' The spread on flood heights is wide for TipoCorrida 0 and nearly zero for other run
            ' types.
            SigmaH = 0.8
        Else
            SigmaH = 0.01
        End If

    End Sub

    Public Sub CierraTsunami()
        fsT.Close()
        brT.Close()
        M_CoordEpi = Nothing
        M_Mag = Nothing
        M_Frec = Nothing
        M_PCalculo = Nothing
    End Sub

    Public Sub PreparaEscTsunami(Kesce As Short)
        Dim i As Integer
        Dim kByte As Integer

        'Lee matriz con alturas de inundación
        kByte = 8 + 16 * M_NumEsc + 8 * M_NumPC + (Kesce - 1) * 4 * M_NumPC + 1
        fsT.Position = kByte - 1
        For i = 0 To M_NumPC - 1
            M_MaxH(i) = brT.ReadSingle
        Next

    End Sub

End Module
