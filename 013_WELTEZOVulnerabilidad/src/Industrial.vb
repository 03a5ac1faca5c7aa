' Two seismic vulnerability functions for buildings in Mexico, SMex_Industrial_11 and
' SMex_Industrial_12, each implementing IVul with the same fields and the same steps.
' CreaInstancia reads a DatosEdificio once and caches derived state in private fields: a
' construction-period index, a structural period and Fi, a seismic coefficient raised by 1.3, and
' a penalty factor. PerdidaRelativa then combines that cache with the configured parameters (Vmax,
' Gbar, Alpha, B1B2, h_entrepiso and the life-loss factors) to return five random variables for
' one intensity. CreaInstancia must therefore run before PerdidaRelativa. Gbar and B1B2 must
' already hold arrays long enough to be indexed by the construction period and by the floor count.
Imports System.ComponentModel
Imports System.Globalization
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions
Imports R.ClasesVarias
Imports WELTEZO.Vulnerabilidad.My.Resources

''' <summary>
''' Holds two kinds of state: design parameters exposed through the categorized properties, which
''' are set before use, and per-building values that CreaInstancia overwrites on each call.
''' SuperClon delegates copying to CopiaProfunda.SuperClon.
''' </summary>
<Serializable()> Public Class SMex_Industrial_11 : Implements IVul
    Private mvar_Vmax As Double
    Private mvar_D0 As Double
    ''' <summary>
    ''' Indexed by PC in PerdidaRelativa, so it needs an element for every index
    ''' PeriodoConstruccion_Mexico can return.
    ''' </summary>
    Private mvar_Gbar() As Double
    ''' <summary>
    ''' Base value only; CreaInstancia derives an adjusted local copy for the period calculation and
    ''' never writes it back here.
    ''' </summary>
    Private mvar_Etha As Double
    Private mvar_alpha As Double
    ''' <summary>
    ''' Passed to DañoSismoMexico as the story height and also returned by AlturaEntrepiso.
    ''' </summary>
    Private mvar_h_entrepiso As Single
    ''' <summary>
    ''' Indexed by the building's floor count in PerdidaRelativa; the same array is handed to
    ''' LimitePisos in CreaInstancia together with that count.
    ''' </summary>
    Private mvar_B1B2() As Double
    Private mvar_b As Single
    Private mvar_a As Single
    Private mvar_Fatalidad As Single
    Private mvar_Atrapados As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    ''' <summary>
    ''' Initialized here, so ParamGraf returns an object even if the setter is never called.
    ''' </summary>
    Private mvar_ParamGraf As ClaseGrafica = New ClaseGrafica

    'Parámetros que se utilizan en el método PerdidaRelativa
    Private mvarAñoConstruccion As Long
    ''' <summary>
    ''' mvarPeriodo and mvarFi get values only through the PeriodoMexico call in CreaInstancia;
    ''' until then both are 0.
    ''' </summary>
    Private mvarPeriodo As Double
    Private mvarFi As Double
    Private mvarCs As Double
    Private mvarPeriodoDeSitio As Double
    Private mvarNoDePisos As Byte
    Private mvarModificador As Double
    Private mvarZonaDiseñoSismo As String
    ''' <summary>
    ''' Construction-period index from PeriodoConstruccion_Mexico; it selects the Gbar entry and is
    ''' passed to the eta adjustment and the seismic coefficient.
    ''' </summary>
    Private PC As Integer
    ''' <summary>
    ''' Building use from DatosEdificio.UsoInmueble; it indexes the tables read by the Cont_
    ''' properties and is passed to DañoContenidos.
    ''' </summary>
    Private mvarUso As Integer

    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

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
    ''' Returns an empty list on success. On any exception it returns a one-element list with
    ''' ErrorInstancia, this object's type name and the exception message. Fields are assigned in
    ''' order as each step is reached, so a failure partway leaves earlier fields updated and later
    ''' ones at their previous values.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements IVul.CreaInstancia
        Dim sPath As New ArrayList
        ' The current Mensajes culture is captured, passed to CargarIdioma and written back before
        ' the Try block, so the error text built in the Catch uses that culture.
        Dim Idioma As Globalization.CultureInfo = Mensajes.Culture
        CargarIdioma(Idioma)
        Mensajes.Culture = Idioma
        Try
            ' Runs first, before any cached field changes; if it throws, none of this building's
            ' data is stored.
            LimitePisos(Edificio.NoPisos, B1B2)
            'construcción del tipo penta
            mvarNoDePisos = Edificio.NoPisos
            mvarUso = Edificio.UsoInmueble
            'Obtención del periodo de construcción
            mvarAñoConstruccion = Edificio.FechaConstruccion
            ' A reinforced building is dated by its reinforcement year, and that year drives both
            ' the construction-period index and the seismic coefficient; e.g. built 1980 and
            ' reinforced 1995 is treated as 1995.
            If Edificio.FueReforzada Then
                mvarAñoConstruccion = Edificio.FechaRefuerzo
            End If
            PC = PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)
            'Modificando la eta
            Dim EtaModificada As Double
            ' Needs PC, so PeriodoConstruccion_Mexico must run first; the result is local and only
            ' feeds PeriodoMexico.
            EtaModificada = Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)
            'Periodo del sistema SDOF
            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo
            ' Depends on the zone, floor count and site period stored just above and on
            ' EtaModificada; mvarPeriodo and mvarFi are passed as its last two arguments.
            PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, EtaModificada, mvarPeriodo, mvarFi)
            '-------------------Coeficiente Sísmico----------------------------
            mvarCs = CoeficienteSismicoMexico(Edificio.Coordenadas, mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo, Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, Edificio.SobrePeso)
            'Se multiplica por 1.3 por ser form subterránea
            mvarCs = CSng(mvarCs * 1.3)
            'Factor modificador por castigo
            mvarModificador = Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion, Edificio.Golpeteo, Edificio.Hundimientos, Edificio.DañosPrevios, Edificio.FueReforzada, Edificio.CamposOpcVacios)
            Return sPath
        Catch ex As Exception
            sPath.Add(ErrorInstancia & Me.ToString & vbCrLf & ex.Message)
            Return sPath
        End Try
    End Function

    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            ' Chosen on each read from IdiomaEsp(), so one instance reports in whichever language
            ' is active at that moment.
            If IdiomaEsp() Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            ' Returns the current time on every read; no creation date is stored.
            Fecha = Now
        End Get
    End Property

    Public ReadOnly Property Pais() As ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property

    Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            ParamGraf = mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    ''' <summary>
    ''' Fills indices 1 to 5 of a six-slot array and leaves index 0 at its default; every slot
    ''' derives from the structural result in F_i(1). Param needs at least two elements: Param(1)
    ''' selects the contents model and Param(0) feeds DañoContenidos.
    ''' </summary>
    Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim F_i(5) As VariableAleatoria

        ' Uses the cache from CreaInstancia plus Gbar(PC) and B1B2(mvarNoDePisos); an out-of-range
        ' PC or floor count raises IndexOutOfRangeException here, and this method catches nothing.
        F_i(1) = DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo, mvarNoDePisos, mvarCs, mvarPeriodo, mvarModificador, mvar_h_entrepiso, mvarFi, Vmax, Gbar(PC), mvar_alpha, B1B2(mvarNoDePisos), 2)


        'Contenidos(piso 2)
        If Param(1) = 0 Then
            ' Mean c is half the structural central value, and dispersion is c*(1-c)*4*sqrt(Vmax);
            ' e.g. Central 0.4 and Vmax 0.25 give c = 0.2 and dispersion 0.2*0.8*4*0.5 = 0.32.
            F_i(2).Llena(F_i(1).Central / 2.0, F_i(1).Central / 2.0 * (1 - F_i(1).Central / 2.0) * 4 * Math.Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)
        Else
            ' Any nonzero Param(1) switches to the use-based contents model, fed with the building
            ' use, Param(0) and the floor count.
            F_i(2) = DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
        End If


        'Contenidos ( sclerts)
        F_i(3) = F_i(1)

        'Sobre los equipos (piso3)
        F_i(4).Llena(F_i(1).Central / 2.0, F_i(1).Central / 2.0 * (1 - F_i(1).Central / 2.0) * 4 * Math.Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)

        'Humano (piso 4)
        F_i(5) = Daño_VidasHumanas(F_i(1).Central, mvar_Atrapados, mvar_Fatalidad, mvar_a, mvar_b, mvar_Vmax)

        ' Index 3 holds the same value as index 1. Index 4 repeats the half-central beta formula
        ' of the Param(1) = 0 case. Index 5 comes from Daño_VidasHumanas using the structural
        ' central value with Atrapados, Fatalidad, a, b and Vmax.
        PerdidaRelativa = F_i

    End Function

    ''' <summary>
    ''' Returns the period computed by PeriodoMexico during CreaInstancia, or 0 before that call.
    ''' </summary>
    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Periodo = mvarPeriodo
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements IVul.Proyecto
        Get
            Proyecto = "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            TipoFuncion = VulFactory.TiposFun.Danio
        End Get
    End Property

    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        AlturaEntrepiso = mvar_h_entrepiso
    End Function


    ''' <summary>
    ''' Read three times in PerdidaRelativa: by DañoSismoMexico, under the square root of the
    ''' derived beta dispersions, and by Daño_VidasHumanas; a negative value makes Math.Sqrt return
    ''' NaN.
    ''' </summary>
    <Category("Parámetros"), _
    Description("Velocidad máxima")> _
    Public Property Vmax() As Double
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Double)
            mvar_Vmax = value
        End Set
    End Property

    <Category("Parámetros"), _
    Description("Parámetro constante")> _
    Public Property D0 As Double
        Get
            Return mvar_D0
        End Get
        Set(ByVal value As Double)
            mvar_D0 = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the caller's array reference, so later changes the caller makes to that
    ''' array are seen here.
    ''' </summary>
    <Category("Parámetros"), _
    Description("Valores que dependen del periodo de construcción")> _
    Public Property Gbar() As Double()
        Get
            Return mvar_Gbar
        End Get
        Set(ByVal value() As Double)
            mvar_Gbar = value
        End Set
    End Property

    <Category("Parámetros")> _
    Public Property Etha() As Double
        Get
            Return mvar_Etha
        End Get
        Set(ByVal value As Double)
            mvar_Etha = value
        End Set
    End Property

    <Category("Parámetros")> _
    Public Property Alpha() As Double
        Get
            Return mvar_alpha
        End Get
        Set(ByVal value As Double)
            mvar_alpha = value
        End Set
    End Property

    <Category("Parámetros"), _
    Description("Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm")> _
    Public Property h_entrepiso() As Single
        Get
            Return mvar_h_entrepiso
        End Get
        Set(ByVal value As Single)
            mvar_h_entrepiso = value
        End Set
    End Property

    ''' <summary>
    ''' Same reference semantics as Gbar; LimitePisos receives this array in CreaInstancia before it
    ''' is indexed by floor count.
    ''' </summary>
    <Category("Parámetros"), _
    Description("Corresponden a un Pointeralpha = 7 según el Sistema R. Depende del número de pisos")> _
    Public Property B1B2() As Double()
        Get
            Return mvar_B1B2
        End Get
        Set(ByVal value() As Double)
            mvar_B1B2 = value
        End Set
    End Property

    ''' <summary>
    ''' Fatalidad, Atrapados, a and b are read only by the Daño_VidasHumanas call that fills index 5
    ''' of PerdidaRelativa.
    ''' </summary>
    <Category("Parámetros para Pérdida Humana"), _
