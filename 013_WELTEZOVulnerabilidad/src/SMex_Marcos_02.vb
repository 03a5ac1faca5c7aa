' Two seismic vulnerability models for Mexican framed buildings turn a building description into
' damage distributions for a given intensity. Each exposes them through IVul. CreaInstancia must
' run first: it reads a DatosEdificio, derives the period, seismic coefficient, penalty modifier,
' stiffness parameters and storey-height index, and keeps them in private fields. PerdidaRelativa
' then reads only those fields and the editable parameters (Vmax, Gbar, Alpha, h_entrepiso, B1B2
' and the life-loss factors) to build the structural, contents and life-loss variables.
' SMex_Marcos_03 follows the same path, but it keeps eta local, passes the factor 2.0 as a literal
' and reports a different Creador text.
Imports R.ClasesVarias
Imports WELTEZO.RandomFunctions
Imports Crisis.Geometry
Imports WELTEZO.HazardGrid
Imports WELTEZO.CopiaProfunda
''' <summary>
''' Editable parameters are grouped by ComponentModel Category and Description attributes for
''' display in a property grid. Derived state is overwritten on every CreaInstancia call, so an
''' instance reflects only the last building passed in.
''' </summary>
<System.Serializable()> Public Class SMex_Marcos_02
    Implements R.ClasesVarias.IVul
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        ' Cloning is delegated to the generic SuperClon helper with this type as the type
        ' argument, and the result is returned only as IVul.
        Return CopiaProfunda.CopiaProfunda.SuperClon(Of SMex_Marcos_02)(Me)
    End Function
    Public ReadOnly Property Amenaza() As TipoAmenaza Implements IVul.Amenaza
        Get
            Return TipoAmenaza.Sismo
        End Get
    End Property
    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            ' Fixed creator text; SMex_Marcos_03 returns a different string here.
            Return "Sistema R"
        End Get
    End Property
    ''' <summary>
    ''' An empty list means success. On failure the list holds exactly one error message, so callers
    ''' test the list's Count rather than a flag.
    ''' </summary>
    Public Function CreaInstancia(Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim myReturn As New ArrayList
        ' The current message culture goes through CargarIdioma and is written back before the
        ' Try, so any error text built in the Catch uses that culture.
        Dim MyCulture As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(MyCulture)
        My.Resources.Mensajes.Culture = MyCulture
        Try
            ' Runs before any field is written, so if it throws, the instance keeps every derived
            ' value from the previous building. B1B2 is later indexed by the floor count, so it
            ' needs an entry at position NoPisos.
            vulParametrica.LimitePisos(Edificio.NoPisos, B1B2)
            mvarNoDePisos = Edificio.NoPisos
            mvarUso = Edificio.UsoInmueble
            ' Factor passed as the last argument of DañoSismoMexico; SMex_Marcos_03 writes the
            ' same 2.0 as a literal instead.
            SR = 2.0!
            ' A reinforced building is treated by its reinforcement year, which then drives PC,
            ' the storey-height index h and the seismic coefficient.
            mvarAñoConstruccion = Edificio.FechaConstruccion
            If Edificio.FueReforzada Then
                mvarAñoConstruccion = Edificio.FechaRefuerzo
            End If
            ' PC is used as the index into Gbar below, so Gbar needs an entry for every period
            ' this call can return.
            PC = vulParametrica.PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)
            ' Short columns replace both editable stiffness parameters with fixed values, so Alpha
            ' and Gbar are ignored for such buildings.
            If Edificio.ColumnasCortas Then
                var_alpha = 6.5625
                var_Gbar = 0.00333
            Else
                var_alpha = Alpha
                var_Gbar = Gbar(PC)
            End If
            ' Starts from the editable Etha and adjusts it by period, soil, overweight, prior
            ' damage and repair; the result feeds only PeriodoMexico.
            eta = vulParametrica.Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)
            ' Picks the h_entrepiso entry by year. For example, 1985 gives 1 and 1993 gives 2, so
            ' h_entrepiso needs indices 1 and 2.
            If mvarAñoConstruccion < 1993 Then
                h = 1
            Else
                h = 2
            End If
            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo
            ' mvarPeriodo and mvarFi are passed here and assigned nowhere else in the class;
            ' PerdidaRelativa and Periodo read them afterwards.
            vulParametrica.PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, eta, mvarPeriodo, mvarFi)
            ' CoeficienteSismico reads mvarAñoConstruccion from the field, so this call must stay
            ' after the year is settled above.
            mvarCs = CoeficienteSismico(Edificio.Coordenadas,
                                        Edificio.ZonaDiseñoPorSismo,
                                        Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, mvarNoDePisos, Edificio.SobrePeso)
            ' All irregularity and condition flags collapse into one multiplier, which
            ' PerdidaRelativa passes to DañoSismoMexico.
            mvarModificador = vulParametrica.Castigos(Edificio.EdificioEnEsquina,
                                                      Edificio.IrrePlanta,
                                                      Edificio.IrreElevacion,
                                                      Edificio.Golpeteo,
                                                      Edificio.Hundimientos,
                                                      Edificio.DañosPrevios,
                                                      Edificio.FueReforzada,
                                                      Edificio.CamposOpcVacios)
            ' On success the list is returned still empty.
            Return myReturn
        Catch ex As Exception
            ' The message joins the localized prefix, the class's ToString (its type name, since
            ' it is not overridden) and the exception text on a new line. Fields assigned before
            ' the failing step keep their new values.
            myReturn.Add(My.Resources.Mensajes.ErrorInstancia & ToString() & vbCrLf & ex.Message)
        End Try
        ' Reached only after the Catch has added its message.
        Return myReturn
    End Function
    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            ' The language flag is checked on each read, so the text follows the current global
            ' setting, not the one in force at creation.
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property
    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            ' Returns the clock time at each read, not a stored date.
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
    ''' Depends on CreaInstancia having run, since every damage input comes from its fields. Param
    ''' needs at least two elements. Slot 0 of the six-element result is never assigned, so results
    ''' sit in slots 1 to 5.
    ''' </summary>
    Public Function PerdidaRelativa(Intensidad As Double, Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim myReturn(5) As VariableAleatoria
        ' Structural damage for this intensity. h and mvarNoDePisos both stay 0 until
        ' CreaInstancia runs, so a call made earlier reads index 0 of h_entrepiso and B1B2.
        myReturn(1) = vulParametrica.DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo,
                                 mvarNoDePisos,
                                  mvarCs, mvarPeriodo, mvarModificador, h_entrepiso(h), mvarFi, Vmax, var_Gbar, var_alpha, B1B2(mvarNoDePisos), SR)
        If Param(1) = 0 Then 'no leyó el contenido
            ' Without contents data, slot 2 is filled as a Beta whose first argument is half the
            ' structural central value. Example: central 0.4 gives 0.2, and the second argument is
            ' 0.2 × 0.8 × 4 × √Vmax; with Vmax = 0.04 that is 0.64 × 0.2 = 0.128.
            myReturn(2).Llena(myReturn(1).Central / 2, myReturn(1).Central / 2 * (1 - myReturn(1).Central / 2) * 4 * System.Math.Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)
        Else
            ' With contents data, the contents model works from the use code, Param(0) and the
            ' floor count, not from the structural result.
            myReturn(2) = vulParametrica.DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
        End If
        ' Slot 3 repeats the structural result from slot 1.
        myReturn(3) = myReturn(1)
        ' Slot 4 always uses the same half-central Beta formula as the no-contents case of slot 2,
        ' whatever Param holds.
        myReturn(4).Llena(myReturn(1).Central / 2, myReturn(1).Central / 2 * (1 - myReturn(1).Central / 2) * 4 * System.Math.Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)
        ' Life loss depends only on the structural central value and the five life-loss
        ' parameters; mvar_Vmax holds the same value as Vmax.
        myReturn(5) =
            vulParametrica.Daño_VidasHumanas(myReturn(1).Central, mvar_Atrapados, mvar_Fatalidad, mvar_a, mvar_b, mvar_Vmax)
        Return myReturn
    End Function
    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Return mvarPeriodo
        End Get
    End Property
    Public ReadOnly Property Proyecto() As String Implements IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property
    Public ReadOnly Property TipoFuncion() As VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.PorObservacion
        End Get
    End Property
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        ' Gives the same storey height that PerdidaRelativa uses. Before CreaInstancia, h is 0 and
        ' index 0 is read.
        Return mvar_h_entrepiso(h)
    End Function
#Region " Variables locales "
    ''' <summary>
    ''' Values supplied from outside through the public properties; CreaInstancia reads them but
    ''' never writes them.
    ''' </summary>
    Private mvar_Vmax As Double
    Private mvar_D0 As Double
    Private mvar_Gbar() As Double
    Private mvar_Etha As Double
    Private mvar_alpha As Double
    Private mvar_h_entrepiso() As Single
    Private mvar_B1B2() As Double
    Private mvar_b As Single
    Private mvar_a As Single
    Private mvar_Fatalidad As Single
    Private mvar_Atrapados As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    ''' <summary>
    ''' Starts as a new ClaseGrafica, so ParamGraf returns an object unless a caller assigns
    ''' Nothing.
    ''' </summary>
    Private mvar_ParamGraf As New ClaseGrafica
#End Region
#Region " Funciones previas "
    ''' <summary>
    ''' Written by CreaInstancia and read by PerdidaRelativa, Periodo, AlturaEntrepiso and the Cont_
    ''' properties; each stays at 0 or Nothing until the first call.
    ''' </summary>
    Private mvarAñoConstruccion As Long
    Private mvarPeriodo As Double
    Private mvarCs As Double
    Private mvarPeriodoDeSitio As Double
    Private mvarNoDePisos As Byte
    Private mvarModificador As Double
    Private mvarZonaDiseñoSismo As String
    Private eta As Double
    Private mvarFi As Double
    ''' <summary>
    ''' Construction-period code from PeriodoConstruccion_Mexico, used as the index into Gbar.
    ''' </summary>
    Private PC As Integer
    Private var_alpha As Double
    Private var_Gbar As Double
    ''' <summary>
    ''' 1 or 2 after CreaInstancia; it indexes h_entrepiso.
    ''' </summary>
    Private h As Integer
    ''' <summary>
    ''' Use code that selects the vulParametrica contents entries for the Cont_ properties and
    ''' DañoContenidos.
    ''' </summary>
    Private mvarUso As Integer
    ''' <summary>
    ''' Set to 2.0 by each CreaInstancia call and read only by PerdidaRelativa.
    ''' </summary>
    Private SR As Single
