' Tells CsvHelper how to turn CSV rows into Buildings objects and back. The constructor registers
' one member map per property, and each column is matched by header to the property of the same
' name. Columns marked Optional may be missing from a file, while all others are required headers.
' The map takes effect only once it is registered with a CsvHelper context.
Option Strict On
Imports CsvHelper.Configuration

''' <summary>
''' Mapping class for the location data for Mexico
''' </summary>
Public NotInheritable Class BldMap
    Inherits ClassMap(Of Buildings)

    ''' <summary>
    ''' The order of these calls sets the column order when records are written, so moving a line
    ''' moves its column in output files.
    ''' </summary>
    Public Sub New()
        ' With no Name call, the expected header is the property name itself. True reuses any map
        ' already made for this member instead of adding a second one.
        Map(Function(f) f.NUM_POLIZA, True)
        Map(Function(f) f.NUM_REGISTRO, True)
        Map(Function(f) f.FECHA_INICIO, True)
        Map(Function(f) f.FECHA_FIN, True)
        Map(Function(f) f.INM_VALOR_ASEGURABLE, True)
        Map(Function(f) f.CONT_VALOR_ASEGURABLE, True)
        Map(Function(f) f.CONSEC_VALOR_ASEGURABLE, True)
        Map(Function(f) f.CONVENIO_VALOR_ASEGURABLE, True)
        Map(Function(f) f.PORCENTAJE_RETENCION, True)
        Map(Function(f) f.TIPO_PRIMER_RIESGO, True)
        Map(Function(f) f.MONTO_PRIMER_RIESGO, True)
        Map(Function(f) f.CONSEC_LIMITE_MAXIMO, True)
        Map(Function(f) f.CONSEC_PERIODO_COBERTURA, True)
        Map(Function(f) f.CONVENIO_LIMITE_MAXIMO, True)
        Map(Function(f) f.INM_DEDUCIBLE, True)
        Map(Function(f) f.CONT_DEDUCIBLE, True)
        Map(Function(f) f.CONSEC_DEDUCIBLE, True)
        Map(Function(f) f.CONVENIO_DEDUCIBLE, True)
        Map(Function(f) f.INM_COASEGURO, True)
        Map(Function(f) f.CONT_COASEGURO, True)
        Map(Function(f) f.CONSEC_COASEGURO, True)
        Map(Function(f) f.CONVENIO_COASEGURO, True)
        ' Optional lets a file lack this column, and reading then leaves the property at its
        ' default. A missing column that is not Optional fails header validation.
        Map(Function(f) f.CLAVE_ESTADO, True).Optional
        Map(Function(f) f.CODIGO_POSTAL, True)
        ' Both coordinates and the state key are optional, so a row may locate a building by the
        ' required postal code alone.
        Map(Function(f) f.LONGITUD, True).Optional
        Map(Function(f) f.LATITUD, True).Optional
        Map(Function(f) f.PRIMERA_LINEA_MAR, True)
        Map(Function(f) f.PRIMERA_LINEA_LAGO, True).Optional
        Map(Function(f) f.SOBREELEVACION_DESPLANTE, True).Optional
        Map(Function(f) f.RUGOSIDAD, True).Optional
        Map(Function(f) f.USO_INMUEBLE, True)
        Map(Function(f) f.NUM_PISOS, True)
        Map(Function(f) f.PISO, True).Optional
        Map(Function(f) f.TIPO_CUBIERTA, True)
        Map(Function(f) f.FORMA_CUBIERTA, True).Optional
        Map(Function(f) f.IRRE_PLANTA, True).Optional
        Map(Function(f) f.OBJETOS_CERCA, True).Optional
        Map(Function(f) f.AZOTEA, True).Optional
        ' The header must match this name exactly, including the Ñ, or the column is treated as
        ' absent.
        Map(Function(f) f.TAMAÑO_CRISTAL, True).Optional
        Map(Function(f) f.TIPO_VENTANAS, True).Optional
        Map(Function(f) f.TIPO_DOMOS, True).Optional
        Map(Function(f) f.SOPORTE_VENTANA, True).Optional
        Map(Function(f) f.PORCENTAJE_CRISTAL_FACHADAS, True).Optional
        Map(Function(f) f.PORCENTAJE_DOMOS, True).Optional
        Map(Function(f) f.OTROS_FACHADA, True).Optional
        Map(Function(f) f.MUROS_CONTENCION, True).Optional
    End Sub

End Class
