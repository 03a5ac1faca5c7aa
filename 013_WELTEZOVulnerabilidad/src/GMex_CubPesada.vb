' Loss model for the Granizo hazard, exposed through IVul for Mexico. CreaInstancia captures the
' building's floor count, and the Erho, Ebarra and Vmax properties hold the remaining settings.
' PerdidaRelativa feeds these and two constants to vulParametrica.DañoGranizo for the structural
' loss, derives the contents and installation entries from it, and fixes glass at zero. Because
' the floor count is stored only by CreaInstancia, that call must come before PerdidaRelativa or
' DañoGranizo receives 0 floors.
Imports R.ClasesVarias

<Serializable()>
Public Class GMex_CubPesada
    Implements IVul
    ''' <summary>
    ''' Constant inputs to DañoGranizo; unlike the Ebarra and Erho properties they are identical for
    ''' every instance.
    ''' </summary>
    Private Const EBsol As Double = 1694.0 'valores de Granada 2008
    Private Const ERsol As Double = 2.9119
    Private mvar_Ebarra As Double
    Private mvar_Erho As Double
    Private mvar_Vmax As Single
    ''' <summary>
    ''' Assigned only in CreaInstancia; it holds 0 until then, and PerdidaRelativa passes it on
    ''' regardless.
    ''' </summary>
    Private mvar_NoPisos As Integer
    ''' <summary>
    ''' Constructed with the instance, so it is Nothing only if a caller sets it so through
    ''' ParamGraf.
    ''' </summary>
    Private mvar_ParamGraf As New ClaseGrafica
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String

    Public ReadOnly Property Amenaza() As HazardGrid.TipoAmenaza Implements IVul.Amenaza
        Get
            Amenaza = HazardGrid.TipoAmenaza.Granizo
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Creador = "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Success returns an empty list. A failure while reading NoPisos, such as a Nothing Edificio
    ''' raising NullReferenceException, returns one message built from the resource text, ToString
    ''' and the exception message.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim ElError As New ArrayList()
        ' The culture is read, passed to CargarIdioma and written back before the Try, so the
        ' message in the Catch is built with the resulting culture.
        Dim idioma As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        CargarIdioma(idioma)
        My.Resources.Mensajes.Culture = idioma
        Try
            mvar_NoPisos = Edificio.NoPisos
            Return ElError
        Catch Excep As Exception
            ElError.Add(String.Concat(My.Resources.Mensajes.ErrorInstancia, ToString(), vbCrLf, Excep.Message))
            Return ElError
        End Try
    End Function

    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            ' Language is re-checked through IdiomaEsp() on each read; an unset description gives
            ' Nothing.
            If IdiomaEsp() Then
                Return Me.mvar_DescripEspañol
            Else
                Return Me.mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As System.DateTime Implements IVul.Fecha
        Get
            ' Gives the current time at each read.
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
    ''' Of the six slots, slot 0 is left at its default. Slots 1 to 5 are structure, contents,
    ''' special installations, telephone installations and glass, in that order.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As RandomFunctions.VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim V(5) As RandomFunctions.VariableAleatoria
        ' Apart from Intensidad, every argument is instance state written by CreaInstancia or by
        ' the property setters.
        V(1) = vulParametrica.DañoGranizo(Intensidad, mvar_NoPisos, EBsol, ERsol, mvar_Ebarra, mvar_Erho, mvar_Vmax)  'Estructura
        ' Contents multiply the structural mean and dispersion by 1.2, so 0.4 and 0.15 become 0.48
        ' and 0.18. No limit is applied here, so a structural mean above about 0.833 produces a
        ' value over 1.
        V(2).Llena(V(1).Central * 1.2, V(1).Dispersion * 1.2, 0, 1, 1, RandomFunctions.TipoDistribucion.Beta, 0)  'Contenidos
        ' Both installation entries equal the structural result, unscaled.
        V(3) = V(1) 'Inst. especiales
        V(4) = V(1) 'Inst. telefónicas
        ' Glass has zero mean and dispersion, so it never shows loss in this model.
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
    ''' Category and Description place this property and the two after it under Parámetros in a
    ''' property grid. All three start at 0 and are read on each PerdidaRelativa call.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"),
     System.ComponentModel.Description("Erho")>
    Public Property Erho As Double
        Get
            Return Me.mvar_Erho
        End Get
        Set(value As Double)
            Me.mvar_Erho = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros"),
    System.ComponentModel.Description("Ebarra")>
    Public Property Ebarra As Double
        Get
            Return Me.mvar_Ebarra
        End Get
        Set(value As Double)
            Me.mvar_Ebarra = value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros"),
    System.ComponentModel.Description("Velocidad máxima")>
    Public Property Vmax() As Single
        Get
            Return Me.mvar_Vmax
        End Get
        Set(value As Single)
            Me.mvar_Vmax = value
        End Set
    End Property

    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        ' Constant 0; DañoGranizo is given the floor count rather than a storey height.
        Return 0.0
    End Function

    Public Property Descrip_ESP As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(value As String)
            Me.mvar_DescripEspañol = value
        End Set
    End Property

    Public Property Descrip_ING As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(value As String)
            Me.mvar_DescripIngles = value
        End Set
    End Property

    ''' <summary>
    ''' Copying is done entirely by CopiaProfunda.SuperClon; the result is returned through IVul.
    ''' </summary>
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function
End Class
