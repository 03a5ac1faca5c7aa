Imports System.ComponentModel
Imports System.Globalization
Imports R.ClasesVarias
Imports WELTEZO.Vulnerabilidad.My.Resources


''' <summary>
''' Vulnerability function for reinforced-concrete frames. An instance keeps the results of its last
''' CreaInstancia call, and PerdidaRelativa, Periodo, AlturaEntrepiso and the Cont_ properties read
''' them, so CreaInstancia must run for each building before any of these.
''' </summary>
<Serializable()> Public Class SMex_Marcos_05
    Implements IVul


#Region "Variables a utilizar"
    Private mvar_Vmax As Double
    Private mvar_D0 As Double
    Private mvar_Gbar As Double() 'Valores segun el periodo de construccion 
    Private mvar_Etha As Double
    Private mvar_alpha As Double
    Private mvar_h_entrepiso As Single() 'Altura del entrepiso
    Private mvar_B1B2 As Double()
    Private mvar_b As Single
    Private mvar_a As Single
    Private mvar_Fatalidad As Single 'Factor de fatalidad
    Private mvar_Atrapados As Single 'Factor de atrapados
    '----------------DATOS GENERALES---------------------------
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String 'Descripcion de la función

    Private mvar_ParamGraf As New ClaseGrafica

    ''' <summary>
    ''' Variables para guardar propiedades y resultados válidos de la última corrida
    ''' </summary>
    Private mvarAñoConstruccion As Long
    Private mvarPeriodo As Double
    Private mvarFi As Double 'Factor de participación modal
    Private mvarCs As Double
    Private mvarPeriodoDeSitio As Double
    Private mvarNoDePisos As Byte
    Private mvarModificador As Double
    Private mvarZonaDiseñoSismo As String
    Private PC As Integer 'Pr        
    Private var_alpha As Double
    Private var_Gbar As Double
    Private h As Integer
    Private mvarUso As Integer