#End Region
#Region " Propiedades a modificar desde VUL "
    ''' <summary>
    ''' Used three ways: as an argument of DañoSismoMexico, through its square root as a scale on
    ''' the Beta second argument, and through mvar_Vmax in the life-loss call.
    ''' </summary>
    <ComponentModel.Category("Parámetros")>
    <ComponentModel.Description("Velocidad máxima")>
    Public Property Vmax() As Double
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Double)
            mvar_Vmax = Value
        End Set
    End Property
    <ComponentModel.Category("Parámetros")>
    <ComponentModel.Description("Parámetro constante")>
    Public Property D0() As Double
        Get
            Return mvar_D0
        End Get
        Set(ByVal Value As Double)
            mvar_D0 = Value
        End Set
    End Property
    ''' <summary>
    ''' Indexed by construction period PC; ignored for buildings with short columns, which use
    ''' 0.00333 instead.
    ''' </summary>
    <ComponentModel.Category("Parámetros")>
    <ComponentModel.Description("Valores que dependen del periodo de construcción y de la zona de microsismo del inmueble")>
    Public Property Gbar() As Double()
        Get
            Return mvar_Gbar
        End Get
        Set(ByVal Value As Double())
            mvar_Gbar = Value
        End Set
    End Property
    ''' <summary>
    ''' Base value that Modificar_Eta_Mexico adjusts per building; the result affects only the
    ''' period calculation.
    ''' </summary>
    <ComponentModel.Category("Parámetros")>
    Public Property Etha() As Double
        Get
            Return mvar_Etha
        End Get
        Set(ByVal Value As Double)
            mvar_Etha = Value
        End Set
    End Property
    ''' <summary>
    ''' Used unchanged unless the building has short columns, in which case 6.5625 replaces it.
    ''' </summary>
    <ComponentModel.Category("Parámetros")>
    Public Property Alpha() As Double
        Get
            Return mvar_alpha
        End Get
        Set(ByVal Value As Double)
            mvar_alpha = Value
        End Set
    End Property
    ''' <summary>
    ''' CreaInstancia chooses index 1 for years before 1993 and index 2 for 1993 onward; it never
    ''' chooses index 0.
    ''' </summary>
    <ComponentModel.Category("Parámetros")>
    <ComponentModel.Description("Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm")>
    Public Property h_entrepiso() As Single()
        Get
            Return mvar_h_entrepiso
        End Get
        Set(ByVal Value As Single())
            mvar_h_entrepiso = Value
        End Set
    End Property
    ''' <summary>
    ''' Passed whole to LimitePisos and indexed by the floor count in PerdidaRelativa; for example,
    ''' a 3-storey building reads B1B2(3).
    ''' </summary>
    <ComponentModel.Category("Parámetros")>
    <ComponentModel.Description("Corresponden a un Pointeralpha=2 según el Sistema R. Depende del número de pisos")>
    Public Property B1B2() As Double()
        Get
            Return mvar_B1B2
        End Get
        Set(ByVal Value As Double())
            mvar_B1B2 = Value
        End Set
    End Property
    ''' <summary>
    ''' Passed unchanged, together with Atrapados, a and b, to Daño_VidasHumanas in slot 5 of
    ''' PerdidaRelativa.
    ''' </summary>
    <ComponentModel.Category("Parámetros para Pérdida Humana")>
    <ComponentModel.Description("Factor de fatalidad para el cálculo de pérdidas de vidas")>
    Public Property Fatalidad() As Single
        Get
            Return mvar_Fatalidad
        End Get
        Set(ByVal Value As Single)
            mvar_Fatalidad = Value
        End Set
    End Property
    <ComponentModel.Category("Parámetros para Pérdida Humana")>
    <ComponentModel.Description("Factor de atrapados para el cálculo de pérdidas de vidas")>
    Public Property Atrapados() As Single
        Get
            Return mvar_Atrapados
        End Get
        Set(ByVal Value As Single)
            mvar_Atrapados = Value
        End Set
    End Property
    <ComponentModel.Category("Parámetros para Pérdida Humana")>
    <ComponentModel.Description("Variable para el cálculo de colapso")>
    Public Property a() As Single
        Get
            Return mvar_a
        End Get
        Set(ByVal Value As Single)
            mvar_a = Value
        End Set
    End Property
    <ComponentModel.Category("Parámetros para Pérdida Humana")>
    <ComponentModel.Description("Variable para el cálculo de colapso")>
    Public Property b() As Single
        Get
            Return mvar_b
        End Get
        Set(ByVal Value As Single)
            mvar_b = Value
        End Set
    End Property
#End Region
#Region " Funciones Previas "
    ''' <summary>
    ''' Applies a low-rise increase to the base coefficient: 1 floor ×1.5, 2 floors ×1.4, 3 ×1.3, 4
    ''' ×1.2 and 5 ×1.1. Any other count keeps the base value. Example: a base of 0.2 with 3 floors
    ''' gives 0.2 × (1 + 0.5 − 0.2) = 0.26.
    ''' </summary>
    Private Function CoeficienteSismico(Coordenadas As PointType,
                                        ZonaAgrupacionSismo As String,
                                        TipoSuelo As Byte,
                                        UsoInmueble As Integer,
                                        PeriodoConstr As Integer,
                                        NoPisos As Integer,
                                        SobrePeso As Boolean) As Double
        Const incremento As Single = 0.5
        Dim myReturn As Double
        ' Reads the year from mvarAñoConstruccion, not from a parameter, so CreaInstancia must set
        ' the year before calling this.
        myReturn = vulParametrica.CoeficienteSismicoMexico(Coordenadas,
                                                           mvarAñoConstruccion, ZonaAgrupacionSismo,
                                                           TipoSuelo,
                                                           UsoInmueble, PeriodoConstr,
                                                           SobrePeso)
        ' Only the five adjusted cases pass through CSng and are rounded to Single precision; the
        ' unchanged base keeps full Double precision.
        Select Case NoPisos
            Case 1
                myReturn = CSng(myReturn * (1 + incremento))
            Case 2
                myReturn = CSng(myReturn * (1 + incremento - 1 / 10))
            Case 3
                myReturn = CSng(myReturn * (1 + incremento - 2 / 10))
            Case 4
                myReturn = CSng(myReturn * (1 + incremento - 3 / 10))
            Case 5
                myReturn = CSng(myReturn * (1 + incremento - 4 / 10))
        End Select
        Return myReturn
    End Function
