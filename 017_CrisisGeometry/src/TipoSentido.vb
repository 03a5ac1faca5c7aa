''' <summary>
''' Winding directions, used as the sign +1 or -1.
''' </summary>
<System.CLSCompliant(True)>
Public Enum TipoSentido
    ClockWise = 1
    CounterClockWise = -1
End Enum
