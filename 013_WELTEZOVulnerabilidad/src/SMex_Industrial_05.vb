' Seismic vulnerability function for Mexican buildings, plugged into the program through the IVul
' interface. CreaInstancia reads one building's data and stores derived state in fields: floor
' count, use, construction-period index PC, structural period, Fi, seismic coefficient and a
' penalty modifier. PerdidaRelativa then combines that stored state with a given intensity and the
' tunable parameters to return random variables for physical, contents, structural and human
' losses, so CreaInstancia must run on an instance before PerdidaRelativa. The tunable parameters
' are exposed as properties carrying ComponentModel Category and Description attributes, and the
' Cont_ properties look up contents-loss values for the stored use.
Option Explicit On
Imports WELTEZO.RandomFunctions
Imports R.ClasesVarias
Imports WELTEZO.HazardGrid
Imports System.ComponentModel
Imports System.Globalization
Imports WELTEZO.CopiaProfunda

''' <summary>
''' Instances hold both user-set parameters and per-building state; the calculation state lives only
''' in private fields written by CreaInstancia, so one instance describes one building at a time.
''' </summary>
<Serializable()> Public Class SMex_Industrial_05 : Implements R.ClasesVarias.IVul

    ' *** CONSTRUCTOR ****************************************************************
    '                         Sistema R, IMT (citado en Sistema R)
    ' *** VARIABLES ******************************************************************
    Private mvar_Vmax As Double                             ' Velocidad máxima
    Private mvar_D0 As Double
    ''' <summary>
    ''' Indexed by PC in PerdidaRelativa, so it must have an element at every construction-period
    ''' index that PeriodoConstruccion_Mexico can return.
    ''' </summary>
    Private mvar_Gbar As Double()                           ' Factor del tipo de estructura (Período de construcción)
    Private mvar_Etha As Double                             ' Parámetro característico de la calidad de ejecución
    Private mvar_alpha As Double                            ' Variable de la curva de daño
    Private mvar_h_entrepiso As Single                      ' Altura de entrepiso
    ''' <summary>
    ''' Indexed by the building's floor count in PerdidaRelativa; a building with more floors than
    ''' the array's upper bound makes that call throw IndexOutOfRangeException.
    ''' </summary>
    Private mvar_B1B2 As Double()                           ' Limite de pisos
    Private mvar_b As Single
    Private mvar_a As Single
    Private mvar_Fatalidad As Single
    Private mvar_Atrapados As Single
    Private mvar_DescripEspañol As String                   ' funcion en español
    Private mvar_DescripIngles As String                    ' funcion en ingles
    Private mvar_ParamGraf As ClaseGrafica = New ClaseGrafica   ' Gráfica de la función. 
    ''' <summary>
    ''' Holds the reinforcement year instead of the construction year when the building was
    ''' reinforced.
    ''' </summary>
    Private mvarAñoConstruccion As Long                     ' Parámetro de vulnerabilidad
    ''' <summary>
    ''' Structural period and Fi are not assigned directly anywhere in the class;
    ''' vulParametrica.PeriodoMexico receives both fields in CreaInstancia, and Periodo exposes the
    ''' former.
    ''' </summary>
    Private mvarPeriodo As Double                           ' Parámetro de vulnerabilidad
    Private mvarFi As Double                                ' Parámetro de vulnerabilidad
    ''' <summary>
    ''' Stored already scaled by 1.3 and converted to Single precision.
    ''' </summary>
    Private mvarCs As Double                                ' Parámetro de vulnerabilidad
    Private mvarPeriodoDeSitio As Double                    ' Parámetro de vulnerabilidad
    Private mvarNoDePisos As Byte                           ' Parámetro de vulnerabilidad
    Private mvarModificador As Double                       ' Parámetro de vulnerabilidad
    Private mvarZonaDiseñoSismo As String                   ' Parámetro de vulnerabilidad
    ''' <summary>
    ''' Construction-period index from PeriodoConstruccion_Mexico; selects the Gbar element and also
    ''' feeds the eta and Cs calculations.
    ''' </summary>
    Private PC As Integer                                   ' Parámetro de vulnerabilidad
    ''' <summary>
    ''' Use code from the building; drives the alternative contents-loss model in PerdidaRelativa
    ''' and every Cont_ property.
    ''' </summary>
    Private mvarUso As Integer

    ''' <summary>
    ''' Copying is left wholly to CopiaProfunda.SuperClon; the class adds no copy logic, so the
    ''' clone carries whatever that helper reproduces of the parameters and computed state.
    ''' </summary>
    Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    ' *** FUNCIONES Y PROPIEDADES OBLIGATORIAS **********************************
    Public ReadOnly Property Amenaza() As TipoAmenaza Implements IVul.Amenaza
        Get
            Amenaza = TipoAmenaza.Sismo
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Creador = "Función del sistema R"
        End Get
    End Property
    ''' <summary>
    ''' Success is signalled by an empty list; any exception inside the Try becomes a single
    ''' localized message instead of propagating, and fields assigned before the failure keep their
    ''' new values.
    ''' </summary>
    Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements IVul.CreaInstancia
        Dim salidaerror As New System.Collections.ArrayList
        ' The current message culture goes through VulUtilerias.CargarIdioma and is written back,
        ' so the ErrorInstancia text below comes out in the language that helper selects.
        Dim Sfrases As CultureInfo = My.Resources.Mensajes.Culture     'define idioma de los mensajes de error
        VulUtilerias.CargarIdioma(Sfrases)
        My.Resources.Mensajes.Culture = Sfrases

        Try
            ' Works with the B1B2 array that PerdidaRelativa later indexes by this same floor
            ' count.
            Call vulParametrica.LimitePisos(Edificio.NoPisos, B1B2)
            mvarNoDePisos = Edificio.NoPisos
            mvarUso = Edificio.UsoInmueble
            mvarAñoConstruccion = Edificio.FechaConstruccion
            ' A reinforced building is evaluated with its reinforcement year, which changes PC and
            ' the Cs lookup, both of which take this year.
            If Edificio.FueReforzada Then mvarAñoConstruccion = Edificio.FechaRefuerzo

            PC = vulParametrica.PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)
            ' The modified eta is kept in a local, leaving mvar_Etha untouched, so calling
            ' CreaInstancia again for another building starts from the same base eta instead of
            ' compounding adjustments.
            Dim mvv_Etha As Double = vulParametrica.Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)
            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo
            ' Passes mvarPeriodo and mvarFi as arguments so the helper can set them; no other line
            ' in the class assigns either field.
            Call vulParametrica.PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, mvv_Etha, mvarPeriodo, mvarFi)
            mvarCs = vulParametrica.CoeficienteSismicoMexico(Edificio.Coordenadas, mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo, Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, Edificio.SobrePeso)
            ' Increases the coefficient by 30% and keeps Single precision; for example 0.2 becomes
            ' 0.26.
            mvarCs = CSng(mvarCs * 1.3)
            ' Building irregularities and condition flags, including whether optional fields were
            ' left empty, are reduced to one modifier that PerdidaRelativa passes to the
            ' physical-damage calculation.
            mvarModificador = vulParametrica.Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion, Edificio.Golpeteo, Edificio.Hundimientos, Edificio.DañosPrevios, Edificio.FueReforzada, Edificio.CamposOpcVacios)
            Return salidaerror
        Catch ex As Exception
            ' ToString is not overridden here, so the message names the class type between the
            ' localized prefix and the exception text.
            salidaerror.Add(My.Resources.Mensajes.ErrorInstancia & ToString & vbCrLf & ex.Message)
            Return salidaerror
        End Try
    End Function
    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            ' Chosen on every read from the global language flag, not stored.
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            ' Returns the current clock time on each read rather than a fixed creation date.
            Fecha = Now()
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements IVul.Pais
        Get
            Pais = R.ClasesVarias.ID_Pais.Mexico
        End Get
    End Property

    '--------------------------------
    Public Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    ''' <summary>
    ''' Relies on fields set by CreaInstancia. Returns six slots with index 0 left unset: 1 is
    ''' physical damage from DañoSismoMexico, 2 contents, 3 the same value as 1 for structure, 4 a
    ''' Beta variable derived from 1, and 5 human losses. Param(1) picks the contents model and
    ''' Param(0) is read only when Param(1) is non-zero.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim MyVul(5) As VariableAleatoria
        '*** DAÑO FÍSICO ****************************************************
        MyVul(1) = vulParametrica.DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo, mvarNoDePisos, mvarCs, mvarPeriodo, mvarModificador, mvar_h_entrepiso, mvarFi, Vmax, Gbar(PC), mvar_alpha, B1B2(mvarNoDePisos), 2)
        '*** DAÑO AL CONTENIDO *********************************************
        '   La ecuación del Sistema R ya fue ponderada por la cantidad de 
        '   dueños u ocupantes:
        If Param(1) = 0 Then                      ' Si se usa el MDE revisado
            ' Builds a Beta variable on 0 to 1 from the physical central value c: first argument
            ' c/2, second c/2·(1−c/2)·4·√Vmax. With c = 0.4 and Vmax = 0.25 this gives 0.2 and
            ' 0.2·0.8·4·0.5 = 0.32.
            MyVul(2).Llena(MyVul(1).Central / 2, MyVul(1).Central / 2 * (1 - MyVul(1).Central / 2) * 4 * Math.Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)
        Else
            ' This model depends only on use, Param(0) and floor count, not on the physical damage
            ' computed above.
            MyVul(2) = vulParametrica.DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
        End If
        '*********************************************************************
        MyVul(3) = MyVul(1)                                     ' Daño a estructura
        ' Uses exactly the same arguments as the Param(1) = 0 contents branch, so slot 4 does not
        ' depend on Param.
        MyVul(4).Llena(MyVul(1).Central / 2, MyVul(1).Central / 2 * (1 - MyVul(1).Central / 2) * 4 * Math.Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)
        '**********************************************************************
        ' *** VIDAS HUMANAS ********************************************************
        MyVul(5) = vulParametrica.Daño_VidasHumanas(MyVul(1).Central, mvar_Atrapados, mvar_Fatalidad, mvar_a, mvar_b, mvar_Vmax)
        Return MyVul
    End Function

    '--------------------------------
    Public ReadOnly Property Periodo As Double Implements IVul.Periodo ' REQUERIDO
        Get
            Return mvarPeriodo
        End Get
    End Property

    '--------------------------------
    Public ReadOnly Property Proyecto() As String Implements IVul.Proyecto
        Get
            Proyecto = "Sistema R"
        End Get
    End Property

    '--------------------------------
    Public ReadOnly Property TipoFuncion As R.ClasesVarias.VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            TipoFuncion = R.ClasesVarias.VulFactory.TiposFun.Parametrica
        End Get
    End Property

    ' *** FUNCIONES Y PROPIEDADES PROPIAS DE ESTA CLASE ***************************
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        Return (mvar_h_entrepiso)
    End Function

    ''' <summary>
    ''' Read in PerdidaRelativa by the physical-damage call, under a square root in the Beta
    ''' variables, and by the human-loss call; a negative value makes the square root NaN.
    ''' </summary>
    <Category("Parámetros"), Description("Velocidad máxima")>
    Public Property Vmax() As Double
        Get
            Return mvar_Vmax
        End Get
        Set(Value As Double)
            mvar_Vmax = Value
        End Set
    End Property

    <Category("Parámetros"), Description("Parámetro constante")>
    Public Property D0() As Double
        Get
            Return mvar_D0
        End Get
        Set(Value As Double)
            mvar_D0 = Value
        End Set
    End Property

    ''' <summary>
    ''' Needs an element at every PC value CreaInstancia can produce.
    ''' </summary>
    <Category("Parámetros"), Description("Valores que dependen del periodo de construcción")>
    Public Property Gbar() As Double()
        Get
            Return mvar_Gbar
        End Get
        Set(Value As Double())
            mvar_Gbar = Value
        End Set
    End Property

    <Category("Parámetros")>
    Public Property Etha() As Double
        Get
            Return mvar_Etha
        End Get
        Set(Value As Double)
            mvar_Etha = Value
        End Set
    End Property

    <Category("Parámetros")>
    Public Property Alpha() As Double
        Get
            Return mvar_alpha
        End Get
        Set(Value As Double)
            mvar_alpha = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed to the physical-damage calculation and returned by AlturaEntrepiso; the property
    ''' holds a single value.
    ''' </summary>
    <Category("Parámetros"), Description("Altura de entrepiso que le corresponde al edificio " & _
        "seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm")>
    Public Property h_entrepiso() As Single
        Get
            Return mvar_h_entrepiso
        End Get
        Set(Value As Single)
            mvar_h_entrepiso = Value
        End Set
    End Property

    ''' <summary>
    ''' Read at index mvarNoDePisos, a Byte, so its upper bound must be at least the largest floor
    ''' count evaluated.
    ''' </summary>
    <Category("Parámetros"), Description("Corresponden a un Pointeralpha = 7 según el Sistema R. Depende del número de pisos")>
    Public Property B1B2() As Double()
        Get
            Return mvar_B1B2
        End Get
        Set(Value As Double())
            mvar_B1B2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Fatalidad, Atrapados, a and b go only to vulParametrica.Daño_VidasHumanas, together with the
    ''' physical central value and Vmax.
    ''' </summary>
    <Category("Parámetros para Pérdida Humana"), Description("Factor de fatalidad para el cálculo de pérdidas de vidas")>
    Public Property Fatalidad() As Single
        Get
            Return mvar_Fatalidad
        End Get
        Set(Value As Single)
            mvar_Fatalidad = Value
        End Set
    End Property

    <Category("Parámetros para Pérdida Humana"), Description("Factor de atrapados para el cálculo de pérdidas de vidas")>
    Public Property Atrapados() As Single
        Get
            Return mvar_Atrapados
        End Get
        Set(Value As Single)
            mvar_Atrapados = Value
        End Set
    End Property

    <Category("Parámetros para Pérdida Humana"), Description("Variable para el cálculo de colapso")>
    Public Property a() As Single
        Get
            Return mvar_a
        End Get
        Set(Value As Single)
            mvar_a = Value
        End Set
    End Property

    <Category("Parámetros para Pérdida Humana"), Description("Variable para el cálculo de colapso")>
    Public Property b() As Single
        Get
            Return mvar_b
        End Get
        Set(Value As Single)
            mvar_b = Value
        End Set
    End Property

    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(value As String)
            mvar_DescripEspañol = value
        End Set
    End Property

    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(value As String)
            mvar_DescripIngles = value
        End Set
    End Property
    ''' <summary>
    ''' Each Cont_ value is looked up from mvarUso on every read, so it reflects the last
    ''' CreaInstancia call and uses code 0 before any call.
    ''' </summary>
    <Category("Parámetros para Pérdida de Contenidos"), Description("Variable para el cálculo de pérdidas por contenido")>
    Public ReadOnly Property Cont_p As Single
        Get
            Cont_p = vulParametrica.p(mvarUso)
        End Get
    End Property

    <Category("Parámetros para Pérdida de Contenidos"), Description("Valor máximo del daño que se puede presentar para este uso")>
    Public ReadOnly Property Cont_dmax As Single
        Get
            Cont_dmax = vulParametrica.Dmax(mvarUso)
        End Get
    End Property

    <Category("Parámetros para Pérdida de Contenidos"), Description("Uso que le corresponde al edificio seleccionado")>
    Public ReadOnly Property Cont_Uso As String
        Get
            Cont_Uso = vulParametrica.Nombre(mvarUso)
        End Get
    End Property

    <Category("Parámetros para Pérdida de Contenidos"), Description("Parámetro en función de uso y número de pisos de edificio ")>
    Public ReadOnly Property Cont_Ys As Single
        Get
            Cont_Ys = vulParametrica.Ys(mvarUso)
        End Get
    End Property

End Class
