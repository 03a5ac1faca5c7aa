' Shared helpers: two choose between Spanish and English from the current culture's language, and
' one reads a damage mean and dispersion off a curve of PuntoDanoDesv points by linear
' interpolation.
Imports WELTEZO.FileTypes
Imports WELTEZO.HazardGrid
Imports WELTEZO.Seguro


<Global.System.CLSCompliant(True)> Public Class VulUtilerias
    Public Shared Function IdiomaEsp() As Boolean
        Dim iso3166twoletters As String = Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName

        ' Compares the two-letter language code, so any Spanish culture, such as es-MX or es-ES,
        ' gives True.
        If iso3166twoletters = "es" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The argument is always replaced: with a neutral Spanish culture when the current language is
    ''' Spanish, and with English otherwise.
    ''' </summary>
    Public Shared Sub CargarIdioma(ByRef TablaCultura As Globalization.CultureInfo)
        Dim iso3166twoletters As String = Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
        Dim cul As Globalization.CultureInfo

        cul = New Globalization.CultureInfo("es")

        If iso3166twoletters <> "es" Then
            'si no se reconoce el pais original, los datos se sacan en INGLES
            cul = New Globalization.CultureInfo("en")
        End If

        TablaCultura = cul

    End Sub


    ''' <summary>
    ''' Points are expected in ascending intensity. An exact match returns that point; otherwise the
    ''' first point with a greater intensity is joined by a straight line to the point before it, or
    ''' to (0,0,0) if it is the first. For points (1, 0.1, 0.02) and (3, 0.5, 0.1) as (intensity,
    ''' damage, dispersion), intensity 2 gives mean 0.1+0.5*0.4 = 0.3 and dispersion 0.02+0.5*0.08 =
    ''' 0.06. Above the last point, or with no points, no branch assigns Resultado, so its default
    ''' is returned.
    ''' </summary>
    Public Shared Function InterpolacionLineal(ByVal Intensidad As Double, ByVal Coord() As PuntoDanoDesv) As WELTEZO.RandomFunctions.VariableAleatoria
        Dim iControl As Integer = 0
        Dim Resultado As WELTEZO.RandomFunctions.VariableAleatoria
        Dim itemcoord As PuntoDanoDesv
        Dim i1 As PuntoDanoDesv
        Dim ant As PuntoDanoDesv

        For Each itemcoord In Coord

            If Intensidad = itemcoord.Intensidad Then
                Resultado.Central = itemcoord.Daño
                Resultado.Dispersion = itemcoord.Desv
                Exit For
            ElseIf Intensidad < itemcoord.Intensidad Then
                i1 = New PuntoDanoDesv
                ant = New PuntoDanoDesv

                'por si la intensidad estudiada es menor que toda la gráfica
                ant = itemcoord

                If iControl = 0 Then
                    i1.Daño = 0
                    i1.Desv = 0
                    i1.Intensidad = 0
                Else
                    i1 = Coord(iControl - 1)

                End If

                'x=x1+[(x-x1/(x2-x1)](y2-y1)
                Resultado.Central = i1.Daño + ((Intensidad - i1.Intensidad) / (ant.Intensidad - i1.Intensidad)) * (ant.Daño - i1.Daño)
                Resultado.Dispersion = i1.Desv + ((Intensidad - i1.Intensidad) / (ant.Intensidad - i1.Intensidad)) * (ant.Desv - i1.Desv)

                Exit For
            End If

            ' Counts the points already passed, so Coord(iControl - 1) is the point just before
            ' the current one.
            iControl += 1

        Next

        Return Resultado

    End Function

End Class

''' <summary>
''' One point of a vulnerability curve given by points: the intensity, the mean damage and its
''' dispersion (read from Param.txt in that order).
''' </summary>
<Serializable> Public Structure PuntoDanoDesv
    Public Intensidad As Double
    Public Daño As Double
    Public Desv As Double
End Structure
