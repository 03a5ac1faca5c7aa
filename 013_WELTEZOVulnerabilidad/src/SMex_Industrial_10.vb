' Provides an IVul seismic vulnerability function that first binds to one building and then
' produces loss distributions per intensity. CreaInstancia stores the floor count, use and
' effective year, and derives the period index, period, Fi, an amplified seismic coefficient and a
' penalty modifier. PerdidaRelativa reads that state together with parameter properties such as
' Vmax, Gbar, B1B2 and the life-loss factors. Calling PerdidaRelativa before CreaInstancia leaves
' it working on default zeros. The remaining members report fixed metadata, bilingual descriptions
' and contents parameters keyed by use.
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions
Imports R
Imports R.ClasesVarias
Imports System.Globalization
Imports WELTEZO.CopiaProfunda

<Serializable()> _
Public Class SMex_Industrial_10
    Implements IVul

    ''' <summary>
    ''' Parameters set from outside through the properties below; the loss methods read them, partly
    ''' via the properties and partly directly.
    ''' </summary>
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

    Private mvar_ParamGraf As New ClaseGrafica

    ''' <summary>
    ''' Building-specific state filled in by CreaInstancia and read by PerdidaRelativa, Periodo and
    ''' the Cont_ properties.
    ''' </summary>
    Private mvarAñoConstruccion As Long
    Private mvarPeriodo As Double
    Private mvarFi As Double
    Private mvarCs As Double
    Private mvarPeriodoDeSitio As Double
    Private mvarNoDePisos As Byte
    Private mvarModificador As Double
    Private mvarZonaDiseñoSismo As String
    ''' <summary>
    ''' Period index used as the Gbar subscript in PerdidaRelativa.
    ''' </summary>
    Private PC As Integer

    Private mvarUso As Integer


    ''' <summary>
    ''' Copying is delegated to CopiaProfunda.SuperClon and the result is returned as IVul.
    ''' </summary>
    Public Function SuperClon() As IVul Implements IVul.SuperClon
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function
    Public ReadOnly Property Amenaza() As WELTEZO.HazardGrid.TipoAmenaza Implements ClasesVarias.IVul.Amenaza
        Get
            Return TipoAmenaza.Sismo
        End Get
    End Property

    Public ReadOnly Property Creador As String Implements ClasesVarias.IVul.Creador
        Get
            Return "Función del sistema R"
        End Get
    End Property

    ''' <summary>
    ''' Never lets an exception escape: success returns an empty list, and any failure returns one
    ''' localized message, with fields assigned before the failing call keeping their new values.
    ''' </summary>
    Public Function CreaInstancia(ByVal Edificio As ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements ClasesVarias.IVul.CreaInstancia
        Dim ColMsg As New System.Collections.ArrayList
        ' The message culture goes through VulUtilerias.CargarIdioma and is written back to the
        ' resources before the Try, so an error text uses it.
        Dim cultura As System.Globalization.CultureInfo = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(cultura)
        My.Resources.Mensajes.Culture = cultura
        Try

            ' Runs before any field changes, so a throw here leaves the previous building's state
            ' intact.
            vulParametrica.LimitePisos(Edificio.NoPisos, B1B2)

            mvarNoDePisos = Edificio.NoPisos
            mvarUso = Edificio.UsoInmueble
            mvarAñoConstruccion = Edificio.FechaConstruccion
            ' A reinforcement year replaces the construction year, which then feeds the period
            ' index and the seismic coefficient.
            If Edificio.FueReforzada Then
                mvarAñoConstruccion = Edificio.FechaRefuerzo
            End If

            PC = vulParametrica.PeriodoConstruccion_Mexico(mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo)
            ' The Eta adjusted for period, soil, overweight, prior damage and repair stays local
            ' and is only used for the period calculation.
            Dim tmp_Eta As Double = vulParametrica.Modificar_Eta_Mexico(mvar_Etha, PC, Edificio.TipoDeSuelo, _
                                                             Edificio.SobrePeso, Edificio.DañosPrevios, Edificio.FueReparada)

            mvarPeriodoDeSitio = Edificio.PeriodoDeSitio
            mvarZonaDiseñoSismo = Edificio.ZonaDiseñoPorSismo
            ' mvarPeriodo and mvarFi are assigned nowhere else in this class, so what they hold
            ' after this call is what later reads see.
            vulParametrica.PeriodoMexico(mvarZonaDiseñoSismo, mvarNoDePisos, mvarPeriodoDeSitio, tmp_Eta, mvarPeriodo, mvarFi)

            mvarCs = vulParametrica.CoeficienteSismicoMexico(Edificio.Coordenadas, mvarAñoConstruccion, Edificio.ZonaDiseñoPorSismo, _
                        Edificio.TipoDeSuelo, Edificio.UsoInmueble, PC, Edificio.SobrePeso)
            ' Amplifies the coefficient by 1.3 at single precision, e.g. 0.3 becomes about 0.39.
            mvarCs = CSng(mvarCs * 1.3)

            ' Folds the building's irregularity and condition flags into one modifier for the
            ' structural damage model.
            mvarModificador = vulParametrica.Castigos(Edificio.EdificioEnEsquina, Edificio.IrrePlanta, Edificio.IrreElevacion, _
                                            Edificio.Golpeteo, Edificio.Hundimientos, Edificio.DañosPrevios, _
                                            Edificio.FueReforzada, Edificio.CamposOpcVacios)

            Return ColMsg

        Catch ex As Exception
            ' The message is the localized error text, this object's full type name, a line break
            ' and the exception message.
            ColMsg.Add(My.Resources.Mensajes.ErrorInstancia & ToString() & vbCrLf & ex.Message)
            Return ColMsg
        End Try


    End Function

    ''' <summary>
    ''' Follows the global VulUtilerias.IdiomaEsp flag on each read.
    ''' </summary>
    Public ReadOnly Property Descripcion() As String Implements ClasesVarias.IVul.Descripcion
        Get
            If VulUtilerias.IdiomaEsp Then Return mvar_DescripEspañol
            Return Me.mvar_DescripIngles
        End Get
    End Property

    Public ReadOnly Property Fecha() As Date Implements ClasesVarias.IVul.Fecha
        Get
            ' Gives the current time whenever read; nothing is stored.
            Return DateTime.Now
        End Get

    End Property

    Public ReadOnly Property Pais() As ClasesVarias.ID_Pais Implements ClasesVarias.IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property

    Public Property ParamGraf() As ClasesVarias.ClaseGrafica Implements ClasesVarias.IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal Value As ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = Value
        End Set
    End Property

    ''' <summary>
    ''' Depends on CreaInstancia, because PC and mvarNoDePisos subscript Gbar and B1B2, and an
    ''' out-of-range index raises IndexOutOfRangeException here without a handler. Param must have
    ''' at least two elements.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As RandomFunctions.VariableAleatoria() Implements ClasesVarias.IVul.PerdidaRelativa
        ' Six slots, 0 to 5; slot 0 stays empty and components use 1 to 5.
        Dim CostoRatio(5) As VariableAleatoria

        CostoRatio(1) = vulParametrica.DañoSismoMexico(Intensidad, mvarPeriodoDeSitio, mvarZonaDiseñoSismo, _
                        mvarNoDePisos, mvarCs, mvarPeriodo, mvarModificador, mvar_h_entrepiso, mvarFi, Vmax, Gbar(PC), _
                        mvar_alpha, B1B2(mvarNoDePisos), 2)
        '2)Daño en contenidos

        If Param(1) = 0 Then
            ' When Param(1) is 0, contents get a Beta on 0 to 1 filled in place: first value m =
            ' central/2, second m(1-m)·4·√Vmax. For example, central 0.6 gives m = 0.3 and
            ' 0.3·0.7·4 = 0.84, and with Vmax 1 the second value is 0.84.
            CostoRatio(2).Llena(CostoRatio(1).Central / 2, _
                                 CostoRatio(1).Central / 2 * (1 - (CostoRatio(1).Central / 2)) * 4 * Math.Sqrt(Vmax), _
                                 0, 1, 1, TipoDistribucion.Beta, False)
        Else
            ' Otherwise contents use the tables for this building use, with Param(0) and the floor
            ' count.
            CostoRatio(2) = vulParametrica.DañoContenidos(mvarUso, Param(0), mvarNoDePisos)
        End If

        '3)Daño en no estructurales
        CostoRatio(3) = CostoRatio(1)

        '4)Daño en ductos y líneas
        CostoRatio(4).Llena(CostoRatio(1).Central / 2, _
                            CostoRatio(1).Central / 2 * (1 - (CostoRatio(1).Central / 2)) * 4 * Math.Sqrt(Vmax), _
                            0, 1, 1, TipoDistribucion.Beta, False)
        '5)Daño total (vidas humanas)
        CostoRatio(5) = vulParametrica.daño_VidasHumanas(CostoRatio(1).Central, mvar_Atrapados, _
                            mvar_Fatalidad, mvar_a, mvar_b, mvar_Vmax)

        ' Structural (1), contents (2), non-structural copied from structural (3), ducts and lines
        ' with the default-contents Beta form (4), and life loss from the structural central value
        ' (5).
        Return CostoRatio
    End Function

    ''' <summary>
    ''' Holds 0 until CreaInstancia runs.
    ''' </summary>
    Public ReadOnly Property Periodo() As Double Implements ClasesVarias.IVul.Periodo
        Get
            Return mvarPeriodo
        End Get
    End Property

    Public ReadOnly Property Proyecto() As String Implements ClasesVarias.IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion() As ClasesVarias.VulFactory.TiposFun Implements ClasesVarias.IVul.TipoFuncion
        Get
            Return VulFactory.TiposFun.PorSistemaR
        End Get
    End Property


    ''' <summary>
    ''' Returns the same field as h_entrepiso.
    ''' </summary>
    Public Function AlturaEntrepiso() As Single Implements ClasesVarias.IVul.AlturaEntrepiso
        AlturaEntrepiso = mvar_h_entrepiso
    End Function

    ''' <summary>
    ''' Vmax drives the structural model, the life-loss call and, through its square root, the Beta
    ''' spread of contents and ducts.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Velocidad máxima")> _
    Public Property Vmax() As Double
        Get
            Vmax = mvar_Vmax
        End Get
        Set(ByVal Value As Double)
            mvar_Vmax = Value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Parámetro constante")> _
    Public Property D0() As Double
        Get
            D0 = mvar_D0
        End Get
        Set(ByVal Value As Double)
            mvar_D0 = Value
        End Set
    End Property
    ''' <summary>
    ''' Subscripted by PC, so its length must reach the highest period index in use.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Valores que dependen del periodo de construcción")> _
    Public Property Gbar() As Double()
        Get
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
    <System.ComponentModel.Category("Parámetros")> _
    Public Property Alpha() As Double
        Get
            Alpha = mvar_alpha
        End Get
        Set(ByVal Value As Double)
            mvar_alpha = Value
        End Set
    End Property

    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Altura de entrepiso que le corresponde al edificio seleccionado con esta función. Se tienen dos valores: 1)año < 1993 y 2)año <= 1993. Unidades en cm")> _
    Public Property h_entrepiso() As Single
        Get
            h_entrepiso = mvar_h_entrepiso
        End Get
        Set(ByVal Value As Single)
            mvar_h_entrepiso = Value
        End Set
    End Property
    ''' <summary>
    ''' Subscripted by the floor count in PerdidaRelativa and passed with that count to LimitePisos
    ''' in CreaInstancia.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros")> _
    <System.ComponentModel.Description("Corresponden a un Pointeralpha = 7 según el Sistema R. Depende del número de pisos")> _
    Public Property B1B2() As Double()
        Get
            B1B2 = mvar_B1B2
        End Get
        Set(ByVal Value As Double())
            mvar_B1B2 = Value
        End Set
    End Property

    ''' <summary>
    ''' These four life-loss values are passed unchanged to daño_VidasHumanas.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros para Pérdida Humana")> _
    <System.ComponentModel.Description("Factor de fatalidad para el cálculo de pérdidas de vidas")> _
    Public Property Fatalidad() As Single
        Get
            Fatalidad = mvar_Fatalidad
        End Get
        Set(ByVal Value As Single)
            mvar_Fatalidad = Value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros para Pérdida Humana")> _
    <System.ComponentModel.Description("Factor de atrapados para el cálculo de pérdidas de vidas")> _
    Public Property Atrapados() As Single
        Get
            Atrapados = mvar_Atrapados
        End Get
        Set(ByVal Value As Single)
            mvar_Atrapados = Value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros para Pérdida Humana")> _
    <System.ComponentModel.Description("Variable para el cálculo de colapso")> _
    Public Property a() As Single
        Get
            a = mvar_a
        End Get
        Set(ByVal Value As Single)
            mvar_a = Value
        End Set
    End Property
    <System.ComponentModel.Category("Parámetros para Pérdida Humana")> _
    <System.ComponentModel.Description("Variable para el cálculo de colapso")> _
    Public Property b() As Single
        Get
            b = mvar_b
        End Get
        Set(ByVal Value As Single)
            mvar_b = Value
        End Set
    End Property
    Public Property Descrip_ESP() As String Implements ClasesVarias.IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal Value As String)
            mvar_DescripEspañol = Value
        End Set
    End Property
    Public Property Descrip_ING() As String Implements ClasesVarias.IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal Value As String)
            mvar_DescripIngles = Value
        End Set
    End Property

    ''' <summary>
    ''' Each contents property looks up vulParametrica by mvarUso, which stays 0 until a building is
    ''' bound.
    ''' </summary>
    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos")> _
    <System.ComponentModel.Description("Variable para el cálculo de pérdidas por contenido")> _
    Public ReadOnly Property Cont_p() As Single
        Get
            Return vulParametrica.p(mvarUso)
        End Get
    End Property
    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos")> _
    <System.ComponentModel.Description("Valor máximo del daño que se puede presentar para este uso")> _
    Public ReadOnly Property Cont_dmax() As Single
        Get
            Return vulParametrica.Dmax(mvarUso)
        End Get
    End Property
    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos")> _
    <System.ComponentModel.Description("Uso que le corresponde al edificio seleccionado")> _
    Public ReadOnly Property Cont_Uso() As String
        Get
            Return vulParametrica.Nombre(mvarUso)
        End Get
    End Property
    <System.ComponentModel.Category("Parámetros para Pérdida de Contenidos")> _
    <System.ComponentModel.Description("Parámetro en función de uso y número de pisos de edificio ")> _
    Public ReadOnly Property Cont_Ys() As Single
        Get
            Return vulParametrica.Ys(mvarUso)
        End Get
    End Property

End Class
