' Three flood vulnerability functions for Mexico implement IVul: two for housing and one for
' offices, all with the same code. Editable constants A, B and C, a maximum velocity and a
' two-entry storey-height array configure the model. CreaInstancia must run for a building first:
' it picks the height slot from the floor count and stores the scaled coefficients a, b, c and
' Dmax in private fields. PerdidaRelativa then reads those fields, takes the base loss from
' vulParametrica.DañoInundacionInmueble and derives further loss variables by fixed factors.
' MySettings exposes one synchronized settings instance and, in WindowsForms builds, attaches a
' single save-on-shutdown handler.
Imports System.ComponentModel
Imports System.Globalization
Imports WELTEZO.HazardGrid
Imports R.ClasesVarias
Imports WELTEZO.CopiaProfunda
Imports WELTEZO.RandomFunctions

''' <summary>
''' Housing flood function. The working state lives in the PrivVars fields that CreaInstancia fills,
''' so callers run CreaInstancia with the building before PerdidaRelativa or AlturaEntrepiso. Before
''' that call NP, a, b, c and Dmax all hold zero.
''' </summary>
<Serializable>
Public Class IMex_Vivienda_01
    Implements IVul

    ''' <summary>
    ''' Raw constants edited through the property grid. CreaInstancia divides them by powers of the
    ''' storey height to get a, b and c.
    ''' </summary>
    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    ''' <summary>
    ''' Passed unchanged to DañoInundacionInmueble on each PerdidaRelativa call.
    ''' </summary>
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single()
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String

    'Parámetros de la función vulnerabilidad		
    <Category("Parámetros")>
    <Description("Constante A")>
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property


    <Category("Parámetros")>
    <Description("Constante B")>
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property

    <Category("Parámetros")>
    <Description("Constante C")>
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
        End Set
    End Property

    <Category("Parámetros")>
    <Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property

    ''' <summary>
    ''' Two entries are read: index 0 for buildings of up to 3 floors and index 1 for more than 3.
    ''' The getter hands out the array itself, so a caller that edits its elements changes this
    ''' instance.
    ''' </summary>
    <Category("Parámetros")>
    <Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")>
    Public Property H_entrepiso() As Single()
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single())
            mvar_Hentrepiso = value
        End Set
    End Property


    Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

#Region "PrivVars"
    ''' <summary>
    ''' a, b, c and Dmax hold the coefficients computed by CreaInstancia. NP is the index into
    ''' H_entrepiso, and the remaining fields copy building data. PerdidaRelativa reads all of them.
    ''' </summary>
    Private a, b, c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Int32
    Private SobreElevacion As Double
    Private Piso As Byte
    Private mvar_ParamGraf As ClaseGrafica = New ClaseGrafica
    ''' <summary>
    ''' After CreaInstancia this is 0 or 1, choosing which H_entrepiso entry every later calculation
    ''' uses.
    ''' </summary>
    Private NP As Int32
#End Region

    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    ''' <summary>
    ''' Uses the NP left by the last CreaInstancia; before that call it returns entry 0. It throws
    ''' if H_entrepiso is Nothing, or if NP is 1 and the array has fewer than two entries.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return H_entrepiso(NP)
    End Function

    Public ReadOnly Property Amenaza() As TipoAmenaza Implements IVul.Amenaza
        Get
            Return TipoAmenaza.Inundación
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Prepares the function for one building. An empty list means success. On any exception the
    ''' list holds one string built from ErrorInstancia, this object's ToString text and the
    ''' exception message. Fields assigned before the failure keep their new values.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim resultado As New ArrayList

        ' Establece el lenguaje
        Dim myC As CultureInfo = My.Resources.Mensajes.Culture
        'Cargar el idioma
        Call VulUtilerias.CargarIdioma(myC)
        ' The resource culture is read, handed to CargarIdioma, then assigned back before any
        ' message is built. This way ErrorInstancia below is looked up under that culture.
        My.Resources.Mensajes.Culture = myC

        Try
            mvarNoDePisos = Edificio.NoPisos

            'Dependiendo del numero de pisos define el nivel
            NP = 0
            ' Example: 1, 2 or 3 floors give NP = 0 and 4 floors give NP = 1. Zero or negative
            ' counts also stay at 0.
            If mvarNoDePisos > 3 Then NP = 1

            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso

            'Calcula parametros
            a = 0.6 * cte_A / H_entrepiso(NP) ^ 3
            ' a (previous line), b and c scale A, B and C by 0.6 and divide them by H³, H² and H.
            ' So a·h³ + b·h² + c·h at h = H gives back 0.6 times each constant. A height of 0
            ' raises no exception in Double arithmetic; it yields infinities or NaN.
            b = 0.6 * cte_B / H_entrepiso(NP) ^ 2
            c = 0.6 * cte_C / H_entrepiso(NP)
            ' Dmax is that cubic evaluated at h = H, so it equals 0.6 × (A + B + C) whatever the
            ' height, up to Single rounding. Example: A = 0.2, B = 0.3, C = 0.5 and H = 3 give a ≈
            ' 0.004444, b = 0.02, c = 0.1, and Dmax = 0.12 + 0.18 + 0.3 = 0.6.
            Dmax = CSng(a * H_entrepiso(NP) ^ 3 + b * H_entrepiso(NP) ^ 2 + c * H_entrepiso(NP))
            Return resultado
        Catch ex As Exception
            ' ToString here is Me.ToString. The class does not override it, so the message carries
            ' the type name of this class.
            resultado.Add(My.Resources.Mensajes.ErrorInstancia & ToString & vbCrLf & ex.Message)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' The language is chosen from the shared VulUtilerias.IdiomaEsp flag at each read. The same
    ''' object therefore reports the other text once that flag changes.
    ''' </summary>
    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp Then
                Return Descrip_ESP
            Else
                Return Descrip_ING
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the current clock time at each read, not a stored date.
    ''' </summary>
    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property


    ''' <summary>
    ''' Reads a, b, c, Dmax, NP, the floor count, the elevation and the floor from fields set by
    ''' CreaInstancia. Calling it on a fresh instance therefore passes zeros for all of them except
    ''' Vmax and the height from entry 0. Intensidad goes straight to DañoInundacionInmueble.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        ' Dim result(5) makes six slots, indices 0 to 5; this method fills 1 to 5.
        Dim result(5) As VariableAleatoria

        'Perdida relativa
        result(1) = vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, H_entrepiso(NP), mvarNoDePisos, Vmax, SobreElevacion, Piso)

        ' Slots 2, 3 and 4 scale both the central value and the dispersion of slot 1 by 1.45, 1.25
        ' and 1.55, each as a Beta variable. Example: central 0.2 with dispersion 0.1 gives
        ' 0.29/0.145, 0.25/0.125 and 0.31/0.155.
        result(2).Llena(result(1).Central * 1.45, result(1).Dispersion * 1.45, 0, 1, 1, TipoDistribucion.Beta, False)
        result(3).Llena(result(1).Central * 1.25, result(1).Dispersion * 1.25, 0, 1, 1, TipoDistribucion.Beta, False)
        result(4).Llena(result(1).Central * 1.55, result(1).Dispersion * 1.55, 0, 1, 1, TipoDistribucion.Beta, False)
        ' Slot 5 is a Beta variable with zero central value and zero dispersion, whatever the
        ' intensity.
        result(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.Beta, False)

        Return result
    End Function

    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.Parametrica
        End Get
    End Property

    ''' <summary>
    ''' Text returned by Descripcion when IdiomaEsp is true; Descrip_ING serves the other case.
    ''' </summary>
    <Category("Descripción")>
    <Description("Descripción de la función en español")>
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property

    <Category("Descripción")>
    <Description("Descripción de la función en inglés")>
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
''' Second housing flood function, with the same fields, formulas and loss factors as
''' IMex_Vivienda_01 line for line. A change to the model in one class does not reach the other two.
''' </summary>
<Serializable>
Public Class IMex_Vivienda_02
    Implements IVul

    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single()
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String

    'Parámetros de la función vulnerabilidad		
    <Category("Parámetros")>
    <Description("Constante A")>
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property

    <Category("Parámetros")>
    <Description("Constante B")>
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property

    <Category("Parámetros")>
    <Description("Constante C")>
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
        End Set
    End Property

    <Category("Parámetros")>
    <Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property


    <Category("Parámetros")>
    <Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")>
    Public Property H_entrepiso() As Single()
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single())
            mvar_Hentrepiso = value
        End Set
    End Property


    Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property
#Region "PrivVars"
    Private a, b, c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Int32
    Private SobreElevacion As Double
    Private Piso As Byte
    Private mvar_ParamGraf As ClaseGrafica = New ClaseGrafica
    Private NP As Int32
#End Region

    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        ' Same NP dependency as in the first class: entry 0 until CreaInstancia has seen more than
        ' 3 floors.
        Return H_entrepiso(NP)
    End Function

    Public ReadOnly Property Amenaza() As TipoAmenaza Implements IVul.Amenaza
        Get
            Return TipoAmenaza.Inundación
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Same contract as IMex_Vivienda_01.CreaInstancia: an empty list on success, one message on
    ''' failure, and fields stay partly updated after an exception.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim resultado As New ArrayList

        ' Establece el lenguaje
        Dim myC As CultureInfo = My.Resources.Mensajes.Culture
        'Cargar el idioma
        Call VulUtilerias.CargarIdioma(myC)
        My.Resources.Mensajes.Culture = myC

        Try
            mvarNoDePisos = Edificio.NoPisos

            'Dependiendo del numero de pisos define el nivel
            NP = 0
            ' More than 3 floors selects the second height entry; everything else uses the first.
            If mvarNoDePisos > 3 Then NP = 1

            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso

            'Calcula parametros
            a = 0.6 * cte_A / H_entrepiso(NP) ^ 3
            b = 0.6 * cte_B / H_entrepiso(NP) ^ 2
            c = 0.6 * cte_C / H_entrepiso(NP)
            ' As in the first class, Dmax reduces to 0.6 × (A + B + C); the height cancels out.
            Dmax = CSng(a * H_entrepiso(NP) ^ 3 + b * H_entrepiso(NP) ^ 2 + c * H_entrepiso(NP))
            Return resultado
        Catch ex As Exception
            resultado.Add(My.Resources.Mensajes.ErrorInstancia & ToString & vbCrLf & ex.Message)
            Return resultado
        End Try

    End Function

    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp Then
                Return Descrip_ESP
            Else
                Return Descrip_ING
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property


    ''' <summary>
    ''' Needs CreaInstancia first, like the first class. Slots 2 to 4 are 1.45, 1.25 and 1.55 times
    ''' slot 1, and slot 5 is zero.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim result(5) As VariableAleatoria

        'Perdida relativa
        result(1) = vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, H_entrepiso(NP), mvarNoDePisos, Vmax, SobreElevacion, Piso)

        result(2).Llena(result(1).Central * 1.45, result(1).Dispersion * 1.45, 0, 1, 1, TipoDistribucion.Beta, False)
        result(3).Llena(result(1).Central * 1.25, result(1).Dispersion * 1.25, 0, 1, 1, TipoDistribucion.Beta, False)
        result(4).Llena(result(1).Central * 1.55, result(1).Dispersion * 1.55, 0, 1, 1, TipoDistribucion.Beta, False)
        result(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.Beta, False)

        Return result
    End Function

    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.Parametrica
        End Get
    End Property

    <Category("Descripción")>
    <Description("Descripción de la función en español")>
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property

    <Category("Descripción")>
    <Description("Descripción de la función en inglés")>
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
''' Office flood function with the same code as the two housing classes. Its NP field has an
''' explicit 0 initializer, which matches the default value, so behaviour before CreaInstancia is
''' the same.
''' </summary>
<Serializable>
Public Class IMex_Oficinas
    Implements IVul

    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single()
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String

    'Parámetros de la función vulnerabilidad		
    <Category("Parámetros")>
    <Description("Constante A")>
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property

    <Category("Parámetros")>
    <Description("Constante B")>
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property

    <Category("Parámetros")>
    <Description("Constante C")>
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
        End Set
    End Property

    <Category("Parámetros")>
    <Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property


    <Category("Parámetros")>
    <Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")>
    Public Property H_entrepiso() As Single()
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single())
            mvar_Hentrepiso = value
        End Set
    End Property


    Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property
#Region "PrivVars"
    Private a, b, c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Int32
    Private SobreElevacion As Double
    Private Piso As Byte
    Private mvar_ParamGraf As ClaseGrafica = New ClaseGrafica
    Private NP As Int32 = 0
#End Region

    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        ' Until CreaInstancia runs, NP keeps its initializer of 0 and this returns the first
        ' height entry.
        Return H_entrepiso(NP)
    End Function

    Public ReadOnly Property Amenaza() As TipoAmenaza Implements IVul.Amenaza
        Get
            Return TipoAmenaza.Inundación
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Same steps as the housing classes: the floor count chooses the height slot, then a, b, c and
    ''' Dmax are stored for PerdidaRelativa.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim resultado As New ArrayList

        ' Establece el lenguaje
        Dim myC As CultureInfo = My.Resources.Mensajes.Culture
        'Cargar el idioma
        Call VulUtilerias.CargarIdioma(myC)
        My.Resources.Mensajes.Culture = myC

        Try
            mvarNoDePisos = Edificio.NoPisos

            'Dependiendo del numero de pisos define el nivel
            NP = 0
            ' Example: an 8-floor office block gives NP = 1 and reads the second storey height.
            If mvarNoDePisos > 3 Then NP = 1

            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso

            'Calcula parametros
            a = 0.6 * cte_A / H_entrepiso(NP) ^ 3
            b = 0.6 * cte_B / H_entrepiso(NP) ^ 2
            c = 0.6 * cte_C / H_entrepiso(NP)
            ' Dmax = 0.6 × (A + B + C); with A = 1, B = 1, C = 1 it is 1.8 for any storey height.
            Dmax = CSng(a * H_entrepiso(NP) ^ 3 + b * H_entrepiso(NP) ^ 2 + c * H_entrepiso(NP))
            Return resultado
        Catch ex As Exception
            resultado.Add(My.Resources.Mensajes.ErrorInstancia & ToString & vbCrLf & ex.Message)
            Return resultado
        End Try

    End Function

    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp Then
                Return Descrip_ESP
            Else
                Return Descrip_ING
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property


    ''' <summary>
    ''' Reads the office instance's fields from CreaInstancia; the base loss and the three scaled
    ''' variables follow the same scheme as the housing classes.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim result(5) As VariableAleatoria

        'Perdida relativa
        result(1) = vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, H_entrepiso(NP), mvarNoDePisos, Vmax, SobreElevacion, Piso)

        ' The factors 1.45, 1.25 and 1.55 multiply the central value and the dispersion alike, so
        ' their ratio stays that of slot 1.
        result(2).Llena(result(1).Central * 1.45, result(1).Dispersion * 1.45, 0, 1, 1, TipoDistribucion.Beta, False)
        result(3).Llena(result(1).Central * 1.25, result(1).Dispersion * 1.25, 0, 1, 1, TipoDistribucion.Beta, False)
        result(4).Llena(result(1).Central * 1.55, result(1).Dispersion * 1.55, 0, 1, 1, TipoDistribucion.Beta, False)
        result(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.Beta, False)

        Return result
    End Function

    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.Parametrica
        End Get
    End Property

    <Category("Descripción")>
    <Description("Descripción de la función en español")>
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property

    <Category("Descripción")>
    <Description("Descripción de la función en inglés")>
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property

End Class

Namespace My
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.7.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' One shared instance wrapped by ApplicationSettingsBase.Synchronized, so access through
        ''' Default goes through a thread-safe wrapper.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
        ''' <summary>
        ''' Set once the shutdown handler is attached; it is checked both outside and inside the
        ''' lock below.
        ''' </summary>
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
            ' Saves only when the application's SaveMySettingsOnExit flag is on at shutdown time.
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region

        Public Shared ReadOnly Property [Default]() As MySettings
            Get

#If _MyType = "WindowsForms" Then
                ' Double-checked lock: the outer test skips locking after the first call. The
                ' inner test keeps two threads that both passed the outer test from attaching the
                ' handler twice.
                If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                ' The same synchronized object is returned on every call.
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace
