Public Module modTiposComunes
    <Serializable()>
    Public Structure CABEZA_POLIZA
        Dim ValorTotal As Double 'Valor asegurable total de la póliza
        Dim EdificioInicial As Integer
        Dim NumEdificios As Integer
        Dim Numcapas As Integer

        Dim Tipo As Short  '1 Categórica 2 Agregada (Primer riesgo prorrateado por capas)
        Dim Capas As DEF_CAPAS
        Public Sub LeeBinario(ByVal K As Integer) 'esta funcion se usa solo en la poliza agregada
            Dim Ua As Integer
        End Sub
    End Structure

    <System.Serializable()>
    Public Structure DEF_CAPAS
        'en principio solo para exceso de perdida
        Dim L() As Double
        Dim Ret() As Double
        Dim Coa() As Double

        Sub initialize(ByVal Num As Integer)
            ' ReDim gives Num + 1 slots (0 to Num), so the loop runs to Num inclusive; Num = 3
            ' yields four layers per array.
            ReDim L(Num), Ret(Num), Coa(Num)
            Dim I As Integer
            For I = 0 To Num
                L(I) = 0
                Ret(I) = 0
                Coa(I) = 0
            Next
        End Sub
    End Structure

    <Serializable()>
    Public Structure DIST_PERDIDA
        Dim EP As Double
        Dim Var As Double
        Dim SumaSigma As Double
        Dim Exp As Double
        Dim PP0, PP1 As Double 'Probabilidad de perdida 0 y 1, es solo informativa NO se ha calculado, se calcula una función ------
        ''' <summary>
        ''' None of Llena, Initialize, Agrega or SacaRetencion sets these, so they keep whatever was
        ''' assigned elsewhere.
        ''' </summary>
        Dim a, B As Double 'Parámetros de la beta 

        Sub Llena(ByVal E As Double, ByVal V As Double, ByVal SS As Double, ByVal Ex As Double,
                  ByVal P0 As Double, ByVal P1 As Double)
            EP = E
            Var = V
            SumaSigma = SS
            Exp = Ex
            PP0 = P0
            PP1 = P1
        End Sub

        Sub Initialize()
            EP = 0
            Var = 0
            SumaSigma = 0
            Exp = 0
            PP0 = 1
            PP1 = 1
        End Sub

        ''' <summary>
        ''' Every moment is summed straight from B, and a and B (the beta parameters) are not
        ''' carried along.
        ''' </summary>
        Sub Agrega(ByVal B As DIST_PERDIDA)
            EP += B.EP
            Var += B.Var
            SumaSigma += B.SumaSigma
            Exp += B.Exp
            ' Zero-loss and total-loss probabilities combine by product, not sum, so the 1 set by
            ' Initialize leaves the first Agrega unchanged.
            PP0 *= B.PP0
            PP1 *= B.PP1
        End Sub

        '''' <summary>Se saca la retención proporcional a la suma asegurada conocida la frecuencia.</summary>

        Sub SacaRetencion(ByVal B As DIST_PERDIDA, ByVal Fr As Double)
            EP = B.EP * Fr
            ' Variance scales with the square of the factor: Fr = 0.5 turns EP 100 into 50 and Var
            ' 400 into 100.
            Var = B.Var * Fr * Fr
            SumaSigma = B.SumaSigma * Fr
            ' Exposure and the probabilities are copied unscaled; only the loss moments follow Fr.
            Exp = B.Exp
            PP0 = B.PP0
            PP1 = B.PP1

        End Sub

    End Structure

    <System.Serializable()>
    Public Structure RES_PEL
        Dim PPAnual As TIPO_PRIMAS
        Dim PPDevengada As TIPO_PRIMAS
        Dim PPNodevengada As TIPO_PRIMAS
        Dim PPGUP As TIPO_PRIMAS
        Dim NESC As Integer 'Número de escenarios utilizados, a veces en las polizas agregadas el máximo no se ocupa
        Dim EsceTotal() As DIST_PERDIDA
        Dim EsceRetenido() As DIST_PERDIDA
        Dim EsceGUP() As DIST_PERDIDA
        Dim EsceCesion() As DIST_PERDIDA

        Dim Frec As Double()

        Sub Initialize(ByVal N As Integer)
            ' Each array gets N + 1 entries (0 to N); the loop below resets every entry, preserved
            ' or new.
            ReDim Preserve EsceTotal(N), EsceRetenido(N), EsceGUP(N), EsceCesion(N)
            ReDim Preserve Frec(N)
            ' The scenario counter restarts at zero whatever N is, since not all N slots need to
            ' be filled.
            NESC = 0
            PPAnual.Total = 0
            PPAnual.Retenida = 0
            PPAnual.GroundUp = 0
            PPDevengada.Total = 0
            PPDevengada.Retenida = 0
            PPNodevengada.Total = 0
            PPNodevengada.Retenida = 0
            PPDevengada.GroundUp = 0
            PPNodevengada.GroundUp = 0

            Dim I As Integer
            For I = 0 To N
                EsceTotal(I).Initialize()
                EsceRetenido(I).Initialize()
                EsceGUP(I).Initialize()
                EsceCesion(I).Initialize()
                Frec(I) = 0
            Next
        End Sub
    End Structure


    Structure Carteras_Hidro
        Dim ArchivoPolizas As String
        'Cada una de las 8 carteras para el cálculo de primas seguros
        Dim ArchPrimasIndivPeligro()  As String
        Dim ArchPrimasFuentesPeligro()  As String

        '5 escenarios mayores de cada peligro para reportes
        Dim ArchEscenarios5Mayores() As String
        Dim ArchReporteador As String
        Public Sub Inicializa(ByVal N As Integer)
            ' Each per-peril file list gets N + 1 entries; Preserve keeps names already stored
            ' when the array grows.
            ReDim Preserve ArchPrimasIndivPeligro(N), ArchPrimasFuentesPeligro(N), ArchEscenarios5Mayores(N)
        End Sub

    End Structure

    ''' <summary>
    ''' Contiene, valor, limite, deducible, coaseguro y valor asegurable (valor - deducible) de una condición de seguro
    ''' </summary>
    ''' <remarks></remarks>
    <System.Serializable()>
    Public Structure COND_SEGURO
        ''' <summary>
        ''' With a value of 1000 and a deductible of 100 this holds 900.
        ''' </summary>
        Dim Asegurable As Double 'Valor asegurable restando al valor el deducible
        Dim IndemRet As Double 'Valor retenido o (0 ó 1) que indica si en caso de indemnización hubo indemnización retenida
        ''' <summary>
        ''' These are Single, so the Double arguments of Llena keep only about seven significant
        ''' digits.
        ''' </summary>
        Dim Limite As Single, Deducible As Single, Retencion As Single, Coaseguro As Single
        ''' <summary> Llena el valor asegurable, límite, deducible, retención y coaseguro de esta condición de seguro. </summary>

        Sub Llena(ByVal A As Double, ByVal L As Double, ByVal D As Double, ByVal R As Double, ByVal C As Double)
            Asegurable = A
            Limite = L
            Deducible = D
            Retencion = R
            Coaseguro = C
        End Sub

    End Structure

    ''' <summary>Define una estructura para las primas.</summary>

    <Serializable()>
    Structure TIPO_PRIMAS
        Dim Total As Double
        Dim Retenida As Double
        Dim TR As Double
        Dim GroundUp As Double
        Dim Cesion As Double
        Sub AgregaPrima(ByVal Parcial As TIPO_PRIMAS)
            Total += Parcial.Total
            Retenida += Parcial.Retenida
            GroundUp += Parcial.GroundUp
            Cesion += Parcial.Cesion
        End Sub
    End Structure
    <Serializable()>
    Public Structure DATOS_EDIFICIO
        Dim NumPoliza As String
        Dim NumRegistro As Integer
        Dim Tipo_Primer_Riesgo As Integer

        Dim PesoInm As Single
        Dim PesoCont As Single
        Dim PesoConsec As Single
        Dim PesoConvenio As Single
        'covertura equivalente
        Dim Equivalente As COND_SEGURO
        Dim LimiteConsec As Single, LimiteConvenio As Single

        Dim CoaseguroCont As Single, CoaseguroConsec As Single, CoaseguroConvenio As Single
        Dim DeducibleCont As Single, DeducibleConsec As Single, DeducibleConvenio As Single
        Dim FactorDevengado As Single
        Dim FactorNoDevengado As Single

        'dos de estos dos parámetros  se usan para el cálculo de PML no recuerdo cuales (agosto 2017)
        Dim PrimeraLineaMar As Byte
        Dim PrimeraLineaLago As Byte
        Dim Posicion As Punto

        Dim Piso As Byte 'Numero del Piso
        Dim Sobreelevacion As Single
        Dim TipoCubierta As Byte
        Dim NoPisos As Byte
        Dim UsoInmueble As Byte
        Dim PorcCristalFachada As Byte
        Dim PorcOtrosFachada As Byte
        Dim FormaCubierta As Byte
        Dim IrrePlanta As Byte
        Dim ObjetosCerca As Byte
        Dim Azotea As Byte
        Dim TamañoCristal As Byte
        Dim TipoVentanas As Byte
        Dim TipoDomos As Byte
        Dim PorcentajeDomos As Byte
        Dim SoporteVentana As Byte

        Dim MurosContencion As Byte
        Dim Municipio As Short
        Dim Estado As Short
    End Structure

    ''' <summary> Promedios de perdida. PP= EP/ValReemplazo. .</summary>
    <Serializable()>
    Public Structure DATOS_PERDIDA
        Dim PrimaInd As TIPO_PRIMAS
        Dim PrimaIndPeltodos As TIPO_PRIMAS
        Dim PerdidasInd As TIPO_PRIMAS
    End Structure
    Public Structure DIST_RUBRO
        Dim rubro() As DIST_PERDIDA
    End Structure
    Public Structure FacVulnera
        Dim Cont, Cons, Conv As Single
    End Structure

    <Serializable()>
    Public Structure Punto
        ''' <summary>
        ''' Coordinates are Single, so they keep only about seven significant digits.
        ''' </summary>
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public FE As Byte  'factor de exposición
        Public FR As Byte  'factor de rugosidad

    End Structure

