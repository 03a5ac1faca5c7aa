' Four IVul classes with identical code turn a flood intensity into relative-loss random
' variables. Callers first set the constants, maximum velocity and storey height through the
' property-grid properties, then call CreaInstancia. CreaInstancia fixes one storey at ground
' level, copies the building's elevation, and stores the derived coefficients a, b, c and Dmax in
' private fields. PerdidaRelativa passes those fields, plus the live height and velocity, to
' vulParametrica.DañoInundacionInmueble, then builds three scaled distributions from that result
' and one zero distribution. Only the type argument given to SuperClon differs between the
' classes.
Imports R.ClasesVarias
Imports System.ComponentModel
Imports WELTEZO.RandomFunctions


''' <summary>
''' Flood vulnerability type that keeps its constants as editable properties and turns them into
''' derived coefficients in CreaInstancia; its members recur in the three classes below, differing
''' only in the type given to SuperClon.
''' </summary>
<Serializable()>
Public Class IMex_ExtDecorativo
    Implements IVul
    ''' <summary>
    ''' Delegates to the generic CopiaProfunda.SuperClon with this class as its type argument and
    ''' returns the result typed as IVul.
    ''' </summary>
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Of IMex_ExtDecorativo)(Me)
    End Function
    ''' <summary>
    ''' Reports the storey height as set through H_entrepiso, not a derived value, so it is
    ''' available even before CreaInstancia has run.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Return HazardGrid.TipoAmenaza.Inundación
        End Get
    End Property

    ''' <summary>
    ''' Corresponde a la función de vulnerabilidad v10.
    ''' </summary>
    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Prepares the derived state that PerdidaRelativa depends on, so it must be called after the
    ''' parameter properties are set and before any loss is computed. It returns an empty list on
    ''' success and a list with one localized error text when an exception is raised, so callers can
    ''' test Count instead of catching.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim arrCreacion As New ArrayList
        ' The resource culture is read, handed to CargarIdioma and written back before the Try, so
        ' the error text in the Catch is looked up with that culture.
        Dim Idioma As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        CargarIdioma(Idioma)
        My.Resources.Mensajes.Culture = Idioma
        Try
            ' The storey count is fixed at 1 and the floor at 0 whatever the building data says;
            ' only the elevation comes from Edificio. A Nothing Edificio throws on the next line,
            ' after the storey count is already set, and ends in the Catch.
            mvarNoDePisos = 1
            SobreElevacion = Edificio.SobreElevacion
            Piso = 0  '  Piso planta baja
            ' Each constant is scaled by 0.6 and divided by the matching power of the storey
            ' height. Example: cte_A 0.2, cte_B 0.3, cte_C 0.5 and H 3 give a = 0.12/27 ≈ 0.00444,
            ' b = 0.18/9 = 0.02 and c = 0.3/3 = 0.1. A zero height makes these floating-point
            ' divisions yield infinity or NaN rather than throw, so the Catch does not see that
            ' case.
            a = 0.6 * mvar_cte_a / mvar_Hentrepiso ^ 3
            b = 0.6 * mvar_cte_b / mvar_Hentrepiso ^ 2
            c = 0.6 * mvar_cte_c / mvar_Hentrepiso
            ' Evaluates the polynomial at one storey height. The powers cancel, so Dmax equals 0.6
            ' times the sum of the constants whenever the height is nonzero. With the numbers
            ' above: 0.12 + 0.18 + 0.3 = 0.6, then narrowed to Single.
            Dmax = a * mvar_Hentrepiso ^ 3 + b * mvar_Hentrepiso ^ 2 + c * mvar_Hentrepiso
            Return arrCreacion
        Catch exc As Exception
            ' Joins the localized prefix, the type name from ToString and the exception text on a
            ' new line; fields assigned before the failure keep their new values.
            arrCreacion.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbCrLf & exc.Message)
            Return arrCreacion
        End Try
    End Function

    ''' <summary>
    ''' Constants as entered through cte_A, cte_B and cte_C; PerdidaRelativa never reads them
    ''' directly, only the coefficients derived from them.
    ''' </summary>
    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    ''' <summary>
    ''' PerdidaRelativa reads the maximum velocity and the storey height live, unlike a, b, c and
    ''' Dmax, so edits to these two reach it without another CreaInstancia call.
    ''' </summary>
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single

    ''' <summary>
    ''' Picks the Spanish or English text on every read from the global VulUtilerias.IdiomaEsp flag;
    ''' it returns Nothing if the chosen text was never set.
    ''' </summary>
    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the current clock time, so two reads give different values and nothing is stored on
    ''' the instance.
    ''' </summary>
    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return R.ClasesVarias.ID_Pais.México
        End Get
    End Property

    ''' <summary>
    ''' Created with the instance, so ParamGraf is not Nothing until a caller replaces it; the
    ''' setter accepts any value, Nothing included.
    ''' </summary>
    Private mvar_ParamGraf As New ClaseGrafica

    Property ParamGraf() As ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    ''' <summary>
    ''' Derived state written only by CreaInstancia. Until it runs these hold their zero defaults,
    ''' and after a later change to the constants they stay stale until it runs again.
    ''' </summary>
    Private a As Double
    Private b As Double
    Private c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Piso As Byte
    ''' <summary>
    ''' Fills slots 1 to 5 of a fresh array from the state left by CreaInstancia. The intensity goes
    ''' straight to the shared damage routine together with the derived coefficients and the live
    ''' height and velocity.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        ' Element 0 is never assigned and keeps its default value; results sit in slots 1 to 5.
        Dim RET(5) As VariableAleatoria
        ' Slot 1 is the base result from vulParametrica; slots 2 to 4 are derived from its central
        ' value and dispersion.
        RET(1) = vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso)
        ' Slots 2, 3 and 4 multiply both the central value and the dispersion of slot 1 by 1.45,
        ' 1.25 and 1.55 and refit them as Beta. Example: central 0.4 and dispersion 0.1 give
        ' 0.58/0.145, 0.5/0.125 and 0.62/0.155. A central of 0.7 becomes 1.085 in slot 4; what
        ' happens to a value above 1 is decided inside Llena.
        RET(2).Llena(RET(1).Central * 1.45, RET(1).Dispersion * 1.45, 0, 1, 1, TipoDistribucion.Beta, False)
        RET(3).Llena(RET(1).Central * 1.25, RET(1).Dispersion * 1.25, 0, 1, 1, TipoDistribucion.Beta, False)
        RET(4).Llena(RET(1).Central * 1.55, RET(1).Dispersion * 1.55, 0, 1, 1, TipoDistribucion.Beta, False)

        ' Slot 5 is always a zero-central, zero-dispersion Beta, whatever the intensity.
        RET(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.Beta, False)
        Return RET
    End Function

    ''' <summary>
    ''' Fixed at 0 for every instance; no period enters the loss calculation here.
    ''' </summary>
    Public ReadOnly Property Periodo() As Double Implements R.ClasesVarias.IVul.Periodo
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.FuncionesPressWave
        End Get
    End Property
    ''' <summary>
    ''' The attributes group these five settings under Parámetros for a property grid; the setters
    ''' do no validation and do not refresh a, b, c or Dmax.
    ''' </summary>
    <Category("Parámetros"), Description("Constante A")> _
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante B")> _
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante C")> _
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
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


    ''' <summary>
    ''' Same height that AlturaEntrepiso reports; CreaInstancia divides by it, and a zero value
    ''' gives the non-finite coefficients noted there.
    ''' </summary>
    <Category("Parámetros"), Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")> _
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single)
            mvar_Hentrepiso = value
        End Set
    End Property


    ''' <summary>
    ''' Backing texts for Descripcion, set through Descrip_ESP and Descrip_ING.
    ''' </summary>
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String


    ''' <summary>
    ''' Variable que contendrá el valor la descipción de la función de vulnerabiliadd
    ''' </summary>
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property


    ''' <summary>
    ''' Variable que contendrá el valor la descipción de la función de vulnerabiliadd
    ''' </summary>
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property

