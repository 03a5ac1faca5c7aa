' Turns one building description and a ground intensity into random variables of relative seismic
' loss. Setters first fill the configured parameters (Vmax, Gbar, Etha, Alpha, h_entrepiso, B1B2
' and the life-loss factors). CreaInstancia then reads a DatosEdificio and stores per-building
' values such as period, Fi, seismic coefficient, modifier and index h. PerdidaRelativa works only
' from those stored fields and its own arguments, so its results mean something only after
' CreaInstancia returns an empty error list. CreaInstancia overwrites instance state, so SuperClon
' gives each parallel worker its own copy.
Imports WELTEZO.RandomFunctions.VariableAleatoria
Imports R.ClasesVarias
Imports Crisis.Geometry
Imports WELTEZO.RandomFunctions

''' <summary>
''' Marked Serializable and built by an empty constructor, so every parameter keeps its default
''' until a setter or CreaInstancia fills it.
''' </summary>
<Serializable()> Public Class SMex_LosaPlana_02
    Implements IVul

#Region "Declaraciones"
    '**************************************************************************************
    'Declara las variables publicas
    '**************************************************************************************
    Dim mvar_Vmax As Double
    Dim mvar_D0 As Double
    ''' <summary>
    ''' Indexed by the construction period PC of each building, so it needs an entry at every PC
    ''' value that PeriodoConstruccion_Mexico can return.
    ''' </summary>
    Dim mvar_Gbar() As Double
    ''' <summary>
    ''' Base eta only: CreaInstancia adjusts a local copy for each building and leaves this field
    ''' unchanged.
    ''' </summary>
    Dim mvar_Etha As Double
    Dim mvar_alpha As Double
    ''' <summary>
    ''' Read at index h, which is 1 or 2, so it needs at least three elements; index 0 is read only
    ''' when AlturaEntrepiso runs before CreaInstancia.
    ''' </summary>
    Dim mvar_h_entrepiso() As Single

    ''' <summary>
    ''' PerdidaRelativa reads this at the building's floor count, so it needs an entry for every
    ''' floor count that can occur.
    ''' </summary>
    Dim mvar_B1B2() As Double

    ''' <summary>
    ''' a, b, Fatalidad and Atrapados reach only Daño_VidasHumanas, together with the structural
    ''' central damage.
    ''' </summary>
    Dim mvar_b As Single
    Dim mvar_a As Single

    Dim mvar_Fatalidad As Single
    Dim mvar_Atrapados As Single

    '********************************************************************
    'Declara variables locales para almacenar valores de las propiedades
    '********************************************************************
    Dim mvar_DescripEspañol As String 'copia local
    Dim mvar_DescripIngles As String 'copia local
    Dim mvar_ParamGraf As New R.ClasesVarias.ClaseGrafica 'copia local

    '********************************************************************
    'Declara Variables que dependen de la caracterización del edificio 
    '********************************************************************
    Dim mvarAñoConstruccion As Long

    ''' <summary>
    ''' From here down the fields are derived per building by CreaInstancia and read by
    ''' PerdidaRelativa and the getters; they hold zero or Nothing until then.
    ''' </summary>
    Dim mvarPeriodo As Double
    Dim mvarFi As Double
    Dim mvarCs As Double
    Dim mvarPeriodoDeSitio As Double
    Dim mvarNoDePisos As Byte
    Dim mvarModificador As Double
    Dim mvarZonaDiseñoSismo As String
    ''' <summary>
    ''' Construction-period index: it chooses the Gbar entry and also feeds the eta adjustment and
    ''' the seismic coefficient.
    ''' </summary>
    Dim PC As Integer
    Dim var_alpha As Double
    Dim var_Gbar As Double
    ''' <summary>
    ''' Index into h_entrepiso: 1 when the effective year is before 1993, 2 otherwise.
    ''' </summary>
    Dim h As Integer
    Dim mvarUso As Integer
#End Region

    ''' <summary>
    ''' Constructor de la clase
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Hace una copia profunda de la clase actual
    ''' </summary>
    ''' <returns>Un objeto tipo IVul, para poder retornar cualquier superconjunto de la interface</returns>
    ''' <remarks>Utilizada para evitar el paso por referencia entre hilos de ejecución en paralelo.</remarks>
    Public Function SuperClon() As IVul Implements R.ClasesVarias.IVul.SuperClon
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements IVul.Amenaza
        Get
            Return 1 'Amenaza Sísmica
        End Get
    End Property

    Public ReadOnly Property Creador() As String Implements IVul.Creador
        Get
            Return "Función del sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Never throws. Success returns an empty list and any exception returns a list with one
    ''' message, so callers must check Count. A failure part way through leaves the earlier fields
    ''' with new values and the rest with those of the previous building.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
        '************************************************************************
        'Asigna los valores que le corresponden a la instancia de la Función
        '************************************************************************
        Dim MsgErrores As New ArrayList
        ' The culture is read, handed to CargarIdioma and written back, so the error text built in
        ' the Catch uses whatever culture the variable holds after that call.
        Dim ActualThreadCulture As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        R.ClasesVarias.VulUtilerias.CargarIdioma(ActualThreadCulture)
        My.Resources.Mensajes.Culture = ActualThreadCulture

        Try
            ' This is the first step inside the Try, so anything this call throws for the floor
            ' count and B1B2 becomes an error message before any field changes.
            vulParametrica.LimitePisos(Edificio.NoPisos, mvar_B1B2)
            '************************************************************************
            'Adquiere valores propios de la instancia del edificio
            '************************************************************************
            mvarNoDePisos = Edificio.NoPisos
            mvarUso = Edificio.UsoInmueble

            'Obtiene parámetro que es función del año de construcción del edificio
            mvarAñoConstruccion = Edificio.FechaConstruccion
            ' A reinforced building is rated by its reinforcement year, which then drives PC, h
            ' and, through mvarAñoConstruccion, the seismic coefficient.
            If Edificio.FueReforzada Then mvarAñoConstruccion = Edificio.FechaRefuerzo
            PC = vulParametrica.PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)
            ' Short columns replace the configured Alpha and Gbar with fixed values, whatever PC
            ' is.
            If Edificio.ColumnasCortas Then
                var_alpha = 6.5625
                var_Gbar = 0.00333
            Else
                var_alpha = Alpha
                ' For example PC = 2 reads Gbar(2); a PC outside the array throws and is reported
                ' by the Catch.
                var_Gbar = Gbar(PC)
            End If
            ' The adjusted eta depends on the base Etha, PC, soil type, overweight, previous
            ' damage and repair, and serves only as input to PeriodoMexico.
            Dim var_Etha = vulParametrica.Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)

            'Calcula la altura del entrepiso
            If mvarAñoConstruccion < 1993 Then
                ' Example: built in 1985 and reinforced in 1995 gives year 1995 and h = 2; the
                ' same building without reinforcement gives h = 1.
                h = 1
            Else
                h = 2
            End If

            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio

            'Obtiene las zonas por sismo
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo
            ' Nothing else here assigns mvarPeriodo or mvarFi, so their values come from this
            ' call. The coefficient computed next must follow the year assignment above, because
            ' CoeficienteSismico reads mvarAñoConstruccion directly.
            vulParametrica.PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, var_Etha, mvarPeriodo, mvarFi)

            'Calcula el coeficiente sísmico
            mvarCs = CoeficienteSismico(Edificio.Coordenadas, Edificio.ZonaDiseñoPorSismo, Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, mvarNoDePisos, Edificio.SobrePeso)

            'Obtiene el factor modificador por comportamiento histórico
            mvarModificador = vulParametrica.Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion, Edificio.Golpeteo, Edificio.Hundimientos(), Edificio.DañosPrevios, _
                                                      Edificio.FueReforzada, Edificio.CamposOpcVacios)

            'Si todo sale bien retorna un null en el arrylist
            Return MsgErrores

        Catch ex As Exception
            'Si hay error genera el mensaje y lo adiciona al arraylist
            MsgErrores.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbCrLf & ex.Message)
            ' The message joins the localized error prefix, the class name from ToString and the
            ' exception message on a new line.
            Return MsgErrores
        End Try
    End Function

