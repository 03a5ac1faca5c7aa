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
                    resourceMan = New Global.System.Resources.ResourceManager("WELTEZO.Seguro.Idioma", GetType(Idioma).Assembly)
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

        Friend ReadOnly Property Edificio() As String
            Get
                Return ResourceManager.GetString("Edificio", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Contenidos() As String
            Get
                Return ResourceManager.GetString("Contenidos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Consecuenciales() As String
            Get
                Return ResourceManager.GetString("Consecuenciales", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Convenio() As String
            Get
                Return ResourceManager.GetString("Convenio", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Combinado() As String
            Get
                Return ResourceManager.GetString("Combinado", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ValorAsegurableTotalNulo() As String
            Get
                Return ResourceManager.GetString("ValorAsegurableTotalNulo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NumeroOcupantesNoPuedeSerMenorCero() As String
            Get
                Return ResourceManager.GetString("NumeroOcupantesNoPuedeSerMenorCero", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SeHaPedidoSeguroRubroInexistente() As String
            Get
                Return ResourceManager.GetString("SeHaPedidoSeguroRubroInexistente", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LimiteCapaMenorIgualCero() As String
            Get
                Return ResourceManager.GetString("LimiteCapaMenorIgualCero", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RetencionCapaMenorQueCero() As String
            Get
                Return ResourceManager.GetString("RetencionCapaMenorQueCero", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RetencionCapaMayorQue100() As String
            Get
                Return ResourceManager.GetString("RetencionCapaMayorQue100", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CoaseguroCapaMenorQueCero() As String
            Get
                Return ResourceManager.GetString("CoaseguroCapaMenorQueCero", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CoaseguroCapaMayorQue100() As String
            Get
                Return ResourceManager.GetString("CoaseguroCapaMayorQue100", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NombreCapaNulo() As String
            Get
                Return ResourceManager.GetString("NombreCapaNulo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DeducibleNoMayor() As String
            Get
                Return ResourceManager.GetString("DeducibleNoMayor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ElLimiteCapa0EsMenorIgualQueLimiteCapa1() As String
            Get
                Return ResourceManager.GetString("ElLimiteCapa0EsMenorIgualQueLimiteCapa1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SinDeducible() As String
            Get
                Return ResourceManager.GetString("SinDeducible", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SinConsecutivo() As String
            Get
                Return ResourceManager.GetString("SinConsecutivo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AsegurableMenorQueCero() As String
            Get
                Return ResourceManager.GetString("AsegurableMenorQueCero", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LimiteMenorQueCero() As String
            Get
                Return ResourceManager.GetString("LimiteMenorQueCero", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DeducibleFueraDeRango() As String
            Get
                Return ResourceManager.GetString("DeducibleFueraDeRango", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CoaseguroFueraDeRango() As String
            Get
                Return ResourceManager.GetString("CoaseguroFueraDeRango", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RetencionFueraDeRango() As String
            Get
                Return ResourceManager.GetString("RetencionFueraDeRango", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
