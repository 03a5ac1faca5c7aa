Imports WELTEZO.FileTypes

''' <summary>
''' Clase para definir la función de transferencia de un sitio sísmico
''' </summary>
<Serializable(), CLSCompliant(True)> _
Public Class FTSitioSismo : Implements IREfectosSitio

#Region "Parámetros"

    ''' <summary>Periodo de sitio</summary>
    Public Property PeriodoDeSitio() As Double
        Get
            Return Me.mvarTs
        End Get
        Set(ByVal value As Double)
            Me.mvarTs = value
        End Set
    End Property
    Private mvarTs As Double = 0.0#
    ''' <summary>Tipo suelo (1 roca 2 ...)</summary>
    Public Property TipoDeSuelo() As Byte
        Get
            Return Me.mvarSuelo
        End Get
        Set(ByVal value As Byte)
            Me.mvarSuelo = value
        End Set
    End Property
    Private mvarSuelo As Byte = 0
    ''' <summary>Números de periodos</summary>
    Public ReadOnly Property NumPeriodos() As Integer
        Get
            If Me.mvarFT Is Nothing Then Return 0
            ' Counts are the upper bounds of mvarFT itself, not of mvarPeriodos or mvarAcel.
            Return UBound(Me.mvarFT, 3)
        End Get
    End Property
    ''' <summary>Números de niveles de aceleración</summary>
    Public ReadOnly Property NumNiveles() As Integer
        Get
            If Me.mvarFT Is Nothing Then Return 0
            Return UBound(Me.mvarFT, 2)
        End Get
    End Property
    ''' <summary>Números de tipos de sismo considerados</summary>
    Public ReadOnly Property NumTiposSismo() As Integer
        Get
            If Me.mvarFT Is Nothing Then Return 0
            Return UBound(Me.mvarFT, 1)
        End Get
    End Property
    ''' <summary>Valores de los periodos de cálculo</summary>
    Default Public ReadOnly Property Periodo(ByVal index As Integer) As Double
        Get
            ' Valid indices run 1..NumPeriodos; slot 0 exists but is never returned.
            If (index > 0) And (index <= Me.NumPeriodos) Then
                Return Me.mvarPeriodos(index)
            Else
                Throw New IndexOutOfRangeException("From Periodo")
            End If
        End Get
    End Property
    Private mvarPeriodos() As Double
    Private mvarAcel() As Double
    ''' <summary>
    ''' Arrays are sized with ReDim(n), so indices run 0..n and the upper bound equals the number of
    ''' 1-based entries; slot 0 is not used as data.
    ''' </summary>
    Private mvarFT(,,) As Single ' 1 tipo de sismo 2 niveles 3 periodos

    ''' <summary>
    ''' Rellena un valor de la función de transferencia
    ''' </summary>
    Public Sub SetFTValue(ByVal iTipo As Integer, ByVal iNivel As Integer, ByVal iPeriodo As Integer, ByVal z As Double)
        If (iTipo < 1) Or (iTipo > Me.NumTiposSismo) Then Throw New System.IndexOutOfRangeException()
        If (iNivel < 1) Or (iNivel > Me.NumNiveles) Then Throw New System.IndexOutOfRangeException()
        If (iPeriodo < 1) Or (iPeriodo > Me.NumPeriodos) Then Throw New System.IndexOutOfRangeException()
        ' The Double is stored as Single, so only about seven significant digits are kept.
        mvarFT(iTipo, iNivel, iPeriodo) = z
    End Sub
    ''' <summary>
    ''' Recupera un valor de la función de transferencia
    ''' </summary>
    Public Function GetFTValue(ByVal iTipo As Integer, ByVal iNivel As Integer, ByVal iPeriodo As Integer) As Single
        If (iTipo < 1) Or (iTipo > Me.NumTiposSismo) Then Throw New System.IndexOutOfRangeException()
        If (iNivel < 1) Or (iNivel > Me.NumNiveles) Then Throw New System.IndexOutOfRangeException()
        If (iPeriodo < 1) Or (iPeriodo > Me.NumPeriodos) Then Throw New System.IndexOutOfRangeException()
        Return mvarFT(iTipo, iNivel, iPeriodo)
    End Function

    ''' <summary>
    ''' Rellena la función de transferencia con unos (no hay efecto de sitio)
    ''' </summary>
    Public Sub HazUnitaria()
        Dim j, i, k As Integer
        ' Loops start at 0, so the unused slot 0 is set as well.
        For j = 0 To Me.NumPeriodos
            For i = 0 To Me.NumNiveles
                For k = 0 To Me.NumTiposSismo
                    mvarFT(k, i, j) = 1
                Next k
            Next i
        Next j
    End Sub
    ''' <summary>
    ''' Rellena la función de transferencia con ceros (no hay sacudida en superficie)
    ''' </summary>
    Public Sub HazNula()
        Dim j, I, k As Integer
        For j = 0 To Me.NumPeriodos
            For I = 0 To Me.NumNiveles
                For k = 0 To Me.NumTiposSismo
                    mvarFT(k, I, j) = 0
                Next k
            Next I
        Next j
    End Sub
#End Region

#Region "generales"
    ''' <summary>Constructor vacío</summary>
    Public Sub New()
        ' constructor vacío
    End Sub

    ''' <summary>
    ''' Constructor con vectores vacíos
    ''' </summary>
    Public Sub New(ByVal newNumTipos As Integer, ByVal newNumNiveles As Integer, ByVal newNumPeriodos As Integer)
        MyBase.New()
        Me.mvarTs = 0.0
        Me.mvarSuelo = 0
        ' ReDim leaves every cell at 0, the same state HazNula produces.
        ReDim mvarFT(newNumTipos, newNumNiveles, newNumPeriodos)
        ReDim mvarPeriodos(newNumPeriodos)
        ReDim mvarAcel(newNumNiveles)
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="newNumTipos">Número de tipos de sismo</param>
    ''' <param name="newAcel">Vector de niveles de aceleración</param>
    ''' <param name="newPeriods">Vector de periodos</param>
    Public Sub New(ByVal newNumTipos As Integer, ByVal newAcel() As Double, ByVal newPeriods() As Double)
        MyBase.New()
        Me.mvarTs = 0.0
        Me.mvarSuelo = 0
        ' newAcel(0) and newPeriods(0) are copied but never used as a level or period; for example
        ' {0.0, 1.0} gives exactly one level.
        Dim nNiveles As Integer = UBound(newAcel)
        Dim nPeriodos As Integer = UBound(newPeriods)
        ReDim mvarFT(newNumTipos, nNiveles, nPeriodos)
        ReDim mvarPeriodos(nPeriodos)
        ReDim mvarAcel(nNiveles)
        Dim iNumVal As Integer
        For iNumVal = 0 To nPeriodos
            mvarPeriodos(iNumVal) = newPeriods(iNumVal)
        Next
        Dim inum As Integer
        For inum = 0 To nNiveles
            mvarAcel(inum) = newAcel(inum)
        Next
        Me.HazNula()
    End Sub

    ''' <summary>
    ''' Iguala esta clase a un objeto suministrado
    ''' </summary>
    Public Sub Iguala(ByVal ES As FTSitioSismo)
        Me.mvarTs = ES.mvarTs
        Me.mvarSuelo = ES.mvarSuelo
        ' The arrays are reallocated and copied element by element, so later changes to ES do not
        ' reach this object.
        ReDim Me.mvarFT(ES.NumTiposSismo, ES.NumNiveles, ES.NumPeriodos)
        Dim j, I, k As Integer
        For j = 0 To ES.NumPeriodos
            For I = 0 To ES.NumNiveles
                For k = 0 To ES.NumTiposSismo
                    Me.mvarFT(k, I, j) = ES.mvarFT(k, I, j)
                Next k
            Next I
        Next j
        ReDim Me.mvarAcel(ES.NumNiveles)
        For I = 0 To ES.NumNiveles
            Me.mvarAcel(I) = ES.mvarAcel(I)
        Next I
        ReDim Me.mvarPeriodos(ES.NumPeriodos)
        For I = 0 To ES.NumPeriodos
            Me.mvarPeriodos(I) = ES.mvarPeriodos(I)
        Next I
    End Sub