#Region "Propiedades Publicas"
    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        '********************************************************************
        'Retorna la descripcion de esta Funcion de Vulnerabilidad
        '********************************************************************
        Get
            ' IIf evaluates both descriptions and returns Object, which is converted back to
            ' String; the language flag is read again on every call.
            Return IIf(VulUtilerias.IdiomaEsp, mvar_DescripEspañol, mvar_DescripIngles)
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        '********************************************************************
        'Retorna la fecha de creación de esta funcion de Vulnerabilidad
        '********************************************************************
        Get
            ' Gives the current time on each call, not a stored creation date.
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais() As R.ClasesVarias.ID_Pais Implements IVul.Pais
        '********************************************************************
        'Retorna el Id del pais al que corresponde esta funcion
        '********************************************************************
        Get
            Return 52  'MEX
        End Get
    End Property

    Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    ''' <summary>
    ''' Returns six slots and leaves index 0 empty: 1 structure, 2 contents, 3 non-structural
    ''' elements, 4 loss of income and 5 human life. Param needs at least two values: Param(1)
    ''' chooses the contents method and Param(0) carries the area.
    ''' </summary>
    Public Function PerdidaRelativa(Intensidad As Double, Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        ' Slot 1 comes from DañoSismoMexico. It reads B1B2 at the floor count and h_entrepiso at
        ' h, and fixes SR at 2.
        Dim vpr(5) As VariableAleatoria
        '********************************************************************
        'Calcula el deño del edificio y crea la funcion de densidad de probabilidad
        '********************************************************************
        vpr(1) = vulParametrica.DañoSismoMexico(ACEL:=Intensidad, PeriodoDeSitio:=mvarPeriodoDeSitio, ZonaMicroSismo:=mvarZonaDiseñoSismo, _
                                 NoPisos:=mvarNoDePisos, Cs:=mvarCs, _
                                 Periodo:=mvarPeriodo, modificador:=mvarModificador, h_entrepiso:=mvar_h_entrepiso(h), _
                                 Fi:=mvarFi, Vmax:=Vmax, Gbar:=var_Gbar, alpha:=var_alpha, B1B2:=mvar_B1B2(mvarNoDePisos), SR:=2)

        'Calcula el daño en contenidos del edificio. Param(0) contiene el area contruida. Param(1) indica el tipo de estimador que se va a usar
        'Si es 0 es Costo y califica como daño catastrófico, y 1 es Area y si sale daño catastrófico se calcula por daño
        If Param(1) = 0 Then  'Param(1) = 0 es el método de costo
            ' Cost method: a truncated beta on [0, 1] with mean m equal to half the structural
            ' central damage and variance m(1 - m) x 4 x sqrt(Vmax). Example: Central 0.4 and Vmax
            ' 0.25 give m = 0.2 and variance 0.2 x 0.8 x 4 x 0.5 = 0.32.
            vpr(2).Llena(Media:=vpr(1).Central / 2, Varianza:=vpr(1).Central / 2 * (1 - vpr(1).Central / 2) * 4 * System.Math.Sqrt(Vmax), Minimo:=0, maximo:=1, OrdenMomento:=1, TipoDist:=TipoDistribucion.Beta_C_Tru)
        Else
            ' Area method: contents damage depends only on use, area and floors, not on the
            ' structural result.
            vpr(2) = vulParametrica.DañoContenidos(Uso:=mvarUso, Sa:=Param(0), NPisos:=mvarNoDePisos)
        End If

        'Calcula el daño en elementos no estructurales del edificio
        vpr(3) = vpr(1)
        '********************************************************************
        'Calcula el daño por lucro cesante
        '********************************************************************
        vpr(4).Llena(Media:=vpr(1).Central / 2, Varianza:=vpr(1).Central / 2 * (1 - vpr(1).Central / 2) * 4 * System.Math.Sqrt(Vmax), Minimo:=0, maximo:=1, OrdenMomento:=1, TipoDist:=TipoDistribucion.Beta_C_Tru)
 
        '********************************************************************
        'Calcula el daño en la vida de los habitantes
        '********************************************************************
        vpr(5) = vulParametrica.Daño_VidasHumanas(DañoEdificio:=vpr(1).Central, FactAtrapados:=mvar_Atrapados, FactFatalidad:=mvar_Fatalidad, a:=mvar_a, b:=mvar_b, Vmax:=mvar_Vmax)
 
        ' Intensidad enters only slot 1. Slot 4 always uses the cost-method beta whatever Param(1)
        ' says, and slot 5 passes mvar_Vmax, the same value as Vmax.
        Return vpr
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
            Return 1
        End Get
    End Property

    Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        ' h is 0 until CreaInstancia runs, so before that this returns element 0.
        Return mvar_h_entrepiso(h)
    End Function
#End Region

#Region "Parametros de la Función"
#Region "Agrupadas"
    ''' <summary>
    ''' Read by DañoSismoMexico, by the square root in the beta variance of slots 2 and 4, and by
    ''' the life-loss call.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Velocidad máxima")> _
    Public Property Vmax() As Double
        Get
            Vmax = mvar_Vmax
        End Get
        Set(ByVal Value As Double)
            mvar_Vmax = Value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Parámetro constante")> _
    Public Property D0() As Double
        Get
            D0 = mvar_D0
        End Get
        Set(ByVal Value As Double)
            mvar_D0 = Value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Valores que dependen del periodo de construcción")> _
    Public Property Gbar() As Double()
        Get
            ' Returns the stored array itself, so edits made through the returned array change
            ' this instance.
            Gbar = mvar_Gbar
        End Get
        Set(ByVal Value As Double())
            mvar_Gbar = Value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros")> _
    Public Property Etha() As Double
        Get
            Etha = mvar_Etha
        End Get
        Set(ByVal Value As Double)
            mvar_Etha = Value
        End Set
    End Property
    ''' <summary>
    ''' Ignored for buildings with short columns, which use a fixed alpha.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros")> _
    Public Property Alpha() As Double
        Get
            Alpha = mvar_alpha
        End Get
        Set(ByVal Value As Double)
            mvar_alpha = Value
        End Set
    End Property
    ''' <summary>
    ''' Element 1 is used when the effective year is before 1993, and element 2 from 1993 on.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm")> _
    Public Property h_entrepiso() As Single()
        Get
            h_entrepiso = mvar_h_entrepiso
        End Get
        Set(ByVal Value As Single())
            mvar_h_entrepiso = Value
        End Set
    End Property
    ''' <summary>
    ''' Returned by reference like Gbar; PerdidaRelativa reads it at the floor count.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros"), System.ComponentModel.Description("Corresponden a un Pointeralpha = 3 según el Sistema R. Depende del número de pisos")> _
    Public Property B1B2() As Double()
        Get
            B1B2 = mvar_B1B2
        End Get
        Set(ByVal Value As Double())
            mvar_B1B2 = Value
        End Set
    End Property
