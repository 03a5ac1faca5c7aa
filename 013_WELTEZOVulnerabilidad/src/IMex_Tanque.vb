' Provides a flood damage function for tanks behind the IVul interface. The parameter properties
' only store values. CreaInstancia then builds the coefficients a, b, c and Dmax from the three
' constants and the storey height, records the building's SobreElevacion, and fixes the storey
' count at one. PerdidaRelativa reads those stored fields plus the live Vmax and height, asks
' vulParametrica.DañoInundacionInmueble for the main estimate, and multiplies it into the
' pessimistic and bounding estimates. Calling PerdidaRelativa before CreaInstancia, or after
' changing a constant without calling it again, uses outdated or zero coefficients.
Imports System.Math
Imports R.ClasesVarias
Imports Crisis.Geometry
Imports WELTEZO.RandomFunctions
Imports WELTEZO.HazardGrid
Imports WELTEZO.CopiaProfunda


<Serializable()> _
Public Class IMex_Tanque
    Implements IVul

    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single

    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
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
    ''' Derived state owned by CreaInstancia; it is not exposed through any property.
    ''' </summary>
    Private a As Double
    Private b As Double
    Private c As Double
    Private Dmax As Single
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double

    ''' <summary>
    ''' On success the returned list is empty; any exception is turned into one message line in it,
    ''' so callers inspect the list.
    ''' </summary>
    Public Function CreaInstancia(Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim Retorno As New ArrayList

        CargarIdioma(My.Resources.Mensajes.Culture)

        Try
            ' The floor count is always 1 and the storey index always 0, whatever the building
            ' reports.
            mvarNoDePisos = 1
            SobreElevacion = Edificio.SobreElevacion

            Piso = 0
            ' The 0.6 factor divided by the term's power of H makes each term of Dmax reduce to
            ' 0.6 times its constant. With cte_A = 0.5, cte_B = 1, cte_C = 1.5 and H = 2: a =
            ' 0.3/8, b = 0.6/4, c = 0.9/2, and Dmax = 0.3 + 0.6 + 0.9 = 1.8.
            a = 0.6 * mvar_cte_a / (mvar_Hentrepiso ^ 3)
            b = 0.6 * mvar_cte_b / (mvar_Hentrepiso ^ 2)
            c = 0.6 * mvar_cte_c / (mvar_Hentrepiso)
            ' Assigned to a Single, so precision is reduced. A zero height leads to infinity or
            ' NaN from Double division, not to the Catch.
            Dmax = a * mvar_Hentrepiso ^ 3 + b * mvar_Hentrepiso ^ 2 + c * mvar_Hentrepiso

            Return Retorno
        Catch ex As Exception
            ' For example when Edificio is Nothing; the line holds the resource message, this
            ' object's ToString and the exception text.
            Retorno.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString() & vbCrLf & ex.Message)
            Return Retorno
        End Try
    End Function


    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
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

    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            ' Checked on every read, so the language can change between reads.
            If IdiomaEsp() Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If

        End Get
    End Property


    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            ' Returns the time of the read itself.
            Return Date.Now
        End Get
    End Property


    Public ReadOnly Property Pais() As ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.MEXICO
        End Get
    End Property


    Dim mvar_ParamGraf As New ClaseGrafica
    Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set

    End Property


    ''' <summary>
    ''' Defaults to zero and is set to zero again in CreaInstancia.
    ''' </summary>
    Private Piso As Byte
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim Perdida(5) As VariableAleatoria

        ' Intensity is the only per-call input; every other argument comes from stored fields or
        ' properties.
        Perdida(TipoEstim.Estim) = vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso)

        ' The multipliers apply to both the central value and the dispersion. An estimate of 0.1
        ' with dispersion 0.05 yields Max 0.145/0.0725, Min 0.125/0.0625 and Pesimista
        ' 0.155/0.0775.
        Perdida(TipoEstim.Max).Llena(Perdida(TipoEstim.Estim).Central * 1.45,
                                     Perdida(TipoEstim.Estim).Dispersion * 1.45, 0,
                                     1, 1, TipoDistribucion.Beta, False)

        Perdida(TipoEstim.Min).Llena(Perdida(TipoEstim.Estim).Central * 1.25,
                                     Perdida(TipoEstim.Estim).Dispersion * 1.25, 0,
                                     1, 1, TipoDistribucion.Beta, False)

        Perdida(TipoEstim.Pesimista).Llena(Perdida(TipoEstim.Estim).Central * 1.55,
                                           Perdida(TipoEstim.Estim).Dispersion * 1.55,
                                           0, 1, 1, TipoDistribucion.Beta, False)

        ' Fixed at zero for every intensity.
        Perdida(TipoEstim.Optimista).Llena(0, 0, 0, 1, 1, TipoDistribucion.Beta, False)

        Return Perdida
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
            Return VulFactory.TiposFun.Edificaciones
        End Get

    End Property
    ''' <summary>
    ''' Stored only; the coefficient a is rebuilt from it at the next CreaInstancia.
    ''' </summary>
    <ComponentModel.Category("Parámetros"),
   ComponentModel.Description("Constante A")>
    Property cte_A As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property
    <ComponentModel.Category("Parámetros"),
 ComponentModel.Description("Constante B")>
    Property cte_B As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property
    <ComponentModel.Category("Parámetros"),
 ComponentModel.Description("Constante C")>
    Property cte_C As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
        End Set
    End Property
    ''' <summary>
    ''' Passed unchanged to the damage routine on each PerdidaRelativa call, so edits take effect
    ''' without CreaInstancia.
    ''' </summary>
    <ComponentModel.Category("Parámetros"),
 ComponentModel.Description("Velocidad máxima")>
    Property Vmax As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Single)
            mvar_Vmax = value
        End Set
    End Property
    ''' <summary>
    ''' Used both live, by PerdidaRelativa and AlturaEntrepiso, and at instantiation time to scale
    ''' a, b and c. Changing it without calling CreaInstancia again mixes old coefficients with the
    ''' new height.
    ''' </summary>
    <ComponentModel.Category("Parámetros"),
    ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")>
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single)
            mvar_Hentrepiso = value
        End Set
    End Property
End Class
