Imports GaldeNor.modTiposComunes
Partial Public Class CGeneradorReportes

#Region "Variables"

    'Nombres Tablas TB_POLIZA
    Private Const nomTB_Error As String = "TBErrores" 'Cat_Peligro
    Private Const nomTB_Error_Ing As String = "TBErrores_Ing" 'Cat_Peligro

    'Nombres Tablas TB_POLIZA
    Private Const nomTB_Advertencia As String = "TBAdvertencias" 'Cat_Peligro
    Private Const nomTB_Advertencia_Ing As String = "TBAdvertencias_Ing" 'Cat_Peligro

#End Region

#Region "Propiedades"
    ''' <summary>
    ''' One flag per source list or catalog named in the member summaries. Dim inside a Structure
    ''' declares Public fields, so any caller can read and set every flag, and all of them start
    ''' False.
    ''' </summary>
    Public Structure ArchivosListaErrores
        ''' <summary>
        ''' (Pol00) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_Pol00 As Boolean
        ''' <summary>
        ''' (Pol01) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_Pol01 As Boolean
        ''' <summary>
        ''' (Pol02) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_Pol02 As Boolean
        ''' <summary>
        ''' (Pol03) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_Pol03 As Boolean
        ''' <summary>
        ''' (Pol04) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_Pol04 As Boolean
        ''' <summary>
        ''' (Bienes00) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_Bienes00 As Boolean
        ''' <summary>
        ''' (BInmuebles) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_BInmuebles As Boolean
        ''' <summary>
        ''' (BMaquinaria) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_BMaquinaria As Boolean
        ''' <summary>
        ''' (BMercancias) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_BMercancias As Boolean
        ''' <summary>
        ''' (BOtrosBienes) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_BOtrosBienes As Boolean
        ''' <summary>
        ''' (BuqueC) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_BuqueC As Boolean
        ''' <summary>
        ''' (BuqueV) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_BuqueV As Boolean
        ''' <summary>
        ''' (DatosAdicionales) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_DatosAdicionales As Boolean
        ''' <summary>
        ''' (DatosGenerales) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_DatosGenerales As Boolean
        ''' <summary>
        ''' (Limites) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_Limites As Boolean
        ''' <summary>
        ''' (PML) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_PML As Boolean
        ''' <summary>
        ''' (RF) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_RF As Boolean
        ''' <summary>
        ''' (IngE) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_IngE As Boolean
        ''' <summary>
        ''' (IngR) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_IngR As Boolean
        ''' <summary>
        ''' (CatFen) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_CatFen As Boolean
        ''' <summary>
        ''' (CatPel) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_CatPel As Boolean
        ''' <summary>
        ''' (CatTer) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_CatTer As Boolean
        ''' <summary>
        ''' (CatVol) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_CatVol As Boolean
        ''' <summary>
        ''' (CatEvento) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_CatEvento As Boolean
        ''' <summary>
        ''' (CatPeligro) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_CatPeligro As Boolean
        ''' <summary>
        ''' (CorreElec) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_CorreElec As Boolean
        ''' <summary>
        ''' (Vulnerabilidad) Boolean
        ''' </summary>
        ''' <remarks></remarks>
        Dim Bandera_Vulnerabilidad As Boolean
    End Structure

    ''' <summary>
    ''' Nombre de la tabla que contiene los errores.
    ''' </summary>
    ''' <returns>String.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MNombreErrores As String
        Get
            ' Always the Spanish-named table, whatever the current culture. The _Ing name is not
            ' chosen here.
            Return nomTB_Error
        End Get
    End Property

    ''' <summary>
    ''' Nombre de la tabla que contiene las advertencias.
    ''' </summary>
    ''' <returns>String.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MNombreAdvertencias As String
        Get
            ' Always the Spanish-named table, whatever the current culture, as with
            ' MNombreErrores.
            Return nomTB_Advertencia
        End Get
    End Property

#End Region

#Region "Funciones"
    ''' <summary>
    ''' Inserta los datos en los campos de la tabla de errores y advertencias.
    ''' </summary>
    ''' <param name="NumeroRegistro_">Índice del registro.</param>
    ''' <param name="nomTabla">Nombre de la tabla, para identificar el origen de la falla.</param>
    ''' <param name="NumError_">Número de error.</param>
    ''' <param name="CampoError_">Nombre del campo a analizar.</param>
    ''' <param name="dataSetPrin">Conjunto de datos donde se guardara la información DATASET.</param>
    ''' <param name="Fila">Indica la fila a guardar.</param>
    ''' <param name="Tipo_PML">Tipo de PML.</param>
    ''' <param name="Retenido">Retención del PML.</param>
    ''' <param name="NumReportes_">Número de reportes.</param>
    ''' <param name="dataRowArchivo">Tabla que contiene los datos.</param>
    ''' <param name="Id_Eliminar">Arreglo de boolenos que indica si se va a omitir o no un registro.</param>
    ''' <param name="TablaVA">Tabla del VA.</param>
    ''' <param name="Peligros">Tipo de Peligro.</param>
    ''' <param name="Poliza_">Número de ID de la póliza.</param>
    ''' <param name="Partida_">Número de ID de la partida.</param>
    ''' <remarks></remarks>
    Private Sub GuardarError(ByVal NumeroRegistro_ As Integer, ByVal nomTabla As String, _
                             ByVal NumError_ As Single, ByVal CampoError_ As String,
                             ByRef dataSetPrin As DataSet, ByVal Fila As Integer,
                             ByVal Tipo_PML As eTipoPML,
                             ByVal Retenido As eRetenido,
                             ByVal NumReportes_ As Integer, ByVal dataRowArchivo As DataRow,
                             ByVal Id_Eliminar As Boolean(), ByVal TablaVA As DataTable,
                             ByVal Peligros As ePeligro, ByVal Poliza_ As Integer, ByVal Partida_ As Integer)

        ' Codes 5000 to 5031 never produce a row. Each one throws a fixed "Incongruent Database
        ' Structure" message before anything is added to the table. Every other code becomes one
        ' row in nomTB_Error and, when Poliza_ is not 0, marks that póliza in Id_Eliminar.
        Try
            'Excepción a los diferentes niveles, que permite visualizar el error exacto en donde ocurre.
            Select Case NumError_
                ' NumError_ is a Single, so these cases match exact whole values only. A code such
                ' as 5000.5 passes every case and is recorded as a row.
                Case 5000
                    ' For 5000 the message depends on NumReportes_. A count of 0 gives 5000, 1
                    ' gives 5001a or 5001b, and any other count, negative ones included, gives
                    ' 5002.
                    Select Case NumReportes_
                        Case 0 : Throw New System.Exception("(GuadarError.5000) Incongruent Database Structure.") 'No existe niun reporte
                        Case 1
                            ' Peligros is an ePeligro converted to Boolean. Any non-zero member
                            ' selects the "a" message and zero selects the "b" message.
                            If Peligros Then
                                Throw New System.Exception("(GuadarError.5001a) Incongruent Database Structure.")  'Id_ValorAsegurado
                            Else
                                Throw New System.Exception("(GuadarError.5001b) Incongruent Database Structure.")  'Id_Partida
                            End If
                        Case Else : Throw New System.Exception("(GuadarError.5002) Incongruent Database Structure.") 'No existen dos reportes con el mismo ID.
                    End Select

                ' From 5001 on, the thrown message number is NumError_ plus 2. For example, 5001
                ' gives GuadarError.5003a or 5003b, 5015 gives GuadarError.5017 and 5031 gives
                ' GuadarError.5033.
                Case 5001
                    If Peligros Then
                        Throw New System.Exception("(GuadarError.5003a) Incongruent Database Structure.")  'Id_ValorAsegurado
                    Else
                        Throw New System.Exception("(GuadarError.5003b) Incongruent Database Structure.")  'Id_Partida
                    End If
                Case 5002 : Throw New System.Exception("(GuadarError.5004) Incongruent Database Structure.") 'Id_Poliza
                Case 5003 : Throw New System.Exception("(GuadarError.5005) Incongruent Database Structure.") 'Peligro
                Case 5004 : Throw New System.Exception("(GuadarError.5006) Incongruent Database Structure.") 'Nombre/Tipo de PML O Elemento Expuesto
                Case 5005 : Throw New System.Exception("(GuadarError.5007) Incongruent Database Structure.") 'Tiempo Retorno
                Case 5006 : Throw New System.Exception("(GuadarError.5008) Incongruent Database Structure.") 'Duracion Evento
                Case 5007 : Throw New System.Exception("(GuadarError.5009) Incongruent Database Structure.") 'Magnitud
                Case 5008 : Throw New System.Exception("(GuadarError.5010) Incongruent Database Structure.") 'Impacto Inmediato Evento
                Case 5009 : Throw New System.Exception("(GuadarError.5011) Incongruent Database Structure.") 'Peligro Asociado
                Case 5010 : Throw New System.Exception("(GuadarError.5012) Incongruent Database Structure.") 'Daños Colaterales
                Case 5011 : Throw New System.Exception("(GuadarError.5013) Incongruent Database Structure.") '% Daño Básico
                Case 5012 : Throw New System.Exception("(GuadarError.5014) Incongruent Database Structure.") 'TREND
                Case 5013 : Throw New System.Exception("(GuadarError.5015) Incongruent Database Structure.") 'TREB
                Case 5014 : Throw New System.Exception("(GuadarError.5016) Incongruent Database Structure.") 'TREE
                Case 5015 : Throw New System.Exception("(GuadarError.5017) Incongruent Database Structure.") 'Valor del Bien
                Case 5016 : Throw New System.Exception("(GuadarError.5018) Incongruent Database Structure.") 'Indemnización Máxima
                Case 5017 : Throw New System.Exception("(GuadarError.5019) Incongruent Database Structure.") 'Monto de 1ra Pérdida
                Case 5018 : Throw New System.Exception("(GuadarError.5020) Incongruent Database Structure.") 'Monto Catálogo
                Case 5019 : Throw New System.Exception("(GuadarError.5021) Incongruent Database Structure.") 'Tipo Moneda 1
                Case 5020 : Throw New System.Exception("(GuadarError.5022) Incongruent Database Structure.") 'Ubicación del Bien 
                Case 5021 : Throw New System.Exception("(GuadarError.5023) Incongruent Database Structure.") '% Siniestro Parcial/Total
                Case 5022 : Throw New System.Exception("(GuadarError.5024) Incongruent Database Structure.") 'Tipo de Póliza
                Case 5023 : Throw New System.Exception("(GuadarError.5025) Incongruent Database Structure.") 'Nombre de Contratante
                Case 5024 : Throw New System.Exception("(GuadarError.5026) Incongruent Database Structure.") 'Limite Máximo de Responsabilidad
                Case 5025 : Throw New System.Exception("(GuadarError.5027) Incongruent Database Structure.") 'Deducible DM
                Case 5026 : Throw New System.Exception("(GuadarError.5028) Incongruent Database Structure.") 'Deducible DT
                Case 5027 : Throw New System.Exception("(GuadarError.5029) Incongruent Database Structure.") 'Nombre del Cedente
                Case 5028 : Throw New System.Exception("(GuadarError.5030) Incongruent Database Structure.") 'Fecha Cierre de Información
                Case 5029 : Throw New System.Exception("(GuadarError.5031) Incongruent Database Structure.") 'Modelo de Transporte
                Case 5030 : Throw New System.Exception("(GuadarError.5032) Incongruent Database Structure.") 'Latitude/Longitude
                Case 5031 : Throw New System.Exception("(GuadarError.5033) Incongruent Database Structure.") 'Coberturas
            End Select

            ' Tables.Item(name) yields Nothing when dataSetPrin has no nomTB_Error table. NewRow
            ' then raises NullReferenceException, which reaches the caller through the Catch
            ' below.
            Dim dataRowError As DataRow = dataSetPrin.Tables.Item(nomTB_Error).NewRow()
            'DataRow element number 1 always new. NO GUARDAR Id_Error EL REPOSITORIO ASIGNA UNO EN AUTOMATICO
            dataRowError(1) = Poliza_
            ' Columns 1 to 7 are filled at the same positions that CProyecto.guardarErrores fills
            ' in TBErrores: póliza, record number, table name, description, type, key and removed
            ' flag.
            dataRowError(2) = NumeroRegistro_ '0 error para indicar que es de lista o diccionario
            dataRowError(3) = nomTabla
            ' RecuperarMensajedeError takes an Integer, so NumError_ is narrowed here with VB
            ' rounding: 5012.5 becomes 5012 and 5013.5 becomes 5014. Column 6 keeps the unrounded
            ' Single.
            dataRowError(4) = RecuperarMensajedeError(NumError_, CampoError_, Fila, Tipo_PML, Retenido, Peligros)
            ' Column 5 is 2 for every row written by this method, whatever the code.
            dataRowError(5) = 2
            dataRowError.Item(6) = NumError_
            ' Column 7 starts False. guardarErrores copies this column under the NumRegEliminado
            ' resource name.
            dataRowError.Item(7) = False

            'Guarda la informacion en el la estructura de la tabla de errores
            dataSetPrin.Tables(nomTB_Error).Rows.Add(dataRowError)

            ' Poliza_ is 1-based against Id_Eliminar: póliza 1 sets element 0 and póliza 10 sets
            ' element 9. The error row is already in the table at this point. An index past the
            ' end of the array therefore raises after the row has been kept. Id_Eliminar is passed
            ' ByVal, but as an array reference, so the caller sees the flag change.
            If Not Poliza_ = 0 Then
                With Id_Eliminar
                    'Eliminamos el error de no encontrar al Valor Asegurado, si tenemos Número de Partida.
                    If Not .GetValue(Poliza_ - 1) Then
                        .SetValue(True, Poliza_ - 1)
                    End If
                End With
            End If

        Catch ex As System.Exception
            ' Throws raised inside the Try above land here too, so every structural code comes out
            ' as, for example, " (changeValue) (GuadarError.5017) Incongruent Database Structure."
            ' Only the message text survives. No InnerException is attached, so callers see
            ' neither the original exception type nor its stack.
            Throw New System.Exception(" (changeValue) " & ex.Message)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Almacena los datos de error necesarios en la estructura Error_ (Var_Rel_Error).
    ''' Manda llamar la rutina de guardado de errores.
    ''' </summary>
    ''' <param name="NumeroRegistro_">[in] No se usa.</param>
    ''' <param name="Nombre_Tabla_">[in] No se usa.</param>
    ''' <param name="NumError_">[in] No. de error encontrado.</param>
    ''' <param name="CampoError_">[in] No se usa.</param>
    ''' <param name="dataSetPrin">[in/out] DataSet que contiene el encabezado.</param>
    ''' <param name="TBArchivos">[in] DataSet que contiene los demás archivos.</param>
    ''' <param name="Fila">[in] Fila que corresponde al dato.</param>
    ''' <param name="Tipo_PML">[in]  No se usa.</param>
    ''' <param name="Retenido">[in]  No se usa.</param>
    ''' <param name="NumReportes_">[in]  No se usa.</param>
    ''' <param name="dataRow_Archivo">[in]  No se usa.</param>
    ''' <param name="Id_Eliminar">[in] No se usa.</param>
    ''' <param name="Peligros">[in] No se usa.</param>
    ''' <param name="Poliza_">[in] Indica el ID de la póliza.</param>
    ''' <param name="Partida_">[in] Indica el ID de la partida.</param>
    ''' <remarks></remarks>
    Private Sub GuardarError(ByVal NumeroRegistro_ As Integer, ByVal Nombre_Tabla_ As String, _
                             ByVal NumError_ As Single, ByVal CampoError_ As String,
                             ByRef dataSetPrin As DataSet, ByVal TBArchivos As DataTable,
                             ByVal Fila As Integer,
                             ByVal Tipo_PML As eTipoPML,
                             ByVal Retenido As eRetenido,
                             ByVal NumReportes_ As Integer, ByVal dataRow_Archivo As DataRow,
                           ByVal Id_Eliminar As Boolean(),
                           ByVal Peligros As ePeligro, ByVal Poliza_ As Integer, ByVal Partida_ As Integer)

        ' Same checks, row layout and Id_Eliminar update as the overload above. Overload
        ' resolution picks this one when the sixth argument is a DataTable instead of the Integer
        ' row index.
        Try
            Dim dataRowError As DataRow
            Select Case NumError_
                Case 5000
                    Select Case NumReportes_
                        Case 0 : Throw New System.Exception("(GuadarError.5000) Incongruent Database Structure.") 'No existen reportes
                        Case 1
                            If Peligros Then
                                Throw New System.Exception("(GuadarError.5001a) Incongruent Database Structure.")  'Id_ValorAsegurado
                            Else
                                Throw New System.Exception("(GuadarError.5001b) Incongruent Database Structure.")  'Id_Partida
                            End If
                        Case Else  'No existen dos reportes con el mimso ID.
                            Throw New System.Exception("(GuadarError.5002) Incongruent Database Structure.")
                    End Select

                Case 5001
                    If Peligros Then
                        Throw New System.Exception("(GuadarError.5003a) Incongruent Database Structure.")  'Id_ValorAsegurado
                    Else
                        Throw New System.Exception("(GuadarError.5003b) Incongruent Database Structure.")  'Id_Partida
                    End If

                Case 5002 : Throw New Exception("(GuadarError.5004) Incongruent Database Structure.") 'Id_Poliza
                Case 5003 : Throw New Exception("(GuadarError.5005) Incongruent Database Structure.") 'Peligro
                Case 5004 : Throw New Exception("(GuadarError.5006) Incongruent Database Structure.") 'Nombre/Tipo de PML O Elemento Expuesto
                Case 5005 : Throw New Exception("(GuadarError.5007) Incongruent Database Structure.") 'Tiempo Retorno
                Case 5006 : Throw New Exception("(GuadarError.5008) Incongruent Database Structure.") 'Duracion Evento
                Case 5007 : Throw New Exception("(GuadarError.5009) Incongruent Database Structure.") 'Magnitud
                Case 5008 : Throw New Exception("(GuadarError.5010) Incongruent Database Structure.") 'Impacto Inmediato Evento
                Case 5009 : Throw New Exception("(GuadarError.5011) Incongruent Database Structure.") 'Peligro Asociado
                Case 5010 : Throw New Exception("(GuadarError.5012) Incongruent Database Structure.") 'Daños Colaterales
                Case 5011 : Throw New Exception("(GuadarError.5013) Incongruent Database Structure.") '% Daño Básico
                Case 5012 : Throw New Exception("(GuadarError.5014) Incongruent Database Structure.") 'TREND
                Case 5013 : Throw New Exception("(GuadarError.5015) Incongruent Database Structure.") 'TREB
                Case 5014 : Throw New Exception("(GuadarError.5016) Incongruent Database Structure.") 'TREE
                Case 5015 : Throw New Exception("(GuadarError.5017) Incongruent Database Structure.") 'Valor del Bien
                Case 5016 : Throw New Exception("(GuadarError.5018) Incongruent Database Structure.") 'Indemnización Máxima
                Case 5017 : Throw New Exception("(GuadarError.5019) Incongruent Database Structure.") 'Monto de 1ra Pérdida
                Case 5018 : Throw New Exception("(GuadarError.5020) Incongruent Database Structure.") 'Monto Catálogo
                Case 5019 : Throw New Exception("(GuadarError.5021) Incongruent Database Structure.") 'Tipo Moneda 1
                Case 5020 : Throw New Exception("(GuadarError.5022) Incongruent Database Structure.") 'Ubicación del Bien 
                Case 5021 : Throw New Exception("(GuadarError.5023) Incongruent Database Structure.") '% Siniestro Parcial/Total
                Case 5022 : Throw New Exception("(GuadarError.5024) Incongruent Database Structure.") 'Tipo de Póliza
                Case 5023 : Throw New Exception("(GuadarError.5025) Incongruent Database Structure.") 'Nombre de Contratante
                Case 5024 : Throw New Exception("(GuadarError.5026) Incongruent Database Structure.") 'Limite Máximo de Responsabilidad
                Case 5025 : Throw New Exception("(GuadarError.5027) Incongruent Database Structure.") 'Deducible DM
                Case 5026 : Throw New Exception("(GuadarError.5028) Incongruent Database Structure.") 'Deducible DT
                Case 5027 : Throw New Exception("(GuadarError.5029) Incongruent Database Structure.") 'Nombre del Cedente
                Case 5028 : Throw New Exception("(GuadarError.5030) Incongruent Database Structure.") 'Fecha Cierre de Información
                Case 5029 : Throw New Exception("(GuadarError.5031) Incongruent Database Structure.") 'Modelo de Transporte
                Case 5030 : Throw New Exception("(GuadarError.5032) Incongruent Database Structure.") 'Latitude/Longitude
                Case 5031 : Throw New Exception("(GuadarError.5033) Incongruent Database Structure.") 'Coberturas
            End Select
            ' As above, a missing nomTB_Error table makes NewRow raise NullReferenceException
            ' before any column is set.
            dataRowError = dataSetPrin.Tables.Item(nomTB_Error).NewRow()
            'DataRow element number 1 always new
            dataRowError.Item(1) = Poliza_
            dataRowError.Item(2) = NumeroRegistro_ '0 error para indicar que es de lista o diccionario
            dataRowError.Item(3) = Nombre_Tabla_
            dataRowError.Item(4) = RecuperarMensajedeError(NumError_, CampoError_, Fila, Tipo_PML, Retenido, Peligros)
            dataRowError.Item(5) = 2
            dataRowError.Item(6) = NumError_
            dataRowError.Item(7) = False

            'Guarda la informacion en el la estructura de la tabla de errores
            dataSetPrin.Tables.Item(nomTB_Error).Rows.Add(dataRowError)

            ' Same 1-based mapping as the other overload: póliza n marks Id_Eliminar(n - 1), and
            ' the row is already added when this runs.
            If Not Poliza_ = 0 Then
                With Id_Eliminar
                    'Eliminamos el error de no encontrar al Valor Asegurado, si tenemos Número de Partida.
                    If Not .GetValue(Poliza_ - 1) Then
                        .SetValue(True, Poliza_ - 1)
                    End If
                End With
            End If
        Catch ex As System.Exception
            ' Includes the structural messages thrown inside this Try, all prefixed with "
            ' (changeValue) ".
            Throw New System.Exception(" (changeValue) " & ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Codes 5000 and 5001 take their text from the Multilenguaje resources. Every other code is
    ''' resolved by RecuperacionMensajeError_, which is not given Peligros.
    ''' </summary>
    Private Function RecuperarMensajedeError(ByVal pNumeroError As Integer, ByVal CampoError_ As String,
                                           ByVal Fila As Integer, ByVal TipoPML As eTipoPML, ByVal Retenido As eRetenido, ByVal Peligros As ePeligro) As String
        Dim pDescripcionError As String

        'Si es campo que se encuentra en la lista de archivos se ejecuta el siguiente case del error
        Select Case pNumeroError

            'Errores/Advertencias Poliza
            Case 5000 : pDescripcionError = My.Resources.Multilenguaje.DE5000
            Case 5001 : pDescripcionError = My.Resources.Multilenguaje.DE5001
            Case Else : pDescripcionError = RecuperacionMensajeError_(pNumeroError, CampoError_, Fila, TipoPML, Retenido)

        End Select
        Return pDescripcionError
    End Function


    ''' <summary>
    ''' Número de error, el porcentaje de daño excede el rango.
    ''' </summary>
    ''' <returns>Integer.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Num_Error_Eventos_Peligro() As Integer
        Get
            ' 5011 lies in the 5000 to 5031 range, so passing this value to GuardarError throws
            ' GuadarError.5013 instead of storing a row.
            Return 5011
        End Get
    End Property
#End Region

End Class