#End Region

    ''' <summary>
    ''' Aporta la amplitud de la FT en un punto
    ''' </summary>
    ''' <param name="JPeriodo">Indice al vector de periodos</param>
    ''' <param name="TipoSismo">0 o vacío para interpolara entre todos</param>
    Public Overloads Function GetAmplitude(Optional ByVal JPeriodo As Integer = 1, Optional ByVal nivelAceleracion As Double = 0.0, Optional ByVal TipoSismo As Integer = 0) As Double Implements IREfectosSitio.GetAmplitude
        Dim i As Integer
        Dim dum, dum1, dum2, x, px As Double
        Dim iTipo1, iTipo2 As Integer
        ' TipoSismo 0 averages all quake types with equal weight; any other value uses only that
        ' type, and an out-of-range type throws from the array access.
        If TipoSismo = 0 Then
            iTipo1 = 1
            iTipo2 = Me.NumTiposSismo
        Else
            iTipo1 = TipoSismo
            iTipo2 = TipoSismo
        End If
        Dim Ina, Ins As Integer
        ' With a single level the acceleration argument has no effect.
        If Me.NumNiveles = 1 Then
            Ina = 1
            Ins = 1
        Else
            ' Assumes mvarAcel is ascending. Below the first or above the last level the end value
            ' is used, with no extrapolation.
            Select Case nivelAceleracion
                Case Is <= Me.mvarAcel(1)
                    Ina = 1
                    Ins = 1
                Case Is >= Me.mvarAcel(NumNiveles)
                    Ina = NumNiveles
                    Ins = NumNiveles
                Case Else
                    For i = 1 To NumNiveles - 1
                        If nivelAceleracion > Me.mvarAcel(i) And nivelAceleracion <= Me.mvarAcel(i + 1) Then
                            Ina = i
                            Ins = Ina + 1
                            Exit For
                        End If
                    Next i
            End Select
        End If
        If Ina = Ins Then ' caso de estar en un nodo sin interpolar
            dum = 0
            For i = iTipo1 To iTipo2
                ' JPeriodo is used directly as the third array index, with no interpolation in
                ' period.
                dum = dum + Me.mvarFT(i, Ins, JPeriodo)
            Next i
            Return dum / (iTipo2 - iTipo1 + 1)
        Else
            ' Linear in acceleration: levels 0.1 and 0.3 with nivelAceleracion 0.15 give px =
            ' 0.25, so the result is 0.75 of the lower value plus 0.25 of the upper.
            px = (nivelAceleracion - Me.mvarAcel(Ina)) / (Me.mvarAcel(Ins) - Me.mvarAcel(Ina))
            x = 1 - px
            dum = 0
            For i = iTipo1 To iTipo2
                dum1 = Me.mvarFT(i, Ina, JPeriodo)
                dum2 = Me.mvarFT(i, Ins, JPeriodo)
                dum = dum + x * dum1 + px * dum2
            Next i
            Return dum / (iTipo2 - iTipo1 + 1)
        End If
    End Function

    ''' <summary>
    ''' Calcula la función de transferencia
    ''' </summary>
    ''' <param name="Suelo">1 roca, 2 suelo blando, 3 duro</param>
    ''' <param name="Testr">Vector de periodos</param>
    ''' <returns>La función de transferencia</returns>
    Public Shared Function FTFuera(ByVal Suelo As Byte, ByVal Testr As Double()) As FTSitioSismo
        ' This array's upper bound is 1, so the curve has one quake type and one level, and
        ' acceleration does not change the result; Testr(0) is not used as a period.
        Dim NumNiveles As Double() = {0.0, 1.0}
        Dim ES As New FTSitioSismo(1, NumNiveles, Testr)
        ' Suelo values outside 0 to 4 keep the zeros from the constructor, which the clipping
        ' below turns into 1 while TipoDeSuelo stays 0.
        Select Case Suelo
            Case 1 ' roca
                ES.HazUnitaria()
                ES.mvarSuelo = 1
            Case 2
                Dim j, I, k As Integer
                For j = 1 To ES.NumPeriodos
                    For I = 1 To ES.NumNiveles
                        For k = 1 To ES.NumTiposSismo
                            ' Ratio of two rational functions of the period; at T = 0 every factor
                            ' is 1, so the value is 1.
                            ES.mvarFT(k, I, j) = (1 + 23 * ES.mvarPeriodos(j) ^ 1.8) / (1 + 22 * ES.mvarPeriodos(j) ^ 3.35) _
                                               / ((1 + 25 * ES.mvarPeriodos(j) ^ 1.5) / (1 + 35 * ES.mvarPeriodos(j) ^ 2.94))
                        Next k
                    Next I
                Next j
                ES.mvarSuelo = 2
            Case 0, 3, 4 ' suelo duro 3 (0 y 4 también)
                Dim j, I, k As Integer
                For j = 1 To ES.NumPeriodos
                    For I = 1 To ES.NumNiveles
                        For k = 1 To ES.NumTiposSismo
                            ' At T = 0 this gives 0.9, which the clipping below raises to 1.
                            ES.mvarFT(k, I, j) = (0.9 + 8.6 * ES.mvarPeriodos(j) ^ 1.2) / (1 + 5 * ES.mvarPeriodos(j) ^ 2.8) _
                                               / ((1 + 25 * ES.mvarPeriodos(j) ^ 1.5) / (1 + 35 * ES.mvarPeriodos(j) ^ 2.94))
                        Next k
                    Next I
                    ES.mvarSuelo = 3
                Next j
        End Select

        ' recorto las variaciones inferiores a 1
        Dim jper, jniv, jtipo As Integer
        ' After this pass every value is at least 1, so these curves never reduce the shaking.
        For jper = 1 To ES.NumPeriodos
            For jniv = 1 To ES.NumNiveles
                For jtipo = 1 To ES.NumTiposSismo
                    If ES.mvarFT(jtipo, jniv, jper) < 1 Then ES.mvarFT(jtipo, jniv, jper) = 1
                Next
            Next
        Next

        Return ES
    End Function

    ''' <summary>
    ''' Período de los datos (para lectura/escritura en Xml)
    ''' </summary>
    Public Property PeriodosXml() As Double()
        Get
            ' Returns the stored array itself, so changes made by the caller alter this object;
            ' the setter copies instead.
            Return mvarPeriodos
        End Get
        Set(ByVal value As Double())
            ' Setting this does not resize mvarFT, so NumPeriodos still reflects the old shape.
            ReDim mvarPeriodos(UBound(value))
            For i As Integer = 0 To UBound(value)
                mvarPeriodos(i) = value(i)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Niveles de la FT (para lectura/escritura en Xml)
    ''' </summary>
    Public Property NivelesXml() As Double()
        Get
            Return mvarAcel
        End Get
        Set(ByVal value As Double())
            ReDim mvarAcel(UBound(value))
            For i As Integer = 0 To UBound(value)
                mvarAcel(i) = value(i)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Valores de la FT (para lectura/escritura en Xml)
    ''' </summary>
    Public Property CurvasAmplificacion As List(Of FTSimple)
        Get
            ' One entry per quake type and level; Amplificacion(0) stays 0 and the values are
            ' widened from Single.
            Dim retour As New List(Of FTSimple)
            For iTipo As Integer = 1 To Me.NumTiposSismo
                For iNivel As Integer = 1 To Me.NumNiveles
                    Dim value As New FTSimple
                    value.IDTipoSismo = iTipo
                    value.IDNivelAceleracion = iNivel
                    ReDim value.Amplificacion(Me.NumPeriodos)
                    For i As Integer = 1 To Me.NumPeriodos
                        value.Amplificacion(i) = mvarFT(iTipo, iNivel, i)
                    Next
                    retour.Add(value)
                Next
            Next
            Return retour
        End Get
        Set(ByVal value As List(Of FTSimple))

            ' The number of quake types comes from the largest IDTipoSismo, but level and period
            ' counts are kept from the current mvarFT, or taken from the level and period arrays
            ' when mvarFT is not yet allocated. An empty list leaves no quake types and raises
            ' nothing.
            Dim newNumNiveles As Integer = Me.NumNiveles
            Dim newNumPeriodos As Integer = Me.NumPeriodos
            If mvarFT Is Nothing Then
                If mvarAcel IsNot Nothing Then newNumNiveles = UBound(mvarAcel)
                If mvarPeriodos IsNot Nothing Then newNumPeriodos = UBound(mvarPeriodos)
            End If
            Dim newNumTipos = 0
            For Each fimple In value
                newNumTipos = Math.Max(newNumTipos, fimple.IDTipoSismo)
            Next

            ' ReDim without Preserve discards every previous value.
            ReDim mvarFT(newNumTipos, newNumNiveles, newNumPeriodos)

            ' compruebo que es coherente
            Dim tFTcomprobada(newNumTipos, Me.NumNiveles, Me.NumPeriodos) As Boolean
            For iTipo As Integer = 1 To Me.NumTiposSismo
                For iNivel As Integer = 1 To Me.NumNiveles
                    For iPeriodo As Integer = 1 To Me.NumPeriodos
                        tFTcomprobada(iTipo, iNivel, iPeriodo) = False
                    Next
                Next
            Next

            For Each fimple In value
                ' Entries beyond the current counts are skipped, extra periods are dropped, and a
                ' later duplicate overwrites an earlier one.
                If fimple.IDNivelAceleracion <= Me.NumNiveles And fimple.IDTipoSismo <= Me.NumTiposSismo Then
                    For i As Integer = 1 To fimple.NumPeriodos
                        If i <= Me.NumPeriodos Then
                            mvarFT(fimple.IDTipoSismo, fimple.IDNivelAceleracion, i) = fimple.Amplificacion(i)
                            tFTcomprobada(fimple.IDTipoSismo, fimple.IDNivelAceleracion, i) = True
                        End If
                    Next
                End If
            Next

            ' Every type, level and period cell must be covered by some entry; otherwise this
            ' throws after mvarFT has already been replaced.
            For iTipo As Integer = 1 To Me.NumTiposSismo
                For iNivel As Integer = 1 To Me.NumNiveles
                    For iPeriodo As Integer = 1 To Me.NumPeriodos
                        If Not tFTcomprobada(iTipo, iNivel, iPeriodo) Then
                            Throw New Exception(My.Resources.Texto.FaltanElementosParaFT)
                        End If
                    Next
                Next
            Next
        End Set
    End Property

End Class

''' <summary>
''' Clase auxiliar útil
''' </summary>
<Serializable()> _
<CLSCompliant(True)> _
Public Class FTSimple
    Public IDTipoSismo As Integer = 1
    Public IDNivelAceleracion As Integer = 1
    Public Amplificacion As Double()
    ''' <summary>Número de períodos</summary>
    Public ReadOnly Property NumPeriodos() As Integer
        Get
            If Amplificacion Is Nothing Then Return 0
            ' Amplificacion is 1-based like the transfer function arrays; slot 0 is not counted.
            Return UBound(Amplificacion)
        End Get
    End Property
End Class
