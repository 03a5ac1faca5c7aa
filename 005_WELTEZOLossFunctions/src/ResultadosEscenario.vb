' Keeps the loss and premium results of one scenario and folds many scenarios into one result for
' a hazard. ResultadosEscenario collects policy losses, a premium share per building, earned and
' unearned premium, and premium per policy layer, and it can adjust its retained loss so that it
' is integrable against the total. ResultadosAmenaza.AgregaEscenario adds each finished scenario
' into the totals, per-building premiums and per-layer arrays. GetMayoresEscenarios wraps the
' stored scenarios in ResultadosEscenarioParciales and sorts them with
' ComparadorEscenariosParciales. All arrays are 1-based with slot 0 unused, and each binary writer
' must be read back by its matching reader, in the same field order.
Imports System
Imports System.IO
Imports System.Globalization
Imports System.ComponentModel

Imports WELTEZO.CopiaProfunda.CopiaProfunda

''' <summary>
''' Almacena informacion para un escenario.
''' </summary>
''' <remarks></remarks>
<CLSCompliant(True)> _
Public Class ResultadosEscenario

    ''' <summary>
    ''' Combined total, retained and human loss of the scenario; policy losses are added into it by
    ''' AgregaPerdidaDePoliza and AgregaPerdidaIndividual.
    ''' </summary>
    Private mvarPerdida As New PerdidaColectivaMultiple()
    Private mvarFrecuencia As Double = 0
    Private mvarNombre As String = ""

    ''' <summary>
    ''' Friend so that ResultadosAmenaza.AgregaEscenario can add it directly; it grows only through
    ''' SetEPEdificio, by EP times frequency times the earned factor.
    ''' </summary>
    Friend mvarPrimaDevengada As New PrimaMultiple
    Friend mvarPrimaNoDevengada As New PrimaMultiple
    ''' <summary>
    ''' Sized 0 To numEdificios with slot 0 left as Nothing, so NumEdificios (UBound) equals the
    ''' building count.
    ''' </summary>
    Private mvarEPEdificio() As PrimaMultiple  ''Contribucion del escenario a la prima del edificio i
    ''acumula las contribuciones de escenarios
    Private mvarPrimasPorCapa As New Hashtable  '' Perdidas esperadas por capa (y por claves de poliza)

    ''' <summary>
    ''' Set only through IndexEsc; only the V2 binary format stores it, so a scenario read with
    ''' LeeBinario keeps 0.
    ''' </summary>
    Private mvarIDEscenario As Integer 'ID del Escenario al cual pertenece

    'Infraestructura adicional para guardar y recuperar informacion serializada.
