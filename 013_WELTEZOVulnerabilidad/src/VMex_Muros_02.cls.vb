' Supplies a wind vulnerability function for Mexico through the IVul contract, with curve
' parameters GammaBar, Ro and Vmax, a storey height and two descriptions held in fields.
' CreaInstancia needs to run for a building before PerdidaRelativa, as it turns the building's
' roof, window, dome and façade data into the modifier PerdidaRelativa forwards to DañoViento.
' PerdidaRelativa then returns the base loss distribution for a wind intensity, three Beta
' variants scaled up from it and a fifth with zero central value and dispersion.
#Region "Option y Imports"
Option Explicit On


Imports WELTEZO.Vulnerabilidad.vulParametrica
Imports R.ClasesVarias
Imports WELTEZO.CopiaProfunda
Imports WELTEZO.HazardGrid
Imports WELTEZO.RandomFunctions
Imports R.ClasesVarias.VulUtilerias
Imports System.Globalization
#End Region

<Serializable()>
Public Class VMex_Muros_02
  Implements IVul

#Region "Instancia Función"

#Region "Variables"
  Private mvar_GammaBar As Single
  Private mvar_Ro As Single
  Private mvar_ParamGraf As New ClaseGrafica
  Private mvar_Vmax As Single
  Private mvar_Hentrepiso As Single
  Private mvar_DescripEspañol As String
  Private mvar_DescripIngles As String
  ''' <summary>
  ''' Only CreaInstancia writes this. It is 0 until the first call, and each call replaces it, so it
  ''' belongs to the last building passed in.
  ''' </summary>
  Private mvarModificador As Double
#End Region