#End Region
#Region "Parámetros para Pérdida Humana"
    'Parámetros para la Estimación de la Pérdida de Vidas Humanas
    <System.ComponentModel.Category("Parámetros para Pérdida Humana"), System.ComponentModel.Description("Factor de fatalidad para el cálculo de pérdidas de vidas")>
    Public Property Fatalidad() As Single
        Get
            Fatalidad = mvar_Fatalidad
        End Get
        Set(ByVal Value As Single)
            mvar_Fatalidad = Value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida Humana"), System.ComponentModel.Description("Factor de atrapados para el cálculo de pérdidas de vidas")>
    Public Property Atrapados() As Single
        Get
            Atrapados = mvar_Atrapados
        End Get
        Set(ByVal Value As Single)
            mvar_Atrapados = Value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida Humana"), System.ComponentModel.Description("Variable para el cálculo de colapso")>
    Public Property a() As Single
        Get
            a = mvar_a
        End Get
        Set(ByVal Value As Single)
            mvar_a = Value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida Humana"), System.ComponentModel.Description("Variable para el cálculo de colapso")>
    Public Property b() As Single
        Get
            b = mvar_b
        End Get
        Set(ByVal Value As Single)
            mvar_b = Value
        End Set
    End Property

#End Region
#End Region