End Module
#Region "Estructuras y Clases globales"

''' <summary>
''' This is a separate type from modTiposComunes.FacVulnera despite identical fields; a value of one
''' cannot be assigned to the other.
''' </summary>
Public Structure FacVulnera
    Dim Cont, Cons, Conv As Single
End Structure

Public Structure VerLocaliza
    Dim NumEstado As Integer
    Dim PLEstado As Boolean
End Structure

Public Structure ResLocaliza

    Dim NumEstado As Integer 'para saber en que archivo de información del estado se encuentra
    Dim CodigoPostal As Integer
    Dim ClaveEstado As Short
    Dim ClaveMunicipio As Short
    Dim lCPColoniaMin As Integer
    Public lCPColoniaMax As Integer
    '4 bytes
    Dim Longitud As Single
    Dim Latitud As Single
    Public Altitud As Single
    Public FacExpo As Byte
    Public FacRugo As Byte

End Structure

#End Region

Public Enum portfolioType
    ind = 1
    col = 2
    ''' <summary>
    ''' Evaluates to 3, marking a portfolio holding both kinds.
    ''' </summary>
    both = ind + col
    ''' <summary>
    ''' The values jump from 3 to 7; each kind keeps its own fixed number.
    ''' </summary>
    acc = 7
    loc = 8
    reinsInfo = 9
    reinsScope = 10

End Enum
