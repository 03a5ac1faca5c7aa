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
                    resourceMan = New Global.System.Resources.ResourceManager("R.ResEvaluacion.Idioma", GetType(Idioma).Assembly)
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

        Friend ReadOnly Property ArchivoNoDisponibleParaAcceso() As String
            Get
                Return ResourceManager.GetString("ArchivoNoDisponibleParaAcceso", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ArchivosFUETerminados() As String
            Get
                Return ResourceManager.GetString("ArchivosFUETerminados", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CalculandoCurvaPMLInversa() As String
            Get
                Return ResourceManager.GetString("CalculandoCurvaPMLInversa", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CalculandoEscenariosMaximos() As String
            Get
                Return ResourceManager.GetString("CalculandoEscenariosMaximos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Devengada() As String
            Get
                Return ResourceManager.GetString("Devengada", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ElArchivoNoEstaDisponibleParaSuAcceso() As String
            Get
                Return ResourceManager.GetString("ElArchivoNoEstaDisponibleParaSuAcceso", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorBusquedaMetodosParaCalcularCampos() As String
            Get
                Return ResourceManager.GetString("ErrorBusquedaMetodosParaCalcularCampos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EscribiendoArchivoFUE_RetenidaTemp() As String
            Get
                Return ResourceManager.GetString("EscribiendoArchivoFUE_RetenidaTemp", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EscribiendoArchivoFUE_TotalTemp() As String
            Get
                Return ResourceManager.GetString("EscribiendoArchivoFUE_TotalTemp", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EscribiendoShape() As String
            Get
                Return ResourceManager.GetString("EscribiendoShape", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Esperanza() As String
            Get
                Return ResourceManager.GetString("Esperanza", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Expuesto() As String
            Get
                Return ResourceManager.GetString("Expuesto", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Humana() As String
            Get
                Return ResourceManager.GetString("Humana", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Humana_Millar() As String
            Get
                Return ResourceManager.GetString("Humana_Millar", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Humana_Personas() As String
            Get
                Return ResourceManager.GetString("Humana_Personas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InfoResGra() As String
            Get
                Return ResourceManager.GetString("InfoResGra", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LossByAMELength1() As String
            Get
                Return ResourceManager.GetString("LossByAMELength1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LostByAMENothing() As String
            Get
                Return ResourceManager.GetString("LostByAMENothing", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoDevengada() As String
            Get
                Return ResourceManager.GetString("NoDevengada", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoEncontroEdificioConNUM_REGISTRO_X_PolizaTipo_Y() As String
            Get
                Return ResourceManager.GetString("NoEncontroEdificioConNUM_REGISTRO_X_PolizaTipo_Y", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoEncuentraMetodoParaCalcularCampo() As String
            Get
                Return ResourceManager.GetString("NoEncuentraMetodoParaCalcularCampo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Nombre() As String
            Get
                Return ResourceManager.GetString("Nombre", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PML_Directo() As String
            Get
                Return ResourceManager.GetString("PML_Directo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProyectoSalvado() As String
            Get
                Return ResourceManager.GetString("ProyectoSalvado", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ResultadosGenerales() As String
            Get
                Return ResourceManager.GetString("ResultadosGenerales", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ResultadosGeneralesCompleto() As String
            Get
                Return ResourceManager.GetString("ResultadosGeneralesCompleto", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ResultadosIncorrectosElShapeNoSeGenero() As String
            Get
                Return ResourceManager.GetString("ResultadosIncorrectosElShapeNoSeGenero", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SalvandoProyecto() As String
            Get
                Return ResourceManager.GetString("SalvandoProyecto", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SeEncontraronVariosEdificiosConNUM_REGISTRO_X_PolizaTipo_Y_SeUsaraElPrimero() As String
            Get
                Return ResourceManager.GetString("SeEncontraronVariosEdificiosConNUM_REGISTRO_X_PolizaTipo_Y_SeUsaraElPrimero", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ShapeTerminado() As String
            Get
                Return ResourceManager.GetString("ShapeTerminado", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SimulacionTerminada() As String
            Get
                Return ResourceManager.GetString("SimulacionTerminada", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SimulandoPerdidas() As String
            Get
                Return ResourceManager.GetString("SimulandoPerdidas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SinResultadosCorrectosModelo_X() As String
            Get
                Return ResourceManager.GetString("SinResultadosCorrectosModelo_X", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TerminoCurvaPMLinversa() As String
            Get
                Return ResourceManager.GetString("TerminoCurvaPMLinversa", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TerminoEscenariosMaximos() As String
            Get
                Return ResourceManager.GetString("TerminoEscenariosMaximos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TerminoPML_Directo() As String
            Get
                Return ResourceManager.GetString("TerminoPML_Directo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Total() As String
            Get
                Return ResourceManager.GetString("Total", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property carteraVaciaElShapeNoSeGenero() As String
            Get
                Return ResourceManager.GetString("carteraVaciaElShapeNoSeGenero", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property labelLoss() As String
            Get
                Return ResourceManager.GetString("labelLoss", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property labelTr() As String
            Get
                Return ResourceManager.GetString("labelTr", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property lblProbabilidadDeQuiebra() As String
            Get
                Return ResourceManager.GetString("lblProbabilidadDeQuiebra", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
