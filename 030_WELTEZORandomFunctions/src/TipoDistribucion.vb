''' <summary>
''' Probability distribution of a VariableAleatoria. Hazard files store these numbers (Int32), so
''' they must not change. Gaussiana is another name for Normal.
''' </summary>
Public Enum TipoDistribucion
    Indefinida = 0
    Normal = 1
    Gaussiana = 1
    LogNormal = 2
    Uniforme = 3
    Beta = 4
    Fija = 5
    Triangular = 6
    BetaPert = 7
    BetaGeneralizada = 8
    Beta_C_Tru = 9
    Truncada = 10
    TruncadaEnCero = 11
    lognormal_t = 12
End Enum
