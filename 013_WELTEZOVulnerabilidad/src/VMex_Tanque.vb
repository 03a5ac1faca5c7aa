' Wind vulnerability model for Mexico that maps a wind intensity onto an array of Beta-distributed
' relative losses. CreaInstancia has to be called before any loss is computed. It loads the
' message language and sets the modifier to 1.0. That modifier goes, with GammaBar, Ro and Vmax,
' to vulParametrica.DañoViento for the base loss. Three scaled levels and a zero level follow. The
' other members return fixed metadata, the Spanish or English description and the storey height,
' while SuperClon relies on a deep-copy helper.
Imports R.ClasesVarias
Imports WELTEZO.RandomFunctions
Imports WELTEZO.HazardGrid

<Serializable()> Public Class VMex_Tanque
    Implements R.ClasesVarias.IVul

    Private mvar_GammaBar As Single
    Private mvar_Ro As Single
    Private mvar_ParamGraf As R.ClasesVarias.ClaseGrafica = New R.ClasesVarias.ClaseGrafica
    Private mvar_Vmax As Single

    Private mvar_Hentrepiso As Single

    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    ''' <summary>
    ''' The value is 0.0 until CreaInstancia makes it 1.0; PerdidaRelativa passes it directly to
    ''' DañoViento, so the two must run in that order.
    ''' </summary>
    Private mvarModificador As Double

    Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    ReadOnly Property Amenaza As TipoAmenaza Implements IVul.Amenaza
        Get
            Return TipoAmenaza.Viento
        End Get
    End Property
    ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim Avisos As New System.Collections.ArrayList

        ' The message culture goes through CargarIdioma and back into the resources, so the catch
        ' block's ErrorInstancia text uses the resulting language.
        Dim c As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        R.ClasesVarias.VulUtilerias.CargarIdioma(c)
        My.Resources.Mensajes.Culture = c

        Try
            ' Each successful call resets the factor to 1.0 and returns the empty list, signalling
            ' no warnings.
            mvarModificador = 1.0#
            Return Avisos
        Catch Ex As Exception
            ' The warning built on failure is the localized prefix, this object's ToString text, a
            ' line break and the exception message.
            Avisos.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbCrLf & Ex.Message)
            Return Avisos
        End Try
    End Function
    ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            ' Chooses the Spanish or English text by the current language; a text never set comes
            ' back as Nothing.
            If R.ClasesVarias.VulUtilerias.IdiomaEsp() Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property


    ''' <summary>
    ''' Reports the moment of the read, so repeated reads give different times.
    ''' </summary>
    ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property
    ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return R.ClasesVarias.ID_Pais.Mexico
        End Get
    End Property
    Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa

        ' Six slots, 0 to 5, with slot 0 never assigned.
        Dim pr(5) As VariableAleatoria

        ' Base loss from the intensity, GammaBar, Ro, Vmax and the modifier set by CreaInstancia.
        pr(1) = vulParametrica.DañoViento(Intensidad, mvar_GammaBar, mvar_Ro, Me.Vmax, mvarModificador)
        ' Slots 2 to 4 multiply the base central value and dispersion by 1.33, 1.54 and 2.0. A
        ' base of 0.6 and 0.15 gives 0.798/0.1995, 0.924/0.231 and 1.2/0.3, so a central value
        ' above 1 can reach Llena.
        pr(2).Llena(pr(1).Central * 1.33, pr(1).Dispersion * 1.33, 0, 1, 1, TipoDistribucion.Beta, False)
        pr(3).Llena(pr(1).Central * 1.54, pr(1).Dispersion * 1.54, 0, 1, 1, TipoDistribucion.Beta, False)
        pr(4).Llena(pr(1).Central * 2.0#, pr(1).Dispersion * 2.0#, 0, 1, 1, TipoDistribucion.Beta, False)
        ' Slot 5 is a Beta variable with zero central value and zero dispersion.
        pr(5).Llena(0.0#, 0.0#, 0, 1, 1, TipoDistribucion.Beta, False)

        Return pr

    End Function
    ReadOnly Property Periodo() As Double Implements R.ClasesVarias.IVul.Periodo
        Get
            Return 0.0#

        End Get
    End Property
    ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property
    ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            Return R.ClasesVarias.VulFactory.TiposFun.FragFun
        End Get
    End Property

    ''' <summary>
    ''' The attributes group these four inputs under Parámetros for a property-grid editor; the
    ''' setters do not validate.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"), _
    System.ComponentModel.Description("GammaBar")> _
    Public Property GammaBar() As Single
        Get
            Return mvar_GammaBar
        End Get
        Set(ByVal value As Single)
            mvar_GammaBar = value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros"), _
    System.ComponentModel.Description("Ro")> _
    Public Property Ro() As Single
        Get
            Return mvar_Ro
        End Get
        Set(ByVal value As Single)
            mvar_Ro = value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros"), _
    System.ComponentModel.Description("Velocidad máxima")> _
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros"), _
    System.ComponentModel.Description("Altura de entrepiso en metros")> _
    Public Property Hentrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single)
            mvar_Hentrepiso = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the same stored height as the Hentrepiso property.
    ''' </summary>
    Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function


    Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property

    Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property

End Class