Description("Factor de fatalidad para el cálculo de pérdidas de vidas")> Public Property Fatalidad() As Single
        Get
            Return mvar_Fatalidad
        End Get
        Set(ByVal value As Single)
            mvar_Fatalidad = value
        End Set
    End Property

    <Category("Parámetros para Pérdida Humana"), _
Description("Factor de atrapados para el cálculo de pérdidas de vidas")> Public Property Atrapados() As Single
        Get
            Return mvar_Atrapados
        End Get
        Set(ByVal value As Single)
            mvar_Atrapados = value
        End Set
    End Property

    <Category("Parámetros para Pérdida Humana"), _
Description("Variable para el cálculo de colapso")> Public Property a() As Single
        Get
            Return mvar_a
        End Get
        Set(ByVal value As Single)
            mvar_a = value
        End Set
    End Property

    <Category("Parámetros para Pérdida Humana"), _
 Description("Variable para el cálculo de colapso")> Public Property b() As Single
        Get
            Return mvar_b
        End Get
        Set(ByVal value As Single)
            mvar_b = value
        End Set
    End Property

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
    ''' The four Cont_ properties index external tables by mvarUso, so they reflect the use stored
    ''' by the last CreaInstancia and read entry 0 before any call.
    ''' </summary>
    <Category("Parámetros para Pérdida de Contenidos"), _
Description("Variable para el cálculo de pérdidas por contenido")> Public ReadOnly Property Cont_p() As Single
        Get
            Cont_p = p(mvarUso)
        End Get
    End Property

    <Category("Parámetros para Pérdida de Contenidos"), _
Description("Valor máximo del daño que se puede presentar para este uso")> Public ReadOnly Property Cont_dmax() As Single
        Get
            Cont_dmax = Dmax(mvarUso)
        End Get
    End Property

    <Category("Parámetros para Pérdida de Contenidos"), _
Description("Uso que le corresponde al edificio seleccionado")> Public ReadOnly Property Cont_Uso() As String
        Get
            Cont_Uso = Nombre(mvarUso)
        End Get
    End Property

    <Category("Parámetros para Pérdida de Contenidos"), _
    Description("Parámetro en función de uso y número de pisos de edificio ")> Public ReadOnly Property Cont_Ys() As Single
        Get
            Cont_Ys = Ys(mvarUso)
        End Get
    End Property

End Class

''' <summary>
''' Has the same fields, parameter properties and computation steps as SMex_Industrial_11, including
''' the 1.3 coefficient factor and the five outputs of PerdidaRelativa; its results depend on the
''' parameter values assigned to the instance.
''' </summary>
<Serializable()> Public Class SMex_Industrial_12 : Implements IVul
    Private mvar_Vmax As Double
    Private mvar_D0 As Double
    Private mvar_Gbar() As Double
    Private mvar_Etha As Double
    Private mvar_alpha As Double
    Private mvar_h_entrepiso As Single
    Private mvar_B1B2() As Double
    Private mvar_b As Single
    Private mvar_a As Single
    Private mvar_Fatalidad As Single
    Private mvar_Atrapados As Single
    Private mvar_DescripEspañol As String
    Private mvar_DescripIngles As String
    Private mvar_ParamGraf As ClaseGrafica = New ClaseGrafica

    'Parámetros que se utilizan en el método PerdidaRelativa
    Private mvarAñoConstruccion As Long
    Private mvarPeriodo As Double
    Private mvarFi As Double
    Private mvarCs As Double
    Private mvarPeriodoDeSitio As Double
    Private mvarNoDePisos As Byte
    Private mvarModificador As Double
    Private mvarZonaDiseñoSismo As String
    Private mvarUso As Integer
    Private PC As Integer


    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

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
    ''' Empty list means success; otherwise a single error line naming this type. Fields set before
    ''' a failing step keep their new values.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements IVul.CreaInstancia
        Dim sPath As New ArrayList
        Dim Idioma As Globalization.CultureInfo = Mensajes.Culture
        CargarIdioma(Idioma)
        Mensajes.Culture = Idioma
        Try
            LimitePisos(Edificio.NoPisos, B1B2)



            'construcción del tipo penta
            mvarNoDePisos = Edificio.NoPisos
            mvarUso = Edificio.UsoInmueble

            'Obtención del periodo de construcción
            mvarAñoConstruccion = Edificio.FechaConstruccion
            If Edificio.FueReforzada Then
                mvarAñoConstruccion = Edificio.FechaRefuerzo
            End If
            ' PC is computed from the possibly reinforced year before Modificar_Eta_Mexico and
            ' CoeficienteSismicoMexico, both of which take it as an argument.
            PC = PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)

            'Modificando la eta
            Dim EtaModificada As Double
            EtaModificada = Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)


            'Periodo del sistema SDOF
            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo
            ' Fills mvarPeriodo and mvarFi, which Periodo and DañoSismoMexico read later.
            PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, EtaModificada, mvarPeriodo, mvarFi)

            '-------------------Coeficiente Sísmico----------------------------
            mvarCs = CoeficienteSismicoMexico(Edificio.Coordenadas, mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo, Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, Edificio.SobrePeso)
            'Se multiplica por 1.3 por ser form subterránea
            mvarCs = CSng(mvarCs * 1.3)

            'Factor modificador por castigo
            mvarModificador = Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion, Edificio.Golpeteo, Edificio.Hundimientos, Edificio.DañosPrevios, Edificio.FueReforzada, Edificio.CamposOpcVacios)

            Return sPath
        Catch ex As Exception
            sPath.Add(ErrorInstancia & Me.ToString & vbCrLf & ex.Message)
            Return sPath
        End Try
    End Function



    Public ReadOnly Property Descripcion() As String Implements IVul.Descripcion
        Get
            If IdiomaEsp() Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements IVul.Fecha
        Get
            Fecha = Now
        End Get
    End Property

    Public ReadOnly Property Pais() As ID_Pais Implements IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property

    Property ParamGraf() As ClaseGrafica Implements IVul.ParamGraf
        Get
            ParamGraf = mvar_ParamGraf
        End Get
        Set(ByVal value As ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
        Dim F_i(5) As VariableAleatoria

        ' Reads Gbar at PC and B1B2 at the floor count, so both arrays must be set before the
        ' first call.
        F_i(1) = DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo, mvarNoDePisos, mvarCs, mvarPeriodo, mvarModificador, mvar_h_entrepiso, mvarFi, Vmax, Gbar(PC), mvar_alpha, B1B2(mvarNoDePisos), 2)

        'Contenidos(piso 2)
        If Param(1) = 0 Then
            ' With Central 0.8 and Vmax 1, c = 0.4 and dispersion 0.4*0.6*4*1 = 0.96.
            F_i(2).Llena(F_i(1).Central / 2.0, F_i(1).Central / 2.0 * (1 - F_i(1).Central / 2.0) * 4 * Math.Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)
        Else
            ' Taken whenever Param(1) is nonzero; Param(0) is read only on this branch.
            F_i(2) = DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
        End If

        'Contenidos ( sclerts)
        F_i(3) = F_i(1)

        'Sobre los equipos (piso3)
        F_i(4).Llena(F_i(1).Central / 2.0, F_i(1).Central / 2.0 * (1 - F_i(1).Central / 2.0) * 4 * Math.Sqrt(Vmax), 0, 1, 1, TipoDistribucion.Beta, False)

        'Humano (piso 4)
        F_i(5) = Daño_VidasHumanas(F_i(1).Central, mvar_Atrapados, mvar_Fatalidad, mvar_a, mvar_b, mvar_Vmax)

        ' Index 3 equals index 1, index 4 repeats the formula above, and index 5 comes from the
        ' life-loss model.
        PerdidaRelativa = F_i

    End Function

    ''' <summary>
    ''' 0 until CreaInstancia has run PeriodoMexico.
    ''' </summary>
    Public ReadOnly Property Periodo() As Double Implements IVul.Periodo
        Get
            Periodo = mvarPeriodo
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements IVul.Proyecto
        Get
            Proyecto = "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As VulFactory.TiposFun Implements IVul.TipoFuncion
        Get
            TipoFuncion = VulFactory.TiposFun.Danio
        End Get
    End Property

    Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
        AlturaEntrepiso = mvar_h_entrepiso
    End Function

    ''' <summary>
    ''' Enters both the structural damage and, through its square root, the dispersion of indices 2
    ''' and 4, as well as the life-loss result.
    ''' </summary>
    <Category("Parámetros"), _
    Description("Velocidad máxima")> _
    Public Property Vmax() As Double
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Double)
            mvar_Vmax = value
        End Set
    End Property

    <Category("Parámetros"), _
Description("Parámetro constante")> Public Property D0() As Double
        Get
            Return mvar_D0
        End Get
        Set(ByVal value As Double)
            mvar_D0 = value
        End Set
    End Property

    <Category("Parámetros"), _
    Description("Valores que dependen del periodo de construcción")> _
    Public Property Gbar() As Double()
        Get
            Return mvar_Gbar
        End Get
        Set(ByVal value() As Double)
            mvar_Gbar = value
        End Set
    End Property

    <Category("Parámetros")> _
    Public Property Etha() As Double
        Get
            Return mvar_Etha
        End Get
        Set(ByVal value As Double)
            mvar_Etha = value
        End Set
    End Property

    <Category("Parámetros")> _
    Public Property Alpha() As Double
        Get
            Return mvar_alpha
        End Get
        Set(ByVal value As Double)
            mvar_alpha = value
        End Set
    End Property

    <Category("Parámetros"), _
    Description("Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm")> _
    Public Property h_entrepiso() As Single
        Get
            Return mvar_h_entrepiso
        End Get
        Set(ByVal value As Single)
            mvar_h_entrepiso = value
        End Set
    End Property

    <Category("Parámetros"), _
    Description("Corresponden a un Pointeralpha = 7 según el Sistema R. Depende del número de pisos")> _
    Public Property B1B2() As Double()
        Get
            Return mvar_B1B2
        End Get
        Set(ByVal value() As Double)
            mvar_B1B2 = value
        End Set
    End Property

    <Category("Parámetros para Pérdida Humana"), _
Description("Factor de fatalidad para el cálculo de pérdidas de vidas")> Public Property Fatalidad() As Single
        Get
            Return mvar_Fatalidad
        End Get
        Set(ByVal value As Single)
            mvar_Fatalidad = value
        End Set
    End Property

    <Category("Parámetros para Pérdida Humana"), _
Description("Factor de atrapados para el cálculo de pérdidas de vidas")> Public Property Atrapados() As Single
        Get
            Return mvar_Atrapados
        End Get
        Set(ByVal value As Single)
            mvar_Atrapados = value
        End Set
    End Property

    <Category("Parámetros para Pérdida Humana"), _
Description("Variable para el cálculo de colapso")> Public Property a() As Single
        Get
            Return mvar_a
        End Get
        Set(ByVal value As Single)
            mvar_a = value
        End Set
    End Property

    <Category("Parámetros para Pérdida Humana"), _
 Description("Variable para el cálculo de colapso")> Public Property b() As Single
        Get
            Return mvar_b
        End Get
        Set(ByVal value As Single)
            mvar_b = value
        End Set
    End Property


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
    ''' Like the other Cont_ properties, this depends on the use stored by CreaInstancia.
    ''' </summary>
    <Category("Parámetros para Pérdida de Contenidos"), _
Description("Variable para el cálculo de pérdidas por contenido")> Public ReadOnly Property Cont_p() As Single
        Get
            Cont_p = p(mvarUso)
        End Get
    End Property

    <Category("Parámetros para Pérdida de Contenidos"), _
Description("Valor máximo del daño que se puede presentar para este uso")> Public ReadOnly Property Cont_dmax() As Single
        Get
            Cont_dmax = Dmax(mvarUso)
        End Get
    End Property

    <Category("Parámetros para Pérdida de Contenidos"), _
Description("Uso que le corresponde al edificio seleccionado")> Public ReadOnly Property Cont_Uso() As String
        Get
            Cont_Uso = Nombre(mvarUso)
        End Get
    End Property

    <Category("Parámetros para Pérdida de Contenidos"), _
    Description("Parámetro en función de uso y número de pisos de edificio ")> Public ReadOnly Property Cont_Ys() As Single
        Get
            Cont_Ys = Ys(mvarUso)
        End Get
    End Property


End Class
