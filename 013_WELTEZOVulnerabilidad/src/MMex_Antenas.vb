' Implements the IVul vulnerability contract for antennas under the flooding hazard, reporting
' zero total and agreement damage. CreaInstancia only sets the culture of the message resources
' and returns an empty list, reading nothing from the building. PerdidaRelativa ignores its
' Intensidad and Param arguments. It fills a six-slot array from one zero-valued
' VariableAleatoria, and derives the structural slots from half of the total's central value. The
' only configurable state is the interlevel height and the two descriptions, and Descripcion
' chooses between the descriptions using the shared VulUtilerias.IdiomaEsp flag.
Imports WELTEZO.HazardGrid
Imports R.ClasesVarias
Imports WELTEZO.RandomFunctions
Imports WELTEZO.CopiaProfunda
Imports System.ComponentModel

''' <summary>
'''     Función de vulnerabilidad por tsunami para antenas
''' </summary>
''' <remarks></remarks>
<Serializable>
Public Class MMex_Antenas
    Implements R.ClasesVarias.IVul

    ''' <summary>
    ''' Interlevel height in metres, returned by both H_entrepiso and AlturaEntrepiso; no loss
    ''' computation in this class reads it.
    ''' </summary>
    Private mvar_Hentrepiso As Single

    ''' <summary>
    ''' Altura de entrepiso en metros
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros"),
            Description("Altura de entrepiso en metros")> Public Property _
            H_entrepiso As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single)
            mvar_Hentrepiso = value
        End Set
    End Property

    Private mvar_ParamGraf As New ClaseGrafica
    Public Property ParamGraf As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            Return mvar_ParamGraf
        End Get
        Set(ByVal value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    ''' <summary>
    ''' Descripción en español
    ''' </summary>
    ''' <remarks></remarks>
    Private mvar_DescripEspañol As String

    ''' <summary>
    ''' Descripción en ingles
    ''' </summary>
    ''' <remarks></remarks>
    Private mvar_DescripIngles As String


    Public Function SuperClon() As IVul Implements R.ClasesVarias.IVul.SuperClon
        ' Delegates the copy to CopiaProfunda.SuperClon, passing this whole instance, height,
        ' descriptions and ParamGraf included.
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function


    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function

    Public ReadOnly Property Amenaza As HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            Amenaza = TipoAmenaza.Inundación
        End Get
    End Property

    Public ReadOnly Property Creador As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    Public Function CreaInstancia(ByVal Edificio As R.ClasesVarias.DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        Dim mvarMensajes As System.Collections.ArrayList = New System.Collections.ArrayList
        ' Temp is passed to CargarIdioma and then written back, so whatever culture that call
        ' leaves in Temp becomes the culture used by the Mensajes resources.
        Dim Temp = My.Resources.Mensajes.Culture
        VulUtilerias.CargarIdioma(Temp)
        My.Resources.Mensajes.Culture = Temp
        ' No building data is read and nothing here adds a message, so the caller always receives
        ' an empty list.
        Return mvarMensajes
    End Function

    Public ReadOnly Property Descripcion As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            ' IdiomaEsp is held outside this class, so the same instance can return a different
            ' description after the language changes.
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            ' Gives the current time on every read, not a stored date.
            Fecha = Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property

    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        ' Six slots, indexes 0 to 5, addressed through e_DatosVul members; any slot not assigned
        ' below keeps its default value.
        Dim mvarDerrelativo(5) As VariableAleatoria
        ' One variable with central value and dispersion of zero stands for the total damage for
        ' every intensity.
        Dim mvarDerrelTemp As New VariableAleatoria
        mvarDerrelTemp.Central = 0
        mvarDerrelTemp.Dispersion = 0

        ''''''''''''''''''''''''''''''''''''''''''''
        ' Daño relativo
        ' Calculamos el daño relativo en el inmueble 
        '
        mvarDerrelativo(e_DatosVul.NTotales) = mvarDerrelTemp
        ' Línea que omite la fila de valores de daño en las respuestas estructurales
        mvarDerrelativo(e_DatosVul.NEstructurales).Llena(mvarDerrelativo(e_DatosVul.NTotales).Central / 2, mvarDerrelativo(e_DatosVul.NTotales).Central / 2, 0, 1, 1, TipoDistribucion.TruncadaEnCero, False)


        ' The NEstructurales slot was just filled from half the total central value, here 0 / 2 =
        ' 0 for both of the first two arguments; PerdidaEstructural takes that same slot.
        mvarDerrelativo(e_DatosVul.PerdidaEstructural) = mvarDerrelativo(e_DatosVul.NEstructurales)
        ' Agreement loss reuses mvarDerrelTemp, and NConvenio then repeats the agreement slot.
        mvarDerrelativo(e_DatosVul.PerdidaPorConvenio) = mvarDerrelTemp
        mvarDerrelativo(e_DatosVul.NConvenio) = mvarDerrelativo(e_DatosVul.PerdidaPorConvenio)


        Return mvarDerrelativo
    End Function

    Public ReadOnly Property Periodo As Double Implements R.ClasesVarias.IVul.Periodo
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Proyecto As String Implements R.ClasesVarias.IVul.Proyecto
        Get
            Return "Sistema R"
        End Get
    End Property

    Public ReadOnly Property TipoFuncion As VulFactory.TiposFun Implements R.ClasesVarias.IVul.TipoFuncion
        Get
            TipoFuncion = VulFactory.TiposFun.Parametrica
        End Get
    End Property

    ''' <summary>
    ''' Category and Description place these properties under "Parámetros" with a caption when shown
    ''' in a property grid.
    ''' </summary>
    <Category("Parámetros"),
    Description("Descripción en español")> Public Property Descrip_ESP As String Implements R.ClasesVarias.IVul.Descrip_ESP
        Get
            Return mvar_DescripEspañol
        End Get
        Set(ByVal value As String)
            mvar_DescripEspañol = value
        End Set
    End Property

    <Category("Parámetros"),
         Description("Descripción en ingles")> Public Property Descrip_ING As String Implements R.ClasesVarias.IVul.Descrip_ING
        Get
            Return mvar_DescripIngles
        End Get
        Set(ByVal value As String)
            mvar_DescripIngles = value
        End Set
    End Property

End Class
