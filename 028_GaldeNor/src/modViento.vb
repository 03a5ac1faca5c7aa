Imports GaldeNor.Funciones_Vulnerabilidad

Module modViento

    'Variables locales
    ' Datos de cada escenario del catálogo
    Private M_Cabeza_E As Tipo_MALLA

    Private M_EV(,) As Short
    Private M_DesvV(,) As Short

    'Archivos
    Private fsV As System.IO.FileStream
    Private brV As System.IO.BinaryReader
    Public Sub CalPerViento(Edificio As modTiposComunes.DATOS_EDIFICIO, Kesce As Integer, perdrubro As modTiposComunes.DIST_RUBRO, ByRef perbruta As modTiposComunes.DIST_PERDIDA, TipoPoliza As Short)
        Dim normal, Desv, RugByDev As Single
        Dim Ix, Jx As Short
        Dim MaxRD, Sigma_R As Single

        MaxRD = 3.0F    'Máxima razón desviación estándar entre viento mínimo y viento máximo
        Sigma_R = 0.05 'Los 4 cuartiles deben sumar mas/menos 5% de la suma total

        'Revisa que el edificio esté en el área de la malla
        If Edificio.Posicion.X < M_Cabeza_E.Cabeza.Xlo Or Edificio.Posicion.X > M_Cabeza_E.Cabeza.Xhi Or Edificio.Posicion.Y < M_Cabeza_E.Cabeza.Ylo Or Edificio.Posicion.Y > M_Cabeza_E.Cabeza.Yhi Or Edificio.UsoInmueble = 26 Or Edificio.UsoInmueble = 34 Then
            perbruta.Llena(0, 0, 0, 0, 1, 0)
            Return
        End If

        'Celda de la malla donde se encuentra el edificio
        Ix = Int((Edificio.Posicion.X - M_Cabeza_E.Cabeza.Xlo) / M_Cabeza_E.Dx)
        ' Dx is the spacing between Nx nodes, so Xhi falls on index Nx-1. With Xlo=0, Xhi=10,
        ' Nx=11, Dx is 1 and X=3.7 gives Ix=3.
        Jx = Int((Edificio.Posicion.Y - M_Cabeza_E.Cabeza.Ylo) / M_Cabeza_E.Dy)
        normal = M_EV(Ix, Jx)
        If normal <= 0.0 Or Edificio.UsoInmueble = 26 Then
            perbruta.Llena(0, 0, 0, 0, 1, 0)
            Return
        End If

        'Encuentra desviación estándar y razón entre normal y desviación estándar
        Desv = M_DesvV(Ix, Jx)
        ' A zero or negative deviation becomes 1% of the mean speed.
        If Desv <= 0.0 Then Desv = normal / 100.0F

        'Limita la desviación estándar
        RugByDev = Desv / normal
        ' Caps the deviation at three times the mean. With mean 40 and deviation 200 the ratio is
        ' 5, so the deviation becomes 120.
        If RugByDev > MaxRD Then Desv = MaxRD * normal

        ' An FE of 10 leaves both values unchanged.
        normal = normal * Edificio.Posicion.FE / 10.0F
        Desv = Desv * Edificio.Posicion.FE / 10.0F

        'Considera factor por rugosidad y altura (RMS 2005)
        Dim FRFA As Single = FactorRugosidadAltura(Edificio)
        normal *= FRFA
        Desv *= FRFA

        'Considera factor por hidrodinamica
        Dim hidro As Single = 0.8 + 0.2 * Math.Exp(-(Edificio.Posicion.Z / 600.0F) ^ 2)
        normal *= hidro
        Desv *= hidro

        'Calcula daño
        DañoViento(Edificio, Sigma_R, normal, Desv, perdrubro, perbruta, TipoPoliza)
    End Sub

    Public Sub iniciaViento(ByRef Escenarios As modTiposComunes.RES_PEL, TipoCorrida As Integer)
        Dim i, NumEsc As Integer
        Dim Basename As String

        If TipoCorrida = 0 Then
            Basename = System.IO.Path.Combine(systemPath, "System", "ERNVED.CAF")

            fsV = New System.IO.FileStream(Basename, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
            brV = New System.IO.BinaryReader(fsV)
            NumEsc = brV.ReadInt32
            Escenarios.NESC = NumEsc

            'Asigna frecuencia a cada escenario
            For i = 0 To 156
                ' The first 157 scenarios get 1/145 and the rest get 1/58.
                Escenarios.Frec(i + 1) = 1.0 / 145.0
            Next
            For i = 157 To NumEsc - 1
                Escenarios.Frec(i + 1) = 1.0 / 58.0
            Next
        Else
        End If
    End Sub
    Public Sub CierraViento()
        brV.Close()
        fsV.Close()
    End Sub
    Public Sub PreparaEscViento(Kesce As Short, TipoCorrida As Integer)
        Dim i As Integer
        Dim M_Cabeza As Head_Surfer

        If TipoCorrida = 0 Then
            'Lee cabeza de la malla y la matriz de velocidades E/W
            M_Cabeza_E.Cabeza.ID1 = brV.ReadByte
            M_Cabeza_E.Cabeza.ID2 = brV.ReadByte
            M_Cabeza_E.Cabeza.ID3 = brV.ReadByte
            M_Cabeza_E.Cabeza.ID4 = brV.ReadByte
            M_Cabeza_E.Cabeza.Nx = brV.ReadInt16
            M_Cabeza_E.Cabeza.Ny = brV.ReadInt16
            M_Cabeza_E.Cabeza.Xlo = brV.ReadDouble
            M_Cabeza_E.Cabeza.Xhi = brV.ReadDouble
            M_Cabeza_E.Cabeza.Ylo = brV.ReadDouble
            M_Cabeza_E.Cabeza.Yhi = brV.ReadDouble
            M_Cabeza_E.Cabeza.Zlo = brV.ReadDouble
            M_Cabeza_E.Cabeza.Zhi = brV.ReadDouble
            M_Cabeza_E.Dx = (M_Cabeza_E.Cabeza.Xhi - M_Cabeza_E.Cabeza.Xlo) / (M_Cabeza_E.Cabeza.Nx - 1)
            M_Cabeza_E.Dy = (M_Cabeza_E.Cabeza.Yhi - M_Cabeza_E.Cabeza.Ylo) / (M_Cabeza_E.Cabeza.Ny - 1)
            M_Cabeza_E.Archivo = ""

            ' Sizing the array first lets the loop read exactly Nx*Ny values.
            ReDim M_EV(M_Cabeza_E.Cabeza.Nx - 1, M_Cabeza_E.Cabeza.Ny - 1)
            LeeMallaV(M_EV)

            'Lee desviaciones estándar
            M_Cabeza.ID1 = brV.ReadByte
            M_Cabeza.ID2 = brV.ReadByte
            M_Cabeza.ID3 = brV.ReadByte
            M_Cabeza.ID4 = brV.ReadByte
            M_Cabeza.Nx = brV.ReadInt16
            M_Cabeza.Ny = brV.ReadInt16
            M_Cabeza.Xlo = brV.ReadDouble
            M_Cabeza.Xhi = brV.ReadDouble
            M_Cabeza.Ylo = brV.ReadDouble
            M_Cabeza.Yhi = brV.ReadDouble
            M_Cabeza.Zlo = brV.ReadDouble
            M_Cabeza.Zhi = brV.ReadDouble
            ReDim M_DesvV(M_Cabeza_E.Cabeza.Nx - 1, M_Cabeza_E.Cabeza.Ny - 1)
            LeeMallaV(M_DesvV)
        Else
        End If

    End Sub

    Private Sub LeeMallaV(ByRef Malla(,) As Short)
        For j As Integer = 0 To Malla.GetUpperBound(1)
            For i As Integer = 0 To Malla.GetUpperBound(0)
                Malla(i, j) = brV.ReadInt16
            Next
        Next
    End Sub

End Module
