' Writes two pipe-delimited .FUE text files from the per-period scenario losses held in the class
' fields. The first file covers the total loss and the second the retained loss. For each active
' period in mvarPerdidasPorAmenaza, the writer emits a header row and then one row per scenario
' with a positive expected loss. Each row's loss is converted to an individual loss with mvarRho
' to get the a, b, P0 and P1 columns. Progress goes out through AvanceCalculo, paced by one
' Relojito per period, and a final 100 is raised once both files are closed.
Option Strict Off
Option Explicit On

Imports WELTEZO.Herramientas
Imports R.ClasesVarias
Imports R.Cartera
Imports WELTEZO.FileTypes
Imports WELTEZO.Seguro
Imports WELTEZO.LossFunctions
Imports WELTEZO.MiniGraph

Partial Public Class CResEvaluacion

    ''' <summary>
    ''' Returns the name with ñ and Ñ mapped to uppercase N and each accented vowel mapped to its
    ''' plain letter of the same case, so "Peñón" becomes "PeNon". Any exception is swallowed and
    ''' the string as changed so far is returned. A Nothing argument fails at IndexOf and comes back
    ''' as Nothing.
    ''' </summary>
    Private Function NombreCampoRaro(ByVal PsNomTabla As String) As String
        '---------------------------------------------------------------------
        'Elimina las tildes devolviendo el valor coherent
        '- PsNomTabla : Nombre de la tabla
        '---------------------------------------------------------------------
        Try
            Dim IndCar As Integer
            Dim CarAEliminar() As Char = {"ñ"c, "Ñ"c, "Á"c, "á"c, "É"c, "é"c, _
                                          "Í"c, "í"c, "Ó"c, "ó"c, "Ú"c, "ú"c}
            'Busca los caracteres a eliminar
            For I As Integer = 0 To CarAEliminar.Length - 1
                ' IndexOf only tests whether the character is present. Replace then changes every
                ' occurrence, so one pass per character is enough however often it appears.
                IndCar = PsNomTabla.IndexOf(CarAEliminar(I))
                If IndCar >= 0 Then
                    Select Case CarAEliminar(I)
                        Case "ñ"c
                            ' Lowercase ñ becomes uppercase N, unlike the vowels, which keep their
                            ' case.
                            PsNomTabla = PsNomTabla.Replace("ñ", "N")

                        Case "Ñ"c
                            PsNomTabla = PsNomTabla.Replace("Ñ", "N")

                        Case "Á"c
                            PsNomTabla = PsNomTabla.Replace("Á", "A")

                        Case "á"c
                            PsNomTabla = PsNomTabla.Replace("á", "a")

                        Case "É"c
                            PsNomTabla = PsNomTabla.Replace("É", "E")

                        Case "é"c
                            PsNomTabla = PsNomTabla.Replace("é", "e")

                        Case "Í"c
                            PsNomTabla = PsNomTabla.Replace("Í", "I")

                        Case "í"c
                            PsNomTabla = PsNomTabla.Replace("í", "i")

                        Case "Ó"c
                            PsNomTabla = PsNomTabla.Replace("Ó", "O")

                        Case "ó"c
                            PsNomTabla = PsNomTabla.Replace("ó", "o")

                        Case "Ú"c
                            PsNomTabla = PsNomTabla.Replace("Ú", "U")

                        Case "ú"c
                            PsNomTabla = PsNomTabla.Replace("ú", "u")

                    End Select
                End If
            Next I

        Catch ex As Exception

        End Try

        Return PsNomTabla


    End Function

    ''' <summary>
    ''' nombreBase is the target directory. res_&lt;model&gt;_TOTAL.FUE and
    ''' res_&lt;model&gt;_RETENIDO.FUE are created there or overwritten. MostrarHumana adds a column
    ''' holding the Humana exposure.
    ''' </summary>
    Public Sub generaArchivoFue(ByVal nombreBase As String, ByVal MostrarHumana As Boolean)
        ' When the results are not flagged as correct, neither file is created and no progress
        ' event is raised.
        If Not (mvarResultadosCorrectos) Then Exit Sub
        Dim relojillo As Relojito
        Dim nombreArchivo As String = System.IO.Path.Combine(nombreBase, "res_" & mvarModelo & "_TOTAL.FUE")
        Dim escritor As New IO.StreamWriter(nombreArchivo)
        ' Periods are indexed from 1 to NumTempos, so mvarPerdidasPorAmenaza needs an entry at
        ' each of those indexes.
        For tmp As Integer = 1 To NumTempos
            ' A fresh Relojito sized to this period's scenario count makes the reported percentage
            ' restart for each period.
            relojillo = New Relojito(mvarPerdidasPorAmenaza(tmp).NumEscenarios, My.Resources.Idioma.EscribiendoArchivoFUE_TotalTemp & " " & tmp)
            If mvarPerdidasPorAmenaza(tmp).Activa Then

                ' The period is padded to two digits with a leading pipe, so period 3 gives
                ' "|TMP03|". Data rows therefore start with an empty field that the header does
                ' not have.
                Dim Tmp1 As String = "|TMP" & tmp.ToString.PadLeft(2, "0"c) & "|"
                Dim cabecera As String
                If MostrarHumana Then
                    cabecera = "TMP|ESC|Frec|E(P)|S(P)|a|b|P0|P1||Exp|SSigma|SVar|" & My.Resources.Idioma.Humana & "|Descipcion Escenario|"
                Else
                    cabecera = "TMP|ESC|Frec|E(P)|S(P)|a|b|P0|P1|Exp|SSigma|SVar|Descipcion Escenario|"
                End If
                ' The header is written again before each active period's block, so a file with
                ' several periods contains several header rows.
                escritor.WriteLine(cabecera)
                For esc As Integer = 1 To mvarPerdidasPorAmenaza(tmp).NumEscenarios
                    ' Scenarios whose expected total loss is zero or negative are skipped, so ESC
                    ' numbers in the file can have gaps.
                    If mvarPerdidasPorAmenaza(tmp).Perdida(esc).Total.Esperanza > 0 Then
                        ' Scenario 42 gives "ESC000042|".
                        Dim Tmp2 As String = "ESC" & esc.ToString.PadLeft(6, "0"c) & "|"
                        ' The same mvarRho is used here and in the Sigma column, so a, b, P0 and
                        ' P1 come from the same correlation as S(P).
                        Dim PerdidaIndiv As PerdidaIndividual = mvarPerdidasPorAmenaza(tmp).Perdida(esc).Total.ConvierteEnIndividual(mvarRho)
                        Dim Ficticia_a As Double
                        Dim Ficticia_b As Double
                        ' a and b are returned through the two ByRef arguments.
                        PerdidaIndiv.ObtenerABFicticia(Ficticia_a, Ficticia_b)
                        '  "TMP|ESC|Frec|E(P)|S(P)|a|b|P0|P1|Exp|SSigma|SVar|Descipcion Escenario|"
                        escritor.Write(Tmp1 & Tmp2)
                        ' Most columns in the total file use "E2", two mantissa decimals, so
                        ' 1234.5 is written as "1.23E+003". The decimal separator follows the
                        ' current culture.
                        escritor.Write(mvarPerdidasPorAmenaza(tmp).Frecuencia(esc).ToString("E2") & "|")
                        escritor.Write(mvarPerdidasPorAmenaza(tmp).Perdida(esc).Total.Esperanza.ToString("E2") & "|")
                        escritor.Write(mvarPerdidasPorAmenaza(tmp).Perdida(esc).Total.Sigma(mvarRho).ToString("E2") & "|")
                        ' a and b use plain "E", six mantissa decimals, even in this file.
                        escritor.Write(Ficticia_a.ToString("E") & "|")
                        escritor.Write(Ficticia_b.ToString("E") & "|")
                        ' P0 and P1 are rounded to six decimals before formatting. For example,
                        ' 0.1234567 becomes 0.123457 and is written as "1.23E-001".
                        escritor.Write(Math.Round(PerdidaIndiv.P0, 6).ToString("E2") & "|")
                        escritor.Write(Math.Round(PerdidaIndiv.P1, 6).ToString("E2") & "|")
                        escritor.Write(mvarPerdidasPorAmenaza(tmp).Perdida(esc).Total.Expuesto.ToString("E2") & "|")
                        escritor.Write(mvarPerdidasPorAmenaza(tmp).Perdida(esc).Total.SumaSigma.ToString("E2") & "|")
                        escritor.Write(mvarPerdidasPorAmenaza(tmp).Perdida(esc).Total.SumaVar.ToString("E2") & "|")
                        ' The human column holds Humana.Expuesto in both files, not a total or
                        ' retained figure.
                        If MostrarHumana Then escritor.Write(mvarPerdidasPorAmenaza(tmp).Perdida(esc).Humana.Expuesto.ToString("E2") & "|")
                        escritor.Write(mvarPerdidasPorAmenaza(tmp).NombreEscenario(esc) & "|")
                        escritor.WriteLine()

                        ' Dice decides whether an event is raised now. Message and percentage come
                        ' from the scenario index esc, which still advances when scenarios are
                        ' skipped.
                        If relojillo.Dice() Then
                            RaiseEvent AvanceCalculo(relojillo.Mensaje(esc), relojillo.AvancePorcentaje(esc))
                        End If
                    End If
                Next esc
            End If
        Next tmp
        ' Closing flushes the total file before the retained file is opened with the same
        ' variables.
        escritor.Close()


        nombreArchivo = System.IO.Path.Combine(nombreBase, "res_" & mvarModelo & "_RETENIDO.FUE")
        escritor = New IO.StreamWriter(nombreArchivo)
        For tmp As Integer = 1 To NumTempos
            relojillo = New Relojito(mvarPerdidasPorAmenaza(tmp).NumEscenarios, My.Resources.Idioma.EscribiendoArchivoFUE_RetenidaTemp & " " & tmp)
            If mvarPerdidasPorAmenaza(tmp).Activa Then

                Dim Tmp1 As String = "|TMP" & tmp.ToString.PadLeft(2, "0"c) & "|"
                Dim cabecera As String
                If MostrarHumana Then
                    cabecera = "TMP|ESC|Frec|E(P)|S(P)|a|b|P0|P1|Exp|SSigma|SVar|" & My.Resources.Idioma.Humana & "|Descipcion Escenario|"
                Else
                    cabecera = "TMP|ESC|Frec|E(P)|S(P)|a|b|P0|P1|Exp|SSigma|SVar|Descipcion Escenario|"
                End If
                escritor.WriteLine(cabecera)
                For esc As Integer = 1 To mvarPerdidasPorAmenaza(tmp).NumEscenarios
                    ' This filter uses the retained expected loss, so the retained file can list
                    ' fewer scenarios than the total file.
                    If mvarPerdidasPorAmenaza(tmp).Perdida(esc).Retenida.Esperanza > 0 Then
                        Dim Tmp2 As String = "ESC" & esc.ToString.PadLeft(6, "0"c) & "|"
                        Dim PerdidaIndiv As PerdidaIndividual = mvarPerdidasPorAmenaza(tmp).Perdida(esc).Retenida.ConvierteEnIndividual(mvarRho)
                        Dim Ficticia_a As Double
                        Dim Ficticia_b As Double
                        PerdidaIndiv.ObtenerABFicticia(Ficticia_a, Ficticia_b)
                        '  "TMP|ESC|Frec|E(P)|S(P)|a|b|P0|P1|Exp|SSigma|SVar|Descipcion Escenario|"
                        escritor.Write(Tmp1 & Tmp2)
                        ' The retained file uses plain "E" for every numeric column, so 1234.5 is
                        ' written as "1.234500E+003".
                        escritor.Write(mvarPerdidasPorAmenaza(tmp).Frecuencia(esc).ToString("E") & "|")
                        escritor.Write(mvarPerdidasPorAmenaza(tmp).Perdida(esc).Retenida.Esperanza.ToString("E") & "|")
                        escritor.Write(mvarPerdidasPorAmenaza(tmp).Perdida(esc).Retenida.Sigma(mvarRho).ToString("E") & "|")
                        escritor.Write(Ficticia_a.ToString("E") & "|")
                        escritor.Write(Ficticia_b.ToString("E") & "|")
                        escritor.Write(Math.Round(PerdidaIndiv.P0, 6).ToString("E") & "|")
                        escritor.Write(Math.Round(PerdidaIndiv.P1, 6).ToString("E") & "|")
                        escritor.Write(mvarPerdidasPorAmenaza(tmp).Perdida(esc).Retenida.Expuesto.ToString("E") & "|")
                        escritor.Write(mvarPerdidasPorAmenaza(tmp).Perdida(esc).Retenida.SumaSigma.ToString("E") & "|")
                        escritor.Write(mvarPerdidasPorAmenaza(tmp).Perdida(esc).Retenida.SumaVar.ToString("E") & "|")
                        ' As in the total file, this column is the Humana exposure rather than a
                        ' retained value.
                        If MostrarHumana Then escritor.Write(mvarPerdidasPorAmenaza(tmp).Perdida(esc).Humana.Expuesto.ToString("E") & "|")
                        escritor.Write(mvarPerdidasPorAmenaza(tmp).NombreEscenario(esc) & "|")
                        escritor.WriteLine()

                        If relojillo.Dice() Then
                            RaiseEvent AvanceCalculo(relojillo.Mensaje(esc), relojillo.AvancePorcentaje(esc))
                        End If
                    End If
                Next esc
            End If
        Next tmp
        escritor.Close()
        ' The closing 100 event is raised only after both files are written and closed, even when
        ' no period was active.
        RaiseEvent AvanceCalculo(My.Resources.Idioma.ArchivosFUETerminados, 100)
    End Sub


End Class
