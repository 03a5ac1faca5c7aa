' Part of CCartera that adds buildings to the portfolio and loads grouped (colectivas) policies
' from a database file. Both AgregaEdificio overloads turn a DatosEdificio into a
' DatosEdificioInterno, compute earned and unearned factors and a retention percentage, and add
' the values to totals keyed by Ramo. CargaPolizasColectivas reads TB_DatosGenerales, TB_Capas and
' TB_Incisos, builds a CabezaPoliza with its layers per policy and checks it. Each message gets a
' marker, "*", "+" or "!", for the table it came from; the markers later become table prefixes.
' Only policies without errors reach AgregaPoliza.
Option Explicit On

Imports WELTEZO.Seguro
Imports Crisis.Geometry
Imports R.ClasesGenerales.CAdoNet
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports WELTEZO.SiteEffects.General
Imports WELTEZO.Geometry
Imports WELTEZO.HazardGrid
Imports WELTEZO.FileTypes.VBUtils
Imports System.Linq
Imports Microsoft.Data.Sqlite

Partial Public Class CCartera


    ''' <summary>
    ''' Agrega un edificio a la cartera.
    ''' </summary>
    ''' <param name="newEdificio">Edificio que se va a agregar</param>
    ''' <remarks></remarks>
    Private Sub AgregaEdificio(ByVal newEdificio As DatosEdificio, ByVal fechaCorte As Date, ByRef cabPol As CabezaPoliza)
        ' Builds the internal record for one building, adds its values to the per-Ramo totals and
        ' links it to its policy header. Retention for Flotante policies is read from the
        ' PORCENTAJE_RETENCION field.
        Dim edificioInterno As DatosEdificioInterno
        edificioInterno = New DatosEdificioInterno()
        edificioInterno.NumRegistro = newEdificio.NumeroDeRegistro
        edificioInterno.Ramo = newEdificio.Ramo
        edificioInterno.Uso = newEdificio.UsoInmueble
        ' The policy header is passed in, so the insured values depend on the policy as well as on
        ' the building.
        edificioInterno.ElementosSeguro = newEdificio.ElementosSeguro(cabPol)
        edificioInterno.EsCumulo = cabPol.EsCumulo


        With edificioInterno
            .Coordenadas = newEdificio.Coordenadas
            .AgregaZonasAgrupacion(newEdificio.ZonasDeAgrupacion)
            .AgregaClasesVul(newEdificio.ClasesVul)
            .AgregaEfectosDeSitio(newEdificio.EfectosSitio)
            .NumCamposOpcVacios = newEdificio.CamposOpcVacios
        End With

        Dim difDev As TimeSpan
        Dim difNoDev As TimeSpan
        Dim difTotal As TimeSpan

        ' Day spans measured against the cutoff date with its time removed. Both factors are
        ' fractions of a 365-day year, not of the policy term. For example, a start 100 days
        ' before the cutoff and an end 265 days after give FactorDevengado ≈ 0.274 and
        ' FactorNoDevengado ≈ 0.726. A cutoff before the start makes FactorDevengado negative.
        difDev = fechaCorte.Date - newEdificio.FechaInicio(cabPol)
        difNoDev = newEdificio.FechaFin(cabPol) - fechaCorte.Date
        difTotal = newEdificio.FechaFin(cabPol) - newEdificio.FechaInicio(cabPol)

        edificioInterno.FactorDevengado = difDev.TotalDays / 365
        edificioInterno.FactorNoDevengado = difNoDev.TotalDays / 365

        mvarLimites.JoinWith(edificioInterno.Coordenadas)

        ' Each AgregaEnHashTable call adds to a total keyed by this building's Ramo, so buildings
        ' in the same Ramo add up.
        AgregaEnHashTable(mvarAsegurable, edificioInterno.Ramo, edificioInterno.ElementosSeguro.ValorAsegurable)

        ' porcRet stays 0 for any policy type not listed below, so such buildings add nothing to
        ' the retained insurable total.
        Dim porcRet As Double = 0
        Select Case cabPol.Tipo
            Case TiposPoliza.Flotante
                porcRet = newEdificio.Campo("PORCENTAJE_RETENCION") / 100
            ' Average of the Retencion of layers 1 to NumCapas, as a fraction. For example, layers
            ' with 20 and 40 give (60 / 2) / 100 = 0.30. With zero layers the Double division
            ' gives NaN.
            Case TiposPoliza.PrimerRiesgo
                Dim numCapas = cabPol.NumCapas
                Dim ii As Integer
                For ii = 1 To numCapas
                    porcRet += cabPol.Capas(ii).Retencion
                Next
                porcRet = porcRet / cabPol.NumCapas / 100

            ' The first layer is left out of the average; the loader also warns that its Retencion
            ' is ignored. For example, layers with 10, 30 and 50 give (30 + 50) / 2 / 100 = 0.40.
            Case TiposPoliza.Exceso
                Dim numCapas = cabPol.NumCapas
                Dim ii As Integer
                For ii = 2 To numCapas
                    porcRet += cabPol.Capas(ii).Retencion
                Next
                porcRet = porcRet / (cabPol.NumCapas - 1) / 100
        End Select


        ' For example, ValorAsegurable 1,000,000 with porcRet 0.30 adds 300,000 to the retained
        ' total for the Ramo.
        AgregaEnHashTable(mvarAsegurableRetenido, edificioInterno.Ramo, edificioInterno.ElementosSeguro.ValorAsegurable * porcRet)


        AgregaEnHashTable(mvarValorHumano, edificioInterno.Ramo, edificioInterno.ElementosSeguro.Ocupantes)
        ' Only Flotante policies add to the independent retained and gross indemnity totals.
        If cabPol.Tipo = TiposPoliza.Flotante Then
            AgregaEnHashTable(mvarIndemRetIndependientes, edificioInterno.Ramo, edificioInterno.ElementosSeguro.ValorRetenido)
            AgregaEnHashTable(mvarIndemBrutoIndependientes, edificioInterno.Ramo, edificioInterno.ElementosSeguro.ValorIndemnizableBruto)
        End If

        Edificios.Add(edificioInterno)

        ' This call comes after Edificios.Add, so NumEdificios is read once the building is
        ' already in the list.
        cabPol.AgregaEdificio(NumEdificios, edificioInterno.ElementosSeguro.ValorAsegurable)

        edificioInterno = Nothing
        ' newEdificio is passed ByVal, so clearing it affects only the local reference, not the
        ' caller's variable.
        newEdificio = Nothing

    End Sub
    ''' <summary>
    ''' Agrega un edificio a la cartera.
    ''' </summary>
    ''' <param name="newEdificio">Edificio que se va a agregar</param>
    ''' <param name="indicePorcentajeRetencion">Índice, en la lista de nombres de campos, del campo del que se lee el porcentaje de retención asociado</param>
    ''' <remarks></remarks>
    Public Sub AgregaEdificio(ByVal newEdificio As DatosEdificio, ByVal fechaCorte As Date, ByRef cabPol As CabezaPoliza, ByVal indicePorcentajeRetencion As Integer)
        ' indicePorcentajeRetencion chooses the field name from this fixed array. It must be 0 to
        ' 4, or the indexing throws IndexOutOfRangeException; for example, 4 picks "FAC". The rest
        ' of the method matches the private overload.
        Dim nombres As String() = {"PORCENTAJE_RETENCION", "CP", "X1", "X2", "FAC"}
        Dim nombre As String = nombres(indicePorcentajeRetencion)

        Dim edificioInterno As DatosEdificioInterno
        edificioInterno = New DatosEdificioInterno()
        edificioInterno.NumRegistro = newEdificio.NumeroDeRegistro
        edificioInterno.Ramo = newEdificio.Ramo
        edificioInterno.Uso = newEdificio.UsoInmueble
        edificioInterno.ElementosSeguro = newEdificio.ElementosSeguro(cabPol)
        edificioInterno.EsCumulo = cabPol.EsCumulo


        With edificioInterno
            .Coordenadas = newEdificio.Coordenadas
            .AgregaZonasAgrupacion(newEdificio.ZonasDeAgrupacion)
            .AgregaClasesVul(newEdificio.ClasesVul)
            .AgregaEfectosDeSitio(newEdificio.EfectosSitio)
            .NumCamposOpcVacios = newEdificio.CamposOpcVacios
        End With

        Dim difDev As TimeSpan
        Dim difNoDev As TimeSpan
        Dim difTotal As TimeSpan

        difDev = fechaCorte.Date - newEdificio.FechaInicio(cabPol)
        difNoDev = newEdificio.FechaFin(cabPol) - fechaCorte.Date
        difTotal = newEdificio.FechaFin(cabPol) - newEdificio.FechaInicio(cabPol)

        edificioInterno.FactorDevengado = difDev.TotalDays / 365
        edificioInterno.FactorNoDevengado = difNoDev.TotalDays / 365

        mvarLimites.JoinWith(edificioInterno.Coordenadas)

        AgregaEnHashTable(mvarAsegurable, edificioInterno.Ramo, edificioInterno.ElementosSeguro.ValorAsegurable)

        Dim porcRet As Double = 0
        Select Case cabPol.Tipo
            Case TiposPoliza.Flotante
                ' Only Flotante policies read the chosen field. For the other types the index only
                ' has to be in range.
                porcRet = newEdificio.Campo(nombre) / 100
            Case TiposPoliza.PrimerRiesgo
                Dim numCapas = cabPol.NumCapas
                Dim ii As Integer
                For ii = 1 To numCapas
                    porcRet += cabPol.Capas(ii).Retencion
                Next
                porcRet = porcRet / cabPol.NumCapas / 100

            Case TiposPoliza.Exceso
                Dim numCapas = cabPol.NumCapas
                Dim ii As Integer
                For ii = 2 To numCapas
                    porcRet += cabPol.Capas(ii).Retencion
                Next
                porcRet = porcRet / (cabPol.NumCapas - 1) / 100
        End Select


        AgregaEnHashTable(mvarAsegurableRetenido, edificioInterno.Ramo, edificioInterno.ElementosSeguro.ValorAsegurable * porcRet)


        AgregaEnHashTable(mvarValorHumano, edificioInterno.Ramo, edificioInterno.ElementosSeguro.Ocupantes)
        If cabPol.Tipo = TiposPoliza.Flotante Then
            AgregaEnHashTable(mvarIndemRetIndependientes, edificioInterno.Ramo, edificioInterno.ElementosSeguro.ValorRetenido)
            AgregaEnHashTable(mvarIndemBrutoIndependientes, edificioInterno.Ramo, edificioInterno.ElementosSeguro.ValorIndemnizableBruto)
        End If

        Edificios.Add(edificioInterno)

        cabPol.AgregaEdificio(NumEdificios, edificioInterno.ElementosSeguro.ValorAsegurable)

        edificioInterno = Nothing
        newEdificio = Nothing

    End Sub

    ''' <summary>
    ''' Reads each grouped policy, filters and checks its incisos, layers and dates, and registers
    ''' only error-free policies. errPol and advPol are scratch lists per policy. Anything already
    ''' in errPol on entry counts as an error of the first policy. At the end both lists hold the
    ''' formatted messages for all policies.
    ''' </summary>
    Private Sub CargaPolizasColectivas(ByVal tablaColectivas As String, ByVal fechaCorte As Date, ByRef errPol As ArrayList, ByRef advPol As ArrayList, _
                                       ByVal VersionCompleta As Boolean, Optional ByVal NumeroCorrida As Integer = 0, Optional RealizandoEvalEsc As Boolean = False, _
                                       Optional RealizandoVerificacion As Boolean = False)
        'NumeroCorrida se usa para cargar sólo las polizas agrupadas usadas en la corrida 1 o 2

        Dim utilADO As R.ClasesGenerales.CAdoNet

        utilADO = New R.ClasesGenerales.CAdoNet

        Dim tablaPolizasColectivas As DataTable
        Dim tablaCapasColectivas As DataTable
        Dim numPol As String

        tablaPolizasColectivas = New DataTable
        ' Every policy row is read at once. TB_Capas is also read once and filtered per policy
        ' further down.
        tablaPolizasColectivas = utilADO.LeerBDAccess(tablaColectivas, "TB_DatosGenerales")

        tablaCapasColectivas = New DataTable
        tablaCapasColectivas = utilADO.LeerBDAccess(tablaColectivas, "TB_Capas")

        Dim numCapas As Integer = 0

        ' These lists collect the formatted messages across all policies, while errPol and advPol
        ' are cleared after each row.
        Dim erroresPoliza As New ArrayList
        Dim advertenciasPoliza As New ArrayList
        ' Counts the layers of the current policy and is reset at the end of each row.
        Dim numeroRegistro As Integer = 0
        Dim tablaIncisos As New DataTable

        Dim cont As Integer = 0

        For Each renglon As DataRow In tablaPolizasColectivas.Rows

            'Leer los datos del renglón
            numPol = Nothing
            Dim ramoPol As String = Nothing


            If IsDBNull(renglon("NumeroPoliza")) Then
                ' The "*" suffix marks the message as coming from TB_DatosGenerales; it is turned
                ' into a table prefix further down.
                errPol.Add(String.Format("El campo {0} está vacío, debe ingresar un valor", "NumeroPoliza") & "*")
            Else
                numPol = renglon("NumeroPoliza").ToString
            End If

            Dim tipoPol As TiposPoliza
            If IsDBNull(renglon("TipoPoliza")) Then
                errPol.Add(String.Format("El campo {0} está vacío, debe ingresar un valor", "TipoPoliza") & "*")
            Else
                ' The stored type is shifted by one to match the TiposPoliza values, so a stored 0
                ' becomes 1. tipoPol, fechaInicio and fechaFin have no initializer inside the
                ' loop, so VB keeps the previous row's value when a field is null.
                tipoPol = CInt(renglon("TipoPoliza")) + 1
            End If

            Dim fechaInicio As Date
            Dim fechaFin As Date


            If IsDBNull(renglon("FechaInicio")) Then
                errPol.Add(String.Format("El campo {0} está vacío, debe ingresar un valor", "FechaInicio") & "*")
            Else
                fechaInicio = CDate(renglon("FechaInicio"))
            End If
            If IsDBNull(renglon("FechaFin")) Then
                errPol.Add(String.Format("El campo {0} está vacío, debe ingresar un valor", "FechaFin") & "*")
            Else
                fechaFin = CDate(renglon("FechaFin"))
            End If
            If IsDBNull(renglon("Ramo")) Then
                errPol.Add(String.Format("El campo {0} está vacío, debe ingresar un valor", "Ramo") & "*")
            Else
                ramoPol = CStr(renglon("Ramo"))
            End If

            'Cargar la tabla de incisos usando el app PASE
            tablaIncisos = utilADO.LeerDBAccessColectivas(tablaColectivas, "TB_Incisos", numPol, tipoPol)


            'Como la tabla de incisos también se usa para el app EDMcom
            'en esta se tienen más datos que los que no interesan para el
            'app PASE, por esto se agrega a la lista de advertencias para que se
            'muestre una advertencia si se cargan
            For Each rnInciso As DataRow In tablaIncisos.Rows
                Dim reservaBit As Byte
                ' TryParse leaves reservaBit at 0 when RESERVA is null, empty or not a byte.
                Byte.TryParse(rnInciso.Item("RESERVA").ToString(), reservaBit)
                ' Only the full version, outside scenario evaluation and verification, filters by
                ' run. Run 1 skips incisos with RESERVA 0, and run 2 skips those with RESERVA 1.
                ' Any other NumeroCorrida, including the default 0, keeps them all, and RESERVA
                ' values other than 0 and 1 are kept in both runs.
                If VersionCompleta Then
                    If Not RealizandoEvalEsc And Not RealizandoVerificacion Then
                        'Revisar si el inciso corresponde a la corrida que se está haciendo actualmente
                        Select Case NumeroCorrida
                            Case 1
                                If reservaBit = 0 Then
                                    ' Continue For here skips to the next inciso, not out of the
                                    ' Select.
                                    Continue For
                                End If
                            Case 2
                                If reservaBit = 1 Then
                                    Continue For
                                End If
                        End Select
                    End If
                End If
                ' Each non-null column other than NUM_REGISTRO and RESERVA gives a warning marked
                ' "!" that names the column and the inciso's first column value. This applies only
                ' to incisos not skipped above.
                For Each columna As DataColumn In rnInciso.Table.Columns
                    If Not IsDBNull(rnInciso.Item(columna.ColumnName)) And columna.ColumnName.Trim <> "NUM_REGISTRO" Then
                        'Revisar si los campos opcionales (excepto RESERVA) tienen valor 
                        If columna.ColumnName.Trim = "RESERVA" Then
                            Continue For
                        End If
                        ' advPol is the caller's list and is turned into prefixed warnings only at
                        ' the end of the row.
                        advPol.Add(String.Format(My.Resources.Idioma.CampoNoVacio, columna.ColumnName, rnInciso.Item(0)) & "!")
                    End If
                Next
            Next
            'Revisar las fechas de la poliza
            If fechaInicio > fechaCorte Then
                errPol.Add(My.Resources.Idioma.LaPolizaNoHaEntradoEnVigor & "*")
            End If
            If fechaFin < fechaCorte Then
                errPol.Add(My.Resources.Idioma.LaPolizaYaNoEstaVigente & "*")
            End If


            ' Single quotes are doubled for the Select expression: 12'A becomes
            ' NumeroPoliza='12''A'. A null numPol matches "".
            Dim result As DataRow() = tablaCapasColectivas.Select("NumeroPoliza='" & If(numPol, "").Replace("'", "''") & "'")
            ' An Exceso policy needs at least two layers.
            If tipoPol = TiposPoliza.Exceso And result.Length < 2 Then
                errPol.Add(My.Resources.Idioma.EstaPolizaAgrupadaContieneMenos2Capas & "+")
            End If

            Dim cabPol As New CabezaPoliza(tipoPol, numPol, ramoPol, False)
            numCapas = result.Length

            For Each capaRow As DataRow In result
                Dim Capa As New Capa
                numeroRegistro += 1
                ' For Exceso, the first layer's Retencion and Coaseguro are not used in the
                ' retention average, so values there only raise warnings. The index in the message
                ' is numeroRegistro - 1, so the first layer is reported as 0.
                If tipoPol = TiposPoliza.Exceso And numeroRegistro = 1 Then
                    'agregar advertencia para los datos que no se toman en cuenta 
                    'si el usuario los puso 
                    If Not IsDBNull(capaRow.Item("Retencion")) _
                    Then advPol.Add(String.Format(My.Resources.Idioma.RetencionNoNula, numeroRegistro - 1) & "+")
                    If Not IsDBNull(capaRow.Item("Coaseguro")) Then advPol.Add(String.Format(My.Resources.Idioma.CoaseguroNoNulo, numeroRegistro - 1) & "+")
                End If
                ' For PrimerRiesgo only Coaseguro is ignored, and the index is numeroRegistro as
                ' it stands.
                If tipoPol = TiposPoliza.PrimerRiesgo Then
                    If Not IsDBNull(capaRow.Item("Coaseguro")) Then advPol.Add(String.Format(My.Resources.Idioma.CoaseguroNoNulo, numeroRegistro) & "+")
                End If

                If tipoPol = TiposPoliza.Exceso Then
                    'Leer coaseguro
                    Capa.Retencion = IIf(IsDBNull(capaRow.Item("Retencion")), 0, capaRow.Item("Retencion"))
                    Capa.Coaseguro = IIf(IsDBNull(capaRow.Item("Coaseguro")), 0, capaRow.Item("Coaseguro"))
                End If
                If tipoPol = TiposPoliza.PrimerRiesgo Then
                    ' la retención es el porcentaje de retención del cliente
                    Capa.Retencion = IIf(IsDBNull(capaRow.Item("Retencion")), 0, capaRow.Item("Retencion"))
                End If
                ' el limite maximo de responsabilidad es el limite de la capa
                Capa.Limite = IIf(IsDBNull(capaRow.Item("LimiteMaximo")), 0, capaRow.Item("LimiteMaximo"))
                Capa.NumeroCapa = IIf(IsDBNull(capaRow.Item("NumeroCapa")), "", capaRow.Item("NumeroCapa"))

                ' A layer that fails ValidaCapa is left out of cabPol, and its messages are marked
                ' as TB_Capas errors.
                Dim resVal As ArrayList = Capa.ValidaCapa(tipoPol)

                If resVal.Count > 0 Then
                    For Each err As String In resVal
                        errPol.Add(err & "+")
                    Next

                Else
                    ' Ver si se puede almacenar la capa en incisos
                    cabPol.AgregaCapa(Capa)
                End If
            Next
            'Revisar lo de las capas
            Dim bPasaValidCapas As Boolean = cabPol.EstanOrdenados(tipoPol)

            ' When the layers are out of order, OrdenaCapas tries to reorder them and reports any
            ' problems in listaOrnd.
            If Not bPasaValidCapas Then
                Dim listaOrnd As New ArrayList
                cabPol.OrdenaCapas(tipoPol, listaOrnd)
                If listaOrnd.Count > 0 Then
                    For Each err As String In listaOrnd
                        errPol.Add(err & "+")
                    Next
                End If

            End If

            'Revisar todos los contextos del objeto Póliza
            Dim listaErrores As ArrayList = cabPol.Valida(tipoPol)
            If listaErrores.Count > 0 Then
                For Each err As String In listaErrores
                    errPol.Add(err & "+")
                Next
            End If
            ' The header with the policy number goes in front of every message of this policy.
            Dim encabezado As String = String.Format(My.Resources.Idioma.PolizaN, numPol)

            ' Warnings are routed by the first marker found, in the order "*", "+", "!". "*" and
            ' "+" cut the text at the marker, while "!" removes every occurrence. Unmarked
            ' warnings are kept without header or table prefix.
            If advPol.Count > 0 Then
                For Each err As String In advPol
                    If err.Contains("*") Then
                        err = err.Remove(err.IndexOf("*"))
                        err = "TB_DatosGenerales*" & My.Resources.Idioma.CarteraColectiva & encabezado & err
                        advertenciasPoliza.Add(err)
                    ElseIf err.Contains("+") Then
                        err = err.Remove(err.IndexOf("+"))
                        err = "TB_Capas*" & My.Resources.Idioma.CarteraColectiva & encabezado & err
                        advertenciasPoliza.Add(err)
                    ElseIf err.Contains("!") Then
                        err = err.Replace("!", "")
                        advertenciasPoliza.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & encabezado & err)
                    Else
                        advertenciasPoliza.Add(err)
                    End If
                Next
            End If
            ' Errors use the same marker order but remove every occurrence of the marker. Unmarked
            ' errors still get the header.
            If errPol.Count > 0 Then
                For Each err As String In errPol
                    If err.Contains("*") Then
                        err = err.Replace("*", "")
                        erroresPoliza.Add("TB_DatosGenerales*" & My.Resources.Idioma.CarteraColectiva & encabezado & err)
                    ElseIf err.Contains("+") Then
                        err = err.Replace("+", "")
                        erroresPoliza.Add("TB_Capas*" & My.Resources.Idioma.CarteraColectiva & encabezado & err)
                    ElseIf err.Contains("!") Then
                        err = err.Replace("!", "")
                        erroresPoliza.Add("TB_Incisos*" & My.Resources.Idioma.CarteraColectiva & encabezado & err)
                    Else
                        erroresPoliza.Add(encabezado & err)
                    End If
                Next
            Else
                ' Dates are set and the policy is added only when this row produced no errors;
                ' warnings do not block it.
                cabPol.SetFechas(fechaInicio, fechaFin)
                Me.AgregaPoliza(cabPol)
            End If

            'luego si la cartera es valida, se agrega la póliza
            cont += 1
            ' Progress as a percentage of rows processed; for example, 3 of 12 rows gives 25.
            RaiseEvent Avance(My.Resources.Idioma.CargandoPolizas, (cont / tablaPolizasColectivas.Rows.Count) * 100)

            ' Resets the per-policy state so the next row starts with an empty layer count and
            ' empty scratch lists.
            numeroRegistro = 0
            advPol.Clear()
            errPol.Clear()
        Next

        ' The caller's lists are refilled in place with the formatted messages of all policies.
        advPol.Clear()
        errPol.Clear()
        For Each err As String In advertenciasPoliza
            advPol.Add(err)
        Next
        advertenciasPoliza.Clear()
        advertenciasPoliza = Nothing
        For Each err As String In erroresPoliza
            errPol.Add(err)
        Next
        erroresPoliza.Clear()
        erroresPoliza = Nothing

        ' Sent even when the table has no rows, so the progress always ends at 100.
        RaiseEvent Avance(My.Resources.Idioma.CargandoPolizas, 100)


    End Sub

End Class
