' Tsunami vulnerability entry for Mexico behind IVul whose PerdidaRelativa builds every damage
' slot from zero central values. CreaInstancia only refreshes the message culture and returns an
' empty error list, so no building data is kept, and the storey height is only reported through
' AlturaEntrepiso and H_entrepiso.
Imports WELTEZO.HazardGrid
Imports System.ComponentModel
Imports R.ClasesVarias
Imports System.Globalization
Imports WELTEZO.RandomFunctions

<Serializable>
Public Class TMex_Antenas
    Implements IVul

#Region "Parámetros para parte paramétrica" 
    Private mvar_Hentrepiso As Single
#End Region

    ''' <summary>
    ''' Chart settings exposed through ParamGraf; starts as a new ClaseGrafica and may be replaced
    ''' by the setter.
    ''' </summary>
    Dim mvar_ParamGraf As New ClaseGrafica
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String


    Public Function SuperClon() As IVul Implements IVul.SuperClon
        'Devuelve una copia del objeto actual  
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function
    
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function
    ReadOnly Property Amenaza() As TipoAmenaza Implements IVul.Amenaza
        Get
            Return TipoAmenaza.Tsunami
        End Get

    End Property
    ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Holds no building-dependent state, so there is nothing to compute; the culture is still
    ''' passed through CargarIdioma and assigned back, and the returned list is always empty.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim ResError As New ArrayList

        Dim Idioma As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        CargarIdioma(Idioma)
        My.Resources.Mensajes.Culture = Idioma

        Return ResError 'No hay instancia no hay errores que reportar
    End Function
    ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If IdiomaEsp() Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If

        End Get

    End Property

    ''' <summary>
    ''' Each read returns the current time, not a stored date.
    ''' </summary>
    ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property

    ReadOnly Property Pais() As ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property

    Property ParamGraf As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set
            mvar_ParamGraf = Value
        End Set
    End Property


    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        ' Slot 0 keeps its default. Slots 1 and 4 get zero central value and dispersion; slot 2
        ' receives half of slot 1's central value, 0 / 2 = 0, as both first Llena arguments; slots
        ' 3 and 5 repeat slots 2 and 4.
        Dim Danios(5) As VariableAleatoria

        'Inmueble
        Danios(1).Central = 0
        Danios(1).Dispersion = 0

        'Contenido
        'Metodo paramétrico
        Danios(2).Llena(Danios(1).Central / 2, Danios(1).Central / 2, 0, 1, 1, TipoDistribucion.Normal, False)

        'Metodo Blake
        Danios(3) = Danios(2)

        'Metodo con convenio
        Danios(4).Central = 0
        Danios(4).Dispersion = 0

        'Otros Miltiples      
        Danios(5) = Danios(4)
        ' Calling it before or without CreaInstancia gives the same result, as no cached state is
        ' read.
        Return Danios

    End Function
    ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Return 0
        End Get

    End Property

    ReadOnly Property Proyecto() As String Implements IVul.Proyecto
        Get
            Return "Sistema R"
        End Get

    End Property

    ReadOnly Property TipoFuncion() As VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.Tsunami
        End Get
    End Property

#Region "Parámetros para parte paramétrica" 

    ''' <summary>
    ''' Stored and reported by AlturaEntrepiso but not used in the loss calculation of this class.
    ''' </summary>
    <CategoryAttribute("Parámetros"),
     Description("Altura de entrepiso en metros")>
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single)
            mvar_Hentrepiso = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Hidden from the property grid; Descripcion returns it when IdiomaEsp is true.
    ''' </summary>
    <Browsable(False)> 'no hacerla editable 
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set
            mvar_DescripEspañol = Value
        End Set
    End Property

    <Browsable(False)> 'no hacerla editable 
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set
            mvar_DescripIngles = Value
        End Set
    End Property
End Class
