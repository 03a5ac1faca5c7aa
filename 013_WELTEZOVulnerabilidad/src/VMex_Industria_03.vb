' Wind vulnerability model for Mexico that an IVul consumer uses in two steps. CreaInstancia turns
' a building's roof, window, dome and facade data into one modifier through
' vulParametrica.CastigosViento and keeps it in mvarModificador. PerdidaRelativa then passes the
' intensity, GammaBar, Ro, Vmax and that modifier to vulParametrica.DañoViento. It derives further
' random variables by scaling that result by 1.33, 1.54 and 2.0. The other members return fixed
' metadata or expose the editable parameters and the two descriptions.
Imports System.ComponentModel
Imports WELTEZO.RandomFunctions
Imports WELTEZO.HazardGrid
Imports R.ClasesVarias

<Serializable()> _
Public Class VMex_Industria_03
    Implements IVul
    Dim mvar_GammaBar As Single
    Dim mvar_Ro As Single
    Dim mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica
    Dim mvar_Vmax As Single
    Dim mvar_Hentrepiso As Single 'En metros
    Dim mvar_DescripEspañol As String
    Dim mvar_DescripIngles As String
    ''' <summary>
    ''' Only CreaInstancia writes this and only PerdidaRelativa reads it. It is 0 until
    ''' CreaInstancia succeeds.
    ''' </summary>
    Dim mvarModificador As Double
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function
    ReadOnly Property Amenaza As HazardGrid.TipoAmenaza Implements IVul.Amenaza
        Get
            Return HazardGrid.TipoAmenaza.Viento
        End Get
    End Property
    ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements IVul.CreaInstancia
        Dim res As New System.Collections.ArrayList

        'Se fija el idioma
        Dim miculture As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        ' The culture is passed to CargarIdioma and then written back, so the ErrorInstancia text
        ' below uses it.
        R.ClasesVarias.VulUtilerias.CargarIdioma(miculture)
        My.Resources.Mensajes.Culture = miculture
        Try


            ' If CastigosViento throws, this assignment is skipped and mvarModificador keeps its
            ' previous value.
            mvarModificador = vulParametrica.CastigosViento(Edificio.TipoCubierta, Edificio.FormaCubierta, Edificio.IrrePlanta, Edificio.ObjetosCerca, _
            Edificio.Azotea, Edificio.TipoVentanas, Edificio.TamañoCristal, Edificio.TipoDomos, Edificio.SoporteVentanas, Edificio.PorcentajeCristalFachada, Edificio.PorcentajeDomos, Edificio.Fachada)

            ' An empty list signals success. Only the Catch path adds an entry.
            Return res
        Catch ex As Exception
            ' ToString is not overridden here, so the full type name sits between the localized
            ' text and the exception message.
            res.Add(My.Resources.Mensajes.ErrorInstancia + ToString() + vbCrLf + ex.Message)
            Return res
        End Try
    End Function
    ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            ' The text is picked at read time from the shared IdiomaEsp flag, so the output
            ' follows the current language.
            If R.ClasesVarias.VulUtilerias.IdiomaEsp Then Return mvar_DescripEspañol Else Return mvar_DescripIngles
        End Get
    End Property
    ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            ' Nothing is stored here: every read gives the current time.
            Return Date.Now()
        End Get
    End Property
    ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements IVul.Pais
        Get
            Return R.ClasesVarias.ID_Pais.Mexico
        End Get
    End Property
    Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements IVul.PerdidaRelativa


        ' Intensidad medida como velocidad máxima (_Modificador)
        Dim _Res(5) As VariableAleatoria
        ' mvarModificador is whatever the last successful CreaInstancia stored, so the call order
        ' matters.
        _Res(1) = vulParametrica.DañoViento(Intensidad, mvar_GammaBar, mvar_Ro, Vmax, mvarModificador)

        ' The central value and the dispersion scale by the same factor. Example: base 0.30/0.10
        ' gives 0.399/0.133 here, 0.462/0.154 at 1.54 and 0.60/0.20 at 2.0. No cap is applied
        ' first, so a base central of 0.6 becomes 1.2 at 2.0.
        _Res(2).Llena(_Res(1).Central * 1.33, _Res(1).Dispersion * 1.33, 0.0, 1, 1, TipoDistribucion.Beta)
        _Res(3).Llena(_Res(1).Central * 1.54, _Res(1).Dispersion * 1.54, 0.0, 1, 1, TipoDistribucion.Beta)
        _Res(4).Llena(_Res(1).Central * 2.0, _Res(1).Dispersion * 2.0, 0.0, 1, 1, TipoDistribucion.Beta)

        ' Slot 5 is zero central value and zero dispersion for any intensity.
        _Res(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.Beta)
        Return _Res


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
    ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            Return R.ClasesVarias.VulFactory.TiposFun.Paramétrica
        End Get
    End Property
    ''' <summary>
    ''' These attributes place the parameter under "Parámetros" in a property grid. The setters
    ''' apply no range check.
    ''' </summary>
    <Category("Parámetros"), Description("GammaBar")> _
    Public Property GammaBar() As Single
        Get
            Return mvar_GammaBar
        End Get
        Set(ByVal value As Single)
            mvar_GammaBar = value
        End Set
    End Property
    <Category("Parámetros"), Description("Ro")> _
    Public Property Ro() As Single
        Get
            Return mvar_Ro
        End Get
        Set(ByVal value As Single)
            mvar_Ro = value
        End Set
    End Property


    <Category("Parámetros"), Description("Velocidad máxima")> _
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property

    <Category("Parámetros"), Description("Altura de entrepiso en metros")> _
    Property Hentrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single)
            mvar_Hentrepiso = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the same stored value as Hentrepiso, in meters.
    ''' </summary>
    Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function

    Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property
    Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property
End Class
