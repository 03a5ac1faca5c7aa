''' <summary>
''' Lists the numeric cell types, with alias names that share the values of existing members.
''' TamañoEnBytes turns any of these types into its storage size in bytes.
''' </summary>
<Serializable()> _
<CLSCompliant(True)> _
Public Module Enumeraciones

    <Serializable()> _
    <CLSCompliant(True)> _
    Public Enum TipoVariable
        TipoVacio = 0
        TipoByte = 1
        TipoShort = 2
        TipoInteger = 3
        TipoSingle = 4
        TipoDouble = 5
        TipoLong = 6
        ''' <summary>Nombres con que otras partes piden el tipo de celda: valores reales en
        ''' Single, o ninguno todavía (lo fija la lectura).</summary>
        Razón = TipoSingle
        Real = TipoSingle
        Intensidad = TipoSingle
        Nada = TipoVacio
        Ninguno = TipoVacio
    End Enum

    Public Function TamañoEnBytes(ByVal tv As TipoVariable) As Long
        Dim Tam As Long
        Tam = 0
        Select Case tv
            Case TipoVariable.TipoByte
                Tam = 1
            Case TipoVariable.TipoDouble
                Tam = 8
            Case TipoVariable.TipoInteger
                Tam = 4
            Case TipoVariable.TipoLong
                Tam = 8
            Case TipoVariable.TipoShort
                Tam = 2
            Case TipoVariable.TipoSingle
                Tam = 4
            ' TipoVacio and any unlisted value land here as zero bytes. The aliases need no case
            ' of their own because they share TipoSingle's or TipoVacio's value, so Razón yields 4
            ' and Nada yields 0.
            Case Else
                Tam = 0
        End Select
        TamañoEnBytes = Tam
    End Function

End Module
