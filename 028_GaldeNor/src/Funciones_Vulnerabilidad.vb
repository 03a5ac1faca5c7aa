Module Funciones_Vulnerabilidad
    ''' <summary>
    ''' Moments of the loss for one insured rubro: EP is the mean and VarP the variance, both in the
    ''' same units as the exposed value Exp.
    ''' </summary>
    Public Structure ParamProb
        Dim EP As Single 'Pérdida esperada debida al peligro
        Dim VarP As Single 'Varianza de la pérdida debida al peligro
        Dim Exp As Single 'Valor expuesto para el rubro debido al tipo de peligro
    End Structure

    ''' <summary>
    ''' Expected loss and variance of a flood for rubros 1 to 4 (building, contents and the two
    ''' consequential-loss rubros), with the total written to perbruta. Es_Precip selects rainfall
    ''' flooding with four height points; otherwise sea-level flooding with two points, where the
    ''' ground elevation Posicion.Z is also subtracted. The moments below read the water height as
    ''' lognormal with median EH and log standard deviation SigmaH.
    ''' </summary>
    Public Sub DañoInundacion(ByVal Edificio As modTiposComunes.DATOS_EDIFICIO, ByVal Vmax As Single, ByVal EH As Double, ByVal SigmaH As Double, ByRef perRubro As modTiposComunes.DIST_RUBRO, ByRef perbruta As modTiposComunes.DIST_PERDIDA, ByVal TipoPoliza As Short, ByVal Es_Precip As Boolean, ByVal Inunda_Detalle As Boolean)
        Dim k1 As Single, k2 As Single, k3 As Single, i As Short
        'Variables utilizadas para calcular la submedia y subvarianza de la pérdida debida a la mach troncocónica del viento en el rubro
        Dim mj As Single 'Media y varianza normalizadas
        Dim Exp As Double
        Dim Elev As Single
        Dim EPd As ParamProb
        Dim h As Single, nummax As Integer
        Dim MediaVar() As Single, VectVar() As Single
        Dim NPelFun As Single
        Dim NumPisos As Integer, nh As Single
        Dim r As Short
        Dim VarP(), MuP() As Double
        Dim NumBloques As Short
        Dim vc1 As Single, vc2 As Single, vc3 As Single
        Dim DF As Single, FactMuro As Single
        Dim EPtR As Single, desvR As Single, ExpR As Single


        If Es_Precip = True Then
            NumBloques = 4
        Else
            NumBloques = 2
        End If

        ReDim VarP(NumBloques), MuP(NumBloques)
        ReDim MediaVar(NumBloques), VectVar(NumBloques)

        Dim w(NumBloques), Sigma(NumBloques) As Double
        Dim MedF(2), VarF(2), Pendiente(2), Desplante(2) As Double
        Dim EtaC As Double, EtaCuadrada As Double, EtaCubo As Double


        ' Uses 23, 25, 30 and 33 leave at once with zero loss and variance and the fifth field of
        ' perbruta set to 1, and perRubro is not touched for them. Uses 24, 26 to 29, 31 and 32
        ' average the damage over a single storey; all other uses average over NoPisos storeys.
        Select Case Edificio.UsoInmueble
            Case 23, 25, 30, 33 'Puente, cisterna - tanque, subestaciones eléctricas, alcantarilla
                perbruta.Llena(0, 0, 0, 0, 1, 0)
                Exit Sub
            Case 24, 26, 27, 28, 29, 31, 32
                nummax = 1
            Case Else
                nummax = Edificio.NoPisos
        End Select

        h = AlturaEntrepiso(Edificio)
        'Encontrando las constantes
        'Ajuste polinomial de la función de vulneabilidad
        Select Case Edificio.UsoInmueble

            ' Cubic damage curve k1·x³+k2·x²+k3·x in the water depth x, with one set of
            ' coefficients per use. A use with no case here keeps k1 to k3 at zero, so NPelFun
            ' becomes zero and the ratios mj below divide by it.
            Case 1, 3, 5, 24, 26 'Mampostería y maciza, Cajones y plataformas
                k1 = 0.2266 : k2 = -0.7256 : k3 = 1.0858

            Case 2, 4 'Madera y lámina
                k1 = -0.2391 : k2 = -0.3325 : k3 = 1.387

            Case 6, 8 'Fachadas uniformes, verticales y otras
                k1 = -0.7594 : k2 = 0.8538 : k3 = 0.6655

            Case 7, 9 'Cerramientos no metálicos ú otros
                k1 = 0.3484 : k2 = -1.4975 : k3 = 2.0773

            Case 11, 17 'Heladerías y refrigeradores
                k1 = -1.1563 : k2 = 1.5369 : k3 = 0.48

            Case 12, 18, 22, 27, 31 'dos o tres pisos de mampostería, macizo, mixto, marcos de acero y madera de muy buenas propiedades
                k1 = 0.275 : k2 = -0.98 : k3 = 1.355

            Case 13, 15, 19, 21, 29, 32 'tres o cuatro pisos de mampostería, macizo, mixto, marcos de acero y madera de muy buenas propiedades
                k1 = 0.325 : k2 = -1.195 : k3 = 1.6495

            Case 10, 14, 16, 20, 28 'Cuatro o más pisos de mampostería, macizo, mixto, marcos de acero y madera de muy buenas propiedades
                k1 = 0.375 : k2 = -1.3725 : k3 = 1.897

            Case 34 'Casetas
                k1 = -0.2976 : k2 = 0.7845 : k3 = 0.0004
        End Select

        'Parámetros para calcular el daño dado el nivel del mar
        'Parámetros para utilizar la función de vulnerabilidad diferente para cada piso del edificio

        k1 = k1 * 0.6 / (h ^ 3) : k2 = k2 * 0.6 / (h ^ 2) : k3 = k3 * 0.6 / h
        'funcion en el  entrepiso
        NPelFun = k1 * (h ^ 3) + k2 * (h ^ 2) + k3 * h
        ' After the rescaling by 0.6/hⁿ, the curve at depth x equals
        ' 0.6·(k1·(x/h)³+k2·(x/h)²+k3·(x/h)), so a full storey gives 0.6·(k1+k2+k3). For uses 1, 3
        ' and 5 this is 0.6·(0.2266−0.7256+1.0858) = 0.35208. The rounding to 9 decimals
        ' overwrites the unrounded value just computed. h must be nonzero for the rescaling.
        NPelFun = Math.Round(k1 * (h ^ 3) + k2 * (h ^ 2) + k3 * h, 9)

        'Calculo de las estadísticas del nivel del mar y las preciptaciones máximas.
        'Se pone en un arreglo para que se pueda tener más en el futuro

        EtaC = EH * Math.Exp(SigmaH ^ 2 / 2)
        ' Together with the line above, these are the raw lognormal moments for median EH and σ =
        ' SigmaH: E[H] = EH·e^(σ²/2), E[H²] = EH²·e^(2σ²) and E[H³] = EH³·e^(9σ²/2).
        EtaCuadrada = EH * EH * Math.Exp(2 * ((SigmaH) ^ 2))
        EtaCubo = EH * EH * EH * Math.Exp((9 / 2) * ((SigmaH) ^ 2))

        ' The three moments are reduced to two points. w(1) and w(2) are then used as water
        ' heights, and Sigma(1) and Sigma(2) as their weights, both handed to CombinaMedia.
        DosConc(EtaC, EtaCuadrada, EtaCubo, w(1), w(2), Sigma(1), Sigma(2))
        ' For rainfall, each point splits in two: one 0.05 lower with a third of its weight, and
        ' one 0.2 lower with two thirds of it. Since 1/3 + 2/3 = 1, the weights keep their total.
        ' Here MedF keeps the weights and VarF the heights.
        If Es_Precip Then
            MedF(1) = Sigma(1) : MedF(2) = Sigma(2)
            VarF(1) = w(1) : VarF(2) = w(2)
            Pendiente(1) = 0.3333333333 : Pendiente(2) = 0.6666666667
            Desplante(1) = 0.05 : Desplante(2) = 0.2
            w(1) = VarF(1) - Desplante(1) : w(2) = VarF(2) - Desplante(1)
            w(3) = VarF(1) - Desplante(2) : w(4) = VarF(2) - Desplante(2)
            Sigma(1) = MedF(1) * Pendiente(1) : Sigma(2) = MedF(2) * Pendiente(1)
            Sigma(3) = MedF(1) * Pendiente(2) : Sigma(4) = MedF(2) * Pendiente(2)
        End If

        ' A value of −999 marks an unknown Sobreelevacion, and a default is picked instead. Every
        ' metre of Elev is subtracted from the water height, so a larger Elev lowers the loss.
        If Edificio.Sobreelevacion = -999 Then
            If Es_Precip Then
                'La sobreelevacion no debe penalizar en este sentido
                Elev = 0.1
            Else
                If Edificio.PrimeraLineaMar = 1 Then
                    'La edificación está en al primera línea de mar.
                    Select Case Edificio.UsoInmueble
                        Case 2, 11, 17 'Madera y lámina, heladerías y refrigeradores
                            Elev = 1
                        Case 4
                            Elev = 1.5 'Lámina
                        Case 7 'Cerramientos no metálicos ú otros
                            Elev = 2
                        Case Else
                            Elev = 0
                    End Select
                Else
                    Elev = 0.1
                End If
            End If

        Else
            Elev = Edificio.Sobreelevacion
        End If

        'Determinando la altura de la mitad del predio respecto al nivel del mar, tomando en cuenta su altura sobre el nivel del mar
        'y su sobreelevación
        If Edificio.Piso = 0 Then
            ' Piso = 0 treats the whole building from the ground up. Rainfall heights are depths
            ' above the site, while sea-level heights also have the ground elevation Posicion.Z
            ' removed.
            If Es_Precip Then
                w(1) = w(1) - Elev
                w(2) = w(2) - Elev
                w(3) = w(3) - Elev
                w(4) = w(4) - Elev
            Else
                w(1) = w(1) - (Edificio.Posicion.Z + Elev)
                w(2) = w(2) - (Edificio.Posicion.Z + Elev)
            End If
        Else
            ' A given Piso starts h·(Piso−1) above the ground and is judged as a single storey,
            ' hence nummax = 1. For example, with h = 2.5 and Piso = 3, another 5 m is removed.
            If Es_Precip Then
                w(1) = w(1) - h * (Edificio.Piso - 1) - Elev
                w(2) = w(2) - h * (Edificio.Piso - 1) - Elev
                w(3) = w(3) - h * (Edificio.Piso - 1) - Elev
                w(4) = w(4) - h * (Edificio.Piso - 1) - Elev
            Else
                w(1) = w(1) - (Edificio.Posicion.Z + Elev + h * (Edificio.Piso - 1))
                w(2) = w(2) - (Edificio.Posicion.Z + Elev + h * (Edificio.Piso - 1))

            End If
            nummax = 1
        End If

        'Factor de castigo para varianza
        vc1 = 1.45
        ' With vc1 above, vc2 and vc3 scale the mean, variance and exposure of rubros 2, 3 and 4;
        ' FactMuro plays that role for rubro 1.
        vc2 = 1.25
        vc3 = 1.55

        If Es_Precip Then
            'No importa
            FactMuro = 1
        Else
            'Factores a aplicar por tipo de muro
            Select Case Edificio.MurosContencion
                ' A MurosContencion value outside 0 to 4 leaves FactMuro at zero, giving zero mean
                ' and variance for rubro 1.
                Case 0, 1 'Sin muros o cimentación
                    FactMuro = 1.0
                Case 2 'Mampostería
                    FactMuro = 1.1
                Case 3 'piedra
                    FactMuro = 1.2
                Case 4 'adobe
                    FactMuro = 1.3
            End Select
        End If

        ' NumPisos counts the storeys the water has reached, and nh is the depth inside the last
        ' one. With h = 2.5 and w = 6, NumPisos = 3 and nh = 1. For uses 1, 3 and 5 with nummax =
        ' 3, the average is (0.35208·2 + 0.19964)/3 ≈ 0.3013. A depth of zero or less gives no
        ' damage.
        For r = 1 To NumBloques
            If w(r) > 0 Then
                'Pasándolo de metros a pisos

                NumPisos = Int(w(r) / h) + 1
                'ALtura del predio con respecto al entrepiso que se encuentra
                nh = w(r) - h * (NumPisos - 1)

                'Calculando EP desde el piso uno para todas las distribuciones de probabilidad de la altura 

                'Cuando la función de vulnerabilidad lo amerite.
                If w(r) >= nummax * h Then
                    ' Once the water covers all nummax storeys, the average equals the damage of
                    ' one full storey.
                    MediaVar(r) = NPelFun
                Else
                    MediaVar(r) = (NPelFun * (NumPisos - 1) + k1 * (nh ^ 3) + k2 * (nh ^ 2) + k3 * nh) / nummax
                End If
                'Calculo del daño en el primer entrepiso, no se calcula EP ni VARP, solo la Media
                If w(r) >= h Then
                    ' VectVar is the damage of the first storey alone, capped at NPelFun once the
                    ' water reaches h.
                    VectVar(r) = NPelFun
                Else
                    VectVar(r) = k1 * (w(r) ^ 3) + k2 * (w(r) ^ 2) + k3 * w(r)
                End If
            Else
                MediaVar(r) = 0
                VectVar(r) = 0
            End If
        Next

        'Ciclo para calcular la pérdida bruta para cada rubro
        For i = 1 To 4
            ' Rubro 4 uses only the first-storey damage VectVar; rubros 1 to 3 use the storey
            ' average MediaVar.
            Select Case i
                Case 1
                    DF = FactMuro
                    Exp = Edificio.Equivalente.Asegurable * Edificio.PesoInm 'Pérdida esperada en el rubro asegurado de la edificación
                Case 2
                    DF = vc1
                    Exp = Edificio.Equivalente.Asegurable * Edificio.PesoCont 'Pérdida esperada en el rubro asegurado de los contenidos
                Case 3
                    DF = vc2
                    Exp = Edificio.Equivalente.Asegurable * Edificio.PesoConsec 'Pérdida esperada en el rubro asegurado de la perdida de consecuencias
                Case 4
                    DF = vc3
                    Exp = Edificio.Equivalente.Asegurable * Edificio.PesoConvenio 'Pérdida esperada en el rubro asegurado perdidas de consecuencia con convenio
            End Select
            For r = 1 To NumBloques
                If i = 4 Then
                    MuP(r) = VectVar(r) * Exp * DF  'Pérdida en primer entrepiso
                    mj = VectVar(r) / NPelFun

                Else
                    MuP(r) = MediaVar(r) * Exp * DF
                    mj = MediaVar(r) / NPelFun

                End If
                ' mj is the damage as a share of a full storey. The term 16·mj²·(1−mj)² is 0 at mj
                ' = 0 or 1 and peaks at 1 for mj = 0.5, so Vmax is the variance coefficient at
                ' half damage.
                VarP(r) = ((DF * NPelFun) ^ 2) * 16 * Vmax * (mj ^ 2) * ((1 - mj) ^ 2) * (Exp ^ 2)
            Next

            ' Negative mean and negative variance are set to zero separately, so a zero mean can
            ' keep a positive variance.
            EPd = CombinaMedia(NumBloques, MuP, VarP, Sigma)
            If EPd.EP < 0 Then
                EPd.EP = 0
            End If
            If EPd.VarP < 0 Then
                EPd.VarP = 0
            End If
            ' The reported exposure is Exp·NPelFun·DF, the loss with a full storey of water, not
            ' the insured value Exp.
            perRubro.rubro(i).Llena(EPd.EP, EPd.VarP, Math.Sqrt(EPd.VarP), Exp * NPelFun * DF, 0, 0)

            'Acumulando en EP, VarP
            EPtR = EPtR + EPd.EP
            ' Standard deviations are added, not variances, so the rubros count as fully
            ' correlated and the total variance is desvR². For example, deviations of 3 and 4 give
            ' 7 and a variance of 49, not 25.
            desvR = desvR + CSng(Math.Sqrt(EPd.VarP))
            ExpR = ExpR + CSng(Exp * NPelFun * DF)

        Next
        'Almacenando en EPTotal la pérdida total debido al tipo de peligro
        perbruta.Llena(EPtR, desvR ^ 2, desvR, ExpR, 0, 0)
    End Sub
    '''<summary>
    ''' Calcula la distribución de probabilidad del daño debido a VIENTO.
    '''</summary>
    '''<param name="Edificio">Datos del edificio que se desea analizar.</param>
    '''<param name="Vmax">Velocidad máxima del viento para el sitio del edificio.</param>
    '''<param name="VViento">Velocidad media del viento.</param>
    '''<param name="SigmaViento">Desviación estándar del viento.</param>
    '''<param name="perdrubro">Devuelve la pérdida esperada y la varianza por cada rubro asegurado.</param>
    '''<param name="perbruta">Devuelve la pérdida esperada y la varianza total.</param>
    Public Sub DañoViento(ByVal Edificio As modTiposComunes.DATOS_EDIFICIO, ByVal Vmax As Single, ByVal VViento As Single, ByVal SigmaViento As Single, ByRef perdrubro As modTiposComunes.DIST_RUBRO, ByRef perbruta As modTiposComunes.DIST_PERDIDA, ByVal TipoPoliza As Short)
        Dim DeltaViento As Double, xiViento As Double
        Dim cprim As Short, i As Short, ss1 As Double, ss2 As Double, ss3 As Double
        Dim xxiSV(), sv1(), sv2(), sv3(), xxSV(), xxSV2() As Double
        Dim EPd As ParamProb
        Dim Exp As Double
        Dim EPtotal As Double, DesvTotal As Double, ExpTotal As Double
        Dim FuncionVulnera As Short
        Dim Alpha, Beta As Single
        Dim FactCastigo As Double
        Dim VecSog() As Double
        Dim NumBloques As Short = 2

        'NumBloques = bloques que tomamos para aplicar la Simpson.

        ReDim xxiSV(NumBloques), sv1(NumBloques), sv2(NumBloques), sv3(NumBloques), xxSV(NumBloques), xxSV2(NumBloques)

        FuncionVulnera = TipoDeFuncion(Edificio)
        'ENCONTRANDO EL FACTOR DE VULNERABILIDAD
        FactoresVulnera(FuncionVulnera, Alpha, Beta)
        'Determinando los parámetros de la función de probabilidad
        DeltaViento = (VViento / SigmaViento) ^ 2
        ' Gamma parameters from the mean and standard deviation: shape DeltaViento = (V/σ)² and
        ' rate xiViento = DeltaViento/V, so the mean is V and the variance σ². SigmaViento and
        ' VViento must be nonzero.
        xiViento = DeltaViento / VViento
        'Espacio muestral [VV, VV+WW/xii*VV]
        ss1 = VViento
        ' The raw gamma moments follow the recursion E[Xⁿ⁺¹] = E[Xⁿ]·(shape+n)/rate. For V = 40
        ' and σ = 10, the shape is 16, the rate 0.4, and ss2 = 40·17/0.4 = 1700 = 40² + 10².
        ss2 = ss1 * (DeltaViento + 1) / xiViento
        ss3 = ss2 * (DeltaViento + 2) / xiViento
        ' As for flooding, sv1 receives two wind speeds and sv2 their weights for CombinaMedia.
        DosConc(ss1, ss2, ss3, sv1(1), sv1(2), sv2(1), sv2(2))

        'Puntualizando los parámetros de la función de probabilidad 
        Dim delta As Single, xi As Single, Nu As Single
        Dim PoliRub As Single

        'Castigos por las características de la edificación
        If Edificio.UsoInmueble < 23 Then
            ' Only uses below 23 get the building-feature factor; other uses keep 1.
            CastigosViento(Edificio, FactCastigo)
        Else
            FactCastigo = 1
        End If

        'Factores por rubro
        Select Case Edificio.UsoInmueble
            ' Rubro multipliers: delta applies to rubro 2, xi to rubro 3 and Nu to rubro 4, while
            ' rubro 1 uses 1. Only delta varies by use.
            Case 12, 18
                delta = 0.5 : xi = 1.54 : Nu = 2
            Case 14, 20
                delta = 2 : xi = 1.54 : Nu = 2
            Case Else
                delta = 1.33 : xi = 1.54 : Nu = 2
        End Select

        ReDim VecSog(NumBloques)

        For i = 1 To NumBloques
            ' The damage 1 − 0.5^((v/Alpha)^Beta) equals 0.5 exactly at v = Alpha, so Alpha is the
            ' speed of half damage. Speeds up to 1 give no damage. Alpha must be nonzero, which
            ' needs a matched case in FactoresVulnera.
            If sv1(i) <= 1 Then
                VecSog(i) = 0
            Else
                VecSog(i) = 1 - (0.5) ^ ((sv1(i) / Alpha) ^ Beta)
                VecSog(i) = VecSog(i) * FactCastigo
            End If
        Next

        'Calculando la probabilidad de daño debida al VIENTO
        ReDim xxiSV(NumBloques), xxSV(NumBloques)
        EPtotal = 0
        DesvTotal = 0
        ExpTotal = 0

        ''''Para el cálculo de la prima por rubro
        For cprim = 1 To 4

            Select Case cprim
                Case 1
                    PoliRub = 1.0
                    Exp = Edificio.Equivalente.Asegurable * Edificio.PesoInm
                Case 2
                    PoliRub = delta
                    Exp = Edificio.Equivalente.Asegurable * Edificio.PesoCont
                Case 3
                    PoliRub = xi
                    Exp = Edificio.Equivalente.Asegurable * Edificio.PesoConsec
                Case 4
                    PoliRub = Nu
                    Exp = Edificio.Equivalente.Asegurable * Edificio.PesoConvenio
            End Select

            For i = 1 To NumBloques
                ' Zero damage gives zero mean and variance. Otherwise the damage is
                ' VecSog·PoliRub, and its variance uses the same 16·x²·(1−x)² shape as in
                ' flooding.
                If VecSog(i) = 0 Then
                    xxiSV(i) = 0
                    xxSV(i) = 0
                Else
                    xxSV2(i) = VecSog(i) * PoliRub
                    xxiSV(i) = xxSV2(i) * Exp
                    xxSV(i) = 16 * Vmax * (xxSV2(i) ^ 2) * ((1 - xxSV2(i)) ^ 2) * (Exp ^ 2)
                End If
            Next

            'Pérdida y dispersión esperada debido al viento para el rubro 
            EPd = CombinaMedia(NumBloques, xxiSV, xxSV, sv2)
            ' Unlike flooding, a mean of zero or less also sets the variance to zero.
            If EPd.EP <= 0 Then
                EPd.EP = 0
                EPd.VarP = 0
            End If

            'Desviación estándar
            perdrubro.rubro(cprim).Llena(EPd.EP, EPd.VarP, Math.Sqrt(EPd.VarP), Exp, 0, 0)

            'Acumulando las pérdidas por rubro para obtener pérdida esperada debido al viento
            EPtotal = EPtotal + EPd.EP
            ' Here the exposure is Exp itself. Standard deviations add across rubros as in
            ' DañoInundacion, so the variance passed to perbruta is DesvTotal².
            DesvTotal = DesvTotal + CSng(Math.Sqrt(EPd.VarP))
            ExpTotal = ExpTotal + Exp

        Next

        perbruta.Llena(EPtotal, DesvTotal ^ 2, DesvTotal, ExpTotal, 0, 0)
    End Sub
    ''' <summary>
    ''' Picks the wind vulnerability curve for FactoresVulnera. Uses 1 to 9 take curve 1 up to three
    ''' storeys and curve 3 above that; uses 23 to 33 map to themselves. Uses 26 and 34, and any
    ''' unmatched value, return 0, which FactoresVulnera has no case for.
    ''' </summary>
    Public Function TipoDeFuncion(ByVal Edificio As modTiposComunes.DATOS_EDIFICIO) As Short
        Select Case Edificio.UsoInmueble
            Case 1
                If Edificio.NoPisos <= 3 Then TipoDeFuncion = 1 Else TipoDeFuncion = 3
            Case 2
                If Edificio.NoPisos <= 3 Then TipoDeFuncion = 1 Else TipoDeFuncion = 3
            Case 3
                If Edificio.NoPisos <= 3 Then TipoDeFuncion = 1 Else TipoDeFuncion = 3
            Case 4
                If Edificio.NoPisos <= 3 Then TipoDeFuncion = 1 Else TipoDeFuncion = 3
            Case 5
                If Edificio.NoPisos <= 3 Then TipoDeFuncion = 1 Else TipoDeFuncion = 3
            Case 6
                If Edificio.NoPisos <= 3 Then TipoDeFuncion = 1 Else TipoDeFuncion = 3
            Case 7
                If Edificio.NoPisos <= 3 Then TipoDeFuncion = 1 Else TipoDeFuncion = 3
            Case 8
                If Edificio.NoPisos <= 3 Then TipoDeFuncion = 1 Else TipoDeFuncion = 3
            Case 9
                If Edificio.NoPisos <= 3 Then TipoDeFuncion = 1 Else TipoDeFuncion = 3
            Case 10
                TipoDeFuncion = 7
            Case 11
                TipoDeFuncion = 7
            Case 12
                TipoDeFuncion = 7
            Case 13
                TipoDeFuncion = 7
            Case 14
                TipoDeFuncion = 7
            Case 15
                TipoDeFuncion = 6
            Case 16
                TipoDeFuncion = 5
            Case 17
                TipoDeFuncion = 5
            Case 18
                TipoDeFuncion = 5
            Case 19
                TipoDeFuncion = 5
            Case 20
                TipoDeFuncion = 5
            Case 21
                TipoDeFuncion = 4
            Case 22
                TipoDeFuncion = 8
            Case 23
                TipoDeFuncion = 23
            Case 24
                TipoDeFuncion = 24
            Case 25
                TipoDeFuncion = 25
            Case 27
                TipoDeFuncion = 27
            Case 28
                TipoDeFuncion = 28
            Case 29
                TipoDeFuncion = 29
            Case 30
                TipoDeFuncion = 30
            Case 31
                TipoDeFuncion = 31
            Case 32
                TipoDeFuncion = 32
            Case 33
                TipoDeFuncion = 33
        End Select
    End Function
    ''' <summary>
    ''' Storey height in metres, used as h for flood depth and as building height in
    ''' FactorRugosidadAltura. Unmatched uses return 0, and DañoInundacion divides by h.
    ''' </summary>
    Public Function AlturaEntrepiso(ByVal Edificio As modTiposComunes.DATOS_EDIFICIO) As Single
        Select Case Edificio.UsoInmueble
            Case 1
                If Edificio.NoPisos <= 3 Then AlturaEntrepiso = 2.5 Else AlturaEntrepiso = 3
            Case 2
                If Edificio.NoPisos <= 3 Then AlturaEntrepiso = 2.5 Else AlturaEntrepiso = 3
            Case 3
                If Edificio.NoPisos <= 3 Then AlturaEntrepiso = 2.5 Else AlturaEntrepiso = 3
            Case 4
                If Edificio.NoPisos <= 3 Then AlturaEntrepiso = 2.5 Else AlturaEntrepiso = 3
            Case 5
                If Edificio.NoPisos <= 3 Then AlturaEntrepiso = 2.5 Else AlturaEntrepiso = 3
            Case 6
                If Edificio.NoPisos <= 3 Then AlturaEntrepiso = 2.5 Else AlturaEntrepiso = 3.1
            Case 7
                If Edificio.NoPisos <= 3 Then AlturaEntrepiso = 2.5 Else AlturaEntrepiso = 3.1
            Case 8
                If Edificio.NoPisos <= 3 Then AlturaEntrepiso = 2.5 Else AlturaEntrepiso = 3
            Case 9
                If Edificio.NoPisos <= 3 Then AlturaEntrepiso = 2.5 Else AlturaEntrepiso = 3
            Case 10
                AlturaEntrepiso = 6
            Case 11
                AlturaEntrepiso = 6
            Case 12
                AlturaEntrepiso = 6
            Case 13
                AlturaEntrepiso = 6
            Case 14
                AlturaEntrepiso = 6
            Case 15
                AlturaEntrepiso = 6
            Case 16
                AlturaEntrepiso = 6
            Case 17
                AlturaEntrepiso = 6
            Case 18
                AlturaEntrepiso = 6
            Case 19
                AlturaEntrepiso = 6
            Case 20
                AlturaEntrepiso = 6
            Case 21
                AlturaEntrepiso = 6
            Case 22
                AlturaEntrepiso = 9
            Case 23
                AlturaEntrepiso = 15
            Case 24
                AlturaEntrepiso = 1
            Case 25
                AlturaEntrepiso = 8
            Case 26
                AlturaEntrepiso = 0.5
            Case 27
                AlturaEntrepiso = 18
            Case 28
                AlturaEntrepiso = 3
            Case 29
                AlturaEntrepiso = 3
            Case 30
                AlturaEntrepiso = 5
            Case 31
                AlturaEntrepiso = 6
            Case 32
                AlturaEntrepiso = 8
            Case 33
                AlturaEntrepiso = 3
            Case 34
                AlturaEntrepiso = 1.5
        End Select

    End Function
    ''' <summary>
    ''' Power-law height factor 1.56·(z/h)^alfa, where z is two thirds of the building height, held
    ''' at 10 from below and giving 1.56 from the gradient height h up. For FR = 1 and three storeys
    ''' of 2.5 m, z = 5, so the result is 1.56·(10/245)^0.099 ≈ 1.14. An FR outside 1 to 4 leaves
    ''' alfa and h at 0, and every branch then returns 1.56.
    ''' </summary>
    Public Function FactorRugosidadAltura(ByVal Edificio As modTiposComunes.DATOS_EDIFICIO) As Single
        'Determina la magnitud del efecto de la variación de altura en el viento
        '0.099<alfa<0.17
        '245m<h<455
        Dim alfa As Single
        Dim h As Short
        Select Case Edificio.Posicion.FR 'Arboles
            Case 1
                alfa = 0.099 : h = 245
            Case 2
                alfa = 0.128 : h = 315
            Case 3
                alfa = 0.156 : h = 390
            Case 4
                alfa = 0.17 : h = 455
        End Select

        Dim HeditKm As Single, FR As Single
        Dim NumPisos As Byte
        ' NumPisos is a Byte, so NoPisos above 255 raises an overflow. Uses 23 and up count a
        ' single storey.
        If Edificio.UsoInmueble < 23 Then
            NumPisos = Edificio.NoPisos
        Else
            NumPisos = 1
        End If
        HeditKm = (2 / 3) * (AlturaEntrepiso(Edificio) * NumPisos)

        Select Case HeditKm
            Case Is <= 10
                FR = 1.56 * ((10 / h) ^ alfa)
            Case Is < h
                FR = 1.56 * ((HeditKm / h) ^ alfa)
            Case Else
                FR = 1.56
        End Select

        Return FR
    End Function
    ''' <summary>
    ''' Starts at 1 and adds the feature adjustments below; unmatched codes add nothing. The
    ''' rounding clears floating-point residue before the clamps. The listed codes sum to between
    ''' 0.41 and 1.88, so only the 0.8 floor can bind.
    ''' </summary>
    Public Sub CastigosViento(ByVal Edificio As modTiposComunes.DATOS_EDIFICIO, ByRef Castigo As Double)

        'Los castigos de viento de Impact: Tipo de Cubierta
        Castigo = 1

        Select Case Edificio.TipoCubierta
            Case 1 '0=No se sabe
                Castigo = Castigo + 0.0
            Case 2 '1=Plana (cubierta pesada)
                Castigo = Castigo + 0.05
            Case 3 '2=Acanalada
                Castigo = Castigo + 0.0
            Case 4 '3=Adosada en cara de fachada
                Castigo = Castigo - 0.05
        End Select

        'Los castigos de viento de Impact: Forma de Cubierta
        If Edificio.TipoCubierta <> 1 Then
            ' Roof shape counts only when TipoCubierta is not 1.
            Select Case Edificio.FormaCubierta
                Case 1 '1=A dos águas
                    Castigo = Castigo + 0.05
                Case 2 '2=Al cuatro águas
                    Castigo = Castigo + 0.0
                Case 3 '2=Transversal
                    Castigo = Castigo - 0.05
                Case 4 '4=Ovalada Media Caña
                    Castigo = Castigo + 0.03
                Case 5 '2=Sheding
                    Castigo = Castigo + 0.02
            End Select
        Else
            Castigo = Castigo + 0.0
        End If

        'Los castigos de viento de Impact: Irregularidad en Planta
        Select Case Edificio.IrrePlanta
            Case 1 '1=Talud rehundido con soporte central o similar
                Castigo = Castigo - 0.03
            Case 2 '2=Estructura tipo cajón
                Castigo = Castigo + 0.0
            Case 3 '3=Desfasada
                Castigo = Castigo + 0.1
        End Select

        'Los castigos de viento de Impact: Objetos Enfrente
        If Edificio.ObjetosCerca = 1 Then
            ' For ObjetosCerca and Azotea, any value other than 1, zero included, takes off 0.05.
            Castigo = Castigo + 0.0 '1 = (No)
        Else
            Castigo = Castigo - 0.05
        End If

        'Los castigos de viento de Impact: Tipo de Azotea
        If Edificio.Azotea = 1 Then
            Castigo = Castigo + 0.0 '1 = Regar
        Else
            Castigo = Castigo - 0.05
        End If

        'Los castigos de viento de Impact: Tamaño de Cristal
        Select Case Edificio.TamañoCristal
            Case 1 '1=Pequeño (1 m2)
                Castigo = Castigo - 0.05
            Case 2 '2=Mediano de 1 a 1.5 m2
                Castigo = Castigo + 0.0
            Case 3 '3=Grande mayo a 1.5 m2
                Castigo = Castigo + 0.1
        End Select

        'Los castigos de viento de Impact: Tipo de Ventana
        Select Case Edificio.TipoVentanas
            Case 1
                Castigo = Castigo - 0.08
            Case 2
                Castigo = Castigo + 0.0
            Case 3
                Castigo = Castigo + 0.1
        End Select

        'Los castigos de viento de Impact: Tipo de Domos
        Select Case Edificio.TipoDomos
            Case 1
                Castigo = Castigo + 0.0
            Case 2
                Castigo = Castigo + 0.03
            Case 3
                Castigo = Castigo + 0.05
            Case 4
                Castigo = Castigo + 0.1
        End Select

        'Los castigos de viento de Impact: Soportes de Ventanas
        Select Case Edificio.SoporteVentana
            Case 1 '1 = Muy ligero
                Castigo = Castigo + 0.08
            Case 2 '2 = Medianamente ligero
                Castigo = Castigo + 0.0
            Case 3 '3 = Robusto
                Castigo = Castigo - 0.05
        End Select

        'Los castigos de viento de Impact: Porcentaje Cristal Fachada
        Select Case Edificio.PorcCristalFachada
            Case 1
                Castigo = Castigo - 0.08
            Case 2
                Castigo = Castigo + 0.0
            Case 3
                Castigo = Castigo + 0.1
        End Select

        'Los castigos de viento de Impact: % de Otro Material
        Select Case Edificio.PorcentajeDomos
            Case 1
                Castigo = Castigo - 0.05
            Case 2
                Castigo = Castigo + 0.0
            Case 3
                Castigo = Castigo + 0.05
            Case 4
                Castigo = Castigo + 0.1
        End Select

        'Los castigos de viento de Impact: Porcentaje de otros en Fachada
        Select Case Edificio.PorcOtrosFachada
            Case 1
                Castigo = Castigo - 0.05
            Case 2
                Castigo = Castigo + 0.0
            Case 3
                Castigo = Castigo + 0.05
            Case 4
                Castigo = Castigo + 0.1
        End Select

        Castigo = Math.Round(Castigo, 5)

        'Aplicando un tope de 20% a la disminución y 100% al incremento
        If Castigo < 0.8 Then Castigo = 0.8
        If Castigo > 2 Then Castigo = 2

    End Sub

    ''' <summary>
    ''' Sets the wind curve parameters: GammaBar is the speed of half damage, and Ro = 3 in every
    ''' case. An unmatched FuncionVulnera leaves both arguments as the caller passed them.
    ''' </summary>
    Public Sub FactoresVulnera(ByVal FuncionVulnera As Short, ByRef GammaBar As Single, ByRef Ro As Single)
        Select Case FuncionVulnera
            Case 1
                GammaBar = 470
                Ro = 3
            Case 2
                GammaBar = 430
                Ro = 3
            Case 3 '455
                GammaBar = 455
                Ro = 3
            Case 4 '350
                GammaBar = 350
                Ro = 3
            Case 5
                GammaBar = 400
                Ro = 3
            Case 6
                GammaBar = 410
                Ro = 3
            Case 7 '445
                GammaBar = 445
                Ro = 3
            Case 8
                GammaBar = 310
                Ro = 3
            Case 23 'Puente
                GammaBar = 250
                Ro = 3
            Case 24 'cisterna, tanques
                GammaBar = 600
                Ro = 3
            Case 25 ' subestaciones eléctricas
                GammaBar = 160
                Ro = 3
            Case 27 'capilla
                GammaBar = 330
                Ro = 3
            Case 28 'invernadero
                GammaBar = 140
                Ro = 3
            Case 29 'albergue
                GammaBar = 335
                Ro = 3
            Case 30 'lienzos de charro
                GammaBar = 125
                Ro = 3
            Case 31 'mercado
                GammaBar = 280
                Ro = 3
            Case 32 ' teatro
                GammaBar = 220
                Ro = 3
            Case 33 'Alcantarilla
                GammaBar = 340
                Ro = 3
        End Select
    End Sub
End Module
