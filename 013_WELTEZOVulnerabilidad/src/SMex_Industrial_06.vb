' Computes seismic loss distributions for one Mexican building as an IVul implementation. A
' building is first loaded with CreaInstancia, which derives and keeps the floor count, use,
' construction-period index PC, period, Fi, a scaled seismic coefficient and a penalty modifier;
' PerdidaRelativa later reads those fields together with an intensity to produce physical,
' contents, structural and human-loss random variables. Calling PerdidaRelativa without a prior
' CreaInstancia leaves those fields at their defaults. Tunable inputs such as Vmax, Gbar, Etha,
' Alpha, h_entrepiso, B1B2 and the human-loss factors are plain properties grouped by
' ComponentModel attributes, while the Cont_ properties report contents parameters for the stored
' use.
Option Explicit On
Imports WELTEZO.RandomFunctions
Imports R.ClasesVarias
Imports WELTEZO.HazardGrid
Imports System.ComponentModel
Imports System.Globalization
Imports WELTEZO.CopiaProfunda

''' <summary>
''' Parameters set through properties and building-specific results from CreaInstancia share one
''' object, so evaluating a second building overwrites the first one's derived state.
''' </summary>
<Serializable()> Public Class SMex_Industrial_06 : Implements R.ClasesVarias.IVul

    ' *** CONSTRUCTOR ****************************************************************
    '                         Sistema R, IMT (citado en Sistema R)
    ' *** VARIABLES ******************************************************************
    Private mvar_Vmax As Double                             ' Velocidad máxima
    Private mvar_D0 As Double
    ''' <summary>
    ''' PerdidaRelativa reads the element at PC, so the array length must cover every index
    ''' PeriodoConstruccion_Mexico returns.
    ''' </summary>
    Private mvar_Gbar As Double()                           ' Factor del tipo de estructura (Período de construcción)
    Private mvar_Etha As Double                             ' Parámetro característico de la calidad de ejecución
    Private mvar_alpha As Double                            ' Variable de la curva de daño
    Private mvar_h_entrepiso As Single                      ' Altura de entrepiso
    ''' <summary>
    ''' Looked up by floor count in PerdidaRelativa; too short an array for a tall building raises
    ''' IndexOutOfRangeException there.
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
    ''' Becomes the reinforcement year when the building was reinforced, otherwise the construction
    ''' year.
    ''' </summary>
    Private mvarAñoConstruccion As Long                     ' Parámetro de vulnerabilidad
    ''' <summary>
    ''' Neither this nor mvarFi is set by a direct assignment; PeriodoMexico gets both in
    ''' CreaInstancia, and Periodo returns this one.
    ''' </summary>
    Private mvarPeriodo As Double                           ' Parámetro de vulnerabilidad
    Private mvarFi As Double                                ' Parámetro de vulnerabilidad
    ''' <summary>
    ''' Already multiplied by 1.3 and held at Single precision when PerdidaRelativa uses it.
    ''' </summary>
    Private mvarCs As Double                                ' Parámetro de vulnerabilidad
    Private mvarPeriodoDeSitio As Double                    ' Parámetro de vulnerabilidad
    Private mvarNoDePisos As Byte                           ' Parámetro de vulnerabilidad
    Private mvarModificador As Double                       ' Parámetro de vulnerabilidad
    Private mvarZonaDiseñoSismo As String                   ' Parámetro de vulnerabilidad
    ''' <summary>
    ''' Index of the construction period; picks the Gbar entry and is an input to the eta adjustment
    ''' and Cs.
    ''' </summary>
    Private PC As Integer                                   ' Parámetro de vulnerabilidad
    ''' <summary>
    ''' Building use; every Cont_ property and the alternative contents model are keyed on it.
    ''' </summary>
    Private mvarUso As Integer

    ''' <summary>
    ''' No copy logic lives here; what the clone shares or duplicates is decided entirely by
    ''' CopiaProfunda.SuperClon.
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
    ''' An empty list means success; an exception becomes one localized message rather than being
    ''' thrown, and any fields set before it stay changed.
    ''' </summary>
    Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements IVul.CreaInstancia
        Dim salidaerror As New System.Collections.ArrayList
        ' Round-trips the message culture through VulUtilerias.CargarIdioma so the ErrorInstancia
        ' prefix below is in the selected language.
        Dim Sfrases As CultureInfo = My.Resources.Mensajes.Culture     'define idioma de los mensajes de error
        VulUtilerias.CargarIdioma(Sfrases)
        My.Resources.Mensajes.Culture = Sfrases

        Try
            ' Ties the floor count to the B1B2 array that PerdidaRelativa indexes with it.
            Call vulParametrica.LimitePisos(Edificio.NoPisos, B1B2)
            mvarNoDePisos = Edificio.NoPisos
            mvarUso = Edificio.UsoInmueble
            mvarAñoConstruccion = Edificio.FechaConstruccion
            ' Using the reinforcement year shifts both PC and the Cs lookup for retrofitted
            ' buildings.
            If Edificio.FueReforzada Then mvarAñoConstruccion = Edificio.FechaRefuerzo

            PC = vulParametrica.PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)
            ' Adjusted eta stays local so mvar_Etha remains the base value across repeated
            ' CreaInstancia calls.
            Dim mvv_Etha As Double = vulParametrica.Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)
            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo
            ' mvarPeriodo and mvarFi are handed over as arguments for the helper to fill; nothing
            ' else in the class writes them.
            Call vulParametrica.PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, mvv_Etha, mvarPeriodo, mvarFi)
            mvarCs = vulParametrica.CoeficienteSismicoMexico(Edificio.Coordenadas, mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo, Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, Edificio.SobrePeso)
            ' Example: a coefficient of 0.15 is stored as 0.195 after the 30% increase and Single
            ' conversion.
            mvarCs = CSng(mvarCs * 1.3)
            ' Corner position, plan and elevation irregularity, pounding, settlement, previous
            ' damage, reinforcement and empty optional fields collapse into one modifier for the
            ' physical-damage call.
            mvarModificador = vulParametrica.Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion, Edificio.Golpeteo, Edificio.Hundimientos, Edificio.DañosPrevios, Edificio.FueReforzada, Edificio.CamposOpcVacios)
            Return salidaerror
        Catch ex As Exception
            ' Because ToString is inherited, the type name of this class sits between the
            ' localized prefix and the exception message.
            salidaerror.Add(My.Resources.Mensajes.ErrorInstancia & ToString & vbCrLf & ex.Message)
            Return salidaerror
        End Try
    End Function
    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            ' Re-evaluated on each read from the global language flag.
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            ' Gives the time of reading, not a stored date.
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
    ''' Works only after CreaInstancia has filled the building fields. Slot 0 stays unset; 1 is
    ''' physical damage, 2 contents, 3 repeats 1 for structure, 4 is a Beta variable derived from 1,
    ''' and 5 is human loss. When Param(1) is zero the contents slot uses the Beta formula,
    ''' otherwise Param(0) and the use code decide it.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim MyVul(5) As VariableAleatoria
        '*** DAÑO FÍSICO ****************************************************
        MyVul(1) = vulParametrica.DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo, mvarNoDePisos, mvarCs, mvarPeriodo, mvarModificador, mvar_h_entrepiso, mvarFi, Vmax, Gbar(PC), mvar_alpha, B1B2(mvarNoDePisos), 2)
        '*** DAÑO AL CONTENIDO *********************************************
        '   La ecuación del Sistema R ya fue ponderada por la cantidad de 
        '   dueños u ocupantes:
        If Param(1) = 0 Then                      ' Si se usa el MDE revisado
            ' With physical central value c the Beta arguments are c/2 and c/2·(1−c/2)·4·√Vmax on
            ' the range 0 to 1; c = 0.6 and Vmax = 1 give 0.3 and 0.3·0.7·4 = 0.84.
            MyVul(2).Llena(MyVul(1).Central / 2, MyVul(1).Central / 2 * (1 - MyVul(1).Central / 2) * 4 * Math.Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)
        Else
            ' Ignores the physical damage; depends on use, Param(0) and floors only.
            MyVul(2) = vulParametrica.DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
        End If
        '*********************************************************************
        MyVul(3) = MyVul(1)                                     ' Daño a estructura
        ' Same expression as the first contents branch, computed regardless of Param.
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
    ''' Appears in the physical-damage call, inside the square root of both Beta variables, and in
    ''' the human-loss call; negative values give NaN from Math.Sqrt.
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
    ''' Must be populated at every index PC can take.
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
    ''' One value, used by the physical-damage calculation and returned by AlturaEntrepiso.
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
    ''' Indexed with the Byte floor count, so its upper bound must reach the tallest building
    ''' evaluated.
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
    ''' These four human-loss properties feed only Daño_VidasHumanas, along with the physical
    ''' central value and Vmax.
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
    ''' Each Cont_ value is looked up from mvarUso on every read, following the most recent
    ''' CreaInstancia and using code 0 before one runs.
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
