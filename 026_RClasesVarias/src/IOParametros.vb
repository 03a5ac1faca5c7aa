' Writes the writable properties of each object in a Hashtable to a line-based text file, and
' reads such files back into the objects held in a Hashtable, using reflection. The constructor
' picks the resource culture and loads three labels: one marks class headers, one marks property
' entries, and one marks the upper bound of each inner array. Both writer and readers recognise
' lines by these labels. GuardarParametros gathers one object's lines in the shared Textos list
' through ImprimeParametroSimple and ImprimeArreglo, then writes a header and flushes them.
' LeerParametros parses with the VB file-number Input functions, LeerParametrosNewv2 with a
' StreamReader reading whole lines, and both locate the target type through TipoRegistrado and
' bound array sizes through LongitudArreglo.
Imports System.IO
Imports System.Reflection
Imports System.Globalization
Imports RPreguntas
Imports RFuncionColeccion
Imports rINTERFAZ_COMUN.FuncionesComunStrings
Imports Microsoft.Win32
Imports System.Text
Imports System.Collections.Generic
Imports WELTEZO.FileTypes.VBUtils
<Serializable()> Public Class IOParametros
    ''' <summary>
    ''' Writer for the current save; it is opened and closed inside GuardarParametros only.
    ''' </summary>
    Dim GuardarArchivo As StreamWriter
    ''' <summary>
    ''' Prefix of class header lines. Readers find headers by searching for it and cut it off by its
    ''' length to get the class name.
    ''' </summary>
    Dim EtiquetaClase As String
    Dim EtiquetaPropiedad As String
    Dim EtiquetaLongitud As String
    ''' <summary>
    ''' Per-object buffer of output entries, cleared before each object. Entries are strings, boxed
    ''' values, or inner arrays of jagged properties, and the write loop expands the inner arrays.
    ''' </summary>
    Dim Textos As New ArrayList
    ''' <summary>
    ''' Receives one message per object whose lines failed to write; this class only appends to it.
    ''' </summary>
    Dim Errores As New ArrayList
    ''' <summary>
    ''' NombrePropiedad, ValorPropiedad and TipoPropiedad hold the property being read, so the error
    ''' message in the catch can still name it.
    ''' </summary>
    Dim NombrePropiedad As String
    Dim ValorPropiedad As Object = New Object
    Dim TipoPropiedad As String
    Sub New()
        ' The culture must be set before the labels are fetched, because resource lookups use
        ' Textos.Culture.
        AsignarCultura()
        EtiquetaClase = My.Resources.Textos.Clase_
        EtiquetaPropiedad = My.Resources.Textos.Propiedad_
        EtiquetaLongitud = My.Resources.Textos.Longitud_
    End Sub
    Private Sub AsignarCultura()

        ' Example: "en-US" becomes "en" and selects English resources; "fr-FR" becomes "fr" and an
        ' empty culture name stays "", and both fall back to Spanish. Only the resource culture
        ' changes, not the thread culture.
        Dim Lang As String = CultureInfo.CurrentCulture.Name
        If Lang.Length >= 2 Then Lang = Lang.Substring(0, 2)
        Lang = Lang.ToLower
        Dim c As New CultureInfo("es")
        If Lang = "en" Then c = New CultureInfo("en")

        My.Resources.Textos.Culture = c
    End Sub

    ''' <summary>
    ''' Overwrites System\NombreArchivo under the application folder. The file holds the title line,
    ''' then one block per Hashtable entry: a separator line, the class line, the entry count, and
    ''' three or more lines per property. Any failure outside the per-object handlers is swallowed
    ''' after the writer is closed.
    ''' </summary>
    Sub GuardarParametros(ByVal Funciones As Hashtable, ByVal NombreArchivo As String, ByVal SaveNameFull As Boolean, Optional ByVal Titulo As String = "")

        Try
            ' Example: with NombreArchivo "a.txt" the path is <app folder>\System\a.txt. If the
            ' System folder is missing, the writer throws, and the outer catch ends the save
            ' without writing anything.
            Dim Ubicacion As String = My.Application.Info.DirectoryPath & "\System\" & NombreArchivo
            GuardarArchivo = New StreamWriter(Ubicacion, False, System.Text.Encoding.Default)
            ' Readers ignore this line because it does not normally contain the class label.
            GuardarArchivo.WriteLine(Titulo)
            Dim FuncIterador As IDictionaryEnumerator = Funciones.GetEnumerator
            While FuncIterador.MoveNext
                Dim o As Object = FuncIterador.Current
                Dim funObject As Object = o.Value
                ' fun is typed Object, so GetProperties, GetProperty and FullName below are
                ' late-bound calls on the Type.
                Dim fun As Object = funObject.GetType
                Dim propiedades As PropertyInfo() = fun.GetProperties()
                Dim numPropiedades As Integer = 0
                Textos.Clear()
                For Each propiedad As PropertyInfo In propiedades
                    ' Only writable properties are saved, because the readers restore values
                    ' through SetValue.
                    If propiedad.CanWrite Then
                        Try
                            Dim propertyValue As Object = fun.GetProperty(propiedad.Name).GetValue(funObject, Nothing)
                            ' A property whose value is Nothing throws here, and the empty catch
                            ' skips it without counting it.
                            Dim tipoValor As Type = propertyValue.GetType
                            ' An array type is never primitive, enum or String, so at most one of
                            ' the two branches runs and numPropiedades matches the number of entry
                            ' groups.
                            If tipoValor.IsArray Then
                                ImprimeArreglo(propiedad.Name, propertyValue, tipoValor)
                                numPropiedades += 1
                            End If
                            If tipoValor.IsPrimitive Or tipoValor.IsEnum Or tipoValor.Name = "String" Then
                                ImprimeParametroSimple(propiedad.Name, propertyValue, tipoValor)
                                numPropiedades += 1
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Next
                Dim fnName As String = ""
                ' The readers split this name at its last dot, use the part after the dot as the
                ' Hashtable key, and match the full text against the type chain. A key without a
                ' dot saved with SaveNameFull False therefore cannot be reloaded.
                If SaveNameFull Then fnName = fun.FullName Else fnName = o.key.ToString
                GuardarArchivo.WriteLine("---------------------------------------------------------------")
                GuardarArchivo.WriteLine(EtiquetaClase & fnName)
                ' Entry count that tells the readers when this class block ends.
                GuardarArchivo.WriteLine(numPropiedades)
                Try
                    For i As Integer = 1 To Textos.Count
                        Dim tipoTexto As Type = Textos(i - 1).GetType
                        ' An array entry is an inner array of a jagged property. It is written as
                        ' the length label followed by its upper bound, then one line per item; an
                        ' inner array of 3 doubles gives the label line ending in 2 and three
                        ' value lines.
                        If tipoTexto.IsArray Then
                            Dim MaxUBound As Integer = UBound(Textos(i - 1))
                            GuardarArchivo.WriteLine(EtiquetaLongitud & MaxUBound)
                            For k As Integer = 0 To MaxUBound
                                GuardarArchivo.WriteLine(Textos(i - 1)(k))
                            Next
                        Else
                            GuardarArchivo.WriteLine(Textos(i - 1))
                        End If
                    Next
                Catch ex As Exception
                    ' Any lines already written for this object stay in the file, and the loop
                    ' moves on to the next object.
                    Errores.Add(EtiquetaClase & fun.FullName & "  Error: " & ex.Message)
                End Try
            End While
            ' Closing flushes the buffered text to disk.
            GuardarArchivo.Close()
        Catch ex As Exception
            'cualquier error
            If GuardarArchivo IsNot Nothing Then GuardarArchivo.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Adds three entries: the property label plus the name, the type name, and the value. Example:
    ''' an Int32 property Pasos = 5 gives the label plus "Pasos", then "Int32", then 5, and a String
    ''' is wrapped in double quotes.
    ''' </summary>
    Private Sub ImprimeParametroSimple(ByVal Nombre As String, ByVal Valor As Object, ByVal Tipo As Type)
        Textos.Add(EtiquetaPropiedad & Nombre)
        Textos.Add(Tipo.Name)
        If Tipo.Name = "String" Then
            Textos.Add(Chr(34) & Valor & Chr(34))
        Else
            Textos.Add(Valor)
        End If
    End Sub
    ''' <summary>
    ''' Adds the label plus the name, the type name (for example "Double[]"), the upper bound, then
    ''' one entry per element. Example: {1.5, 2, 3} gives the upper bound 2 and three value lines.
    ''' </summary>
    Private Sub ImprimeArreglo(ByVal Nombre As String, ByVal Valor As Object, ByVal Tipo As Type)
        Textos.Add(EtiquetaPropiedad & Nombre)
        Textos.Add(Tipo.Name)
        ' Upper bound, not length: an empty array writes -1, which LongitudArreglo accepts and
        ' which yields an empty array when read back.
        Textos.Add(UBound(Valor))
        ' This two-element array exists only to obtain the PuntoDanoDesv() type for the
        ' comparison.
        Dim tt(1) As PuntoDanoDesv
        Dim ttType As Type = tt.GetType
        If Tipo Is ttType Then
            For Each t As Object In Valor
                ' Each point goes on one line as three values separated by single spaces.
                ' LeerParametrosNewv2 splits on spaces when the line has no tabs.
                Textos.Add(t.Intensidad & " " & t.Daño & " " & t.desv)
            Next
        Else
            For Each t As Object In Valor
                ' For a jagged array each t is itself an array, which GuardarParametros writes
                ' with its own length line.
                Textos.Add(t)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Returns the type in Vul's inheritance chain whose FullName equals NomClase. It returns
    ''' Nothing when Vul is missing, does not implement IVul, or has no matching type. Example:
    ''' NomClase "Ns.Clase" matches an object of type Ns.Clase or of a subclass of it.
    ''' </summary>
    Private Function TipoRegistrado(ByVal Vul As Object, ByVal NomClase As String) As Type
        If Vul Is Nothing OrElse Not TypeOf Vul Is IVul Then Return Nothing
        Dim t As Type = Vul.GetType
        While t IsNot Nothing
            If t.FullName = NomClase Then Return t
            t = t.BaseType
        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' Parses an upper bound and rejects anything below -1 or not below the file size in bytes.
    ''' Example: for a 500-byte file, 499 is rejected and -1 gives an empty array. Each item needs
    ''' at least one line, so a larger bound cannot come from this file, and the check prevents a
    ''' huge allocation.
    ''' </summary>
    Private Function LongitudArreglo(ByVal Valor As Object, ByVal TamanoArchivo As Long) As Integer
        Dim n As Integer = CInt(Valor)
        If n < -1 OrElse n >= TamanoArchivo Then Throw New InvalidDataException("Longitud de arreglo no valida: " & n)
        Return n
    End Function
    ''' <summary>
    ''' Reads a file in the GuardarParametros format with the VB Input functions, which read one
    ''' delimited field per call. Open, parse and class-level errors end the read or skip the class
    ''' silently; property-level errors show a message and the read continues.
    ''' </summary>
    Sub LeerParametros(ByVal Funciones As Hashtable, ByRef Ubicacion As String)
        Dim EtiquetaP As String = ""
        Try
            ' File number 1 is fixed, so this call uses that number for the whole read.
            FileOpen(1, Ubicacion, OpenMode.Input)
            ' File length in bytes, used only as the upper limit in LongitudArreglo.
            Dim TamanoArchivo As Long = LOF(1)
            While Not EOF(1)
                Input(1, EtiquetaP)
                ' Contains rather than a prefix test: any field that includes the class label is
                ' taken as a header. The title and separator lines are skipped because they do not
                ' match.
                If EtiquetaP.Contains(EtiquetaClase) Then
                    Dim NomClase As String = Trim(EtiquetaP)
                    NomClase = NomClase.Substring(Len(EtiquetaClase))
                    Dim NumPropiedades As Integer
                    Input(1, NumPropiedades)
                    If NumPropiedades > 0 Then
                        Try
                            ' Example: "Ns.Sub.Clase" gives the key "Clase". With no dot,
                            ' LastIndexOf returns -1 and Substring throws, so the class block is
                            ' skipped.
                            Dim DotPosition As Integer = NomClase.LastIndexOf(".")
                            Dim NomEnsamblado As String = NomClase.Substring(0, DotPosition)
                            Dim NomTipo As String = NomClase.Remove(0, DotPosition + 1)
                            Dim Vul As Object = Funciones.Item(NomTipo)
                            Dim tipoVulnerabilidad As Object = TipoRegistrado(Vul, NomClase)
                            ' Throwing here lands in the empty class-level catch. The outer loop
                            ' then scans forward for the next class header, passing over this
                            ' block's lines.
                            If tipoVulnerabilidad Is Nothing Then Throw New InvalidDataException(NomClase)
                            Dim accionVulne As Object = New Object
                            Dim i As Integer = 0
                            While Not EOF(1)
                                ' Stops once the saved count is reached, so the next field is read
                                ' by the outer loop as a possible header.
                                If i >= NumPropiedades Then Exit While
                                Try
                                    Input(1, EtiquetaP)
                                    ' A field without the property label is consumed without
                                    ' counting. After a failed array, this lets the reader skip
                                    ' forward to the next property entry.
                                    Dim EsNombrePropiedad As Boolean = EtiquetaP.Contains(EtiquetaPropiedad)
                                    If EsNombrePropiedad Then
                                        NombrePropiedad = Trim(EtiquetaP)
                                        NombrePropiedad = NombrePropiedad.Substring(Len(EtiquetaPropiedad))
                                        Input(1, TipoPropiedad)
                                        ' For arrays this field is the upper bound, not a value.
                                        Input(1, ValorPropiedad)

                                        i += 1
                                        ' Looks the name up on the matched type. An unknown name
                                        ' gives Nothing, and the next line throws into the message
                                        ' handler.
                                        Dim valor As Object = tipoVulnerabilidad.GetProperty(NombrePropiedad)
                                        Dim propiedadComp As PropertyInfo = valor
                                        ' The branch follows the property's declared type, not the
                                        ' type line read from the file. For any other type, such
                                        ' as an enum, the three fields are consumed and nothing is
                                        ' assigned.
                                        Select Case propiedadComp.PropertyType.Name
                                            Case "Double"
                                                propiedadComp.SetValue(Vul, CDbl(ValorPropiedad), Nothing)
                                            Case "Int32"
                                                propiedadComp.SetValue(Vul, CInt(ValorPropiedad), Nothing)
                                            Case "Single"
                                                propiedadComp.SetValue(Vul, CSng(ValorPropiedad), Nothing)
                                            Case "Boolean"
                                                propiedadComp.SetValue(Vul, CBool(ValorPropiedad), Nothing)
                                            Case "String"
                                                propiedadComp.SetValue(Vul, CStr(ValorPropiedad), Nothing)

                                                ' ARREGLOS 1D
                                            Case "Double[]"
                                                ' Example: an upper bound of 2 creates three items
                                                ' and reads three fields.
                                                Dim arrType(LongitudArreglo(ValorPropiedad, TamanoArchivo)) As Double
                                                For k As Integer = 0 To ValorPropiedad
                                                    Input(1, arrType(k))
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)
                                            Case "Int32[]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, TamanoArchivo)) As Integer
                                                For k As Integer = 0 To ValorPropiedad
                                                    Input(1, arrType(k))
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)

                                            Case "Single[]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, TamanoArchivo)) As Single
                                                For k As Integer = 0 To ValorPropiedad
                                                    Input(1, arrType(k))
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)
                                            Case "Boolean[]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, TamanoArchivo)) As Boolean
                                                For k As Integer = 0 To ValorPropiedad
                                                    Input(1, arrType(k))
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)
                                            Case "PuntoDanoDesv[]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, TamanoArchivo)) As PuntoDanoDesv
                                                For k As Integer = 0 To ValorPropiedad
                                                    ' A new instance is created for each item before its
                                                    ' three fields are filled from the point's line.
                                                    arrType(k) = New PuntoDanoDesv
                                                    Input(1, arrType(k).Intensidad)
                                                    Input(1, arrType(k).Daño)
                                                    Input(1, arrType(k).desv)
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)

                                            Case "Double[][]"
                                                ' Jagged array: the outer upper bound sizes the
                                                ' array of rows, and each row starts with a
                                                ' length-label field giving that row's upper bound.
                                                Dim arrType(LongitudArreglo(ValorPropiedad, TamanoArchivo))() As Double
                                                For k As Integer = 0 To ValorPropiedad
                                                    Input(1, EtiquetaP)
                                                    EtiquetaP = Trim(EtiquetaP)
                                                    ' After trimming, the label is cut off by its
                                                    ' length, so it must start the field; the remainder
                                                    ' is the row's upper bound.
                                                    EtiquetaP = EtiquetaP.Substring(Len(EtiquetaLongitud))
                                                    Dim LongitudSubArreglo As Integer = LongitudArreglo(EtiquetaP, TamanoArchivo)
                                                    ReDim arrType(k)(LongitudSubArreglo)
                                                    For j As Integer = 0 To LongitudSubArreglo
                                                        Input(1, arrType(k)(j))
                                                    Next
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)

                                            Case "Int32[][]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, TamanoArchivo))() As Integer
                                                For k As Integer = 0 To ValorPropiedad
                                                    Input(1, EtiquetaP)
                                                    EtiquetaP = Trim(EtiquetaP)
                                                    EtiquetaP = EtiquetaP.Substring(Len(EtiquetaLongitud))
                                                    Dim LongitudSubArreglo As Integer = LongitudArreglo(EtiquetaP, TamanoArchivo)
                                                    ReDim arrType(k)(LongitudSubArreglo)
                                                    For j As Integer = 0 To LongitudSubArreglo
                                                        Input(1, arrType(k)(j))
                                                    Next
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)

                                            Case "Single[][]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, TamanoArchivo))() As Single
                                                For k As Integer = 0 To ValorPropiedad
                                                    Input(1, EtiquetaP)
                                                    EtiquetaP = Trim(EtiquetaP)
                                                    EtiquetaP = EtiquetaP.Substring(Len(EtiquetaLongitud))
                                                    Dim LongitudSubArreglo As Integer = LongitudArreglo(EtiquetaP, TamanoArchivo)
                                                    ReDim arrType(k)(LongitudSubArreglo)
                                                    For j As Integer = 0 To LongitudSubArreglo
                                                        Input(1, arrType(k)(j))
                                                    Next
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)

                                            Case "Boolean[][]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, TamanoArchivo))() As Boolean
                                                For k As Integer = 0 To ValorPropiedad
                                                    Input(1, EtiquetaP)
                                                    EtiquetaP = Trim(EtiquetaP)
                                                    EtiquetaP = EtiquetaP.Substring(Len(EtiquetaLongitud))
                                                    Dim LongitudSubArreglo As Integer = LongitudArreglo(EtiquetaP, TamanoArchivo)
                                                    ReDim arrType(k)(LongitudSubArreglo)
                                                    For j As Integer = 0 To LongitudSubArreglo
                                                        Input(1, arrType(k)(j))
                                                    Next
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)


                                        End Select

                                    End If
                                Catch ex As Exception
                                    ' After the message, reading continues with the next field. If
                                    ' the failure was inside array data, the following value
                                    ' fields are skipped by the property-label test.
                                    MsgBox("Hubo un error al cargar la propiedad " & NombrePropiedad & " de la clase " & NomClase)
                                End Try


                            End While
                        Catch ex As Exception

                        End Try

                    End If
                End If
            End While
        Catch ex As Exception

        End Try
        ' Placed after the Try so file number 1 is closed whether or not parsing failed.
        FileClose(1)
    End Sub

    ''' <summary>
    ''' Same format and same class and property rules as LeerParametros, but reads whole lines with
    ''' a StreamReader. Because it reads whole lines, quotes on strings are stripped by hand and
    ''' each point line is split by this method. Property errors are swallowed without a message.
    ''' </summary>
    Sub LeerParametrosNewv2(ByVal Funciones As Hashtable, ByVal Ubicacion As String)

        Dim EtiquetaP As String = ""
        Dim NumPropiedades As Integer
        ' The stream is opened outside the Try, so a missing or locked file throws to the caller.
        ' FileShare.Read lets other readers keep the file open.
        Dim fs As New FileStream(Ubicacion, FileMode.Open, FileAccess.Read, FileShare.Read)
        ' Text is decoded as UTF-8.
        Dim ArchivoS As StreamReader = New StreamReader(fs, Encoding.UTF8)

        Try
            While Not ArchivoS.EndOfStream
                EtiquetaP = ArchivoS.ReadLine()
                If EtiquetaP.Contains(EtiquetaClase) Then
                    Dim NomClase As String = Trim(EtiquetaP)
                    NomClase = NomClase.Substring(Len(EtiquetaClase))

                    ' The count is parsed outside the class-level Try, so a non-numeric line
                    ' reaches the outer catch and ends the whole read.
                    NumPropiedades = Convert.ToInt32(ArchivoS.ReadLine().Trim())
                    If NumPropiedades > 0 Then
                        Try
                            Dim DotPosition As Integer = NomClase.LastIndexOf(".")
                            Dim NomEnsamblado As String = NomClase.Substring(0, DotPosition)
                            Dim NomTipo As String = NomClase.Remove(0, DotPosition + 1)
                            Dim Vul As Object = Funciones.Item(NomTipo)
                            Dim tipoVulnerabilidad As Object = TipoRegistrado(Vul, NomClase)
                            If tipoVulnerabilidad Is Nothing Then Throw New InvalidDataException(NomClase)
                            Dim accionVulne As Object = New Object
                            Dim i As Integer = 0
                            While Not ArchivoS.EndOfStream
                                If i >= NumPropiedades Then Exit While
                                ' Any exception for one property is swallowed, and the loop moves
                                ' on to the next line.
                                Try
                                    EtiquetaP = ArchivoS.ReadLine()
                                    Dim EsNombrePropiedad As Boolean = EtiquetaP.Contains(EtiquetaPropiedad)
                                    If EsNombrePropiedad Then
                                        NombrePropiedad = Trim(EtiquetaP)
                                        NombrePropiedad = NombrePropiedad.Substring(Len(EtiquetaPropiedad))
                                        TipoPropiedad = ArchivoS.ReadLine()
                                        ValorPropiedad = ArchivoS.ReadLine()
                                        i += 1
                                        Dim valor As Object = tipoVulnerabilidad.GetProperty(NombrePropiedad)
                                        Dim propiedadComp As PropertyInfo = valor
                                        Select Case propiedadComp.PropertyType.Name
                                            Case "Double"
                                                ' CDbl, CInt, CSng and CBool parse text with the
                                                ' current culture, and the writer formats numbers
                                                ' with the current culture too, so both sides must
                                                ' share a decimal separator.
                                                propiedadComp.SetValue(Vul, CDbl(ValorPropiedad), Nothing)
                                            Case "Int32"
                                                propiedadComp.SetValue(Vul, CInt(ValorPropiedad), Nothing)
                                            Case "Single"
                                                propiedadComp.SetValue(Vul, CSng(ValorPropiedad), Nothing)
                                            Case "Boolean"
                                                propiedadComp.SetValue(Vul, CBool(ValorPropiedad), Nothing)
                                            Case "String"
                                                Dim Cadena As String = CStr(ValorPropiedad)
                                                ' Removes one pair of enclosing quotes: "\"abc\""
                                                ' becomes "abc". A one-character value or an
                                                ' unquoted value is kept as is.
                                                If Cadena.Length >= 2 AndAlso Cadena.StartsWith(Chr(34)) AndAlso Cadena.EndsWith(Chr(34)) Then Cadena = Cadena.Substring(1, Cadena.Length - 2)
                                                propiedadComp.SetValue(Vul, Cadena, Nothing)

                                                ' ARREGLOS 1D
                                            Case "Double[]"
                                                ' fs.Length is the file size in bytes and serves the
                                                ' same bounding role as LOF in LeerParametros.
                                                Dim arrType(LongitudArreglo(ValorPropiedad, fs.Length)) As Double
                                                For k As Integer = 0 To Convert.ToInt32(ValorPropiedad)
                                                    arrType(k) = CDbl(ArchivoS.ReadLine().Trim())
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)
                                            Case "Int32[]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, fs.Length)) As Integer
                                                For k As Integer = 0 To Convert.ToInt32(ValorPropiedad)
                                                    arrType(k) = CInt(ArchivoS.ReadLine().Trim())
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)

                                            Case "Single[]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, fs.Length)) As Single
                                                For k As Integer = 0 To Convert.ToInt32(ValorPropiedad)
                                                    arrType(k) = CSng(ArchivoS.ReadLine().Trim())
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)
                                            Case "Boolean[]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, fs.Length)) As Boolean
                                                For k As Integer = 0 To Convert.ToInt32(ValorPropiedad)
                                                    arrType(k) = CBool(ArchivoS.ReadLine().Trim())
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)
                                            Case "PuntoDanoDesv[]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, fs.Length)) As PuntoDanoDesv
                                                For k As Integer = 0 To Convert.ToInt32(ValorPropiedad)
                                                    arrType(k) = New PuntoDanoDesv
                                                    Dim linea As String = ArchivoS.ReadLine
                                                    ' Tab-separated values are tried first. A line
                                                    ' without tabs yields one token and is split on
                                                    ' spaces instead, which matches the writer's format.
                                                    Dim linea1() As String = linea.Trim.Split({Chr(9)}, StringSplitOptions.RemoveEmptyEntries)
                                                    Dim words() As String = linea1.Select(Function(f) f.Trim()).ToArray()
                                                    Dim sw As Boolean = (words.Length = 1)
                                                    If sw Then
                                                        words = linea.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(f) f.Trim()).ToArray()
                                                    End If

                                                    ' The three tokens are assigned as text. A line with
                                                    ' fewer than three tokens throws, and the rest of
                                                    ' this property is dropped silently.
                                                    arrType(k).Intensidad = words(0).Trim()
                                                    arrType(k).Daño = words(1).Trim()
                                                    arrType(k).desv = words(2).Trim()
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)

                                            Case "Double[][]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, fs.Length))() As Double
                                                For k As Integer = 0 To Convert.ToInt32(ValorPropiedad)
                                                    ' Row header line: the length label followed by the
                                                    ' row's upper bound.
                                                    EtiquetaP = ArchivoS.ReadLine().Trim()
                                                    EtiquetaP = Trim(EtiquetaP)
                                                    EtiquetaP = EtiquetaP.Substring(Len(EtiquetaLongitud))
                                                    Dim LongitudSubArreglo As Integer = LongitudArreglo(EtiquetaP, fs.Length)
                                                    ReDim arrType(k)(LongitudSubArreglo)
                                                    For j As Integer = 0 To LongitudSubArreglo
                                                        arrType(k)(j) = CDbl(ArchivoS.ReadLine().Trim())
                                                    Next
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)

                                            Case "Int32[][]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, fs.Length))() As Integer
                                                For k As Integer = 0 To Convert.ToInt32(ValorPropiedad)
                                                    EtiquetaP = ArchivoS.ReadLine().Trim()
                                                    EtiquetaP = Trim(EtiquetaP)
                                                    EtiquetaP = EtiquetaP.Substring(Len(EtiquetaLongitud))
                                                    Dim LongitudSubArreglo As Integer = LongitudArreglo(EtiquetaP, fs.Length)
                                                    ReDim arrType(k)(LongitudSubArreglo)
                                                    For j As Integer = 0 To LongitudSubArreglo
                                                        arrType(k)(j) = CInt(ArchivoS.ReadLine().Trim())
                                                    Next
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)

                                            Case "Single[][]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, fs.Length))() As Single
                                                For k As Integer = 0 To Convert.ToInt32(ValorPropiedad)
                                                    EtiquetaP = ArchivoS.ReadLine()
                                                    EtiquetaP = Trim(EtiquetaP)
                                                    EtiquetaP = EtiquetaP.Substring(Len(EtiquetaLongitud))
                                                    Dim LongitudSubArreglo As Integer = LongitudArreglo(EtiquetaP, fs.Length)
                                                    ReDim arrType(k)(LongitudSubArreglo)
                                                    For j As Integer = 0 To LongitudSubArreglo
                                                        arrType(k)(j) = CSng(ArchivoS.ReadLine().Trim())
                                                    Next
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)

                                            Case "Boolean[][]"
                                                Dim arrType(LongitudArreglo(ValorPropiedad, fs.Length))() As Boolean
                                                For k As Integer = 0 To Convert.ToInt32(ValorPropiedad)
                                                    EtiquetaP = ArchivoS.ReadLine()
                                                    EtiquetaP = Trim(EtiquetaP)
                                                    EtiquetaP = EtiquetaP.Substring(Len(EtiquetaLongitud))
                                                    Dim LongitudSubArreglo As Integer = LongitudArreglo(EtiquetaP, fs.Length)
                                                    ReDim arrType(k)(LongitudSubArreglo)
                                                    For j As Integer = 0 To LongitudSubArreglo
                                                        arrType(k)(j) = CBool(ArchivoS.ReadLine().Trim())
                                                    Next
                                                Next
                                                propiedadComp.SetValue(Vul, arrType, Nothing)
                                        End Select

                                    End If
                                Catch ex As Exception

                                End Try


                            End While
                        Catch ex As Exception

                        End Try

                    End If
                End If
            End While
        Catch ex As Exception

        End Try
        ' Closing the reader also closes fs, which the reader owns. If the stream was opened but
        ' an exception escaped outside the Try, this line is not reached.
        ArchivoS.Close()
    End Sub

End Class
