'------------------------------------------------------------------------------
' Strongly typed access to Textos.resx (written with the resource file; keep both in step).
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Textos

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("WELTEZO.LossFunctions.Textos", GetType(Textos).Assembly)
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

        Friend ReadOnly Property ParamA_BMenores() As String
            Get
                Return ResourceManager.GetString("ParamA_BMenores", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProblemasEnFicticia() As String
            Get
                Return ResourceManager.GetString("ProblemasEnFicticia", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DesdeAplicaLimPol() As String
            Get
                Return ResourceManager.GetString("DesdeAplicaLimPol", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
