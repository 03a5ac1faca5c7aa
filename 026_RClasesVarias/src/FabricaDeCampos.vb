' Builds and serves shared lookup tables describing output fields. One is a fixed list of
' DBF-style columns, each tied to a class name and getter name. Five more are tables of field
' parameters loaded from CSV files under a System folder. Either constructor sets the resource
' culture, refills every Shared table, and throws a single exception if any CSV row was recorded
' as an error. The table queries therefore return empty results until an instance has been
' constructed. The CSV loaders split each row on commas and turn its type column into a typed
' parameter with bounds, default and options, wrapped with its class, member, group and order. The
' public queries filter those tables by group and hand back SuperClon results, except CamposDBF,
' which returns the shared table.
Imports System.Globalization
Imports System.IO
Imports R.ClasesGenerales
Imports WELTEZO.Herramientas
Imports Crisis2008.NewAttenuation.Parameters

''' <summary>
''' Holds no instance data: every field is Shared. Constructing a second instance reloads and
''' replaces the tables all earlier callers see, and the last MostrarHumanas value decides which DBF
''' columns exist.
''' </summary>
Public Class FabricaDeCampos

    ''' <summary>
    ''' Decides whether CreaCamposDBF adds the four optional columns VALHUM, PR_H, PR_H_AM and
    ''' PMAX_H. It must be set before CreaCamposDBF runs, which both constructors do.
    ''' </summary>
    Private Shared mvarMostrarHumanas As Boolean
    Private Shared mvarCamposModelos As Hashtable = New Hashtable
    ''' <summary>
    ''' DBF column definitions keyed by column name. CreaCamposDBF clears and refills this same
    ''' object rather than replacing it, so references already handed out by CamposDBF see each
    ''' rebuild.
    ''' </summary>
    Private Shared mvarCamposDBF As Hashtable = New Hashtable
    ''' <summary>
    ''' Loaded from TablaCumulos.csv and exposed unfiltered through CamposCumulos.
    ''' </summary>
    Private Shared mvarCamposCumulos As Hashtable = New Hashtable
    ''' <summary>
    ''' Loaded from TablaRiesgoNoValuables.csv and exposed unfiltered through
    ''' CamposRiesgoNoValuables.
    ''' </summary>
    Private Shared mvarRiesgosNoValuables As Hashtable = New Hashtable
    ''' <summary>
    ''' Loaded from TablaDatosGral.csv and filtered by group in CamposAcessUtilesTB_DatosGenerales.
    ''' </summary>
    Private Shared mvarCamposTB_DatosGenerales As Hashtable = New Hashtable
    ''' <summary>
    ''' Loaded from TablaCapas.csv and filtered by group in CamposAccessUtilesTB_Capas.
    ''' </summary>
    Private Shared mvarCamposTB_Capas As Hashtable = New Hashtable


    ''' <summary>
    ''' Loads the five CSV tables from the System folder beside the application executable, using
    ''' the file-number based CreaCamposCSV, whose upper-casing follows the current culture. Row
    ''' errors from every table are gathered before the check, so bad rows in one file do not stop
    ''' later files from loading. The exception thrown carries the generic resource text, not the
    ''' gathered row messages.
    ''' </summary>
    Public Sub New(ByVal MostrarHumanas As Boolean)
        Dim filetablamodelos As String = My.Application.Info.DirectoryPath & "\System\TablaDatos.csv"
        Dim filetablasGralEdificios As String = My.Application.Info.DirectoryPath & "\System\TablaDatosGral.csv"
        Dim filetablasGralCapas As String = My.Application.Info.DirectoryPath & "\System\TablaCapas.csv"
        Dim filetablasCumulos As String = My.Application.Info.DirectoryPath & "\System\TablaCumulos.csv"
        Dim filetablasRiesgoNoValuables As String = My.Application.Info.DirectoryPath & "\System\TablaRiesgoNoValuables.csv"
        ' Runs first so that the texts used below, including the final exception message and the
        ' per-row messages, come out in the chosen language.
        AsignarCultura()
        mvarMostrarHumanas = MostrarHumanas

        ' CreaCamposDBF reads mvarMostrarHumanas, so the flag has to be stored on the line above
        ' before this call.
        Dim errorescreacion As ArrayList = CreaCamposDBF()
        Dim errores1 As New ArrayList
        ' Each loader replaces its ByRef list with a fresh one, so the list created just above is
        ' not the one filled. Its messages are then appended to the combined list.
        mvarCamposModelos = CreaCamposCSV(filetablamodelos, errores1)
        errorescreacion.AddRange(errores1)
        Dim errores2 As New ArrayList
        mvarCamposTB_DatosGenerales = CreaCamposCSV(filetablasGralEdificios, errores2)
        errorescreacion.AddRange(errores2)
        Dim errores3 As New ArrayList
        mvarCamposTB_Capas = CreaCamposCSV(filetablasGralCapas, errores3)
        errorescreacion.AddRange(errores3)
        Dim errores4 As New ArrayList
        mvarCamposCumulos = CreaCamposCSV(filetablasCumulos, errores4)
        errorescreacion.AddRange(errores4)
        Dim errores5 As New ArrayList
        mvarRiesgosNoValuables = CreaCamposCSV(filetablasRiesgoNoValuables, errores5)
        errorescreacion.AddRange(errores5)
        ' The tables assigned above stay in the Shared fields even when this throws, holding every
        ' row that parsed.
        If errorescreacion.Count > 0 Then
            Throw New Exception(My.Resources.Textos.ErroresCreacionParametrosCampos)
        End If
    End Sub

    ''' <summary>
    ''' Same sequence as the other constructor, but the System folder sits under the given
    ''' systemPath and the rows are read by CreaCamposCSV2. That loader reads UTF-8 and upper-cases
    ''' with es-ES rules. For a systemPath P the models file is P\System\TablaDatos.csv, built with
    ''' Path.Combine so P may or may not end in a separator.
    ''' </summary>
    Public Sub New(ByVal MostrarHumanas As Boolean, ByVal systemPath As String)
        Dim filetablamodelos As String = Path.Combine(systemPath, "System", "TablaDatos.csv")
        Dim filetablasGralEdificios As String = Path.Combine(systemPath, "System", "TablaDatosGral.csv")
        Dim filetablasGralCapas As String = Path.Combine(systemPath, "System", "TablaCapas.csv")
        Dim filetablasCumulos As String = Path.Combine(systemPath, "System", "TablaCumulos.csv")
        Dim filetablasRiesgoNoValuables As String = Path.Combine(systemPath, "System", "TablaRiesgoNoValuables.csv")
        AsignarCultura()
        mvarMostrarHumanas = MostrarHumanas

        ' As in the other constructor, the flag is stored before this call because CreaCamposDBF
        ' depends on it.
        Dim errorescreacion As ArrayList = CreaCamposDBF()
        Dim errores1 As New ArrayList
        mvarCamposModelos = CreaCamposCSV2(filetablamodelos, errores1)
        errorescreacion.AddRange(errores1)
        Dim errores2 As New ArrayList
        mvarCamposTB_DatosGenerales = CreaCamposCSV2(filetablasGralEdificios, errores2)
        errorescreacion.AddRange(errores2)
        Dim errores3 As New ArrayList
        mvarCamposTB_Capas = CreaCamposCSV2(filetablasGralCapas, errores3)
        errorescreacion.AddRange(errores3)
        Dim errores4 As New ArrayList
        mvarCamposCumulos = CreaCamposCSV2(filetablasCumulos, errores4)
        errorescreacion.AddRange(errores4)
        Dim errores5 As New ArrayList
        mvarRiesgosNoValuables = CreaCamposCSV2(filetablasRiesgoNoValuables, errores5)
        errorescreacion.AddRange(errores5)
        If errorescreacion.Count > 0 Then
            Throw New Exception(My.Resources.Textos.ErroresCreacionParametrosCampos)
        End If
    End Sub

    ''' <summary>
    ''' Sets the culture of the Textos resources from the first two letters of the current culture
    ''' name, lower-cased. Only "en" selects English; any other language falls back to Spanish.
    ''' Example: "en-GB" gives "en" and English texts, while "fr-FR" gives "fr" and Spanish. The
    ''' setting is on the resource class, so it affects every later lookup of those texts, not just
    ''' this instance.
    ''' </summary>
    Private Sub AsignarCultura()
        Dim lCulture As String = System.Globalization.CultureInfo.CurrentCulture.Name
        ' The length guard keeps Substring from throwing on names shorter than two characters;
        ' such names are compared whole.
        If lCulture.Length >= 2 Then lCulture = lCulture.Substring(0, 2)
        lCulture = lCulture.ToLower
        Dim culture As New CultureInfo("es")
        If lCulture = "en" Then
            culture = New CultureInfo("en")
        End If
        My.Resources.Textos.Culture = culture
    End Sub

    ''' <summary>
    ''' Rebuilds the fixed column list. Each entry gives a column name, a type letter ('C' or 'N'),
    ''' two sizes (5 to 20 and 0 for 'C', 15 and 2 for 'N'), the class and getter that supply the
    ''' value, and a 1-based position counted by i. The optional human-value columns shift every
    ''' later position by one. With MostrarHumanas off there are 16 columns and PR_T is at 7; with
    ''' it on there are 20 and PR_T is at 8.
    ''' </summary>
    Private Shared Function CreaCamposDBF() As ArrayList
        Dim Errores As New ArrayList
        ' Clear comes first because Hashtable.Add throws on a key that already exists, and the
        ' table keeps its entries from any earlier construction.
        mvarCamposDBF.Clear()
        Dim i As Integer = 1
        Dim parametro As CampoGeneralDBF

        parametro = New CampoGeneralDBF("TIPO_CARTE", "C"c, 5, 0, "MiniEdificio", "get_TipoCartera", i)
        mvarCamposDBF.Add("TIPO_CARTE", parametro)
        i = i + 1

        parametro = New CampoGeneralDBF("NUMREG", "C"c, 20, 0, "MiniEdificio", "get_NumRegistro", i)
        mvarCamposDBF.Add("NUMREG", parametro)
        i = i + 1

        parametro = New CampoGeneralDBF("ZAGR", "C"c, 10, 0, "MiniEdificio", "get_ZonaAgrupacion", i)
        mvarCamposDBF.Add("ZAGR", parametro)
        i = i + 1

        parametro = New CampoGeneralDBF("ASEGURABLE", "N"c, 15, 2, "MiniEdificio", "get_ValorAsegurable", i)
        mvarCamposDBF.Add("ASEGURABLE", parametro)
        i = i + 1

        ' VALASEG names the same getter as ASEGURABLE, so both columns carry the same value.
        parametro = New CampoGeneralDBF("VALASEG", "N"c, 15, 2, "MiniEdificio", "get_ValorAsegurable", i)
        mvarCamposDBF.Add("VALASEG", parametro)
        i = i + 1

        parametro = New CampoGeneralDBF("VALRET", "N"c, 15, 2, "MiniEdificio", "get_ValorRetenidoBruto", i)
        mvarCamposDBF.Add("VALRET", parametro)
        i = i + 1

        ' Position i advances only when the optional column is added, so positions stay contiguous
        ' in both modes.
        If mvarMostrarHumanas Then
            parametro = New CampoGeneralDBF("VALHUM", "N"c, 15, 2, "MiniEdificio", "get_ValorHumano", i)
            mvarCamposDBF.Add("VALHUM", parametro)
            i = i + 1
        End If

        parametro = New CampoGeneralDBF("PR_T", "N"c, 15, 2, "MiniEdificio", "get_PrimaTotal", i)
        mvarCamposDBF.Add("PR_T", parametro)
        i = i + 1

        parametro = New CampoGeneralDBF("PR_R", "N"c, 15, 2, "MiniEdificio", "get_PrimaRetenida", i)
        mvarCamposDBF.Add("PR_R", parametro)
        i = i + 1

        If mvarMostrarHumanas Then
            parametro = New CampoGeneralDBF("PR_H", "N"c, 15, 2, "MiniEdificio", "get_PrimaHumana", i)
            mvarCamposDBF.Add("PR_H", parametro)
            i = i + 1
        End If

        parametro = New CampoGeneralDBF("PR_T_AM", "N"c, 15, 2, "MiniEdificio", "get_PrimaTotalAM", i)
        mvarCamposDBF.Add("PR_T_AM", parametro)
        i = i + 1

        parametro = New CampoGeneralDBF("PR_R_AM", "N"c, 15, 2, "MiniEdificio", "get_PrimaRetenidaAM", i)
        mvarCamposDBF.Add("PR_R_AM", parametro)
        i = i + 1

        If mvarMostrarHumanas Then
            parametro = New CampoGeneralDBF("PR_H_AM", "N"c, 15, 2, "MiniEdificio", "get_PrimaHumanaAM", i)
            mvarCamposDBF.Add("PR_H_AM", parametro)
            i = i + 1
        End If

        parametro = New CampoGeneralDBF("PR_T_DEV", "N"c, 15, 2, "MiniEdificio", "get_PrimaTotalDevengada", i)
        mvarCamposDBF.Add("PR_T_DEV", parametro)
        i = i + 1

        parametro = New CampoGeneralDBF("PR_R_DEV", "N"c, 15, 2, "MiniEdificio", "get_PrimaRetenidaDevengada", i)
        mvarCamposDBF.Add("PR_R_DEV", parametro)
        i = i + 1

        parametro = New CampoGeneralDBF("PR_T_NODEV", "N"c, 15, 2, "MiniEdificio", "get_PrimaTotalNoDevengada", i)
        mvarCamposDBF.Add("PR_T_NODEV", parametro)
        i = i + 1

        parametro = New CampoGeneralDBF("PR_R_NODEV", "N"c, 15, 2, "MiniEdificio", "get_PrimaRetenidaNoDevengada", i)
        mvarCamposDBF.Add("PR_R_NODEV", parametro)
        i = i + 1

        parametro = New CampoGeneralDBF("PMAX_T", "N"c, 15, 2, "MiniEdificio", "get_EPCriticaTotal", i)
        mvarCamposDBF.Add("PMAX_T", parametro)
        i = i + 1

        parametro = New CampoGeneralDBF("PMAX_R", "N"c, 15, 2, "MiniEdificio", "get_EPCriticaRetenida", i)
        mvarCamposDBF.Add("PMAX_R", parametro)
        i = i + 1

        If mvarMostrarHumanas Then
            parametro = New CampoGeneralDBF("PMAX_H", "N"c, 15, 2, "MiniEdificio", "get_EPCriticaHumana", i)
            mvarCamposDBF.Add("PMAX_H", parametro)
            i = i + 1
        End If

        ' Nothing in this method adds to the list, so the constructors always start their combined
        ' error list empty.
        Return Errores
    End Function

    ''' <summary>
    ''' Reads a field table with VB file-number I/O; the first line is a header. Each later line is
    ''' split on commas, with no quoting, into: 0 field key, 1 class, 2 member, 3 group, 4 type, 5
    ''' order, 6 default or NULL, 7 and 8 bounds, 9 option count, and 10 onward the options. Rows
    ''' that fail while their parameter is built are recorded in Errores and skipped. The others go
    ''' into the returned table keyed by column 0.
    ''' </summary>
    Private Shared Function CreaCamposCSV(ByVal fileCSV As String, ByRef Errores As ArrayList) As Hashtable
        Errores = New ArrayList
        Dim tablaCampos As New Hashtable
        ' FreeFile gives an unused file number. The Finally below closes it on every exit,
        ' including a row that throws before reaching the inner Try.
        Dim fic As Integer = FreeFile()

        FileOpen(fic, fileCSV, OpenMode.Input, OpenAccess.Read)
        Try
            ' Reads and drops the header line.
            Dim str As String = LineInput(fic)
            Do
                str = LineInput(fic)
                Dim camposClase As String() = str.Split(CChar(","))
                ' Columns 0 to 6 are read outside the inner Try, so a row with fewer than seven
                ' fields throws out of the method instead of being added to Errores.
                Dim nombreCampoTabla As String = camposClase(0).Trim
                ' Class, member, group, type and default are upper-cased with the current culture.
                ' The type switch and the group filters therefore compare upper-case text, and a
                ' STRING default is stored in upper case.
                Dim nombreClase As String = camposClase(1).Trim.ToUpper
                Dim campoClase As String = camposClase(2).Trim.ToUpper
                Dim nombreGrupo As String = camposClase(3).Trim.ToUpper
                Dim tipoCampo As String = camposClase(4).Trim.ToUpper
                ' The string is converted to Integer implicitly, so a non-numeric order also
                ' throws out of the method.
                Dim orden As Integer = camposClase(5).Trim
                Dim valorDefecto As String = camposClase(6).Trim.ToUpper

                Try
                    Dim pevento As String = nombreCampoTabla
                    Dim par As IParameter
                    Dim parametro As CampoGeneralAccess
                    ' Each type builds a different parameter kind. A default of NULL picks the
                    ' constructor overload without a default value.
                    Select Case tipoCampo
                        Case "INTEGER"
                            ' Bounds come from columns 7 and 8 through CDbl under the current
                            ' culture, so their decimal separator must match that culture.
                            Dim pinf As Double = CDbl(camposClase(7).Trim)
                            Dim psup As Double = CDbl(camposClase(8).Trim)
                            If valorDefecto.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TInteger, pinf, psup)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TInteger, valorDefecto, pinf, psup)
                            End If
                        Case "DOUBLE"
                            Dim pinf As Double = CDbl(camposClase(7).Trim)
                            Dim psup As Double = CDbl(camposClase(8).Trim)
                            If valorDefecto.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TDouble, pinf, psup)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TDouble, valorDefecto, pinf, psup)
                            End If
                        Case "STRING"
                            If valorDefecto.Trim.ToUpper = "NULL" Then
                                ' Strings have no bounds in the file, so the wide pair -1e20 and
                                ' 1e20 is passed instead.
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TString, -1.0E+20, 1.0E+20)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TString, valorDefecto, -1.0E+20, 1.0E+20)
                            End If
                        Case "ENUMERATED"
                            ' Column 9 holds the option count and the options start at column 10.
                            ' Example: "...,ENUMERATED,3,NULL,,,2,1,5" gives count 2 and the table
                            ' {1: "Opcion 1", 5: "Opcion 5"}. A repeated option makes
                            ' Hashtable.Add throw, and the row is recorded as an error; a count of
                            ' 0 gives an empty option table.
                            Dim tabla As New Hashtable
                            Dim numopciones As Integer = CInt(camposClase(9).Trim)
                            For o As Integer = 1 To numopciones
                                Dim s As String = camposClase(9 + o).Trim
                                tabla.Add(CInt(s), "Opcion " & s)
                            Next
                            If valorDefecto.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParEnumerated(pevento, tabla)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParEnumerated(pevento, tabla, CInt(valorDefecto))
                            End If
                        Case "STRENUMERATED"
                            ' Same layout as ENUMERATED, but the options stay as trimmed strings
                            ' with their original case. Only the default from column 6 was
                            ' upper-cased.
                            Dim tabla As New Hashtable
                            Dim numopciones As Integer = CInt(camposClase(9).Trim)
                            For o As Integer = 1 To numopciones
                                Dim s As String = camposClase(9 + o).Trim
                                tabla.Add(s, "Opcion " & s)
                            Next
                            If valorDefecto.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParStrEnumerated(pevento, tabla)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParStrEnumerated(pevento, tabla, valorDefecto)
                            End If
                        Case "BOOLEAN"
                            If valorDefecto.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParBoolean(pevento)
                            Else
                                ' CBool accepts TRUE, FALSE or a number. Any other text throws,
                                ' and the row becomes an error.
                                par = New Crisis2008.NewAttenuation.Parameters.ParBoolean(pevento, CBool(valorDefecto))
                            End If
                        Case "DATE"
                            ' Bounds and default are parsed by CHerramientas.StringToDate; a
                            ' failure there is caught like any other row error.
                            Dim pinf As Date = CHerramientas.StringToDate(camposClase(7).Trim)
                            Dim psup As Date = CHerramientas.StringToDate(camposClase(8).Trim)
                            If valorDefecto.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParDate(pevento, pinf, psup)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParDate(pevento, CHerramientas.StringToDate(valorDefecto), pinf, psup)
                            End If
                        Case Else
                            par = Nothing
                            ' An unknown type becomes an exception so it lands in Errores with the
                            ' localized text naming that type.
                            Throw New Exception(String.Format(My.Resources.Textos.IntentoAgregarParametro_X_QueNoExiste, tipoCampo))
                    End Select

                    parametro = New CampoGeneralAccess(nombreClase, campoClase, par, nombreGrupo)
                    parametro.Orden = orden
                    ' Keys are column 0 as trimmed, not upper-cased. A repeated key makes Add
                    ' throw, so the first row with that key is kept and later ones are reported.
                    tablaCampos.Add(nombreCampoTabla, parametro)
                Catch ex As Exception
                    ' Only the message is kept, and processing continues with the next line.
                    Errores.Add(ex.Message)
                End Try
            Loop Until EOF(fic)
        Finally
            FileClose(fic)
        End Try
        Return tablaCampos
    End Function


    ''' <summary>
    ''' Same row layout and parameter building as CreaCamposCSV, but reads through a StreamReader as
    ''' UTF-8 without byte-order-mark detection. It upper-cases with es-ES, so casing does not
    ''' depend on the machine culture. Numeric bounds and the order column still go through the
    ''' current culture.
    ''' </summary>
    Private Shared Function CreaCamposCSV2(ByVal fileCSV As String, ByRef Errores As ArrayList) As Hashtable
        Errores = New ArrayList
        Dim tablaCampos As New Hashtable
        Dim FormatoEs As New System.Globalization.CultureInfo("es-es")

        ' The Using block disposes the reader even when a short row throws out of the loop.
        Using sr As New StreamReader(fileCSV, System.Text.Encoding.UTF8, False)
            Dim str As String
            ' The first ReadLine drops the header and the second fetches the first data row. A
            ' file with only a header yields Nothing here and an empty table.
            str = sr.ReadLine
            str = sr.ReadLine
            ' ReadLine returns Nothing at end of file, which ends the loop. An empty line is not
            ' Nothing: it splits into a single field, which throws on column 1 outside the Try.
            Do Until str Is Nothing
                Dim camposClase As String() = str.Split(CChar(","))
                Dim nombreCampoTabla As String = camposClase(0).Trim
                Dim nombreClase As String = camposClase(1).Trim.ToUpper(FormatoEs)
                Dim campoClase As String = camposClase(2).Trim.ToUpper(FormatoEs)
                Dim nombreGrupo As String = camposClase(3).Trim.ToUpper(FormatoEs)
                Dim tipoCampo As String = camposClase(4).Trim.ToUpper(FormatoEs)
                Dim orden As Integer = camposClase(5).Trim
                Dim valorDefecto As String = camposClase(6).Trim.ToUpper(FormatoEs)

                Try
                    Dim pevento As String = nombreCampoTabla
                    Dim par As IParameter
                    Dim parametro As CampoGeneralAccess

                    ' The branches match CreaCamposCSV case for case. A change to one loader's
                    ' parsing has to be mirrored in the other to keep both constructors building
                    ' the same tables.
                    Select Case tipoCampo
                        Case "INTEGER"
                            Dim pinf As Double = CDbl(camposClase(7).Trim)
                            Dim psup As Double = CDbl(camposClase(8).Trim)
                            If valorDefecto.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TInteger, pinf, psup)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TInteger, valorDefecto, pinf, psup)
                            End If
                        Case "DOUBLE"
                            Dim pinf As Double = CDbl(camposClase(7).Trim)
                            Dim psup As Double = CDbl(camposClase(8).Trim)
                            If valorDefecto.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TDouble, pinf, psup)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TDouble, valorDefecto, pinf, psup)
                            End If
                        Case "STRING"
                            If valorDefecto.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TString, -1.0E+20, 1.0E+20)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TString, valorDefecto, -1.0E+20, 1.0E+20)
                            End If
                        Case "ENUMERATED"
                            Dim tabla As New Hashtable
                            Dim numopciones As Integer = CInt(camposClase(9).Trim)
                            For o As Integer = 1 To numopciones
                                Dim s As String = camposClase(9 + o).Trim
                                tabla.Add(CInt(s), "Opcion " & s)
                            Next
                            If valorDefecto.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParEnumerated(pevento, tabla)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParEnumerated(pevento, tabla, CInt(valorDefecto))
                            End If
                        Case "STRENUMERATED"
                            Dim tabla As New Hashtable
                            Dim numopciones As Integer = CInt(camposClase(9).Trim)
                            For o As Integer = 1 To numopciones
                                Dim s As String = camposClase(9 + o).Trim
                                tabla.Add(s, "Opcion " & s)
                            Next
                            If valorDefecto.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParStrEnumerated(pevento, tabla)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParStrEnumerated(pevento, tabla, valorDefecto)
                            End If
                        Case "BOOLEAN"
                            If valorDefecto.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParBoolean(pevento)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParBoolean(pevento, CBool(valorDefecto))
                            End If
                        Case "DATE"
                            Dim pinf As Date = CHerramientas.StringToDate(camposClase(7).Trim)
                            Dim psup As Date = CHerramientas.StringToDate(camposClase(8).Trim)
                            If valorDefecto.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParDate(pevento, pinf, psup)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParDate(pevento, CHerramientas.StringToDate(valorDefecto), pinf, psup)
                            End If
                        Case Else
                            par = Nothing
                            Throw New Exception(String.Format(My.Resources.Textos.IntentoAgregarParametro_X_QueNoExiste, tipoCampo))
                    End Select

                    parametro = New CampoGeneralAccess(nombreClase, campoClase, par, nombreGrupo)
                    parametro.Orden = orden
                    tablaCampos.Add(nombreCampoTabla, parametro)
                Catch ex As Exception
                    Errores.Add(ex.Message)
                End Try
                ' Fetching the next line at the end of the body keeps the loop test on the row
                ' about to be processed.
                str = sr.ReadLine
            Loop
        End Using

        Return tablaCampos
    End Function

    ''' <summary>
    ''' Loader for a wider layout: 0 key, 1 class, 2 member, 3 group, 4 type, 5 order, 6 decimales,
    ''' 7 valorDefecto, 8 the value used as default or NULL, 9 and 10 bounds, 11 option count, 12
    ''' onward options. A row whose key maps to False in camposOpt is dropped before parsing. Keys
    ''' mapped to True and keys absent from camposOpt are loaded.
    ''' </summary>
    Private Shared Function CreaCamposCSV3(ByVal fileCSV As String, ByRef Errores As ArrayList, ByVal camposOpt As Dictionary(Of String, Boolean)) As Hashtable
        Errores = New ArrayList
        Dim tablaCampos As New Hashtable
        Dim FormatoEs As New System.Globalization.CultureInfo("es-es")

        Using sr As New StreamReader(fileCSV, System.Text.Encoding.UTF8, False)
            Dim str As String
            str = sr.ReadLine
            str = sr.ReadLine
            Do Until str Is Nothing
                Dim camposClase As String() = str.Split(CChar(","))
                Dim nombreCampoTabla As String = camposClase(0).Trim
                ' ContainsKey is called on every row, so camposOpt must be a dictionary, not
                ' Nothing. Matching uses column 0 exactly as trimmed.
                If camposOpt.ContainsKey(nombreCampoTabla) Then
                    'Si el campo está en la lista de opcionales comprobamos que se haya seleccionado el opcion concreto
                    If Not camposOpt(nombreCampoTabla) Then
                        'No se permiten los opcionales que no estén seleccionados
                        str = sr.ReadLine
                        ' The next line is read before Continue Do because the ReadLine at the
                        ' bottom of the loop is skipped. Without it the same row would be tested
                        ' again forever.
                        Continue Do
                    End If
                End If
                Dim nombreClase As String = camposClase(1).Trim.ToUpper(FormatoEs)
                Dim campoClase As String = camposClase(2).Trim.ToUpper(FormatoEs)
                Dim nombreGrupo As String = camposClase(3).Trim.ToUpper(FormatoEs)
                Dim tipoCampo As String = camposClase(4).Trim.ToUpper(FormatoEs)
                Dim orden As Integer = camposClase(5).Trim
                ' Implicit Integer conversion, as for the order column; a non-integer value throws
                ' out of the method.
                Dim decimales As Integer = camposClase(6).Trim

                Dim valorDefecto As String = camposClase(7).Trim.ToUpper(FormatoEs)
                ' Every branch below takes its NULL test and default from this column 8 value.
                Dim medida As String = camposClase(8).Trim.ToUpper(FormatoEs)

                Try
                    Dim pevento As String = nombreCampoTabla
                    Dim par As IParameter
                    Dim parametro As CampoGeneralAccess

                    Select Case tipoCampo
                        Case "INTEGER"
                            ' INTEGER bounds come from columns 9 and 10, both through CDbl and the
                            ' current culture.
                            Dim pinf As Double = CDbl(camposClase(9).Trim)
                            Dim psup As Double = CDbl(camposClase(10).Trim)
                            If medida.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TInteger, pinf, psup)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TInteger, medida, pinf, psup)
                            End If
                        Case "DOUBLE"
                            Dim pinf As Double = CDbl(camposClase(9).Trim)
                            Dim psup As Double
                            ' The upper bound is parsed with en-US, so it needs a point as
                            ' decimal separator. If it does not parse, the row is recorded as
                            ' an error. The lower bound still goes through
                            ' CDbl.
                            psup = Double.Parse(camposClase(10).Trim, Globalization.NumberStyles.Any, Globalization.CultureInfo.GetCultureInfo("en-US"))
                            If medida.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TDouble, pinf, psup)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TDouble, medida, pinf, psup)
                            End If
                        Case "STRING"
                            If medida.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TString, -1.0E+20, 1.0E+20)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParPrimitive(pevento, TipoParametro.TString, medida, -1.0E+20, 1.0E+20)
                            End If
                        Case "ENUMERATED"
                            Dim tabla As New Hashtable
                            ' Here the option count sits in column 11 and the options start at
                            ' column 12, two places later than in the other loaders. Example: a
                            ' count of 3 reads columns 12, 13 and 14.
                            Dim numopciones As Integer = CInt(camposClase(11).Trim)
                            For o As Integer = 1 To numopciones
                                Dim s As String = camposClase(11 + o).Trim
                                tabla.Add(CInt(s), "Opcion " & s)
                            Next
                            If medida.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParEnumerated(pevento, tabla)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParEnumerated(pevento, tabla, CInt(medida))
                            End If
                        Case "STRENUMERATED"
                            Dim tabla As New Hashtable
                            Dim numopciones As Integer = CInt(camposClase(11).Trim)
                            For o As Integer = 1 To numopciones
                                Dim s As String = camposClase(11 + o).Trim
                                tabla.Add(s, "Opcion " & s)
                            Next
                            If medida.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParStrEnumerated(pevento, tabla)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParStrEnumerated(pevento, tabla, medida)
                            End If
                        Case "BOOLEAN"
                            If medida.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParBoolean(pevento)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParBoolean(pevento, CBool(medida))
                            End If
                        Case "DATE"
                            Dim pinf As Date = CHerramientas.StringToDate(camposClase(9).Trim)
                            Dim psup As Date = CHerramientas.StringToDate(camposClase(10).Trim)
                            If medida.Trim.ToUpper = "NULL" Then
                                par = New Crisis2008.NewAttenuation.Parameters.ParDate(pevento, pinf, psup)
                            Else
                                par = New Crisis2008.NewAttenuation.Parameters.ParDate(pevento, CHerramientas.StringToDate(medida), pinf, psup)
                            End If
                        Case Else
                            par = Nothing
                            Throw New Exception(String.Format(My.Resources.Textos.IntentoAgregarParametro_X_QueNoExiste, tipoCampo))
                    End Select

                    parametro = New CampoGeneralAccess(nombreClase, campoClase, par, nombreGrupo)
                    parametro.Orden = orden
                    ' Same duplicate-key rule as the other loaders: the first row with a key is
                    ' kept.
                    tablaCampos.Add(nombreCampoTabla, parametro)
                Catch ex As Exception
                    Errores.Add(ex.Message)
                End Try
                str = sr.ReadLine
            Loop
        End Using

        Return tablaCampos
    End Function

#Region "Funciones Públicas"

    ''' <summary>
    ''' Returns a new table with every entry of mvarCamposModelos and no group filter. Each value is
    ''' replaced by its SuperClon, so callers receive objects other than the stored ones. The result
    ''' is empty until a constructor has loaded the tables.
    ''' </summary>
    Public Shared ReadOnly Property TodosLosCamposAccess() As Hashtable
        Get
            Dim newHash As New Hashtable
            For Each de As DictionaryEntry In mvarCamposModelos
                Dim parametro As CampoGeneralAccess = CType(de.Value, CampoGeneralAccess)
                Dim nuevoParametro As CampoGeneralAccess = parametro.SuperClon
                newHash.Add(de.Key, nuevoParametro)
            Next
            Return newHash
        End Get
    End Property

    ''' <summary>
    ''' Calls DatosEdificio's methods to surface failures for a given ramo. It builds one instance,
    ''' then calls every public instance method declared on that class except names starting with
    ''' lower-case "set". Property getters are included because they are get_ methods. Each call
    ''' passes Nothing for every parameter, and return values are ignored. Any exception becomes a
    ''' localized message with the method name, so the list is empty when every call returns.
    ''' </summary>
    Public Shared Function PruebaDeClaseEdificio(ByVal ramo As String) As ArrayList
        Dim Errores As New ArrayList
        Dim datosEdificio As New DatosEdificio(ramo)
        Dim bf As Reflection.BindingFlags = Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public
        Dim tipo As Type = GetType(DatosEdificio)
        Dim metodos As Reflection.MethodInfo() = tipo.GetMethods(bf)
        For Each metodo As Reflection.MethodInfo In metodos
            ' The comparison is case-sensitive. It skips set_ accessors and methods whose names
            ' begin with "set", while names such as Set... are still called.
            If metodo.Name.Substring(0, 3) <> "set" Then
                Dim propiedades As Reflection.ParameterInfo() = metodo.GetParameters
                Dim numpropiedades As Integer = propiedades.Count
                ' An upper bound of numpropiedades - 1 gives exactly numpropiedades Nothing slots.
                ' Example: two parameters give New Object(1), two slots; no parameters give New
                ' Object(-1), an empty array.
                Dim valoresAnmeter() As Object = New [Object](numpropiedades - 1) {}
                Try
                    Dim valor As Object = metodo.Invoke(datosEdificio, valoresAnmeter)
                Catch ex As Exception
                    Errores.Add(String.Format(My.Resources.Textos.ErrorEnFuncion_X, metodo.Name, ex.Message))
                End Try
            End If
        Next
        Return Errores
    End Function

    ''' <summary>
    ''' Lists the keys of mvarCamposModelos whose group equals Ramo or is SIEMPRE. Groups were
    ''' upper-cased when loaded, so Ramo is compared against upper-case text. The result holds keys
    ''' only, with no clones, in the Hashtable's enumeration order rather than CSV order.
    ''' </summary>
    Public Shared Function NombresCamposAccessUtiles(ByVal Ramo As String) As ArrayList
        NombresCamposAccessUtiles = New ArrayList
        For Each de As DictionaryEntry In mvarCamposModelos
            Dim campo As CampoGeneralAccess = CType(de.Value, CampoGeneralAccess)
            Dim grupo As String = campo.Grupo
            If grupo = Ramo Or grupo = "SIEMPRE" Then
                NombresCamposAccessUtiles.Add(de.Key)
            End If
        Next de
    End Function

    ''' <summary>
    ''' Same as the Ramo overload, but a row qualifies when its group is one of the entries in
    ''' Modelos, as tested by ArrayList.Contains, or is SIEMPRE.
    ''' </summary>
    Public Shared Function NombresCamposAccessUtiles(ByVal Modelos As ArrayList) As ArrayList
        NombresCamposAccessUtiles = New ArrayList
        For Each de As DictionaryEntry In mvarCamposModelos
            Dim campoParametro As CampoGeneralAccess = CType(de.Value, CampoGeneralAccess)
            Dim grupo As String = campoParametro.Grupo
            If Modelos.Contains(grupo) Or grupo = "SIEMPRE" Then
                NombresCamposAccessUtiles.Add(de.Key)
            End If
        Next
    End Function

    ''' <summary>
    ''' Like NombresCamposAccessUtiles(Ramo), but returns key-to-parameter pairs whose values are
    ''' SuperClon results rather than the stored objects.
    ''' </summary>
    Public Shared Function CamposAccessUtiles(ByVal Ramo As String) As Hashtable
        CamposAccessUtiles = New Hashtable
        For Each de As DictionaryEntry In mvarCamposModelos
            Dim campoParametro As CampoGeneralAccess = CType(de.Value, CampoGeneralAccess)
            Dim grupo As String = campoParametro.Grupo
            If grupo = Ramo Or grupo = "SIEMPRE" Then
                CamposAccessUtiles.Add(de.Key, campoParametro.SuperClon)
            End If
        Next
    End Function

    ''' <summary>
    ''' Only the keys of Modelos are checked; its values play no part. A group qualifies when it is
    ''' a key there or equals SIEMPRE.
    ''' </summary>
    Public Shared Function CamposAccessUtiles(ByVal Modelos As Hashtable) As Hashtable
        CamposAccessUtiles = New Hashtable
        For Each de As DictionaryEntry In mvarCamposModelos
            Dim campoParametro As CampoGeneralAccess = CType(de.Value, CampoGeneralAccess)
            Dim grupo As String = campoParametro.Grupo
            If Modelos.ContainsKey(grupo) Or grupo = "SIEMPRE" Then
                CamposAccessUtiles.Add(de.Key, campoParametro.SuperClon)
            End If
        Next
    End Function

    ''' <summary>
    ''' Applies the key-based group filter of CamposAccessUtiles(Hashtable) to
    ''' mvarCamposTB_DatosGenerales, cloning each match.
    ''' </summary>
    Public Shared Function CamposAcessUtilesTB_DatosGenerales(ByVal Modelos As Hashtable) As Hashtable
        CamposAcessUtilesTB_DatosGenerales = New Hashtable
        For Each de As DictionaryEntry In mvarCamposTB_DatosGenerales
            Dim campoParametro As CampoGeneralAccess = CType(de.Value, CampoGeneralAccess)
            Dim grupo As String = campoParametro.Grupo
            If Modelos.ContainsKey(grupo) Or grupo = "SIEMPRE" Then
                CamposAcessUtilesTB_DatosGenerales.Add(de.Key, campoParametro.SuperClon)
            End If
        Next
    End Function

    ''' <summary>
    ''' Ramo overload of the same filter over mvarCamposTB_DatosGenerales: a row matches on Ramo or
    ''' SIEMPRE.
    ''' </summary>
    Public Shared Function CamposAcessUtilesTB_DatosGenerales(ByVal Ramo As String) As Hashtable
        CamposAcessUtilesTB_DatosGenerales = New Hashtable
        For Each de As DictionaryEntry In mvarCamposTB_DatosGenerales
            Dim campoParametro As CampoGeneralAccess = CType(de.Value, CampoGeneralAccess)
            Dim grupo As String = campoParametro.Grupo
            If grupo = Ramo Or grupo = "SIEMPRE" Then
                CamposAcessUtilesTB_DatosGenerales.Add(de.Key, campoParametro.SuperClon)
            End If
        Next
    End Function

    ''' <summary>
    ''' Key-based group filter over mvarCamposTB_Capas, returning SuperClon results.
    ''' </summary>
    Public Shared Function CamposAccessUtilesTB_Capas(ByVal Modelos As Hashtable) As Hashtable
        CamposAccessUtilesTB_Capas = New Hashtable
        For Each de As DictionaryEntry In mvarCamposTB_Capas
            Dim campoParametro As CampoGeneralAccess = CType(de.Value, CampoGeneralAccess)
            Dim grupo As String = campoParametro.Grupo
            If Modelos.ContainsKey(grupo) Or grupo = "SIEMPRE" Then
                CamposAccessUtilesTB_Capas.Add(de.Key, campoParametro.SuperClon)
            End If
        Next
    End Function

    ''' <summary>
    ''' Ramo overload of the filter over mvarCamposTB_Capas: a row matches on Ramo or SIEMPRE.
    ''' </summary>
    Public Shared Function CamposAccessUtilesTB_Capas(ByVal Ramo As String) As Hashtable
        CamposAccessUtilesTB_Capas = New Hashtable
        For Each de As DictionaryEntry In mvarCamposTB_Capas
            Dim campoParametro As CampoGeneralAccess = CType(de.Value, CampoGeneralAccess)
            Dim grupo As String = campoParametro.Grupo
            If grupo = Ramo Or grupo = "SIEMPRE" Then
                CamposAccessUtilesTB_Capas.Add(de.Key, campoParametro.SuperClon)
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the shared table itself, not a copy. A caller that changes it changes it for every
    ''' later caller, and the next constructor clears and refills this same object.
    ''' </summary>
    Public Shared Function CamposDBF() As Hashtable
        Return mvarCamposDBF
    End Function

    ''' <summary>
    ''' Every entry of mvarCamposCumulos, unfiltered, each replaced by its SuperClon in a new table.
    ''' </summary>
    Public Shared Function CamposCumulos() As Hashtable
        CamposCumulos = New Hashtable
        For Each de As DictionaryEntry In mvarCamposCumulos
            Dim campoParametro As CampoGeneralAccess = CType(de.Value, CampoGeneralAccess)
            CamposCumulos.Add(de.Key, campoParametro.SuperClon)
        Next
    End Function

    ''' <summary>
    ''' Every entry of mvarRiesgosNoValuables, unfiltered, each replaced by its SuperClon in a new
    ''' table.
    ''' </summary>
    Public Shared Function CamposRiesgoNoValuables() As Hashtable
        CamposRiesgoNoValuables = New Hashtable
        For Each de As DictionaryEntry In mvarRiesgosNoValuables
            Dim campoParametro As CampoGeneralAccess = CType(de.Value, CampoGeneralAccess)
            CamposRiesgoNoValuables.Add(de.Key, campoParametro.SuperClon)
        Next
    End Function

#End Region


End Class
