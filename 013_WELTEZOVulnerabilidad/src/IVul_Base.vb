''' <summary>
''' The descriptions of a vulnerability function in Spanish and in English. The flood classes
''' IMex_Bodega_02, IMex_Bodega_03, IMex_Gasolinera and IMex_Restaurante implement it beside IVul,
''' with the same two properties.
''' </summary>
Public Interface IVul_Base
    Property Descrip_ESP() As String
    Property Descrip_ING() As String
End Interface