#End Region


    ''' <summary>
    ''' Superclon de la variable
    ''' </summary>
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        'Usa la nueva forma de clonación profunda
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Of SMex_Marcos_05)(Me)
    End Function
    ''' <summary>
    ''' Amenaza para la que fue diseñada la función
    ''' </summary>
    Public ReadOnly Property Amenaza As HazardGrid.TipoAmenaza Implements IVul.Amenaza
        Get
            Return HazardGrid.TipoAmenaza.Sismo
        End Get
    End Property
    ''' <summary>
    ''' Creador de la funcion
    ''' </summary>
    Public ReadOnly Property Creador As String Implements IVul.Creador
        Get
            Return "Función del sistema R"
        End Get
    End Property
    ''' <summary>
    ''' Crea instancia
    ''' </summary>
    ''' <param name="Edificio">Datos de un edificio</param>
    Public Function CreaInstancia(Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim mensaje As New ArrayList
        ' The culture held before CargarIdioma is put back on Mensajes after it.
        Dim actC As Globalization.CultureInfo = Mensajes.Culture
        CargarIdioma(actC)
        Mensajes.Culture = actC
        Try
            'se verifica si el numero de pisos del edificio a evaluar esta dentro del intervalo del rango permitido
            Call LimitePisos(Edificio.NoPisos, B1B2)
            ' The storey count has just been checked against B1B2. If that check throws, nothing
            ' here is stored and the catch reports it.
            mvarNoDePisos = Edificio.NoPisos
            mvarUso = Edificio.UsoInmueble

            'Se obtiene el año de construcción
            mvarAñoConstruccion = Edificio.FechaConstruccion

            'Se verifica si el edificio ha sido rehabilitado
            If Edificio.FueReforzada Then mvarAñoConstruccion = Edificio.FechaRefuerzo

            'Se calcula el periodo de construcción
            PC = PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)

            ' By this point the reinforcement year has replaced the construction year for PC, h
            ' and the seismic coefficient. Short columns replace the configured Alpha and Gbar(PC)
            ' with fixed values.
            If Edificio.ColumnasCortas = True Then
                var_alpha = 6.5625
                var_Gbar = 0.00333
            Else
                var_alpha = Alpha
                ' Gbar must have an entry at index PC.
                var_Gbar = Gbar(PC)
            End If

            'Se modifica el parámetro de ductilidad en función del daño previo, si lo tuviera.
            Dim Etha_modificada As Double = Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)

            'Se obtiene el valor de acuerdo al rango del periodo de construcción 'Se determina un periodo de construcciones anteriores a 1993, periodo inferior y superior a partir de dicho año
            If mvarAñoConstruccion < 1993 Then h = 1 Else h = 2

            'Se obtiene el periodo de sitio del edificio
            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio


            'Se obtiene la zona de Diseño por sismo
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo

            'Se obtiene el periodo fundamental
            PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, Etha_modificada, mvarPeriodo, mvarFi)

            'Se detemina el coeficiente sismico del edificio evaluado, el cual no depende de la curva de Peligro, se lo lleva por dentro 
            mvarCs = Me.CoeficienteSismico(Edificio.Coordenadas, Edificio.ZonaDiseñoPorSismo, Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, mvarNoDePisos, Edificio.SobrePeso)

            'Se obtinen los castigos del edificio a partir de los campos de irregularidades
            mvarModificador = Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion, Edificio.Golpeteo, Edificio.Hundimientos, Edificio.DañosPrevios, Edificio.FueReforzada, Edificio.CamposOpcVacios)

            ' An empty list means the instance was built without error.
            CreaInstancia = mensaje

        Catch ex As Exception
            ' The exception is not rethrown, and the caller gets a list with one message. Fields
            ' assigned before the failure keep their new values, and the rest keep those of the
            ' previous call.
            mensaje.Add(Mensajes.ErrorInstancia + ToString() + vbCrLf + ex.Message)

            CreaInstancia = mensaje
        End Try
    End Function
    ''' <summary>
    ''' Descripcion de la funcion que se mostrara en el cuadro de propiedades
    ''' La podemos cambiar sin problema, la idea es que se vea bonito y explique que hace nuestra función
    ''' </summary>
    Public ReadOnly Property Descripcion As String Implements IVul.Descripcion
        Get
            ' The language is chosen by the shared VulUtilerias.IdiomaEsp flag on each read.
            If VulUtilerias.IdiomaEsp Then Return mvar_DescripEspañol Else Return mvar_DescripIngles
        End Get
    End Property
    ''' <summary>
    ''' Fecha en que grabo la funcion
    ''' </summary>
    Public ReadOnly Property Fecha As Date Implements IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property
    Public ReadOnly Property Pais As ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property
    ''' <summary>
    ''' Almacena los parametros para graficar las funciones
    ''' </summary>
    Public Property ParamGraf As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property
#Region "Funcion de vulnerabilidad"
    ''' <summary>
    ''' Funcion de vulnerabilidad que calcula el daño esperado para las diferentes componentes.
    ''' Normalmente una VF (Variable Aleatoria) para el tipo de dano,depende de una o mas variable(s),
    ''' descrita(s) en VarNecesarias:
    ''' </summary>
    ''' <param name="Intensidad">Intensidad con el cual se calcularan los factores de dano</param>
    ''' <remarks>
    ''' 1) Daño Estructural
    ''' 2) Daño de Contenidos
    ''' 3) Daño no Estructural en Fachadas
    ''' 4) Daño no Estructural Sensible a Derivas, no debe sobrepasar los 0.3
    ''' 5) Daño de Victimas
    ''' NOTA: Cada factor tambien trae 2 medidas mas de dispersion y asimetrias(D4,D5)
    '''   los cuales no estan definidos en esta funcion.
    '''   Si solo se trabaja con el daño se puede omitir.
    ''' </remarks>
    Public Function PerdidaRelativa(Intensidad As Double, Param() As Double) As RandomFunctions.VariableAleatoria() Implements IVul.PerdidaRelativa
        ' Slots 1 to 5 are filled, and slot 0 keeps its default value.
        Dim Dano(5) As RandomFunctions.VariableAleatoria 'Arreglo para almacenar las pérdidas relativas


        ' Reads only state stored by the last CreaInstancia call. h picks the storey height: index
        ' 1 before 1993, index 2 from 1993 on, using the reinforcement year when there is one.
        ' mvarNoDePisos must be a valid index into B1B2.
        Dano(1) = VulParametrica.DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo, mvarNoDePisos, mvarCs, mvarPeriodo, mvarModificador, mvar_h_entrepiso(h), mvarFi, Vmax, var_Gbar, var_alpha, B1B2(mvarNoDePisos), 2)

        'Pérdida en contenidos 
        If Param(1) = 0 Then ''1= si se puede saber la perdida en contenidos
            ' When the contents loss is not known (Param(1) = 0), it is approximated by a
            ' generalized beta bounded by 0 and 1. Its mean is half the structural central value.
            ' Its second parameter is mean times (1 - mean) times 4 times the square root of Vmax.
            ' For a structural central value of 0.4 and Vmax of 0.25 this gives mean 0.2 and 0.2 ×
            ' 0.8 × 4 × 0.5 = 0.32.
            Dano(2).Llena(Dano(1).Central / 2, Dano(1).Central / 2 * (1 - Dano(1).Central / 2) * 4 * Math.Sqrt(Vmax), 0, 1, 1, RandomFunctions.TipoDistribucion.BetaGeneralizada, False)
        Else
            ' Otherwise Param(0) is passed on with the use and the storey count, so Param must
            ' hold at least two elements.
            Dano(2) = VulParametrica.DañoContenidos(mvarUso, Param(0), mvarNoDePisos)

        End If

        ' Facade loss takes the structural distribution. The drift-sensitive loss below is built
        ' the same way as the contents fallback.
        Dano(3) = Dano(1) 'Puesto que el dano de entrepiso es igual al del activador, por esta razon son los mismos parámetros 

        'Daño a los elementos no estructurales
        Dano(4).Llena(Dano(1).Central / 2, Dano(1).Central / 2 * (1 - Dano(1).Central / 2) * 4 * Math.Sqrt(Vmax), 0, 1, 1, RandomFunctions.TipoDistribucion.BetaGeneralizada, False)


        'Perdidas humanas
        Dano(5) = VulParametrica.Daño_VidasHumanas(Dano(1).Central, mvar_Atrapados, mvar_Fatalidad, mvar_a, mvar_b, mvar_Vmax)


        PerdidaRelativa = Dano
    End Function
#End Region
    ''' <summary>
    ''' Periodo fundamental de la estructura que debe ser guardado en el momento en que se realiza el cálculo de CreaInstancia
    ''' Este Periodo fundamental se usa para el espectro de peligro
    ''' </summary>
    Public ReadOnly Property Periodo As Double Implements IVul.Periodo
        Get
            ' Zero until CreaInstancia has run.
            Periodo = mvarPeriodo
        End Get
    End Property
    ''' <summary>
    ''' Proyecto al que pertenece la funcion
    ''' </summary>
    Public ReadOnly Property Proyecto As String Implements IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property
    ''' <summary>
    ''' Tipo de función
    ''' </summary>
    Public ReadOnly Property TipoFuncion As VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.Continua
        End Get
    End Property
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        ' Before CreaInstancia, h is zero and this returns the element at index 0.
        Return mvar_h_entrepiso(h)
    End Function

    <Description("Velocidad máxima"), Category("Parámetros")>
    Public Property Vmax() As Double
        Get
            Return mvar_Vmax

        End Get

        Set(value As Double)
            mvar_Vmax = value
        End Set
    End Property
    <Description("Parámetro constante"), Category("Parámetros")> Public Property D0() As Double
        Get
            Return mvar_D0

        End Get

        Set(value As Double)
            mvar_D0 = value
        End Set
    End Property
    ''' <summary>
    ''' Indexed by the period of construction PC. Not used when the building has short columns.
    ''' </summary>
    <Description("Valores que dependen del periodo de construcción"), Category("Parámetros")>
    Public Property Gbar() As Double()
        Get
            Return mvar_Gbar
        End Get
        Set(value As Double())
            mvar_Gbar = value
        End Set
    End Property
    <Category("Parámetros")> Public Property Etha() As Double
        Get
            Return mvar_Etha
        End Get
        Set(value As Double)
            mvar_Etha = value
        End Set
    End Property
    <Category("Parámetros")> Public Property Alpha() As Double
        Get
            Return mvar_alpha
        End Get
        Set(value As Double)
            mvar_alpha = value
        End Set
    End Property
    <Description("Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm"),
       Category("Parámetros")> Public Property h_entrepiso() As Single()
        Get
            Return mvar_h_entrepiso
        End Get
        Set(value As Single())
            mvar_h_entrepiso = value
        End Set
    End Property
    ''' <summary>
    ''' PerdidaRelativa indexes this array by the storey count, and CreaInstancia checks the count
    ''' against it.
    ''' </summary>
    <Description("Corresponden a un Pointeralpha = 4 según el Sistema R. Depende del número de pisos"),
       Category("Parámetros")> Public Property B1B2() As Double()
        Get
            Return mvar_B1B2
        End Get
        Set(value As Double())
            mvar_B1B2 = value
        End Set
    End Property
    <Description("Factor de fatalidad para el cálculo de pérdidas de vidas"), Category("Parámetros para Pérdida Humana")> Public Property Fatalidad() As Single
        Get
            Return mvar_Fatalidad
        End Get
        Set(value As Single)
            mvar_Fatalidad = value
        End Set
    End Property
    <Description("Factor de atrapados para el cálculo de pérdidas de vidas"), Category("Parámetros para Pérdida Humana")> Public Property Atrapados() As Single
        Get
            Return mvar_Atrapados
        End Get
        Set(value As Single)
            mvar_Atrapados = value
        End Set
    End Property
    <Description("Variable para el cálculo de colapso"), Category("Parámetros para Pérdida Humana")> Public Property a() As Single
        Get
            Return mvar_a

        End Get

        Set(value As Single)
            mvar_a = value
        End Set

    End Property
    <Description("Variable para el cálculo de colapso"), Category("Parámetros para Pérdida Humana")> Public Property b() As Single
        Get
            Return mvar_b

        End Get
        Set(value As Single)
            mvar_b = value
        End Set

    End Property