#End Region
#Region " Funciones de Pérdidas "
    <ComponentModel.Category("General")>
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property
    <ComponentModel.Category("General")>
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property
    ''' <summary>
    ''' The Cont_ values are looked up in vulParametrica by mvarUso, so before CreaInstancia they
    ''' show the entries for use 0.
    ''' </summary>
    <ComponentModel.Category("Parámetros para Pérdida de Contenidos")>
    <ComponentModel.Description("Variable para el cálculo de pérdidas por contenido")>
    Public ReadOnly Property Cont_p() As Single
        Get
            Return vulParametrica.p(mvarUso)
        End Get
    End Property
    <ComponentModel.Category("Parámetros para Pérdida de Contenidos")>
    <ComponentModel.Description("Valor máximo del daño que se puede presentar para este uso")>
    Public ReadOnly Property Cont_dmax() As Single
        Get
            Return vulParametrica.Dmax(mvarUso)
        End Get
    End Property
    <ComponentModel.Category("Parámetros para Pérdida de Contenidos")>
    <ComponentModel.Description("Uso que le corresponde al edificio seleccionado")>
    Public ReadOnly Property Cont_Uso() As String
        Get
            Return vulParametrica.Nombre(mvarUso)
        End Get
    End Property
    <ComponentModel.Category("Parámetros para Pérdida de Contenidos")>
    <ComponentModel.Description("Parámetro en función de uso y número de pisos de edificio ")>
    Public ReadOnly Property Cont_Ys() As Single
        Get
            Return vulParametrica.Ys(mvarUso)
        End Get
    End Property

