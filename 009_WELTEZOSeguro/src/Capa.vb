Option Explicit On
Option Strict On
Option Infer Off
Imports System.IO


''' <summary>
''' Clase para la manipulación de las capas
''' </summary>
''' <remarks>
''' Contiene información de límite, retención, coaseguro y prima
''' </remarks>
<Serializable(), CLSCompliant(True)> Public Structure Capa

	''' <summary>
	''' Capa is a Structure, so reads through the policy indexer or a local variable are copies.
	''' Retencion and Coaseguro are percentages from 0 to 100, as ValidaCapa checks.
	''' </summary>
	Public Limite As Double
	Public Retencion As Double
	Public Coaseguro As Double
	Public Prima As Double
	Public NumeroCapa As String
	''' <summary>Deducible de la capa como lo da la plataforma web; no entra en los cálculos ni en el archivo binario.</summary>
	Public Deducible As Double

       Public Function ValidaCapa(ByVal TipoPoliza As TiposPoliza) As ArrayList
           Dim retVal As New ArrayList


           ' Agrupadas accepts a zero limit; the other types need a positive one.
           If TipoPoliza = TiposPoliza.Agrupadas Then
               If Me.Limite < 0 Then retVal.Add(My.Resources.Idioma.LimiteCapaMenorIgualCero)

           Else
               If Me.Limite <= 0 Then retVal.Add(My.Resources.Idioma.LimiteCapaMenorIgualCero)
           End If

           If Me.Retencion < 0 Then retVal.Add(My.Resources.Idioma.RetencionCapaMenorQueCero)
           If Me.Retencion > 100 Then retVal.Add(My.Resources.Idioma.RetencionCapaMayorQue100)
           If Me.Coaseguro < 0 Then retVal.Add(My.Resources.Idioma.CoaseguroCapaMenorQueCero)
           If Me.Coaseguro > 100 Then retVal.Add(My.Resources.Idioma.CoaseguroCapaMayorQue100)
           If String.IsNullOrEmpty(Me.NumeroCapa) Then retVal.Add(My.Resources.Idioma.NombreCapaNulo)

           Return retVal

       End Function

	''' <summary>
	''' Escribe los atributos de una Capa en archivo o mediante streams.
	''' </summary>
	''' <param name="bw">Objeto de tipo BinaryWriter (serialización binaria)</param>
	Public Sub EscribeBinario(ByVal bw As System.IO.BinaryWriter)
		' Four Doubles, 32 bytes, in the order LeeBinario reads them. CabezaPoliza.LeeBinario
		' checks layer counts against this size. NumeroCapa is not written.
		With bw
			.Write(Me.Limite)
			.Write(Me.Retencion)
			.Write(Me.Coaseguro)
			.Write(Me.Prima)
		End With
	End Sub

	''' <summary>
	''' Función para devolver una Capa desde archivo o mediante streams.
	''' </summary>
	''' <param name="br">Objeto de tipo BinaryReader (deserialización binaria)</param>
	''' <returns>Una capa</returns>
	Public Shared Function LeeBinario(ByVal br As System.IO.BinaryReader) As Capa
		' Lee los atributos en ese mismo orden.
		Return New Capa With {
		.Limite = br.ReadDouble(),
		.Retencion = br.ReadDouble(),
		.Coaseguro = br.ReadDouble(),
		.Prima = br.ReadDouble()}
	End Function

	''' <summary>
	''' Rellena una Capa con valores de diversos tipos: documental y binario.
	''' </summary>
	Public Sub Llena(ByVal newLimite As Double, ByVal newRetencion As Double, ByVal newCoaseguro As Double, ByVal newPrima As Double)
		' NumeroCapa keeps its current value.
		Me.Limite = newLimite
		Me.Retencion = newRetencion
		Me.Coaseguro = newCoaseguro
		Me.Prima = newPrima
	End Sub

	''' <summary>
	''' Obtiene el factor retenido, porcentaje retenido por el asegurador.
	''' </summary>
	''' <value>El porcentaje retenido por el asegurador</value>
       ReadOnly Property FactorRetenido() As Double
           Get
               ' This matches the insurer factor in BrutaANeta. Retention 50 and coinsurance 10
               ' give 0.5 * 0.9 = 0.45.
               Return Me.Retencion / 100.0# * (1.0# - Me.Coaseguro / 100.0#)
           End Get
       End Property

End Structure