#Region "Funciones del coeficiente sismico"
    ''' <summary>
    ''' Calculo del coeficiente sismo del edificio que sera evaluado 
    ''' El coeficiente sismo no depende de las coordenadas del edificio
    ''' </summary>
    Private Function CoeficienteSismico(Coordenadas As Crisis.Geometry.PointType, ZonaAgrupacionSismo As String, TipoSuelo As Byte, UsoInmueble As Integer, PeriodoConstr As Integer, NoPisos As Integer, SobrePeso As Boolean) As Double
        Dim Cs As Double


        ' This call reads the field mvarAñoConstruccion, not a parameter. CreaInstancia must
        ' therefore set the year, including the reinforcement year, before it calls this function.
        Cs = VulParametrica.CoeficienteSismicoMexico(Coordenadas, mvarAñoConstruccion, ZonaAgrupacionSismo, TipoSuelo, UsoInmueble, PeriodoConstr, SobrePeso)

        ' Low buildings get a higher coefficient. One to five storeys multiply it by 1.5, 1.4,
        ' 1.3, 1.2 and 1.1, and six or more keep it unchanged. For example, 0.20 on two storeys
        ' becomes 0.28.
        Select Case NoPisos
            Case 1
                ' CSng rounds each product to Single precision before it is stored back in the
                ' Double.
                Cs = CSng(Cs * 1.5)
            Case 2
                Cs = CSng(Cs * 1.4)
            Case 3
                Cs = CSng(Cs * 1.3)
            Case 4
                Cs = CSng(Cs * 1.2)
            Case 5
                Cs = CSng(Cs * 1.1)
            Case Else
                'save the multiplier as 1
        End Select
        CoeficienteSismico = Cs
    End Function