#End Region
End Class
''' <summary>
''' Same model as SMex_Marcos_02. It differs in its Creador text, in keeping eta as a local, and in
''' passing the factor 2.0 as a literal.
''' </summary>
<System.Serializable()> Public Class SMex_Marcos_03
    Implements R.ClasesVarias.IVul
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Of SMex_Marcos_03)(Me)
    End Function
    Public ReadOnly Property Amenaza() As TipoAmenaza Implements IVul.Amenaza
        Get
            Return TipoAmenaza.Sismo
        End Get
    End Property
    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            ' The creator string differs from SMex_Marcos_02's.
            Return "Función del sistema R"
        End Get
    End Property
    ''' <summary>
    ''' Follows the same order as SMex_Marcos_02; it needs B1B2, Gbar and h_entrepiso to be set
    ''' beforehand, or the indexing steps throw and an error message is returned.
    ''' </summary>
    Public Function CreaInstancia(Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        Dim myReturn As New ArrayList
        Dim MyCulture As Globalization.CultureInfo = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(MyCulture)
        My.Resources.Mensajes.Culture = MyCulture
        Try
            ' Runs before any field write, so a failure here leaves the previous building's state
            ' intact.
            vulParametrica.LimitePisos(Edificio.NoPisos, B1B2)
            mvarNoDePisos = Edificio.NoPisos
            mvarUso = Edificio.UsoInmueble
            ' A reinforcement year, when present, replaces the construction year for every later
            ' step.
            mvarAñoConstruccion = Edificio.FechaConstruccion
            If Edificio.FueReforzada Then
                mvarAñoConstruccion = Edificio.FechaRefuerzo
            End If
            PC = vulParametrica.PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)
            ' The fixed short-column values match those in SMex_Marcos_02.
            If Edificio.ColumnasCortas Then
                var_alpha = 6.5625
                var_Gbar = 0.00333
            Else
                var_alpha = Alpha
                var_Gbar = Gbar(PC)
            End If
            ' Local here, so the adjusted eta is not stored on the instance once the period is
            ' computed.
            Dim eta As Double
            eta = vulParametrica.Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)
            ' Years from 1993 on select index 2 of h_entrepiso, and earlier years select index 1.
            If mvarAñoConstruccion < 1993 Then
                h = 1
            Else
                h = 2
            End If
            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo
            ' Supplies mvarPeriodo and mvarFi, which are assigned nowhere else in this class.
            vulParametrica.PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, eta, mvarPeriodo, mvarFi)
            ' Must follow the year assignment, because CoeficienteSismico reads
            ' mvarAñoConstruccion directly.
            mvarCs = CoeficienteSismico(Edificio.Coordenadas,
                                        Edificio.ZonaDiseñoPorSismo,
                                        Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, mvarNoDePisos, Edificio.SobrePeso)
            mvarModificador = vulParametrica.Castigos(Edificio.EdificioEnEsquina,
                                                      Edificio.IrrePlanta,
                                                      Edificio.IrreElevacion,
                                                      Edificio.Golpeteo,
                                                      Edificio.Hundimientos,
                                                      Edificio.DañosPrevios,
                                                      Edificio.FueReforzada,
                                                      Edificio.CamposOpcVacios)
            ' An empty list signals success.
            Return myReturn
        Catch ex As Exception
            ' The error text joins the prefix, the type name and the exception message.
            myReturn.Add(My.Resources.Mensajes.ErrorInstancia & ToString() & vbCrLf & ex.Message)
        End Try
        Return myReturn
    End Function
    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            ' Re-evaluated on every read, following the current language flag.
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property
    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            ' The current time at each read.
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
    ''' Same six-slot layout as SMex_Marcos_02, with slot 0 left unassigned and Param needing at
    ''' least two elements.
    ''' </summary>
    Public Function PerdidaRelativa(Intensidad As Double, Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim myReturn(5) As VariableAleatoria
        ' Reads the backing array directly and passes 2.0 where SMex_Marcos_02 passes its SR
        ' field.
        myReturn(1) = vulParametrica.DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo,
                                 mvarNoDePisos,
                                  mvarCs, mvarPeriodo, mvarModificador, mvar_h_entrepiso(h), mvarFi, Vmax, var_Gbar, var_alpha, B1B2(mvarNoDePisos), 2.0!)
        If Param(1) = 0 Then 'no leyó el contenido
            ' Beta fallback when Param(1) is 0. Example: central 0.6 gives a first argument of 0.3
            ' and a second of 0.3 × 0.7 × 4 × √Vmax = 0.84 × √Vmax.
            myReturn(2).Llena(myReturn(1).Central / 2, myReturn(1).Central / 2 * (1 - myReturn(1).Central / 2) * 4 * System.Math.Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)
        Else
            myReturn(2) = vulParametrica.DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
        End If
        ' Slot 3 repeats the structural slot.
        myReturn(3) = myReturn(1)
        ' Slot 4 always uses the half-central Beta, whether or not contents data was read.
        myReturn(4).Llena(myReturn(1).Central / 2, myReturn(1).Central / 2 * (1 - myReturn(1).Central / 2) * 4 * System.Math.Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)
        ' Life loss depends only on the structural central value and the life-loss parameters.
        myReturn(5) =
            vulParametrica.Daño_VidasHumanas(myReturn(1).Central, mvar_Atrapados, mvar_Fatalidad, mvar_a, mvar_b, mvar_Vmax)
        Return myReturn
    End Function
    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Return mvarPeriodo
        End Get
    End Property
    Public ReadOnly Property Proyecto() As String Implements IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property
    Public ReadOnly Property TipoFuncion() As VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.PorObservacion
        End Get
    End Property
    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        ' Returns index 0 until CreaInstancia has set h.
        Return mvar_h_entrepiso(h)
    End Function
#Region " Variables locales "
    ''' <summary>
    ''' Parameters supplied through the public properties and never changed by CreaInstancia.
    ''' </summary>
    Private mvar_Vmax As Double
    Private mvar_D0 As Double
    Private mvar_Gbar() As Double
    Private mvar_Etha As Double
    Private mvar_alpha As Double
    Private mvar_h_entrepiso() As Single
    Private mvar_B1B2() As Double
    Private mvar_b As Single
    Private mvar_a As Single
    Private mvar_Fatalidad As Single
    Private mvar_Atrapados As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    Private mvar_ParamGraf As New ClaseGrafica
