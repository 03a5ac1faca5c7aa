Imports WELTEZO.HazardGrid
Imports R.ClasesVarias
Imports WELTEZO.RandomFunctions
Imports WELTEZO.CopiaProfunda
Imports System.ComponentModel
Imports Crisis.Geometry

''' <summary>
''' Clase a partir de la función de vulnerabilidad para hogares (RMex_Hogar), se ajusta la función
''' a inundación
''' </summary>
<Serializable>
Public Class MMex_Bodega_03
    Implements R.ClasesVarias.IVul

    ''' <summary>
    ''' Constante A de la función de daño relativo
    ''' </summary>
    ''' <remarks></remarks>
    Private mvar_cte_a As Double

    ''' <summary>
    ''' Constante B de la función de daño relativo
    ''' </summary>
    ''' <remarks></remarks>
    Private mvar_cte_b As Double

    ''' <summary>
    ''' Constante C de la función de daño relativo
    ''' </summary>
    ''' <remarks></remarks>
    Private mvar_cte_c As Double

    ''' <summary>
    ''' Velocidad máxima
    ''' </summary>
    ''' <remarks></remarks>
    Private mvar_Vmax As Single

    ''' <summary>
    ''' Altura de entrepiso en metros
    ''' </summary>
    ''' <remarks></remarks>
    Private mvar_Hentrepiso As Single

    ''' <summary>
    ''' Constante A de la función de daño relativo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros"),
    Description("Constante A")> Public Property cte_A As Double
        Get
            Return mvar_cte_a
        End Get
        Set(ByVal value As Double)
            ' Changing this after CreaInstancia leaves a, b, c and Dmax unchanged until
            ' CreaInstancia runs again.
            mvar_cte_a = value
        End Set
    End Property

    ''' <summary>
    ''' Constante B de la función de daño relativo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros"),
    Description("Constante B")> Public Property cte_B As Double
        Get
            Return mvar_cte_b
        End Get
        Set(ByVal value As Double)
            ' As with cte_A, takes effect only at the next CreaInstancia.
            mvar_cte_b = value
        End Set
    End Property

    ''' <summary>
    ''' Constante C de la función de daño relativo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros"),
    Description("Constante C")> Public Property cte_C As Double
        Get
            Return mvar_cte_c
        End Get
        Set(ByVal value As Double)
            ' As with cte_A, takes effect only at the next CreaInstancia.
            mvar_cte_c = value
        End Set
    End Property

    ''' <summary>
    ''' Velocidad máxima
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros"),
            Description("Velocidad máxima")> Public Property Vmax As Single
        Get
            Return mvar_Vmax
        End Get
        Set(ByVal value As Single)
            ' PerdidaRelativa reads this directly on every call, so a new value applies
            ' without CreaInstancia.
            mvar_Vmax = value
        End Set
    End Property


    ''' <summary>
    ''' Altura de entrepiso en metros
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Parámetros"),
            Description("Altura de entrepiso en metros. Para menor o igual a 3 pisos y para mayor de 3 pisos")> Public Property _
            H_entrepiso As Single
        Get
            Return mvar_Hentrepiso
        End Get
        Set(ByVal value As Single)
            ' AlturaEntrepiso and PerdidaRelativa read this field directly, while a, b, c and
            ' Dmax keep the value from the last CreaInstancia; set it before that call.
            mvar_Hentrepiso = value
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

    ''' <summary>
    ''' Constante A de la función (cambiada por el factor de 0.6 y la altura de entrepiso)
    ''' </summary>
    ''' <remarks></remarks>
    Private a As Double

    ''' <summary>
    ''' Constante B de la función
    ''' </summary>
    ''' <remarks></remarks>
    Private b As Double

    ''' <summary>
    ''' Constante C de la función
    ''' </summary>
    ''' <remarks></remarks>
    Private c As Double

    ''' <summary>
    ''' Daño máximo para la función de la construcción
    ''' </summary>
    ''' <remarks></remarks>
    Private Dmax As Single

    ''' <summary>
    ''' Número de pisos del edificio
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarNoDePisos As Integer

    ''' <summary>
    ''' Sobreelevación
    ''' </summary>
    ''' <remarks></remarks>
    Private SobreElevacion As Double

    ''' <summary>
    ''' Coordenada z en metros del edificio
    ''' </summary>
    ''' <remarks></remarks>
    Private Coordz As Double

    ''' <summary>
    ''' Piso del edificio
    ''' </summary>
    ''' <remarks></remarks>
    Private Piso As Byte

    Public Function SuperClon() As IVul Implements R.ClasesVarias.IVul.SuperClon
        ' creamos una instancia de la misma clase para que no repita el proceso de creación de la instancia
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    Public Function AlturaEntrepiso() As Single Implements R.ClasesVarias.IVul.AlturaEntrepiso
        Return mvar_Hentrepiso
    End Function

    Public ReadOnly Property Amenaza As HazardGrid.TipoAmenaza Implements R.ClasesVarias.IVul.Amenaza
        Get
            ' Reported as flood although the losses come from the vulParametrica tsunami
            ' routines.
            Amenaza = TipoAmenaza.Inundación
        End Get
    End Property

    Public ReadOnly Property Creador As String Implements R.ClasesVarias.IVul.Creador
        Get
            Return "Sistema R"
        End Get
    End Property

    Public Function CreaInstancia(ByVal Edificio As DatosEdificio) As System.Collections.ArrayList Implements R.ClasesVarias.IVul.CreaInstancia
        ' The list carries only error messages; an empty list means the constants were built.
        Dim mvarMensajes As New ArrayList

        'Selección del lenguaje
        Dim Temp = My.Resources.Mensajes.Culture
        ' Set the message culture before the Try so the error text added in the Catch uses it.
        VulUtilerias.CargarIdioma(Temp)
        My.Resources.Mensajes.Culture = Temp
        ' Everything PerdidaRelativa reads is set in this block, so this method must run
        ' first. Until it does, a, b, c, Dmax and the building values are zero.
        Try
            ' primero los datos del edificio
            mvarNoDePisos = Edificio.NoPisos
            SobreElevacion = Edificio.SobreElevacion
            Piso = Edificio.Piso
            ' Only the z coordinate of the position is kept.
            Dim aux As PointType = Edificio.Coordenadas
            Coordz = aux.z
            ' a, b and c are the constants scaled by 0.6 and divided by H_entrepiso cubed,
            ' squared and to the first power. Dmax below is that cubic at depth H_entrepiso,
            ' so the division cancels and Dmax = 0.6 × (cte_A + cte_B + cte_C). For cte 1, 2,
            ' 3 and H 3: a ≈ 0.0222, b ≈ 0.1333, c = 0.6, Dmax = 0.6 + 1.2 + 1.8 = 3.6, stored
            ' as Single.
            a = 0.6 * mvar_cte_a / (mvar_Hentrepiso ^ 3)
            b = 0.6 * mvar_cte_b / (mvar_Hentrepiso ^ 2)
            ' With H_entrepiso at zero these Double divisions give Infinity or NaN instead of
            ' throwing, so the Catch below does not report it.
            c = 0.6 * mvar_cte_c / mvar_Hentrepiso
            'Calcular el valor DMax
            Dmax = a * (mvar_Hentrepiso ^ 3) +
                   b * (mvar_Hentrepiso ^ 2) +
                   c * (mvar_Hentrepiso)

            Return mvarMensajes

        Catch ex As Exception

            ' Fields assigned before the failure keep their new values. The message joins the
            ' localized error text, this instance's ToString() and the exception text.
            mvarMensajes.Add(My.Resources.Mensajes.ErrorInstancia & ToString() & vbCrLf & ex.Message)
            Return mvarMensajes
        End Try

    End Function
    Public ReadOnly Property Descripcion As String Implements R.ClasesVarias.IVul.Descripcion
        Get
            ' Language follows the VulUtilerias.IdiomaEsp flag, not the culture set in
            ' CreaInstancia; a description never set returns Nothing.
            If VulUtilerias.IdiomaEsp Then
                Return mvar_DescripEspañol
            Else
                Return mvar_DescripIngles
            End If
        End Get
    End Property

    Public ReadOnly Property Fecha As Date Implements R.ClasesVarias.IVul.Fecha
        Get
            ' Returns the current time on every read, not a stored date.
            Fecha = Date.Now
        End Get
    End Property

    Public ReadOnly Property Pais As R.ClasesVarias.ID_Pais Implements R.ClasesVarias.IVul.Pais
        Get
            Return ID_Pais.Mexico
        End Get
    End Property

    ''' <summary>
    ''' No tiene ninguna función, se cambia el valor predeterminado para disminuir el uso de memoria
    ''' </summary>
    ''' <remarks></remarks>
    Private mvar_ParamGraf As New ClaseGrafica
    Public Property ParamGraf As R.ClasesVarias.ClaseGrafica Implements R.ClasesVarias.IVul.ParamGraf
        Get
            ParamGraf = mvar_ParamGraf
        End Get
        Set(ByVal value As R.ClasesVarias.ClaseGrafica)
            mvar_ParamGraf = value
        End Set
    End Property

    ''' <summary>
    ''' Intensidad reaches only the two vulParametrica calls; every other input comes from the
    ''' properties and CreaInstancia.
    ''' </summary>
    Public Function PerdidaRelativa(ByVal Intensidad As Double, ByVal Param() As Double) As WELTEZO.RandomFunctions.VariableAleatoria() Implements R.ClasesVarias.IVul.PerdidaRelativa
        Dim mvarDerrelativo(5) As VariableAleatoria

        ''''''''''''''''''''''''''''''''''''''''''''
        ' Daño relativo
        ' Calculamos el daño relativo en el inmueble 
        '
        mvarDerrelativo(e_DatosVul.NTotales) = vulParametrica.DañoTsunamiInmueble(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvarNoDePisos, mvar_Vmax, SobreElevacion, Piso, Coordz)
        ' Línea que omite la fila de valores de daño en las respuestas estructurales
        mvarDerrelativo(e_DatosVul.NEstructurales).Llena(mvarDerrelativo(e_DatosVul.NTotales).Central / 2, mvarDerrelativo(e_DatosVul.NTotales).Central / 2, 0, 1, 1, TipoDistribucion.TruncadaEnCero, False)
        ' PerdidaEstructural repeats the structural result filled above, whose first two
        ' arguments are half the total's central value: a total of 0.4 gives 0.2 and 0.2.
        mvarDerrelativo(e_DatosVul.PerdidaEstructural) = mvarDerrelativo(e_DatosVul.NEstructurales)


        ' Obtenemos las pérdidas por convenio, asumimos que pérdidas por convenio
        ' son las correspondientes a contenidos y/ó ornamentos
        mvarDerrelativo(e_DatosVul.PerdidaPorConvenio) = vulParametrica.DañoTsunamiConvenio(Intensidad, Dmax, a, b, c, mvar_Hentrepiso, mvar_Vmax, SobreElevacion, Piso, Coordz)
        ' The convenio loss gets the same arguments as the total except the floor count;
        ' NConvenio repeats it.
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
