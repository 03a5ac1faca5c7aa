' Defines four tsunami vulnerability models for Mexico, each plugged into the program through the
' IVul interface as a parametric function. Each model holds constants A, B and C, a maximum
' velocity and an interstory height, all shown under the Parámetros category. CreaInstancia reads
' one building's data into private fields and turns the constants into coefficients a, b and c and
' a ceiling Dmax. PerdidaRelativa hands those fields and the hazard intensity to vulParametrica to
' build the loss variables, so CreaInstancia has to run on an instance before PerdidaRelativa.
' Only the hospital model chooses its interstory height by floor count.
Imports R.ClasesVarias

''' <summary>
''' Hospital model. Unlike the other three classes, it stores its interstory height as an array
''' indexed by NP, so one instance covers buildings of up to three floors and taller ones.
''' </summary>
<Serializable()> Public Class MMex_Hospital

    Implements R.ClasesVarias.IVul

    ''' <summary>
    ''' Raw constant A. CreaInstancia multiplies it by 0.6 and divides by the cube of the chosen
    ''' interstory height to get a.
    ''' </summary>
    Private mvar_cte_a As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante A")>
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal Value As Double)
            mvar_cte_a = Value
        End Set
    End Property

    ''' <summary>
    ''' Raw constant B. CreaInstancia multiplies it by 0.6 and divides by the square of the chosen
    ''' height to get b.
    ''' </summary>
    Private mvar_cte_b As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante B")>
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal Value As Double)
            mvar_cte_b = Value
        End Set
    End Property

    ''' <summary>
    ''' Raw constant C. CreaInstancia multiplies it by 0.6 and divides by the chosen height itself
    ''' to get c.
    ''' </summary>
    Private mvar_cte_c As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante C")>
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal Value As Double)
            mvar_cte_c = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to both vulParametrica calls in PerdidaRelativa. Nothing in this class
    ''' scales or checks it.
    ''' </summary>
    Private mvar_Vmax As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Single)
            mvar_Vmax = Value
        End Set
    End Property

    ''' <summary>
    ''' Index 0 holds the height for buildings of three floors or fewer and index 1 the height for
    ''' taller ones. A building of more than three floors therefore needs two elements: with one
    ''' element or Nothing, the formulas in CreaInstancia throw, and the error is reported in its
    ''' returned list.
    ''' </summary>
    Private mvar_Hentrepiso() As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")>
    Public Property H_entrepiso() As Single()
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single())
            mvar_Hentrepiso = Value
        End Set
    End Property

    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String


    ''' <summary>
    ''' a, b, c and Dmax stay 0 until CreaInstancia derives them, and PerdidaRelativa reads them as
    ''' they stand.
    ''' </summary>
    Private a As Double = 0
    Private b As Double = 0
    Private c As Double = 0
    Private Dmax As Single = 0
    ''' <summary>
    ''' These building values are copied from DatosEdificio in CreaInstancia and forwarded to
    ''' vulParametrica. They hold only the last building passed in, so an instance describes one
    ''' building at a time.
    ''' </summary>
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Coordz As Double
    ''' <summary>
    ''' Piso is a Byte. If DatosEdificio.Piso is a wider type, a value outside 0 to 255 throws an
    ''' OverflowException on assignment, and the Catch in CreaInstancia reports it.
    ''' </summary>
    Private Piso As Byte


    ''' <summary>
    ''' Cloning is delegated to CopiaProfunda.SuperClon and the copy is returned as IVul.
    ''' CreaInstancia keeps per-building state in fields, so giving each building its own copy keeps
    ''' one building's coefficients from overwriting another's.
    ''' </summary>
    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    ''' <summary>
    ''' Uses NP as last set by CreaInstancia. Before any such call NP is 0, so the low-rise height
    ''' comes back. This line sits outside any Try, so a Nothing or one-element array with NP 1
    ''' throws to the caller.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        Return mvar_Hentrepiso(NP)
    End Function

    ''' <summary>
    ''' Fixed hazard type for every instance, independent of the parameters.
    ''' </summary>
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Return WELTEZO.HazardGrid.TipoAmenaza.Tsunami
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Prepares the model for one building: it stores the building data, picks the height slot and
    ''' derives a, b, c and Dmax. The list comes back empty when every step succeeds and holds one
    ''' message when any step in the Try throws. Fields assigned before the failing step keep their
    ''' new values.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim Salida As New System.Collections.ArrayList
        'General
        Dim idioma As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        R.ClasesVarias.VulUtilerias.CargarIdioma(idioma)
        My.Resources.Mensajes.Culture = idioma

        Try
            mvarNoDePisos = Edificio.NoPisos
            'por ser mas facil de programar
            NP = 0
            ' More than three floors selects index 1. For example, 3 floors gives NP 0 and 4
            ' floors gives NP 1. Zero or negative floor counts also fall to index 0.
            If mvarNoDePisos > 3 Then
                NP = 1
            End If
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso
            Coordz = Edificio.Coordenadas.z

            ' Each coefficient scales its constant by 0.6 and divides out the matching power of
            ' the height. With A=1, B=2, C=3 and height 3, a = 0.6/27 ≈ 0.0222, b = 1.2/9 ≈ 0.1333
            ' and c = 1.8/3 = 0.6. A height of 0 raises no exception, because Double division
            ' yields Infinity or NaN.
            a = 0.6 * mvar_cte_a / mvar_Hentrepiso(NP) ^ 3
            b = 0.6 * mvar_cte_b / mvar_Hentrepiso(NP) ^ 2
            c = 0.6 * mvar_cte_c / mvar_Hentrepiso(NP)
            ' Multiplying back cancels the powers, so Dmax = 0.6*(A+B+C) for any nonzero height.
            ' The example above gives 0.6 + 1.2 + 1.8 = 3.6. The Double sum is narrowed to Single
            ' when stored, and a height of 0 makes it NaN.
            Dmax = a * mvar_Hentrepiso(NP) ^ 3 + b * mvar_Hentrepiso(NP) ^ 2 + c * mvar_Hentrepiso(NP)

            Return Salida
        Catch ex As Exception
            ' The single message joins the localized ErrorInstancia text, the instance's ToString,
            ' a line break and the exception text. ToString is Object's version here, which gives
            ' the type name.
            Salida.Add(My.Resources.Mensajes.ErrorInstancia & ToString & vbCrLf & ex.Message)
            Return Salida
        End Try
    End Function

    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property

    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property

    ''' <summary>
    ''' Chooses between the two stored descriptions by the shared VulUtilerias.IdiomaEsp flag at the
    ''' moment of reading. The returned text can be Nothing if that language was never set.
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
    ''' Returns the current time on every read rather than a stored date.
    ''' </summary>
    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return ID_Pais.México
        End Get
    End Property

    ''' <summary>
    ''' Starts as a new ClaseGrafica, so it is Nothing only if the setter assigns Nothing.
    ''' </summary>
    Private mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica
    Public Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal Value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = Value
        End Set
    End Property

    ''' <summary>
    ''' Height index set only by CreaInstancia. The default 0 selects the low-rise height, which
    ''' also covers AlturaEntrepiso calls made before any building is loaded.
    ''' </summary>
    Dim NP As Integer = 0
    ''' <summary>
    ''' Returns six slots: slot 0 keeps its default, slots 1 and 2 are the building entries and
    ''' slots 3 to 5 the contents entries. Every building value comes from the last CreaInstancia
    ''' call, so on a fresh instance vulParametrica receives zero coefficients and a zero Dmax.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim Resul(5) As WELTEZO.RandomFunctions.VariableAleatoria
        'Están basadas en eq. lineal

        'inmueble
        Resul(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, Coordz)
        ' Llena is called straight on the array slot, which relies on VariableAleatoria being a
        ' value type: a reference-type slot would still be Nothing here. Its first two arguments
        ' are both half of slot 1's central value, so a central value of 0.4 passes 0.2 and 0.2,
        ' followed by 0, 1, 1, the uniform type and False.
        Resul(2).Llena(Resul(1).Central / 2, Resul(1).Central / 2, 0, 1, 1, WELTEZO.RandomFunctions.TipoDistribucion.Uniforme, False)

        'contenidos
        Resul(3) = Resul(2)
        ' Unlike the building call, this one is not given the floor count. Slot 5 then takes the
        ' same value.
        Resul(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvar_Vmax, SobreElevacion, Piso, Coordz)
        Resul(5) = Resul(4)

        Return Resul
    End Function

    ''' <summary>
    ''' Constant 0 for every instance; no period is computed by this model.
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

    ''' <summary>
    ''' Reports the parametric function type, matching PerdidaRelativa's reliance on vulParametrica.
    ''' </summary>
    Public ReadOnly Property TipoFuncion() As R.ClasesVarias.VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            Return R.ClasesVarias.VulFactory.TiposFun.Parametrica
        End Get
    End Property

End Class

''' <summary>
''' Same model as MMex_Hospital, but with one interstory height used for every building whatever its
''' floor count. The floor count is still stored and passed to the building-loss call.
''' </summary>
<Serializable()> Public Class MMex_Bodega_01
    Implements R.ClasesVarias.IVul
    'Y=k*Inten donde K=(a*Hentrepiso^3 + b*Hentrepiso^2 + c*Hentrepiso)

    Private mvar_cte_a As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante A")>
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal Value As Double)
            mvar_cte_a = Value
        End Set
    End Property

    Private mvar_cte_b As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante B")>
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal Value As Double)
            mvar_cte_b = Value
        End Set
    End Property

    Private mvar_cte_c As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante C")>
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal Value As Double)
            mvar_cte_c = Value
        End Set
    End Property

    Private mvar_Vmax As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Single)
            mvar_Vmax = Value
        End Set
    End Property

    ''' <summary>
    ''' A single height with default 0. Until a height is assigned, CreaInstancia produces infinite
    ''' or NaN coefficients without throwing, and those values flow into PerdidaRelativa.
    ''' </summary>
    Private mvar_Hentrepiso As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")>
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single)
            mvar_Hentrepiso = Value
        End Set
    End Property

    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String


    ''' <summary>
    ''' Zero until CreaInstancia runs, and then valid only for the last building given to it.
    ''' </summary>
    Private a As Double = 0
    Private b As Double = 0
    Private c As Double = 0
    Private Dmax As Single = 0
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Coordz As Double
    Private Piso As Byte
    ''' <summary>
    ''' Delegates cloning to CopiaProfunda.SuperClon, so each building can get its own instance
    ''' holding its own derived fields.
    ''' </summary>
    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    ''' <summary>
    ''' Returns the one stored height. There is no floor-count selection in this class.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Return WELTEZO.HazardGrid.TipoAmenaza.Tsunami
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' No height slot is chosen here. Otherwise the steps, the culture handling and the one-message
    ''' failure list match MMex_Hospital.CreaInstancia.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim Salida As New System.Collections.ArrayList
        'General
        Dim idioma As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        R.ClasesVarias.VulUtilerias.CargarIdioma(idioma)
        My.Resources.Mensajes.Culture = idioma

        Try
            mvarNoDePisos = Edificio.NoPisos
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso
            Coordz = Edificio.Coordenadas.z
            ' Example with height 2.5 and A=B=C=1: a = 0.6/15.625 = 0.0384, b = 0.6/6.25 = 0.096,
            ' c = 0.6/2.5 = 0.24, and Dmax = 0.6 + 0.6 + 0.6 = 1.8.
            a = 0.6 * mvar_cte_a / mvar_Hentrepiso ^ 3
            b = 0.6 * mvar_cte_b / mvar_Hentrepiso ^ 2
            c = 0.6 * mvar_cte_c / mvar_Hentrepiso
            Dmax = a * mvar_Hentrepiso ^ 3 + b * mvar_Hentrepiso ^ 2 + c * mvar_Hentrepiso

            Return Salida
        Catch ex As Exception
            Salida.Add(My.Resources.Mensajes.ErrorInstancia & ToString & vbCrLf & ex.Message)
            Return Salida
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

    ''' <summary>
    ''' Current time on each read, like the other models.
    ''' </summary>
    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return ID_Pais.México
        End Get
    End Property

    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property

    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property

    Private mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica
    Public Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal Value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = Value
        End Set
    End Property

    ''' <summary>
    ''' The slot layout matches MMex_Hospital.PerdidaRelativa, with the single height passed to both
    ''' vulParametrica calls.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim Resul(5) As WELTEZO.RandomFunctions.VariableAleatoria
        'Están basadas en eq. lineal

        'inmueble
        Resul(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, Coordz)
        ' Slot 2 is filled in place from half of slot 1's central value, which again relies on
        ' VariableAleatoria being a value type.
        Resul(2).Llena(Resul(1).Central / 2, Resul(1).Central / 2, 0, 1, 1, WELTEZO.RandomFunctions.TipoDistribucion.Uniforme, False)

        'contenidos
        Resul(3) = Resul(2)
        Resul(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvar_Vmax, SobreElevacion, Piso, Coordz)
        Resul(5) = Resul(4)

        Return Resul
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
            Return R.ClasesVarias.VulFactory.TiposFun.Parametrica
        End Get
    End Property
End Class

''' <summary>
''' Restaurant model. Its code matches MMex_Bodega_01, so the two differ only in the constants,
''' height and descriptions assigned to their instances.
''' </summary>
<Serializable()> Public Class MMex_Restaurante
    Implements R.ClasesVarias.IVul
    'Y=k*Inten donde K=(a*Hentrepiso^3 + b*Hentrepiso^2 + c*Hentrepiso)

    Private mvar_cte_a As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante A")>
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal Value As Double)
            mvar_cte_a = Value
        End Set
    End Property

    Private mvar_cte_b As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante B")>
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal Value As Double)
            mvar_cte_b = Value
        End Set
    End Property

    Private mvar_cte_c As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante C")>
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal Value As Double)
            mvar_cte_c = Value
        End Set
    End Property

    Private mvar_Vmax As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Single)
            mvar_Vmax = Value
        End Set
    End Property

    ''' <summary>
    ''' Default 0, with the same NaN and Infinity outcome in CreaInstancia as in MMex_Bodega_01
    ''' until a height is set.
    ''' </summary>
    Private mvar_Hentrepiso As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")>
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single)
            mvar_Hentrepiso = Value
        End Set
    End Property

    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String


    Private a As Double = 0
    Private b As Double = 0
    Private c As Double = 0
    Private Dmax As Single = 0
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Coordz As Double
    Private Piso As Byte
    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Return WELTEZO.HazardGrid.TipoAmenaza.Tsunami
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Refreshes the resource culture, then fills the building fields and coefficients. Only a
    ''' failing step inside the Try adds an entry to the returned list.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim Salida As New System.Collections.ArrayList
        'General
        Dim idioma As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        R.ClasesVarias.VulUtilerias.CargarIdioma(idioma)
        My.Resources.Mensajes.Culture = idioma

        Try
            mvarNoDePisos = Edificio.NoPisos
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso
            Coordz = Edificio.Coordenadas.z
            ' Example with height 3 and A=3, B=0, C=0: a = 1.8/27 ≈ 0.0667, b = 0, c = 0, and Dmax
            ' = 0.0667*27 = 1.8.
            a = 0.6 * mvar_cte_a / mvar_Hentrepiso ^ 3
            b = 0.6 * mvar_cte_b / mvar_Hentrepiso ^ 2
            c = 0.6 * mvar_cte_c / mvar_Hentrepiso
            Dmax = a * mvar_Hentrepiso ^ 3 + b * mvar_Hentrepiso ^ 2 + c * mvar_Hentrepiso

            Return Salida
        Catch ex As Exception
            Salida.Add(My.Resources.Mensajes.ErrorInstancia & ToString & vbCrLf & ex.Message)
            Return Salida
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

    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return ID_Pais.México
        End Get
    End Property

    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property

    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property

    Private mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica
    Public Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal Value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = Value
        End Set
    End Property

    ''' <summary>
    ''' Slot 0 is left at its default, and slots 1 to 5 follow the same building and contents layout
    ''' as the other models.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim Resul(5) As WELTEZO.RandomFunctions.VariableAleatoria
        'Están basadas en eq. lineal

        'inmueble
        Resul(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, Coordz)
        Resul(2).Llena(Resul(1).Central / 2, Resul(1).Central / 2, 0, 1, 1, WELTEZO.RandomFunctions.TipoDistribucion.Uniforme, False)

        'contenidos
        Resul(3) = Resul(2)
        ' The contents result comes from DañoTsunamiConvenio, which is not given the floor count.
        ' Slot 5 repeats it.
        Resul(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvar_Vmax, SobreElevacion, Piso, Coordz)
        Resul(5) = Resul(4)

        Return Resul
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
            Return R.ClasesVarias.VulFactory.TiposFun.Parametrica
        End Get
    End Property
End Class

''' <summary>
''' Second warehouse model. Its code matches MMex_Bodega_01 line for line, so any change to the
''' formulas must be repeated in every class of this file to keep them consistent.
''' </summary>
<Serializable()> Public Class MMex_Bodega_02
    Implements R.ClasesVarias.IVul
    'Y=k*Inten donde K=(a*Hentrepiso^3 + b*Hentrepiso^2 + c*Hentrepiso)

    Private mvar_cte_a As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante A")>
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal Value As Double)
            mvar_cte_a = Value
        End Set
    End Property

    Private mvar_cte_b As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante B")>
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal Value As Double)
            mvar_cte_b = Value
        End Set
    End Property

    Private mvar_cte_c As Double
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Constante C")>
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal Value As Double)
            mvar_cte_c = Value
        End Set
    End Property

    Private mvar_Vmax As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Single)
            mvar_Vmax = Value
        End Set
    End Property

    ''' <summary>
    ''' Single height shared by all buildings given to this instance, with default 0.
    ''' </summary>
    Private mvar_Hentrepiso As Single
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")>
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single)
            mvar_Hentrepiso = Value
        End Set
    End Property

    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String


    Private a As Double = 0
    Private b As Double = 0
    Private c As Double = 0
    Private Dmax As Single = 0
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Coordz As Double
    Private Piso As Byte
    Public Function SuperClon() As R.ClasesVarias.IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Return WELTEZO.HazardGrid.TipoAmenaza.Tsunami
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Same preparation as the other single-height models. Callers can tell failure from success
    ''' only by whether the returned list is empty.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim Salida As New System.Collections.ArrayList
        'General
        Dim idioma As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        R.ClasesVarias.VulUtilerias.CargarIdioma(idioma)
        My.Resources.Mensajes.Culture = idioma

        Try
            mvarNoDePisos = Edificio.NoPisos
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso
            Coordz = Edificio.Coordenadas.z
            ' The 0.6 factor and the power of the height set each coefficient, so Dmax later
            ' reduces to 0.6*(A+B+C) whenever the height is nonzero.
            a = 0.6 * mvar_cte_a / mvar_Hentrepiso ^ 3
            b = 0.6 * mvar_cte_b / mvar_Hentrepiso ^ 2
            c = 0.6 * mvar_cte_c / mvar_Hentrepiso
            Dmax = a * mvar_Hentrepiso ^ 3 + b * mvar_Hentrepiso ^ 2 + c * mvar_Hentrepiso

            Return Salida
        Catch ex As Exception
            Salida.Add(My.Resources.Mensajes.ErrorInstancia & ToString & vbCrLf & ex.Message)
            Return Salida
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

    Public ReadOnly Property Fecha() As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return ID_Pais.México
        End Get
    End Property

    Public Property Descrip_ESP() As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property

    Public Property Descrip_ING() As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property

    Private mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica
    Public Property ParamGraf() As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal Value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the fields set by the last CreaInstancia call. It does no validation of its own, so
    ''' NaN or infinite coefficients pass straight to vulParametrica.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim Resul(5) As WELTEZO.RandomFunctions.VariableAleatoria
        'Están basadas en eq. lineal

        'inmueble
        Resul(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, Coordz)
        Resul(2).Llena(Resul(1).Central / 2, Resul(1).Central / 2, 0, 1, 1, WELTEZO.RandomFunctions.TipoDistribucion.Uniforme, False)

        'contenidos
        Resul(3) = Resul(2)
        ' Contents loss from DañoTsunamiConvenio with the same coefficients, height and building
        ' values as the building call except the floor count.
        Resul(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvar_Vmax, SobreElevacion, Piso, Coordz)
        Resul(5) = Resul(4)

        Return Resul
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
            Return R.ClasesVarias.VulFactory.TiposFun.Parametrica
        End Get
    End Property
End Class
