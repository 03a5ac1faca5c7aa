' Defines four tsunami vulnerability models for Mexico: TMex_Hotel, TMex_Escuela, TMex_Hospital
' and TMex_Bodega_01. Each implements IVul and is configured through its properties (constants A,
' B and C, Vmax, storey height and two descriptions). CreaInstancia must run first with a
' building's data. It stores the storey count, SobreElevacion, Piso and the z coordinate, and it
' derives the coefficients a, b and c and the value Dmax. PerdidaRelativa then passes that stored
' state to vulParametrica and returns a five-slot damage array. The first three classes pick one
' of two storey heights by storey count, while TMex_Bodega_01 has a single height.
Imports System.ComponentModel
Imports WELTEZO.RandomFunctions
Imports R.ClasesVarias
Imports Crisis.Geometry

#Region "TMex_Hotel"


''' <summary>
''' Holds the user-set constants and storey heights, plus the building data and coefficients stored
''' by CreaInstancia, all in instance fields, so one instance reflects the last building it was
''' given.
''' </summary>
<Serializable()> Public Class TMex_Hotel
    Implements IVul

    ''' <summary>
    ''' Raw constants from cte_A, cte_B and cte_C; only CreaInstancia reads them, so changing them
    ''' later does not affect PerdidaRelativa until CreaInstancia runs again.
    ''' </summary>
    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    ''' <summary>
    ''' Two storey heights: element 0 serves buildings of up to three storeys and element 1 serves
    ''' taller ones. The array needs a second element whenever a building above three storeys is
    ''' loaded.
    ''' </summary>
    Private mvar_Hentrepiso() As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    ''' <summary>
    ''' Derived in CreaInstancia as 0.6 times a constant divided by the storey height cubed, squared
    ''' or to the first power; they stay zero until CreaInstancia succeeds.
    ''' </summary>
    Private a As Double
    Private b As Double
    Private c As Double
    ''' <summary>
    ''' Stored as Single, so the Double sum computed in CreaInstancia is rounded on assignment.
    ''' </summary>
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double 'msnm
    Private Coordz As Double
    Private Piso As Byte
    Private mvar_ParamGraf As New ClaseGrafica
    ''' <summary>
    ''' Index into mvar_Hentrepiso (0 or 1), set from the storey count; it starts at 0, so
    ''' AlturaEntrepiso reads the first height before any building is loaded.
    ''' </summary>
    Private NP As Integer = 0

    ''' <summary>
    ''' Cloning is delegated to CopiaProfunda.CopiaProfunda.SuperClon, passing this instance.
    ''' </summary>
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function
    ''' <summary>
    ''' Reads the height selected by NP, so the result follows the storey count of the last building
    ''' given to CreaInstancia.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso(NP)
    End Function
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements IVul.Amenaza
        Get
            Return WELTEZO.HazardGrid.TipoAmenaza.Tsunami
        End Get
    End Property
    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property
    ''' <summary>
    ''' Must be called before PerdidaRelativa. It loads the building fields and derives a, b, c and
    ''' Dmax. Nothing is thrown to the caller: any exception is caught and reported as one string in
    ''' the returned list, so an empty list means the instance is ready.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim Errores As New ArrayList

        ' The resource culture is read, passed through VulUtilerias.CargarIdioma and assigned back
        ' before the Try, so the ErrorInstancia text in the Catch is looked up with that culture.
        Dim cultinf As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(cultinf)
        My.Resources.Mensajes.Culture = cultinf

        Try
            mvarNoDePisos = Edificio.NoPisos
            ' NP is reset before testing, so a model reused for a smaller building does not keep
            ' index 1 from an earlier call. For example, 3 storeys gives NP 0 and 4 storeys gives
            ' NP 1.
            NP = 0
            If mvarNoDePisos > 3 Then NP = 1
            ' These fields are set before the height lookup. If that lookup fails on a short or
            ' missing array, they hold the new building's values while a, b, c and Dmax keep their
            ' previous ones.
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso
            Coordz = Edificio.Coordenadas.z


            ' Example with cte A=1, B=2, C=3 and height 3: a = 0.6/27 ≈ 0.0222, b = 1.2/9 ≈
            ' 0.1333, c = 1.8/3 = 0.6.
            a = 0.6 * mvar_cte_a / (mvar_Hentrepiso(NP) ^ 3.0#)
            b = 0.6 * mvar_cte_b / (mvar_Hentrepiso(NP) ^ 2.0#)
            c = 0.6 * mvar_cte_c / (mvar_Hentrepiso(NP))
            ' Each term cancels its divisor, so Dmax equals 0.6 × (cte_a + cte_b + cte_c) whatever
            ' the height; the example above gives 0.6 + 1.2 + 1.8 = 3.6. A zero height throws
            ' nothing here, because Double division yields infinity, and infinity times zero gives
            ' NaN in Dmax.
            Dmax = a * mvar_Hentrepiso(NP) ^ 3.0# + b * mvar_Hentrepiso(NP) ^ 2.0# + c * mvar_Hentrepiso(NP)

            Return Errores
        Catch ex As Exception
            ' The message joins the localized ErrorInstancia prefix, this instance's ToString, a
            ' line break and the exception text.
            Errores.Add(My.Resources.Mensajes.ErrorInstancia + Me.ToString + vbNewLine + ex.Message)
            Return Errores
        End Try
    End Function
    ''' <summary>
    ''' The language is chosen on every read by VulUtilerias.IdiomaEsp, so the same instance can
    ''' return either description.
    ''' </summary>
    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp() Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the clock time at each read rather than a stored date.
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
    Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal Value As ClaseGrafica)
            mvar_ParamGraf = Value
        End Set
    End Property
    ''' <summary>
    ''' Uses only the state stored by CreaInstancia plus Intensidad. The height element is read
    ''' live, so a height edited after CreaInstancia reaches vulParametrica together with
    ''' coefficients computed from the old height.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        ' Dano(5) has indices 0 to 5, and slots 1 to 5 are filled below.
        Dim Dano(5) As VariableAleatoria
        ' Slot 1 comes from DañoTsunamiInmueble, the only call given the storey count.
        Dano(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, Coordz)
        ' Slot 2 is filled by Llena with half of slot 1's Central value as its first two
        ' arguments, then 0, 1, 1 and a uniform distribution. For example, a Central of 0.4 gives
        ' 0.2 and 0.2.
        Dano(2).Llena(Dano(1).Central / 2.0, Dano(1).Central / 2.0, 0, 1, 1, TipoDistribucion.Uniforme)
        ' Slot 3 is assigned from slot 2.
        Dano(3) = Dano(2)
        ' Slot 4 comes from DañoTsunamiConvenio, which receives the same inputs as slot 1 except
        ' the storey count; slot 5 is assigned from it.
        Dano(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvar_Vmax, SobreElevacion, Piso, Coordz)
        Dano(5) = Dano(4)

        Return Dano
    End Function
    ''' <summary>
    ''' Always 0 for this model.
    ''' </summary>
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
    ''' <summary>
    ''' Reports Interp_Exp as the function type for VulFactory.
    ''' </summary>
    Public ReadOnly Property TipoFuncion() As VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.Interp_Exp
        End Get
    End Property
    '***************************
    '**Parámetros del Modelo***
    '***************************
    <Category("Parámetros"), Description("Constante A")>
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal Value As Double)
            mvar_cte_a = Value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante B")>
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal Value As Double)
            mvar_cte_b = Value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante C")>
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal Value As Double)
            mvar_cte_c = Value
        End Set
    End Property
    <Category("Parámetros"), Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Single)
            mvar_Vmax = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter hands out the array itself and the setter stores the given array. Editing
    ''' elements after CreaInstancia therefore changes AlturaEntrepiso and PerdidaRelativa inputs
    ''' without recomputing a, b, c or Dmax.
    ''' </summary>
    <Category("Parámetros"), Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")>
    Public Property H_entrepiso() As Single()
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single())
            mvar_Hentrepiso = Value
        End Set
    End Property
    '*************************
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property
End Class
#End Region

