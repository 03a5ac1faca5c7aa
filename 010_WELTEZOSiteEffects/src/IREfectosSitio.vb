''' <summary>
''' Interface para los efectos de sitio
''' </summary>
<CLSCompliant(True)>
Public Interface IREfectosSitio

    ''' <summary>
    ''' JPeriodo is a 1-based index into the period vector, not a period value.
    ''' </summary>
    Function GetAmplitude(Optional ByVal JPeriodo As Integer = 1, Optional ByVal nivelAceleracion As Double = 0.0, Optional ByVal TipoBase As Integer = 0) As Double

End Interface
