''' <summary>
''' Plain data holder that pairs an integer ID with two strings, Nombre and Modelo, each exposed
''' through a read-write property over its own private field, with no checks and no defaults beyond
''' the types' own.
''' </summary>
Public Class AmesModelo
    Private _id As Integer

    Private _nombre As String

    Private _model As String

    Public Property ID As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return _nombre
        End Get
        Set(value As String)
            _nombre = value
        End Set
    End Property

    Public Property Modelo As String
        Get
            Return _model
        End Get
        Set(value As String)
            _model = value
        End Set
    End Property

End Class
