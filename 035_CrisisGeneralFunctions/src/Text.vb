''' <summary>
''' Text helpers for the data files: numbers out of a line, and file-name pieces.
''' </summary>
<CLSCompliant(True)> Public Module Text

    Private ReadOnly Separadores() As Char = {" "c, ","c, ControlChars.Tab, ";"c}

    ''' <summary>
    ''' Splits a line on blanks, tabs, commas or semicolons and puts the fields in Vector from
    ''' index 1 on: a number (read with "." as decimal point) as Double, anything else as its text
    ''' without quotes. Vector grows when it is too small. Returns the number of fields.
    ''' </summary>
    Public Function Descifra(ByVal Linea As String, ByRef Vector() As Object) As Integer
        If Linea Is Nothing Then Return 0
        Dim Campos() As String = Linea.Split(Separadores, StringSplitOptions.RemoveEmptyEntries)
        If Vector Is Nothing OrElse UBound(Vector) < Campos.Length Then ReDim Preserve Vector(Campos.Length)
        Dim Numero As Double
        For i As Integer = 0 To Campos.Length - 1
            Dim Campo As String = Campos(i).Trim(""""c)
            If Double.TryParse(Campo, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Numero) Then
                Vector(i + 1) = Numero
            Else
                Vector(i + 1) = Campo
            End If
        Next
        Return Campos.Length
    End Function

    ''' <summary>
    ''' The name without its extension, keeping the folder: "c:\d\mapa.shp" gives "c:\d\mapa".
    ''' </summary>
    Public Function QuitaExtension(ByVal Nombre As String) As String
        Dim Punto As Integer = PosicionPunto(Nombre)
        If Punto < 0 Then Return Nombre
        Return Nombre.Substring(0, Punto)
    End Function

    ''' <summary>
    ''' The name without its folder, with either kind of slash: "c:\d\mapa.shp" gives "mapa.shp".
    ''' </summary>
    Public Function QuitaPath(ByVal Nombre As String) As String
        Return Nombre.Substring(Nombre.LastIndexOfAny({"\"c, "/"c}) + 1)
    End Function

    ''' <summary>
    ''' The extension without the dot, or "" when there is none: "mapa.shp" gives "shp".
    ''' </summary>
    Public Function SacaExtension(ByVal Nombre As String) As String
        Dim Punto As Integer = PosicionPunto(Nombre)
        If Punto < 0 Then Return ""
        Return Nombre.Substring(Punto + 1)
    End Function

    ''' <summary>
    ''' The number formatted with Formato and padded with blanks on the left to Ancho characters.
    ''' </summary>
    Public Function NumberRightJustified(ByVal Valor As Double, ByVal Formato As String, ByVal Ancho As Integer) As String
        Return Format(Valor, Formato).PadLeft(Ancho)
    End Function

    Private Function PosicionPunto(ByVal Nombre As String) As Integer
        Dim Punto As Integer = Nombre.LastIndexOf("."c)
        If Punto < Nombre.LastIndexOfAny({"\"c, "/"c}) Then Return -1
        Return Punto
    End Function

End Module
