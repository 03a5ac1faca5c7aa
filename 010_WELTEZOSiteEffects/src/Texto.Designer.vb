'------------------------------------------------------------------------------
' Strongly typed access to Texto.resx (written with the resource file; keep both in step).
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Texto

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("WELTEZO.SiteEffects.Texto", GetType(Texto).Assembly)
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

        Friend ReadOnly Property NoExisteElArchivo() As String
            Get
                Return ResourceManager.GetString("NoExisteElArchivo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorInterpolandoFT_simple() As String
            Get
                Return ResourceManager.GetString("ErrorInterpolandoFT_simple", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FaltanElementosParaFT() As String
            Get
                Return ResourceManager.GetString("FaltanElementosParaFT", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
