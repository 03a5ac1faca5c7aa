' Tsunami vulnerability function for Mexico that turns an intensity into relative-loss random
' variables through a parametric model. The user sets cte_A, cte_B, cte_C, Vmax and H_entrepiso.
' CreaInstancia then scales the constants by the storey height into the coefficients a, b, c and
' the value Dmax, and copies the building's elevation data into fields. PerdidaRelativa reads only
' those stored fields, so CreaInstancia must run after the parameters are set and before any loss
' is requested.
Imports WELTEZO.HazardGrid
Imports R.ClasesVarias
Imports WELTEZO.RandomFunctions
Imports WELTEZO.CopiaProfunda

<Serializable()> Public Class TMex_Canchas : Implements IVul

    ''' <summary>
    ''' User constants behind cte_A, cte_B and cte_C; they are read only inside CreaInstancia, so a
    ''' later change reaches the losses only after CreaInstancia runs again.
    ''' </summary>
    Private mvar_cte_a As Double
    Private mvar_cte_b As Double
    Private mvar_cte_c As Double
    Private mvar_Vmax As Single
    Private mvar_Hentrepiso As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    Private a As Double
    Private b As Double
    Private c As Double
    ''' <summary>
    ''' Equals 0.6 times the sum of the three constants whenever the storey height is non-zero.
    ''' </summary>
    Private Dmax As Single
    ''' <summary>
    ''' Reset to 1 on every CreaInstancia call and passed only to DañoTsunamiInmueble.
    ''' </summary>
    Private mvarNoDePisos As Integer
    Private SobreElevacion As Double
    Private Coordz As Double
    Private Piso As Byte

    'Obligatorio
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    'Obligatorio: Altura de entrepiso en metros
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function

    'Obligatorio: Tipo de amenaza
    Public ReadOnly Property Amenaza() As TipoAmenaza Implements IVul.Amenaza
        Get
            Return TipoAmenaza.tsunami
        End Get
    End Property

    'Qué lo creó
    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Prepares the instance for one building. It returns an empty list on success, or a list
    ''' holding one localized message if a step throws; fields assigned before the failure keep
    ''' their new values.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements IVul.CreaInstancia

        Dim Err_local As New ArrayList   'Objeto para almacenar errores

        'CULTURA PARA LEER LOS ERRORES
        Dim cultura As Globalization.CultureInfo
        ' The message culture passes through VulUtilerias.CargarIdioma and is written back to the
        ' resources, so ErrorInstancia below is read in that culture.
        cultura = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(cultura)
        My.Resources.Mensajes.Culture = cultura
        '               -------------

        Try
            'Si no se se indica el número de pisos, en automático se pone 1
            mvarNoDePisos = 1
            ' A Nothing Edificio throws a NullReferenceException here, which the Catch turns into
            ' the error message.
            SobreElevacion = Edificio.SobreElevacion
            Coordz = Edificio.Coordenadas.z
            Piso = 0

            ' Each coefficient is 0.6 times its constant divided by the matching power of the
            ' height; these are floating-point divisions, so a height of zero gives infinity or
            ' NaN rather than an exception.
            a = 0.6 * mvar_cte_a / (mvar_Hentrepiso ^ 3.0#)
            b = 0.6 * mvar_cte_b / (mvar_Hentrepiso ^ 2.0#)
            c = 0.6 * mvar_cte_c / (mvar_Hentrepiso)

            ' The powers cancel, so Dmax = 0.6*(cte_A+cte_B+cte_C): with constants 1, 2 and 3 and
            ' height 3, a=0.6/27, b=1.2/9, c=1.8/3, and Dmax = 0.6+1.2+1.8 = 3.6.
            Dmax = CSng(a * mvar_Hentrepiso ^ 3.0# _
            + b * mvar_Hentrepiso ^ 2.0# _
            + c * mvar_Hentrepiso)
            Return Err_local
        Catch ex As Exception
            ' ToString is the inherited one, not overridden here, so the message names the type
            ' before the exception text.
            Err_local.Add(My.Resources.Mensajes.ErrorInstancia & ToString() & vbNewLine & ex.Message)
            Return Err_local
        End Try

    End Function

    'Descripción
    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp() Then
                Return Descrip_ESP
            Else
                Return Descrip_ING
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            ' Gives the clock time of each read, not a stored date.
            Return Date.Now
        End Get
    End Property

    'País del que es válida esta función de vulnerabilidad
    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements IVul.Pais
        Get
            Return R.ClasesVarias.ID_Pais.Mex
        End Get
    End Property

    'Parámetros para la construccion de la gráfica
    Private mvar_ParamGraf As New ClaseGrafica
    Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property
    'Función que calcula la pérdida
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param As Double()) As VariableAleatoria() Implements IVul.PerdidaRelativa

        ' Bounds 0 to 5 give six slots; slot 0 is never filled and is returned at its default.
        Dim Perdida_Tsu(5) As VariableAleatoria


        Perdida_Tsu(1) = vulParametrica.DañoTsunamiInmueble(Intensidad, _
        Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, _
        SobreElevacion, Piso, Coordz)

        ' Slot 2 gets half the central value of slot 1 in both of its first two arguments,
        ' followed by 0, 1, 1 and a triangular distribution; a central value of 0.4 gives 0.2 and
        ' 0.2.
        Perdida_Tsu(2).Llena(CDbl(Perdida_Tsu(1).Central) / 2.0#, CDbl(Perdida_Tsu(1).Central / 2.0#), _
        0.0, 1.0, 1.0, TipoDistribucion.Triangular, False)
        Perdida_Tsu(3) = Perdida_Tsu(2)

        ' Slots 4 and 5 both hold this result, which, unlike slot 1, does not take the number of
        ' floors.
        Perdida_Tsu(4) = vulParametrica.DañoTsunamiConvenio(Intensidad, _
        Dmax, a, b, c, mvar_Hentrepiso, mvar_Vmax, _
        SobreElevacion, Piso, Coordz)
        Perdida_Tsu(5) = Perdida_Tsu(4)

        Return Perdida_Tsu
    End Function

    'Periodo de retorno
    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Return 0
        End Get
    End Property

    'Proyecto al que pertenece el vagón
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

    ' ********************** ACÁ AGREGAR LAS VARIABLES PARA DEFINIR LA FUNCIÓN ****************
    'Parámetros de la función
    '--------------------------
    '_______________________________________________________________________________________________
    <System.ComponentModel.Category("Parámetros"), _
    System.ComponentModel.Description("Constante A")> _
    Public Property cte_A() As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal value As Double)
            mvar_cte_a = value
        End Set
    End Property

    '_______________________________________________________________________________________________
    <System.ComponentModel.Category("Parámetros"), _
    System.ComponentModel.Description("Constante B")> _
    Public Property cte_B() As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal value As Double)
            mvar_cte_b = value
        End Set
    End Property

    '_______________________________________________________________________________________________
    <System.ComponentModel.Category("Parámetros"), _
    System.ComponentModel.Description("Constante C")> _
    Public Property cte_C() As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal value As Double)
            mvar_cte_c = value
        End Set
    End Property

    '_______________________________________________________________________________________________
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

    '_______________________________________________________________________________________________
    <System.ComponentModel.Category("Parámetros"), _
    System.ComponentModel.Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos " & _
    "y para mayor de 3 pisos")> _
    Public Property H_entrepiso() As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single)
            ' A new height is seen at once by AlturaEntrepiso and by the damage calls, while a, b,
            ' c and Dmax keep the values from the last CreaInstancia.
            mvar_Hentrepiso = value
        End Set
    End Property

    'Descripción de la función
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property

End Class
