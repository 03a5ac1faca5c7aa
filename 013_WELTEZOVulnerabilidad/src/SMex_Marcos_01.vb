Imports System.ComponentModel
Imports System.Math
Imports R.ClasesVarias.VulFactory
Imports R.ClasesVarias
Imports Crisis.Geometry
Imports WELTEZO.RandomFunctions

''' <summary>
''' Curvas de Fragilidad
''' </summary>
''' <remarks></remarks>
<Serializable>
Public Class SMex_Marcos_01
    Implements R.ClasesVarias.IVul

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

    ''' <summary>
    ''' Valores que dependen del periodo de construcción y de la zona de microsismo del inmueble
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros")>
    <Description("Valores que dependen del periodo de construcción y de la zona de microsismo del inmueble")>
    Public Property Gbar() As Double()
        Get
            Return mvar_Gbar
        End Get
        Set(ByVal Value As Double())
            mvar_Gbar = Value
        End Set
    End Property
    Private mvar_Gbar() As Double

    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros")>
    Public Property Etha() As Double
        Get
            Return mvar_Etha
        End Get
        Set(ByVal Value As Double)
            mvar_Etha = Value
        End Set
    End Property
    Private mvar_Etha As Double

    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros")>
    Public Property Alpha() As Double()
        Get
            Return mvar_alpha
        End Get
        Set(ByVal Value As Double())
            mvar_alpha = Value
        End Set
    End Property
    Private mvar_alpha() As Double

    ''' <summary>
    ''' Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año &lt; 1993 y 2)año &lt;= 1993. Unidades en cm
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros")>
    <Description("Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm")>
    Public Property h_entrepiso() As Single()
        Get
            Return mvar_h_entrepiso
        End Get
        Set(ByVal Value As Single())
            mvar_h_entrepiso = Value
        End Set
    End Property
    Private mvar_h_entrepiso() As Single

    ''' <summary>
    ''' Corresponden a un Pointeralpha=6 según el Sistema R. Depende del número de pisos
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros")>
    <Description("Corresponden a un pointeralpha=6 según el Sistema R. Depende del número de pisos")>
    Public Property B1B2() As Double()
        Get
            Return mvar_B1B2
        End Get
        Set(ByVal Value As Double())
            mvar_B1B2 = Value
        End Set
    End Property
    Private mvar_B1B2() As Double

    ''' <summary>
    ''' Factor de fatalidad para el cálculo de pérdidas de vidas
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros para Pérdida Humana")>
    <Description("Factor de fatalidad para el cálculo de pérdidas de vidas")>
    Public Property Fatalidad() As Single
        Get
            Return mvar_Fatalidad
        End Get
        Set(ByVal Value As Single)
            mvar_Fatalidad = Value
        End Set
    End Property
    Private mvar_Fatalidad As Single

    ''' <summary>
    ''' Factor de atrapados para el cálculo de pérdidas de vidas
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros para Pérdida Humana")>
    <Description("Factor de atrapados para el cálculo de pérdidas de vidas")>
    Public Property Atrapados() As Single
        Get
            Return mvar_Atrapados
        End Get
        Set(ByVal Value As Single)
            mvar_Atrapados = Value
        End Set
    End Property
    Private mvar_Atrapados As Single

    ' Variable para el cálculo de factor de colapso
    <Category("Parámetros para Pérdida Humana")>
    <Description("Variable para el cálculo de colapso")>
    Public Property a() As Single
        Get
            Return mvar_a
        End Get
        Set(ByVal Value As Single)
            mvar_a = Value
        End Set
    End Property
    Private mvar_a As Single

    ' Variable para el cálculo de factor de colapso
    <Category("Parámetros para Pérdida Humana")>
    <Description("Variable para el cálculo de colapso")>
    Public Property b() As Single
        Get
            Return mvar_b
        End Get
        Set(ByVal Value As Single)
            mvar_b = Value
        End Set
    End Property
    Private mvar_b As Single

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
    '13_Ago_2020'
    Private PC As Integer
    Private var_Alpha As Double
    Private var_Gbar As Double
    ''' <summary>
    ''' 1 or 2 after CreaInstancia, 0 before it. It selects the storey height for both
    ''' AlturaEntrepiso and the damage call.
    ''' </summary>
    Private h As Integer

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
            Return "JDL"
        End Get
    End Property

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
    ''' Coeficiente de pseudo-aceleración
    ''' </summary>
    ''' <param name="NoPisos">No de pisos</param>
    ''' <param name="SobrePeso">Sobrepeso y otros</param>
    ''' <remarks></remarks>
    Private Function CoeficienteSismico(ByVal Coordenadas As PointType, ByVal ZonaAgrupacionSismo As String,
                                     ByVal TipoSuelo As Byte, ByVal UsoInmueble As Integer, ByVal PeriodoConstr As Integer,
                                        ByVal NoPisos As Integer, ByVal SobrePeso As Boolean) As Double
        ' CoeficienteSismicoMexico receives the mvarAñoConstruccion field rather than an argument,
        ' so the year must be stored before this runs.
        CoeficienteSismico = CoeficienteSismicoMexico(Coordenadas, mvarAñoConstruccion, ZonaAgrupacionSismo, TipoSuelo, UsoInmueble, PeriodoConstr, SobrePeso)

        '20 Jun 2013.
        Select Case NoPisos
            Case 1 : CoeficienteSismico = CSng(CoeficienteSismico * 1.5)
            Case 2 : CoeficienteSismico = CSng(CoeficienteSismico * 1.4)
            Case 3 : CoeficienteSismico = CSng(CoeficienteSismico * 1.3)
            Case 4 : CoeficienteSismico = CSng(CoeficienteSismico * 1.2)
            Case 5 : CoeficienteSismico = CSng(CoeficienteSismico * 1.1)
        End Select
    End Function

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
        ' h stays 0 until CreaInstancia runs, so a call before that reads element 0 of
        ' h_entrepiso.
        Return mvar_h_entrepiso(h)
    End Function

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
            SR = 2

            'Se define Pointeralpha según año de construcción. Se asumen los datos dle Sistema R
            mvarAñoConstruccion = Edificio.FechaConstruccion
            '23 Ene 2009
            If Edificio.FueReforzada Then
                mvarAñoConstruccion = Edificio.FechaRefuerzo
            End If
            PC = PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)
            ' Short columns replace Alpha and Gbar with fixed values. PC still reaches eta and the
            ' seismic coefficient.
            If Edificio.ColumnasCortas = True Then
                var_Alpha = 6.5625
                var_Gbar = 0.00333
            Else
                ' Here Alpha and Gbar are both arrays indexed by PC, so both must cover every
                ' value PeriodoConstruccion_Mexico can return.
                var_Alpha = Alpha(PC)
                var_Gbar = Gbar(PC)
            End If

            ' Modificación a eta en función de tipo de suelo, pointeralpha y sobrepeso
            Dim eta As Double = Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)

            '_____________uso de alturas en función del PC: debajo o arriba de año 1993_________
            'asignación de alturas' y uso de altura en función del periodo de construcción'
            ' Para uso en la función del daño de la altura
            If mvarAñoConstruccion < 1993 Then
                h = 1
            Else
                h = 2
            End If
            'Presentación, 26 de Octubre de 2010'
            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo

            'USO DE LOS PERIODOS DEL ESPECTRO REDUCIDO DE DISEÑO' 17/04/2012'
            PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, eta, mvarPeriodo, mvarFi)
            'END 22 Ene 2009'
            mvarCs = CoeficienteSismico(Edificio.Coordenadas, Edificio.ZonaDiseñoPorSismo,
                                        Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, mvarNoDePisos, Edificio.SobrePeso)
            '-----17 Feb 2010--------'
            mvarModificador = Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion,
                                    Edificio.Golpeteo, Edificio.Hundimientos, Edificio.DañosPrevios, Edificio.FueReforzada, Edificio.CamposOpcVacios)

            '-----END 17 Feb 2010'
            Return Errores
        Catch ex As Exception
            ' Any exception ends set-up with a single message in the list. Fields assigned before
            ' the failure, such as h or PC, keep their new values. An empty list means success.
            Errores.Add(My.Resources.Mensajes.ErrorInstancia & ToString() & vbCrLf & ex.Message)
            Return Errores
        End Try
    End Function

    ''' <summary>
    ''' Método que calcula el Daño
    ''' </summary>
    ''' <param name="Intensidad">Valor puntual para el cual se evalua la función</param>
    ''' <param name="Param">Parámetros adicionales necesarios</param>
    ''' <returns>Tupla de 5 variables aleatorias para: daño estructural, pérdida de contenidos, pérdida por reemplazo, tiempo de reparación y pérdidas humanas</returns>
    ''' <remarks></remarks>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        ' Bounds are 0 to 5. Only indices 1 to 5 are filled, and callers read from index 1.
        Dim Salida(5) As WELTEZO.RandomFunctions.VariableAleatoria

        'Pérdida estructural real
        Salida(1) = DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo, mvarNoDePisos, mvarCs, mvarPeriodo,
                mvarModificador, mvar_h_entrepiso(h), mvarFi, Vmax, var_Gbar, var_Alpha, B1B2(mvarNoDePisos), SR)

        'Señal de aplicación del daño en contenidos tradicional
        If Param(1) = 0 Then
            ' Beta on [0,1] with mean half the structural central value and spread term
            ' mean*(1-mean)*4*Sqrt(Vmax). Example: a central value of 1 gives mean 0.5 and the
            ' largest spread, Sqrt(Vmax). A central value of 0 gives mean 0 and no spread.
            Salida(2).Llena(Salida(1).Central / 2, Salida(1).Central / 2 * (1 - Salida(1).Central / 2) * 4 * Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)
        Else
            'Señal de aplicación del daño en contenidos nuevo valor
            Salida(2) = DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
        End If

        'Daño estructural ficticio
        Salida(3) = Salida(1)

        'Daño sobre los tiempos de reparación ficticio
        Salida(4).Llena(Salida(1).Central / 2, Salida(1).Central / 2 * (1 - Salida(1).Central / 2) * 4 * Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)

        'Pérdida de vidas humanas.
        Salida(5) = Daño_VidasHumanas(Salida(1).Central, mvar_Atrapados, mvar_Fatalidad, mvar_a, mvar_b, mvar_Vmax)

        Return Salida
    End Function

    ''' <summary>
    ''' Periodo de vibración de la estructura (Puede ser vacio -no tener get-)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Periodo() As Double Implements R.ClasesVarias.IVul.Periodo
        Get
            Return mvarPeriodo
        End Get
    End Property

    ''' <remarks></remarks>
     <Category("Parámetros")>
    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property

    '''<remarks></remarks>
    <Description("Breve descripción del funcional en inglés")> _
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
    'Sobre esfuerzo por número de pisos'
    Private SR As Single
End Class
