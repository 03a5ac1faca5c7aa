' Models flood losses for roads as an IVul vulnerability function. The caller sets cte_A, cte_B,
' cte_C, Vmax and H_entrepiso, then calls CreaInstancia, which derives the coefficients a, b, c
' and the ceiling Dmax and records the building's SobreElevacion. PerdidaRelativa passes those
' stored values and a flood intensity to vulParametrica.DañoInundacionInmueble, then scales the
' result into the other estimates. Because of this, CreaInstancia must run again after any
' parameter change. The other members return fixed metadata.
Imports System.Math
Imports R.ClasesVarias
Imports Crisis.Geometry
Imports WELTEZO.RandomFunctions
Imports WELTEZO.HazardGrid
Imports WELTEZO.CopiaProfunda


<Serializable()>
Public Class IMex_Alberca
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
''' Working coefficients written only by CreaInstancia; they stay zero until it runs.
''' </summary>
Private a As Double
Private b As Double
Private c As Double
Private Dmax As Single
Private mvarNoDePisos As Integer
Private SobreElevacion As Double

''' <summary>
''' An empty list means success; a failure yields one message instead of an exception, so callers
''' check the list rather than catching.
''' </summary>
Public Function CreaInstancia(Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
    Dim Retorno As New ArrayList

    CargarIdioma(My.Resources.Mensajes.Culture)

    Try
        ' One storey at index zero is fixed here, so only the building's SobreElevacion influences
        ' the curve.
        mvarNoDePisos = 1
        SobreElevacion = Edificio.SobreElevacion

        Piso = 0
        ' Each constant gets the 0.6 factor over the power of H that matches its term, so Dmax
        ' collapses to 0.6 × (cte_A + cte_B + cte_C). With constants 1, 2, 3 and H = 3: a =
        ' 0.6/27, b = 1.2/9, c = 1.8/3, and Dmax = 0.6 + 1.2 + 1.8 = 3.6.
        a = 0.6 * mvar_cte_a / (mvar_Hentrepiso ^ 3)
        b = 0.6 * mvar_cte_b / (mvar_Hentrepiso ^ 2)
        c = 0.6 * mvar_cte_c / (mvar_Hentrepiso)
        ' Narrowed to Single on assignment. A zero H_entrepiso does not throw, because Double
        ' division yields infinity or NaN.
        Dmax = a * mvar_Hentrepiso ^ 3 + b * mvar_Hentrepiso ^ 2 + c * mvar_Hentrepiso

        Return Retorno
    Catch ex As Exception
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
        ' Decided on every read, so one instance can show either language.
        If IdiomaEsp() Then
            Return mvar_DescripEspañol
        Else
            Return mvar_DescripIngles
        End If

    End Get
End Property


''' <summary>
''' Gives the time of each read, not a stored date.
''' </summary>
Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
    Get
        Return Date.Now
    End Get
End Property


Public ReadOnly Property Pais() As ID_Pais Implements IVul.Pais
    Get
        Return ID_Pais.MEXICO
    End Get
End Property


Dim mvar_ParamGraf As New ClaseGrafica
Public Property ParamGraf() As clasegrafica Implements IVul.ParamGraf
    Get
        Return mvar_ParamGraf
    End Get
    Set(ByVal value As clasegrafica)
        mvar_ParamGraf = value
    End Set

End Property


Private Piso As Byte = 0
''' <summary>
''' Uses whatever CreaInstancia last stored, while mvar_Hentrepiso and mvar_Vmax are read live.
''' </summary>
Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
    Dim Perdida(5) As VariableAleatoria

    Perdida(TipoEstim.Estim) = vulParametrica.DañoInundacionInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso)

    ' Max, Min and Pesimista multiply both the central value and the dispersion by 1.45, 1.25 and
    ' 1.55. An estimate of 0.2 with dispersion 0.1 gives 0.29/0.145, 0.25/0.125 and 0.31/0.155.
    Perdida(TipoEstim.Max).Llena(Perdida(TipoEstim.Estim).Central * 1.45,
                                 Perdida(TipoEstim.Estim).Dispersion * 1.45, 0,
                                 1, 1, TipoDistribucion.Beta, False)

    Perdida(TipoEstim.Min).Llena(Perdida(TipoEstim.Estim).Central * 1.25,
                                 Perdida(TipoEstim.Estim).Dispersion * 1.25, 0,
                                 1, 1, TipoDistribucion.Beta, False)

    Perdida(TipoEstim.Pesimista).Llena(Perdida(TipoEstim.Estim).Central * 1.55,
                                       Perdida(TipoEstim.Estim).Dispersion * 1.55,
                                       0, 1, 1, TipoDistribucion.Beta, False)

    ' Zero regardless of intensity.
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
''' Stored only; a, b, c and Dmax change at the next CreaInstancia.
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
''' Also returned by AlturaEntrepiso.
''' </summary>
<ComponentModel.Category("Parámetros"),
ComponentModel.Description("Altura de entrepiso en metros")>
Public Property H_entrepiso() As Single
    Get
        Return mvar_Hentrepiso
    End Get
    Set(ByVal value As Single)
        mvar_Hentrepiso = value
    End Set
End Property

End Class
