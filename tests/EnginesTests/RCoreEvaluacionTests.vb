Imports System.IO
Imports R.Evaluacion
Imports WELTEZO.LossFunctions
Imports Xunit

Public Class RCoreEvaluacionTests

    <Fact>
    Public Sub OneScenarioOnOneBuildingGivesTheLossOfItsVulnerabilityAndInsurance()
        RCoreDatos.Prepara()
        Dim d As String = Path.Combine(RCoreDatos.Carpeta, "eval_" & Guid.NewGuid().ToString("N"))
        Dim cartera = RCoreCarteraTests.CargaCartera(d, RCoreCarteraTests.Registro(1, 52))
        Dim ev As New CEvaluacion(RCoreDatos.Modelos, RCoreDatos.FechaCorte, AppDomain.CurrentDomain.BaseDirectory)
        Dim errores As ArrayList = Nothing
        Dim res As ResultadosEscenario = ev.CalculaPerdidaUnEscenario("SISMO", 1, 1, cartera, errores)
        Assert.Empty(errores)
        Assert.Equal(0.01, res.Frecuencia)
        ' intensity 200: the building loses 0.2 of 1 000 000, less its deductible of 2 % of the value and
        ' then its coinsurance of 10 %: (200 000 - 20 000) x 0.9 = 162 000; the contents lose 0.1 of
        ' 500 000 with no deductible: 50 000. 40 % of it is retained.
        Dim p As PrimaMultiple = res(1)
        Assert.Equal(212000.0, p.Total, 3)
        Assert.Equal(84800.0, p.Retenida, 3)
        Assert.Equal(0.0, p.Humana)
        Assert.Equal(212000.0, res.Perdida.PorClase(ClaseDePerdida.Total).Esperanza, 3)
        Assert.Equal(84800.0, res.Perdida.PorClase(ClaseDePerdida.Retenida).Esperanza, 3)

        ' a scenario the temporality does not hold is refused with its message
        Assert.Null(ev.CalculaPerdidaUnEscenario("SISMO", 1, 2, cartera, errores))
        Assert.Single(errores)

        ' the whole evaluation, for scenario results, adds the name of each scenario after the last
        ev.CalculaPerdidaTotal(cartera, True)
        Assert.Equal({Nothing, Nothing, "Costa"}, ev.NombresEscenarios)
    End Sub

    ''' A second model for CEvaluacion: a name and one temporality holding a hazard file
    Private Class ModeloDePrueba
        Implements R.ClasesVarias.IModeloWELTEZO
        Public ReadOnly Property Nombre As String Implements R.ClasesVarias.IModParticular.Nombre
        Public ReadOnly Property Temporalidad As New R.ClasesVarias.CTempo Implements R.ClasesVarias.IModGeneral.Temporalidad
        Public ReadOnly Property ListaDeAmenazas As ArrayList Implements R.ClasesVarias.IModGeneral.ListaDeAmenazas
        Public ReadOnly Property ListaDeAmenazasActivas As ArrayList Implements R.ClasesVarias.IModGeneral.ListaDeAmenazasActivas
        Public Sub Asegunes(ByRef Ed As R.ClasesVarias.DatosEdificio) Implements R.ClasesVarias.IModParticular.Asegunes
        End Sub
        Public Sub New(nombre As String, archivo As String)
            Me.Nombre = nombre
            Dim ame As WELTEZO.HazardGrid.IAME = WELTEZO.HazardGrid.AMEFactory.getAME(archivo)
            ame.OpenRead(archivo)
            Temporalidad.AgregaTempo(New ArrayList From {ame})
        End Sub
    End Class

    ''' Parts of two models merged: SISMO's critical scenario is its only one, TSUNAMI's is its second
    ''' (frequency 0.02 in its hazard file), with the same premium. Each model keeps its own.
    <Fact>
    Public Sub MergedPartsKeepTheCriticalScenarioOfEachModel()
        RCoreDatos.Prepara()
        Dim d As String = Path.Combine(RCoreDatos.Carpeta, "acumula_" & Guid.NewGuid().ToString("N"))
        Dim cartera = RCoreCarteraTests.CargaCartera(d, RCoreCarteraTests.Registro(1, 52))
        HazardTests.EscribeAMENormal(Path.Combine(d, "tsunami.ame"), frecuencias:={0.01, 0.02})
        Dim ev As New CEvaluacion(New Hashtable From {{"SISMO", RCoreDatos.Modelos("SISMO")},
            {"TSUNAMI", New ModeloDePrueba("TSUNAMI", Path.Combine(d, "tsunami.ame"))}}, RCoreDatos.FechaCorte, AppDomain.CurrentDomain.BaseDirectory)
        ' the parts' files: the scenarios' losses (p) and the premiums of the one building (a)
        For Each m In {("S", {1000.0}), ("T", {10.0, 1000.0})}
            Using bw As New BinaryWriter(File.Create(Path.Combine(d, "p" & m.Item1 & "1_1.bin")))
                For i As Integer = 1 To m.Item2.Length
                    Dim esc As New ResultadosEscenario(0.01, "E" & i, 1) With {.IndexEsc = i}
                    Dim poliza As New PerdidaColectivaMultiple
                    Dim perdida As New PerdidaIndividual(m.Item2(i - 1), 0, 10000, 0, 0)
                    poliza.AgregaIndividualMultiple(New PerdidaIndividualMultiple(perdida, perdida, New PerdidaIndividual))
                    esc.AgregaPerdidaDePoliza(poliza)
                    esc.GuardarBinarioV2(bw)
                Next
            End Using
            Using bw As New BinaryWriter(File.Create(Path.Combine(d, "a" & m.Item1 & "1_1.bin")))
                bw.Write(1)
                Call New PrimaMultiple(0, 0, 0).GuardarBinario(bw)
            End Using
        Next
        ev.AcumulaResultadosBin(False, 1, cartera, Nothing, Nothing, d)

        ' SISMO's scenario evaluated again gives its building's loss; TSUNAMI's is its scenario 2
        Assert.Equal(212000.0, ev("SISMO").EPMaxEdificio(1).Total, 3)
        Dim critico = GetType(R.ResEvaluacion.CResEvaluacion).GetField("mvarEPMax", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Assert.Equal(0.02, CType(critico.GetValue(ev("TSUNAMI")), ResultadosEscenario).Frecuencia)
    End Sub
End Class

Public Class RCoreFormularioTests

    ''' Opens the hazard-selection dialog from CEvaluacion.EditaTempo (it needs a display: CI runs under
    ''' xvfb-run), clicks the hazard's "¿Activa?" cell through the dialog's own handler and presses OK.
    <Fact>
    Public Sub HazardSelectionDialogTogglesAHazardAndOkReturnsTheNewActiveSet()
        RCoreDatos.Prepara()
        Dim sismo As New R.ClasesVarias.Sismo(RCoreDatos.Carpeta)
        Dim ame As WELTEZO.HazardGrid.IAME = sismo.Temporalidad.AmenazasEnTemporalidad(1)(1)
        Assert.True(ame.Active)
        Dim ev As New CEvaluacion(New Hashtable From {{sismo.Nombre, sismo}}, RCoreDatos.FechaCorte)

        Dim visto As New List(Of String)
        Dim fallo As Exception = Nothing
        Dim hilo As New Threading.Thread(
            Sub()
                Try
                    Dim reloj As New System.Windows.Forms.Timer With {.Interval = 200}
                    AddHandler reloj.Tick,
                        Sub()
                            Dim forma = System.Windows.Forms.Application.OpenForms.OfType(Of FrmSeleccionDeAmenazas)().FirstOrDefault()
                            If forma Is Nothing OrElse Not forma.Visible Then Return
                            reloj.Stop()
                            For Each pag As System.Windows.Forms.TabPage In CType(forma.Controls("TabControl1"), System.Windows.Forms.TabControl).TabPages
                                Dim g = CType(pag.Controls("g" & pag.Name), System.Windows.Forms.DataGridView)
                                visto.Add(pag.Text & ":" & g.Rows(0).Cells(0).Value.ToString & "=" & g.Rows(0).Cells(1).Value.ToString)
                                g.CurrentCell = g.Rows(0).Cells(1)
                                forma.Tabla_CellClick(g, New System.Windows.Forms.DataGridViewCellEventArgs(1, 0))
                                visto.Add(g.Rows(0).Cells(1).Value.ToString)
                            Next
                            CType(forma.Controls("WeltezoBotonOK"), System.Windows.Forms.Button).PerformClick()
                        End Sub
                    reloj.Start()
                    ev.EditaTempo()
                Catch ex As Exception
                    fallo = ex
                End Try
            End Sub)
        hilo.SetApartmentState(Threading.ApartmentState.STA)
        hilo.Start()
        Assert.True(hilo.Join(60000), "the dialog did not close")
        Assert.Null(fallo)
        ' one tab per model with its hazards; the click turned "Sí" into "No", and OK made the hazard inactive
        Assert.Equal({"SISMO:Sismo=Sí", "No"}, visto.ToArray())
        Assert.False(ame.Active)
    End Sub
End Class
