Namespace NewAttenuation.Parameters

    ''' <summary>
    ''' Data type of a primitive parameter. Its name (ToString) is how callers tell the types apart.
    ''' </summary>
    Public Enum TipoParametro
        TInteger = 0
        TDouble = 1
        TString = 2
    End Enum

    ''' <summary>
    ''' A named value of an attenuation model or of an input field. Value gives the default until a
    ''' value is assigned; hasBeenSet tells whether one was.
    ''' </summary>
    <CLSCompliant(True)> Public Interface IParameter
        ReadOnly Property Name As String
        Property Value As Object
        ReadOnly Property hasBeenSet As Boolean
        Function getParameterClass() As IParameterClass
    End Interface

    ''' <summary>
    ''' The kind of a parameter and what it admits: options for the enumerated ones, limits for
    ''' numbers and dates.
    ''' </summary>
    <CLSCompliant(True)> Public Interface IParameterClass
        Function isPrimitive() As Boolean
        Function isBoolean() As Boolean
        Function isDate() As Boolean
        Function isEnumerated() As Boolean
        Function isStrEnumerated() As Boolean
        Function isFile() As Boolean
        Function getOptions() As Hashtable
        Function getLowerLimit() As Object
        Function getUpperLimit() As Object
    End Interface

    ''' <summary>
    ''' What every kind of parameter shares: the name, the value (or the default) and whether a
    ''' value has been assigned. Each kind answers True to its own is... question.
    ''' </summary>
    <Serializable()> <CLSCompliant(True)> Public MustInherit Class ParGeneral
        Implements IParameter, IParameterClass

        Private mvarName As String
        Private mvarValue As Object
        Private mvarHasBeenSet As Boolean

        ''' <summary>
        ''' The default is stored as the current value without marking it as set, so hasBeenSet
        ''' stays False until the Value setter runs.
        ''' </summary>
        Protected Sub New(ByVal Nombre As String, ByVal PorDefecto As Object)
            mvarName = Nombre
            mvarValue = PorDefecto
        End Sub

        ''' <summary>
        ''' Copies name, value and the set flag, so the new parameter reports the same state as the
        ''' old one. The value object itself is shared, not cloned.
        ''' </summary>
        Protected Sub New(ByVal Viejo As ParGeneral)
            mvarName = Viejo.mvarName
            mvarValue = Viejo.mvarValue
            mvarHasBeenSet = Viejo.mvarHasBeenSet
        End Sub

        Public ReadOnly Property Name As String Implements IParameter.Name
            Get
                Return mvarName
            End Get
        End Property

        Public Property Value As Object Implements IParameter.Value
            Get
                Return mvarValue
            End Get
            Set(ByVal value As Object)
                mvarValue = value
                mvarHasBeenSet = True
            End Set
        End Property

        Public ReadOnly Property hasBeenSet As Boolean Implements IParameter.hasBeenSet
            Get
                Return mvarHasBeenSet
            End Get
        End Property

        ''' <summary>
        ''' The parameter is its own class description, so the is… answers, options and limits come
        ''' from this instance's overrides.
        ''' </summary>
        Public Function getParameterClass() As IParameterClass Implements IParameter.getParameterClass
            Return Me
        End Function

        ''' <summary>
        ''' Every is… question answers False here; each subclass overrides exactly the one that
        ''' names its kind, so at most one answers True.
        ''' </summary>
        Public Overridable Function isPrimitive() As Boolean Implements IParameterClass.isPrimitive
            Return False
        End Function
        Public Overridable Function isBoolean() As Boolean Implements IParameterClass.isBoolean
            Return False
        End Function
        Public Overridable Function isDate() As Boolean Implements IParameterClass.isDate
            Return False
        End Function
        Public Overridable Function isEnumerated() As Boolean Implements IParameterClass.isEnumerated
            Return False
        End Function
        Public Overridable Function isStrEnumerated() As Boolean Implements IParameterClass.isStrEnumerated
            Return False
        End Function
        Public Overridable Function isFile() As Boolean Implements IParameterClass.isFile
            Return False
        End Function
        ''' <summary>
        ''' Kinds without options or limits return Nothing; callers must check for it before using
        ''' the result.
        ''' </summary>
        Public Overridable Function getOptions() As Hashtable Implements IParameterClass.getOptions
            Return Nothing
        End Function
        Public Overridable Function getLowerLimit() As Object Implements IParameterClass.getLowerLimit
            Return Nothing
        End Function
        Public Overridable Function getUpperLimit() As Object Implements IParameterClass.getUpperLimit
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' An integer, real or text value with limits (the limits mean nothing for text).
    ''' </summary>
    <Serializable()> <CLSCompliant(True)> Public Class ParPrimitive
        Inherits ParGeneral
        ''' <summary>
        ''' The limits are kept as Double for both integer and real parameters, so getLowerLimit and
        ''' getUpperLimit return a boxed Double even for TInteger.
        ''' </summary>
        Private mvarTipo As TipoParametro
        Private mvarInferior As Double
        Private mvarSuperior As Double

        Public Sub New(ByVal Nombre As String, ByVal Tipo As TipoParametro, ByVal Inferior As Double, ByVal Superior As Double)
            ' With no default, AlTipo returns Nothing and the value stays Nothing until one is
            ' assigned.
            Me.New(Nombre, Tipo, Nothing, Inferior, Superior)
        End Sub

        ''' <summary>
        ''' PorDefecto is converted to the parameter's type.
        ''' </summary>
        Public Sub New(ByVal Nombre As String, ByVal Tipo As TipoParametro, ByVal PorDefecto As Object, ByVal Inferior As Double, ByVal Superior As Double)
            ' The default is converted before the base stores it, so Value holds an Integer,
            ' Double or String that matches Tipo. Values assigned later through Value are stored
            ' as given, without conversion.
            MyBase.New(Nombre, AlTipo(Tipo, PorDefecto))
            mvarTipo = Tipo
            mvarInferior = Inferior
            mvarSuperior = Superior
        End Sub

        Public Sub New(ByVal Viejo As ParPrimitive)
            MyBase.New(Viejo)
            mvarTipo = Viejo.mvarTipo
            mvarInferior = Viejo.mvarInferior
            mvarSuperior = Viejo.mvarSuperior
        End Sub

        ''' <summary>
        ''' Conversion uses Visual Basic's rules. CInt rounds half to even, so 2.5 gives 2 and 3.5
        ''' gives 4. A string that is not a number makes CInt or CDbl throw InvalidCastException.
        ''' CStr of a number uses the current culture. Nothing passes through unconverted.
        ''' </summary>
        Private Shared Function AlTipo(ByVal Tipo As TipoParametro, ByVal Valor As Object) As Object
            If Valor Is Nothing Then Return Nothing
            Select Case Tipo
                Case TipoParametro.TInteger
                    Return CInt(Valor)
                Case TipoParametro.TDouble
                    Return CDbl(Valor)
                ' TString and any value not in the enum both end up as text.
                Case Else
                    Return CStr(Valor)
            End Select
        End Function

        Public ReadOnly Property ParameterType As TipoParametro
            Get
                Return mvarTipo
            End Get
        End Property

        Public Overrides Function isPrimitive() As Boolean
            Return True
        End Function
        ''' <summary>
        ''' The limits are only reported here. Nothing in this class checks an assigned Value
        ''' against them.
        ''' </summary>
        Public Overrides Function getLowerLimit() As Object
            Return mvarInferior
        End Function
        Public Overrides Function getUpperLimit() As Object
            Return mvarSuperior
        End Function
    End Class

    ''' <summary>
    ''' A parameter whose value is one of the keys of a table of options (key → description). The
    ''' table is copied.
    ''' </summary>
    <Serializable()> <CLSCompliant(True)> Public MustInherit Class ParConOpciones
        Inherits ParGeneral
        Private mvarOpciones As Hashtable

        ''' <summary>
        ''' The options are copied into a new Hashtable. Later changes to the caller's table do not
        ''' reach this parameter. Passing Nothing makes the Hashtable constructor throw
        ''' ArgumentNullException.
        ''' </summary>
        Protected Sub New(ByVal Nombre As String, ByVal Opciones As Hashtable, ByVal PorDefecto As Object)
            MyBase.New(Nombre, PorDefecto)
            mvarOpciones = New Hashtable(Opciones)
        End Sub

        Protected Sub New(ByVal Viejo As ParConOpciones)
            MyBase.New(Viejo)
            ' The copy gets its own table, so adding or removing options on one parameter leaves
            ' the other unchanged. The keys and descriptions themselves are shared.
            mvarOpciones = New Hashtable(Viejo.mvarOpciones)
        End Sub

        ''' <summary>
        ''' This returns the internal table itself, so a caller who edits it changes this
        ''' parameter's options.
        ''' </summary>
        Public Overrides Function getOptions() As Hashtable
            Return mvarOpciones
        End Function
    End Class

    ''' <summary>One of the integer keys of a table of options.</summary>
    <Serializable()> <CLSCompliant(True)> Public Class ParEnumerated
        Inherits ParConOpciones

        Public Sub New(ByVal Nombre As String, ByVal Opciones As Hashtable)
            ' Without a default, the value is Nothing until one is assigned. Nothing checks that
            ' the default or an assigned value is a key of the table.
            MyBase.New(Nombre, Opciones, Nothing)
        End Sub

        Public Sub New(ByVal Nombre As String, ByVal Opciones As Hashtable, ByVal PorDefecto As Integer)
            MyBase.New(Nombre, Opciones, PorDefecto)
        End Sub

        Public Sub New(ByVal Viejo As ParEnumerated)
            MyBase.New(Viejo)
        End Sub

        Public Overrides Function isEnumerated() As Boolean
            Return True
        End Function
    End Class

    ''' <summary>One of the text keys of a table of options.</summary>
    <Serializable()> <CLSCompliant(True)> Public Class ParStrEnumerated
        Inherits ParConOpciones

        Public Sub New(ByVal Nombre As String, ByVal Opciones As Hashtable)
            MyBase.New(Nombre, Opciones, Nothing)
        End Sub

        Public Sub New(ByVal Nombre As String, ByVal Opciones As Hashtable, ByVal PorDefecto As String)
            MyBase.New(Nombre, Opciones, PorDefecto)
        End Sub

        Public Sub New(ByVal Viejo As ParStrEnumerated)
            MyBase.New(Viejo)
        End Sub

        Public Overrides Function isStrEnumerated() As Boolean
            Return True
        End Function
    End Class

    <Serializable()> <CLSCompliant(True)> Public Class ParBoolean
        Inherits ParGeneral

        Public Sub New(ByVal Nombre As String)
            ' Value stays Nothing, not False, until a value is assigned.
            MyBase.New(Nombre, Nothing)
        End Sub

        Public Sub New(ByVal Nombre As String, ByVal PorDefecto As Boolean)
            MyBase.New(Nombre, PorDefecto)
        End Sub

        Public Sub New(ByVal Viejo As ParBoolean)
            MyBase.New(Viejo)
        End Sub

        Public Overrides Function isBoolean() As Boolean
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A date between two limits.
    ''' </summary>
    <Serializable()> <CLSCompliant(True)> Public Class ParDate
        Inherits ParGeneral
        Private mvarInferior As Date
        Private mvarSuperior As Date

        Public Sub New(ByVal Nombre As String, ByVal Inferior As Date, ByVal Superior As Date)
            ' Passing Nothing as Object leaves the value Nothing, not Date.MinValue, until one is
            ' assigned.
            MyBase.New(Nombre, Nothing)
            mvarInferior = Inferior
            mvarSuperior = Superior
        End Sub

        Public Sub New(ByVal Nombre As String, ByVal PorDefecto As Date, ByVal Inferior As Date, ByVal Superior As Date)
            MyBase.New(Nombre, PorDefecto)
            mvarInferior = Inferior
            mvarSuperior = Superior
        End Sub

        Public Sub New(ByVal Viejo As ParDate)
            MyBase.New(Viejo)
            mvarInferior = Viejo.mvarInferior
            mvarSuperior = Viejo.mvarSuperior
        End Sub

        Public Overrides Function isDate() As Boolean
            Return True
        End Function
        ''' <summary>
        ''' The limits come back as boxed Date values, unlike ParPrimitive's Doubles; callers must
        ''' check isDate before comparing.
        ''' </summary>
        Public Overrides Function getLowerLimit() As Object
            Return mvarInferior
        End Function
        Public Overrides Function getUpperLimit() As Object
            Return mvarSuperior
        End Function
    End Class

    ''' <summary>
    ''' The name of a file. The patterns (such as "*.atn") tell a file dialog which files it may name.
    ''' </summary>
    <Serializable()> <CLSCompliant(True)> Public Class ParFile
        Inherits ParGeneral

        ''' <summary>
        ''' The file name is the default value. The patterns are not stored, so a copy made with the
        ''' copy constructor has none.
        ''' </summary>
        Public Sub New(ByVal Nombre As String, ByVal Archivo As String, ByVal Patrones As ArrayList)
            MyBase.New(Nombre, Archivo)
        End Sub

        Public Sub New(ByVal Viejo As ParFile)
            MyBase.New(Viejo)
        End Sub

        Public Overrides Function isFile() As Boolean
            Return True
        End Function
    End Class

End Namespace
