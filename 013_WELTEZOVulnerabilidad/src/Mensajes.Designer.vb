'------------------------------------------------------------------------------
' Strongly typed access to Mensajes.resx (written with the resource file; keep both in step).
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Mensajes

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("WELTEZO.Vulnerabilidad.Mensajes", GetType(Mensajes).Assembly)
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

        Friend ReadOnly Property ErroCalculoDaño() As String
            Get
                Return ResourceManager.GetString("ErroCalculoDaño", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorInstancia() As String
            Get
                Return ResourceManager.GetString("ErrorInstancia", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NumeroPisos() As String
            Get
                Return ResourceManager.GetString("NumeroPisos", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
