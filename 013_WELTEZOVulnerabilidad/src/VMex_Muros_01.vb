' Wind vulnerability function for Mexico, VMex_Muros_01, implementing IVul. CreaInstancia reduces
' the roof, window, skylight and façade data of a DatosEdificio to a single penalty factor.
' PerdidaRelativa combines that factor with GammaBar, Ro and Vmax through DañoViento and scales
' the result into three further outputs, plus a fifth that is fixed at zero. Until CreaInstancia
' runs, the penalty field keeps its default of 0.
Imports System.ComponentModel
Imports System.Globalization
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions
Imports R.ClasesVarias
Imports WELTEZO.Vulnerabilidad.My.Resources
''' <summary>
''' Caches no building data besides mvarModificador and reports a period of 0.
''' </summary>
<Serializable()> Public Class VMex_Muros_01 : Implements IVul
    '1xPuerta-1 ventana
    Private mvar_GammaBar As Single
    Private mvar_Ro As Single
    ''' <summary>
    ''' Initialized here, so ParamGraf returns an object even if the setter is never called.
    ''' </summary>
    Private mvar_ParamGraf As ClaseGrafica = New ClaseGrafica
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    Private mvarModificador As Double


    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Public ReadOnly Property Amenaza() As TipoAmenaza Implements IVul.Amenaza
        Get
            Amenaza = TipoAmenaza.Viento
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Creador = "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty list on success, or a one-element list with the localized error text, this
    ''' type's name and the exception message.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements IVul.CreaInstancia
        Dim sPath As New ArrayList
        Dim Idioma As Globalization.CultureInfo = Mensajes.Culture
        CargarIdioma(Idioma)
        Mensajes.Culture = Idioma
        Try
            'Factor modificador por castigo
            mvarModificador = CastigosViento(Edificio.TipoCubierta, Edificio.FormaCubierta, Edificio.IrrePlanta, Edificio.ObjetosCerca, Edificio.Azotea(), Edificio.TipoVentanas, Edificio.TamañoCristal, Edificio.TipoDomos, Edificio.SoporteVentanas, Edificio.PorcentajeCristalFachada, Edificio.PorcentajeDomos, Edificio.Fachada)
            Return sPath
        Catch ex As Exception
            sPath.Add(ErrorInstancia & Me.ToString & vbCrLf & ex.Message)
            Return sPath
        End Try
    End Function

    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If IdiomaEsp() Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            Fecha = Now
        End Get
    End Property

    Public ReadOnly Property Pais() As ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property

    Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            ParamGraf = mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim F_i(5) As VariableAleatoria
        ' Param is not read; the output depends only on Intensidad, GammaBar, Ro, Vmax and the
        ' stored penalty factor.
        F_i(1) = DañoViento(Intensidad, GammaBar, Ro, Vmax, Me.mvarModificador)

        ' Indices 2 to 4 scale both the central value and the dispersion of the base result by
        ' 1.33, 1.54 and 2.0; e.g. central 0.3 and dispersion 0.1 give 0.399/0.133, 0.462/0.154
        ' and 0.6/0.2.
        F_i(2).Llena(F_i(1).Central * 1.33, F_i(1).Dispersion * 1.33, 0, 1, 1, TipoDistribucion.Beta, False)
        F_i(3).Llena(F_i(1).Central * 1.54, F_i(1).Dispersion * 1.54, 0, 1, 1, TipoDistribucion.Beta, False)
        F_i(4).Llena(F_i(1).Central * 2.0, F_i(1).Dispersion * 2.0, 0, 1, 1, TipoDistribucion.Beta, False)
        ' Index 5 is built with central value and dispersion both 0.
        F_i(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.Beta, False)

        PerdidaRelativa = F_i

    End Function

    ''' <summary>
    ''' Always 0; this function computes no structural period.
    ''' </summary>
    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Periodo = 0
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements IVul.Proyecto
        Get
            Proyecto = "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            TipoFuncion = VulFactory.TiposFun.Danio
        End Get
    End Property


    <Category("Parámetros"), _
    Description("GammaBar")> _
    Public Property GammaBar() As Single
        Get
            Return mvar_GammaBar
        End Get
        Set(ByVal value As Single)
            mvar_GammaBar = value
        End Set
    End Property

    <Category("Parámetros"), _
    Description("Ro")> _
    Public Property Ro() As Single
        Get
            Return mvar_Ro
        End Get
        Set(ByVal value As Single)
            mvar_Ro = value
        End Set
    End Property

    ''' <summary>
    ''' Passed straight to DañoViento; here it is Single rather than Double.
    ''' </summary>
    <Category("Parámetros"), _
    Description("Velocidad máxima")> _
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property

    <Category("Parámetros"), _
Description("Altura de entrepiso en metros")> Public Property Hentrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single)
            mvar_Hentrepiso = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the stored story height; the damage calculation in this class does not read it.
    ''' </summary>
    Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        AlturaEntrepiso = mvar_Hentrepiso
    End Function

    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Descrip_ESP = mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property


    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Descrip_ING = mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property

End Class
