''' <summary>
''' Holds process-wide settings as shared properties: a model type number starting at 0, a list of
''' integers, a list of AmesModelo, and flags and paths for server mode, automatic processing,
''' scenario and peril.
''' </summary>
Public Class LecturaTipoModelo
    Private Shared mvarTipoModelo As Integer = 0

    Public Shared Property TipoModelo() As Integer
        Get
            Return mvarTipoModelo
        End Get
        Set(ByVal value As Integer)
            mvarTipoModelo = value
        End Set
    End Property
    Public Shared Property ListaTemporalidadesPermitidas As List(Of Integer)

    Public Shared Property AmesPorPeligro As List(Of AmesModelo)
    Public Shared Property ServerMode As Boolean
    Public Shared Property systemFolder As String
    Public Shared Property ProcesoAutomatico As Boolean

    Public Shared Property ScenarioPath As String
    Public Shared Property Peril As String
    Public Shared Property MultiPeril As Boolean

End Class
