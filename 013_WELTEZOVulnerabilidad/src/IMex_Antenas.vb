' Supplies a flood vulnerability function whose losses are all zero. CreaInstancia only loads the
' message language and returns an empty list, meaning no error. PerdidaRelativa ignores its
' intensity and builds every estimate from a zero central value and zero dispersion. H_entrepiso
' is stored solely so that AlturaEntrepiso can report it, and the remaining properties return
' fixed metadata for the flood hazard in Mexico.
Imports System.Math
Imports R.ClasesVarias
Imports Crisis.Geometry
Imports WELTEZO.RandomFunctions
Imports WELTEZO.HazardGrid
Imports WELTEZO.CopiaProfunda

<Serializable()>
Public Class IMex_Antenas
Implements IVul

Public Function SuperClon() As IVul Implements IVul.SuperClon
    Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
End Function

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
''' No parameters are derived here, so the order of property setting and this call does not affect
''' the losses.
''' </summary>
Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia

    CargarIdioma(My.Resources.Mensajes.Culture)

    Dim retorno As New ArrayList
    Return retorno
End Function


Private mvar_DescripEspañol As String
Private mvar_DescripIngles As String
''' <summary>
''' The Spanish text backs Descripcion when IdiomaEsp() is true.
''' </summary>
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

''' <summary>
''' Chosen on every read; any result other than Spanish falls back to the English field.
''' </summary>
Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
    Get
        If IdiomaEsp() Then
            Return mvar_DescripEspañol
        Else
            Return mvar_DescripIngles
        End If

    End Get
End Property


''' <summary>
''' Each read returns the current time rather than a creation date.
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
Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
    Get
        Return mvar_ParamGraf
    End Get
    Set(ByVal value As ClaseGrafica)
        mvar_ParamGraf = value
    End Set

End Property


''' <summary>
''' Intensidad and Param are never read, so the same array results for any flood depth.
''' </summary>
Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
    Dim Perdida(5) As VariableAleatoria

    ' Everything below derives from this zero estimate, so the scaled entries are also zero: 0 ×
    ' 1.45, 0 × 1.25 and 0 × 1.55.
    Perdida(TipoEstim.Estim).Llena(0, 0, 0, 1, 1, TipoDistribucion.Beta, False)

    Perdida(TipoEstim.Max).Llena(Perdida(TipoEstim.Estim).Central * 1.45, _
                                 Perdida(TipoEstim.Estim).Dispersion * 1.45, 0, _
                                 1, 1, TipoDistribucion.Beta, False)

    Perdida(TipoEstim.Min).Llena(Perdida(TipoEstim.Estim).Central * 1.25, _
                                 Perdida(TipoEstim.Estim).Dispersion * 1.25, 0, _
                                 1, 1, TipoDistribucion.Beta, False)

    Perdida(TipoEstim.Pesimista).Llena(Perdida(TipoEstim.Estim).Central * 1.55, _
                                       Perdida(TipoEstim.Estim).Dispersion * 1.55, _
                                       0, 1, 1, TipoDistribucion.Beta, False)

    ' Set explicitly to zero, matching the other entries.
    Perdida(TipoEstim.Optimista).Llena(0, 0, 0, 1, 1, TipoDistribucion.Beta, False)

    Return Perdida
End Function

''' <summary>
''' A constant zero that is unrelated to any stored value.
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

Public ReadOnly Property TipoFuncion() As VulFactory.TiposFun Implements IVul.TipoFuncion
    Get
        Return VulFactory.TiposFun.Edificaciones
    End Get

End Property

''' <summary>
''' Has no effect on PerdidaRelativa; it is only read back through AlturaEntrepiso.
''' </summary>
<ComponentModel.Category("Parámetros"), _
ComponentModel.Description("Altura de entrepiso en metros")> _
Property H_entrepiso() As Single
    Get
        Return mvar_Hentrepiso
    End Get
    Set(ByVal value As Single)
        mvar_Hentrepiso = value
    End Set
End Property

End Class
