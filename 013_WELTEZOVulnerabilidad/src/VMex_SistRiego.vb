' Loss model for the Viento hazard, exposed through IVul for Mexico. PerdidaRelativa gives the
' GammaBar, Ro and Vmax properties and a modifier to vulParametrica.DañoViento for the structural
' loss. Contents and installations follow from it by factors of 1.33, 1.54 and 2.0, and glass is
' fixed at zero. CreaInstancia ignores the building and only sets the modifier to 1.0, but it must
' still run before PerdidaRelativa, otherwise the modifier passed is 0. Hentrepiso reaches the
' interface only through AlturaEntrepiso.
Imports R.ClasesVarias


<Serializable()> _
Public Class VMex_SistRiego
    Implements IVul


    ''' <summary>
    ''' GammaBar and Ro, like Vmax and Hentrepiso below, are 0 after construction and change only
    ''' through their setters.
    ''' </summary>
    Private mvar_GammaBar As Single
    Private mvar_Ro As Single
    Private mvar_ParamGraf As New ClaseGrafica
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    ''' <summary>
    ''' Written only by CreaInstancia, which sets it to 1.0; before that it is 0 and still goes to
    ''' DañoViento.
    ''' </summary>
    Private mvarModificador As Double
    ''' <summary>
    ''' Copying is handled by CopiaProfunda.SuperClon; the result is returned through IVul.
    ''' </summary>
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Public ReadOnly Property Amenaza() As HazardGrid.TipoAmenaza Implements IVul.Amenaza
        Get
            Amenaza = HazardGrid.TipoAmenaza.Viento
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Creador = "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' An empty list signals success. The building argument is never read, so passing Nothing does
    ''' not produce an error. A failure inside the Try yields one line joining the resource text,
    ''' this object's ToString and the exception message.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim ElError As New ArrayList
        ' The current culture goes through CargarIdioma and back into the resources before the
        ' Try, so a Catch message uses it.
        Dim idioma As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        CargarIdioma(idioma)
        My.Resources.Mensajes.Culture = idioma
        Try
            ' Every instance gets the same modifier of 1.0 regardless of the building passed in.
            mvarModificador = 1.0

            Return ElError

        Catch Excep As Exception
            ElError.Add(String.Concat(My.Resources.Mensajes.ErrorInstancia, ToString, vbCrLf, Excep.Message))
            Return ElError
        End Try
    End Function

    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            ' IdiomaEsp() decides on each read; an unassigned text comes back as Nothing.
            If IdiomaEsp() Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As System.DateTime Implements IVul.Fecha
        Get
            ' Returns the time of the read, not a stored date.
            Fecha = Now
        End Get
    End Property

    Public ReadOnly Property Pais() As ID_Pais Implements IVul.Pais
        Get
            Pais = ID_Pais.MEXICO
        End Get
    End Property

    Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    ''' <summary>
    ''' Six slots are created and slot 0 keeps its default. Slots 1 to 5 hold structure, contents,
    ''' special installations, telephone installations and glass.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As RandomFunctions.VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim V(5) As RandomFunctions.VariableAleatoria
        ' Vmax comes through its property, which simply returns the stored field.
        V(1) = vulParametrica.DañoViento(Intensidad, mvar_GammaBar, mvar_Ro, Vmax, mvarModificador)
        ' Contents scale mean and dispersion by 1.33, so a structural mean of 0.2 with dispersion
        ' 0.05 becomes 0.266 and 0.0665.
        V(2).Llena(V(1).Central * 1.33, _
                    V(1).Dispersion * 1.33, _
                    0, 1, 1, RandomFunctions.TipoDistribucion.Beta, 0)  'Contenidos
        ' Special installations use 1.54, so a structural mean of 0.2 gives 0.308.
        V(3).Llena(V(1).Central * 1.54, _
                    V(1).Dispersion * 1.54, _
                    0, 1, 1, RandomFunctions.TipoDistribucion.Beta, 0)  'Inst. especiales
        ' Telephone installations double the structural values. The product is not limited here,
        ' so a structural mean of 0.7 passes 1.4 to Llena.
        V(4).Llena(V(1).Central * 2.0, _
                   V(1).Dispersion * 2.0, _
                    0, 1, 1, RandomFunctions.TipoDistribucion.Beta, 0)  'Inst. telefónicas
        ' Glass gets zero mean and dispersion, so it has no loss at any intensity.
        V(5).Llena(0, 0, 0, 1, 1, RandomFunctions.TipoDistribucion.Beta, 0)  'Vidrios
        Return V
    End Function

    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            ' Constant 0; no member of this class reads a period.
            Periodo = 0.0
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements IVul.Proyecto
        Get
            Proyecto = "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            TipoFuncion = VulFactory.TiposFun.Pesos
        End Get
    End Property

    ''' <summary>
    ''' Category and Description put this property and the next three under Parámetros in a property
    ''' grid. Each defaults to 0.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("GammaBar")> _
    Public Property GammaBar() As Single
        Get
            Return mvar_GammaBar
        End Get
        Set(ByVal value As Single)
            mvar_GammaBar = value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to DañoViento after GammaBar on every PerdidaRelativa call.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Ro")> _
    Public Property Ro() As Single
        Get
            Return mvar_Ro
        End Get
        Set(ByVal value As Single)
            mvar_Ro = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Velocidad máxima")> _
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property

    ''' <summary>
    ''' PerdidaRelativa does not read this value; callers see it through AlturaEntrepiso.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Altura de entrepiso en metros")> _
    Public Property Hentrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single)
            mvar_Hentrepiso = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored Hentrepiso, 0 until a value is set.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function

    ''' <summary>
    ''' Read by Descripcion when IdiomaEsp() is true; Descrip_ING covers the other case.
    ''' </summary>
    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property

    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property
End Class
