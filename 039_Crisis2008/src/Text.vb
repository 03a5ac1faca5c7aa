Namespace Text

    <CLSCompliant(True)> Public Module Text

        ''' <summary>
        ''' Splits a line of an attenuation table on blanks, tabs, commas or semicolons and puts the
        ''' fields, as text, in Campos from index 1 on (Campos grows when it is too small). Returns
        ''' the number of fields.
        ''' </summary>
        Public Function Descifra(ByVal Linea As String, ByRef Campos() As String) As Integer
            If Linea Is Nothing Then Return 0
            Dim Partes() As String = Linea.Split({" "c, ","c, ControlChars.Tab, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            If Campos Is Nothing OrElse UBound(Campos) < Partes.Length Then ReDim Preserve Campos(Partes.Length)
            For i As Integer = 0 To Partes.Length - 1
                Campos(i + 1) = Partes(i)
            Next
            Return Partes.Length
        End Function

    End Module

End Namespace
