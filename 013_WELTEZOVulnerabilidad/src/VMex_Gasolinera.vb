Imports R.ClasesVarias
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions
Imports WELTEZO.CopiaProfunda
Imports System.Globalization

''' <summary>
''' Funciones de vulnerabilidad para gasolineras dañadas por viento
''' </summary>
<Serializable()>
Public Class VMex_Gasolinera
    Implements R.ClasesVarias.IVul
    ''' <summary>
    ''' Constante de adimensionalización
    ''' </summary>
    Private mvar_GammaBar As Single
    Private mvar_Ro As Single
    ''' <summary>
    ''' Propiedad que guarda la definición de la gráfica de perdidas en terminos de intensidad
    ''' </summary>
    Private mvar_ParamGraf As ClaseGrafica = New ClaseGrafica
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String

    Private mvarModificador As Double
#Region "Interfaz"
    '''<summary>Crea un Duplicado del objeto que lo llama.</summary>
    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function
    ''' <summary>Amenaza a la que pertenece la presente Vulnerabilidad.</summary>
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza _
Implements R.ClasesVarias.IVul.Amenaza
        Get
            Return TipoAmenaza.Viento
        End Get
    End Property

    ''' <summary>Técnico responsable de la creación</summary>
    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property
    ''' <summary>Calcula el modificador por castigos de viento a partir de las características del edificio</summary>
    ''' <param name="Edificio">Objeto con las propiedades principales necesarias para
    ''' crear instancias de vulnerabilidad</param>
    ''' <returns>Colección vacía, o con el mensaje de error si no se pudo crear la instancia</returns>
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList _
    Implements R.ClasesVarias.IVul.CreaInstancia
        Dim Instances As New ArrayList
        Dim tmpCult As CultureInfo = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(tmpCult)
        My.Resources.Mensajes.Culture = tmpCult
        Try
            mvarModificador = vulParametrica.CastigosViento(Edificio.TipoCubierta, Edificio.FormaCubierta, _
            Edificio.IrrePlanta, Edificio.ObjetosCerca, _
            Edificio.Azotea, _
            Edificio.TipoVentanas, Edificio.TamañoCristal, Edificio.TipoDomos, Edificio.SoporteVentanas, _
            Edificio.PorcentajeCristalFachada, _
            Edificio.PorcentajeDomos, Edificio.Fachada)
            Return Instances
        Catch ex As Exception
            Instances.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbCrLf & ex.Message)
            Return Instances
        End Try
    End Function

    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    ''' <summary>Fecha actual</summary>
    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property
    ''' <summary>
    ''' Nombre del pais al que pertenece la función de vulnerabilidad
    ''' </summary>
    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return R.ClasesVarias.ID_Pais.Mexico
        End Get
    End Property

    ''' <summary>
    ''' Propiedad que guarda la definición de la gráfica de perdidas en terminos de intensidad
    ''' </summary>
    Public Property ParamGraf() As ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property
    ''' <summary>Función que calcula el valor de perdidas como porcentaje de pérdidas
    ''' tomando como entrada el valor de intensidad en la misma unidad con que se definieron
    ''' los parámetros de la función</summary>
    ''' <param name="Intensidad">Variable mediante la cual se van a calcular
    ''' las pérdidas según los parámetros contenidos en la función</param>
    ''' <param name="Param">Arreglo de parámetros de la función</param>
    ''' <returns>Valor de pérdidas fraccionales para la edificación definida por los Parámetros</returns>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim Perdida(5) As VariableAleatoria

        'Item(1) Daño
        Perdida(1) = vulParametrica.DañoViento(Intensidad, _
        mvar_GammaBar, _
        mvar_Ro, Vmax, mvarModificador)
        Perdida(2).Llena(Perdida(1).Central * 1.33, Perdida(1).Dispersion * 1.33, 0, 1, 1, RandomFunctions.TipoDistribucion.Uniforme, False)
        Perdida(3).Llena(Perdida(1).Central * 1.54, Perdida(1).Dispersion * 1.54, 0, 1, 1, RandomFunctions.TipoDistribucion.Uniforme, False)
        Perdida(4).Llena(Perdida(1).Central * 2, Perdida(1).Dispersion * 2, 0, 1, 1, RandomFunctions.TipoDistribucion.Uniforme, False)
        'Colapso
        Perdida(5).Llena(0, 0, 0, 1, 1, RandomFunctions.TipoDistribucion.Uniforme, False)

        Return Perdida
    End Function
    ''' <summary>Periodo de retorno que la función de vulnerabilidad maneja internamente</summary>
    ''' <returns>Valor numérico de tipo Double que indica el periodo de retorno del modelo</returns>
    Public ReadOnly Property Periodo() As Double Implements R.ClasesVarias.IVul.Periodo
        Get
            Return 0
        End Get
    End Property
    ''' <summary>Nombre del proyecto que contiene las funciones de vulnerabilidad</summary>
    Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property
    ''' <summary>Tipo de funcionalidad requerida por la amenaza</summary>
    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun _
    Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.Intensidades
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Constante de adimensionalización
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("GammaBar")> Public Property GammaBar() As Single
        Get
            Return mvar_GammaBar
        End Get
        Set(ByVal value As Single)
            mvar_GammaBar = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Ro")> Public Property Ro() As Single
        Get
            Return mvar_Ro
        End Get
        Set(ByVal value As Single)
            mvar_Ro = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Velocidad máxima")> Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Altura de entrepiso en metros")> Public Property Hentrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single)
            mvar_Hentrepiso = value
        End Set
    End Property

    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function

    Public Property Descrip_ESP As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(value As String)
            mvar_DescripEspañol = value
        End Set
    End Property

    Public Property Descrip_ING As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(value As String)
            mvar_DescripIngles = value
        End Set
    End Property
End Class
