' Builds empty DataTable schemas for error reports, PML results, byte-array images and insurable
' values. It also converts between numbers, hex text and byte arrays, cuts strings and file paths,
' and reads scenario point lists from random-access binary files. Each table builder is
' independent and returns a new table whose columns come in a fixed order, several of them named
' from localized resource strings. Hex handling is a pair: ConvertQueryData turns text into bytes,
' and ConvertResponse, with IntToHex, turns bytes back into text. Scenario reading takes two
' steps: LeeIndiceEscenario reads an index record giving a start record and a count, then
' LeePuntosEscenario reads that many points from the matching points file.
Imports System.Drawing
Public Class CHerramientas

    ''' <summary>
    ''' Returns a new table, named by the argument, with seven String columns taken from
    ''' Multilenguaje resource strings. The column names change with the active resource culture, so
    ''' code that fills rows by name must use the same resource entries.
    ''' </summary>
    Public Function CrearTablaErroresEstructura(ByVal NombreTabla As String) As DataTable

        Dim NuevaTabla As New DataTable(NombreTabla)
        Dim NuevaColumna As DataColumn

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        ' Caption only holds a fixed tag; DataTable looks columns up by ColumnName, never by
        ' Caption.
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.NUMEROPOLIZA
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent"
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.NumeroRegistro
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "ParentItem1"
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.NombreTabla
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "ParentItem2"
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.DescripcionError
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "ParentItem3"
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.TipoError
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "ParentItem4"
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.ClaveError
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent5"
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.NumRegEliminado
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent6"
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        CrearTablaErroresEstructura = NuevaTabla

    End Function

    ''' <summary>
    ''' All three columns are ReadOnly, so each value must be given when the row is built, for
    ''' example through Rows.Add with an array. Once the row belongs to the table, ReadOnly blocks
    ''' any edit.
    ''' </summary>
    Public Function CrearTablaReporteErrores() As DataTable

        Dim NuevaTabla As New DataTable("TBReporteErrores")
        Dim NuevaColumna As DataColumn

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.DescripcionError
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent1"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.FKTBErrores
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent2"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.ClaveError
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent3"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        CrearTablaReporteErrores = NuevaTabla

    End Function

    ''' <summary>
    ''' All five PML columns are String, percentages included. Any numeric formatting or rounding
    ''' must happen before the value goes into the row, and any sorting on these columns is textual.
    ''' </summary>
    Public Function CrearTablaPML() As DataTable

        Dim NuevaTabla As New DataTable("TBPML")
        Dim NuevaColumna As DataColumn

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = "TR"
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent1"
        NuevaColumna.ReadOnly = False
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = "PML Total"
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent4"
        NuevaColumna.ReadOnly = False
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = "PML Tot. (%)"
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent5"
        NuevaColumna.ReadOnly = False
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = "PML Retencion"
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent2"
        NuevaColumna.ReadOnly = False
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = "PML Ret. (%)"
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent3"
        NuevaColumna.ReadOnly = False
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        CrearTablaPML = NuevaTabla

    End Function

    ''' <summary>
    ''' Pairs a String name with a Byte[] cell, so each row carries the raw bytes in memory rather
    ''' than a path.
    ''' </summary>
    Public Function CrearTablaPMLImagen() As DataTable

        Dim NuevaTabla As New DataTable("TBImagenes")
        Dim NuevaColumna As DataColumn

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = "Nombre"
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent1"
        NuevaColumna.ReadOnly = False
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.Byte[]")
        NuevaColumna.ColumnName = "ImgTotal"
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent2"
        NuevaColumna.ReadOnly = False
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        CrearTablaPMLImagen = NuevaTabla

    End Function

    ''' <summary>
    ''' Four Byte[] columns and no key column; each cell holds a whole byte array.
    ''' </summary>
    Public Function CrearTablaXL() As DataTable

        Dim NuevaTabla As New DataTable("TBCapasImg")
        Dim NuevaColumna As DataColumn

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.Byte[]")
        NuevaColumna.ColumnName = "Izq"
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent2"
        NuevaColumna.ReadOnly = False
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.Byte[]")
        NuevaColumna.ColumnName = "Der"
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent3"
        NuevaColumna.ReadOnly = False
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.Byte[]")
        NuevaColumna.ColumnName = "Centro"
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent4"
        NuevaColumna.ReadOnly = False
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.Byte[]")
        NuevaColumna.ColumnName = "IndemRetencion"
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent5"
        NuevaColumna.ReadOnly = False
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        CrearTablaXL = NuevaTabla

    End Function


    '***************************************
    'Instancia las tablas de valores asegurables
    Public Function CrearTablaTBAsegurable() As DataTable

        Dim NuevaTabla As New DataTable("TBAsegurable")
        Dim NuevaColumna As DataColumn

        ' AutoIncrement numbers new rows 0, 1, 2 and so on, using the default seed and step.
        ' Unique adds a constraint, so a duplicate ID throws on insert. ReadOnly does no harm here
        ' because the table fills the value itself.
        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.Int32")
        NuevaColumna.ColumnName = "IDTBAsegurable"
        NuevaColumna.AutoIncrement = True
        NuevaColumna.Caption = "Parent1"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = True
        NuevaTabla.Columns.Add(NuevaColumna)


        ' The three Double amount columns are ReadOnly, so all amounts must be supplied when the
        ' row is created.
        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.Double")
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.Inmueble
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent2"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.Double")
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.Contenidos
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent3"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.Double")
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.Consecuenciales
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent4"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        CrearTablaTBAsegurable = NuevaTabla

    End Function
    Public Function CrearTablaPerdidaEsperada() As DataTable

        ' This table carries the same TableName as the one from CrearTablaReporteErrores. Both
        ' cannot be added to one DataSet unless one of them is renamed first.
        Dim NuevaTabla As New DataTable("TBReporteErrores")
        Dim NuevaColumna As DataColumn

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.Peligro
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent1"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = My.Resources.Multilenguaje.Descripcion
        NuevaColumna.AutoIncrement = False
        NuevaColumna.Caption = "Parent2"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        CrearTablaPerdidaEsperada = NuevaTabla

    End Function

    ''' <summary>
    ''' The six columns are all ReadOnly, and AutoIncrement is left at its default of False. The
    ''' Int32 column is named "Peligro", while the String column "ElPeligro" has the caption
    ''' "Peligro", so lookups by name reach the Int32 column.
    ''' </summary>
    Private Function CrearTablaEscCriticos() As DataTable

        Dim NuevaTabla As New DataTable("TBEscCriticos")
        Dim NuevaColumna As DataColumn

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.Int32")
        NuevaColumna.ColumnName = "Peligro"
        NuevaColumna.Caption = "Parent1"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.Int32")
        NuevaColumna.ColumnName = "NumEscenario"
        NuevaColumna.Caption = "Parent2"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = "Nombre"
        NuevaColumna.Caption = "Parent3"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = "Descripción"
        NuevaColumna.Caption = "Parent4"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = "Color"
        NuevaColumna.Caption = "Parent5"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        NuevaColumna = New DataColumn
        NuevaColumna.DataType = System.Type.GetType("System.String")
        NuevaColumna.ColumnName = "ElPeligro"
        NuevaColumna.Caption = "Peligro"
        NuevaColumna.ReadOnly = True
        NuevaColumna.Unique = False
        NuevaTabla.Columns.Add(NuevaColumna)

        Return NuevaTabla

    End Function

    'Convierte un número en decimal a cualquier base
    Public Function ConversionBaseN(ByVal N As Long, ByVal NumBase As Byte) As String

        'DESCRIPCIÓN: Convierte un número en decimal a cualquier base 

        'PARAMETROS: 
        'N    => Número en decimal que se va a convertir
        'NumBase => Base a la cual se desea convertir el número N
        Dim N2 As String
        ' Starting from an empty string means an unsupported base or a negative N returns ""
        ' without entering the loop.
        ConversionBaseN = ""
        If ((NumBase = 2 Or NumBase = 8 Or NumBase = 10 Or NumBase = 16) And (N >= 0)) Then
            ' The test comes after the body, so N = 0 still produces one digit and returns "0".
            Do
                ' Remainders come out least significant first, so each new digit is put in front.
                ' For N = 26 in base 16: 26 Mod 16 = 10 gives "A", N becomes 1, which gives "1",
                ' and the result is "1A".
                N2 = Mid("0123456789ABCDEF", N Mod NumBase + 1, 1)
                ConversionBaseN = N2 & ConversionBaseN
                ' Int() floors the floating quotient, which for a non-negative N matches integer
                ' division.
                N = Int(N / NumBase)
            Loop While Not (N = 0)
        End If

    End Function


    'Me devuelve el número de veces que se repite un caracter en una cadena dada
    Public Function NumCaracteresRepeti2(ByVal Cadena As String, _
                                        ByVal Caracter As Char) As Short

        'FUNCIÓN QUE REGRESA EL NÚMERO DE CARÁCTERES QUE SE REPITEN EN UNA CADENA 
        'DADA 
        'PARAMETROS 
        'Cadena: Cadena en el que se va buscar la repetición del caracter
        'Caracter: Caracter que se va buscar en la cadena dada
        Dim I As Short
        Dim NumCaracteres As Short

        NumCaracteres = 0

        ' Scans every character once; a Nothing Cadena throws on .Length, and an empty string
        ' returns 0.
        For I = 0 To Cadena.Length - 1
            If Cadena(I) = Caracter Then
                NumCaracteres = NumCaracteres + 1
            End If
        Next I

        NumCaracteresRepeti2 = NumCaracteres

    End Function

    'Me devuelve el número de veces que se repite el caracter y las posiciones donde se ubica
    Public Function NumCaracteresRepetidos(ByVal Cadena As String, _
                                            ByVal Caracter As Char) As Short()

        'FUNCIÓN QUE REGRESA EL NÚMERO DE CARÁCTERES QUE SE REPITEN EN UNA CADENA 
        'DADA 
        'PARAMETROS 
        'Cadena: Cadena en el que se va buscar la repetición del caracter
        'Caracter: Caracter que se va buscar en la cadena dada

        Dim I As Short
        Dim NumCaracteres As Short
        Dim Posiciones() As Short
        ' Slot 0 is kept for the count, so match positions start at index 1.
        ReDim Posiciones(0)

        NumCaracteres = 0

        For I = 0 To Cadena.Length - 1
            If Cadena(I) = Caracter Then
                NumCaracteres = NumCaracteres + 1
                ' The array grows by one slot per match and stores the zero-based index of that
                ' match. For "a,b,c" and "," the result is {2, 1, 3}.
                ReDim Preserve Posiciones(NumCaracteres) 'Moverá las posiciones de los caracteres copiados
                Posiciones(NumCaracteres) = I
            End If
        Next I

        ' The count is written last into slot 0; a string with no match returns {0}.
        Posiciones(0) = NumCaracteres

        NumCaracteresRepetidos = Posiciones

    End Function

    Public Shared Function LlenarBarraProcesoEcenarios(ByVal Valor As Integer) As Boolean

        LlenarBarraProcesoEcenarios = False

    End Function


    Public Function SeparacionString(ByVal Cadena As String, ByVal _
                                        Caracter As Char) As String

        'FUNCIÓN QUE DEVUELVE LA CADENA INICIAL DEL CARACTER DADO PARAMETROS
        'Cadena: cadena de caracteres SeparacionString("IRRITANTE GRADO 1.", ".")
        'REGRESA LA CADENA "IRRITANTE GRADO 1"
        If Not Cadena.IndexOf(Caracter) = -1 Then
            Cadena = Cadena.Substring(0, Cadena.IndexOf(Caracter))
        End If
        SeparacionString = Cadena

    End Function

    'Convierte una cadena hexadecimal en un arreglo de bytes
    Public Shared Function ConvertQueryData(ByVal input As String) As Byte()

        Dim I As Short = 0
        Dim J As Short = 0
        Dim CaracterAlto, CaracterBajo As Char
        Dim Resultado() As Byte
        Dim Cadena As String
        Dim Longitud As Integer
        Dim ValorAlto, ValorBajo As Short

        ' Null or empty input returns a two-element array of zeros, since ValorAlto and ValorBajo
        ' still hold their default 0.
        If String.IsNullOrEmpty(input) Then
            input = ""
            ReDim Resultado(1)
            Resultado(0) = CByte(ValorAlto + ValorBajo)
            Return Resultado
        Else
            ' Upper-casing lets lowercase hex letters go through the same letter rule below.
            Cadena = input.ToUpper()
            Longitud = Cadena.Length
            ' One output byte per pair of input characters; a length of 4 gives indices 0 and 1.
            ReDim Resultado(CInt(Longitud / 2 - 1))
            ' Steps two characters at a time: the first of each pair is the high nibble and the
            ' second the low nibble.
            For I = 0 To Cadena.Length - 1 Step 2
                CaracterAlto = Cadena(I)
                Try
                    CaracterBajo = Cadena(I + 1)
                Catch ex As IndexOutOfRangeException
                    CaracterBajo = "%"c
                End Try
                If CaracterAlto >= "0" And CaracterAlto <= "9" Then
                    ' Digits '0' to '9' (ASCII 48 to 57) map to 0 to 9, and letters minus 55 map
                    ' 'A' to 10 up to 'F' to 15. The high value is multiplied by 16, so "3A" gives
                    ' 3*16 + 10 = 58.
                    ValorAlto = (Asc(CaracterAlto) - 48) * 16
                Else
                    ValorAlto = (Asc(CaracterAlto) - 55) * 16
                End If
                If CaracterBajo >= "0" And CaracterBajo <= "9" Then
                    ValorBajo = Asc(CaracterBajo) - 48
                Else
                    ValorBajo = Asc(CaracterBajo) - 55
                End If
                Resultado(J) = CByte(ValorAlto + ValorBajo)
                J = J + 1
            Next I
            Return Resultado
        End If

    End Function