#Region "Funciones Privadas"
    ''' <summary>
    ''' Scales the base coefficient for low buildings: 1 to 5 floors multiply by 1.5, 1.4, 1.3, 1.2
    ''' and 1.1, and any other count keeps the base. Example: base 0.2 with 3 floors gives 0.26.
    ''' </summary>
    Private Function CoeficienteSismico(ByVal Coordenadas As Crisis.Geometry.PointType, ByVal ZonaAgrupacionSismo As String, ByVal TipoSuelo As Byte, ByVal UsoInmueble As Integer, ByVal PeriodoConstr As Integer, ByVal NoPisos As Integer, SobrePeso As Boolean) As Double
        '********************************************************************
        'Calcula el coeficiente sismico que se utiliza el cálculo de la
        'aceleración estructural
        '********************************************************************
        Dim var As Double

        ' The year comes from the field mvarAñoConstruccion, not from an argument, so
        ' CreaInstancia must set it before calling here.
        var = vulParametrica.CoeficienteSismicoMexico(Coordenadas, mvarAñoConstruccion, ZonaAgrupacionSismo, TipoSuelo, UsoInmueble, PeriodoConstr, SobrePeso)
        Select Case NoPisos
            Case 1
                ' CSng rounds each scaled value to single precision before it is stored back in
                ' the Double.
                var = CSng(var * 1.5)
            Case 2
                var = CSng(var * 1.4)
            Case 3
                var = CSng(var * 1.3)
            Case 4
                var = CSng(var * 1.2)
            Case 5
                var = CSng(var * 1.1)
        End Select
        CoeficienteSismico = var
    End Function

