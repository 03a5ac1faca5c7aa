Module modMarea

    Dim M_kE As Integer
    Dim M_CoordEpi() As Punto
    Dim M_NumEsc As Integer, M_NumPC As Integer, M_Mag() As Single, M_Frec() As Single
    Dim M_PCalculo() As Punto
    Dim M_MaxH() As Single, M_Var() As Single

    Dim Vulnera As ParamProb, X_ant As Single, Y_ant As Single, R_ant As Single, Kmin_ant As Integer
    Dim fsM As IO.FileStream, brM As IO.BinaryReader

    Public Sub CalPerMarea(Edificio As DATOS_EDIFICIO, Kesce As Integer, perRubro As DIST_RUBRO, ByRef perbruta As DIST_PERDIDA, TipoPoliza As Short)
        Dim MinD As Double, D As Double, Kmin As Integer, p As Integer
        Dim H As Single, NDP As Integer
        Dim Pdp As Double, Ddp As Double = 0,
            Hdp As Double

        H = 0.05   'NIVEL DE REFERENCIA PARA LA CREST DAMAGE FUNCTION
        ' Buildings above 15 in Z or marked as second line get the same fill as buildings far from
        ' the sea, before any search is made.
        If Edificio.Posicion.Z > 15 Or Edificio.PrimeraLineaMar = 2 Then
            'el edificio esta mas a 15 m de altura o es de 2a linea
            '==== primera linea 1; edificios mas alejados de la costa 2
            perbruta.Llena(0, 0, 0, 0, 1, 0)
            Exit Sub
        End If
        ' Only the last building's position is remembered, so the nearest-point search is skipped
        ' just for consecutive buildings at identical coordinates.
        If Edificio.Posicion.X = X_ant And Edificio.Posicion.Y = Y_ant Then
            'El edificio ya fue localizado.
            MinD = R_ant 'R_ant es la distancia al punto de calculo
            Kmin = Kmin_ant 'cual es el punto de calculo al que apunta el edificio
        Else
            MinD = 1.0E+20
            For p = 0 To M_NumPC - 1
                ' Plan distance only; Z plays no part in choosing the calculation point.
                D = Math.Sqrt((Edificio.Posicion.X - M_PCalculo(p).X) ^ 2 + (Edificio.Posicion.Y - M_PCalculo(p).Y) ^ 2)
                If D < MinD Then
                    MinD = D
                    Kmin = p
                End If
            Next
            X_ant = Edificio.Posicion.X
            Y_ant = Edificio.Posicion.Y
            R_ant = CSng(MinD)
            Kmin_ant = Kmin
        End If
        ' No surge loss when the nearest calculation point is 0.1 or more coordinate units away or
        ' its maximum height is 0.01 or less.
        If MinD >= 0.1 Or M_MaxH(Kmin) <= 0.01 Then
            '10 m es el radio de celda donde no se detecta mar  es 10m x 10m
            perbruta.Llena(0, 0, 0, 0, 1, 0)
            Exit Sub
        Else
            Hdp = Math.Sqrt(M_Var(Kmin))
            DañoInundacion(Edificio, H, M_MaxH(Kmin), Hdp, perRubro, perbruta, TipoPoliza, False, False)
        End If

    End Sub

    '===============================================================================================
    Public Sub iniciaMarea(ByRef Escenarios As RES_PEL, TipoCorrida As Integer)
        '===============================================================================================
        Dim FRec As String, k As Integer
        ' Only run type 0 opens the file, and PreparaEscMarea and CierraMarea use fsM and brM, so
        ' they need this branch to have run.
        If TipoCorrida = 0 Then
            FRec = IO.Path.Combine(systemPath, "System", "ERNMEV.CAF")
            fsM = New IO.FileStream(FRec, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            brM = New IO.BinaryReader(fsM)
            M_NumEsc = brM.ReadInt32()  'NUMERO DE ESCENARIOS EN EL ARCHIVO CONTENIDO DATOS
            Escenarios.NESC = M_NumEsc
            M_NumPC = brM.ReadInt32()   'NUMERO DE PUNTOS DE CALCULO.

            ' Frec is filled from index 1. Entries 1 to 157 get one fixed rate and entries from
            ' 158 on get the other.
            For k = 0 To 156    'HAY 157 ESCENARIOS CON UNA TASA DE EXCEDENCIA DE 1/147 POR AÑO
                Escenarios.Frec(k + 1) = 0.006802721088435374
            Next k
            For k = 157 To M_NumEsc - 1
                Escenarios.Frec(k + 1) = 0.017241379310344827
            Next k
            Array.Resize(M_MaxH, M_NumPC)
            Array.Resize(M_Var, M_NumPC)
            Array.Resize(M_PCalculo, M_NumPC)
            For k = 0 To M_NumPC - 1
                M_PCalculo(k).X = brM.ReadSingle()  'X
                M_PCalculo(k).Y = brM.ReadSingle()  'Y
            Next
        Else
            'sistema para  RH-eva
        End If

    End Sub
    '===========================================================================================================
    Public Sub CierraMarea()
        '================================================================================================
        brM.Close()
        fsM.Close()
        ' Only M_PCalculo is released here, while M_MaxH and M_Var keep the last scenario read.
        M_PCalculo = Nothing

    End Sub

    '============================================================================================================
    Public Sub PreparaEscMarea(Kesce As Short, TipoCorrida As Integer)
        '============================================================================================================
        Dim Nbytes As Integer, NbytesMax As Integer
        Dim k As Integer

        ' Layout is two Int32 counts, M_NumPC X/Y Single pairs, then one block of M_NumPC Single
        ' heights per scenario, with Kesce counted from 1. With 100 points and Kesce 3: 8 + 800 +
        ' 800 + 1 = 1609, so reading starts at byte 1608.
        Nbytes = 8 + 8 * M_NumPC + (Kesce - 1) * 4 * M_NumPC + 1

        fsM.Position = Nbytes - 1
        For k = 0 To M_NumPC - 1
            M_MaxH(k) = brM.ReadSingle()   'Profundidad del mar
        Next

        ' Variance blocks follow all M_NumEsc height blocks, in the same scenario order.
        NbytesMax = 8 + 8 * M_NumPC + M_NumEsc * 4 * M_NumPC + (Kesce - 1) * 4 * M_NumPC + 1
        fsM.Position = NbytesMax - 1
        For k = 0 To M_NumPC - 1
            M_Var(k) = brM.ReadSingle()   'Varianza de la profundidad del mar
        Next
    End Sub
End Module
