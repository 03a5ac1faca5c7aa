''' <summary>
''' Numbers four OED file kinds from 1 to 4, separately from portfolioType's values.
''' </summary>
Public Enum FileTypeOED
    Account = 1
    Loaction = 2
    ReinsuranceInfo = 3
    ReinsuranceScope = 4
End Enum