End Class

''' <summary>
''' Carries the same parameters, derived state and loss calculation as IMex_ExtDecorativo; only the
''' runtime type differs, and SuperClon keeps it by naming IMex_Canchas.
''' </summary>
<Serializable()>
Public Class IMex_Canchas
    Implements IVul
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Of IMex_Canchas)(Me)
    End Function
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Return HazardGrid.TipoAmenaza.Inundación
        End Get
    End Property

    ''' <summary>
    ''' Corresponde a la función de vulnerabilidad v10.
    ''' </summary>
    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Overwrites a, b, c, Dmax, the storey count, the floor and the elevation on every call, so
    ''' calling it again after editing the constants is how new values take effect.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim arrCreacion As New ArrayList
        Dim Idioma As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        CargarIdioma(Idioma)
        My.Resources.Mensajes.Culture = Idioma
        Try
            mvarNoDePisos = 1
            SobreElevacion = Edificio.SobreElevacion
            Piso = 0  '  Piso planta baja
            ' Second example: cte_A 1, cte_B 0, cte_C 0 and H 2 give a = 0.6/8 = 0.075 and b = c =
            ' 0, so Dmax = 0.075·8 = 0.6.
            a = 0.6 * mvar_cte_a / mvar_Hentrepiso ^ 3
            b = 0.6 * mvar_cte_b / mvar_Hentrepiso ^ 2
            c = 0.6 * mvar_cte_c / mvar_Hentrepiso
            Dmax = a * mvar_Hentrepiso ^ 3 + b * mvar_Hentrepiso ^ 2 + c * mvar_Hentrepiso
            Return arrCreacion
        Catch exc As Exception
            ' Only exceptions raised inside the Try reach this list; a failure in the culture
            ' handling above it propagates to the caller.
            arrCreacion.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbCrLf & exc.Message)
            Return arrCreacion
        End Try
    End Function

    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single

    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return R.ClasesVarias.ID_Pais.México
        End Get
    End Property

    Private mvar_ParamGraf As New ClaseGrafica

    Property ParamGraf() As ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    Private a As Double
    Private b As Double
    Private c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Piso As Byte
    ''' <summary>
    ''' Repeated calls with the same intensity and unchanged state pass identical arguments to
    ''' vulParametrica.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim RET(5) As VariableAleatoria
        RET(1) = vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso)
        RET(2).Llena(RET(1).Central * 1.45, RET(1).Dispersion * 1.45, 0, 1, 1, TipoDistribucion.Beta, False)
        RET(3).Llena(RET(1).Central * 1.25, RET(1).Dispersion * 1.25, 0, 1, 1, TipoDistribucion.Beta, False)
        ' The dispersion is scaled by the same factor as the central value, so in slots 2 to 4 the
        ' ratio of dispersion to central value matches slot 1.
        RET(4).Llena(RET(1).Central * 1.55, RET(1).Dispersion * 1.55, 0, 1, 1, TipoDistribucion.Beta, False)

        RET(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.Beta, False)
        Return RET
    End Function

    Public ReadOnly Property Periodo() As Double Implements R.ClasesVarias.IVul.Periodo
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.FuncionesPressWave
        End Get
    End Property
    <Category("Parámetros"), Description("Constante A")> _
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante B")> _
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante C")> _
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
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


    <Category("Parámetros"), Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")> _
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single)
            mvar_Hentrepiso = value
        End Set
    End Property


    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String


    ''' <summary>
    ''' Variable que contendrá el valor la descipción de la función de vulnerabiliadd
    ''' </summary>
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property


    ''' <summary>
    ''' Variable que contendrá el valor la descipción de la función de vulnerabiliadd
    ''' </summary>
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property

End Class


''' <summary>
''' Third copy of the same flood model; given the same property values and building, it produces the
''' same losses as the other classes.
''' </summary>
<Serializable()>
Public Class IMex_Muros
    Implements IVul
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Of IMex_Muros)(Me)
    End Function
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Return HazardGrid.TipoAmenaza.Inundación
        End Get
    End Property

    ''' <summary>
    ''' Corresponde a la función de vulnerabilidad v10.
    ''' </summary>
    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Returns a fresh ArrayList on each call; success is signalled by the list being empty.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim arrCreacion As New ArrayList
        Dim Idioma As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        CargarIdioma(Idioma)
        My.Resources.Mensajes.Culture = Idioma
        Try
            mvarNoDePisos = 1
            SobreElevacion = Edificio.SobreElevacion
            ' Piso is a Byte and always 0 here, so the damage routine always receives the ground
            ' floor for this type.
            Piso = 0  '  Piso planta baja
            a = 0.6 * mvar_cte_a / mvar_Hentrepiso ^ 3
            b = 0.6 * mvar_cte_b / mvar_Hentrepiso ^ 2
            c = 0.6 * mvar_cte_c / mvar_Hentrepiso
            ' Because the height cancels, Dmax depends only on the constants: cte_A 0.5, cte_B 0.5
            ' and cte_C 1 give Dmax = 0.6·2 = 1.2 for any nonzero height.
            Dmax = a * mvar_Hentrepiso ^ 3 + b * mvar_Hentrepiso ^ 2 + c * mvar_Hentrepiso
            Return arrCreacion
        Catch exc As Exception
            arrCreacion.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbCrLf & exc.Message)
            Return arrCreacion
        End Try
    End Function

    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single

    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return R.ClasesVarias.ID_Pais.México
        End Get
    End Property

    Private mvar_ParamGraf As New ClaseGrafica

    Property ParamGraf() As ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    Private a As Double
    Private b As Double
    Private c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Piso As Byte
    ''' <summary>
    ''' Takes a, b and c from the last CreaInstancia call but the height from the current
    ''' H_entrepiso. Changing the height without calling CreaInstancia again therefore mixes
    ''' coefficients built for the old height with the new one.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim RET(5) As VariableAleatoria
        RET(1) = vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso)
        RET(2).Llena(RET(1).Central * 1.45, RET(1).Dispersion * 1.45, 0, 1, 1, TipoDistribucion.Beta, False)
        RET(3).Llena(RET(1).Central * 1.25, RET(1).Dispersion * 1.25, 0, 1, 1, TipoDistribucion.Beta, False)
        RET(4).Llena(RET(1).Central * 1.55, RET(1).Dispersion * 1.55, 0, 1, 1, TipoDistribucion.Beta, False)

        ' The zero slot is filled on every call because RET is a new array each time.
        RET(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.Beta, False)
        Return RET
    End Function

    Public ReadOnly Property Periodo() As Double Implements R.ClasesVarias.IVul.Periodo
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.FuncionesPressWave
        End Get
    End Property
    <Category("Parámetros"), Description("Constante A")> _
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante B")> _
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante C")> _
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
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


    <Category("Parámetros"), Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")> _
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single)
            mvar_Hentrepiso = value
        End Set
    End Property


    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String


    ''' <summary>
    ''' Variable que contendrá el valor la descipción de la función de vulnerabiliadd
    ''' </summary>
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property


    ''' <summary>
    ''' Variable que contendrá el valor la descipción de la función de vulnerabiliadd
    ''' </summary>
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property

