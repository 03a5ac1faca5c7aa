' The rest of CGeneradorReportes: the enums its GuardarError methods take and the message lookup
' for the codes that have no resource of their own (written from the callers in
' CGeneradorReportes.vb).
Partial Public Class CGeneradorReportes

    ''' <summary>
    ''' Tipo de PML del reporte.
    ''' </summary>
    Public Enum eTipoPML
        Total = 0
        Retenido = 1
    End Enum

    ''' <summary>
    ''' Indica si el reporte es de la parte retenida.
    ''' </summary>
    Public Enum eRetenido
        No = 0
        Si = 1
    End Enum

    ''' <summary>
    ''' Peligro del reporte (0 = ninguno, 1 a 6 como los numera el sistema).
    ''' </summary>
    Public Enum ePeligro
        Ninguno = 0
        Marea = 1
        Viento = 2
        Tsunami = 3
        Granizo = 4
        Inundacion = 5
        Huracan = 6
    End Enum

    ''' <summary>
    ''' Descripción de un error sin texto propio: número, campo y renglón.
    ''' </summary>
    Private Function RecuperacionMensajeError_(ByVal pNumeroError As Integer, ByVal CampoError_ As String,
                                              ByVal Fila As Integer, ByVal TipoPML As eTipoPML, ByVal Retenido As eRetenido) As String
        Return String.Format(My.Resources.Multilenguaje.ErrorEnElCampoXX, CampoError_) & " (" & pNumeroError & ", " & Fila & ")"
    End Function

End Class