#Region "Serialización y Objetos Binarios"

    ''' <summary>
    ''' Sets the frequency and name and builds one empty premium per building in slots 1 to
    ''' numEdificios. With numEdificios 0 the array holds only the unused slot 0.
    ''' </summary>
    Sub New(ByVal newFrec As Double, ByVal newName As String, ByVal numEdificios As Integer)
        mvarFrecuencia = newFrec
        mvarNombre = newName
        mvarPerdida = New PerdidaColectivaMultiple()
        ReDim mvarEPEdificio(0 To numEdificios)
        Dim I As Integer
        For I = 1 To numEdificios
            mvarEPEdificio(I) = New PrimaMultiple
        Next I
        mvarPrimaDevengada = New PrimaMultiple
        mvarPrimaNoDevengada = New PrimaMultiple
        AsignarCultura()
    End Sub

    ''' <summary>
    ''' Same as the other constructor, with frequency 0 and an empty name; LeeBinario uses it and
    ''' then overwrites every field it reads.
    ''' </summary>
    Sub New(ByVal numEdificios As Integer)

        mvarFrecuencia = 0
        mvarNombre = ""
        mvarPerdida = New PerdidaColectivaMultiple()
        ReDim mvarEPEdificio(0 To numEdificios)
        Dim I As Integer
        For I = 1 To numEdificios
            mvarEPEdificio(I) = New PrimaMultiple
        Next I
        mvarPrimaDevengada = New PrimaMultiple
        mvarPrimaNoDevengada = New PrimaMultiple
        AsignarCultura()
    End Sub

    ''' <summary>
    ''' Chooses the resource culture from the current thread culture: "en-US" gives "en" and
    ''' English, while "fr-FR" gives "fr" and Spanish.
    ''' </summary>
    Private Sub AsignarCultura()
        ' Inyecta la cultura y la fija para ese hilo ***
        Dim s As String = CultureInfo.CurrentCulture.Name
        ' A culture name shorter than two characters is kept as it is. Any language other
        ' than English falls back to Spanish.
        If s.Length >= 2 Then s = s.Substring(0, 2)
        ' Obtiene las dos primeras letras del Lenguaje

        s = s.ToLower()

        Dim culture As New CultureInfo("es")
        ' Default Spanish

        If s = "en" Then
            culture = New CultureInfo("en")
            ' Opcional Ingles
        End If

        ' Textos.Culture is a shared setting of the resource class, so each new scenario sets it
        ' again for every text lookup in the process.
        My.Resources.Textos.Culture = culture
    End Sub

    ''' <summary>
    ''' Drops the per-building premiums once they have been added into a hazard. UBound of the empty
    ''' array is -1, so NumEdificios then returns -1 and loops from 1 to NumEdificios do not run.
    ''' </summary>
    Public Sub EliminarEPEdificio()
        ReDim mvarEPEdificio(-1)
    End Sub

    ''' <summary>
    ''' Almacena los resultados del escenario en formato binario.
    ''' </summary>
    ''' <param name="bw">Manejador de archivo binario que almacena el Escenario.</param>
    ''' <remarks>Esta función esta sujeta a cambios.</remarks>
    Public Sub GuardarBinario(ByVal bw As BinaryWriter)
        ' The order is count, loss, frequency, name, earned, unearned, then buildings 1 to n;
        ' LeeBinario reads in exactly this order.
        bw.Write(NumEdificios)
        mvarPerdida.GuardarBinario(bw)
        bw.Write(mvarFrecuencia)
        bw.Write(mvarNombre)

        mvarPrimaDevengada.GuardarBinario(bw)
        mvarPrimaNoDevengada.GuardarBinario(bw)
        Dim I As Integer
        For I = 1 To NumEdificios
            ' Slot 0 is never written, which matches the reader's loop from 1.
            mvarEPEdificio(I).GuardarBinario(bw)
        Next I
    End Sub

    ''' <summary>
    ''' El objetivo es ahorrar memoria guardando solo la amenaza retenida.
    ''' </summary>
    ''' <param name="bw">BinaryWriter.</param>
    ''' <remarks></remarks>
    Public Sub GuardarBinarioV2(ByVal bw As BinaryWriter, Optional ByVal guardarGroundUp As Boolean = False, Optional ByVal DC As Boolean = False, Optional ByVal zagr As Boolean = False, Optional ByVal guardarCesion As Boolean = False)

        ' Same layout as GuardarBinario up to the unearned premium, then writes IndexEsc in place
        ' of the building premiums; only LeeBinarioV2 can read it.
        bw.Write(NumEdificios)
        mvarPerdida.GuardarBinario(bw)
        bw.Write(mvarFrecuencia)
        bw.Write(mvarNombre)

        mvarPrimaDevengada.GuardarBinario(bw)
        mvarPrimaNoDevengada.GuardarBinario(bw)

        bw.Write(Me.IndexEsc)

    End Sub

    ''' <summary>
    ''' Construye una nueva instancia de la clase llamando al flujo de Bytes almacenado en el
    '''  Archivo binario.
    ''' </summary>
    ''' <param name="br">Manejador de archivos binarios.</param>
    ''' <returns>Instacia de clase "ResultadosEscenario" con valores de archivo leido.</returns>
    ''' <remarks></remarks>
    Public Shared Function LeeBinario(ByVal br As BinaryReader) As ResultadosEscenario

        ' The building count comes first because the constructor needs it to size the array before
        ' the building premiums can be read.
        Dim numEdificios As Integer = br.ReadInt32()
        Dim esc As New ResultadosEscenario(numEdificios)
        ' Each component is replaced by a newly read object rather than filled in, so the empty
        ' objects made by the constructor are dropped.
        esc.mvarPerdida = PerdidaColectivaMultiple.LeerBinario(br)
        esc.mvarFrecuencia = br.ReadDouble()
        esc.mvarNombre = br.ReadString()

        esc.mvarPrimaDevengada = PrimaMultiple.LeerBinario(br)
        esc.mvarPrimaNoDevengada = PrimaMultiple.LeerBinario(br)

        Dim I As Integer
        For I = 1 To numEdificios
            esc.mvarEPEdificio(I) = PrimaMultiple.LeerBinario(br)
        Next I

        Return esc
    End Function

    ''' <summary>
    ''' El objetivo es ahorrar espacio de memoria. Por esto solo guardaremos la amenza que retiene la UW.
    ''' </summary>
    ''' <param name="br">BinaryReader.</param>
    ''' <returns>ResultadosEscenario.</returns>
    ''' <remarks></remarks>
    Public Shared Function LeeBinarioV2(ByVal br As BinaryReader, Optional ByVal cargaGroundUp As Boolean = False, Optional ByVal DC As Boolean = False, Optional ByVal zagr As Boolean = False, Optional ByVal cargaCesion As Boolean = False) As ResultadosEscenario

        ' The building array gets numEdificios empty premiums, since the V2 format holds no
        ' building data.
        Dim numEdificios As Integer = br.ReadInt32()
        Dim esc As New ResultadosEscenario(numEdificios)
        esc.mvarPerdida = PerdidaColectivaMultiple.LeerBinario(br)
        esc.mvarFrecuencia = br.ReadDouble()
        esc.mvarNombre = br.ReadString()

        esc.mvarPrimaDevengada = PrimaMultiple.LeerBinario(br)
        esc.mvarPrimaNoDevengada = PrimaMultiple.LeerBinario(br)

        ' Last field of the V2 layout, written by GuardarBinarioV2 after the unearned premium.
        esc.IndexEsc = br.ReadInt32()

        Return esc

    End Function

#End Region

#Region "Propiedades"

    ''' <summary>
    ''' Calcula la contribución a la prima.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property ContribucionAPrima() As PrimaMultiple
        Get
            ' Expected loss of each class times the annual frequency; an expected total loss of
            ' 1000 at frequency 0.01 adds 10 to the total premium.
            Dim S As Double = mvarPerdida.Total.Esperanza * mvarFrecuencia
            Dim SR As Double = mvarPerdida.Retenida.Esperanza * mvarFrecuencia
            Dim SH As Double = mvarPerdida.Humana.Esperanza * mvarFrecuencia
            Dim P As New PrimaMultiple(S, SR, SH)
            Return P
        End Get
    End Property

    ''' <summary>
    ''' Default property, so newEsc(ii) returns building ii; valid indexes are 1 to NumEdificios,
    ''' and index 0 holds Nothing.
    ''' </summary>
    Default Public ReadOnly Property EPEdificio(ByVal index As Integer) As PrimaMultiple
        Get
            Return mvarEPEdificio(index)
        End Get
    End Property

    Public ReadOnly Property NumEdificios() As Integer
        Get
            If mvarEPEdificio Is Nothing Then
                Return 0
            Else
                ' UBound is the building count because slot 0 is unused; it gives -1 after
                ' EliminarEPEdificio.
                Return UBound(mvarEPEdificio)
            End If
        End Get
    End Property
    Public ReadOnly Property Perdida() As PerdidaColectivaMultiple
        Get
            Return mvarPerdida
        End Get
    End Property
    Public ReadOnly Property Frecuencia() As Double
        Get
            Return mvarFrecuencia
        End Get
    End Property
    Public ReadOnly Property Nombre() As String
        Get
            Return mvarNombre
        End Get
    End Property
    ''' <summary>
    ''' Per-layer premiums keyed by policy key; each value is a Double array indexed from 1. It is
    ''' not part of either binary format.
    ''' </summary>
    Public ReadOnly Property PrimasPorCapa() As Hashtable
        Get
            Return mvarPrimasPorCapa
        End Get
    End Property


    Public Property IndexEsc() As Integer
        Get
            Return mvarIDEscenario
        End Get
        Set(ByVal Value As Integer)
            mvarIDEscenario = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Copies the loss, frequency, name, building premiums and earned and unearned premium from
    ''' another scenario. Building premiums become new PrimaMultiple objects, while PrimasPorCapa
    ''' and IndexEsc are not copied.
    ''' </summary>
    Public Sub IgualaCon(ByVal newResEscenario As ResultadosEscenario)
        mvarPerdida.IgualaCon(newResEscenario.mvarPerdida)
        mvarFrecuencia = newResEscenario.mvarFrecuencia
        mvarNombre = newResEscenario.mvarNombre
        ReDim mvarEPEdificio(0 To newResEscenario.NumEdificios)
        Dim I As Integer
        For I = 1 To newResEscenario.NumEdificios
            mvarEPEdificio(I) = New PrimaMultiple(newResEscenario.mvarEPEdificio(I))
        Next