#End Region
#Region " Funciones previas "
    ''' <summary>
    ''' State derived by CreaInstancia; unlike SMex_Marcos_02, this class has no eta or SR field.
    ''' </summary>
    Private mvarAñoConstruccion As Long
    Private mvarPeriodo As Double
    Private mvarFi As Double
    Private mvarCs As Double
    Private mvarPeriodoDeSitio As Double
    Private mvarNoDePisos As Byte
    Private mvarModificador As Double
    Private mvarZonaDiseñoSismo As String
    Private PC As Integer
    Private var_alpha As Double
    Private var_Gbar As Double
    ''' <summary>
    ''' 1 or 2 after CreaInstancia; it indexes mvar_h_entrepiso.
    ''' </summary>
    Private h As Integer
    Private mvarUso As Integer
#End Region
#Region " Propiedades a modificar desde VUL "
    ''' <summary>
    ''' Enters both the structural damage call and, through √Vmax, the spread argument of the Beta
    ''' fills.
    ''' </summary>
    <ComponentModel.Category("Parámetros")>
    <ComponentModel.Description("Velocidad máxima")>
    Public Property Vmax() As Double
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal Value As Double)
            mvar_Vmax = Value
        End Set
    End Property
    <ComponentModel.Category("Parámetros")>
    <ComponentModel.Description("Parámetro constante")>
    Public Property D0() As Double
        Get
            Return mvar_D0
        End Get
        Set(ByVal Value As Double)
            mvar_D0 = Value
        End Set
    End Property
    ''' <summary>
    ''' Indexed by PC unless the building has short columns.
    ''' </summary>
    <ComponentModel.Category("Parámetros")>
    <ComponentModel.Description("Valores que dependen del periodo de construcción y de la zona de microsismo del inmueble")>
    Public Property Gbar() As Double()
        Get
            Return mvar_Gbar
        End Get
        Set(ByVal Value As Double())
            mvar_Gbar = Value
        End Set
    End Property
    <ComponentModel.Category("Parámetros")>
    Public Property Etha() As Double
        Get
            Return mvar_Etha
        End Get
        Set(ByVal Value As Double)
            mvar_Etha = Value
        End Set
    End Property
    <ComponentModel.Category("Parámetros")>
    Public Property Alpha() As Double
        Get
            Return mvar_alpha
        End Get
        Set(ByVal Value As Double)
            mvar_alpha = Value
        End Set
    End Property
    <ComponentModel.Category("Parámetros")>
    <ComponentModel.Description("Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm")>
    Public Property h_entrepiso() As Single()
        Get
            Return mvar_h_entrepiso
        End Get
        Set(ByVal Value As Single())
            mvar_h_entrepiso = Value
        End Set
    End Property
    ''' <summary>
    ''' Indexed by the floor count, so it needs an entry for every count that LimitePisos accepts.
    ''' </summary>
    <ComponentModel.Category("Parámetros")>
    <ComponentModel.Description("Corresponden a un Pointeralpha=4 según el Sistema R. Depende del número de pisos")>
    Public Property B1B2() As Double()
        Get
            Return mvar_B1B2
        End Get
        Set(ByVal Value As Double())
            mvar_B1B2 = Value
        End Set
    End Property
    <ComponentModel.Category("Parámetros para Pérdida Humana")>
    <ComponentModel.Description("Factor de fatalidad para el cálculo de pérdidas de vidas")>
    Public Property Fatalidad() As Single
        Get
            Return mvar_Fatalidad
        End Get
        Set(ByVal Value As Single)
            mvar_Fatalidad = Value
        End Set
    End Property
    <ComponentModel.Category("Parámetros para Pérdida Humana")>
    <ComponentModel.Description("Factor de atrapados para el cálculo de pérdidas de vidas")>
    Public Property Atrapados() As Single
        Get
            Return mvar_Atrapados
        End Get
        Set(ByVal Value As Single)
            mvar_Atrapados = Value
        End Set
    End Property
    <ComponentModel.Category("Parámetros para Pérdida Humana")>
    <ComponentModel.Description("Variable para el cálculo de colapso")>
    Public Property a() As Single
        Get
            Return mvar_a
        End Get
        Set(ByVal Value As Single)
            mvar_a = Value
        End Set
    End Property
    <ComponentModel.Category("Parámetros para Pérdida Humana")>
    <ComponentModel.Description("Variable para el cálculo de colapso")>
    Public Property b() As Single
        Get
            Return mvar_b
        End Get
        Set(ByVal Value As Single)
            mvar_b = Value
        End Set
    End Property