#End Region
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(value As String)
            mvar_DescripEspañol = value
        End Set
    End Property
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(value As String)
            mvar_DescripIngles = value
        End Set
    End Property

    <Description("Variable para el cálculo de pérdidas por contenido"), Category("Parámetros para Pérdida de Contenidos")> Public ReadOnly Property Cont_p() As Single
        Get
            ' mvarUso is set by CreaInstancia. Before that, these Cont_ properties read use 0.
            Return VulParametrica.p(mvarUso)
        End Get
    End Property
    <Description("Valor máximo del daño que se puede presentar para este uso"), Category("Parámetros para Pérdida de Contenidos")> Public ReadOnly Property Cont_dmax() As Single
        Get
            Return VulParametrica.Dmax(mvarUso)
        End Get
    End Property
    <Description("Uso que le corresponde al edificio seleccionado"), Category("Parámetros para Pérdida de Contenidos")> Public ReadOnly Property Cont_Uso() As String
        Get
            Return VulParametrica.Nombre(mvarUso)
        End Get
    End Property
    <Description("Parámetro en función de uso y número de pisos de edificio "), Category("Parámetros para Pérdida de Contenidos")> Public ReadOnly Property Cont_Ys() As Single
        Get
            Return VulParametrica.Ys(mvarUso)
        End Get
    End Property
End Class
