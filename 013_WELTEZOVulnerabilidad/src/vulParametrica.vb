Option Explicit On
Imports System.Math
Imports WELTEZO.Vulnerabilidad.vulParametrica
Imports WELTEZO.RandomFunctions
Imports R.ClasesVarias
Imports R.ClasesVarias.VulFactory
Imports Crisis.Geometry

''' <summary>
''' Clase estática que calcula el daño de acuerdo a la vulnerabilidad paramétrica, asumiendo una distribución beta de parámetros 2 y 5
''' </summary>
<Serializable()>
Public Class vulParametrica

    Private Shared Cs_DF_TipoSuelo1(,) As Single = {{0.065, 0.065, 0.078, 0.12}, {0.05, 0.05, 0.06, 0.08}}
    Private Shared Cs_DF_TipoSuelo2(,) As Single = {{0.078, 0.078, 0.104, 0.24}, {0.06, 0.06, 0.08, 0.16}}
    Private Shared Cs_DF_TipoSuelo3(,) As Single = {{0.078, 0.078, 0.13, 0.3}, {0.06, 0.06, 0.1, 0.2}}
    ''' <summary>
    ''' Rows are the use group chosen in CoeficienteSismicoMexico and columns are construction
    ''' periods 1 to 4. In every table the values never fall as the period rises, and row 0 is
    ''' never below row 1.
    ''' </summary>
    Private Shared Cs_OTR_ZonaSismica1(,) As Single = {{0.03, 0.036, 0.039, 0.06}, {0.03, 0.03, 0.03, 0.04}}
    Private Shared Cs_OTR_ZonaSismica2(,) As Single = {{0.05, 0.06, 0.065, 0.113}, {0.05, 0.05, 0.05, 0.075}}
    Private Shared Cs_OTR_ZonaSismica3(,) As Single = {{0.05, 0.072, 0.0975, 0.24}, {0.05, 0.06, 0.075, 0.16}}
    Private Shared Cs_OTR_ZonaSismica4(,) As Single = {{0.1, 0.144, 0.182, 0.323}, {0.1, 0.12, 0.14, 0.215}}

    ''' <summary>
    ''' Nombres
    ''' </summary>
    ''' <remarks>Para uso en los combos</remarks>
    Public Shared Nombre As String() = {"Nothing", "Almacén", "Banco", "Biblioteca", "Central de Comunicaciones",
        "Central Eléctrica", "Centro Comercial", "Comercio", "Depósito de Sustancias Explosivas", "Depósito de Sustancias Inflamables",
        "Depósito de Sustancias Tóxicas", "Escuela", "Estacionamiento", "Fábrica", "Funeraria", "Hangar",
        "Hospital", "Hotel", "Industria", "Laboratorio", "Librería", "Museo",
        "Oficina Gubernamental", "Oficina Privada", "Restaurante", "Servicios de Emergencia", "Terminal de Transporte",
        "Tienda de Departamentos", "Vivienda", "Otro", "Gasolineras"}

    ''' <summary>
    ''' Parámetro p (Curva beta)
    ''' </summary>
    ''' <remarks>Para nada, cambiar en codigo</remarks>
    Public Shared p As Single() = {0, 4.4716, 3.1431, 3.9813, 3.8654, 3.8654, 2.4947, 2.6698, 3.3977, 3.77, 3.77, 3.4121, 3.2229, 3.3516, 2.6698, 3.2229, 4.6951, 2.5694, 3.3516, 3.3516, 3.4611,
                                   2.4947, 3.1431, 3.0484, 2.5776, 4.6951, 2.7323, 2.8359, 2.7291, 3.3516, 3.3977}


    ''' <summary>
    ''' Dmax
    ''' </summary>
    ''' <remarks>Para nada, cambiar en codigo. Uses 9 and 10 take Dmax 0.7 and Ys 4.5055, like the
    ''' other uses (Dmax below 1, Ys between 3.6 and 7).</remarks>
    Public Shared Dmax As Single() = {0, 0.58, 0.56, 0.4, 0.2, 0.2, 0.29, 0.32, 0.16, 0.7, 0.7, 0.44, 0.01, 0.57, 0.32, 0.01, 0.29, 0.68, 0.57, 0.57, 0.24, 0.29, 0.56, 0.57, 0.21,
                                      0.29, 0.2, 0.28, 0.32, 0.57, 0.16}

    ''' <summary>
    ''' Parámetro Ys
    ''' </summary>
    ''' <remarks>Para nada, cambiar en codigo</remarks>
    Public Shared Ys As Single() = {0, 3.7, 5.13, 4.24, 4.13, 4.13, 3.69, 3.81, 6.98, 4.5055, 4.5055, 5.13, 5.96, 6.94, 3.81, 5.96, 3.67, 5.45, 6.94, 6.94, 4.13, 3.69, 5.13, 5.21, 3.8, 3.67, 6.39, 3.67,
                                    5.17, 6.94, 6.98}

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks>Debe ser privado, solo existe el public para compatibilidad con el serializador xml</remarks>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Calcula el daño en los contenidos para la vulnerabilidad paramétrica (generic scheme)
    ''' </summary>
    ''' <param name="Uso">Numero de uso</param>
    ''' <param name="Sa">Espectro de pseudo-aceleraciones a la frecuecia natural del edificio</param>
    ''' <param name="Npisos">Número de pisos</param>
    ''' <returns>Daño en contenidos</returns>
    Public Shared Function DañoContenidos(ByVal Uso As Integer, ByVal Sa As Double, ByVal Npisos As Integer) As VariableAleatoria

        Dim COntDAmx = New VariableAleatoria(TipoDistribucion.Beta)
        ' Theta changes slowly with floor count: 1.1042 for one floor and about 1.094 for ten.
        Dim Theta As Double = 1.1042 * Npisos ^ (-0.0041)
        ' Uso indexes the parallel arrays p, Dmax and Ys, which line up with Nombre (0 to 30).
        ' Index 0 holds zeros, so Ys(0) divides by zero and the dispersion comes out NaN.
        Dim muV As Double = ((Sa / 100 / Ys(Uso)) ^ p(Uso)) * Theta * Theta
        Dim VDen As Single = 0.03

        ' muV 0 gives 0 and muV 1 gives half of Dmax; larger values approach Dmax.
        COntDAmx.Central = (1 - 0.5 ^ muV) * Dmax(Uso)
        ' This equals 4*Sqrt(0.03)*C*(Dmax - C)/Dmax, which peaks at about 0.173*Dmax when C =
        ' Dmax/2.
        COntDAmx.Dispersion = Math.Sqrt(16 * VDen * (COntDAmx.Central ^ 2) * ((Dmax(Uso) - COntDAmx.Central) ^ 2) * (1 / (Dmax(Uso) ^ 2)))

        Return COntDAmx

    End Function

    ''' <summary>
    ''' Calcula el daño en vidas humanas para la vulnerabilidad paramétrica (generic scheme)
    ''' </summary>
    ''' <param name="DañoEdificio">Daño físico en edificio</param>
    ''' <param name="FactAtrapados">Factor código por Percentaje de ocupantes atrapados por código</param>
    ''' <param name="FactFatalidad">Factor código de percentage of trapped por fatality</param>
    ''' <param name="a">Parámetro a de la expresión para el cálculo del factor que tiene en cuenta la falta de estructura. Código: TablaBەm()</param>
    ''' <param name="b">Parámetro b de la expresión para el cálculo del factor que tiene en cuenta la falta de estructura. Código: TablaBەm()</param>
    ''' <param name="Vmax">Máxima varianza posible. Coeficiente de variación asignado=0.5</param>
    ''' <returns>Daño en vidas humanas</returns>
    ''' <remarks>La nueva versión del RiskEditor (NO publicada todavía, ya está descrito en el documento) incluirá un nivel de retoncimiento en el factor de fatalidad asociado a la percepción del riesgo. Cuando esto se decida, se hará la modificación.</remarks>
    Public Shared Function Daño_VidasHumanas(ByVal DañoEdificio As Double, ByVal FactAtrapados As Single, ByVal FactFatalidad As Single, ByVal a As Single, ByVal b As Single, ByVal Vmax As Double) As VariableAleatoria

        Try

            Dim DañoVH = New VariableAleatoria(TipoDistribucion.Beta)

            Dim KP As Single

            If DañoEdificio < 0.9 Then
                ' Below 90% building damage KP is a times the damage percentage raised to b,
                ' so damage 0.5 uses 50^b. From 0.9 on it is fixed at 1. Nothing caps the
                ' power branch, so the step at 0.9 depends on a and b. KP is Single, so
                ' Central carries single precision.
                KP = a * (DañoEdificio * 100) ^ b
            Else
                KP = 1.0
            End If

            DañoVH.Central = FactAtrapados * FactFatalidad * KP
            DañoVH.Dispersion = DañoVH.Central * (1 - DañoVH.Central) * 4 * Math.Sqrt(Vmax)

            Return DañoVH

        Catch ex As Exception

            Throw New InvalidCastException("Daño_VidasHumanas. " & My.Resources.Mensajes.ErroCalculoDaño & vbNewLine & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Daño en las estructuras debido a Sismo para la vulnerabilidad paramétrica (generic scheme)
    ''' </summary>
    ''' <param name="ACEL">Aceleración máxima en cm/seg^2. Amáximo_sup=3.5*980.7</param>
    ''' <param name="PeriodoDeSitio">Período de sitio en segundos. Ts=0.1 Ts_Superior=4.0</param>
    ''' <param name="ZonaMicroSismo">Zona de Microsismicidad</param>
    ''' <param name="NoPisos">Número de pisos</param>
    ''' <param name="Cs">Coeficiente sísmico</param>
    ''' <param name="Periodo">Período del edificio</param>
    ''' <param name="modificador">Modificador de código</param>
    ''' <param name="h_entrepiso">Altura media de entrepiso en m. MínimadeEntrePiso=18</param>
    ''' <param name="Fi">Fi, parámetro que se usa para el cálculo de modificador y que depende del período y del coeficiente sísmico</param>
    ''' <param name="Vmax">Máxima varianza posible. Coeficiente de variación asignado=0.5</param>
    ''' <param name="Gbar">Factor Gbar para el cálculo de deriva máxima</param>
    ''' <param name="Alpha">Factor Alphapara el cálculo de deriva máxima</param>
    ''' <param name="B1B2">Array con los diferentes factores B1B2</param>
    ''' <param name="SR">Coeficiente de reducción por ductilidad</param>
    ''' <returns>Daño en el edificio</returns>
    Public Shared Function DañoSismoMexico(ByVal ACEL As Double, ByVal PeriodoDeSitio As Double, ByVal ZonaMicroSismo As String, ByVal NoPisos As Integer, ByVal Cs As Double, ByVal Periodo As Double, ByVal modificador As Double, ByVal h_entrepiso As Single, ByVal Fi As Double, ByVal Vmax As Double, ByVal Gbar As Double, ByVal Alpha As Double, ByVal B1B2 As Double, Optional ByVal SR As Single = 2.0) As VariableAleatoria

        Try

            Dim DañoE = New VariableAleatoria(TipoDistribucion.Beta)

            ' Zero acceleration returns the variable as constructed, without setting Central
            ' or Dispersion.
            If ACEL = 0 Then Return DañoE

            Dim E As Double
            Dim FIres As Double
            Dim BETA As Double
            Dim a1 As Double
            Dim a2 As Double
            Dim alpha1 As Double
            Dim alpha2 As Double
            Dim delta As Double
            Dim CR As Double
            Dim R As Double
            Dim S1 As Double
            'Cálculo del parámetro de resistencia
            Dim SY As Double = 981 * Cs * SR
            ' Below the yield acceleration SY the building is treated as elastic and FIres
            ' stays 1. Example: Cs 0.18 with the default SR 2 gives SY = 981*0.18*2 ≈ 353
            ' cm/s².
            If ACEL < SY Then
                FIres = 1.0
            Else
                E = ACEL / SY
                ' E is the ratio of acceleration to yield. At E = 1 this gives 1, which
                ' matches the elastic branch; Fi sets how fast the factor grows beyond yield.
                FIres = 1 + (E - 1) * Fi
                If PeriodoDeSitio < 0.8 Then
                    ' With Periodo near 0 this returns FIres unchanged. As Periodo grows the
                    ' exponential vanishes and FIres tends to 1, so the strength factor mainly
                    ' acts on stiff buildings. Example: FIres 2 and Periodo 0.5 give
                    ' Exp(-12*0.5*2^-0.8) ≈ 0.032, and the result is about 1.016.
                    FIres = 1 / (1 + (1 / FIres - 1) * Exp(-12 * Periodo * FIres ^ (-0.8)))
                Else
                    Select Case ZonaMicroSismo
                        Case "E", "F", "G", "H1", "H2"
                            ' Soft-soil zones with long site periods work from BETA, the ratio
                            ' of building period to site period. Each Exp(x - Exp(x)) term
                            ' peaks at x = 0 with value 1/e. The alpha1 term is therefore
                            ' centred at BETA = 1 and the delta term at BETA = 0.55. When
                            ' FIres is 1, a1, alpha1 and delta are all 0 and the result stays
                            ' 1.
                            BETA = Periodo / PeriodoDeSitio
                            a1 = 1 / FIres - 1
                            a2 = -5 * BETA / FIres
                            alpha1 = -3.3 * (FIres - 1) / FIres
                            alpha2 = -11 / FIres * (BETA - 1)
                            delta = (FIres - 1) / 5
                            S1 = -10 * (BETA - 0.55)
                            FIres = 1 / (1 + a1 * Exp(a2)) + alpha1 * Exp(alpha2 - Exp(alpha2)) + delta * Exp(S1 - Exp(S1))
                        Case Else
                            FIres = 1 / (1 + (1 / FIres - 1) * Exp(-12 * Periodo * FIres ^ (-0.8)))
                    End Select
                End If
            End If

            ' CR never exceeds the ground acceleration. With FIres 1 and SR 2 it is a quarter
            ' of Cs*981: Cs 0.18 gives about 44.1.
            CR = Math.Min((FIres / SR) ^ 2 * Cs * 981, ACEL)
            'Nueva R modificada por el factor Cs
            R = ACEL * Periodo ^ 2 * modificador * B1B2 * CR / (4 * Math.PI ^ 2 * h_entrepiso * NoPisos)
            'Cálculo del daño en el edificio
            DañoE.Central = 1 - Math.Exp(-0.6931 * (R / (Gbar)) ^ Alpha)
            ' Central above is 0.5 when R equals Gbar, because 0.6931 is ln 2 to four places;
            ' Alpha sets the steepness. R divides by h_entrepiso*NoPisos, so zero floors or
            ' zero height gives an infinite R in Double arithmetic instead of an exception.
            ' With positive inputs Central then goes to 1. This dispersion,
            ' 4*C*(1-C)*Sqrt(Vmax), is 0 at C = 0 or 1 and peaks at Sqrt(Vmax) when C = 0.5.
            DañoE.Dispersion = DañoE.Central * (1 - DañoE.Central) * 4 * Math.Sqrt(Vmax)
            Return DañoE

        Catch ex As Exception

            ' Any failure is rethrown as InvalidCastException with the method name and the
            ' original message only; the original exception is not attached as inner
            ' exception. Double overflow and division by zero yield Infinity or NaN rather
            ' than throwing, so they never reach this handler.
            Throw New InvalidCastException("DañoSismoMexico. " & My.Resources.Mensajes.ErroCalculoDaño & vbNewLine & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Permite calcular el periódo del edificio con sus consideraciones en la norma Mexicana
    ''' </summary>
    ''' <param name="ZonaMicroSismo">Zona de microsismicidad</param>
    ''' <param name="NoPisos">Número de pisos</param>
    ''' <param name="PeriodoDeSitio">Período de sitio (segundos)</param>
    ''' <param name="Etha">Constante Etha-México</param>
    ''' <param name="Periodo">Periódo del edificio (ref)</param>
    ''' <param name="Fi">Fi, parámetro que se usa para el cálculo de modificador y que depende del período y del coeficiente sísmico (ref)</param>
    Public Shared Sub PeriodoMexico(ByVal ZonaMicroSismo As String, ByVal NoPisos As Integer, ByVal PeriodoDeSitio As Double, ByVal Etha As Double, ByRef Periodo As Double, ByRef Fi As Double)


        Dim ALPHA As Double
        Dim T(1) As Double
        Dim D As Single = 1
        Dim FiS As Single
        ' The period grows with floors^0.7. Ten floors give Etha*5.01, so Etha 0.08 gives
        ' about 0.40 s.
        T(1) = Etha * Math.Pow(NoPisos, 0.7)
        'cálculo del parámetro de resistencia
        If PeriodoDeSitio <= 0.6 Then
            ALPHA = T(1)
            ' For site periods up to 0.6 s, ALPHA is the building period itself. Log needs
            ' ALPHA > 0, so NoPisos 0 makes FiS non-finite.
            FiS = 1 + 1 / (9 * ALPHA) - 3 / (10 * ALPHA) * Exp(-2 * (Log(ALPHA) - 0.2) ^ 2)
        Else
            ALPHA = T(1) / PeriodoDeSitio
            ' Above 0.6 s, ALPHA is the ratio of building period to site period. The Exp(x -
            ' Exp(x)) term peaks at ALPHA = 0.95 and subtracts up to 3.48/e ≈ 1.28 there.
            FiS = 1 + 1 / (1.8 * ALPHA) - 3.48 * Exp(-2.17 * (ALPHA - 0.95) - Exp(-2.17 * (ALPHA - 0.95)))
        End If

        Fi = FiS
        Periodo = T(1)

    End Sub

    ''' <summary>
    ''' Permite modificar la constante Etha según norma mexicana
    ''' </summary>
    ''' <param name="Eta">Eta</param>
    ''' <param name="PeriodoConstr">Período de la construcción considerando dos épocas</param>
    ''' <param name="TipoDeSuelo">Tipo de suelo</param>
    ''' <param name="Sobrepeso">Constante asociada al sobre peso</param>
    ''' <param name="DañosPrevios">Constante asociada a si existen daños previos</param>
    ''' <param name="FueReparado">Constante asociada al estado de reparación de daños previos</param>
    ''' <returns>Etha modificado</returns>
    Public Shared Function Modificar_Eta_Mexico(ByVal Eta As Double, ByVal PeriodoConstr As Integer, ByVal TipoDeSuelo As Byte, ByVal Sobrepeso As Boolean, ByVal DañosPrevios As Boolean, ByVal FueReparado As Boolean) As Double

        Dim ETAsc As Double = Eta
        'Modificar ETHA
        'Modificación del parámetro ETHA por tipo de suelo
        Select Case TipoDeSuelo
            Case 2
                ' Each step rounds through CSng, so the result carries single precision even
                ' though it is a Double. Soil types other than 2 and 3 leave Eta unchanged.
                ETAsc = CSng(ETAsc * 1.03)
            Case 3
                ETAsc = CSng(ETAsc * 1.06)
        End Select

        '1. Modificación con antigüedad (valores propuestos con flojera de buscar en tabla)
        Select Case PeriodoConstr
            Case 1
                ETAsc = CSng(ETAsc * 1.03)
            Case 2
                ETAsc = CSng(ETAsc * 1.02)
            Case 4
                ' Period 3 leaves Eta unchanged. Period 4 lowers it by 8% on soil types below
                ' 2 and by 12% otherwise. Example: Eta 0.08, soil 3, period 4 and overweight
                ' give 0.08*1.06*0.88*1.07 ≈ 0.0799.
                If TipoDeSuelo < 2 Then ETAsc = CSng(ETAsc * 0.92) Else ETAsc = CSng(ETAsc * 0.88)
        End Select

        '2. Penalizar si hay sobre peso
        If Sobrepeso Then ETAsc = CSng(ETAsc * 1.07)

        '3. Factor por pre-daño
        If DañosPrevios And Not FueReparado Then ETAsc = CSng(ETAsc * 1.1)

        ' Prior damage raises Eta by 10% only when it was not repaired.
        Return ETAsc

    End Function

    ''' <summary>
    ''' Período de construcción considerando dos épocas
    ''' </summary>
    ''' <param name="AñoConstr">Año de construcción</param>
    ''' <param name="ZonaMicroSismo">Zona de Microsismicidad</param>
    ''' <returns>Períodod e construcción considerando dos épocas</returns>
    Public Shared Function PeriodoConstruccion_Mexico(ByVal AñoConstr As Int64, ByVal ZonaMicroSismo As String) As Integer

        Dim PeriodoConstr As Integer
        Select Case ZonaMicroSismo
            Case "E", "F", "G", "H1", "H2"
                ' Select Case takes the first matching Case, so 1987 falls in period 3 here
                ' and 1993 in period 3 below. Every year matches some Case, so the result is
                ' always 1 to 4.
                Select Case AñoConstr
                    Case Is <= 1958
                        PeriodoConstr = 1
                    Case 1959 To 1976
                        PeriodoConstr = 2
                    Case 1977 To 1987
                        PeriodoConstr = 3
                    Case Is >= 1987
                        PeriodoConstr = 4
                End Select
            Case Else
                Select Case AñoConstr
                    Case Is <= 1976
                        PeriodoConstr = 1
                    Case 1977 To 1981
                        PeriodoConstr = 2
                    Case 1982 To 1993
                        PeriodoConstr = 3
                    Case Is >= 1993
                        PeriodoConstr = 4
                End Select
        End Select

        Return PeriodoConstr

    End Function

    ''' <summary>
    ''' Coeficiente sísmico Mexico
    ''' </summary>
    ''' <param name="Coordenadas">Coordenadas PointType(3)</param>
    ''' <param name="AñoConstr">Año de construcción</param>
    ''' <param name="ZonaDiseñoPorSismo">Zona de diseño por sismo</param>
    ''' <param name="TipoSuelo">Tipo de suelo</param>
    ''' <param name="UsoInmueble">Uso del inmueble</param>
    ''' <param name="PeriodoConstr">Período de la construcción considerando dos épocas</param>
    ''' <returns>Coeficiente sísmico para Mexico</returns>
    Public Shared Function CoeficienteSismicoMexico(ByVal Coordenadas As PointType, ByVal AñoConstr As Int64, ByVal ZonaDiseñoPorSismo As String, ByVal TipoSuelo As Byte, ByVal UsoInmueble As Int32, ByVal PeriodoConstr As Integer, ByVal SobrePeso As Boolean) As Single

        Dim tsuelo As Integer
        ' Uses 3, 4, 7, 8, 9, 10, 15, 20, 24 and 25 select row 0 of the zone tables. Every
        ' other use, including 0, selects row 1.
        Select Case UsoInmueble
            Case 0 : tsuelo = 2
            Case 3, 4, 7, 8, 9, 10, 15, 20, 24, 25 : tsuelo = 1
            Case Else : tsuelo = 2
        End Select

        Dim Cs As Single

        Select Case ZonaDiseñoPorSismo
            Case "E", "F", "G", "H1", "H2"
                ' Coordenadas and AñoConstr are only used for these zones.
                Cs = Cs_Shape.Cs(Coordenadas, AñoConstr, tsuelo)
            Case "A"
                ' Tables are indexed (tsuelo - 1, PeriodoConstr - 1), so PeriodoConstr must be
                ' 1 to 4 or this throws IndexOutOfRangeException. Zones D, I, J and K all read
                ' the fourth table.
                Cs = Cs_OTR_ZonaSismica1(tsuelo - 1, PeriodoConstr - 1)
            Case "B", "B1"
                Cs = Cs_OTR_ZonaSismica2(tsuelo - 1, PeriodoConstr - 1)
            Case "C"
                Cs = Cs_OTR_ZonaSismica3(tsuelo - 1, PeriodoConstr - 1)
            Case "D", "I"
                Cs = Cs_OTR_ZonaSismica4(tsuelo - 1, PeriodoConstr - 1)
            Case "J", "K"
                Cs = Cs_OTR_ZonaSismica4(tsuelo - 1, PeriodoConstr - 1)
        End Select

        ' The amplification falls toward a factor of 2 as Cs grows. Cs 0.06 becomes 0.18
        ' (factor 3) and Cs 0.3 becomes about 0.606 (factor 2.02). A zone not listed above
        ' leaves Cs at 0, and it stays 0 after this step.
        Cs *= (2 + Exp(-16 * (Cs - 0.06)))
        ' Overweight divides after the amplification: 0.18 becomes about 0.157.
        If SobrePeso Then Cs /= 1.15

        Return Cs

    End Function

    ''' <summary>
    ''' Incorporación de castigos por código para tener en cuenta irregularidad geométrica en planta y dimensiones, golpeteo potencial, presencia de hundimientos y condición de predaño
    ''' </summary>
    ''' <param name="EdificioEnEsquina">Edificio en esquina</param>
    ''' <param name="IrrePlanta">Código de percepción de irregularidad geométrica en planta: TablaFIm()</param>
    ''' <param name="IrreElevacion">Código de percepción de irregularidad geométrica en dimensiones: TablaRUv()</param>
    ''' <param name="Golpeteo">Edificios que pueden sufrir grandes efectos de golpeteo: TablaKlm()</param>
    ''' <param name="Hundimientos">Presencia de hundimientos</param>
    ''' <param name="DañosPrevios">Edificios que padecieron daños serios anteriormente</param>
    ''' <param name="FueReforzada">Estado de las reparaciones de edificios que anteriormente padecieron daños serios</param>
    ''' <returns>Factor de modificación del Etha-México</returns>
    Public Shared Function Castigos(ByVal EdificioEnEsquina As Boolean, ByVal IrrePlanta As Integer, ByVal IrreElevacion As Integer, ByVal Golpeteo As Integer, ByVal Hundimientos As Boolean, ByVal DañosPrevios As Boolean, ByVal FueReforzada As Boolean, ByVal CarVacias As Byte) As Double

        'Penalizaciones son afectadas directamente a ETHA
        Dim [MOD] As Single = 1.0
        '    ---- Modificadores por código
        '-- Presencia de irregularidades geométricas en planta
        If EdificioEnEsquina Or IrrePlanta = 2 Then
            ' A corner building takes 1.2 even when IrrePlanta is 3, because the 1.4 branch is
            ' only reached otherwise. All factors multiply in Single precision; the largest
            ' combination reaches about 3.40 before the CarVacias step.
            [MOD] = [MOD] * 1.2
        Else
            If IrrePlanta = 3 Then [MOD] = [MOD] * 1.4
        End If
        '-- Irregularidades geométricas en dimensiones
        Select Case IrreElevacion
            Case 2
                [MOD] = [MOD] * 1.2
            Case 3
                [MOD] = [MOD] * 1.3
        End Select


        '-- Efectos de golpeteo potencial
        Select Case Golpeteo
            Case 1, 3
                [MOD] = [MOD] * 1.25
        End Select

        '-- Presencia de hundimientos
        If Hundimientos Then
            [MOD] = [MOD] * 1.15
        End If

        '-- Edificios con daños disminuidos
        If DañosPrevios And Not (FueReforzada) Then
            [MOD] = [MOD] * 1.3
        End If
        If CarVacias > 1 Then
            ' This must stay the last step because it scales with the penalties already
            ' applied. It adds 44% to an otherwise unpenalised building and less as MOD grows:
            ' MOD 1.5 becomes about 1.71.
            [MOD] = [MOD] * (1 + 0.44 * Math.Exp(-2.3 * ([MOD] - 1)))
        End If

        Return [MOD]

    End Function

    ''' <summary>
    ''' Comprobar que el número de pisos seleccionado tiene los factores asociados
    ''' </summary>
    ''' <param name="NoPisos">Número de pisos</param>
    ''' <param name="B1B2">Factores B1B2 que se obtuvieron para Mexico</param>
    Public Shared Sub LimitePisos(ByVal NoPisos As Integer, ByVal B1B2 As Double())

        'Comprobar que existen datos suficientes
        If (B1B2.Count - 1) < NoPisos Then

            ' An array with Count entries accepts NoPisos up to Count - 1; for example, 31
            ' entries allow 30 floors. A Nothing array fails in Count before this check.
            Dim msg As String = My.Resources.Mensajes.NumeroPisos & "(" & (B1B2.Count - 1) & ")"
            Throw New InvalidCastException(msg)

        End If

    End Sub

    ''' <summary>
    ''' Permite obtener el castigo por viento según norma Mexicana
    ''' </summary>
    ''' <returns>Factor por castigo de viento</returns>
    Public Shared Function CastigosViento(
        ByVal TipoCubierta As Integer,
        ByVal FormaCubierta As Integer,
        ByVal IrrePlanta As Integer,
        ByVal ObjetosCerca As Boolean,
        ByVal Azotea As Boolean,
        ByVal TipoVentanas As Integer,
        ByVal TamañoCristal As Integer,
        ByVal TipoDomos As Integer,
        ByVal SoporteVentana As Integer,
        ByVal PorcCristalFachada As Integer,
        ByVal PorcentajeDomos As Integer,
        ByVal PorcOtrosFachada As Integer) As Double

        Dim fact As Double = 1.0

        Select Case TipoCubierta
            Case 1 : fact += 0
            Case 2 : fact += 0.05
            Case 3 : fact += 0
            Case 4 : fact -= 0.05
        End Select
        ' FormaCubierta counts for every TipoCubierta except 1, including unlisted values.
        If TipoCubierta <> 1 Then
            Select Case FormaCubierta
                Case 1 : fact += 0.05
                Case 2 : fact += 0
                Case 3 : fact -= 0.05
                Case 4 : fact += 0.03
                Case 5 : fact += 0.02
            End Select
        Else
            fact += 0
        End If

        If IrrePlanta = 1 Then
            fact -= 0.03
        ElseIf IrrePlanta = 2 Then
            fact += 0
        ElseIf IrrePlanta = 3 Then
            fact += 0.1
        End If

        If ObjetosCerca = True Then fact += 0 Else fact -= 0.05
        If Azotea = True Then fact += 0 Else fact -= 0.05

        If TamañoCristal = 1 Then
            fact -= 0.05
        ElseIf TamañoCristal = 2 Then
            fact += 0
        ElseIf TamañoCristal = 3 Then
            fact += 0.1
        End If

        If TipoVentanas = 1 Then
            fact -= 0.08
        ElseIf TipoVentanas = 2 Then
            fact += 0
        ElseIf TipoVentanas = 3 Then
            fact += 0.1
        End If

        If TipoDomos = 1 Then
            fact += 0
        ElseIf TipoDomos = 2 Then
            fact += 0.03
        ElseIf TipoDomos = 3 Then
            fact += 0.05
        ElseIf TipoDomos = 4 Then
            fact += 0.1
        End If

        If SoporteVentana = 1 Then
            fact += 0.08
        ElseIf SoporteVentana = 2 Then
            fact += 0
        ElseIf SoporteVentana = 3 Then
            fact -= 0.05
        End If

        If PorcCristalFachada = 1 Then
            fact -= 0.08
        ElseIf PorcCristalFachada = 2 Then
            fact += 0
        ElseIf PorcCristalFachada = 3 Then
            fact += 0.1
        End If

        If PorcentajeDomos = 1 Then
            fact -= 0.05
        ElseIf PorcentajeDomos = 2 Then
            fact += 0
        ElseIf PorcentajeDomos = 3 Then
            fact += 0.05
        ElseIf PorcentajeDomos = 4 Then
            fact += 0.1
        End If

        If PorcOtrosFachada = 1 Then
            fact -= 0.05
        ElseIf PorcOtrosFachada = 2 Then
            fact += 0
        ElseIf PorcOtrosFachada = 3 Then
            fact += 0.05
        ElseIf PorcOtrosFachada = 4 Then
            fact += 0.1
        End If

        ' Rounding to 5 places removes binary residue from the repeated decimal steps before
        ' clamping. With the listed codes the sum runs from 0.41 to 1.88, so low values are
        ' raised to 0.8 and the bound of 2 is not reached. Codes outside the listed ones add
        ' nothing.
        fact = Math.Round(fact, 5)
        If fact < 0.8 Then fact = 0.8
        If fact > 2 Then fact = 2

        Return fact

    End Function

    ''' <summary>
    ''' Calcula el daño para las estructuras debido a Viento para la vulnerabilidad paramétrica (generic scheme)
    ''' </summary>
    ''' <param name="Intensidad">Velocidad pico. Amáximo_sup=200</param>
    ''' <param name="Gbar">Gbar para el cálculo de daños para el tipo de estructura seleccionada. GvientoADIC=(this->tipoEstructura==108||this->tipoEstructura==208)?230.0:155.0</param>
    ''' <param name="eta">Eta para el cálculo de daños para el tipo de estructura seleccionada. EvientoADIC=(this->tipoEstructura==108||this->tipoEstructura==208)?3.5:3.0</param>
    ''' <param name="Vmax">Máxima varianza posible. Coeficiente de variación asignado=0.5</param>
    ''' <param name="modificador">Modificador de código</param>
    ''' <returns>Daño en el edificio</returns>
    Public Shared Function DañoViento(ByVal Intensidad As Double, ByVal Gbar As Double, eta As Double, ByVal Vmax As Double, ByVal modificador As Double) As VariableAleatoria

        Try

            Dim DañoE As VariableAleatoria

            ' At Intensidad = Gbar the curve gives 0.5. Example: Gbar 155, eta 3 and a speed
            ' of 100 give about 0.17.
            DañoE.Central = 1 - 0.5 ^ ((Intensidad / Gbar) ^ eta)
            ' modificador is applied after the curve and then capped at 1, so a modifier above
            ' 1 can saturate damage at speeds below Gbar.
            DañoE.Central = Math.Min(DañoE.Central * modificador, 1)
            DañoE.Dispersion = Math.Sqrt(16 * Vmax * (DañoE.Central ^ 2) * ((1 - DañoE.Central) ^ 2))

            Return DañoE

        Catch ex As Exception

            Throw New InvalidCastException("DañoViento. " & My.Resources.Mensajes.ErroCalculoDaño & vbNewLine & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Daño para las estructuras debido a Granizo para la vulnerabilidad paramétrica (generic scheme)
    ''' </summary>
    ''' <param name="Intensidad">Diámetro máximo del granizo en mm, Amáximo_sup=70</param>
    ''' <param name="NoPisos">Número de pisos</param>
    ''' <param name="EBsol">Gbar para el cálculo de daños para elementos no estructurales suaves</param>
    ''' <param name="ERsol">Eta para el cálculo de daños para elementos no estructurales suaves</param>
    ''' <param name="Ebarra">Gbar para el cálculo de daños para elementos no estructurales duros</param>
    ''' <param name="Erho">Eta para el cálculo de daños para elementos no estructurales duros</param>
    ''' <param name="Vmax">Máxima varianza posible. Coeficiente de variación asignado=0.5</param>
    ''' <returns>Daño en el edificio</returns>
    Public Shared Function DañoGranizo(ByVal Intensidad As Double, ByVal NoPisos As Integer, ByVal EBsol As Double, ByVal ERsol As Double, ByVal Ebarra As Double, ByVal Erho As Double, ByVal Vmax As Single) As VariableAleatoria

        Try

            Dim DañoE As VariableAleatoria

            ' This is a weighted mean of (NoPisos - 1) shares of the EBsol/ERsol curve and one
            ' share of the Ebarra/Erho curve. With 4 floors it is (3*first + second)/4; a
            ' single floor uses only the second curve. NoPisos 0 gives a non-finite Double,
            ' not an exception.
            DañoE.Central = ((NoPisos - 1) * VulneGra(Intensidad, EBsol, ERsol) + VulneGra(Intensidad, Ebarra, Erho)) / NoPisos
            DañoE.Dispersion = Math.Sqrt(16 * Vmax * (DañoE.Central ^ 2) * ((1 - DañoE.Central) ^ 2))

            Return DañoE

        Catch ex As Exception

            Throw New InvalidCastException("DañoGranizo. " & My.Resources.Mensajes.ErroCalculoDaño & vbNewLine & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Obtiene el daño granizo 
    ''' </summary>
    Public Shared Function VulneGra(ByVal Gam As Double, ByVal GamBar As Double, ByVal Rho As Double) As Double
        ' Returns 0 at Gam = 0 and 0.5 at Gam = GamBar; Rho sets the steepness.
        Return 1 - 0.5 ^ ((Gam / GamBar) ^ Rho)
    End Function

    ''' <summary>
    ''' Calcula los daños para los inmuebles cuando se producen Inundaciones en función del piso de contenidos
    ''' </summary>
    ''' <param name="Intensidad">Profundidad de inundación en m</param>
    ''' <param name="Dmax">Daño máximo en la estructura</param>
    ''' <param name="cteA">Constante A</param>
    ''' <param name="cteB">Constante B</param>
    ''' <param name="cteC">Constante C</param>
    ''' <param name="Hentrepiso">Altura de entrepisos</param>
    ''' <param name="Npisos">Número de pisos</param>
    ''' <param name="Vmax">Máxima varianza posible. Coeficiente de variación asignado=0.5</param>
    ''' <param name="SobreElevacion">Sobreelevación</param>
    ''' <param name="Piso">ubicación de los contenidos en la estructura. Se considera que el piso 0 es el semisótano y el piso 1 es la planta baja</param>
    ''' <returns>Daño en un inmueble por Inundación</returns>
    Public Shared Function DañoInundacionInmueble(ByVal Intensidad As Double, ByVal Dmax As Double, ByVal cteA As Double, ByVal cteB As Double, ByVal cteC As Double, ByVal Hentrepiso As Single, ByVal Npisos As Integer, ByVal Vmax As Double, ByVal SobreElevacion As Double, ByVal Piso As Byte) As VariableAleatoria

        Try

            Dim DañoE As VariableAleatoria

            If Piso = 0 Then
                Intensidad = Intensidad - SobreElevacion
            Else
                ' For Piso 1 and above, depth is measured from that floor's level, and Npisos
                ' is forced to 1 so damage refers to that floor alone. Piso 0 keeps the
                ' average over all Npisos floors.
                Intensidad = Intensidad - Hentrepiso * (Piso - 1) - SobreElevacion
                Npisos = 1
            End If

            If Intensidad > 0 Then

                ' piso1 is the 1-based floor the water line reaches, and h is the depth within
                ' it. Example: Hentrepiso 3, depth 7.5 and Npisos 4 give piso1 = 3, h = 1.5
                ' and Central = (2*Dmax + cubic(1.5))/4. A depth of 12 or more gives Dmax.
                Dim piso1 As Integer = Int(Intensidad / Hentrepiso) + 1
                Dim h As Double = Intensidad - Hentrepiso * (piso1 - 1)

                If Intensidad >= Hentrepiso * Npisos Then
                    DañoE.Central = Dmax
                Else
                    DañoE.Central = (Dmax * (piso1 - 1) + cteA * (h ^ 3) + cteB * (h ^ 2) + cteC * h) / Npisos
                End If

                DañoE.Dispersion = Math.Sqrt(16 * Vmax * ((DañoE.Central ^ 2) * ((1 - DañoE.Central) ^ 2)))
            Else
                DañoE.Central = 0
                DañoE.Dispersion = 0
            End If

            Return DañoE

        Catch ex As Exception

            Throw New InvalidCastException("DañoInundacionInmueble. " & My.Resources.Mensajes.ErroCalculoDaño & vbNewLine & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Calcula los daños para los miembros del convenio cuando se producen Inundaciones en función de la profundidad de la inundación
    ''' </summary>
    ''' <param name="Intensidad">Intensidad</param>
    ''' <param name="Dmax">Daño máximo en la estructura (%)</param>
    ''' <param name="cteA">Constante de regresión cúbica asociada al daño</param>
    ''' <param name="cteB">Constante de regresión cúbica asociada al daño</param>
    ''' <param name="cteC">Constante de regresión cúbica asociada al daño</param>
    ''' <param name="Hentrepiso">Altura de entrepisos</param>
    ''' <param name="Vmax">Máxima varianza posible. Coeficiente de variación asignado=0.5</param>
    ''' <param name="SobreElevacion">Sobreelevación</param>
    ''' <param name="Piso">Piso sobre el que se ubican los contenidos. El valor 0 corresponde al semisótano, 1 a la planta baja, 2 al primer piso y así sucesivamente</param>
    ''' <returns>Daño en los contenidos debido a Inundación</returns>
    Public Shared Function DañoInundacionConvenio(ByVal Intensidad As Double, ByVal Dmax As Double, ByVal cteA As Double, ByVal cteB As Double, ByVal cteC As Double, ByVal Hentrepiso As Single, ByVal Vmax As Double, ByVal SobreElevacion As Double, ByVal Piso As Byte) As VariableAleatoria

        Try

            Dim DañoE As VariableAleatoria

            If Piso = 0 Then
                Intensidad = Intensidad - SobreElevacion
            Else
                Intensidad = Intensidad - Hentrepiso * (Piso - 1) - SobreElevacion
            End If

            If Intensidad > 0 Then

                ' A depth of one full story or more gives Dmax. Below that, the cubic in depth
                ' applies directly, with no averaging over floors.
                If Intensidad >= Hentrepiso Then
                    DañoE.Central = Dmax
                Else
                    DañoE.Central = cteA * Intensidad ^ 3 + cteB * Intensidad ^ 2 + cteC * Intensidad
                End If

                DañoE.Dispersion = Math.Sqrt(16 * Vmax * ((DañoE.Central ^ 2) * ((1 - DañoE.Central) ^ 2)))
            Else
                DañoE.Central = 0
                DañoE.Dispersion = 0
            End If

            Return DañoE

        Catch ex As Exception

            Throw New InvalidCastException("DañoInundacionConvenio. " & My.Resources.Mensajes.ErroCalculoDaño & vbNewLine & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Calcula los daños para los inmuebles cuando se produce Tsunami en función del piso de contenidos
    ''' </summary>
    ''' <param name="Intensidad">Intensidad debida a tsunami</param>
    ''' <param name="Dmax">Daño máximo en la estructura</param>
    ''' <param name="cteA">Constante A</param>
    ''' <param name="cteB">Constante B</param>
    ''' <param name="cteC">Constante C</param>
    ''' <param name="Hentrepiso">Altura de entrepisos</param>
    ''' <param name="Npisos">Número de pisos</param>
    ''' <param name="Vmax">Máxima varianza posible. Coeficiente de variación asignado=0.5</param>
    ''' <param name="SobreElevacion">Sobreelevación</param>
    ''' <param name="Piso">Piso en el que se ubican los contenidos</param>
    ''' <param name="CoordenadaZ">Coordenada Z del punto</param>
    ''' <returns>Daños para los inmuebles cuando se produce Tsunami en función del piso de contenidos.</returns>
    Public Shared Function DañoTsunamiInmueble(ByVal Intensidad As Double, ByVal Dmax As Double, ByVal cteA As Double, ByVal cteB As Double, ByVal cteC As Double, ByVal Hentrepiso As Single, ByVal Npisos As Integer, ByVal Vmax As Double, ByVal SobreElevacion As Double, ByVal Piso As Byte, ByVal CoordenadaZ As Double) As VariableAleatoria

        Try

            Dim DañoE As VariableAleatoria

            If Piso = 0 Then
                ' CoordenadaZ is subtracted from the intensity, so both must share units and
                ' vertical reference. The rest follows DañoInundacionInmueble.
                Intensidad -= CoordenadaZ + SobreElevacion
            Else
                Intensidad -= CoordenadaZ + SobreElevacion + Hentrepiso * (Piso - 1)
                Npisos = 1
            End If

            If Intensidad > 0 Then

                Dim piso1 As Integer = Int(Intensidad / Hentrepiso) + 1
                Dim h As Double = Intensidad - Hentrepiso * (piso1 - 1)

                If Intensidad >= Hentrepiso * Npisos Then
                    DañoE.Central = Dmax
                Else
                    DañoE.Central = (Dmax * (piso1 - 1) + cteA * (h ^ 3) + cteB * (h ^ 2) + cteC * h) / Npisos
                End If

                DañoE.Dispersion = Math.Sqrt(16 * Vmax * ((DañoE.Central ^ 2) * ((1 - DañoE.Central) ^ 2)))
            Else
                DañoE.Central = 0
                DañoE.Dispersion = 0
            End If


            Return DañoE

        Catch ex As Exception

            Throw New InvalidCastException("DañoTsunamiInmueble. " & My.Resources.Mensajes.ErroCalculoDaño & vbNewLine & ex.Message)

        End Try


    End Function

    ''' <summary>
    ''' Calcula los daños para los miembros del convenio cuando se producen Tsunami en función de la profundidad del tsunami
    ''' </summary>
    ''' <param name="Intensidad">Intensidad debida a Tsunami (profundidad en metros)</param>
    ''' <param name="Dmax">Daño máximo en la estructura</param>
    ''' <param name="cteA">Constante de regresión cúbica asociada al daño</param>
    ''' <param name="cteB">Constante de regresión cúbica asociada al daño</param>
    ''' <param name="cteC">Constante de regresión cúbica asociada al daño</param>
    ''' <param name="Hentrepiso">Altura de entrepisos</param>
    ''' <param name="Vmax">Máxima varianza posible. Coeficiente de variación asignado=0.5</param>
    ''' <param name="SobreElevacion">Sobreelevación</param>
    ''' <param name="Piso">Piso sobre el que se ubican los contenidos. El valor 0 corresponde al semisótano, 1 a la planta baja, 2 al primer piso y así sucesivamente</param>
    ''' <returns>Daño a contenidos debido a Tsunami</returns>
    Public Shared Function DañoTsunamiConvenio(ByVal Intensidad As Double, ByVal Dmax As Double, ByVal cteA As Double, ByVal cteB As Double, ByVal cteC As Double, ByVal Hentrepiso As Single, ByVal Vmax As Double, ByVal SobreElevacion As Double, ByVal Piso As Byte, ByVal CoordenadaZ As Double) As VariableAleatoria

        Try

            Dim DañoE As VariableAleatoria

            If Piso = 0 Then
                Intensidad -= CoordenadaZ + SobreElevacion
            Else
                Intensidad -= CoordenadaZ + SobreElevacion + Hentrepiso * (Piso - 1)
            End If

            If Intensidad > 0 Then
                ' A depth of one full story or more above the floor gives Dmax; below that,
                ' the cubic applies directly.
                If Intensidad >= Hentrepiso Then
                    DañoE.Central = Dmax
                Else
                    DañoE.Central = cteA * Intensidad ^ 3 + cteB * Intensidad ^ 2 + cteC * Intensidad
                End If

                DañoE.Dispersion = Math.Sqrt(16 * Vmax * ((DañoE.Central ^ 2) * ((1 - DañoE.Central) ^ 2)))
            Else
                DañoE.Central = 0
                DañoE.Dispersion = 0
            End If


            Return DañoE

        Catch ex As Exception

            Throw New InvalidCastException("DañoTsunamiConvenio. " & My.Resources.Mensajes.ErroCalculoDaño & vbNewLine & ex.Message)

        End Try


    End Function


End Class
