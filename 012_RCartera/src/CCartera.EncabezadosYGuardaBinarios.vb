' Checks the column headers of Access tables against expected field definitions, loads
' independent-policy records from an Access table into a DataGridView, and writes the portfolio's
' accumulated state to binary files. Each header check walks a Hashtable of expected fields keyed
' by column name, tests that each one is present, asks TiposSonCoherentes whether the column's
' .NET type fits the field's internal type, and gathers localized messages. IndependientesToDGV
' runs that check first and fills the grid only when it returns no messages. Each save method
' opens its target with FileMode.Create and writes a count followed by entries, so the file layout
' is fixed by the order of the Write calls. guardaEdificios also writes a companion .idx file that
' pairs each building id with its byte offset in the main file.
Imports R.ClasesGenerales
Imports R.ClasesVarias
Imports WELTEZO.Seguro
Imports Crisis.Geometry
Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ComponentModel
Imports WELTEZO.FileTypes

Partial Public Class CCartera

#Region "Propiedades"

#End Region

#Region "Metodos"

    ''' <summary>
    ''' Returns one message per problem, so an empty list means every expected field exists with a
    ''' compatible type. The expected fields come from FabricaDeCampos.CamposAccessUtiles for the
    ''' given models. Extra columns in the table are not reported.
    ''' </summary>
    Public Shared Function VerificaEncabezadoDeTabla(ByVal Modelos As Hashtable, ByVal tabla As System.Data.DataColumnCollection) As ArrayList
        Dim colColumnasAccess As System.Data.DataColumnCollection = tabla
        Dim al As ArrayList = New ArrayList
        Dim htcamposAccessUtiles As Hashtable = FabricaDeCampos.CamposAccessUtiles(Modelos)

        ' With no column collection, a single message is returned at once, so the caller still
        ' gets a non-empty list.
        If colColumnasAccess Is Nothing Then
            al.Add(My.Resources.Idioma.ColumnasVacias)
            Return al
        End If

        Dim IDE1 As System.Collections.IDictionaryEnumerator = htcamposAccessUtiles.GetEnumerator
        While IDE1.MoveNext
            Dim oDE1 As System.Collections.DictionaryEntry = IDE1.Current
            Try
                If colColumnasAccess.Contains(oDE1.Key.ToString) = False Then
                    al.Add(String.Format(My.Resources.Idioma.NoExisteCampo_X_Tabla, oDE1.Key.ToString))
                Else
                    Dim campo As CampoGeneralAccess = oDE1.Value
                    Dim coherentes As String = TiposSonCoherentes(colColumnasAccess.Item(oDE1.Key.ToString).DataType, campo.TipoParametro)
                    ' TiposSonCoherentes returns an empty string when the types fit, and otherwise
                    ' the name of the expected type, which goes into the message.
                    If coherentes <> "" Then 'ver en cada caso las columnas que sobran
                        al.Add(String.Format(My.Resources.Idioma.LaColumnaXdebeSerTipoY, oDE1.Key.ToString, coherentes))
                    End If
                End If
            Catch ex As Exception 'por ejemplo una columna que existe sin nombre
                ' Any exception on one field is recorded and the loop goes on to the next field.
                ' This includes the exception TiposSonCoherentes throws for an unknown internal
                ' type, and a cast failure if the value is not a CampoGeneralAccess.
                al.Add(String.Format(My.Resources.Idioma.ErrorCampo, oDE1.ToString) + " " + ex.Message)
            End Try
        End While


        ' Assigning Nothing to the ByVal parameter and to the local only drops this method's
        ' references. The caller's collection is unchanged.
        tabla = Nothing
        colColumnasAccess = Nothing

        GC.Collect()

        Return al
    End Function

    ''' <summary>
    ''' Differs from VerificaEncabezadoDeTabla in three ways: the fields to check are supplied by
    ''' the caller, messages are appended to the caller's Errores list instead of being returned,
    ''' and every message starts with the table name, an asterisk and the CarteraColectiva resource
    ''' text.
    ''' </summary>
    Public Shared Sub VerificaEncabezadoDeTablaGeneral(ByVal Modelos As Hashtable, ByVal tabla As System.Data.DataColumnCollection, ByVal camposARevisar As Hashtable, ByRef Errores As ArrayList, ByVal NombreTabla As String)
        Dim colColumnasAccess As System.Data.DataColumnCollection = tabla

        If colColumnasAccess Is Nothing Then
            Errores.Add(NombreTabla + "*" + My.Resources.Idioma.CarteraColectiva + My.Resources.Idioma.ColumnasVacias)
        End If

        Dim IDE1 As System.Collections.IDictionaryEnumerator = camposARevisar.GetEnumerator
        While IDE1.MoveNext
            Dim oDE1 As System.Collections.DictionaryEntry = IDE1.Current
            Try
                If colColumnasAccess.Contains(oDE1.Key.ToString) = False Then
                    Errores.Add(NombreTabla + "*" + My.Resources.Idioma.CarteraColectiva + String.Format(My.Resources.Idioma.NoExisteCampo_X_Tabla, oDE1.Key.ToString))
                Else
                    Dim campo As CampoGeneralAccess = oDE1.Value
                    Dim coherentes As String = TiposSonCoherentes(colColumnasAccess.Item(oDE1.Key.ToString).DataType, campo.TipoParametro)
                    If coherentes <> "" Then 'ver en cada caso las columnas que sobran
                        Errores.Add(NombreTabla + "*" + My.Resources.Idioma.CarteraColectiva + String.Format(My.Resources.Idioma.LaColumnaXdebeSerTipoY, oDE1.Key.ToString, coherentes))
                    End If
                End If
            Catch ex As Exception 'por ejemplo una columna que existe sin nombre
                Errores.Add(NombreTabla + "*" + My.Resources.Idioma.CarteraColectiva + String.Format(My.Resources.Idioma.ErrorCampo, oDE1.ToString) + " " + ex.Message)
            End Try
        End While


        tabla = Nothing
        colColumnasAccess = Nothing

        GC.Collect()

    End Sub

    ''' <summary>
    ''' Checks the cumulus table against the fixed field set FabricaDeCampos.CamposCumulos, using
    ''' message resources specific to that table. Reading tabla.Columns needs a non-null table.
    ''' </summary>
    Public Shared Function VerificaEncabezadoCumulos(ByVal tabla As System.Data.DataTable) As ArrayList
        Dim colColumnasAccess As System.Data.DataColumnCollection = tabla.Columns
        Dim al As ArrayList = New ArrayList

        If colColumnasAccess Is Nothing Then
            al.Add(My.Resources.Idioma.ColumnasVacias)
            Return al
        End If

        Dim htcamposCumulos As Hashtable = FabricaDeCampos.CamposCumulos


        Dim IDE1 As System.Collections.IDictionaryEnumerator = htcamposCumulos.GetEnumerator
        While IDE1.MoveNext
            Dim oDE1 As System.Collections.DictionaryEntry = IDE1.Current
            Try
                If colColumnasAccess.Contains(oDE1.Key.ToString) = False Then
                    al.Add(String.Format(My.Resources.Idioma.NoExisteCampo_X_TablaCumulos, oDE1.Key.ToString))
                Else
                    Dim campo As CampoGeneralAccess = oDE1.Value
                    Dim coherentes As String = TiposSonCoherentes(colColumnasAccess.Item(oDE1.Key.ToString).DataType, campo.TipoParametro)
                    If coherentes <> "" Then 'ver en cada caso las columnas que sobran
                        al.Add(String.Format(My.Resources.Idioma.LaColumnaXdebeSerTipoY1, oDE1.Key.ToString, coherentes))
                    End If
                End If
            Catch ex As Exception 'por ejemplo una columna que existe sin nombre
                al.Add(String.Format(My.Resources.Idioma.ErrorCampoTbCum, oDE1.ToString) + " " + ex.Message)
            End Try
        End While
        Return al

    End Function

    ''' <summary>
    ''' Checks against FabricaDeCampos.CamposRiesgoNoValuables. A missing column uses the general
    ''' NoExisteCampo_X_Tabla resource, while type and exception messages use resources specific to
    ''' this table.
    ''' </summary>
    Public Shared Function VerificaEncabezadoRiesgoNoValuables(ByVal tabla As System.Data.DataTable) As ArrayList
        Dim colColumnasAccess As System.Data.DataColumnCollection = tabla.Columns
        Dim al As ArrayList = New ArrayList

        If colColumnasAccess Is Nothing Then
            al.Add(My.Resources.Idioma.ColumnasVacias)
            Return al
        End If

        Dim htcamposRiesgosNoValuables As Hashtable = FabricaDeCampos.CamposRiesgoNoValuables


        Dim IDE1 As System.Collections.IDictionaryEnumerator = htcamposRiesgosNoValuables.GetEnumerator
        While IDE1.MoveNext
            Dim oDE1 As System.Collections.DictionaryEntry = IDE1.Current
            Try
                If colColumnasAccess.Contains(oDE1.Key.ToString) = False Then
                    al.Add(String.Format(My.Resources.Idioma.NoExisteCampo_X_Tabla, oDE1.Key.ToString))
                Else
                    Dim campo As CampoGeneralAccess = oDE1.Value
                    Dim coherentes As String = TiposSonCoherentes(colColumnasAccess.Item(oDE1.Key.ToString).DataType, campo.TipoParametro)
                    If coherentes <> "" Then 'ver en cada caso las columnas que sobran
                        al.Add(String.Format(My.Resources.Idioma.LaColumnaXdebeSerTipoY2, oDE1.Key.ToString, coherentes))
                    End If
                End If
            Catch ex As Exception 'por ejemplo una columna que existe sin nombre
                al.Add(String.Format(My.Resources.Idioma.ErrorCampoTbNoVal, oDE1.ToString) + " " + ex.Message)
            End Try
        End While
        Return al

    End Function

    ''' <summary>
    ''' Matches on Type.Name, so namespaces are ignored and System.Int32 compares as "Int32". For
    ''' example, a TDouble field over an Int32 column returns "" and is accepted, while over a
    ''' Decimal column it returns "Double". TInteger rejects Int16 and Byte, although ParEnumerated
    ''' and ParBoolean accept them.
    ''' </summary>
    Private Shared Function TiposSonCoherentes(ByVal TipoAccess As Type, ByVal TipoInterno As String) As String
        Select Case TipoInterno
            Case "Crisis2008.NewAttenuation.Parameters.ParEnumerated"
                Select Case TipoAccess.Name
                    Case "Byte", "Int32", "Int16", "Int64"
                        Return ""
                    Case Else
                        Return "Int32"
                End Select
            Case "TString", "Crisis2008.NewAttenuation.Parameters.ParStrEnumerated"
                Select Case TipoAccess.Name
                    Case "String"
                        Return ""
                    Case Else
                        Return "String"
                End Select
            Case "TInteger"
                Select Case TipoAccess.Name
                    Case "Int32", "Int64"
                        Return ""
                    Case Else
                        Return "Int32"
                End Select
            Case "TDouble"
                Select Case TipoAccess.Name
                    Case "Double", "Int32", "Single"
                        Return ""
                    Case Else
                        Return "Double"
                End Select
            Case "Crisis2008.NewAttenuation.Parameters.ParBoolean"
                Select Case TipoAccess.Name
                    Case "Int32", "Byte", "Int16", "Boolean", "Int64"
                        Return ""
                    Case Else
                        ' A boolean parameter accepts Boolean or any integer column. When it
                        ' fails, Byte is reported as the expected type.
                        Return "Byte"
                End Select
            Case "Crisis2008.NewAttenuation.Parameters.ParDate"
                Select Case TipoAccess.Name
                    Case "DateTime"
                        Return ""
                    ' Date parameters also accept text columns, on the understanding that the text
                    ' is converted to a date later.
                    Case "String" 'se admite transformar strings en fechas, 00/00/00 no es un problema
                        Return ""
                    Case Else
                        Return "DateTime"
                End Select
            Case Else
                ' An unknown internal type is an exception rather than a message. Every caller
                ' catches it inside its per-field Try and records it as an error for that field.
                Throw New Exception(My.Resources.Idioma.TipoParametroInternoNoContemplado + " " + TipoInterno)
        End Select


    End Function


    ''' <summary>
    ''' The first argument is passed to CAdoNet.LeerBDAccess together with the table name
    ''' TB_Incisos. If the header check fails, its messages are returned and the grid is left as it
    ''' was. Otherwise the grid is rebuilt with one column per useful field. Each record that
    ''' validates becomes a row, and each record that fails adds errors tagged with its NUM_REGISTRO
    ''' value.
    ''' </summary>
    Public Shared Function IndependientesToDGV(ByVal tablaIndependientes As String, ByRef dgv As DataGridView, ByVal Modelos As Hashtable) As ClasesGenerales.CResultadosValidacion

        Dim resultados As New ClasesGenerales.CResultadosValidacion()
        Dim htPaisesDisponibles As Hashtable = FabricaDePaises.paisesDisponibles
        Dim alCamposAccess As New ArrayList
        Dim IDE As Collections.IDictionaryEnumerator = Modelos.GetEnumerator
        While IDE.MoveNext
            Dim oDE As DictionaryEntry = IDE.Current
            alCamposAccess.Add(oDE.Key.ToString)
        End While
        ' The order of this list sets the order of the grid columns built below.
        Dim oAlCamposIncisoAccess As ArrayList = FabricaDeCampos.NombresCamposAccessUtiles(alCamposAccess)

        Dim oAdoNet As New ClasesGenerales.CAdoNet
        Dim dtIndependientes As DataTable = New DataTable
        dtIndependientes = oAdoNet.LeerBDAccess(tablaIndependientes, "TB_Incisos")

        Dim alErrores As ArrayList = VerificaEncabezadoDeTabla(Modelos, dtIndependientes.Columns)
        ' Returning here skips the grid reset, so whatever the grid showed before stays visible.
        If alErrores.Count > 0 Then
            resultados.Errores.AddRange(alErrores)
            dtIndependientes.Dispose()
            Return resultados
        End If

        dgv.Rows.Clear()
        dgv.Columns.Clear()
        dgv.AllowUserToAddRows = False

        ' This instance, built from the models, is used only to look up each field's definition so
        ' the column's visibility can be set.
        Dim oDatosEdificio As New DatosEdificio(Modelos)
        For Each columna As Object In oAlCamposIncisoAccess
            dgv.Columns.Add(columna.ToString, columna.ToString)
            Dim campo As CampoGeneralAccess = oDatosEdificio.parCampo(columna.ToString)

            dgv.Columns.Item(columna.ToString).Visible = campo.Visualizar

        Next

        ' One policy header of type Independientes is shared by every record, and each record is
        ' filled against it.
        Dim oPoliza As New WELTEZO.Seguro.CabezaPoliza(WELTEZO.Seguro.TiposPoliza.Independientes, "INDEP", "INDEP", False)

        For Each filaAccess As DataRow In dtIndependientes.Rows
            ' A new building object is created per record from the trimmed RAMO value and filled
            ' with today's date. Its Errores list decides whether the record reaches the grid.
            Dim oDatosEdificio2 As DatosEdificio = New DatosEdificio(filaAccess.Item("RAMO").ToString().Trim())
            Dim result As ClasesGenerales.CResultadosValidacion = oDatosEdificio2.LlenaEdificioAccess(filaAccess, WELTEZO.FileTypes.VBUtils.Today, oPoliza, htPaisesDisponibles, Modelos)
            If result.Errores.Count = 0 Then
                Dim dgr As New DataGridViewRow
                dgr.CreateCells(dgv)
                For Each columna As DataGridViewColumn In dgv.Columns
                    Dim campo As String = columna.Name.ToString
                    ' Cells are filled by column name, so the values line up with the columns
                    ' created above.
                    dgr.Cells(columna.Index).Value = oDatosEdificio2.Campo(campo)
                Next
                ' A row has cells only when the grid has at least one column.
                If dgr.Cells.Count > 0 Then dgv.Rows.Add(dgr)
            Else
                For Each errores1 As String In result.Errores
                    resultados.Errores.Add(My.Resources.Idioma.ErrorEnElRegistro + filaAccess.Item("NUM_REGISTRO").ToString + ": " + errores1)
                Next
            End If
            ' Warnings are collected for every record, including records rejected for errors.
            For Each adver As String In result.Advertencias
                resultados.Advertencias.Add(My.Resources.Idioma.AdverEnElRegistro + filaAccess.Item("NUM_REGISTRO").ToString + ": " + adver)
            Next

        Next
        dtIndependientes.Dispose()

        Return resultados
    End Function


#Region "AL To HashTable"
    ''' <summary>
    ''' Adds to an existing total, otherwise inserts. For example, with "A" holding 100, adding 50
    ''' leaves 150. A new key simply stores the value.
    ''' </summary>
    Private Shared Sub AgregaEnHashTable(ByRef ht As Hashtable, ByVal ramo As String, valor As Double)
        If ht.ContainsKey(ramo) Then
            ht(ramo) = CDbl(ht(ramo)) + valor
        Else
            ht.Add(ramo, valor)
        End If
    End Sub


    ''' <summary>
    ''' Clears the table, then keys each item by its list index. Items 0 to Count-1 become keys 0 to
    ''' Count-1.
    ''' </summary>
    Public Sub AgregaALEnHashTable(ByVal arreglo As ArrayList, ByRef ht As Hashtable)
        ht.Clear()

        For i As Integer = 0 To arreglo.Count - 1
            ht.Add(i, arreglo.Item(i))
        Next
    End Sub

    ''' <summary>
    ''' The list takes the Hashtable's enumeration order of values, which is not tied to the key
    ''' values.
    ''' </summary>
    Public Function RecuperaALDeHashTable(ByRef ht As Hashtable) As ArrayList
        Dim al As New ArrayList(ht.Values)
        Return al

    End Function


#End Region


    ''' <summary>
    ''' Layout: an Int32 count, then for each key of mvarAsegurable a length-prefixed string
    ''' followed by seven doubles in the order below. Every lookup uses the string form of the key.
    ''' A key absent from one of the other tables yields Nothing, which CDbl turns into 0. Two keys
    ''' therefore give 4 bytes plus two strings and 2 × 56 bytes of doubles.
    ''' </summary>
    Public Sub guardarBinario(ByVal archivoBinario As String)


        Dim fs As FileStream = Nothing
        Dim w As BinaryWriter = Nothing

        Try

            ' FileMode.Create truncates an existing file, so a failure partway through leaves the
            ' file incomplete.
            fs = New FileStream(archivoBinario, FileMode.Create)
            w = New BinaryWriter(fs)

            'pongo las clases con sus valores


#Region "Datos de continuidad"
            Dim NumValores As Integer = mvarAsegurable.Count
            w.Write(NumValores)

            For Each iden As Object In mvarAsegurable.Keys
                Dim idenStr As String = iden.ToString
                w.Write(idenStr)
                w.Write(CDbl(mvarAsegurable.Item(idenStr)))
                w.Write(CDbl(mvarAsegurableRetenido.Item(idenStr)))
                w.Write(CDbl(mvarValorHumano.Item(idenStr)))
                w.Write(CDbl(mvarIndemRetIndependientes.Item(idenStr)))
                w.Write(CDbl(mvarIndemRetAgrupadas.Item(idenStr)))
                w.Write(CDbl(mvarIndemBrutoIndependientes.Item(idenStr)))
                w.Write(CDbl(mvarIndemBrutoColectivas.Item(idenStr)))
            Next

#End Region

            'creo que no hay que mandar nada mas... a menos que se decida ver las cosas con contadores por pais no solo por cada cosa...


        Catch ex As Exception

            ' Any failure is rethrown as a Win32Exception whose message is "9005: " followed by
            ' the original message. The original exception is not attached as an inner exception.
            Throw New Win32Exception("9005: " + ex.Message) '(15/06/09) Se modifica, no se guarda el archivo de trabajo


        Finally
            ' Closing in Finally releases the file handle on both success and failure.
            If fs IsNot Nothing Then fs.Close()
            If w IsNot Nothing Then w.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Writes the same leading section as guardarBinario, then the building count, the policy
    ''' count, each policy through its own EscribeBinario, the six bounding-box values and one Int32
    ''' triple per position in errors.
    ''' </summary>
    Public Sub guardarBinario_miniR(ByVal archivoBinario As String, errors() As Integer, records() As Integer, warnings() As Integer)


        Dim fs As FileStream = Nothing
        Dim w As BinaryWriter = Nothing

        Try

            fs = New FileStream(archivoBinario, FileMode.Create)
            w = New BinaryWriter(fs)

            'pongo las clases con sus valores