#Region "TMex_Escuela"

''' <summary>
''' Same fields, derivation and damage slots as TMex_Hotel; its values differ only through the
''' constants, heights and descriptions set on the instance.
''' </summary>
<Serializable()> Public Class TMex_Escuela
    Implements IVul

    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso() As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    Private a As Double
    Private b As Double
    Private c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double 'msnm
    Private Coordz As Double
    Private Piso As Byte
    Private mvar_ParamGraf As New ClaseGrafica
    Private NP As Integer = 0

    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso(NP)
    End Function
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements IVul.Amenaza
        Get
            Return WELTEZO.HazardGrid.TipoAmenaza.Tsunami
        End Get
    End Property
    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property
    ''' <summary>
    ''' As in TMex_Hotel, call this before PerdidaRelativa and treat a non-empty returned list as
    ''' failure.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim Errores As New ArrayList

        Dim cultinf As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(cultinf)
        My.Resources.Mensajes.Culture = cultinf
        Try
            mvarNoDePisos = Edificio.NoPisos
            NP = 0
            ' Buildings of more than three storeys use the second height, so H_entrepiso needs two
            ' elements for them, or the Catch reports the index error.
            If mvarNoDePisos > 3 Then NP = 1
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso
            Coordz = Edificio.Coordenadas.z


            a = 0.6 * mvar_cte_a / (mvar_Hentrepiso(NP) ^ 3.0#)
            b = 0.6 * mvar_cte_b / (mvar_Hentrepiso(NP) ^ 2.0#)
            c = 0.6 * mvar_cte_c / (mvar_Hentrepiso(NP))
            ' Dmax reduces to 0.6 × (cte_a + cte_b + cte_c); for example, constants 2, 1 and 1
            ' give 2.4 at any nonzero height.
            Dmax = a * mvar_Hentrepiso(NP) ^ 3.0# + b * mvar_Hentrepiso(NP) ^ 2.0# + c * mvar_Hentrepiso(NP)

            Return Errores
        Catch ex As Exception
            Errores.Add(My.Resources.Mensajes.ErrorInstancia + Me.ToString + vbNewLine + ex.Message)
            Return Errores
        End Try
    End Function
    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp() Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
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
    Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal Value As ClaseGrafica)
            mvar_ParamGraf = Value
        End Set
    End Property
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim Dano(5) As VariableAleatoria
        Dano(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, Coordz)
        ' Slot 2 is uniform with half of slot 1's Central value; a Central of 0.1 gives 0.05 in
        ' both of the first two arguments.
        Dano(2).Llena(Dano(1).Central / 2.0, Dano(1).Central / 2.0, 0, 1, 1, TipoDistribucion.Uniforme)
        Dano(3) = Dano(2)
        Dano(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvar_Vmax, SobreElevacion, Piso, Coordz)
        Dano(5) = Dano(4)

        Return Dano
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
            Return VulFactory.TiposFun.Interp_Exp
        End Get
    End Property
    '***************************
    '**Parámetros del Modelo***
    '***************************
    <Category("Parámetros"), Description("Constante A")>
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal Value As Double)
            mvar_cte_a = Value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante B")>
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal Value As Double)
            mvar_cte_b = Value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante C")>
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal Value As Double)
            mvar_cte_c = Value
        End Set
    End Property
    <Category("Parámetros"), Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Single)
            mvar_Vmax = Value
        End Set
    End Property
    ''' <summary>
    ''' This array is shared by reference, so changes after CreaInstancia need another CreaInstancia
    ''' call to refresh a, b, c and Dmax.
    ''' </summary>
    <Category("Parámetros"), Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")>
    Public Property H_entrepiso() As Single()
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single())
            mvar_Hentrepiso = Value
        End Set
    End Property
    '*************************
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property
End Class
#End Region

#Region "TMex_Hospital"

''' <summary>
''' Same structure and computation as TMex_Hotel, with its own constants, storey heights and
''' descriptions supplied through the properties.
''' </summary>
<Serializable()> Public Class TMex_Hospital
    Implements IVul

    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso() As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    Private a As Double
    Private b As Double
    Private c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double 'msnm
    Private Coordz As Double
    Private Piso As Byte
    Private mvar_ParamGraf As New ClaseGrafica
    Private NP As Integer = 0

    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso(NP)
    End Function
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements IVul.Amenaza
        Get
            Return WELTEZO.HazardGrid.TipoAmenaza.Tsunami
        End Get
    End Property
    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property
    ''' <summary>
    ''' Fills the building fields and coefficients used by PerdidaRelativa; any failure returns as a
    ''' message in the list instead of an exception.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim Errores As New ArrayList

        Dim cultinf As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(cultinf)
        My.Resources.Mensajes.Culture = cultinf
        Try
            mvarNoDePisos = Edificio.NoPisos
            NP = 0
            ' Exactly three storeys still uses element 0; only four or more switch to element 1.
            If mvarNoDePisos > 3 Then NP = 1
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso
            Coordz = Edificio.Coordenadas.z


            a = 0.6 * mvar_cte_a / (mvar_Hentrepiso(NP) ^ 3.0#)
            b = 0.6 * mvar_cte_b / (mvar_Hentrepiso(NP) ^ 2.0#)
            c = 0.6 * mvar_cte_c / (mvar_Hentrepiso(NP))
            ' With height 4 and constants 1, 1 and 1: a = 0.6/64, b = 0.6/16, c = 0.6/4, and Dmax
            ' = 0.6 + 0.6 + 0.6 = 1.8.
            Dmax = a * mvar_Hentrepiso(NP) ^ 3.0# + b * mvar_Hentrepiso(NP) ^ 2.0# + c * mvar_Hentrepiso(NP)

            Return Errores
        Catch ex As Exception
            Errores.Add(My.Resources.Mensajes.ErrorInstancia + Me.ToString + vbNewLine + ex.Message)
            Return Errores
        End Try
    End Function
    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp() Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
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
    Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal Value As ClaseGrafica)
            mvar_ParamGraf = Value
        End Set
    End Property
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim Dano(5) As VariableAleatoria
        Dano(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, Coordz)
        ' Slots 2 and 3 hold the uniform variable built from half of slot 1's Central value; slots
        ' 4 and 5 hold the DañoTsunamiConvenio result.
        Dano(2).Llena(Dano(1).Central / 2.0, Dano(1).Central / 2.0, 0, 1, 1, TipoDistribucion.Uniforme)
        Dano(3) = Dano(2)
        Dano(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, a, b, c, mvar_Hentrepiso(NP), mvar_Vmax, SobreElevacion, Piso, Coordz)
        Dano(5) = Dano(4)

        Return Dano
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
            Return VulFactory.TiposFun.Interp_Exp
        End Get
    End Property
    '***************************
    '**Parámetros del Modelo***
    '***************************
    <Category("Parámetros"), Description("Constante A")>
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal Value As Double)
            mvar_cte_a = Value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante B")>
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal Value As Double)
            mvar_cte_b = Value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante C")>
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal Value As Double)
            mvar_cte_c = Value
        End Set
    End Property
    <Category("Parámetros"), Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Single)
            mvar_Vmax = Value
        End Set
    End Property
    ''' <summary>
    ''' Element 0 covers up to three storeys and element 1 covers more; CreaInstancia must rerun
    ''' after changing either.
    ''' </summary>
    <Category("Parámetros"), Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")>
    Public Property H_entrepiso() As Single()
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single())
            mvar_Hentrepiso = Value
        End Set
    End Property
    '*************************
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property
End Class
#End Region

