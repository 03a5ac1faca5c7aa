''' <summary>
''' Slots of the array that PerdidaRelativa returns, as the flood classes IMex_Alberca, IMex_Antenas,
''' IMex_Caminos and IMex_Tanque name them. The evaluation reads slots 1 to 5 as the building,
''' contents, consequential, agreement and human losses; slot 0 is not used.
''' </summary>
Public Enum TipoEstim
    Estim = 1
    Max = 2
    Min = 3
    Pesimista = 4
    Optimista = 5
End Enum

''' <summary>
''' The same slots as the tsunami classes MMex_Alberca, MMex_Antenas, MMex_Bodega_03 and
''' MMex_Gasolinera name them.
''' </summary>
Public Enum e_DatosVul
    NTotales = 1
    NEstructurales = 2
    PerdidaEstructural = 3
    PerdidaPorConvenio = 4
    NConvenio = 5
End Enum
