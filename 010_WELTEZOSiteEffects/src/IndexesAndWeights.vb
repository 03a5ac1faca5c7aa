''' <summary>
''' Estructura para ayudar a la interpolación
''' </summary>
Public Class IndexesAndWeights
    ''' <summary>
    ''' I1 goes with W1 and I2 goes with W2.
    ''' </summary>
    Public I1 As Integer ' indices
    Public I2 As Integer
    Public W1 As Double ' pesos
    Public W2 As Double
End Class