#Region "Datos de continuidad"
            Dim NumValores As Integer = mvarAsegurable.Count
            w.Write(NumValores)

            For Each iden As Object In mvarAsegurable.Keys
                Dim idenStr As String = iden.ToString
                w.Write(idenStr)
                w.Write(CDbl(mvarAsegurable.Item(idenStr)))
                w.Write(CDbl(mvarAsegurableRetenido.Item(idenStr)))
                w.Write(CDbl(mvarValorHumano.Item(idenStr)))
                w.Write(CDbl(mvarIndemRetIndependientes.Item(idenStr)))
                w.Write(CDbl(mvarIndemRetAgrupadas.Item(idenStr)))
                w.Write(CDbl(mvarIndemBrutoIndependientes.Item(idenStr)))
                w.Write(CDbl(mvarIndemBrutoColectivas.Item(idenStr)))
            Next

#End Region

            'miniR agregamos:

            w.Write(NumEdificios)
            ' Policies are numbered from 1, and each one writes its own record so the stream stays
            ' sequential.
            w.Write(NumPolizas)

            For ii As Integer = 1 To NumPolizas
                Dim poliz As CabezaPoliza = Poliza(ii)
                poliz.EscribeBinario(w)
            Next

            ' The six values are written in a fixed order, Xmin, Xmax, Ymin, Ymax, Alto, Ancho,
            ' which fixes their place in the file.
            With Limites
                w.Write(.Xmin)
                w.Write(.Xmax)
                w.Write(.Ymin)
                w.Write(.Ymax)
                w.Write(.Alto)
                w.Write(.Ancho)
            End With

            ' The loop length comes from errors. records and warnings must be at least that long,
            ' otherwise the index fails and surfaces as a 9005 exception.
            For ii As Integer = 0 To errors.Length - 1
                w.Write(errors(ii)) 'errors
                w.Write(records(ii)) 'records
                w.Write(warnings(ii)) 'warnings
            Next


        Catch ex As Exception

            Throw New Win32Exception("9005: " + ex.Message) '(15/06/09) Se modifica, no se guarda el archivo de trabajo


        Finally
            If fs IsNot Nothing Then fs.Close()
            If w IsNot Nothing Then w.Close()

        End Try

    End Sub

    ''' <summary>
    ''' The count is taken from mvarAdvertencias, but the entries come from mvarAdvertenciasHT. The
    ''' file is consistent only when both hold the same number of items. Each entry is a key string
    ''' followed by its value converted with CStr.
    ''' </summary>
    Public Sub guardarBinarioAdvertencias(ByVal rutaArchivo As String)


        Dim fs As FileStream = Nothing
        Dim w As BinaryWriter = Nothing

        Try
            fs = New FileStream(rutaArchivo, FileMode.Create)
            w = New BinaryWriter(fs)
#Region "Advertencias"
            w.Write(mvarAdvertencias.Count)
            Dim IDE As IDictionaryEnumerator = mvarAdvertenciasHT.GetEnumerator
            While IDE.MoveNext
                Dim oDE As DictionaryEntry = IDE.Current
                w.Write(oDE.Key.ToString)
                w.Write(CStr(oDE.Value))
            End While
#End Region
        Catch ex As Exception

            Throw New Win32Exception("9005: " + ex.Message)  '(15/06/09) Se modifica, no se guarda el archivo de trabajo

        Finally
            If fs IsNot Nothing Then fs.Close()
            If w IsNot Nothing Then w.Close()

        End Try


    End Sub

    ''' <summary>
    ''' Same layout as the warnings file. The count comes from mvarErrores and the entries from
    ''' mvarErroresHT, so the two must agree in size.
    ''' </summary>
    Public Sub guardarBinarioErrores(ByVal rutaArchivo As String)
        Dim fs As FileStream = Nothing
        Dim w As BinaryWriter = Nothing

        Try

            fs = New FileStream(rutaArchivo, FileMode.Create)
            w = New BinaryWriter(fs)
#Region "Errores"
            w.Write(mvarErrores.Count)
            Dim IDE As IDictionaryEnumerator = mvarErroresHT.GetEnumerator
            While IDE.MoveNext
                Dim oDE As DictionaryEntry = IDE.Current
                w.Write(oDE.Key.ToString)
                w.Write(CStr(oDE.Value))
            End While

#End Region


        Catch ex As Exception

            Throw New Win32Exception("9005: " + ex.Message)  '(15/06/09) Se modifica, no se guarda el archivo de trabajo


        Finally
            If fs IsNot Nothing Then fs.Close()
            If w IsNot Nothing Then w.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Here the count and the entries both come from HashRiesgosNoValuables, so they always agree.
    ''' </summary>
    Public Sub guardaBinariosDatosRiesgosNoValuables(ByVal rutaArchivo As String)
        Dim fs As FileStream = Nothing
        Dim w As BinaryWriter = Nothing

        Try

            fs = New FileStream(rutaArchivo, FileMode.Create)
            w = New BinaryWriter(fs)
            w.Write(Me.HashRiesgosNoValuables.Count)
            Dim IDE As IDictionaryEnumerator = Me.HashRiesgosNoValuables.GetEnumerator
            While IDE.MoveNext
                Dim oDE As DictionaryEntry = IDE.Current
                w.Write(oDE.Key.ToString)
                w.Write(CStr(oDE.Value))
            End While
        Catch ex As Exception

            Throw New Win32Exception("9005: " + ex.Message)  '(15/06/09) Se modifica, no se guarda el archivo de trabajo


        Finally
            If fs IsNot Nothing Then fs.Close()
            If w IsNot Nothing Then w.Close()

        End Try

    End Sub

    ''' <summary>
    ''' An existing file is left untouched and nothing is written, including the index. Otherwise
    ''' the main file holds the building count, each building serialized with BinaryFormatter, the
    ''' risk count and each risk serialized the same way. The index file holds the same building
    ''' count and then, per building, an Int32 id and an Int64 offset.
    ''' </summary>
    Public Sub guardaEdificios(ByVal rutaArchivo As String)

        Dim fs As FileStream = Nothing
        Dim fsidx As IO.FileStream = Nothing
        Dim w As BinaryWriter = Nothing

        Try


            If File.Exists(rutaArchivo) Then
                Exit Sub
            End If

            ' The index file sits in the same directory with the same name and the extension .idx.
            Dim rutaArchivoIDX As String = Path.Combine(System.IO.Directory.GetParent(rutaArchivo).FullName, Path.ChangeExtension(Path.GetFileName(rutaArchivo), ".idx"))
            fs = New FileStream(rutaArchivo, FileMode.Create)
            Dim bformatter As New Binary.BinaryFormatter()

            w = New BinaryWriter(fs)
            w.Write(Edificios.Count)
            Dim wordfilesystem As IO.BinaryWriter
            fsidx = New FileStream(rutaArchivoIDX, FileMode.Create)
            wordfilesystem = New BinaryWriter(fsidx)
            ' The index count is Edificios.Count, but the entries written below come from the
            ' policies. The two match only when the policies' building counts add up to
            ' Edificios.Count.
            wordfilesystem.Write(Edificios.Count)

            For j As Integer = 1 To Me.NumPolizas
                Dim p As CabezaPoliza = Me.Poliza(j)
                Dim numEdificiosPoliza As Integer = p.Numedificios
                For i As Integer = 1 To numEdificiosPoliza
                    ' Each policy's buildings are numbered consecutively. For example,
                    ' EdificioInicial 10 with 3 buildings gives ids 10, 11 and 12.
                    Dim idminEdificio As Integer = p.EdificioInicial + i - 1
                    wordfilesystem.Write(idminEdificio)
                    ' The offset is taken before serializing, so it marks where that building's
                    ' data starts. It is accurate because the BinaryWriter and the formatter both
                    ' write straight to the same FileStream.
                    wordfilesystem.Write(fs.Position)
                    bformatter.Serialize(fs, Me.Edificio(idminEdificio))
                Next
            Next

            ' The risk count is written after the last building, so the risks follow the buildings
            ' in the stream.
            w.Write(RiesgosNoValuables.Count)
            For iRiesgo As Integer = 0 To RiesgosNoValuables.Count - 1
                Dim drnv As ClasesVarias.DatosRiesgosNoValuables = CType(RiesgosNoValuables(iRiesgo), ClasesVarias.DatosRiesgosNoValuables)
                bformatter.Serialize(fs, drnv)
            Next

            fsidx.Close()
            wordfilesystem.Close()

        Catch ex As Exception

            ' Failures are wrapped with code 9105, which tells them apart from the 9005 used by
            ' the other save methods.
            Throw New Win32Exception("9105: " + ex.Message) '(15/06/09) Se modifica, no se guarda el archivo de trabajo

        Finally
            If fsidx IsNot Nothing Then fsidx.Close()
            If fs IsNot Nothing Then fs.Close()
            If w IsNot Nothing Then w.Close()

        End Try

    End Sub

#End Region

End Class