#Region "Conversion Datos"
    ''' <summary>
    ''' Each byte becomes two hex characters through IntToHex, which writes them least significant
    ''' first, and each pair is then swapped into normal order. Byte 58 gives "A3" and then "3A";
    ''' byte 5 gives "50" and then "05". The array is passed ByRef but not changed. For even-length
    ''' input, this reverses ConvertQueryData.
    ''' </summary>
    Public Shared Function ConvertResponse(ByRef charString As Byte()) As String

        Dim responseString As New System.Text.StringBuilder
        Dim auxString As New System.Text.StringBuilder

        For i As Short = 0 To charString.Length - 1
            responseString.Append(IntToHex(CInt(charString(i)), 2))
        Next i
        ' Swapping by pairs relies on every byte giving exactly two characters, which holds
        ' because a byte is at most FF.
        For K As Short = 0 To responseString.Length - 1 Step 2
            auxString.Append(responseString(K + 1))
            auxString.Append(responseString(K))
        Next K
        Return auxString.ToString
    End Function
    ''' <summary>
    ''' Builds the hex digits from least significant up and appends them in that order, so the text
    ''' comes out reversed. It keeps going while N is above zero or fewer than length characters
    ''' exist, padding with "0". For 300 with length 2 it produces "C21".
    ''' </summary>
    Public Shared Function IntToHex(ByVal decValue As Integer, ByVal length As Short) As String

        Dim TheBuffer As New System.Text.StringBuilder
        Dim aChar As Char
        Dim Residuo, N, Contador As Integer
        N = decValue
        Contador = 0
        'this part of the code is to convert the decimal value to a hexdecimal value
        Do While N > 0 Or Contador < length
            Residuo = N Mod 16
            If Residuo > 9 Then
                ' Chr(Residuo + 55) gives "A" to "F" for 10 to 15, and Chr(Residuo + 48) gives "0"
                ' to "9".
                aChar = Chr(Residuo + 55)
            Else
                aChar = Chr(Residuo + 48)
            End If
            TheBuffer.Append(aChar)
            N = N \ 16
            Contador = Contador + 1
        Loop

        Return TheBuffer.ToString
    End Function

#End Region

    ''' <summary>
    ''' Returns False as soon as the name holds any listed character, including the quote, symbols,
    ''' brackets, hyphen, plus and space. A Nothing name throws inside the Try and also returns
    ''' False. An empty name matches nothing and returns True.
    ''' </summary>
    Public Function NombreTablaCorrecto(ByVal PsNomTabla As String) As Boolean

        Dim I As Integer
        Dim Caracteres() As Char


        Try
            Caracteres = {ControlChars.Quote, "%"c, "="c, "/"c, "@"c, "~"c, "*"c, "|"c, "'"c, "#"c, _
                            "$"c, "%"c, "&"c, "/"c, "("c, ")"c, "?"c, "¿"c, "{"c, "}"c, "<"c, ">"c, "-"c, "+"c, " "c}

            For I = 0 To Caracteres.Length - 1
                If Not PsNomTabla.IndexOf(Caracteres(I)) < 0 Then
                    NombreTablaCorrecto = False
                    Exit Function
                End If
            Next
        Catch ex As Exception
            NombreTablaCorrecto = False
            Exit Function
        End Try
        NombreTablaCorrecto = True

    End Function

    'Obtiene el numero mayor del arreglo dimensionado
    Public Function ObtenerMayor(ByVal Arreglo() As Double) As Double

        ' The running maximum starts at zero, so an array of only negative values returns 0. An
        ' empty array has UBound -1, skips the loop and also returns 0.
        Dim ValorMayor As Double = 0
        Dim I As Integer

        For I = 0 To UBound(Arreglo)
            If Arreglo(I) > ValorMayor Then
                ValorMayor = Arreglo(I)
            End If
        Next I
        Return ValorMayor


    End Function

    Public Sub VerificarSeguridad()

        'Seguridad
        Dim SwId As Long
        Try
            ' End stops the whole application at once. It is not an exception, so the surrounding
            ' Try does not intercept it.
            If Not Seguridad_Valida(SwId) Then End
            Select Case SwId
                Case Is < 1
                    End
                Case Is >= 15
                    If SwId > 30 Then
                    End If
            End Select
        Catch ex As Exception
        End Try


    End Sub

    Private Function Seguridad_Valida(ByRef DR As Long) As Boolean

    End Function

    Public Sub VerificarSeguridad2010()

    End Sub

    ''' <summary>
    ''' The argument is changed in place: on success it keeps only what comes before the last
    ''' backslash, so "C:\dir\file.bin" becomes "C:\dir". With no backslash it returns False and
    ''' leaves the argument as it was. A Nothing argument is caught and returns False.
    ''' </summary>
    Public Function ObtenerSoloRuta(ByRef RutaYNombre As String) As Boolean

        Dim Posicion As Integer

        Try
            If RutaYNombre.Contains("\") Then
                Posicion = RutaYNombre.LastIndexOf("\")
                RutaYNombre = RutaYNombre.Substring(0, Posicion)
                ObtenerSoloRuta = True
            Else
                ObtenerSoloRuta = False
            End If
        Catch ex As Exception
            ObtenerSoloRuta = False
        End Try


    End Function

    ''' <summary>
    ''' Keeps the text after the last backslash, then drops everything from the last dot on, so
    ''' "C:\dir\a.b.bin" becomes "a.b" and returns True. With no dot it returns False, but the
    ''' argument has already been cut to the part after the backslash.
    ''' </summary>
    Public Function ObtenerSoloNombre(ByRef RutaYNombre As String) As Boolean

        Dim Posicion As Integer

        Try
            If RutaYNombre.Contains("\") Then
                'Se obtiene lo que está a la derecha del último \
                Posicion = RutaYNombre.LastIndexOf("\")
                RutaYNombre = RutaYNombre.Substring(Posicion + 1)

                If RutaYNombre.Contains(".") Then

                    'Se quita la extensión a partir del último punto
                    Posicion = RutaYNombre.LastIndexOf(".")
                    RutaYNombre = RutaYNombre.Substring(0, Posicion)
                    ObtenerSoloNombre = True
                Else

                    ObtenerSoloNombre = False

                End If

            Else
                ObtenerSoloNombre = False
            End If
        Catch ex As Exception
            ObtenerSoloNombre = False
        End Try


    End Function


    ''' <summary>
    ''' numEsc is the 1-based record number in the index file, and a value of 0 or less returns
    ''' Nothing. xTipoPeligro 5 or 6 picks the index file and is passed on, so the points come from
    ''' the matching points file. Any other type, a missing file or a failed open also returns
    ''' Nothing.
    ''' </summary>
    Public Function LeeIndiceEscenario(numEsc As Integer, xTipoPeligro As Integer) As PointF()
        'Esta función devuelve el arreglo de puntos del escenario deseado como un vector de 2 columnas 
        'donde la primera corresponde a la longitud y la segunda a la latitud


        Dim RecEscenario As New IndiceEscenario

        Dim Puntos() As PointF

        Dim ArchRec As Integer

        Dim cadNomArch As String
        If numEsc <= 0 Then Return Nothing
        ' FreeFile hands out the next unused file number; nothing is open until FileOpen succeeds.
        ArchRec = FreeFile()

        cadNomArch = ""
        If xTipoPeligro = 5 Then
            cadNomArch = IO.Path.Combine(systemPath, "System", "EscIndInun.bin")
        ElseIf xTipoPeligro = 6 Then
            cadNomArch = IO.Path.Combine(systemPath, "System", "EscIndHur.bin")
        Else
            Return Nothing
        End If

        'Primero verifica la existencia del archivo
        If Not IO.File.Exists(cadNomArch) Then Return Nothing
        Try
            FileOpen(ArchRec, cadNomArch, OpenMode.Random)
        Catch ex As Exception
            FileClose(ArchRec)
            Return Nothing
        End Try

        ' In Random mode FileGet reads record numEsc straight into the structure's fields in their
        ' declaration order.
        FileGet(ArchRec, RecEscenario, numEsc)
        FileClose(ArchRec)

        ' InicioEscenario is the first point record and NumPuntos is passed as the count.
        Puntos = LeePuntosEscenario(RecEscenario.InicioEscenario, RecEscenario.NumPuntos, xTipoPeligro)

        Return Puntos


    End Function
    Public Function LeePuntosEscenario(inicio As Integer, contador As Integer, xTipoPeligro As Integer) As PointF()
        'Esta función devuelve el arreglo de puntos a partir de una posición dada y el número de puntos 
        'requerido 

        Dim lonLatEscenario As Integer
        Dim cadNomArch As String
        Dim recPuntoEscen As New PuntosEscenarioHuracan
        ' PointF(contador) sets the upper bound, so the array has contador + 1 elements, and the
        ' loop below fills all of them. With inicio 10 and contador 3, records 10 to 13 become
        ' four points.
        Dim PuntosCargados() As PointF = New PointF(contador) {}
        ' A start record is accepted only from 1 to 1236; anything else returns Nothing before any
        ' file work.
        If inicio <= 0 Or inicio > 1236 Then Return Nothing
        If xTipoPeligro = 5 Then
            cadNomArch = IO.Path.Combine(systemPath, "System", "EscPunInun.bin")
        ElseIf xTipoPeligro = 6 Then
            cadNomArch = IO.Path.Combine(systemPath, "System", "EscPunHur.bin")
        Else
            Return Nothing
        End If

        lonLatEscenario = FreeFile
        'Primero verifica la existencia del archivo
        If Not IO.File.Exists(cadNomArch) Then Return Nothing

        FileOpen(lonLatEscenario, cadNomArch, OpenMode.Random)
        For i As Integer = 0 To contador
            FileGet(lonLatEscenario, recPuntoEscen, inicio + i)
            ' X holds the longitude and Y the latitude, the order the header comment of
            ' LeeIndiceEscenario describes.
            PuntosCargados(i).X = recPuntoEscen.Longitud
            PuntosCargados(i).Y = recPuntoEscen.Latitud
        Next
        FileClose(lonLatEscenario)
        Return PuntosCargados


    End Function

    'Este tipo sólo se usa para leer los puntos del escenario en particular según su clave
    Public Structure IndiceEscenario
        ''' <summary>
        ''' One index record is three Shorts read in this order. Reordering or retyping them changes
        ''' what FileGet reads from the file.
        ''' </summary>
        Dim NumEscenario As Short
        Dim InicioEscenario As Short
        Dim NumPuntos As Short
    End Structure


    ''' <summary>
    ''' One point record is a Short followed by two Singles. It is used to read the points files for
    ''' both type 5 and type 6.
    ''' </summary>
    Public Structure PuntosEscenarioHuracan
        Dim NumEscenario As Short
        Dim Longitud As Single
        Dim Latitud As Single
    End Structure


End Class
