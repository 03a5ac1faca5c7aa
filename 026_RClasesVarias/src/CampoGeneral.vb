' Describes fields in two ways. CampoGeneralDBF pairs a DBF column layout (name, type code,
' length, decimals) with an ordering number. CampoGeneralAccess holds its own copy of an
' IParameter together with which policy types require it, its section, its group and any matching
' TipoAmenaza. A CampoGeneralAccess is built from a parameter and a requirement text, then read
' through Value, which goes straight to the copied parameter. Other properties tell a form what
' options to offer, whether a combo box fits and whether the field is shown.
Imports WELTEZO.HazardGrid
Imports WELTEZO.Seguro
Imports Crisis2008.NewAttenuation.Parameters
Imports WELTEZO.CopiaProfunda

''' <summary>
''' The constructor stores the public fields exactly as given; no length or type code is checked
''' here.
''' </summary>
Public Class CampoGeneralDBF
    Public Nombre As String
    Public Tipo As Char
    Public Length As Byte
    Public DecCount As Byte
    Public clase As String
    Public metodo As String
    Public orden As Integer
    Public Sub New(ByVal n As String, ByVal t As Char, ByVal l As Byte, ByVal d As Byte, ByVal c As String, ByVal m As String, ByVal miOrden As Integer)
        Me.Nombre = n
        Me.Tipo = t
        Me.Length = l
        Me.DecCount = d
        Me.clase = c
        Me.metodo = m
        Me.orden = miOrden
    End Sub

    ''' <summary>
    ''' Builds a new DBFFieldDescriptor from the current field values on every read, so later
    ''' changes to Nombre, Tipo, Length or DecCount appear in the next descriptor; clase, metodo and
    ''' orden are not passed on.
    ''' </summary>
    Public ReadOnly Property Campo As WELTEZO.FileTypes.DBFFieldDescriptor
        Get
            Return New WELTEZO.FileTypes.DBFFieldDescriptor(Me.Nombre, Me.Tipo, Me.Length, Me.DecCount)
        End Get
    End Property
End Class

''' <summary>
''' The four mvarObligatorio flags start False and are set only in the constructors; whether the
''' field is required for a given policy type is read through the default property EsObligatorio.
''' </summary>
<System.Serializable()> <System.CLSCompliant(True)> Public Class CampoGeneralAccess
    Private mvarObligatorioSiempre As Boolean = False
    Private mvarObligatorioIndep As Boolean = False
    Private mvarObligatorioSemi As Boolean = False
    Private mvarObligatorioAgru As Boolean = False
    Private mvarSeccion As String
    Private mvarParametro As IParameter

    Private mvarGrupo As String = ""
    Private mvarTipoAmenaza As TipoAmenaza
    Private mvarOrden As Integer
    ''' <summary>
    ''' These shared, writable values hold the smallest Integer and Single, and a change made
    ''' through one caller is seen by all of them.
    ''' </summary>
    Public Shared EnteroNulo As Integer = Integer.MinValue
    Public Shared SimpleNulo As Single = Single.MinValue

    Public Sub New(ByVal Obligatorio As String, ByVal Seccion As String, ByVal Oldpar As IParameter, ByVal grupo As String)


        ' Matching is exact and case-sensitive. "SIEMPRE" requires the field for every policy type
        ' and "NUNCA" sets nothing. Any other text is searched for substrings, so "INDEP/SEMI"
        ' sets both the independent and semi-grouped flags, while lowercase "siempre" sets none.
        Select Case Obligatorio
            Case "SIEMPRE"
                Me.mvarObligatorioSiempre = True
            Case "NUNCA"

            Case Else
                If Obligatorio.Contains("INDEP") Then Me.mvarObligatorioIndep = True
                If Obligatorio.Contains("SEMI") Then Me.mvarObligatorioSemi = True
                If Obligatorio.Contains("AGRUP") Then Me.mvarObligatorioAgru = True
        End Select
        Me.mvarSeccion = Seccion.Trim()

        ' The parameter is copied through the copy constructor of its concrete type, chosen by the
        ' first type flag that is true; if no flag is true, mvarParametro stays Nothing.
        Dim paramclass As IParameterClass = CType(Oldpar, IParameterClass)

        If paramclass.isPrimitive = True Then
            Dim oldP = CType(Oldpar, ParPrimitive)
            Me.mvarParametro = New ParPrimitive(oldP)
        ElseIf paramclass.isBoolean = True Then
            Dim oldP = CType(Oldpar, ParBoolean)
            Me.mvarParametro = New ParBoolean(oldP)
        ElseIf paramclass.isDate = True Then
            Dim oldP = CType(Oldpar, ParDate)
            Me.mvarParametro = New ParDate(oldP)
        ElseIf paramclass.isEnumerated = True Then
            Dim oldP = CType(Oldpar, ParEnumerated)
            Me.mvarParametro = New ParEnumerated(oldP)
        ElseIf paramclass.isFile = True Then
            Dim oldP = CType(Oldpar, ParFile)
            Me.mvarParametro = New ParFile(oldP)
        ElseIf paramclass.isStrEnumerated = True Then
            Dim oldP = CType(Oldpar, ParStrEnumerated)
            Me.mvarParametro = New ParStrEnumerated(oldP)
        End If

        Me.mvarGrupo = grupo

        ' Zero means no hazard class; respondeCBox treats any other value as a class match.
        Me.mvarTipoAmenaza = 0

        Dim nombreMayusculas As String = Oldpar.Name.ToUpper

        ' A parameter name containing CLASE is mapped to a hazard type: CLASE_ is removed and the
        ' rest is compared with each TipoAmenaza name in upper case, so "clase_xyz" becomes "XYZ"
        ' and matches a member named Xyz. With no match the class stays 0.
        If nombreMayusculas.Contains("CLASE") Then
            Dim nombreClase As String = nombreMayusculas.Replace("CLASE_", "")
            Dim miTipoAmenaza As TipoAmenaza

            For Each miTipoAmenaza In [Enum].GetValues(GetType(TipoAmenaza))
                If nombreClase = miTipoAmenaza.ToString.ToUpper Then
                    Me.mvarTipoAmenaza = miTipoAmenaza
                    Exit For
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Delegates the copy to CopiaProfunda.SuperClon, typed as CampoGeneralAccess.
    ''' </summary>
    Public Function SuperClon() As CampoGeneralAccess

        Return CopiaProfunda.SuperClon(Of CampoGeneralAccess)(Me)


    End Function


    ''' <summary>
    ''' Copy constructor: the flags, section, group and hazard class are copied, and the parameter
    ''' is re-created through its type's copy constructor, so the two instances hold different
    ''' parameter objects. Orden is not copied and stays 0 until it is set.
    ''' </summary>
    Public Sub New(ByVal oldCga As CampoGeneralAccess, ByVal caca As String)
        Me.mvarObligatorioSiempre = oldCga.mvarObligatorioSiempre
        Me.mvarObligatorioIndep = oldCga.mvarObligatorioIndep
        Me.mvarObligatorioSemi = oldCga.mvarObligatorioSemi
        Me.mvarObligatorioAgru = oldCga.mvarObligatorioAgru
        Me.mvarSeccion = oldCga.mvarSeccion
        Me.mvarGrupo = oldCga.mvarGrupo
        Me.mvarTipoAmenaza = oldCga.mvarTipoAmenaza

        Dim paramclass As IParameterClass = CType(oldCga.mvarParametro, IParameterClass)

        If paramclass.isPrimitive = True Then
            Dim oldP = CType(oldCga.mvarParametro, ParPrimitive)
            Me.mvarParametro = New ParPrimitive(oldP)
        ElseIf paramclass.isBoolean = True Then
            Dim oldP = CType(oldCga.mvarParametro, ParBoolean)
            Me.mvarParametro = New ParBoolean(oldP)
        ElseIf paramclass.isDate = True Then
            Dim oldP = CType(oldCga.mvarParametro, ParDate)
            Me.mvarParametro = New ParDate(oldP)
        ElseIf paramclass.isEnumerated = True Then
            Dim oldP = CType(oldCga.mvarParametro, ParEnumerated)
            Me.mvarParametro = New ParEnumerated(oldP)
        ElseIf paramclass.isFile = True Then
            Dim oldP = CType(oldCga.mvarParametro, ParFile)
            Me.mvarParametro = New ParFile(oldP)
        ElseIf paramclass.isStrEnumerated = True Then
            Dim oldP = CType(oldCga.mvarParametro, ParStrEnumerated)
            Me.mvarParametro = New ParStrEnumerated(oldP)
        End If

    End Sub

    ''' <summary>
    ''' Reads and writes pass straight to the parameter copy made in the constructor, not to the
    ''' IParameter that was given to it.
    ''' </summary>
    Public Property Value() As Object
        Get
            Return Me.mvarParametro.Value
        End Get
        Set(ByVal Value As Object)

            Me.mvarParametro.Value = Value

        End Set
    End Property

    Public ReadOnly Property ClaseVulnerabilidad() As TipoAmenaza
        Get
            Return Me.mvarTipoAmenaza
        End Get
    End Property

    Public ReadOnly Property Grupo() As String
        Get
            Return Me.mvarGrupo
        End Get

    End Property

    Public ReadOnly Property NombreCampo() As String
        Get
            Return (Me.mvarParametro.Name)
        End Get
    End Property

    ''' <summary>
    ''' Default property indexed by policy type. SIEMPRE gives True for any type; otherwise only the
    ''' flag for the requested type counts, so a field built with "SEMI" returns True for
    ''' semiagrupada and False for independiente.
    ''' </summary>
    Default Public ReadOnly Property EsObligatorio(ByVal tipo As WELTEZO.Seguro.TiposPoliza) As Boolean
        Get
            If Me.EsObligatorioSiempre Then
                Return True
            ElseIf Me.EsObligatorioIndep And tipo = WELTEZO.Seguro.TiposPoliza.independiente Then
                Return True
            ElseIf Me.EsObligatorioSemi And tipo = WELTEZO.Seguro.TiposPoliza.semiagrupada Then
                Return True
            ElseIf Me.EsObligatorioAgru And tipo = WELTEZO.Seguro.TiposPoliza.agrupables Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    Public ReadOnly Property EsObligatorioSiempre() As Boolean
        Get
            Return Me.mvarObligatorioSiempre
        End Get
    End Property

    Public ReadOnly Property EsObligatorioIndep() As Boolean
        Get
            Return Me.mvarObligatorioIndep
        End Get
    End Property

    Public ReadOnly Property EsObligatorioAgru() As Boolean
        Get
            Return Me.mvarObligatorioAgru
        End Get
    End Property

    Public ReadOnly Property EsObligatorioSemi() As Boolean
        Get
            Return Me.mvarObligatorioSemi
        End Get
    End Property

    Public ReadOnly Property hasBeenSet() As Boolean
        Get
            Return Me.mvarParametro.hasBeenSet
        End Get
    End Property

    Public ReadOnly Property Seccion() As String
        Get
            Return Me.mvarSeccion
        End Get
    End Property

    ''' <summary>
    ''' For primitive parameters this gives the name of the primitive's TipoParametro value; for
    ''' every other kind it gives the parameter class's ToString.
    ''' </summary>
    Public ReadOnly Property TipoParametro() As String
        Get
            Dim paramclass As IParameterClass = Me.mvarParametro.getParameterClass

            If paramclass.isPrimitive Then
                Dim primitivo = CType(paramclass, ParPrimitive)
                Return primitivo.ParameterType.ToString
            Else
                Return paramclass.ToString
            End If
        End Get
    End Property

    ''' <summary>
    ''' Lists what a user may enter: option keys for both enumerated kinds, True and False for
    ''' booleans, and one text with the lower and upper limits for dates, doubles and integers.
    ''' Strings and other primitive types get an empty list. File parameters pass every branch and
    ''' get Nothing.
    ''' </summary>
    Public ReadOnly Property Opciones() As ICollection
        Get
            Dim paramclass As IParameterClass = CType(Me.mvarParametro, IParameterClass)

            If paramclass.isEnumerated Or paramclass.isStrEnumerated Then
                Return paramclass.getOptions.Keys
            ElseIf paramclass.isBoolean Then
                Dim lista = New ArrayList
                lista.Add("True")
                lista.Add("False")
                Return lista
            ElseIf paramclass.isDate Then
                Dim lista = New ArrayList
                lista.Add(My.Resources.Textos.ValoresPosibles_ + (paramclass.getLowerLimit).ToString + " - " + (paramclass.getUpperLimit).ToString)
                Return lista
            End If

            If paramclass.isPrimitive Then
                Dim primitivo = CType(paramclass, ParPrimitive)
                Select Case primitivo.ParameterType
                    Case Crisis2008.NewAttenuation.Parameters.TipoParametro.TString
                        Return New ArrayList
                    Case Crisis2008.NewAttenuation.Parameters.TipoParametro.TDouble
                        Dim lista = New ArrayList
                        lista.Add(My.Resources.Textos.ValoresPosibles_ + (paramclass.getLowerLimit).ToString + " - " + (paramclass.getUpperLimit).ToString)
                        Return lista
                    Case Crisis2008.NewAttenuation.Parameters.TipoParametro.TInteger
                        Dim lista = New ArrayList
                        ' Each limit goes through ToString and then CInt, so it is shown rounded
                        ' to a whole number; a limit of 7.6 appears as 8.
                        lista.Add(My.Resources.Textos.ValoresPosibles_ + CInt((paramclass.getLowerLimit).ToString).ToString + " - " + CInt((paramclass.getUpperLimit).ToString).ToString)
                        Return lista
                    Case Else
                        Return New ArrayList
                End Select

            End If


            Return Nothing
        End Get

    End Property

    ''' <summary>
    ''' True when the field has a fixed set of choices (either enumerated kind, or boolean) or when
    ''' its name matched a hazard class in the constructor.
    ''' </summary>
    Public ReadOnly Property respondeCBox() As Boolean
        Get
            Dim paramclass As IParameterClass = CType(Me.mvarParametro, IParameterClass)

            If paramclass.isEnumerated Or paramclass.isStrEnumerated Or paramclass.isBoolean Then
                Return True
            ElseIf Me.ClaseVulnerabilidad <> 0 Then
                Return True
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Compares the trimmed section exactly, so fields in the FINANCIEROS, BI, CONT, CONV and LUC
    ''' sections are hidden; any other section, including lowercase forms of these, is shown.
    ''' </summary>
    Public ReadOnly Property Visualizar() As Boolean
        Get
            Select Case Me.mvarSeccion
                Case "FINANCIEROS", "BI", "CONT", "CONV", "LUC"
                    Return False
                Case Else
                    Return True

            End Select

        End Get
    End Property

    Public Property Orden() As Integer
        Get
            Return Me.mvarOrden
        End Get
        Set(ByVal value As Integer)
            Me.mvarOrden = value
        End Set


    End Property

End Class
