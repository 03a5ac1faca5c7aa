'------------------------------------------------------------------------------
' Strongly typed access to Idioma.resx (written with the resource file; keep both in step).
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Idioma

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("R.Evaluacion.Idioma", GetType(Idioma).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Aceptar() As String
            Get
                Return ResourceManager.GetString("Aceptar", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CalculandoPerdidas() As String
            Get
                Return ResourceManager.GetString("CalculandoPerdidas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CalculoPerdidasCancelado() As String
            Get
                Return ResourceManager.GetString("CalculoPerdidasCancelado", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CalculoPerdidasTerminado() As String
            Get
                Return ResourceManager.GetString("CalculoPerdidasTerminado", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Cancelar() As String
            Get
                Return ResourceManager.GetString("Cancelar", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErroresInicializacionClaseCEvaluacion() As String
            Get
                Return ResourceManager.GetString("ErroresInicializacionClaseCEvaluacion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property HIDRO() As String
            Get
                Return ResourceManager.GetString("HIDRO", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoSePuedeAbrirAme() As String
            Get
                Return ResourceManager.GetString("NoSePuedeAbrirAme", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SISMO() As String
            Get
                Return ResourceManager.GetString("SISMO", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Si() As String
            Get
                Return ResourceManager.GetString("Si", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SolicitadoEvaluarEscTemporalidad() As String
            Get
                Return ResourceManager.GetString("SolicitadoEvaluarEscTemporalidad", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SolicitadoEvaluarEscTempoSinPeligro() As String
            Get
                Return ResourceManager.GetString("SolicitadoEvaluarEscTempoSinPeligro", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SolicitudEscEvaluarTempo_X_SinEsc_Y() As String
            Get
                Return ResourceManager.GetString("SolicitudEscEvaluarTempo_X_SinEsc_Y", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
