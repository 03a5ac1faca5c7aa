' Builds the table of localized validation messages that the rest of the program looks up by a
' group number and an error number. The messages are built in a single two-dimensional String
' array. Rows 1 and 3 use the same column numbers for the same property fields, with row 1 holding
' "field is empty" messages and row 3 "value out of range" messages. Row 2 mixes empty-field
' messages for the layer and general-data fields with rules about fields that must stay empty or
' that depend on TIPO_PRIMER_RIESGO. Row 4 holds the range and consistency messages for those same
' layer and general-data fields. Nothing is cached or shared: every call reads the resource
' templates again and returns a new array.
Partial Module Program
#Region "Atributos de la clase"

    ''' <summary>
    ''' Returns the array rather than storing it, so each caller gets its own copy whose texts match
    ''' the culture in effect at the time of the call. Each entry is composed from one or more
    ''' resource templates, literal field names in single quotes, and literal numbers written as
    ''' text. The function validates nothing and only produces wording, so changing a limit here
    ''' changes the message but not any check.
    ''' </summary>
    Private Function ListaErrores() As String(,)
        ' The bounds are upper indices, so the array is 5 by 62 (rows 0–4, columns 0–61). Row 0
        ' and column 0 are never assigned, and neither is any gap such as row 2 columns 6–10, so
        ' reading those slots gives Nothing rather than an exception. Column 61 is the highest
        ' index used (row 2), so a new error number above 61 needs this bound raised first, or the
        ' assignment throws IndexOutOfRangeException.
        Dim Lista(4, 61) As String

        'Lista(PosicionDelArchivo, numeroDeError)=Descripcion del error
        '	--posicionDelArchivo: Servira para identificar a que tabla pertenece el error (1,2,3..., Cartera(1), Caratula(2), Inmuebles(3),...)
        '	--numeroDeError: Servira para identificar cada uno de los errores existentes en la tabla.
        '
        '	Asignación de errores en TB_Inmuebles
        Lista(1, 1) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'NUM_POLIZA'")
        ' Each row-1 entry fills the CampoEstaVacio template's placeholder with one quoted field
        ' name. The column number matches the row-3 entry for the same field: for example, column
        ' 9 is PORCENTAJE_RETENCION here and its 0 to 100 range message at Lista(3, 9). Keep the
        ' two rows aligned when adding fields.
        Lista(1, 2) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'NUM_REGISTRO'")
        Lista(1, 3) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'FECHA_INICIO'")
        Lista(1, 4) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'FECHA_FIN'")
        Lista(1, 5) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'INM_VALOR_ASEGURABLE'")
        Lista(1, 6) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'CONT_VALOR_ASEGURABLE'")
        Lista(1, 7) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'CONSEC_VALOR_ASEGURABLE'")
        Lista(1, 8) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'CONVENIO_VALOR_ASEGURABLE'")
        Lista(1, 9) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'PORCENTAJE_RETENCION'")
        Lista(1, 10) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'TIPO_PRIMER_RIESGO'")
        Lista(1, 11) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'MONTO_PRIMER_RIESGO'")
        Lista(1, 12) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'CONSEC_LIMITE_MAXIMO'")
        Lista(1, 13) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'CONSEC_PERIODO_COBERTURA'")
        Lista(1, 14) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'CONVENIO_LIMITE_MAXIMO'")
        Lista(1, 15) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'INM_DEDUCIBLE'")
        Lista(1, 16) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'CONT_DEDUCIBLE'")
        Lista(1, 17) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'CONSEC_DEDUCIBLE'")
        Lista(1, 18) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'CONVENIO_DEDUCIBLE'")
        Lista(1, 19) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'INM_COASEGURO'")
        Lista(1, 20) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'CONT_COASEGURO'")
        Lista(1, 21) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'CONSEC_COASEGURO'")
        Lista(1, 22) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'CONVENIO_COASEGURO'")
        Lista(1, 23) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'CLAVE_ESTADO'")
        Lista(1, 24) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'CODIGO_POSTAL'")
        Lista(1, 25) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'LONGITUD'")
        Lista(1, 26) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'LATITUD'")
        Lista(1, 27) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'PRIMERA_LINEA_MAR'")
        Lista(1, 28) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'PRIMERA_LINEA_LAGO'")
        Lista(1, 29) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'SOBREELEVACION_DESPLANTE'")
        Lista(1, 30) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'RUGOSIDAD'")
        Lista(1, 31) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'USO_INMUEBLE'")
        Lista(1, 32) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'NUM_PISOS'")
        Lista(1, 33) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'PISO'")
        Lista(1, 34) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'TIPO_CUBIERTA'")
        Lista(1, 35) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'FORMA_CUBIERTA'")
        Lista(1, 36) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'IRRE_PLANTA'")
        Lista(1, 37) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'OBJETOS_CERCA'")
        Lista(1, 38) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'AZOTEA'")
        Lista(1, 39) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'TAMAÑO_CRISTAL'")
        Lista(1, 40) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'TIPO_VENTANAS'")
        Lista(1, 41) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'TIPO_DOMOS'")
        Lista(1, 42) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'SOPORTE_VENTANA'")
        Lista(1, 43) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'PORCENTAJE_CRISTAL_FACHADAS'")
        Lista(1, 44) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'PORCENTAJE_DOMOS'")
        Lista(1, 45) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'OTROS_FACHADA'")
        Lista(1, 46) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'MUROS_CONTENCION'")
        Lista(1, 47) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "")
        Lista(1, 48) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "")
        Lista(1, 49) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "")
        Lista(1, 50) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "")

        'Asignación de errores en TD_Caratula
        Lista(2, 1) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'NumeroPoliza'")
        ' Row 2 columns 1–5 are the empty-field messages for the layer fields. Their out-of-range
        ' counterparts sit at the same columns in row 4: Retencion is column 3 in both rows, with
        ' the 0 to 100 limit shown at Lista(4, 3).
        Lista(2, 2) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'NumeroCapa'")
        Lista(2, 3) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'Retencion'")
        Lista(2, 4) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'LimiteMaximo'")
        Lista(2, 5) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'Coaseguro'")

        ' Columns 11–14 cover the general-data fields, but their row-4 counterparts are at columns
        ' 31–34, an offset of 20. For example, TipoPoliza is Lista(2, 12) here and Lista(4, 32)
        ' for its 0 or 2 range, so lookups for this group cannot reuse the same column number
        ' across rows.
        Lista(2, 11) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'NumeroPoliza'")
        Lista(2, 12) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'TipoPoliza'")
        Lista(2, 13) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'FechaInicio'")
        Lista(2, 14) = String.Format(My.Resources.Multilenguaje.CampoEstaVacio, "'FechaFin'")

        ' From column 21 on, each message joins two localized parts with a comma. The first part
        ' says a property field must be empty, and the second names the field of another table
        ' whose value will be used instead. Column 21 pairs FECHA_INICIO with FechaInicio, and
        ' column 22 pairs FECHA_FIN with FechaFin.
        Lista(2, 21) = String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'FECHA_INICIO'") + ", " + String.Format(My.Resources.Multilenguaje.TomaraLaXXDeTB_DatosGeneralesCartera, "'FechaInicio'")
        Lista(2, 22) = String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'FECHA_FIN'") + ",  " + String.Format(My.Resources.Multilenguaje.TomaraLaXXDeTB_DatosGeneralesCartera, "'FechaFin'")

        ' The second half uses the TomaraLaTB_Capas template with 'Retencion', so the retention
        ' value is read from the layer table, not from PORCENTAJE_RETENCION.
        Lista(2, 23) = String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'PORCENTAJE_RETENCION'") + ", " + String.Format(My.Resources.Multilenguaje.TomaraLaTB_Capas, "'Retencion'")

        ' Columns 24–28 all end with the same untemplated LimiteGlobalExpresadoTB_Capas text and
        ' differ only in the quoted field name passed to CampoDebeSerVacio.
        Lista(2, 24) = String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'TIPO_PRIMER_RIESGO'") + ", " + My.Resources.Multilenguaje.LimiteGlobalExpresadoTB_Capas

        Lista(2, 25) = String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'MONTO_PRIMER_RIESGO'") + ", " + My.Resources.Multilenguaje.LimiteGlobalExpresadoTB_Capas

        Lista(2, 26) = String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'CONSEC_LIMITE_MAXIMO'") + ", " + My.Resources.Multilenguaje.LimiteGlobalExpresadoTB_Capas

        Lista(2, 27) = String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'CONSEC_PERIODO_COBERTURA'") + ", " + My.Resources.Multilenguaje.LimiteGlobalExpresadoTB_Capas

        Lista(2, 28) = String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'CONVENIO_LIMITE_MAXIMO'") + ", " + My.Resources.Multilenguaje.LimiteGlobalExpresadoTB_Capas

        ' Columns 29–36 start with the EnPolizasAgrupadas text plus a space, then the
        ' must-be-empty message, then the layer-table source. Columns 29–32 pass the unquoted word
        ' Deducible and columns 33–36 pass Coaseguro. So the four deductible fields (INM, CONT,
        ' CONSEC, CONVENIO) share one source name, and so do the four coinsurance fields.
        Lista(2, 29) = My.Resources.Multilenguaje.EnPolizasAgrupadas + " " + String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'INM_DEDUCIBLE'") + ", " + String.Format(My.Resources.Multilenguaje.TomaraElXXDeTB_Capas, "Deducible")
        Lista(2, 30) = My.Resources.Multilenguaje.EnPolizasAgrupadas + " " + String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'CONT_DEDUCIBLE'") + ", " + String.Format(My.Resources.Multilenguaje.TomaraElXXDeTB_Capas, "Deducible")
        Lista(2, 31) = My.Resources.Multilenguaje.EnPolizasAgrupadas + " " + String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'CONSEC_DEDUCIBLE'") + ", " + String.Format(My.Resources.Multilenguaje.TomaraElXXDeTB_Capas, "Deducible")
        Lista(2, 32) = My.Resources.Multilenguaje.EnPolizasAgrupadas + " " + String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'CONVENIO_DEDUCIBLE'") + ", " + String.Format(My.Resources.Multilenguaje.TomaraElXXDeTB_Capas, "Deducible")

        Lista(2, 33) = My.Resources.Multilenguaje.EnPolizasAgrupadas + " " + String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'INM_COASEGURO'") + ", " + String.Format(My.Resources.Multilenguaje.TomaraElXXDeTB_Capas, "Coaseguro")
        Lista(2, 34) = My.Resources.Multilenguaje.EnPolizasAgrupadas + " " + String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'CONT_COASEGURO'") + ", " + String.Format(My.Resources.Multilenguaje.TomaraElXXDeTB_Capas, "Coaseguro")
        Lista(2, 35) = My.Resources.Multilenguaje.EnPolizasAgrupadas + " " + String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'CONSEC_COASEGURO'") + ", " + String.Format(My.Resources.Multilenguaje.TomaraElXXDeTB_Capas, "Coaseguro")
        Lista(2, 36) = My.Resources.Multilenguaje.EnPolizasAgrupadas + " " + String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'CONVENIO_COASEGURO'") + ", " + String.Format(My.Resources.Multilenguaje.TomaraElXXDeTB_Capas, "Coaseguro")

        ' Columns 40–46 are whole resource strings with no formatting or concatenation, so their
        ' full wording, including any field names, comes from the localized resources.
        Lista(2, 40) = My.Resources.Multilenguaje.NoExistePLMarEnDF
        Lista(2, 41) = My.Resources.Multilenguaje.CoordenadasNoEstanMexicoUtilizaCP
        Lista(2, 42) = My.Resources.Multilenguaje.CoordenadasNoEstanEstadoEspecificado
        Lista(2, 43) = My.Resources.Multilenguaje.CPNoPerteneceMunicipioCosteroNoEsValidoComoPLMar
        Lista(2, 44) = My.Resources.Multilenguaje.CPNoExiste
        Lista(2, 45) = My.Resources.Multilenguaje.CPPerteneceAEstadoDiferente
        Lista(2, 46) = My.Resources.Multilenguaje.CoordenadasNoSeEncuentranMexYNoHayCP

        ' Columns 50, 51, 53 and 55 append the literal " 0, " after the
        ' DebidoTIPO_PRIMER_RIESGOesXX text, so the value shown for TIPO_PRIMER_RIESGO is the
        ' fixed digit 0. The resulting message reads as: the error in 'MONTO_PRIMER_RIESGO', then
        ' that text, then "0,", then the NoHayMPR explanation. The 0 is one of the three values
        ' that Lista(3, 10) allows.
        Lista(2, 50) = String.Format(My.Resources.Multilenguaje.ErrorEnElCampoXX, "'MONTO_PRIMER_RIESGO'") + " " + My.Resources.Multilenguaje.DebidoTIPO_PRIMER_RIESGOesXX + " 0, " + My.Resources.Multilenguaje.NoHayMPR
        Lista(2, 51) = String.Format(My.Resources.Multilenguaje.ErrorEnElCampoXX, "'CONSEC_LIMITE_MAXIMO'") + " " + My.Resources.Multilenguaje.DebidoTIPO_PRIMER_RIESGOesXX + " 0, " + My.Resources.Multilenguaje.LimiteIgualVA
        ' This template takes two arguments: the Integer 2 fills the first placeholder, formatted
        ' by String.Format with the current culture, and the quoted field name fills the second.
        ' Columns 51/52 and 53/54 are pairs for the same field under TIPO_PRIMER_RIESGO 0 and 2.
        Lista(2, 52) = String.Format(My.Resources.Multilenguaje.ErrorEnElCampoXX, "'CONSEC_LIMITE_MAXIMO'") + " " + String.Format(My.Resources.Multilenguaje.DebidoTIPO_PRIMER_RIESGOesXXNoSeTomaElValorXX, 2, "'CONSEC_LIMITE_MAXIMO'")
        Lista(2, 53) = String.Format(My.Resources.Multilenguaje.ErrorEnElCampoXX, "'CONSEC_PERIODO_COBERTURA'") + " " + My.Resources.Multilenguaje.DebidoTIPO_PRIMER_RIESGOesXX + " 0, " + My.Resources.Multilenguaje.LimiteIgualVA
        Lista(2, 54) = String.Format(My.Resources.Multilenguaje.ErrorEnElCampoXX, "'CONSEC_PERIODO_COBERTURA'") + " " + String.Format(My.Resources.Multilenguaje.DebidoTIPO_PRIMER_RIESGOesXXNoSeTomaElValorXX, 2, "'CONSEC_PERIODO_COBERTURA'")
        ' Same shape as columns 51 and 53, with the CONVENIO limit field and the LimiteIgualVA
        ' explanation for type 0. Here the prefix is followed by ". " instead of a single space.
        Lista(2, 55) = String.Format(My.Resources.Multilenguaje.ErrorEnElCampoXX, "'CONVENIO_LIMITE_MAXIMO'") + ". " + My.Resources.Multilenguaje.DebidoTIPO_PRIMER_RIESGOesXX + " 0, " + My.Resources.Multilenguaje.LimiteIgualVA
        ' Columns 56–61 use the SiTomaElValorXX template with the type value (1 or 2) and the INM
        ' field whose value is applied. For example, column 56 formats (1, 'INM_DEDUCIBLE') for
        ' CONT_DEDUCIBLE and column 57 formats (2, 'INM_DEDUCIBLE') for the same field. Columns
        ' 58–61 repeat the scheme for CONSEC_DEDUCIBLE and the coinsurance fields.
        Lista(2, 56) = String.Format(My.Resources.Multilenguaje.ErrorEnElCampoXX, "'CONT_DEDUCIBLE'") + " " + String.Format(My.Resources.Multilenguaje.DebidoTIPO_PRIMER_RIESGOesXXSiTomaElValorXX, 1, "'INM_DEDUCIBLE'")
        Lista(2, 57) = String.Format(My.Resources.Multilenguaje.ErrorEnElCampoXX, "'CONT_DEDUCIBLE'") + " " + String.Format(My.Resources.Multilenguaje.DebidoTIPO_PRIMER_RIESGOesXXSiTomaElValorXX, 2, "'INM_DEDUCIBLE'")
        Lista(2, 58) = String.Format(My.Resources.Multilenguaje.ErrorEnElCampoXX, "'CONSEC_DEDUCIBLE'") + " " + String.Format(My.Resources.Multilenguaje.DebidoTIPO_PRIMER_RIESGOesXXSiTomaElValorXX, 2, "'INM_DEDUCIBLE'")

        ' Columns 59–61 mirror columns 56–58, with the coinsurance fields in place of the
        ' deductible fields and INM_COASEGURO as the value applied.
        Lista(2, 59) = String.Format(My.Resources.Multilenguaje.ErrorEnElCampoXX, "'CONT_COASEGURO'") + " " + String.Format(My.Resources.Multilenguaje.DebidoTIPO_PRIMER_RIESGOesXXSiTomaElValorXX, 1, "'INM_COASEGURO'")
        Lista(2, 60) = String.Format(My.Resources.Multilenguaje.ErrorEnElCampoXX, "'CONT_COASEGURO'") + " " + String.Format(My.Resources.Multilenguaje.DebidoTIPO_PRIMER_RIESGOesXXSiTomaElValorXX, 2, "'INM_COASEGURO'")
        Lista(2, 61) = String.Format(My.Resources.Multilenguaje.ErrorEnElCampoXX, "'CONSEC_COASEGURO'") + " " + String.Format(My.Resources.Multilenguaje.DebidoTIPO_PRIMER_RIESGOesXXSiTomaElValorXX, 2, "'INM_COASEGURO'")

        'Asignación de errores en TB_Inmuebles
        Lista(3, 1) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'NUM_POLIZA'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 50 " + My.Resources.Multilenguaje.Caracteres
        ' The limits in row 3 are written into the message as literal text between the
        ' ElLimiteEsDe and A (or O) words. Their formatting, such as the comma grouping in
        ' 3,000,000, is fixed in the literal and does not follow the current culture.
        Lista(3, 2) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'NUM_REGISTRO'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 3,000,000"
        ' Date fields get no numeric range. Instead, the range message is followed by text saying
        ' the policy has not started (FECHA_INICIO) or has already ended (FECHA_FIN).
        Lista(3, 3) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'FECHA_INICIO'") + ", " + My.Resources.Multilenguaje.PolizaNoInicioVigencia
        Lista(3, 4) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'FECHA_FIN'") + ", " + My.Resources.Multilenguaje.PolizaTerminoVigencia
        ' Columns 5–8, 11, 12 and 14 carry only the bare out-of-range message, with no limit
        ' appended, because no fixed bound is written for these amount fields.
        Lista(3, 5) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'INM_VALOR_ASEGURABLE'")
        Lista(3, 6) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'CONT_VALOR_ASEGURABLE'")
        Lista(3, 7) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'CONSEC_VALOR_ASEGURABLE'")
        Lista(3, 8) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'CONVENIO_VALOR_ASEGURABLE'")
        Lista(3, 9) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'PORCENTAJE_RETENCION'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 0 " + My.Resources.Multilenguaje.A + " 100"
        ' TIPO_PRIMER_RIESGO lists the three allowed values 0, 1 or 2, the same values that row 2
        ' columns 50–61 write into their messages.
        Lista(3, 10) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'TIPO_PRIMER_RIESGO'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 0, 1 " + My.Resources.Multilenguaje.O + " 2"
        Lista(3, 11) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'MONTO_PRIMER_RIESGO'")
        Lista(3, 12) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'CONSEC_LIMITE_MAXIMO'")
        ' The coverage-period field is limited from 0 to 365 in the message text.
        Lista(3, 13) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'CONSEC_PERIODO_COBERTURA'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 0 " + My.Resources.Multilenguaje.A + " 365"
        Lista(3, 14) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'CONVENIO_LIMITE_MAXIMO'")
        Lista(3, 15) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'INM_DEDUCIBLE'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 0 " + My.Resources.Multilenguaje.A + " 100"
        Lista(3, 16) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'CONT_DEDUCIBLE'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 0 " + My.Resources.Multilenguaje.A + " 100"
        Lista(3, 17) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'CONSEC_DEDUCIBLE'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 0 " + My.Resources.Multilenguaje.A + " 100"
        Lista(3, 18) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'CONVENIO_DEDUCIBLE'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 0 " + My.Resources.Multilenguaje.A + " 100"
        Lista(3, 19) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'INM_COASEGURO'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 0 " + My.Resources.Multilenguaje.A + " 100"
        Lista(3, 20) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'CONT_COASEGURO'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 0 " + My.Resources.Multilenguaje.A + " 100"
        Lista(3, 21) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'CONSEC_COASEGURO'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 0 " + My.Resources.Multilenguaje.A + " 100"
        Lista(3, 22) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'CONVENIO_COASEGURO'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 0 " + My.Resources.Multilenguaje.A + " 100"
        ' CLAVE_ESTADO is shown with a 0 to 32 range. CODIGO_POSTAL, on the next line, gets a
        ' CPIncorrecto explanation instead of numbers.
        Lista(3, 23) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'CLAVE_ESTADO'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 0 " + My.Resources.Multilenguaje.A + " 32"
        Lista(3, 24) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'CODIGO_POSTAL'") + ", " + My.Resources.Multilenguaje.CPIncorrecto
        ' The coordinate bounds are literal strings with four decimals and a dot separator, so
        ' they look the same in every culture, unlike any number passed through String.Format.
        Lista(3, 25) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'LONGITUD'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " -118.5000 " + My.Resources.Multilenguaje.A + " -86.5000"
        Lista(3, 26) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'LATITUD'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 13.5000 " + My.Resources.Multilenguaje.A + " 35.0000"
        Lista(3, 27) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'PRIMERA_LINEA_MAR'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.O + " 2"
        Lista(3, 28) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'PRIMERA_LINEA_LAGO'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.O + " 2"
        Lista(3, 29) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'SOBREELEVACION_DESPLANTE'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " -10 " + My.Resources.Multilenguaje.A + " 10"
        Lista(3, 30) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'RUGOSIDAD'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 4"
        Lista(3, 31) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'USO_INMUEBLE'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 33"
        ' NUM_PISOS and PISO both show 1 to 57. The case where PISO is higher than NUM_PISOS is a
        ' separate message at column 50.
        Lista(3, 32) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'NUM_PISOS'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 57"
        Lista(3, 33) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'PISO'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 57"
        Lista(3, 34) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'TIPO_CUBIERTA'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 4"
        Lista(3, 35) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'FORMA_CUBIERTA'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 5"
        Lista(3, 36) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'IRRE_PLANTA'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 3"
        Lista(3, 37) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'OBJETOS_CERCA'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.O + " 2"
        Lista(3, 38) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'AZOTEA'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.O + " 2"
        Lista(3, 39) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'TAMAÑO_CRISTAL'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 3"
        Lista(3, 40) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'TIPO_VENTANAS'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 3"
        Lista(3, 41) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'TIPO_DOMOS'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 4"
        Lista(3, 42) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'SOPORTE_VENTANA'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 3"
        Lista(3, 43) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'PORCENTAJE_CRISTAL_FACHADAS'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 3"
        Lista(3, 44) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'PORCENTAJE_DOMOS'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 4"
        Lista(3, 45) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'OTROS_FACHADA'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 4"
        Lista(3, 46) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'MUROS_CONTENCION'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + " 1 " + My.Resources.Multilenguaje.A + " 4"
        ' Columns 47–50 of row 3 are consistency messages rather than single-field range messages,
        ' so they have no matching column in row 1.
        Lista(3, 47) = My.Resources.Multilenguaje.InmuebleNaveIndustrialConMasTresNiveles
        Lista(3, 48) = My.Resources.Multilenguaje.PolizaSinValoresAsegurablesNoSeEvaluara
        ' Both placeholders of ValorXXNoPuedeSerMayorAlValorYY are filled with resource texts
        ' rather than quoted field names, followed by the explanation of which value is used as
        ' MONTO_PRIMER_RIESGO.
        Lista(3, 49) = String.Format(My.Resources.Multilenguaje.ValorXXNoPuedeSerMayorAlValorYY, My.Resources.Multilenguaje.LimiteCombinado, My.Resources.Multilenguaje.SumasAseguradasCoberturasInvolucradas) + ", " + My.Resources.Multilenguaje.SeTomaraComoMPRSumaAseguradaDeLasCoberturas
        Lista(3, 50) = String.Format(My.Resources.Multilenguaje.ValorXXNoPuedeSerMayorAlValorYY, "'PISO'", "'NUM_PISOS'") + ", " + My.Resources.Multilenguaje.NoSeTomaValorPISO

        'Errores por cada elemento de Nombre de Tabla
        Lista(3, 51) = String.Format(My.Resources.Multilenguaje.ValorXXNoPuedeSerMayorAlValorYY, "'MONTO_PRIMER_RIESGO'", My.Resources.Multilenguaje.Las + " " + My.Resources.Multilenguaje.SumasAsegurables) + ", " + My.Resources.Multilenguaje.SeTomaraMontoAPRSumaValoresAsegurablesEn + " " + My.Resources.Multilenguaje.Inmueble + " " + My.Resources.Multilenguaje.Y + " " + My.Resources.Multilenguaje.Contenidos
        ' Columns 51–54 come in pairs that differ only in the list of coverages named at the end.
        ' Columns 51 and 52 name building and contents ("Inmueble Y Contenidos"). Columns 53 and
        ' 54 name building, contents and consequential loss ("Inmueble, Contenidos Y
        ' Consecuenciales"). Odd columns compare MONTO_PRIMER_RIESGO with the insurable sums, and
        ' even columns compare the deductible with MONTO_PRIMER_RIESGO.
        Lista(3, 52) = String.Format(My.Resources.Multilenguaje.ValorXXNoPuedeSerMayorAlValorYY, My.Resources.Multilenguaje.Deducible, "'MONTO_PRIMER_RIESGO'") + ", " + My.Resources.Multilenguaje.VerifiqueMontoAPRSeaMayorDeducibleEn + " " + My.Resources.Multilenguaje.Inmueble + " " + My.Resources.Multilenguaje.Y + " " + My.Resources.Multilenguaje.Contenidos
        Lista(3, 53) = String.Format(My.Resources.Multilenguaje.ValorXXNoPuedeSerMayorAlValorYY, "'MONTO_PRIMER_RIESGO'", My.Resources.Multilenguaje.Las + " " + My.Resources.Multilenguaje.SumasAsegurables) + ", " + My.Resources.Multilenguaje.SeTomaraMontoAPRSumaValoresAsegurablesEn + " " + My.Resources.Multilenguaje.Inmueble + ", " + My.Resources.Multilenguaje.Contenidos + " " + My.Resources.Multilenguaje.Y + " " + My.Resources.Multilenguaje.Consecuenciales
        Lista(3, 54) = String.Format(My.Resources.Multilenguaje.ValorXXNoPuedeSerMayorAlValorYY, My.Resources.Multilenguaje.Deducible, "'MONTO_PRIMER_RIESGO'") + ", " + My.Resources.Multilenguaje.VerifiqueMontoAPRSeaMayorDeducibleEn + " " + My.Resources.Multilenguaje.Inmueble + ", " + My.Resources.Multilenguaje.Contenidos + " " + My.Resources.Multilenguaje.Y + " " + My.Resources.Multilenguaje.Consecuenciales
        ' Columns 55–58 repeat the limit-versus-insurable-value and deductible-versus-limit pair,
        ' first for the CONSEC fields and then for the CONVENIO fields. The coverage word passed
        ' to the second template changes to match each pair.
        Lista(3, 55) = String.Format(My.Resources.Multilenguaje.ValorXXNoPuedeSerMayorAlValorYY, "'CONSEC_LIMITE_MAXIMO'", "'CONSEC_VALOR_ASEGURABLE'") + ", " + String.Format(My.Resources.Multilenguaje.SeTomaraComoLMParaXXElValorEnXX, My.Resources.Multilenguaje.Consecuenciales)
        Lista(3, 56) = String.Format(My.Resources.Multilenguaje.ValorXXNoPuedeSerMayorAlValorYY, My.Resources.Multilenguaje.Deducible, "'CONSEC_LIMITE_MAXIMO'") + ", " + String.Format(My.Resources.Multilenguaje.VerifiqueLMEnXXSeaMayorAlDeducibleEnXX, My.Resources.Multilenguaje.Consecuenciales)
        Lista(3, 57) = String.Format(My.Resources.Multilenguaje.ValorXXNoPuedeSerMayorAlValorYY, "'CONVENIO_LIMITE_MAXIMO'", "'CONVENIO_VALOR_ASEGURABLE'") + ", " + String.Format(My.Resources.Multilenguaje.SeTomaraComoLMParaXXElValorEnXX, My.Resources.Multilenguaje.Convenio)
        Lista(3, 58) = String.Format(My.Resources.Multilenguaje.ValorXXNoPuedeSerMayorAlValorYY, My.Resources.Multilenguaje.Deducible, "'CONVENIO_LIMITE_MAXIMO'") + ", " + String.Format(My.Resources.Multilenguaje.VerifiqueLMEnXXSeaMayorAlDeducibleEnXX, My.Resources.Multilenguaje.Convenio)

        'Asignación de errores en TD_Caratula
        Lista(4, 1) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'NumeroPoliza'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + "50 " + My.Resources.Multilenguaje.Caracteres
        ' Unlike row 3, these entries join ElLimiteEsDe directly to "50 " or "0 " with no leading
        ' space. Any space between the words must therefore come from the resource text itself.
        Lista(4, 2) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'NumeroCapa'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + "50 " + My.Resources.Multilenguaje.Caracteres
        Lista(4, 3) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'Retencion'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + "0 " + My.Resources.Multilenguaje.A + " 100"
        Lista(4, 4) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'LimiteMaximo'")
        Lista(4, 5) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'Coaseguro'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + "0 " + My.Resources.Multilenguaje.A + " 100"
        ' Columns 6–9 start with the EnCarterasColectivasXX text used as plain text, not as a
        ' format template, followed by SemiAgrupadas (column 6) or Agrupadas (columns 7–9).
        ' Columns 7 and 8 add that the field must be empty in the row with the lower maximum
        ' limit.
        Lista(4, 6) = My.Resources.Multilenguaje.EnCarterasColectivasXX + " " + My.Resources.Multilenguaje.SemiAgrupadas + ",  " + String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'Coaseguro'")
        Lista(4, 7) = My.Resources.Multilenguaje.EnCarterasColectivasXX + " " + My.Resources.Multilenguaje.Agrupadas + ",  " + String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'Retencion'") + " " + My.Resources.Multilenguaje.EnElRenglonQTieneNenorLM
        Lista(4, 8) = My.Resources.Multilenguaje.EnCarterasColectivasXX + " " + My.Resources.Multilenguaje.Agrupadas + ",  " + String.Format(My.Resources.Multilenguaje.CampoDebeSerVacio, "'Coaseguro'") + " " + My.Resources.Multilenguaje.EnElRenglonQTieneNenorLM
        Lista(4, 9) = My.Resources.Multilenguaje.EnCarterasColectivasXX + " " + My.Resources.Multilenguaje.Agrupadas + ",  " + My.Resources.Multilenguaje.SeNecesitaMinimo2CapasParaDefinirDeducibleYLimite
        ' Columns 10 and 11 are whole resource strings about a layer's maximum limit: it must be
        ' lower than the next layer's limit, and lower than the sum of insurable values in the
        ' portfolio table.
        Lista(4, 10) = My.Resources.Multilenguaje.ElLMDeEstaCapaDebeSerMenorQLaCapaSiguiente
        Lista(4, 11) = My.Resources.Multilenguaje.ElLMDeEstaCapaDebeSerMenorQLaSumaValoresAsegurablesTB_Cartera

        'Asignacion de erroes en TB_DatosGeneralesCartera
        Lista(4, 31) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'NumeroPoliza'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + "50 " + My.Resources.Multilenguaje.Caracteres
        ' Columns 31–34 give the range messages for the general-data fields whose empty-field
        ' messages are at row 2 columns 11–14. TipoPoliza is listed as 0 or 2.
        Lista(4, 32) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'TipoPoliza'") + ", " + My.Resources.Multilenguaje.ElLimiteEsDe + "0 " + My.Resources.Multilenguaje.O + " 2"
        Lista(4, 33) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'FechaInicio'") + ", " + My.Resources.Multilenguaje.PolizaNoInicioVigencia
        Lista(4, 34) = String.Format(My.Resources.Multilenguaje.ValorDeXXEstaFueraLimites, "'FechaFin'") + ", " + My.Resources.Multilenguaje.PolizaTerminoVigencia
        ' Column 35 covers a repeated NumeroPoliza key. Columns 36 and 37 share one prefix and
        ' name either the portfolio table or the layer table as the place where the policy has no
        ' records.
        Lista(4, 35) = My.Resources.Multilenguaje.ElCampoNumeroPolizaEsPKYNoPuedeHaberRepetidos
        Lista(4, 36) = My.Resources.Multilenguaje.EstaPolizaNoTieneNingunRegistroEnTablaDondeEstanLas + " " + My.Resources.Multilenguaje.Carteras
        Lista(4, 37) = My.Resources.Multilenguaje.EstaPolizaNoTieneNingunRegistroEnTablaDondeEstanLas + " " + My.Resources.Multilenguaje.Capas

        ' Callers index the result as Lista(group, errorNumber). Any slot not assigned above
        ' returns Nothing, so a caller that concatenates or displays it gets no text rather than
        ' an error.
        Return Lista
    End Function

#End Region
End Module