End Class


''' <summary>
''' Last of the four identical flood classes; a change to the formulas has to be made in all four to
''' keep their results equal.
''' </summary>
<Serializable()>
Public Class IMex_Palapas
    Implements IVul
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Of IMex_Palapas)(Me)
    End Function
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Return HazardGrid.TipoAmenaza.Inundación
        End Get
    End Property

    ''' <summary>
    ''' Corresponde a la función de vulnerabilidad v10.
    ''' </summary>
    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim arrCreacion As New ArrayList
        Dim Idioma As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        CargarIdioma(Idioma)
        My.Resources.Mensajes.Culture = Idioma
        Try
            mvarNoDePisos = 1
            SobreElevacion = Edificio.SobreElevacion
            Piso = 0  '  Piso planta baja
            ' A negative height keeps the divisions finite but flips the sign of a and c, since
            ' odd powers of a negative number are negative, while b keeps its sign; with H −2 the
            ' divisors are −8, 4 and −2.
            a = 0.6 * mvar_cte_a / mvar_Hentrepiso ^ 3
            b = 0.6 * mvar_cte_b / mvar_Hentrepiso ^ 2
            c = 0.6 * mvar_cte_c / mvar_Hentrepiso
            Dmax = a * mvar_Hentrepiso ^ 3 + b * mvar_Hentrepiso ^ 2 + c * mvar_Hentrepiso
            Return arrCreacion
        Catch exc As Exception
            ' Returns the same list created at the top, now holding one entry.
            arrCreacion.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbCrLf & exc.Message)
            Return arrCreacion
        End Try
    End Function

    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single

    Public ReadOnly Property Descripcion() As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return R.ClasesVarias.ID_Pais.México
        End Get
    End Property

    Private mvar_ParamGraf As New ClaseGrafica

    Property ParamGraf() As ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    Private a As Double
    Private b As Double
    Private c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Piso As Byte
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim RET(5) As VariableAleatoria
        ' Intensidad is not range-checked here; it reaches DañoInundacionInmueble unchanged.
        RET(1) = vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso)
        RET(2).Llena(RET(1).Central * 1.45, RET(1).Dispersion * 1.45, 0, 1, 1, TipoDistribucion.Beta, False)
        RET(3).Llena(RET(1).Central * 1.25, RET(1).Dispersion * 1.25, 0, 1, 1, TipoDistribucion.Beta, False)
        ' With a slot 1 central of 0.2 and dispersion of 0.05, slot 4 becomes 0.31 and 0.0775.
        RET(4).Llena(RET(1).Central * 1.55, RET(1).Dispersion * 1.55, 0, 1, 1, TipoDistribucion.Beta, False)

        RET(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.Beta, False)
        Return RET
    End Function

    ''' <summary>
    ''' Periodo, Proyecto and Creador return constants shared by all four classes, so they cannot
    ''' tell one class from another.
    ''' </summary>
    Public ReadOnly Property Periodo() As Double Implements R.ClasesVarias.IVul.Periodo
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.FuncionesPressWave
        End Get
    End Property
    <Category("Parámetros"), Description("Constante A")> _
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante B")> _
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante C")> _
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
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


    ''' <summary>
    ''' CreaInstancia fixes the storey count at 1 regardless of this value; the height only scales
    ''' the coefficients and is passed on to the damage routine.
    ''' </summary>
    <Category("Parámetros"), Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")> _
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single)
            mvar_Hentrepiso = value
        End Set
    End Property


    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String


    ''' <summary>
    ''' Variable que contendrá el valor la descipción de la función de vulnerabiliadd
    ''' </summary>
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property


    ''' <summary>
    ''' Variable que contendrá el valor la descipción de la función de vulnerabiliadd
    ''' </summary>
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property

End Class