#End Region
#Region " Funciones Previas "
    ''' <summary>
    ''' Same low-rise increase as SMex_Marcos_02. Example: a base of 0.1 with 1 floor gives 0.15,
    ''' and with 6 floors it stays 0.1.
    ''' </summary>
    Private Function CoeficienteSismico(Coordenadas As PointType,
                                        ZonaAgrupacionSismo As String,
                                        TipoSuelo As Byte,
                                        UsoInmueble As Integer,
                                        PeriodoConstr As Integer,
                                        NoPisos As Integer,
                                        SobrePeso As Boolean) As Double
        Const incremento As Single = 0.5
        Dim myReturn As Double
        myReturn = vulParametrica.CoeficienteSismicoMexico(Coordenadas,
                                                           mvarAñoConstruccion, ZonaAgrupacionSismo,
                                                           TipoSuelo,
                                                           UsoInmueble, PeriodoConstr,
                                                           SobrePeso)
        ' Counts outside 1 to 5 keep the unadjusted base coefficient.
        Select Case NoPisos
            Case 1
                myReturn = CSng(myReturn * (1 + incremento))
            Case 2
                myReturn = CSng(myReturn * (1 + incremento - 1 / 10))
            Case 3
                myReturn = CSng(myReturn * (1 + incremento - 2 / 10))
            Case 4
                myReturn = CSng(myReturn * (1 + incremento - 3 / 10))
            Case 5
                myReturn = CSng(myReturn * (1 + incremento - 4 / 10))
        End Select
        Return myReturn
    End Function