#Region "TMex_Bodega_01"

''' <summary>
''' Single-height variant: mvar_Hentrepiso is one value, there is no NP index, and every storey
''' count uses the same height in CreaInstancia, AlturaEntrepiso and PerdidaRelativa.
''' </summary>
<Serializable()> Public Class TMex_Bodega_01
    Implements IVul

    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    ''' <summary>
    ''' One storey height for all buildings, so no array length is required.
    ''' </summary>
    Private mvar_Hentrepiso As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    Private a As Double
    Private b As Double
    Private c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double 'msnm
    Private Coordz As Double
    Private Piso As Byte
    Private mvar_ParamGraf As New ClaseGrafica


    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function
    ''' <summary>
    ''' Returns the single configured height regardless of any building loaded.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements IVul.Amenaza
        Get
            Return WELTEZO.HazardGrid.TipoAmenaza.Tsunami
        End Get
    End Property
    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property
    ''' <summary>
    ''' Stores the building data and derives a, b, c and Dmax from the single height; exceptions are
    ''' caught and returned as messages.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim Errores As New ArrayList

        Dim cultinf As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(cultinf)
        My.Resources.Mensajes.Culture = cultinf
        Try
            ' The storey count is stored only to pass to DañoTsunamiInmueble; it selects no height
            ' here.
            mvarNoDePisos = Edificio.NoPisos
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso
            Coordz = Edificio.Coordenadas.z


            ' Example with constants 1, 2, 3 and height 2: a = 0.6/8 = 0.075, b = 1.2/4 = 0.3, c =
            ' 1.8/2 = 0.9.
            a = 0.6 * mvar_cte_a / (mvar_Hentrepiso ^ 3.0#)
            b = 0.6 * mvar_cte_b / (mvar_Hentrepiso ^ 2.0#)
            c = 0.6 * mvar_cte_c / (mvar_Hentrepiso)
            ' The terms give 0.6 + 1.2 + 1.8 = 3.6, so Dmax again equals 0.6 × (cte_a + cte_b +
            ' cte_c). A zero height produces NaN instead of an exception.
            Dmax = a * mvar_Hentrepiso ^ 3.0# + b * mvar_Hentrepiso ^ 2.0# + c * mvar_Hentrepiso

            Return Errores
        Catch ex As Exception
            Errores.Add(My.Resources.Mensajes.ErrorInstancia + Me.ToString + vbNewLine + ex.Message)
            Return Errores
        End Try
    End Function
    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp() Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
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
    Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal Value As ClaseGrafica)
            mvar_ParamGraf = Value
        End Set
    End Property
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim Dano(5) As VariableAleatoria
        ' Uses the same slot layout as the other classes, with the scalar height passed in place
        ' of an indexed element.
        Dano(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, Coordz)
        Dano(2).Llena(Dano(1).Central / 2.0, Dano(1).Central / 2.0, 0, 1, 1, TipoDistribucion.Uniforme)
        Dano(3) = Dano(2)
        Dano(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvar_Vmax, SobreElevacion, Piso, Coordz)
        Dano(5) = Dano(4)

        Return Dano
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
            Return VulFactory.TiposFun.Interp_Exp
        End Get
    End Property
    '***************************
    '**Parámetros del Modelo***
    '***************************
    <Category("Parámetros"), Description("Constante A")>
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal Value As Double)
            mvar_cte_a = Value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante B")>
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal Value As Double)
            mvar_cte_b = Value
        End Set
    End Property
    <Category("Parámetros"), Description("Constante C")>
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal Value As Double)
            mvar_cte_c = Value
        End Set
    End Property
    <Category("Parámetros"), Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Single)
            mvar_Vmax = Value
        End Set
    End Property
    ''' <summary>
    ''' A scalar property, unlike the array in the other three classes; setting it after
    ''' CreaInstancia leaves a, b, c and Dmax based on the previous height.
    ''' </summary>
    <Category("Parámetros"), Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")>
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal Value As Single)
            mvar_Hentrepiso = Value
        End Set
    End Property
    '*************************
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property
End Class
#End Region