#Region " Primas devengada y no devengada"
        mvarPrimaDevengada.IgualaCon(newResEscenario.mvarPrimaDevengada)
        mvarPrimaNoDevengada.IgualaCon(newResEscenario.mvarPrimaNoDevengada)
#End Region

    End Sub

    Public Sub SetEPEdificio(ByVal index As Integer, ByVal EP As PrimaMultiple, ByVal facDev As Double, ByVal facNoDev As Double)
        ' Overwrites the building slot, but the earned and unearned premium keep adding up.
        ' Calling it twice for one building therefore counts that building twice in them.
        mvarEPEdificio(index).IgualaCon(EP)
        ' Example: EP total 200 at frequency 0.05 gives aux 10; with facDev 0.25 and facNoDev 0.75
        ' the earned premium gains 2.5 and the unearned gains 7.5.
        Dim aux As PrimaMultiple = EP * Me.Frecuencia
        mvarPrimaDevengada += aux * facDev
        mvarPrimaNoDevengada += aux * facNoDev
    End Sub

    Public Sub AgregaPerdidaDePoliza(ByVal newloss As PerdidaColectivaMultiple)
        mvarPerdida.AgregaColectivaMultiple(newloss)
    End Sub
    Public Sub AgregaPerdidaIndividual(ByVal newloss As PerdidaIndividualMultiple)
        mvarPerdida.AgregaIndividualMultiple(newloss)
    End Sub


    ''' - <summary>
    ''' Almacena las contribuciones a la prima en primas por capa de las pólizas.
    ''' </summary>
    ''' - <param name="clavePoliza"></param>
    ''' - <param name="EspCapas"></param>
    ''' - <param name="frec"></param>
    ''' - <remarks></remarks>
    Public Sub AgregaPrimasPorCapa(ByVal clavePoliza As String, ByVal EspCapas() As Double, ByVal frec As Double)

        ' Existing policy: each layer from 1 to the stored array's upper bound gains EspCapas(i)
        ' times frec.
        If mvarPrimasPorCapa.ContainsKey(clavePoliza) Then
            Dim pdas() As Double = mvarPrimasPorCapa(clavePoliza)
            Dim i As Integer
            For i = 1 To UBound(pdas)
                pdas(i) += EspCapas(i) * frec
            Next
        Else
            ' New policy: the array is sized to EspCapas's upper bound, and slot 0 stays 0 because
            ' the loop starts at 1. EspCapas of (unused, 100, 50) at frec 0.1 gives (0, 10, 5).
            Dim pdas(UBound(EspCapas)) As Double
            Dim i As Integer
            For i = 1 To UBound(pdas)
                pdas(i) += EspCapas(i) * frec
            Next
            Me.mvarPrimasPorCapa.Add(clavePoliza, pdas)
        End If

    End Sub

    ''' - <summary>
    ''' Calcula la probabilidad de excedencia bajo integral, y sobre integral.
    ''' Revisa la integrabilidad de la exposicion retenida.
    ''' </summary>
    ''' - <param name="rho"></param>
    ''' - <remarks></remarks>
    Public Function AjustaIntegrabilidadPerdida(ByVal rho As Double) As String

        'Verificaciones
        If Perdida.Total.Esperanza <= 0 Then
            ' Returns an empty string, with nothing changed, when the total or retained expected
            ' loss is zero or negative; an empty string means no problem.
            Return ""
        ElseIf Perdida.Retenida.Esperanza <= 0 Then
            Return ""
        End If

        Dim CasiProp As Double
        ' Share of the expected total loss that is not retained; the tiny addend keeps the
        ' division finite. Total 100 with retained 99.5 gives 0.005.
        CasiProp = (Perdida.Total.Esperanza - Perdida.Retenida.Esperanza) / (Perdida.Total.Esperanza + 1.0E-30)

        'Verificación para importantes perdidas retenidas.
        If CasiProp < 0.01 Then
            ' When less than 1% of the expected loss is ceded, the retained loss is taken to equal
            ' the total and no search is needed.
            mvarPerdida.mvarRetenida.IgualaCon(mvarPerdida.mvarTotal)
            Return ""
        End If

        Dim PerdidaT As PerdidaIndividual = Perdida.Total.ConvierteEnIndividual(rho)
        Dim PerdidaR As PerdidaIndividual = Perdida.Retenida.ConvierteEnIndividual(rho)

        Dim CV_R As Double = PerdidaR.CoeficienteDeVariacion
        Dim CV_T As Double = PerdidaT.CoeficienteDeVariacion
        Dim Corr As Double

        ' Picks the direction in which the retained sigma is scaled on each failed pass: it grows
        ' by 1% when the retained coefficient of variation is below the total's, and otherwise
        ' shrinks by 1%.
        If CV_R < CV_T Then
            Corr = 1.01
        Else
            Corr = 0.99
        End If

        Dim m As Double = 0
        ' The grid ends at the smaller of 99% of the retained exposure and the retained
        ' expectation plus five times the value Perdida.Retenida returns for rho.
        Dim M2 As Double = 0.99 * Perdida.Retenida.Expuesto
        Dim M1 As Double = Perdida.Retenida.Esperanza + 5 * Perdida.Retenida(rho)
        Dim Montos As Double = Math.Min(M2, M1)
        Dim ne As Integer = 20

        'Hace un corrimiento entre m y Montos encontrando una q que cumpla criterio de integrabilidad.
        Dim eps As Double = (Montos - m) / CDbl(ne - 1)
        Dim V(0 To ne) As Double
        Dim P_T As Double, P_R As Double
        Dim q As Double = 0, I As Integer

        'Primer vector de integrabilidad
        For I = 1 To ne
            q = m + (I - 1) * eps
            P_T = PerdidaT.ProbExcedencia(q)
            ' The exceedance probability of the total loss at each point is fixed once, rounded to
            ' 10 decimals, and is the bound the retained curve is checked against.
            V(I) = Math.Round(P_T, 10)
        Next

        Dim MIntentos As Integer = 20
        Dim intentos As Integer = 0
        Dim CumpleEn As Boolean = True
        Dim Imax As Integer = 0
        Do
            intentos += 1
            'Bandera que indica si el corrimiento esta en la integral
            CumpleEn = True
            'Vector retenida que se disminuye iterativamente
            Dim WP_R(0 To ne) As Double
            ' Checks the points from the largest amount down. The first point where the retained
            ' exceedance is more than 0.004 above the total's triggers one sigma rescale, a
            ' rebuild of PerdidaR and a new pass.
            For I = ne To 1 Step -1
                Imax = I
                q = m + (I - 1) * eps
                P_R = PerdidaR.ProbExcedencia(q)
                WP_R(I) = Math.Round(P_R, 10)
                Dim Dif As Double = V(I) - WP_R(I)
                If Dif < -0.004 Then
                    ' The rescale acts on the stored retained loss itself, so the adjustment
                    ' remains after the method returns, even when it ends with the failure
                    ' message.
                    mvarPerdida.mvarRetenida.EscalaSigmaPorFactor(Corr)
                    PerdidaR = mvarPerdida.mvarRetenida.ConvierteEnIndividual(rho)
                    CumpleEn = False
                    Exit For
                End If
            Next
        Loop While Not CumpleEn And (intentos <= MIntentos)

        ' The loop allows up to 21 passes. The message appears only when the last pass still failed, and
        ' Imax is the grid point where the last pass stopped.
        If Not CumpleEn Then
            ' A non-empty string reports failure to the caller; nothing is thrown.
            Return "Se excedió el número de iteraciones en AjustaIntegrabilidad, con I=" & CStr(Imax)
        Else
            Return ""
        End If

    End Function


End Class


''' <summary>
''' Información parcial que conserva las pérdidas a nivel de tempo-escenario.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
<CLSCompliant(True)> _
Public Class ResultadosEscenarioParciales

    ''' <summary>
    ''' Holds its own loss object, which the constructor fills through IgualaCon.
    ''' </summary>
    Private mvarPerdida As New PerdidaColectivaMultiple()
    Private mvarFrecuencia As Double = 0
    Private mvarNombre As String = ""
    Private mvarNumTempo As Integer = 0         'La distingue de otras amenazas.
    Private mvarNumEscenario As Integer = 0     'La distingue de otros tempos

    ''' <summary>
    ''' Argument order is scenario number before tempo, while the fields store them under Tempo and
    ''' Escenario. The loss values go into this object's own instance rather than keeping the
    ''' caller's reference.
    ''' </summary>
    Public Sub New(ByVal perdida As PerdidaColectivaMultiple, ByVal frec As Double, ByVal nombre As String, ByVal numEscenario As Integer, ByVal numTempo As Integer)
        mvarFrecuencia = frec
        mvarNombre = nombre
        mvarPerdida.IgualaCon(perdida)
        mvarNumTempo = numTempo
        mvarNumEscenario = numEscenario
    End Sub

    Public ReadOnly Property Perdida() As PerdidaColectivaMultiple
        Get
            Return mvarPerdida
        End Get
    End Property
    Public ReadOnly Property Frecuencia() As Double
        Get
            Return mvarFrecuencia
        End Get
    End Property
    Public ReadOnly Property Nombre() As String
        Get
            Return mvarNombre
        End Get
    End Property
    Public ReadOnly Property Tempo() As Integer
        Get
            Return mvarNumTempo
        End Get
    End Property
    Public ReadOnly Property Escenario() As Integer
        Get
            Return mvarNumEscenario
        End Get
    End Property

End Class


''' <summary>
''' ComparadorEscenariosParciales
''' </summary>
''' <remarks>Clase Auxiliar para comparar escenarios parciales y ordenar en forma decreciente.</remarks>
Public Class ComparadorEscenariosParciales
    Implements System.Collections.IComparer

    ''' <summary>
    ''' Chooses whether the expected loss alone or expected loss times frequency is compared.
    ''' </summary>
    Private mvarCriterio As Criterio
    Private mvarClase As ClaseDePerdida

    Public Sub New(ByVal crit As Criterio, ByVal clase As ClaseDePerdida)
        mvarCriterio = crit
        mvarClase = clase
    End Sub

    ''' <summary>
    ''' Returns -1 when x ranks higher, so ArrayList.Sort puts the largest values first.
    ''' </summary>
    Public Function Compare(ByVal x As Object, _
            ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' Compara objetos  
        ' De acuerdo al criterio y el tipo de clase (retenida, etc)
        Dim result As Integer
        Dim r1 As ResultadosEscenarioParciales = CType(x, ResultadosEscenarioParciales)
        Dim r2 As ResultadosEscenarioParciales = CType(y, ResultadosEscenarioParciales)
        ' Compara que r1 sea el mayor  

        Dim v1 As Double = r1.Perdida.PorClase(mvarClase).Esperanza
        Dim v2 As Double = r2.Perdida.PorClase(mvarClase).Esperanza

        ' Any criterion other than MayorPerdidaFrecuencia, including the aliases Esperanza and
        ' normal, compares the expected loss alone.
        If mvarCriterio = Criterio.MayorPerdidaFrecuencia Then
            v1 *= r1.Frecuencia
            v2 *= r2.Frecuencia
        End If

        ' Example: r1 with 1000 at frequency 0.01 scores 10 and r2 with 500 at frequency 0.05
        ' scores 25; dif is -15, the result is 1, and r2 sorts first.
        Dim dif As Double = v1 - v2

        If dif < 0 Then
            Return 1
        ElseIf dif = 0 Then
            Return 0
        ElseIf dif > 0 Then
            Return -1
        End If
        Return result
    End Function
End Class


''' <summary>
''' Información relacionada con la amenaza
''' </summary>
''' <remarks></remarks>
<Serializable()> _
<CLSCompliant(True)> _
Public Class ResultadosAmenaza

    ''' <summary>
    ''' When False, GetMayoresEscenarios returns Nothing.
    ''' </summary>
    Private mvarActiva As Boolean
    ''' <summary>
    ''' Sum of ContribucionAPrima over the scenarios added.
    ''' </summary>
    Private mvarPrima As New PrimaMultiple
    Private mvarPrimaDevengada As New PrimaMultiple           'Para clausula add on
    Private mvarPrimaNoDevengada As New PrimaMultiple         'Para clausula add on
    ''' <summary>
    ''' Holds the largest exposure seen for each loss class, taken separately; the three maxima may
    ''' come from different scenarios.
    ''' </summary>
    Private mvarMaxExpuesto As New PrimaMultiple
    ''' <summary>
    ''' Largest total mvarSumaEP times frequency among the scenarios added; it starts at -1e20 so
    ''' that the first scenario added sets it.
    ''' </summary>
    Private mvarEPMax As Double
    ''' <summary>
    ''' Index of the scenario that holds mvarEPMax; it stays 0 until a scenario is added.
    ''' </summary>
    Private mvarEscPmax As Integer
    ''' <summary>
    ''' The scenario arrays below share the index range 1 to NumEscenarios, with slot 0 unused.
    ''' </summary>
    Private mvarPerdida() As PerdidaColectivaMultiple
    Private mvarFrecuencia() As Double
    Private mvarNombre() As String
    Private mvarPrimaEdificio() As PrimaMultiple
    Private mvarPrimasPorCapa As New Hashtable  '' Perdidas esperadas por capa (y por claves de poliza)


    ''' <summary>
    ''' Returns a deep copy made by CopiaProfunda.SuperClon; the class is marked Serializable.
    ''' </summary>
    Public Function SuperClon() As ResultadosAmenaza
        Return WELTEZO.CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    ''' <summary>
    ''' The True argument makes any call to this method a compile error, so copies go through
    ''' SuperClon.
    ''' </summary>
    <Obsolete("Reemplazar este método con SuperClon", True)> _
    Public Sub IgualaCon(ByVal newR As ResultadosAmenaza)
        mvarActiva = newR.mvarActiva
        mvarPrima.IgualaCon(newR.mvarPrima)
        mvarPrimaDevengada.IgualaCon(newR.mvarPrimaDevengada)
        mvarPrimaNoDevengada.IgualaCon(newR.mvarPrimaNoDevengada)
        ReDim mvarPerdida(0 To newR.NumEscenarios)
        ReDim mvarFrecuencia(0 To newR.NumEscenarios)
        ReDim mvarNombre(0 To newR.NumEscenarios)
        Dim I As Integer
        For I = 1 To newR.NumEscenarios
            mvarPerdida(I) = New PerdidaColectivaMultiple()
            mvarPerdida(I).IgualaCon(newR.mvarPerdida(I))
            mvarFrecuencia(I) = newR.mvarFrecuencia(I)
            mvarNombre(I) = newR.mvarNombre(I)
        Next
        ReDim mvarPrimaEdificio(0 To newR.NumEdificios)
        For I = 1 To newR.NumEdificios
            mvarPrimaEdificio(I) = New PrimaMultiple(newR.mvarPrimaEdificio(I))
        Next
        mvarEPMax = newR.mvarEPMax
        mvarEscPmax = newR.mvarEscPmax
    End Sub

    ''' <summary>
    ''' PrimasPorCapa
    ''' </summary>
    ''' <value></value>
    ''' <remarks>Contribuciones a la prima por capa de las pólizas</remarks>
    Public ReadOnly Property PrimasPorCapa() As Hashtable
        Get
            Return mvarPrimasPorCapa
        End Get
    End Property


#Region "Propiedades"

    Public ReadOnly Property MaximoValorExpuesto() As PrimaMultiple
        Get
            Return mvarMaxExpuesto
        End Get
    End Property
    Public ReadOnly Property ContribucionMaximaPrima() As Double
        Get
            Return mvarEPMax
        End Get
    End Property
    Public ReadOnly Property NumEscenarioCrítico() As Integer
        Get
            Return mvarEscPmax
        End Get
    End Property
    ''' <summary>
    '''  PrimaEdificio
    ''' </summary>
    ''' <value></value>
    ''' <remarks>Almacena la prima esperada por edificio; PrimaEdificio(i) es la del edificio i.</remarks>
    Public Property PrimaEdificio() As PrimaMultiple()
        Set(ByVal Value() As PrimaMultiple)
            mvarPrimaEdificio = Value
        End Set
        Get
            Return mvarPrimaEdificio
        End Get
    End Property

    Public ReadOnly Property Prima() As PrimaMultiple
        Get
            Return mvarPrima
        End Get
    End Property
    Public ReadOnly Property PrimaNoDevengada() As PrimaMultiple
        Get
            Return mvarPrimaNoDevengada
        End Get
    End Property
    Public ReadOnly Property PrimaDevengada() As PrimaMultiple
        Get
            Return mvarPrimaDevengada
        End Get
    End Property
    Public ReadOnly Property Perdida(ByVal numEscenario As Integer) As PerdidaColectivaMultiple
        Get
            Return mvarPerdida(numEscenario)
        End Get
    End Property
    Public Property Activa() As Boolean
        Get
            Return mvarActiva
        End Get
        Set(ByVal Value As Boolean)
            mvarActiva = Value
        End Set
    End Property

    Public ReadOnly Property Frecuencia(ByVal index As Integer) As Double
        Get
            Return mvarFrecuencia(index)
        End Get
    End Property
    Public ReadOnly Property NombreEscenario(ByVal numEscenario As Integer) As String
        Get
            Return mvarNombre(numEscenario)
        End Get
    End Property
    ''' <summary>
    ''' Upper bound of the loss array, which equals the scenario count because slot 0 is unused.
    ''' </summary>
    Public ReadOnly Property NumEscenarios() As Integer
        Get
            If mvarPerdida Is Nothing Then
                Return 0
            Else
                Return UBound(mvarPerdida)
            End If
        End Get
    End Property
    Public ReadOnly Property NumEdificios() As Integer
        Get
            If mvarPrimaEdificio Is Nothing Then
                Return 0
            Else
                Return UBound(mvarPrimaEdificio)
            End If
        End Get
    End Property

#End Region

#Region "Constructor"


    ''' <summary>
    ''' Every scenario slot from 1 gets an empty loss, frequency 0 and an empty name, so
    ''' AgregaEscenario can call IgualaCon on its slot without a null check.
    ''' </summary>
    Public Sub New(ByVal newNumEscenarios As Integer, ByVal numEdificios As Integer)
        mvarActiva = True
        mvarPrima.Clear()
        mvarPrimaDevengada.Clear()
        mvarPrimaNoDevengada.Clear()
        ReDim mvarPerdida(0 To newNumEscenarios)
        ReDim mvarFrecuencia(0 To newNumEscenarios)
        ReDim mvarNombre(0 To newNumEscenarios)
        Dim i As Integer = 0
        For i = 1 To newNumEscenarios
            mvarPerdida(i) = New PerdidaColectivaMultiple()
            mvarFrecuencia(i) = 0
            mvarNombre(i) = ""
        Next
        ReDim mvarPrimaEdificio(0 To numEdificios)
        Dim j As Integer
        For j = 1 To numEdificios
            mvarPrimaEdificio(j) = New PrimaMultiple()
        Next

        mvarEscPmax = 0
        mvarEPMax = -1.0E+20
    End Sub
#End Region

#Region "Acumulacion de pérdidas"


    Public Sub AgregaEscenario(ByVal index As Integer, ByRef newEsc As ResultadosEscenario)
        ' The earned and unearned premium are read from the scenario's Friend fields, which
        ' SetEPEdificio has already weighted by frequency.
        mvarPrima += newEsc.ContribucionAPrima
        mvarPrimaDevengada += newEsc.mvarPrimaDevengada
        mvarPrimaNoDevengada += newEsc.mvarPrimaNoDevengada

        ' Keeps a running maximum for each class on its own; a scenario only raises the classes
        ' where it is larger.
        If newEsc.Perdida.Total.Expuesto > mvarMaxExpuesto.Total Then
            mvarMaxExpuesto.mvarTotal = newEsc.Perdida.Total.Expuesto
        End If
        If newEsc.Perdida.Retenida.Expuesto > mvarMaxExpuesto.Retenida Then
            mvarMaxExpuesto.mvarRetenida = newEsc.Perdida.Retenida.Expuesto
        End If
        If newEsc.Perdida.Humana.Expuesto > mvarMaxExpuesto.Humana Then
            mvarMaxExpuesto.mvarHumana = newEsc.Perdida.mvarHumana.Expuesto
        End If

        ' The loss values are put into this hazard's own object for the slot, and adding a second
        ' scenario with the same index replaces them.
        mvarPerdida(index).IgualaCon(newEsc.Perdida)
        mvarFrecuencia(index) = newEsc.Frecuencia
        mvarNombre(index) = newEsc.Nombre

        ' The critical scenario is chosen by total mvarSumaEP times frequency, which is a
        ' different measure from ContribucionAPrima.
        If newEsc.Perdida.mvarTotal.mvarSumaEP * newEsc.Frecuencia > mvarEPMax Then
            mvarEPMax = newEsc.Perdida.mvarTotal.mvarSumaEP * newEsc.Frecuencia
            mvarEscPmax = index
        End If
        Dim n As Integer = newEsc.NumEdificios
        Dim ii As Integer

        For ii = 1 To n
            ' Each building premium gains the scenario's share times its frequency: a share of 40
            ' at frequency 0.02 adds 0.8.
            mvarPrimaEdificio(ii) += newEsc(ii) * newEsc.Frecuencia
        Next

        Dim pdasPorCapaPol As DictionaryEntry
        ' Per-layer arrays of policies already present are summed slot by slot from 1; new
        ' policies are added under their key.
        For Each pdasPorCapaPol In newEsc.PrimasPorCapa
            Dim ID As String = pdasPorCapaPol.Key
            Dim pdas() As Double = pdasPorCapaPol.Value

            If mvarPrimasPorCapa.ContainsKey(ID) Then

                Dim PrimasCapas0 As Double() = mvarPrimasPorCapa(ID)
                Dim PrimasCapas As Double() = pdasPorCapaPol.Value

                Dim i As Integer
                For i = 1 To UBound(PrimasCapas0)
                    PrimasCapas0(i) += PrimasCapas(i)
                Next

            Else
                ' Stores the scenario's own array, not a copy, so later sums into this key also
                ' change the array held by that scenario.
                Me.mvarPrimasPorCapa.Add(pdasPorCapaPol.Key, pdasPorCapaPol.Value)
            End If

        Next

        ' Must come after the building loop, since it empties the scenario's building array;
        ' newEsc.NumEdificios is -1 afterwards.
        newEsc.EliminarEPEdificio()
    End Sub

    ''' <summary>
    ''' Same as AgregaEscenario, except that the loss is added to the loss already in the slot, and
    ''' building premiums are neither summed nor removed from the scenario.
    ''' </summary>
    Public Sub AgregaEscenarioV2(ByVal index As Integer, ByRef newEsc As ResultadosEscenario)
        mvarPrima += newEsc.ContribucionAPrima
        mvarPrimaDevengada += newEsc.mvarPrimaDevengada
        mvarPrimaNoDevengada += newEsc.mvarPrimaNoDevengada

        If newEsc.Perdida.Total.Expuesto > mvarMaxExpuesto.Total Then
            mvarMaxExpuesto.mvarTotal = newEsc.Perdida.Total.Expuesto
        End If
        If newEsc.Perdida.Retenida.Expuesto > mvarMaxExpuesto.Retenida Then
            mvarMaxExpuesto.mvarRetenida = newEsc.Perdida.Retenida.Expuesto
        End If
        If newEsc.Perdida.Humana.Expuesto > mvarMaxExpuesto.Humana Then
            mvarMaxExpuesto.mvarHumana = newEsc.Perdida.mvarHumana.Expuesto
        End If
        ' The constructor fills every slot, so the merge branch is the usual one and repeated
        ' calls for one index add up; frequency and name come from the last call.
        If mvarPerdida(index) IsNot Nothing Then
            mvarPerdida(index).AgregaColectivaMultiple(newEsc.Perdida)
        Else
            ' Stores the scenario's own loss object rather than a copy.
            mvarPerdida(index) = newEsc.Perdida
        End If

        mvarFrecuencia(index) = newEsc.Frecuencia
        mvarNombre(index) = newEsc.Nombre

        If newEsc.Perdida.mvarTotal.mvarSumaEP * newEsc.Frecuencia > mvarEPMax Then
            mvarEPMax = newEsc.Perdida.mvarTotal.mvarSumaEP * newEsc.Frecuencia
            mvarEscPmax = index
        End If

        Dim pdasPorCapaPol As DictionaryEntry
        For Each pdasPorCapaPol In newEsc.PrimasPorCapa

            If mvarPrimasPorCapa.ContainsKey(pdasPorCapaPol.Key) Then

                Dim PrimasCapas0 As Double() = mvarPrimasPorCapa(pdasPorCapaPol.Key)
                Dim PrimasCapas As Double() = pdasPorCapaPol.Value

                Dim i As Integer
                For i = 1 To UBound(PrimasCapas0)
                    PrimasCapas0(i) += PrimasCapas(i)
                Next

            Else
                Me.mvarPrimasPorCapa.Add(pdasPorCapaPol.Key, pdasPorCapaPol.Value)
            End If

        Next
    End Sub

    Public Sub EliminaPrimasPorEdificio()
        ' Keeps only the unused slot 0, so NumEdificios becomes 0 and GuardarDatos writes no
        ' building premiums.
        ReDim mvarPrimaEdificio(0 To 0)
    End Sub


#End Region

#Region "Lista escenarios mas importantes"

    ''' <summary>
    ''' Returns up to NumMayores scenarios ordered from the largest, each tagged with its slot
    ''' number and the given tempo.
    ''' </summary>
    Public Function GetMayoresEscenarios(ByVal Tipo As ClaseDePerdida, _
            ByVal NumMayores As Integer, ByVal NumTempo As Integer, ByVal MiCriterio As Criterio) As ArrayList

        'Metodo para obtener los escenarios mas importantes
        ' guardados
        If Not Activa Then Return Nothing
        Dim Escenarios As New ArrayList
        Dim er As ComparadorEscenariosParciales

        Dim newER As ResultadosEscenarioParciales

        Dim i As Integer
        For i = 1 To NumEscenarios
            newER = New ResultadosEscenarioParciales(mvarPerdida(i), _
                mvarFrecuencia(i), mvarNombre(i), i, NumTempo)
            Escenarios.Add(newER)
        Next

        ' Ordenar
        er = New ComparadorEscenariosParciales(MiCriterio, Tipo)
        Escenarios.Sort(er)
        ' With 50 scenarios and NumMayores 10 this returns the first 10 after sorting; when
        ' NumMayores exceeds the count, all of them are returned.
        Return Escenarios.GetRange(0, System.Math.Min(NumMayores, Escenarios.Count))

    End Function

#End Region

#Region "Guardado y Lectura Binaria Directa"


    ''' - <summary>
    ''' Guarda en forma binaria la información del archivo completa.
    ''' </summary>
    ''' - <param name="bw"></param>
    ''' - <remarks>Estfunco esta sujeta a cambios.</remarks>
    Public Sub GuardarDatos(ByRef bw As BinaryWriter)

        Try
            ' Layout: scenario count, building count, active flag, the four premiums, mvarEPMax,
            ' critical index, then loss, frequency and name for each scenario, then building
            ' premiums; CargarDatos reads in the same order.
            bw.Write(NumEscenarios)
            bw.Write(NumEdificios)
            bw.Write(mvarActiva)

            mvarPrima.GuardarBinario(bw)
            mvarPrimaDevengada.GuardarBinario(bw)
            mvarPrimaNoDevengada.GuardarBinario(bw)
            mvarMaxExpuesto.GuardarBinario(bw)
            bw.Write(mvarEPMax)
            bw.Write(mvarEscPmax)

            Dim i As Integer
            For i = 1 To NumEscenarios
                mvarPerdida(i).GuardarBinario(bw)
                bw.Write(mvarFrecuencia(i))
                bw.Write(mvarNombre(i))
            Next

            For i = 1 To NumEdificios
                mvarPrimaEdificio(i).GuardarBinario(bw)
            Next

        Catch fileEx As Exception
            ' Any failure is thrown again as a Win32Exception that keeps only the message,
            ' prefixed with "(SaveData) ".
            Throw (New Win32Exception("(SaveData) " + fileEx.Message))
        End Try

    End Sub


    ''' - <summary>
    ''' Lee información binaria del archivo y construye un objeto de la clase Amenaza con
    ''' datos.
    ''' </summary>
    ''' - <param name="br">BinaryReader.</param>
    ''' - <returns><see cref="ResultadosAmenaza"/></returns>
    ''' - <remarks></remarks>
    Public Shared Function CargarDatos(ByRef br As BinaryReader) As ResultadosAmenaza
        ' The two counts are read outside the Try, so a failure here is not wrapped with
        ' "(LoadData)".
        Dim numEscenarios As Integer = br.ReadInt32()
        Dim numEdificios As Integer = br.ReadInt32()
        Dim res As ResultadosAmenaza

        Try
            ' The constructor sizes the arrays from the counts just read; each slot is then
            ' replaced by the object read from the stream.
            res = New ResultadosAmenaza(numEscenarios, numEdificios)
            res.mvarActiva = br.ReadBoolean()
            res.mvarPrima = PrimaMultiple.LeerBinario(br)
            res.mvarPrimaDevengada = PrimaMultiple.LeerBinario(br)
            res.mvarPrimaNoDevengada = PrimaMultiple.LeerBinario(br)
            res.mvarMaxExpuesto = PrimaMultiple.LeerBinario(br)
            res.mvarEPMax = br.ReadDouble()
            res.mvarEscPmax = br.ReadInt32()

            Dim i As Integer
            For i = 1 To numEscenarios
                res.mvarPerdida(i) = PerdidaColectivaMultiple.LeerBinario(br)
                res.mvarFrecuencia(i) = br.ReadDouble()
                res.mvarNombre(i) = br.ReadString()
            Next
            For i = 1 To numEdificios
                res.mvarPrimaEdificio(i) = PrimaMultiple.LeerBinario(br)
            Next


        Catch fileEx As Exception
            Throw (New Win32Exception("(LoadData) " + fileEx.Message))
        End Try

        ' PrimasPorCapa is not part of the layout, so a loaded result starts with an empty table.
        Return res
    End Function

#End Region


End Class


''' <summary>
''' Selects the loss class that PorClase returns in ComparadorEscenariosParciales and
''' GetMayoresEscenarios.
''' </summary>
<CLSCompliant(True)> _
Public Enum ClaseDePerdida
    Total = 1
    Retenida = 2
    Humana = 3
End Enum

''' <summary>
''' Criterios para cálculo de escenarios parciales.
''' </summary>
''' <remarks></remarks>
<CLSCompliant(True)> _
Public Enum Criterio
    ''' <summary>
    ''' Se obtendrán escenarios con pérdida máxima.
    ''' </summary>
    ''' <remarks></remarks>
    MayorPerdida = 1

    ''' <summary>
    ''' Se obtendrán escenarios con pérdida * frecuencia máximas
    ''' </summary>
    ''' <remarks></remarks>
    MayorPerdidaFrecuencia = 2

    ''' <summary>
    ''' Nombres con que las otras partes piden el criterio de pérdida máxima.
    ''' </summary>
    Esperanza = MayorPerdida
    ''' <summary>
    ''' Esperanza and normal equal MayorPerdida, so the comparer treats them exactly like it.
    ''' </summary>
    normal = MayorPerdida
End Enum
