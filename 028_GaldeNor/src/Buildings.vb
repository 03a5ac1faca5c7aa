''' <summary>
''' Holds one building record as public auto-properties: policy and record identifiers, a coverage
''' period, four parallel families of insurable value, limit, deductible and coinsurance figures,
''' location data, and coded construction and exposure features. Nullable types mark fields that may
''' be absent, while non-nullable ones read as zero or Nothing until they are set.
''' </summary>
Public Class Buildings

    Public Property NUM_POLIZA As String
    Public Property NUM_REGISTRO As Integer
    ''' <summary>
    ''' Both period dates are nullable, so a record can lack either bound, and nothing here checks
    ''' that the start comes before the end.
    ''' </summary>
    Public Property FECHA_INICIO As Date?
    Public Property FECHA_FIN As Date?
    ''' <summary>
    ''' The four insurable-value properties are non-nullable, so an unset value reads as 0 rather
    ''' than missing, unlike the deductible and coinsurance fields below.
    ''' </summary>
    Public Property INM_VALOR_ASEGURABLE As Double
    Public Property CONT_VALOR_ASEGURABLE As Double
    Public Property CONSEC_VALOR_ASEGURABLE As Double
    Public Property CONVENIO_VALOR_ASEGURABLE As Double
    Public Property PORCENTAJE_RETENCION As Double?
    Public Property TIPO_PRIMER_RIESGO As Integer?
    Public Property MONTO_PRIMER_RIESGO As Double?
    Public Property CONSEC_LIMITE_MAXIMO As Double?
    Public Property CONSEC_PERIODO_COBERTURA As Double?
    Public Property CONVENIO_LIMITE_MAXIMO As Double?
    Public Property INM_DEDUCIBLE As Double?
    Public Property CONT_DEDUCIBLE As Double?
    Public Property CONSEC_DEDUCIBLE As Double?
    Public Property CONVENIO_DEDUCIBLE As Double?
    Public Property INM_COASEGURO As Double?
    Public Property CONT_COASEGURO As Double?
    Public Property CONSEC_COASEGURO As Double?
    Public Property CONVENIO_COASEGURO As Double?
    Public Property CLAVE_ESTADO As Integer?
    ''' <summary>
    ''' An Integer postal code keeps no leading zeros, so callers that need a fixed-width code must
    ''' pad it themselves.
    ''' </summary>
    Public Property CODIGO_POSTAL As Integer
    ''' <summary>
    ''' Longitude and latitude are nullable independently, so one can be present without the other.
    ''' </summary>
    Public Property LONGITUD As Double?
    Public Property LATITUD As Double?
    Public Property PRIMERA_LINEA_MAR As Integer
    Public Property PRIMERA_LINEA_LAGO As Integer?
    Public Property SOBREELEVACION_DESPLANTE As Integer?
    Public Property RUGOSIDAD As Integer?
    Public Property USO_INMUEBLE As Integer
    Public Property NUM_PISOS As Integer
    Public Property PISO As Integer?
    Public Property TIPO_CUBIERTA As Integer?
    Public Property FORMA_CUBIERTA As Integer?
    Public Property IRRE_PLANTA As Integer?
    Public Property OBJETOS_CERCA As Integer?
    Public Property AZOTEA As Integer?
    Public Property TAMAÑO_CRISTAL As Integer?
    Public Property TIPO_VENTANAS As Integer?
    Public Property TIPO_DOMOS As Integer?
    Public Property SOPORTE_VENTANA As Integer?
    Public Property PORCENTAJE_CRISTAL_FACHADAS As Integer?
    Public Property PORCENTAJE_DOMOS As Integer?
    Public Property OTROS_FACHADA As Integer?
    Public Property MUROS_CONTENCION As Integer?

    ''' <summary>
    ''' A parameterless constructor allows object-initializer syntax and tools that create the
    ''' object before setting its properties.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Function toDictionary() As Dictionary(Of String, String)
        Dim dict As New Dictionary(Of String, String)


        Return dict
    End Function
End Class
