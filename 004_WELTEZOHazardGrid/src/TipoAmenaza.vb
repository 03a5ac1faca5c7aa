''' <summary>
''' Integer enumerations: TipoAME names three hazard file kinds, and TipoAmenaza is the hazard type
''' that IAMEGeneral.HazardType reports.
''' </summary>
Public Enum TipoAME As Integer
    Normal = 0
    Parametrico = 1
    Lineal = 2
End Enum

''' <summary>
''' Explicit values 0 to 16 keep each number's meaning if members are reordered.
''' </summary>
<CLSCompliant(True)> Public Enum TipoAmenaza As Integer
    Vacia = 0
    Sismo = 1
    Viento = 2
    Deslizamiento = 3
    MareaDeTormenta = 4
    LluviaNoHuracanada = 5
    LluviaHuracanada = 6
    VolcánCenizas = 7
    Tsunami = 8
    DeslizamientoSismo = 9
    DeslizamientoLluvia = 10
    Inundación = 11
    Socavación = 12
    VolcánLava = 13
    VolcánFlujos = 14
    Otros = 15
    Granizo = 16
End Enum