#End Region

#Region "Propiedades Heredadas"
    <System.ComponentModel.Category("Descripción")> _
    Public Property Descrip_ESP() As String Implements IVul.Descrip_Esp
        Get
            Descrip_ESP = mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property
    <System.ComponentModel.Category("Descripción")> _
    Public Property Descrip_ING() As String Implements IVul.Descrip_Ing
        Get
            Descrip_ING = mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property
#End Region
#Region "Parámetros para Pérdida Contenidos"
    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), System.ComponentModel.Description("Variable para el cálculo de pérdidas por contenido")>
    Public ReadOnly Property Cont_p() As Single
        Get
            ' Every Cont_ property looks up by mvarUso, so each uses code 0 until CreaInstancia
            ' has loaded a building.
            Cont_p = vulParametrica.p(mvarUso)
        End Get
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), System.ComponentModel.Description("Valor máximo del daño que se puede presentar para este uso")>
    Public ReadOnly Property Cont_dmax() As Single
        Get
            Cont_dmax = vulParametrica.Dmax(mvarUso)
        End Get
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), System.ComponentModel.Description("Uso que le corresponde al edificio seleccionado")>
    Public ReadOnly Property Cont_Uso() As String
        Get
            Cont_Uso = vulParametrica.Nombre(mvarUso)
        End Get
    End Property

    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos"), System.ComponentModel.Description("Parámetro en función de uso y número de pisos de edificio ")>
    Public ReadOnly Property Cont_Ys() As Single
        Get
            Cont_Ys = vulParametrica.Ys(mvarUso)
        End Get
    End Property
#End Region

End Class
