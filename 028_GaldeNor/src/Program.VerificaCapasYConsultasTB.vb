' Checks a policy's layer rows field by field and loads per-policy slices of the layer table
' (TB_Capas) and the portfolio table (RRC1). VerificaCarteraCampoXCampoCapas walks the layer rows
' in table order and builds bitmasks of missing values, bad values and warnings for each row. Each
' nonzero mask becomes a row in the shared TBResultados or TBAdvertencias table. The loaders
' either read an XML file with its XSD into a new DataSet or take a DataSet the caller has filled,
' then copy the rows matching one policy number into a new table. The layer loaders sort by
' LIMITEMAXIMO ascending, and the validator compares each row with the row after it.
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Security.Cryptography
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO
Imports System.Drawing
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Xml
Imports Microsoft.Data.Sqlite

Partial Module Program

    'Tabla de errores

    'Tabla de advertencias

#Region "Variables del modulo que levanta las ventanas"

    ''' <summary>
    ''' Verifica que los valores campo por campo cumplan con las necesidades del negocio 
    ''' </summary>
    ''' <param name="TBCapas">Tabla a verificar, debe tener la estructura Capas</param>
    ''' <param name="TipoPoliza">Tipo de Poliza (1 y 4 Patrimoniales o 2 Agricolas)</param>
    ''' <param name="ValorAsegurableTotalXTBCartera">Valor asegurable total de la Cartera correspondiente</param>
    Private Function VerificaCarteraCampoXCampoCapas(ByVal TBCapas As DataTable, ByVal TipoPoliza As Byte, ByVal ValorAsegurableTotalXTBCartera As Double) As Boolean

        'Declara los tipos de error
        Dim ClaveError(4) As Int64
        ' Each array holds one Int64 bitmask per category. Only slots 2 and 4 are ever set: slot 2
        ' means a required value is missing, and slot 4 means a value is out of range, too long,
        ' or fails a cross-row rule. Bits 0 to 4 stand for the column of the same index, and bits
        ' 5 to 10 stand for specific rules.
        Dim ClaveAdvertencia(4) As Int64

        Dim PolizaError As Boolean = False
        Dim PolizaAdvertencia As Boolean = False

        ' Holds the number of set bits across all slots of the current row and drives the "1
        ' Error" or "N Errores" text. It is reset after each row.
        Dim NumError As Int16 = 0
        Dim NumAdvertencia As Int16 = 0


        ' Position of the current row within TBCapas. It selects the first-row rules for
        ' agricultural policies and locates the following row by index.
        Dim ContRegXPolizaCapas As Integer = 0

        Dim MiError As DataRow = Nothing
        Dim MiAdvertencia As DataRow = Nothing

        Dim HuboError As Boolean = False

        ' Agricultural policies need at least two layers. This bit enters slot 4 before the loop
        ' and is only cleared after the first row has been reported, so it appears on the first
        ' layer's entry. With an empty table the loop never runs, nothing is reported and the
        ' function returns False.
        If TipoPoliza = 2 And TBCapas.Rows.Count < 2 Then
            ClaveError(4) += 2 ^ 8
        End If

        For Each MiRenCapa As DataRow In TBCapas.Rows

            'los siguientes dos If son para hayan celdas en blanco cuando tienen datos del tipo etiquetado en la 1er columna

            If BanderaPararProceso Then
                ' Leaving here returns False, because the result is only assigned at the end. This
                ' happens even if rows for earlier layers were already added to TBResultados.
                Exit Function
            End If

            Dim DatoNumeroPoliza As String
            Dim DatoNumeroRegistro As String

            ' The policy and layer numbers are copied into every result row for this layer. DBNull
            ' becomes an empty string so the result row can still be filled.
            If IsDBNull(MiRenCapa.Item(My.Resources.Multilenguaje.NUMEROPOLIZA)) Then
                DatoNumeroPoliza = ""
            Else
                DatoNumeroPoliza = MiRenCapa.Item(My.Resources.Multilenguaje.NUMEROPOLIZA)
            End If

            If IsDBNull(MiRenCapa.Item(My.Resources.Multilenguaje.NUMEROCAPA)) Then
                DatoNumeroRegistro = ""
            Else
                DatoNumeroRegistro = MiRenCapa.Item(My.Resources.Multilenguaje.NUMEROCAPA)
            End If

            ' Columns are addressed by position 0 to 4, so the table's column order must match
            ' this layout. A failed check adds a power of two to a slot, and Continue For moves on
            ' to the next column. No bit is added twice within a row, so the sums act as a bitwise
            ' OR; a new rule that reused a bit would carry into another bit.
            For II As Int16 = 0 To 4

                If II = 0 Then

                    ' Column 0 is required and may hold at most 50 characters after trimming. A
                    ' missing value sets bit 0 of slot 2, and a long value sets bit 0 of slot 4.
                    If IsDBNull(MiRenCapa.Item(0)) = True Then
                        ClaveError(2) += 2 ^ (II)
                        Continue For

                    End If

                    Dim TxtTrim As String = Trim(MiRenCapa.Item(0))

                    If TxtTrim.Length > 50 Then
                        ClaveError(4) += 2 ^ (II)
                        Continue For
                    End If

                End If

                If II = 1 Then

                    ' Column 1 is optional and only its length is checked. A value longer than 50
                    ' characters is a warning, not an error.
                    If IsDBNull(MiRenCapa.Item(II)) = True Then
                        Continue For
                    End If

                    Dim TxtTrim As String = Trim(MiRenCapa.Item(II))

                    If TxtTrim.Length > 50 Then
                        ClaveAdvertencia(4) += 2 ^ (II)
                        Continue For
                    End If

                End If

                If II = 2 Then

                    ' For agricultural policies, the first layer should leave column 2 empty; a
                    ' filled value only raises warning bit 6. Every later agricultural layer needs
                    ' a value from 0 to 100 inclusive. Type 1 needs such a value on every row, and
                    ' any other type skips this column.
                    If TipoPoliza = 2 Then

                        If ContRegXPolizaCapas = 0 Then

                            If IsDBNull(MiRenCapa.Item(II)) = False Then
                                ClaveAdvertencia(4) += 2 ^ 6
                            End If
                        Else

                            If IsDBNull(MiRenCapa.Item(II)) = True Then
                                ClaveError(2) += 2 ^ II
                                Continue For
                            End If

                            If Not (MiRenCapa.Item(II) >= 0 And MiRenCapa.Item(II) <= 100) Then
                                ClaveError(4) += 2 ^ II
                                Continue For

                            End If

                        End If

                    ElseIf TipoPoliza = 1 Then

                        If IsDBNull(MiRenCapa.Item(II)) = True Then
                            ClaveError(2) += 2 ^ II
                            Continue For
                        End If

                        If Not (MiRenCapa.Item(II) >= 0 And MiRenCapa.Item(II) <= 100) Then
                            ClaveError(4) += 2 ^ II
                            Continue For

                        End If

                    End If

                End If

                If II = 3 Then

                    ' Column 3 is required for every policy type. A missing value skips the
                    ' rounding and all the range checks below.
                    If IsDBNull(MiRenCapa.Item(II)) = True Then
                        ClaveError(2) += 2 ^ II
                        Continue For
                    End If

                    ' The value is rounded to two decimals and written back into the caller's row
                    ' before any comparison, so every check sees the rounded figure. For example,
                    ' 0.004 becomes 0.00 and fails the 0.01 minimum, while 0.006 becomes 0.01 and
                    ' passes.
                    MiRenCapa.Item(II) = Format(Convert.ToDouble(MiRenCapa.Item(II)), "#0.00")

                    ' Type 1 needs at least 0.01 on every row. Other types accept 0 on the first
                    ' row and need at least 0.01 on later rows.
                    If TipoPoliza = 1 Then

                        If Not (MiRenCapa.Item(II) >= 0.01) Then
                            ClaveError(4) += 2 ^ II
                        End If
                    Else
                        If ContRegXPolizaCapas = 0 Then
                            If Not (MiRenCapa.Item(II) >= 0) Then
                                ClaveError(4) += 2 ^ II
                            End If
                        Else
                            If Not (MiRenCapa.Item(II) >= 0.01) Then
                                ClaveError(4) += 2 ^ II
                            End If

                        End If

                    End If

                    ' A layer may not exceed the portfolio's total insurable value passed in by
                    ' the caller. A larger value sets bit 10 of slot 4.
                    If MiRenCapa.Item(II) > ValorAsegurableTotalXTBCartera Then
                        ClaveError(4) += 2 ^ 10
                        Continue For
                    End If

                    ' This check runs on every row except the last. The value may not exceed the
                    ' LIMITEMAXIMO of the next row by position: 500000 here against a next limit
                    ' of 400000 sets bit 9. If the next row has no limit, the check is skipped.
                    If (ContRegXPolizaCapas + 1) <> TBCapas.Rows.Count Then

                        If Not IsDBNull(TBCapas.Rows(ContRegXPolizaCapas + 1).Item(My.Resources.Multilenguaje.LIMITEMAXIMO)) Then

                            If MiRenCapa.Item(II) > Convert.ToDouble(TBCapas.Rows(ContRegXPolizaCapas + 1).Item(My.Resources.Multilenguaje.LIMITEMAXIMO)) Then
                                ClaveError(4) += 2 ^ 9
                                Continue For
                            End If

                        End If

                    End If

                End If

                If II = 4 Then

                    ' Column 4 must be empty for type 1, otherwise warning bit 5 is set. It must
                    ' also be empty on the first agricultural layer, otherwise warning bit 7 is
                    ' set. Later agricultural layers need a value from 0 to 100, and other types
                    ' skip this column.
                    If TipoPoliza = 1 Then

                        If IsDBNull(MiRenCapa.Item(II)) = False Then
                            ClaveAdvertencia(4) += 2 ^ 5
                            Continue For
                        End If
                    ElseIf TipoPoliza = 2 Then

                        If ContRegXPolizaCapas = 0 Then

                            If IsDBNull(MiRenCapa.Item(II)) = False Then
                                ClaveAdvertencia(4) += 2 ^ 7
                                Continue For
                            End If
                        Else

                            If IsDBNull(MiRenCapa.Item(II)) = True Then
                                ClaveError(2) += 2 ^ II
                                Continue For
                            End If

                            If Not (MiRenCapa.Item(II) >= 0 And MiRenCapa.Item(II) <= 100) Then
                                ClaveError(4) += 2 ^ II
                                Continue For

                            End If

                        End If

                    End If

                End If

            Next

            ' Slots 2 to 4 produce at most one TBResultados row and one TBAdvertencias row per
            ' layer. The first nonzero slot creates the row, and later slots append their slot
            ' number and mask after a comma. For example, slot 2 = 5 (columns 0 and 2 missing) and
            ' slot 4 = 1032 (bits 3 and 10) give TipoError "2,4", ClaveError "5,1032" and "4
            ' Errores".
            For II As Int16 = 2 To 4

                If ClaveError(II) <> Nothing Then

                    If PolizaError = True Then
                        MiError.Item(My.Resources.Multilenguaje.TipoError) += ("," & II)
                        MiError.Item(My.Resources.Multilenguaje.ClaveError) += ("," & ClaveError(II))
                        ' The mask is written in base 2 and its "1" digits are counted, which
                        ' gives the number of set bits, that is, the number of failed checks.
                        NumError += OCHerramientas.NumCaracteresRepeti2(OCHerramientas.ConversionBaseN(ClaveError(II), 2), "1"c)
                    Else

                        MiError = TBResultados.NewRow()
                        MiError(My.Resources.Multilenguaje.NombreTabla) = TBCapas.TableName
                        MiError(My.Resources.Multilenguaje.NUMEROPOLIZA) = DatoNumeroPoliza
                        MiError(My.Resources.Multilenguaje.NumeroRegistro) = DatoNumeroRegistro
                        MiError(My.Resources.Multilenguaje.TipoError) = II
                        MiError(My.Resources.Multilenguaje.ClaveError) = ClaveError(II)
                        NumError += OCHerramientas.NumCaracteresRepeti2(OCHerramientas.ConversionBaseN(ClaveError(II), 2), "1"c)

                        ' The row is added to the table at once. Its description is set afterwards
                        ' on the same row object and rewritten whenever another slot is appended.
                        TBResultados.Rows.Add(MiError)
                        PolizaError = True
                    End If

                    If NumError = 1 Then
                        MiError(My.Resources.Multilenguaje.DescripcionError) = NumError & " Error"
                    Else
                        MiError(My.Resources.Multilenguaje.DescripcionError) = NumError & " Errores"
                    End If

                    ' Only errors set the return value; warnings never do.
                    HuboError = True

                End If


                If ClaveAdvertencia(II) <> Nothing Then

                    If PolizaAdvertencia = True Then
                        MiAdvertencia.Item(My.Resources.Multilenguaje.TipoError) += ("," & II)
                        MiAdvertencia.Item(My.Resources.Multilenguaje.ClaveError) += ("," & ClaveAdvertencia(II))
                        NumAdvertencia += OCHerramientas.NumCaracteresRepeti2(OCHerramientas.ConversionBaseN(ClaveAdvertencia(II), 2), "1"c)
                    Else
                        MiAdvertencia = TBAdvertencias.NewRow()
                        MiAdvertencia.Item(My.Resources.Multilenguaje.NombreTabla) = TBCapas.TableName
                        MiAdvertencia.Item(My.Resources.Multilenguaje.NUMEROPOLIZA) = DatoNumeroPoliza
                        MiAdvertencia.Item(My.Resources.Multilenguaje.NumeroRegistro) = DatoNumeroRegistro
                        MiAdvertencia.Item(My.Resources.Multilenguaje.TipoError) = II
                        MiAdvertencia.Item(My.Resources.Multilenguaje.ClaveError) = ClaveAdvertencia(II)
                        NumAdvertencia += OCHerramientas.NumCaracteresRepeti2(OCHerramientas.ConversionBaseN(ClaveAdvertencia(II), 2), "1"c)

                        TBAdvertencias.Rows.Add(MiAdvertencia)
                        PolizaAdvertencia = True

                    End If

                    If NumAdvertencia = 1 Then
                        MiAdvertencia.Item(My.Resources.Multilenguaje.DescripcionError) = NumAdvertencia & " Advertencia"
                    Else
                        MiAdvertencia.Item(My.Resources.Multilenguaje.DescripcionError) = NumAdvertencia & " Advertencias"
                    End If

                End If

                ' Slots are cleared after each row so every layer starts from zero. This is also
                ' where the bit 8 set before the loop is dropped after the first row.
                ClaveError(II) = Nothing
                ClaveAdvertencia(II) = Nothing

            Next

            NumError = 0
            NumAdvertencia = 0

            PolizaError = False
            PolizaAdvertencia = False

            ' Advances the position used for the first-row rules and the next-row lookup.
            ContRegXPolizaCapas += 1

        Next

        ' True when at least one layer recorded an error.
        VerificaCarteraCampoXCampoCapas = HuboError

    End Function
    ''' <summary>
    ''' Carga la tabla de capas conservando las llaves primarias
    ''' </summary>
    ''' <param name="RutaNombreArchivoXml">Ruta del archivo xml</param>
    ''' <param name="RutaNombreArchivoXsd">Ruta del archivo Xsd. Si no desea usarlo envie "" en este párametro</param>
    Public Function CargaTBCapasconDSetQuery(ByVal RutaNombreArchivoXml As String, ByVal RutaNombreArchivoXsd As String, ByVal NumeroPoliza As String) As DataTable

        Dim DStemp As New DataSet
        DStemp = New DataSet

        ' The schema is read before the data so the columns take their XSD types when the XML rows
        ' load.
        DStemp.ReadXmlSchema(RutaNombreArchivoXsd)
        DStemp.ReadXml(RutaNombreArchivoXml)

        ' Only rows whose NumeroPoliza equals the given number are kept, sorted ascending by
        ' LIMITEMAXIMO. The validator's next-row limit check runs in this order. The query is
        ' deferred, so it runs once for Count and again for the copy.
        Dim TBTemporalCapas As DataTable = DStemp.Tables("TB_Capas")
        ' obtiene los datos ordenados
        Dim MisDatosTabla = From Rens In TBTemporalCapas
                            Where Rens.Item("NumeroPoliza") = NumeroPoliza
                            Order By Rens.Item(My.Resources.Multilenguaje.LIMITEMAXIMO) Ascending
                            Select Rens

        'Carga la tabla en el DATASET
        If MisDatosTabla.Count = 0 Then
            ' A policy with no layer rows gives an empty table with the same columns.
            CargaTBCapasconDSetQuery = TBTemporalCapas.Clone()
        Else
            ' CopyToDataTable throws on an empty sequence, which is why the Clone branch comes
            ' first. The result is named TB_Capas so lookups by that name find it.
            CargaTBCapasconDSetQuery = MisDatosTabla.CopyToDataTable()
            CargaTBCapasconDSetQuery.TableName = "TB_Capas"
        End If

    End Function

    ''' <summary>
    '''Carga la tabla de capas conservando las llaves primarias
    ''' </summary>
    ''' <param name="ds">DataSet con todos las tablas del archivo leido</param>
    ''' <param name="RutaNombreArchivoXsd">Ruta de el archivo xsd</param>
    ''' <returns>DataTable con su informacion cargada</returns>
    Public Function CargaTBCapasconDSetQueryCSV(ByVal ds As DataSet, ByVal RutaNombreArchivoXsd As String, ByVal NumeroPoliza As String) As DataTable


        ' Same filter and sort as CargaTBCapasconDSetQuery, but on a DataSet the caller has
        ' already filled, so no file is read here.
        Dim TBTemporalCapas As DataTable = ds.Tables("TB_Capas")
        'escogiendo los datos
        Dim MisDatosTabla = From Rens In TBTemporalCapas
                            Where Rens.Item("NumeroPoliza") = NumeroPoliza
                            Order By Rens.Item(My.Resources.Multilenguaje.LIMITEMAXIMO) Ascending
                            Select Rens

        'Carga la tabla en el DATASET
        If MisDatosTabla.Count = 0 Then
            CargaTBCapasconDSetQueryCSV = TBTemporalCapas.Clone()
        Else
            CargaTBCapasconDSetQueryCSV = MisDatosTabla.CopyToDataTable()
            CargaTBCapasconDSetQueryCSV.TableName = "TB_Capas"
        End If

    End Function

    ''' <summary>
    ''' carga la tabla Cartera conservando las llaves primarias
    ''' </summary>
    ''' <param name="RutaNombreArchivoXml">ruta del archivo xml</param>
    ''' <param name="RutaNombreArchivoXsd">ruta del Archivo Xsd. Si no desea usarlo envie "" en este párametro</param>
    Public Function CargaTBCarteraconDSetQuery(ByVal RutaNombreArchivoXml As String, ByVal RutaNombreArchivoXsd As String, ByVal NumeroPoliza As String) As DataTable

        Dim DStemp As New DataSet
        DStemp = New DataSet

        DStemp.ReadXmlSchema(RutaNombreArchivoXsd)
        DStemp.ReadXml(RutaNombreArchivoXml)

        ' Every RRC1 row of the policy is kept: its locations.
        Dim TBTemporalCartera As DataTable = DStemp.Tables("RRC1")
        'escogiendo los datos
        Dim MisDatosTabla = From Rens In TBTemporalCartera
                            Where Rens.Item(My.Resources.Multilenguaje.NUM_POLIZA) = NumeroPoliza
                            Select Rens

        'Carga la tabla en el DATASET
        If MisDatosTabla.Count = 0 Then
            CargaTBCarteraconDSetQuery = TBTemporalCartera.Clone()
        Else
            ' Portfolio rows are filtered by NUM_POLIZA only. They are not sorted and keep their
            ' order in the source table.
            CargaTBCarteraconDSetQuery = MisDatosTabla.CopyToDataTable()
            CargaTBCarteraconDSetQuery.TableName = "RRC1"
        End If
    End Function

    ''' <summary>
    ''' carga la tabla Cartera conservando las llaves primarias
    ''' </summary>
    ''' <param name="ds">DataSet que contiene las tablas del archivo leido</param>
    ''' <param name="RutaNombreArchivoXsd">ruta del Archivo Xsd. Si no desea usarlo envie "" en este párametro</param>
    Public Function CargaTBCarteraconDSetQueryCSV(ByVal ds As DataSet, ByVal RutaNombreArchivoXsd As String, ByVal NumeroPoliza As String) As DataTable

        'escogiendo los datos
        Dim TBTemporalCartera As DataTable = ds.Tables("RRC1")

        ' Same selection as CargaTBCarteraconDSetQuery, applied to the caller's DataSet instead of
        ' a file.
        Dim MisDatosTabla = From Rens In TBTemporalCartera
                            Where Rens.Item(My.Resources.Multilenguaje.NUM_POLIZA) = NumeroPoliza
                            Select Rens

        'Carga la tabla en el DATASET
        If MisDatosTabla.Count = 0 Then
            CargaTBCarteraconDSetQueryCSV = TBTemporalCartera.Clone()
        Else
            CargaTBCarteraconDSetQueryCSV = MisDatosTabla.CopyToDataTable()
            CargaTBCarteraconDSetQueryCSV.TableName = "RRC1"
        End If

    End Function

    ''' <summary>
    ''' carga solo un registro de la tabla de cartera conservando el numero poliza y numero registro
    ''' </summary>
    ''' <param name="RutaNombreArchivoXml">ruta del archivo xml</param>
    ''' <param name="RutaNombreArchivoXsd">ruta del Archivo Xsd. Si no desea usarlo envie "" en este párametro</param>
    Public Function CargaTBCarteraconDSetQuery2(ByVal RutaNombreArchivoXml As String, ByVal RutaNombreArchivoXsd As String, ByVal NumeroPoliza As String) As DataTable

        Dim DStemp As New DataSet
        DStemp = New DataSet

        DStemp.ReadXmlSchema(RutaNombreArchivoXsd)
        DStemp.ReadXml(RutaNombreArchivoXml)

        ' Only the row with NUM_REGISTRO equal to 1 is wanted. Take 1 keeps the result to a single
        ' row even if several rows match.
        Dim TBTemporalCartera As DataTable = DStemp.Tables("RRC1")
        'escogiendo los datos
        Dim MisDatosTabla = From Rens In TBTemporalCartera
                            Where Rens.Item(My.Resources.Multilenguaje.NUM_POLIZA) = NumeroPoliza AndAlso Rens.Item(My.Resources.Multilenguaje.NUM_REGISTRO) = 1
                            Select Rens
                            Take 1


        'Carga la tabla en el DATASET

        If MisDatosTabla.Count = 0 Then
            CargaTBCarteraconDSetQuery2 = TBTemporalCartera.Clone()
        Else
            ' With a match the table holds one row named RRC1. Without one, it is an empty copy of
            ' RRC1's columns.
            CargaTBCarteraconDSetQuery2 = MisDatosTabla.CopyToDataTable()
            CargaTBCarteraconDSetQuery2.TableName = "RRC1"
        End If

    End Function

    ''' <summary>
    ''' Same single-row pick as CargaTBCarteraconDSetQuery2, but taken from a DataSet the caller has
    ''' filled. It returns an empty copy of RRC1's columns when the policy has no row with registro
    ''' 1.
    ''' </summary>
    Public Function CargaTBCarteraconDSetQuery2SQlite(ByVal ds As DataSet, ByVal RutaNombreArchivoXsd As String, ByVal NumeroPoliza As String) As DataTable

        'escogiendo los datos
        Dim TBTemporalCartera As DataTable = ds.Tables("RRC1")

        Dim MisDatosTabla = From Rens In TBTemporalCartera
                            Where Rens.Item(My.Resources.Multilenguaje.NUM_POLIZA) = NumeroPoliza AndAlso Rens.Item(My.Resources.Multilenguaje.NUM_REGISTRO) = 1
                            Select Rens
                            Take 1


        'Carga la tabla en el DATASET
        If MisDatosTabla.Count = 0 Then
            CargaTBCarteraconDSetQuery2SQlite = TBTemporalCartera.Clone()
        Else
            CargaTBCarteraconDSetQuery2SQlite = MisDatosTabla.CopyToDataTable()
            CargaTBCarteraconDSetQuery2SQlite.TableName = "RRC1"
        End If

    End Function

#End Region

End Module
