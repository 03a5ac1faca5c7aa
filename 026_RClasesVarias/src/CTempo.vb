Option Explicit On

Imports R.ClasesGenerales
Imports WELTEZO.HazardGrid
Imports Crisis.Geometry
Imports WELTEZO.Seguro
Imports WELTEZO.SiteEffects
Imports Crisis2008.NewAttenuation
Imports WELTEZO.FileTypes
Imports WELTEZO.RandomFunctions
Imports WELTEZO.Herramientas
Imports WELTEZO.CopiaProfunda
Imports System.Collections.Generic

''' <summary>
''' Clase para el manejo de las temporalidades.
''' Una temporalidad leída de una base de datos
''' consta de N amenazas, mientras que el motor
''' de cálculo interprete por efectos que no 
''' es más que una lista (tabla) de propiedades
''' -espectro, interpretado y demás- y un valor
''' de probabilidad.
''' </summary>
<CLSCompliant(True)> _
Public Class CTempo
    Private mvarT As New Hashtable

    ''' <summary>
    ''' Inicia un gestor de tempos
    ''' </summary>
    Sub New()
        mvarT = New Hashtable
        AsignarCultura()
    End Sub

    Private Sub AsignarCultura()
        Dim objCultura As Globalization.CultureInfo
        Dim CulturaActual As String

        CulturaActual = Globalization.CultureInfo.CurrentCulture.Name
        CulturaActual = Strings.Left(CulturaActual, 2)
        CulturaActual = CulturaActual.ToLower
        objCultura = New System.Globalization.CultureInfo("es")
        If CulturaActual = "en" Then
            objCultura = New System.Globalization.CultureInfo("en")
        End If
        My.Resources.Textos.Culture = objCultura
    End Sub

    ''' <summary>
    ''' Devuelve una lista de los tipos de las amenazas activas
    ''' que constan en las temporalidades.
    ''' </summary>
    ReadOnly Property ListaDeAmenazasActivas() As ArrayList
        Get
            Dim Lista As New ArrayList
            Dim numTempo As Integer = 0
            Dim tempo As DictionaryEntry

            For Each tempo In mvarT
                Dim amenazas() As IAME = Me.AmenazasEnTemporalidad(tempo.Key)
                For i As Integer = 1 To UBound(amenazas)
                    If Not Lista.Contains(amenazas(i).HazardType) And amenazas(i).Active Then
                        Lista.Add(amenazas(i).HazardType)
                    End If
                Next
            Next
            Return Lista
        End Get
    End Property

    ''' <summary>
    ''' Devuelve la frecuencia anual de una temporalidad
    ''' </summary>
    Default Public ReadOnly Property Frecuencia(ByVal numTempo As Integer, ByVal numEscenario As Integer) As Double
        Get
            If numTempo > 0 And numTempo <= Me.NumTempos Then
                Dim lisAmes As ArrayList
                Dim objAme As IAME

                lisAmes = CType(mvarT(numTempo), ArrayList)
                objAme = CType(lisAmes(0), IAME)
                Return objAme.Frequency(numEscenario)
            Else
                Throw New Exception(My.Resources.Textos.FrecuenciaParaTemporalidadInexistente & numTempo.ToString)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Devuelve el nombre de un escenario.
    ''' </summary>
    Public ReadOnly Property NombreEscenario(ByVal numTempo As Integer, ByVal numEscenario As Integer) As String
        Get
            If numTempo > 0 And numTempo <= Me.NumTempos Then
                Dim lisAmes As ArrayList
                Dim objAme As IAME

                lisAmes = CType(mvarT(numTempo), ArrayList)
                objAme = CType(lisAmes(0), IAME)
                Return objAme.ScenarioName(numEscenario)
            Else
                Throw New Exception(My.Resources.Textos.NombreParaTemporalidadInexistente + numTempo.ToString)
            End If
        End Get
    End Property

    Public ReadOnly Property NumEscenariosEnTempo(ByVal index As Integer) As Integer
        Get
            If index > 0 And index <= Me.NumTempos Then
                Dim lisAmes As ArrayList

                lisAmes = CType(mvarT(index), ArrayList)
                If lisAmes.Count = 0 Then Return 0
                Dim objAme As IAME = lisAmes(0)
                Return objAme.NumScenarios
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Devuelve un bounding con los límites espaciales de las AMES
    ''' que componen la temporalidad pasada como parámetro.
    ''' </summary>
    ReadOnly Property LimitesAMESEnTempo(ByVal numTempo As Integer) As BoundingBox
        Get
            If numTempo > 0 And numTempo <= Me.NumTempos Then
                Dim lisAmes As ArrayList
                Dim boundsCombinados As BoundingBox

                lisAmes = CType(mvarT(numTempo), ArrayList)
                boundsCombinados = BoundingBox.Null
                For Each ame As IAME In lisAmes
                    boundsCombinados.JoinWith(ame.BoundsXY)
                Next
                Return boundsCombinados
            Else
                Return BoundingBox.Null
            End If
        End Get
    End Property

    ''' <summary>
    ''' Indica si hay peligros activos en la temporalidad.
    ''' De hecho, la temporalidad es el conjunto de peligros activos.
    ''' </summary>
    ReadOnly Property HayPeligrosActivosEnTempo(ByVal index As Integer) As Boolean
        Get
            Dim amenazas() As IAME = Me.AmenazasEnTemporalidad(index)
            For i = 1 To UBound(amenazas)
                If amenazas(i).Active Then Return True
            Next
            Return False
        End Get
    End Property

    Public ReadOnly Property NumeroTotalDeEscenarios() As Integer
        Get
            Dim numero As Integer = 0
            For i = 1 To Me.NumTempos
                numero += Me.NumEscenariosEnTempo(i)
            Next
            Return numero
        End Get
    End Property

    ''' <summary>
    ''' Agrega una amenaza a una determinada temporalidad.
    ''' La Amenaza debe ser compatible con el resto de amenazas
    ''' que existen en la misma temporalidad.
    ''' </summary>
    Sub AgregaAmenaza(ByVal numTempo As Integer, ByVal Amenaza As IAME)
        Dim lisAmes As ArrayList

        If numTempo <= 0 Or numTempo > Me.NumTempos Then Throw New Exception(My.Resources.Textos.TratadoAgregarAmenazaInexistente + _
                                                                                 numTempo.ToString)
        lisAmes = CType(mvarT.Item(numTempo), ArrayList)

        If lisAmes.Count = 0 Then
            lisAmes.Add(Amenaza)
        Else
            Dim Amenaza0 As IAME = lisAmes(0)
            If AmenazasSonCompatibles(Amenaza, Amenaza0) Then
                lisAmes.Add(Amenaza)
            Else
                Throw New Exception(String.Format(My.Resources.Textos.SeHaTratadoAgregarTemporalidad_X_UnaAmenazaNoComp + _
                                                  numTempo.ToString, Amenaza.FileName))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Agrega una lista de aemnazas que forman una temporalidad concreta.
    ''' </summary>
    Sub AgregaTempo(ByVal newTempo As ArrayList)
        If newTempo.Count = 0 Then Exit Sub

        Dim listaVacia As New ArrayList
        Dim indexN As Integer = mvarT.Count + 1
        mvarT.Add(indexN, listaVacia)

        Dim errores As New ArrayList
        For Each ame As IAME In newTempo
            Try
                Me.AgregaAmenaza(indexN, ame)
            Catch ex As Exception
                errores.Add(ex.Message)
            End Try
        Next

        If errores.Count > 0 Then
            mvarT.Remove(indexN)
            Dim cadError As String = My.Resources.Textos.ErroresAgregarTemporalidad_ & vbCrLf
            For Each cadena In errores
                cadError &= cadena.ToString + vbCrLf
            Next
            Throw New Exception(cadError)
        End If
    End Sub

    ''' <summary>
    ''' Indica si dos amenazas pueden formar juntas una misma temporalidad
    ''' </summary>
    Public Shared Function AmenazasSonCompatibles(ByVal Ame1 As WELTEZO.HazardGrid.IAME, ByVal ame2 As WELTEZO.HazardGrid.IAME) As Boolean
        If Ame1.NumScenarios <> ame2.NumScenarios Then
            Return False
        End If

        For i As Integer = 1 To Ame1.NumScenarios
            ' tanto las frecuencias anuales de ocurrencia como los
            ' nombres de los escenarios deben de ser iguales
            If Ame1.Frequency(i) <> ame2.Frequency(i) Then
                Return False
            End If
            If Ame1.ScenarioName(i).Trim <> ame2.ScenarioName(i).Trim Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Devuelve el número de temporalidades que se cargaron
    ''' </summary>
    Public ReadOnly Property NumTempos() As Integer
        Get
            Return mvarT.Count
        End Get
    End Property

    ''' <summary>
    ''' Devuelve un array con las amenazas
    ''' que se usaron para constituir la temporalidad
    ''' pasada como parámetro.
    ''' </summary>
    ReadOnly Property AmenazasEnTemporalidad(ByVal numTempo As Integer) As IAME()

        Get
            If numTempo > 0 And numTempo <= Me.NumTempos Then
                Dim listaAme As ArrayList
                Dim arrayAmes() As IAME

                listaAme = CType(mvarT.Item(numTempo), ArrayList)

                ReDim arrayAmes(listaAme.Count)
                For i As Integer = 1 To listaAme.Count
                    arrayAmes(i) = CType(listaAme(i - 1), IAME)
                Next
                Return arrayAmes
            Else
                Throw New Exception(My.Resources.Textos.AmenazaParaTemporalidadInexistente + _
                                         numTempo.ToString)
            End If

        End Get
    End Property


#Region "operadores sobrecargados"

    ''' <summary>
    ''' Función que hace posible tempo = tempo1 + tempo2
    ''' </summary>
    Public Shared Operator +(ByVal t1 As CTempo, ByVal t2 As CTempo) As CTempo
        Dim numTempos As Integer = t1.NumTempos + t2.NumTempos
        Dim newTempo As New CTempo

        For i = 1 To t1.NumTempos
            Dim listaAmes As ArrayList = t1.mvarT(i)
            newTempo.AgregaTempo(listaAmes)
        Next
        For i = 1 To t2.NumTempos
            Dim listaAmes As ArrayList = t2.mvarT(i)
            newTempo.AgregaTempo(listaAmes)
        Next
        Return newTempo
    End Operator
#End Region

End Class
