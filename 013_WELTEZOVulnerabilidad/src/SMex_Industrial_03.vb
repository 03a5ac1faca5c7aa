' Implements a parametric seismic vulnerability function for Mexican buildings, plugged into the R
' system through IVul. CreaInstancia reads a DatosEdificio once and caches derived state in
' private fields: the construction-period index, structural period, Fi, seismic coefficient,
' penalty modifier, floor count and use code. PerdidaRelativa reuses that state for every
' intensity, so it only gives meaningful results after CreaInstancia has run. The numeric work is
' delegated to vulParametrica, while the editable Parámetros properties hold calibration values
' that both methods read.
Imports R.ClasesVarias
Imports System.ComponentModel
Imports System.Globalization
Imports WELTEZO.RandomFunctions

<Serializable()> Public Class SMex_Industrial_03
    Implements R.ClasesVarias.IVul

    Private mvar_Vmax As Double
    Private mvar_D0 As Double
    Private mvar_Gbar() As Double
    Private mvar_Etha As Double
    Private mvar_alpha As Double
    Private mvar_h_entrepiso As Single
    Private mvar_B1B2() As Double

    Private mvar_b As Single
    Private mvar_a As Single
    Private mvar_Fatalidad As Single
    Private mvar_Atrapados As Single

    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String

    Private mvar_ParamGraf As New ClaseGrafica

    ''' <summary>
    ''' The fields from here down are filled by CreaInstancia and read by PerdidaRelativa. Until
    ''' then they keep their defaults: zero, or Nothing for the zone string.
    ''' </summary>
    Private mvarAñoConstruccion As Long
    Private mvarPeriodo As Double
    Private mvarFi As Double
    Private mvarCs As Double
    Private mvarPeriodoDeSitio As Double
    ''' <summary>
    ''' This is a Byte, so it holds 0 to 255. It also indexes B1B2 in PerdidaRelativa, so B1B2 needs
    ''' an element at that index.
    ''' </summary>
    Private mvarNoDePisos As Byte
    Private mvarModificador As Double
    Private mvarZonaDiseñoSismo As String
    ''' <summary>
    ''' Holds the construction-period index from PeriodoConstruccion_Mexico. It selects the Gbar
    ''' element used in PerdidaRelativa, and the use code below selects the contents tables.
    ''' </summary>
    Private PC As Integer

    'Datos para el contenido
    Private mvarUso As Integer

    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Public ReadOnly Property Amenaza As WELTEZO.HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Amenaza = WELTEZO.HazardGrid.TipoAmenaza.Sismo
        End Get
    End Property

    Public ReadOnly Property Creador As String Implements R.ClasesVarias.IVul.Creador
        Get
            Creador = "Función del sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty list on success and a one-message list on any exception, so callers check
    ''' the count instead of catching. The order matters: the effective year feeds PC, PC feeds the
    ''' adjusted eta, eta feeds the period, and PC again feeds the seismic coefficient.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        'Inicializa variables
        Dim LStatus As New ArrayList

        ' The resource culture is passed through VulUtilerias.CargarIdioma and written back, so
        ' the Catch message uses whatever culture that routine leaves.
        Dim Culture As CultureInfo = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(Culture)
        My.Resources.Mensajes.Culture = Culture

        ' LimitePisos runs on the raw floor count and B1B2 before any field is set. If it throws,
        ' the fields keep the values from any earlier call.
        Try
            'Límite de pisos para el cálculo en función del número de pisos de la edificación
            vulParametrica.LimitePisos(Edificio.NoPisos, B1B2)

            'Asigna el número de pisos
            mvarNoDePisos = Edificio.NoPisos

            'Asigna el uso del inmueble
            mvarUso = Edificio.UsoInmueble

            ' When the building was reinforced, the reinforcement year replaces the construction
            ' year, so PC and the coefficient reflect the retrofit. For example, built 1975 and
            ' reinforced 1990 gives 1990.
            mvarAñoConstruccion = Edificio.FechaConstruccion
            If Edificio.FueReforzada Then
                mvarAñoConstruccion = Edificio.FechaRefuerzo
            End If

            'Construye periodo de construcción para ver la funcion que se utilizará
            PC = vulParametrica.PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)

            'Modificador Eta por tipo de suelo, sobrecarga, hundimientos, daños previo o reparado
            Dim mvarEta As Double = vulParametrica.Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo,
                Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)

            mvarPeriodoDeSitio = CDbl(Edificio.PeriodoDeSitio)
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo

            ' mvarPeriodo and mvarFi are assigned nowhere else in this class, so their values come
            ' from this call. It uses the adjusted eta rather than the raw Etha property.
            vulParametrica.PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, mvarEta, mvarPeriodo, mvarFi)

            'Coeficiente sísmico para ver con que periodo entrar (en dependencia por el año de construcción)
            mvarCs = vulParametrica.CoeficienteSismicoMexico(Edificio.Coordenadas, mvarAñoConstruccion,
                Edificio.ZonaDiseñoPorSismo, Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, Edificio.SobrePeso)

            'Código establecido de diseño sísmico
            mvarCs = CSng(mvarCs * 1.3)

            ' By this point Cs has been multiplied by 1.3 and narrowed to Single, so 0.2 becomes
            ' 0.26. Castigos folds the corner, irregularity, pounding, settlement, damage and
            ' retrofit inputs into one modifier passed later to DañoSismoMexico.
            mvarModificador = vulParametrica.Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion,
                Edificio.Golpeteo, Edificio.Hundimientos(), Edificio.DañosPrevios, Edificio.FueReforzada, Edificio.CamposOpcVacios)

            'Regresa el mensaje de error en caso de haberlos
            Return LStatus

        Catch ex As Exception
            ' The message joins the localized ErrorInstancia text, the type name (ToString is not
            ' overridden here), a line break and the exception text.
            LStatus.Add(My.Resources.Mensajes.ErrorInstancia & ToString() & vbNewLine & ex.Message)
            Return LStatus
        End Try

    End Function

    ''' <summary>
    ''' Chooses the text by the global VulUtilerias.IdiomaEsp flag, so the result changes if the
    ''' language is switched between reads.
    ''' </summary>
    Public ReadOnly Property Descripcion As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the current clock time on every read.
    ''' </summary>
    Public ReadOnly Property Fecha As System.DateTime Implements R.ClasesVarias.IVul.Fecha
        Get
            Fecha = Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Pais = ID_Pais.Mexico_MX
        End Get
    End Property

    Public Property ParamGraf As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            ParamGraf = mvar_ParamGraf
        End Get
        Set(value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    ''' <summary>
    ''' Needs Param to have at least two elements. It fills slots 1 to 5 of a six-slot array: 1
    ''' structural loss, 2 contents, 3 building (a copy of 1), 4 a spread built from the structural
    ''' mean, and 5 loss of life. Slot 0 is left unassigned.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        ' DañoSismoMexico receives the cached building state plus Vmax, Gbar(PC), alpha and B1B2
        ' at the floor count.
        Dim DañoTotal(5) As VariableAleatoria

        'Calculo de perdidas
        '-------------------
        Dim auxPer As VariableAleatoria = vulParametrica.DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo,
                mvarNoDePisos, mvarCs, mvarPeriodo, mvarModificador, mvar_h_entrepiso, mvarFi, Vmax, Gbar(PC), mvar_alpha, B1B2(mvarNoDePisos), 2)

        DañoTotal(1) = auxPer

        'PERDIDA RELATIVA DE CONTENIDO

        'Si se pone un 0 en el parámetro, se obtienen los datos del contenido desde el menú gráfico (con distribución triangular)
        If Param(1) = 0 Then
            ' Param(1) = 0 derives contents loss from the structural mean: a centre of mean/2 and
            ' a spread of mean/2·(1−mean/2)·4·√Vmax, triangular on 0 to 1. For example, mean 0.4
            ' and Vmax 0.25 give 0.2 and 0.2·0.8·4·0.5 = 0.32.
            Dim vMedio As Double = auxPer.Central

            DañoTotal(2).Llena(vMedio / 2.0, vMedio / 2.0 * (1.0 - vMedio / 2.0) * 4.0 * System.Math.Sqrt(Vmax), 0.0, 1.0, 1.0, TipoDistribucion.Triangular, False)

            'Si se pone en el parámetro 1, se pide el valor en el formato de edición 
        Else

            ' Any other Param(1) uses the use-based contents model fed with Param(0) and the floor
            ' count.
            DañoTotal(2) = vulParametrica.DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
        End If

        'PERDIDA RELATIVA DE EDIFICIO
        DañoTotal(3) = DañoTotal(1)

        'DESVIACION ESTANDAR DE LA PARTE ESTRUCTURAL 
        '-------------------------------------------       
        Dim vMedia As Double = DañoTotal(1).Central

        ' Repeats the contents formula on the structural mean, so slot 4 matches slot 2 whenever
        ' Param(1) = 0.
        DañoTotal(4).Llena(vMedia / 2, vMedia / 2 * (1 - vMedia / 2) * 4.0 * System.Math.Sqrt(Vmax), 0.0, 1.0, 1.0, TipoDistribucion.Triangular, False)

        'Calculo de pérdidas de vidas
        'Daño, atrapados, victimas, Fatalidad, severidad, pasatiempo
        DañoTotal(5) = vulParametrica.Daño_VidasHumanas(DañoTotal(1).Central, mvar_Atrapados, mvar_Fatalidad, mvar_a, mvar_b, Me.Vmax)

        Return DañoTotal

    End Function

    Public ReadOnly Property Periodo As Double Implements R.ClasesVarias.IVul.Periodo
        Get
            Periodo = mvarPeriodo
        End Get
    End Property

    Public ReadOnly Property Proyecto As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Proyecto = "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            Return R.ClasesVarias.VulFactory.TiposFun.Estructural
        End Get
    End Property

    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso

        AlturaEntrepiso = mvar_h_entrepiso

    End Function

    ''' <summary>
    ''' Vmax enters both spreads through Math.Sqrt, so a negative value makes them NaN.
    ''' </summary>
    <Category("Parámetros")>
    <Description("Velocidad máxima")>
    Public Property Vmax As Double
        Get
            Return mvar_Vmax
        End Get
        Set(value As Double)
            mvar_Vmax = value
        End Set
    End Property

    <Category("Parámetros")>
    <Description("Parámetro constante")>
    Public Property D0 As Double
        Get
            Return mvar_D0
        End Get
        Set(value As Double)
            mvar_D0 = value
        End Set
    End Property

    ''' <summary>
    ''' Indexed by PC in PerdidaRelativa, one value per construction period.
    ''' </summary>
    <Category("Parámetros")>
    <Description("Valores que dependen del periodo de construcción")>
    Public Property Gbar As Double()
        Get
            Return mvar_Gbar
        End Get
        Set(value As Double())
            mvar_Gbar = value
        End Set
    End Property

    <Category("Parámetros")>
    Public Property Etha As Double
        Get
            Return mvar_Etha
        End Get
        Set(value As Double)
            mvar_Etha = value
        End Set
    End Property

    <Category("Parámetros")>
    Public Property Alpha As Double
        Get
            Return mvar_alpha
        End Get
        Set(value As Double)
            mvar_alpha = value
        End Set
    End Property

    <Category("Parámetros")>
    <Description("Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm")>
    Public Property h_entrepiso As Single
        Get
            Return mvar_h_entrepiso
        End Get
        Set(value As Single)
            mvar_h_entrepiso = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to LimitePisos and indexed by floor count in PerdidaRelativa.
    ''' </summary>
    <Category("Parámetros")>
    <Description("Corresponden a un Pointeralpha = 5 según el Sistema R. Depende del número de pisos")>
    Public Property B1B2 As Double()
        Get
            Return mvar_B1B2
        End Get
        Set(value As Double())
            mvar_B1B2 = value
        End Set
    End Property

    <Category("Parámetros para Pérdida Humana")>
    <Description("Factor de fatalidad para el cálculo de pérdidas de vidas")>
    Public Property Fatalidad As Single
        Get
            Return mvar_Fatalidad
        End Get
        Set(value As Single)
            mvar_Fatalidad = value
        End Set
    End Property

    <Category("Parámetros para Pérdida Humana")>
    <Description("Factor de atrapados para el cálculo de pérdidas de vidas")>
    Public Property Atrapados As Single
        Get
            Return mvar_Atrapados
        End Get
        Set(value As Single)
            mvar_Atrapados = value
        End Set
    End Property

    <Category("Parámetros para Pérdida Humana")>
    <Description("Variable para el cálculo de colapso")>
    Public Property a As Single
        Get
            Return mvar_a
        End Get
        Set(value As Single)
            mvar_a = value
        End Set
    End Property

    <Category("Parámetros para Pérdida Humana")>
    <Description("Variable para el cálculo de colapso")>
    Public Property b As Single
        Get
            Return mvar_b
        End Get
        Set(value As Single)
            mvar_b = value
        End Set
    End Property

    Public Property Descrip_ESP As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(value As String)
            mvar_DescripEspañol = value
        End Set
    End Property

    Public Property Descrip_ING As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(value As String)
            mvar_DescripIngles = value
        End Set
    End Property


    ''' <summary>
    ''' These properties index p, Dmax, Nombre and Ys by the use code from CreaInstancia; before
    ''' that call they read index 0.
    ''' </summary>
    <Category("Parámetros para Pérdida de Contenidos")>
    <Description("Variable para el cálculo de pérdidas por contenido")>
    Public ReadOnly Property Cont_p As Single
        Get
            Return p(mvarUso)
        End Get
    End Property
    <Category("Parámetros para Pérdida de Contenidos")>
    <Description("Valor máximo del daño que se puede presentar para este uso")>
    Public ReadOnly Property Cont_dmax As Single
        Get
            Return Dmax(mvarUso)
        End Get
    End Property
    <Category("Parámetros para Pérdida de Contenidos")>
    <Description("Uso que le corresponde al edificio seleccionado")>
    Public ReadOnly Property Cont_Uso As String
        Get
            Return Nombre(mvarUso)
        End Get
    End Property
    <Category("Parámetros para Pérdida de Contenidos")>
    <Description("Parámetro en función de uso y número de pisos de edificio ")>
    Public ReadOnly Property Cont_Ys As Single
        Get
            Return Ys(mvarUso)
        End Get
    End Property
End Class
