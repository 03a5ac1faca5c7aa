Imports System.ComponentModel
Imports System.Math
Imports R.ClasesVarias.VulFactory
Imports R.ClasesVarias
Imports WELTEZO.RandomFunctions

''' <summary>
''' Curvas de Fragilidad
''' </summary>
''' <remarks></remarks>
<Serializable>
Public Class SMex_Muros_01
	Implements R.ClasesVarias.IVul
    Private mvar_Vmax As Double
    ''' <summary>
    ''' Parámetro constante
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros")>
    <Description("Parámetro constante")>
    Public Property D0() As Double
        Get
            Return mvar_D0
        End Get
        Set(value As Double)
            mvar_D0 = value
        End Set
    End Property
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
    'Variables locales para guardar el valor de las propiedades
    'o los resultados de los métodos. Se usan para intercambiar
    'datos entre métodos sin tener que usar argumentos.
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    Private mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica
    '22 Ene 2009
    Private mvarAñoConstruccion As Long
    Private mvarPeriodo, mvarFi, mvarCs, mvarPeriodoDeSitio As Double
    Private mvarNoDePisos As Byte
    '22 _ Feb_2010'
    Private mvarModificador As Double
    Private mvarZonaDiseñoSismo As String
    '27_Jul_2016: Relación de aspecto, método CreaInstancia
    Private eta As Double
    '11_Ago_2020
    Private var_Alpha As Double
    Private var_Gbar As Double

    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function


    ''' <summary>
    ''' Tipo de peligro/amenaza.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Return WELTEZO.HazardGrid.TipoAmenaza.Sismo
        End Get
    End Property

    ''' <summary>
    ''' Responsable del desarrollo de la función
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Función del sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Creación de la instancia y asignación de sus parámetros para un edificio dado.
    ''' </summary>
    ''' <param name="Edificio">edificio de referencia para calcular los parámetros.</param>
    ''' <returns>ArrayList con las inconsistencias en caso de haberlas.</returns>
    ''' <remarks></remarks>
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim Errores As New ArrayList
        ' Error text added in the Catch comes from Mensajes, so its culture is set before any step
        ' that can fail.
        Dim culture As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(culture)
        My.Resources.Mensajes.Culture = culture
        Try
            'calcula B1 y B2, de acuerdo a alpha.
            LimitePisos(Edificio.NoPisos, B1B2)
            mvarNoDePisos = Edificio.NoPisos
            mvarUso = Edificio.UsoInmueble

            'uso de sobrefactores por #pisos
            Select Case Edificio.NoPisos
                Case 1, 2 : SR = 6
                Case 3 : SR = 4
                Case 4 : SR = 3
                Case Else : SR = 2
            End Select
            'Se define Pointeralpha según año de construcción. Se asumen los datos dle Sistema R
            mvarAñoConstruccion = Edificio.FechaConstruccion
            '23 Ene 2009
            If Edificio.FueReforzada Then
                mvarAñoConstruccion = Edificio.FechaRefuerzo
            End If
            PC = PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)
            ' Short columns replace both Alpha and the PC-indexed Gbar with fixed values. PC then
            ' reaches the damage only through eta.
            If Edificio.ColumnasCortas = True Then
                var_Alpha = 6.5625
                var_Gbar = 0.00333
            Else
                var_Alpha = Alpha
                ' Gbar is indexed by PC, so the array must cover every value
                ' PeriodoConstruccion_Mexico can return.
                var_Gbar = Gbar(PC)
            End If
            ' Modificación a eta en función de tipo de suelo, pointeralpha y sobrepeso
            eta = Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)
            'Presentación, 26 de Octubre de 2010'
            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo
            PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, eta, mvarPeriodo, mvarFi)
            'END 22 Ene 2009'
            mvarCs = CoeficienteSismico(mvarNoDePisos, Edificio.SobrePeso)
            '-----17 Feb 2010--------'
            mvarModificador = Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion,
                                    Edificio.Golpeteo, Edificio.Hundimientos, Edificio.DañosPrevios, Edificio.FueReforzada, Edificio.CamposOpcVacios)
            '-----END 17 Feb 2010'
            Return Errores
        Catch ex As Exception
            Errores.Add(My.Resources.Mensajes.ErrorInstancia & ToString() & vbCrLf & ex.Message)
            Return Errores
        End Try
    End Function

    ''' <summary>
    ''' Breve descripción de func.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
	Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
		Get
			If VulUtilerias.IdiomaEsp() Then
				Return mvar_DescripEspañol
			Else
				Return mvar_DescripIngles
			End If
		End Get
	End Property

    ''' <summary>
    ''' Fecha de elaboración.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            ' Returns the current clock time on every read, not a fixed creation date.
            Return Date.Now
        End Get
    End Property

    ''' <summary>
    ''' País al que va dirigida la función (inglaterra, mexico, italia, etc...).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DisplayName("País")>
    <Description("Identificador del país al que va dirigida la funcion de vulnerabilidad")>
    <[ReadOnly](True)>
    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property


    ''' <summary>
    ''' Parámetros necesarios para el correcto despliegue gráfico de la función (valores min y max de las variables).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(Value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = Value
        End Set
    End Property

    ''' <summary>
    ''' Método que calcula el Daño.
    ''' </summary>
    ''' <param name="Intensidad">Valor puntual para el cual se evalua la función</param>
    ''' <param name="Param">Parámetros adicionales necesarios </param>
    ''' <returns>Tupla de 5 variables aleatorias para: daño estructural, pérdida de contenidos, pérdida por reemplazo, tiempo de reparación y pérdidas humanas</returns>
    ''' <remarks></remarks>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        ' Bounds are 0 to 5. Results go in 1 to 5 and index 0 is never filled, so callers read
        ' from index 1.
        Dim Salida(5) As WELTEZO.RandomFunctions.VariableAleatoria

        'Pérdida estructural real
        Salida(1) = DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo, mvarNoDePisos, mvarCs, mvarPeriodo, mvarModificador, mvar_h_entrepiso, mvarFi, Vmax, var_Gbar, var_Alpha, B1B2(mvarNoDePisos), SR)

        'Señal de aplicación del daño en contenidos tradicional
        If Param(1) = 0 Then
            ' Contents loss is a Beta on [0,1] whose mean is half the structural central value.
            ' The spread term mean*(1-mean)*4*Sqrt(Vmax) peaks at Sqrt(Vmax) when the mean is 0.5
            ' and falls to zero at 0 or 1. Example: a central value of 0.4 gives mean 0.2 and
            ' 0.2*0.8*4 = 0.64 times Sqrt(Vmax).
            Salida(2).Llena(Salida(1).Central / 2, Salida(1).Central / 2 * (1 - Salida(1).Central / 2) * 4 * Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)
        Else
            'Señal de aplicación del daño en contenidos nuevo valor
            Salida(2) = DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
        End If


        'Daño estructural ficticio
        Salida(3) = Salida(1)

        'Daño sobre los tiempos de reparación ficticio
        Salida(4).Llena(Salida(1).Central / 2, Salida(1).Central / 2 * (1 - Salida(1).Central / 2) * 4 * Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)

        'Pérdida de vidas humanas
        Salida(5) = Daño_VidasHumanas(Salida(1).Central, mvar_Atrapados, mvar_Fatalidad, mvar_a, mvar_b, mvar_Vmax)

        Return Salida
    End Function

    ''' <summary>
    ''' Periodo de vibración de la estructura (Puede ser vacio -no tener get-).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Periodo() As Double Implements R.ClasesVarias.IVul.Periodo
        Get
            Return mvarPeriodo
        End Get
    End Property

    ''' <summary>
    ''' Nombre del proyecto que dió origen a la función.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Tipo ID de la función..
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            Return TiposFun.Mecanica
        End Get
    End Property

    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        Return mvar_h_entrepiso
    End Function


    ''' <summary>
    ''' Velocidad máxima
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros")>
    <Description("Velocidad máxima")>
    Public Property Vmax() As Double
        Get
            Return mvar_Vmax
        End Get
        Set(value As Double)
            mvar_Vmax = value
        End Set
    End Property


    ''' <summary>
    ''' Donde Gbar=1/v, con v en 1/segundos. d^2=Gbar*A*S elevada a Beta. donde A=Alpha/(2*3.1416^2) y S (No dan el valor), mientras que Beta=1.5-0.5*Log(No Pisos)/Log(40)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros")>
    <Description("Valores que dependen del periodo de construcción y de la zona de microsismo del inmueble")> _
    Public Property Gbar() As Double()
        Get
            Return mvar_Gbar
        End Get
        Set(ByVal Value As Double())
            mvar_Gbar = Value
        End Set
    End Property
    ''' <remarks></remarks>
    <Category("Parámetros")> _
    Public Property Etha() As Double
        Get
            Return mvar_Etha
        End Get
        Set(ByVal Value As Double)
            mvar_Etha = Value
        End Set
    End Property

    ''' <remarks></remarks>
    <Category("Parámetros")> _
    Public Property Alpha() As Double
        Get
            Return mvar_alpha
        End Get
        Set(ByVal Value As Double)
            mvar_alpha = Value
        End Set
    End Property

    '''<remarks></remarks>
    <Category("Parámetros")>
    <Description("Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm")> _
    Public Property h_entrepiso() As Single
        Get
            Return mvar_h_entrepiso
        End Get
        Set(ByVal Value As Single)
            mvar_h_entrepiso = Value
        End Set
    End Property

    ''' <remarks></remarks>
    <Category("Parámetros")>
    <Description("Corresponden a un Pointeralpha=2 según el Sistema R. Depende del número de pisos")> _
    Public Property B1B2() As Double()
        Get
            Return mvar_B1B2
        End Get
        Set(ByVal Value As Double())
            mvar_B1B2 = Value
        End Set
    End Property

    ''' <remarks></remarks>
    <Category("Parámetros para Pérdida Humana")> _
    <Description("Factor de fatalidad para el cálculo de pérdidas de vidas")> _
    Public Property Fatalidad() As Single
        Get
            Return mvar_Fatalidad
        End Get
        Set(ByVal Value As Single)
            mvar_Fatalidad = Value
        End Set
    End Property

    ''' <remarks></remarks>
    <Category("Parámetros para Pérdida Humana")> _
    <Description("Factor de atrapados para el cálculo de pérdidas de vidas")> _
    Public Property Atrapados() As Single
        Get
            Return mvar_Atrapados
        End Get
        Set(ByVal Value As Single)
            mvar_Atrapados = Value
        End Set
    End Property


    '*********************************'
    '*          Propiedades          *'
    '*********************************'
    '*Private variables holding values'

    '************************************************************************************'
    '************************ PARÁMETROS PARA MASA EN INTERIOR - punto 8*************************'
    '************************************************************************************'
    ' Variable para el cálculo de factor de colapso
    <Category("Parámetros para Pérdida Humana")> _
    <Description("Variable para el cálculo del factor de colapso")> _
    Public Property a() As Single
        Get
            Return mvar_a
        End Get
        Set(ByVal Value As Single)
            mvar_a = Value
        End Set
    End Property
    ' Variable para el cálculo de colapso ; Guía de Aplicación HAZUS'
    <Category("Parámetros para Pérdida Humana")> _
    <Description("Variable para el cálculo del factor de colapso")> _
    Public Property b() As Single
        Get
            Return mvar_b
        End Get
        Set(ByVal Value As Single)
            mvar_b = Value
        End Set
    End Property

    Private Function CoeficienteSismico(ByVal NoPisos As Integer, ByVal SobrePeso As Boolean) As Double
        ' One floor gives 0.3, two give 0.275 and three give 0.25. Zero and four or more fall to
        ' 0.225.
        Select Case mvarNoDePisos
            Case 1 : CoeficienteSismico = 0.3
            Case 2 : CoeficienteSismico = 0.275
            Case 3 : CoeficienteSismico = 0.25
            Case Else : CoeficienteSismico = 0.225
        End Select
        If SobrePeso Then
            ' Overweight divides the coefficient by 1.15 and rounds to Single, so 0.3 becomes
            ' about 0.26087.
            CoeficienteSismico = CSng(CoeficienteSismico / 1.15)
        End If
    End Function
    ''' <summary>
    ''' Descripción de la función en español
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Description("Descripción del funcional en español")> _
    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property

    ''' <summary>
    ''' Descripción de la función en inglés
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Description("Descripción del funcional en inglés")> _
    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property
    <Category("Parámetros para Pérdida de Contenidos")>
    <Description("Variable para el cálculo de pérdidas por contenido")>
    Public ReadOnly Property Cont_p() As Single
        Get
            ' Indexed by mvarUso, which is set only in CreaInstancia, so before that these lookups
            ' use usage 0.
            Return vulParametrica.p(mvarUso)
        End Get
    End Property

    <Category("Parámetros para Pérdida de Contenidos")>
    <Description("Valor máximo del daño que se puede presentar para este uso")>
    Public ReadOnly Property Cont_dmax() As Single
        Get
            Return vulParametrica.Dmax(mvarUso)
        End Get
    End Property

    <Category("Parámetros para Pérdida de Contenidos")>
    <Description("Uso que le corresponde al edificio seleccionado")>
    Public ReadOnly Property Cont_Uso() As String
        Get
            Return vulParametrica.Nombre(mvarUso)
        End Get
    End Property

    <Category("Parámetros para Pérdida de Contenidos")>
    <Description("Parámetro en función de uso y número de pisos de edificio ")>
    Public ReadOnly Property Cont_Ys() As Single
        Get
            Return vulParametrica.Ys(mvarUso)
        End Get
    End Property

    'Tipo de uso que será asignado a la instancia'
    Private mvarUso As Integer
    'Pointer alpha'
    Private PC As Integer
    'Sobre esfuerzo por número de pisos'
    Private SR As Single
End Class
