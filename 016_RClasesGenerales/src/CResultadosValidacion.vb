''' <summary>
''' Holds lists of validation errors and warnings.
''' </summary>
<CLSCompliant(True)> _
Public Class CResultadosValidacion

    Public Errores As New ArrayList
    Public Advertencias As New ArrayList

End Class