#Region "Arquetipos/Instancia"
  Public Function SuperClon() As IVul Implements IVul.SuperClon
    Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
  End Function
  ''' <summary>
  ''' Hazard type of this function, declared as part of IVul.
  ''' </summary>
  Public ReadOnly Property Amenaza() As TipoAmenaza Implements IVul.Amenaza
    Get
      Return TipoAmenaza.Viento
    End Get
  End Property

  Public ReadOnly Property Creador As String Implements IVul.Creador
    Get
      Return "Sistema R"
    End Get
  End Property

  Public Function CreaInstancia(Edificio As DatosEdificio) As ArrayList Implements IVul.CreaInstancia
    Dim lRet As New ArrayList

    'Si el idioma está en español, carga cultura español, si no carga Default
    Dim Cultura As CultureInfo = My.Resources.Mensajes.Culture
    ' The culture is picked before the Try so the message built in the Catch is in that language.
    ' Assigning it to the shared Mensajes resources changes later lookups as well.
    CargarIdioma(Cultura) 'Carga cultura según idioma del sistema
    My.Resources.Mensajes.Culture = Cultura

    Try
      mvarModificador = CastigosViento(Edificio.TipoCubierta, Edificio.FormaCubierta, Edificio.IrrePlanta, Edificio.ObjetosCerca, Edificio.Azotea,
                                       Edificio.TipoVentanas, Edificio.TamañoCristal, Edificio.TipoDomos, Edificio.SoporteVentanas, Edificio.PorcentajeCristalFachada,
                                       Edificio.PorcentajeDomos, Edificio.Fachada)
      ' An empty list stands for success.
      Return lRet
    Catch ex As Exception
      ' The error entry is the localized prefix, the full type name (ToString is not overridden),
      ' a newline and the exception message. The earlier mvarModificador is kept.
      lRet.Add(My.Resources.Mensajes.ErrorInstancia & Me.ToString & vbNewLine & ex.Message)
      Return lRet
    End Try
  End Function
#End Region

#End Region

#Region "Descripcion"
  Public ReadOnly Property Descripcion As String Implements IVul.Descripcion
    Get
      ' The language test runs on every read, so the returned text tracks the current language.
      If IdiomaEsp() Then Return mvar_DescripEspañol Else Return mvar_DescripIngles
    End Get
  End Property

  Public ReadOnly Property Fecha As Date Implements IVul.Fecha
    Get
      ' Gives the time of each read rather than a fixed date.
      Return Date.Now
    End Get
  End Property

  Public ReadOnly Property Pais As ID_Pais Implements IVul.Pais
    Get
      Return ID_Pais.México
    End Get
  End Property

#End Region

#Region "Viento"

  Public Property ParamGraf As ClaseGrafica Implements IVul.ParamGraf
    Get
      Return mvar_ParamGraf
    End Get
    Set(ByVal value As ClaseGrafica)
      mvar_ParamGraf = value
    End Set
  End Property

  Public Function PerdidaRelativa(Intensidad As Double, Param() As Double) As VariableAleatoria() Implements IVul.PerdidaRelativa
    'El 1 describe a la función principal (para esta función solo hay una)
    'los dos cambios elegidos para modificarse de acuerdo con el manual del PNUD los índices 2 y para Elementos no estructurales 4

    Dim ArVA(5) As VariableAleatoria
    ' Index 1 is the base distribution. Index 0 is left unset.
    ArVA(1) = DañoViento(Intensidad, mvar_GammaBar, mvar_Ro, Vmax, mvarModificador)
    ' Indices 2 to 4 multiply the central value and dispersion of index 1 by one factor each, so
    ' their ratio holds. For example, central 0.3 and dispersion 0.1 give 0.399 and 0.133 here,
    ' 0.462 and 0.154 at index 3, and 0.6 and 0.2 at index 4.
    ArVA(2).Llena(ArVA(1).Central * 1.33, ArVA(1).Dispersion * 1.33, 0, 1, 1, TipoDistribucion.Beta, False) 'Da la función acumulada
    ArVA(3).Llena(ArVA(1).Central * 1.54, ArVA(1).Dispersion * 1.54, 0, 1, 1, TipoDistribucion.Beta, False) 'Da la función acumulada
    ArVA(4).Llena(ArVA(1).Central * 2, ArVA(1).Dispersion * 2, 0, 1, 1, TipoDistribucion.Beta, False) 'Da la función acumulada
    ' Index 5 has zero central value and dispersion for every intensity.
    ArVA(5).Llena(0, 0, 0, 1, 1, TipoDistribucion.Beta, False)
    Return ArVA

  End Function

  Public ReadOnly Property Periodo As Double Implements IVul.Periodo
    Get
      Return 0
    End Get
  End Property

  Public ReadOnly Property Proyecto As String Implements IVul.Proyecto
    Get
      Return "Sistema R"
    End Get
  End Property


  Public ReadOnly Property TipoFuncion As VulFactory.TiposFun Implements IVul.TipoFuncion
    Get
      Return VulFactory.TiposFun.Viento
    End Get
  End Property

#Region "No Visibles"
  ''' <summary>
  ''' The attributes list these parameters under Parámetros in a property grid. The setters take any
  ''' value unchecked.
  ''' </summary>
  <System.ComponentModel.Category("Parámetros")>
  <System.ComponentModel.Description("GammaBar")>
  Public Property GammaBar As Single
    Get
      Return mvar_GammaBar
    End Get
    Set(ByVal value As Single)
      mvar_GammaBar = value
    End Set
  End Property

  <System.ComponentModel.Category("Parámetros")>
  <System.ComponentModel.Description("Ro")>
  Public Property Ro As Single
    Get
      Return mvar_Ro
    End Get
    Set(ByVal value As Single)
      mvar_Ro = value
    End Set
  End Property
  <System.ComponentModel.Category("Parámetros")>
  <System.ComponentModel.Description("Velocidad máxima")>
  Public Property Vmax As Single
    Get
      Return mvar_Vmax
    End Get
    Set(ByVal value As Single)
      mvar_Vmax = value
    End Set
  End Property
  ''' <summary>
  ''' Read back only by AlturaEntrepiso. PerdidaRelativa does not use it.
  ''' </summary>
  <System.ComponentModel.Category("Parámetros")>
  <System.ComponentModel.Description("Altura de entrepiso en metros")>
  Public Property Hentrepiso As Single
    Get
      Return mvar_Hentrepiso
    End Get
    Set(ByVal value As Single)
      mvar_Hentrepiso = value
    End Set
  End Property

  Public Function AlturaEntrepiso() As Single Implements IVul.AlturaEntrepiso
    Return mvar_Hentrepiso
  End Function

  Public Property Descrip_ESP As String Implements IVul.Descrip_ESP
    Get
      Return mvar_DescripEspañol
    End Get
    Set(ByVal Value As String)
      mvar_DescripEspañol = Value
    End Set
  End Property
  Public Property Descrip_ING As String Implements IVul.Descrip_ING
    Get
      Return mvar_DescripIngles
    End Get
    Set(ByVal Value As String)
      mvar_DescripIngles = Value
    End Set
  End Property
#End Region
#End Region

End Class