#End Region
#Region " Funciones de Pérdidas "
    <ComponentModel.Category("General")>
    Public Property Descrip_ESP() As String Implements IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property
    <ComponentModel.Category("General")>
    Public Property Descrip_ING() As String Implements IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property
    <ComponentModel.Category("Parámetros para Pérdida de Contenidos")>
    <ComponentModel.Description("Variable para el cálculo de pérdidas por contenido")>
    Public ReadOnly Property Cont_p() As Single
        Get
            ' Looked up by mvarUso, which is 0 until CreaInstancia sets it.
            Return vulParametrica.p(mvarUso)
        End Get
    End Property
    <ComponentModel.Category("Parámetros para Pérdida de Contenidos")>
    <ComponentModel.Description("Valor máximo del daño que se puede presentar para este uso")>
    Public ReadOnly Property Cont_dmax() As Single
        Get
            Return vulParametrica.Dmax(mvarUso)
        End Get
    End Property
    <ComponentModel.Category("Parámetros para Pérdida de Contenidos")>
    <ComponentModel.Description("Uso que le corresponde al edificio seleccionado")>
    Public ReadOnly Property Cont_Uso() As String
        Get
            Return vulParametrica.Nombre(mvarUso)
        End Get
    End Property
    <ComponentModel.Category("Parámetros para Pérdida de Contenidos")>
    <ComponentModel.Description("Parámetro en función de uso y número de pisos de edificio ")>
    Public ReadOnly Property Cont_Ys() As Single
        Get
            Return vulParametrica.Ys(mvarUso)
        End Get
    End Property
#End Region
End Class
