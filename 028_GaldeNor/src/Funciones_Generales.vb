' Shared helpers for the analysis: numeric routines where GAMMLN supplies log-gamma values to
' Betai, which in turn calls BETACF; a two-point fit to three moments and a weighted combination
' of means and variances; text helpers for fixed-width fields and file names; and resolution of
' working-file paths. Path resolution keeps state in module fields. ad and ae cache directories.
' The ERNFTS fields hold temp-file names created once when the module initializes. nombresArchivos
' caches paths per file type, so repeated calls in automatic mode return the same file.
' obtenerRutaArchivo calls obtenerRutaArchivo_SQM on each call, so calling that function with
' reset makes it recompute its directory on the next call.
Imports System.IO
Imports GaldeNor.Funciones_Vulnerabilidad

Module Funciones_Generales

    ''' <summary>
    ''' Directory last resolved by obtenerRutaArchivo_SQM; emptied when that function is called with
    ''' reset.
    ''' </summary>
    Private ad As String
    ''' <summary>
    ''' Directory last resolved by obtenerRutaArchivo_PerdidasEsc; kept between calls, so an empty
    ''' configured path reuses the previous value.
    ''' </summary>
    Private ae As String

    ' Rutinas generales
    'Funcion para obtener el Logaritmo natural de la función gamma
    'el cual se utiliza en la funcion BETACF
    Public Function GAMMLN(ByVal XX As Double) As Double
        ' Series approximation of the natural log of Gamma(XX) for positive XX, using six
        ' coefficients.
        Dim Cof(6) As Double
        Cof(1) = 76.18009173
        Cof(2) = -86.50532033
        Cof(3) = 24.01409822
        Cof(4) = -1.231739516
        Cof(5) = 1.20858003 * 10 ^ -3
        Cof(6) = -5.36382 * 10 ^ -6
        Dim X As Double = XX - 1
        Dim Tmp As Double = X + 5.5
        Tmp = (X + 0.5) * Math.Log(Tmp) - Tmp
        Dim Ser As Double = 1
        For j As Integer = 1 To 6
            X = X + 1
            Ser = Ser + Cof(j) / X
        Next
        ' Example: XX = 1 gives Tmp ≈ -4.6476 and Ser ≈ 41.624, and ln(2.50662827465 * 41.624) ≈
        ' 4.6476, so the result is about 0, which is ln Gamma(1).
        Return Tmp + Math.Log(2.50662827465 * Ser)
    End Function

    ''' <summary>
    ''' Regularized incomplete beta I_X(a, B); returns 1 for X &gt;= 1 and 0 for X &lt;= 0 without
    ''' looking at a or B.
    ''' </summary>
    Public Function Betai(ByVal a As Double, ByVal B As Double, ByVal X As Double) As Double
        Dim Bt As Double

        If (X >= 1) Then
            Return 1
        ElseIf (X <= 0) Then
            Return 0
        Else
            ' Bt is the prefactor X^a (1-X)^B / Beta(a, B), built in log space from GAMMLN so that
            ' large parameters do not overflow before Exp is taken.
            Bt = Math.Exp(GAMMLN(a + B) - GAMMLN(a) - GAMMLN(B) + a * Math.Log(X) + B * Math.Log(1 - X))
            ' The continued fraction converges quickly only below (a+1)/(a+B+2); above that point
            ' the symmetry I_X(a,B) = 1 - I_(1-X)(B,a) swaps the arguments. Example: a = B = 2
            ' gives a threshold of 0.5, so X = 0.7 is evaluated as 1 minus the fraction at 0.3.
            If (X < (a + 1) / (a + B + 2)) Then
                Return Bt * BETACF(a, B, X) / a
            Else
                Return 1 - Bt * BETACF(B, a, 1 - X) / B
            End If
        End If
    End Function

    ''' <summary>
    ''' Evaluates the continued fraction for Betai by advancing numerator and denominator
    ''' recurrences two terms per pass: first the even-step D, then the odd-step D.
    ''' </summary>
    Public Function BETACF(ByVal a As Double, ByVal B As Double, ByVal X As Double) As Double
        Dim AM As Double = 1
        Dim BM As Double = 1
        Dim AZ As Double = 1
        Dim QAB As Double = a + B
        Dim QAP As Double = a + 1
        Dim QAM As Double = a - 1
        Dim BZ As Double = 1 - QAB * X / QAP
        Dim M As Integer
        Dim EM As Double
        Dim TEM As Double
        Dim D As Double
        Dim AP As Double
        Dim BP As Double
        Dim APP As Double
        Dim BPP As Double
        Dim AZZ As Double
        ' At most 99 passes; if the tolerance is never met, the last estimate is returned without
        ' any signal to the caller.
        For M = 1 To 99
            EM = M
            TEM = EM + EM
            D = EM * (B - M) * X / ((QAM + TEM) * (a + TEM))
            AP = AZ + D * AM
            BP = BZ + D * BM
            D = -(a + EM) * (QAB + EM) * X / ((a + TEM) * (QAP + TEM))
            APP = AP + D * AZ
            BPP = BP + D * BZ
            AZZ = AZ
            ' Dividing by BPP and resetting BZ to 1 renormalizes the recurrences on each pass, so
            ' the partial values stay bounded.
            AM = AP / BPP
            BM = BP / BPP
            AZ = APP / BPP
            BZ = 1
            ' Stops when the absolute change between successive estimates drops below 1e-5.
            If (Math.Abs(AZ - AZZ) < (1.0E-05)) Then
                Exit For
            End If
        Next
        Return AZ
    End Function

    ''' <summary>
    ''' Right-aligns A in a field of N characters padded with leading spaces; a longer A is cut to
    ''' its first N characters. Example: A = "42" and N = 5 give Tam1 = 2, Mid writes at position 4,
    ''' and the result is "   42".
    ''' </summary>
    Public Function MiFormato(ByVal A As String, ByVal N As Integer) As String
        Dim i As Integer
        Dim Tam1 As Integer
        Dim tmp As String = ""

        If A = "" Then A = " "
        Tam1 = A.Length

        If Tam1 >= N Then
            Return (A.Substring(0, N))
        Else
            For i = 1 To N
                tmp = tmp & " "
            Next
            ' Mid is 1-based, so starting at N - Tam1 + 1 makes A end exactly at column N.
            Mid(tmp, N - Tam1 + 1) = A
            Return tmp
        End If
    End Function

    'Rutinas para el manejo de sistemas de 2 ecuaciones
    'Funcion para contruir el sistema
    Public Sub DosConc(ByVal M1 As Double, ByVal M2 As Double, ByVal M3 As Double, ByRef x1 As Double, ByRef x2 As Double, ByRef omega1 As Double, ByRef omega2 As Double)
        ' Fits two points to M1, M2, M3: x1 and x2 are the roots of a quadratic whose discriminant
        ' is det, and the weights sum to 1 with omega1*x1 + omega2*x2 = M1.
        Dim det As Double

        det = M3 ^ 2 - 6 * M3 * M2 * M1 - 3 * M2 ^ 2 * M1 ^ 2 + 4 * M1 ^ 3 * M3 + 4 * M2 ^ 3

        ' A negative discriminant means there are no real points, so all four outputs are zeroed;
        ' callers can detect this because both weights are 0.
        If det >= 0 Then
            ' The shared denominator M1^2 - M2 must not be zero; Double arithmetic would then give
            ' infinities or NaN rather than raising an exception.
            x1 = 0.5 * (-M3 + M2 * M1 + (det) ^ 0.5) / (M1 ^ 2 - M2)
            x2 = 0.5 * (-M3 + M2 * M1 - (det) ^ 0.5) / (M1 ^ 2 - M2)
            ' Equal roots collapse to a single point with full weight, which avoids the 0/0 in the
            ' weight formulas.
            If (x1 = x2) Then
                omega1 = 1
                omega2 = 0
            Else
                omega2 = (x1 - M1) / (x1 - x2)
                omega1 = -(x2 - M1) / (x1 - x2)
            End If
        Else
            x1 = 0
            x2 = 0
            omega1 = 0
            omega2 = 0
        End If
    End Sub


    'Rutina para combinar dos Variables Aleatorias usando el método de Miller y Rocke.
    Public Function CombinaMedia(ByVal N As Short, ByVal E() As Double, ByVal V() As Double, ByVal W() As Double) As ParamProb
        ' Mean = sum of W*E; variance = sum of W*V plus (sum of W*E^2 minus mean^2), the
        ' within-component spread plus the between-component spread. Arrays are read from index 1
        ' to N and index 0 is ignored. The weights are used as given, so these are mixture moments
        ' only when they sum to 1.
        Dim W2 As Short
        Dim Med As Double
        Dim Med2 As Double
        Dim Var As Double
        Dim Resp As ParamProb

        Med = 0
        Med2 = 0
        Var = 0

        For W2 = 1 To N
            Med = Med + (E(W2) * W(W2))
            Var = Var + (V(W2) * W(W2))
            Med2 = Med2 + ((E(W2) ^ 2) * W(W2))
        Next
        Resp.EP = CSng(Med)
        ' Example: E = (1, 3), V = (0, 0), W = (0.5, 0.5) give Med = 2 and Med2 = 5, so VarP = 0 +
        ' 5 - 4 = 1. Both results are narrowed to Single.
        Resp.VarP = CSng(Var + (Med2 - Med ^ 2))

        Return Resp
    End Function

    Public Function obtieneNomArch(ByVal PsRuta As String, ByRef PsNomArch As String) As Boolean
        ' Splits on the last backslash only; forward slashes are not recognized. Example:
        ' "C:\dir\a.txt" gives posicion 7 and PsNomArch "a.txt". With no backslash the result is
        ' False with an empty name; a path ending in a backslash gives True with an empty name.
        Dim posicion As Integer

        PsRuta = Trim(PsRuta)
        posicion = PsRuta.LastIndexOf("\") + 1

        If Not (posicion > 0) Then
            PsNomArch = ""
            Return False
        Else
            PsNomArch = PsRuta.Substring(posicion, PsRuta.Length - posicion)
            Return True
        End If
    End Function

    Public Function cancelarEvaluacion() As Boolean
        ' Creates a claseLocaliza only to call CierraLocaliza on it, then drops the reference.
        Dim localizaPost As New claseLocaliza
        localizaPost.CierraLocaliza()

        localizaPost = Nothing
    End Function

    Public Function clkUnob(ByVal strN As String) As String
        ' Any runtime error jumps to L0 at the end, so the function returns Nothing instead of
        ' throwing; an empty or Nothing input also returns Nothing.
        On Error GoTo L0
        If Not (Len(strN) > 0) Then
            Return Nothing
        End If

        Dim desplazamiento As Integer
        Dim caracteres() As Char = strN.ToCharArray()
        Dim ultimo As Integer = UBound(caracteres, 1)
        ' Each character is shifted by an offset that starts at 3 and changes after every
        ' character, so equal input characters map differently depending on position.
        desplazamiento = 3
        Dim i As Integer
        Dim codigo As Integer

        For i = 0 To ultimo
            codigo = AscW(caracteres(i)) + desplazamiento
            ' Wraps the shifted code into the range 33 to 126 in steps of 93. Example: 'A' (65)
            ' with offset 3 becomes 68, 'D'.
            Do While codigo > 126
                codigo = codigo - 93
            Loop
            Do While codigo < 33
                codigo = codigo + 93
            Loop
            ' The next offset is 3d - 30, brought into 0..255 in steps of 255: 3 becomes -21 and
            ' then 234; 234 becomes 672 and then 162.
            desplazamiento = desplazamiento * 3 - 30
            Do While desplazamiento > 255
                desplazamiento = desplazamiento - 255
            Loop
            Do While desplazamiento < 0
                desplazamiento = desplazamiento + 255
            Loop
            caracteres(i) = ChrW(codigo)
        Next

        Return New String(caracteres)
L0:
    End Function

    ''' <summary>
    ''' Set once when the module initializes; each Path.GetTempFileName call creates an empty file
    ''' in the temp folder. ernftse keeps the full path, while the next four fields keep only the
    ''' file name.
    ''' </summary>
    Dim ernftse As String = Path.GetTempFileName()
    Dim ERNFTSR As String = Path.GetFileName(Path.GetTempFileName())
    Dim ERNFTST As String = Path.GetFileName(Path.GetTempFileName())
    Dim ERNFTSGUP as String = Path.GetFileName(Path.GetTempFileName())
    Dim ERNFTSCesion as String = Path.GetFileName(Path.GetTempFileName())
    ''' <summary>
    ''' Path cache indexed by xTipoArch codes; entries 2, 3, 4, 10 and 11 are used, and they persist
    ''' for the life of the process.
    ''' </summary>
    Private nombresArchivos(11) As String

    Public Function obtenerRutaArchivo(ByVal xTipoArch As Integer, Optional ByVal NombreSinTruncar As Boolean = False) As String
        Dim xArchivoResultados As String
        Dim xArchivoTemblores As String
        Dim xArchivoResultadosGUP As String
        Dim xArchivoResultadosCesion As String

        ' In automatic mode an already cached path takes precedence over both naming choices.
        If NombreSinTruncar Then
            'Archivos sin la ruta truncada
            xArchivoResultados = "ERNFTSRSinTruncar.txt"
            xArchivoTemblores = "ERNFTSTSinTruncar.txt"
            xArchivoResultadosGUP = "ERNFTSGUPSinTruncar.txt"
            xArchivoResultadosCesion = "ERNFTSCesionSinTruncar.txt"
        Else
            'Archivos con la ruta truncada
            xArchivoResultados = ERNFTSR
            xArchivoTemblores = ERNFTST
            xArchivoResultadosGUP = ERNFTSGUP
            xArchivoResultadosCesion = ERNFTSCesion
        End If

        Dim strTempRuta As String = ""
        ' Called for every type code, including codes that ignore it, so in automatic mode ad is
        ' refreshed from the analysis ResultsPath on each call.
        Dim ruta As String = obtenerRutaArchivo_SQM()

        Select Case xTipoArch
            Case 2 'exposicion
                If (bArchivoSQM = False) Then
                    ' Because ernftse is already a full path, Path.Combine returns it unchanged;
                    ' outside automatic mode the exposure file is the temp file created at
                    ' start-up.
                    strTempRuta = System.IO.Path.Combine(System.IO.Path.GetTempPath(), ernftse)
                Else
                    strTempRuta = System.IO.Path.Combine(ruta, ernftse)
                    ' In automatic mode, the first request creates a fresh temp file and caches
                    ' it, and later requests return that same path. Otherwise the cache is
                    ' overwritten with the directory-based path on each call. Cases 3, 4, 10 and
                    ' 11 follow the same scheme.
                    If (String.IsNullOrEmpty(nombresArchivos(2)) And VersionSistemaAutomatico) Then
                        nombresArchivos(2) = System.IO.Path.GetTempFileName()
                        strTempRuta = nombresArchivos(2)
                    Else
                        If Not VersionSistemaAutomatico Then nombresArchivos(2) = System.IO.Path.Combine(ruta, ernftse)
                        strTempRuta = nombresArchivos(2)
                    End If
                End If
            Case 4 'resultados
                If (bArchivoSQM = False) Then
                    strTempRuta = System.IO.Path.Combine(System.IO.Path.GetTempPath(), xArchivoResultados)
                Else
                    strTempRuta = System.IO.Path.Combine(ruta, xArchivoResultados)
                    If (String.IsNullOrEmpty(nombresArchivos(4)) And VersionSistemaAutomatico) Then
                        nombresArchivos(4) = System.IO.Path.GetTempFileName()
                        strTempRuta = nombresArchivos(4)
                    Else
                        If Not VersionSistemaAutomatico Then nombresArchivos(4) = System.IO.Path.Combine(ruta, xArchivoResultados)
                        strTempRuta = nombresArchivos(4)
                    End If
                End If
            Case 3 'temblores
                If (bArchivoSQM = False) Then
                    strTempRuta = System.IO.Path.Combine(System.IO.Path.GetTempPath(), xArchivoTemblores)
                Else
                    strTempRuta = System.IO.Path.Combine(ruta, xArchivoTemblores)
                    If (String.IsNullOrEmpty(nombresArchivos(3)) And VersionSistemaAutomatico) Then
                        nombresArchivos(3) = System.IO.Path.GetTempFileName()
                        strTempRuta = nombresArchivos(3)
                    Else
                        If Not VersionSistemaAutomatico Then nombresArchivos(3) = strTempRuta
                        strTempRuta = nombresArchivos(3)
                    End If
                End If
            ' Codes 1 and 5 to 9 return configured paths directly, without the cache; an unknown
            ' code returns an empty string.
            Case 7 'camino web
                strTempRuta = RutaArchivosSQM
            Case 1 'ERRORES
                strTempRuta = RutaArchivoErrores
            Case 5 'Tablas CNSF
                strTempRuta = RutaArchivoTablaCNSF
            Case 6 'Resultados de Ubicacion
                strTempRuta = RutaArchivoResultadosUbicacion
            Case 8 'REPORTEADOR
                strTempRuta = RutaArchivoReporteador
            Case 9 'Ruta general
                strTempRuta = GenerarRutaGeneral()
            Case 10 'Resultados GUP
                If (bArchivoSQM = False) Then
                    strTempRuta = System.IO.Path.Combine(System.IO.Path.GetTempPath(), xArchivoResultadosGUP)
                Else
                    strTempRuta = System.IO.Path.Combine(ruta, xArchivoResultadosGUP)
                    If (String.IsNullOrEmpty(nombresArchivos(10)) And VersionSistemaAutomatico) Then
                        nombresArchivos(10) = System.IO.Path.GetTempFileName()
                        strTempRuta = nombresArchivos(10)
                    Else
                        If Not VersionSistemaAutomatico Then nombresArchivos(10) = strTempRuta
                        strTempRuta = nombresArchivos(10)
                    End If
                End If
            Case 11 'Resultados CESION DE RIESGOS
                If (bArchivoSQM = False) Then
                    strTempRuta = System.IO.Path.Combine(System.IO.Path.GetTempPath(), xArchivoResultadosCesion)
                Else
                    strTempRuta = System.IO.Path.Combine(ruta, xArchivoResultadosCesion)
                    If (String.IsNullOrEmpty(nombresArchivos(11)) And VersionSistemaAutomatico) Then
                        nombresArchivos(11) = System.IO.Path.GetTempFileName()
                        strTempRuta = nombresArchivos(11)
                    Else
                        If Not VersionSistemaAutomatico Then nombresArchivos(11) = strTempRuta
                        strTempRuta = nombresArchivos(11)
                    End If
                End If
        End Select

        Return strTempRuta
    End Function

    ''' <summary>
    ''' reset clears ad and returns "" without resolving anything. In automatic mode the analysis
    ''' ResultsPath replaces ad before the existence check.
    ''' </summary>
    Public Function obtenerRutaArchivo_SQM(Optional reset As Boolean = False) As String
        If (reset) Then
            ad = ""
            Return ""
        Else
            If (VersionSistemaAutomatico) Then
                ad = Program._analysis.ResultsPath
            End If

            ' An existing cached directory is returned as is. Otherwise the folder of
            ' RutaArchivosSQM is taken whether or not it exists, so the result can be a
            ' nonexistent directory, an empty string or Nothing.
            If (System.IO.Directory.Exists(ad)) Then
                Return ad
            Else
                Dim strRuta As String
                strRuta = RutaArchivosSQM
                If (Not strRuta Is Nothing AndAlso strRuta.Length > 0) Then
                    strRuta = Path.GetDirectoryName(strRuta)
                    If (System.IO.Directory.Exists(strRuta)) Then
                        ad = strRuta
                    Else
                        ad = strRuta
                    End If
                End If
                If (ad Is Nothing) Then
                    ad = strRuta
                End If
                Return ad
            End If
        End If
    End Function

    ''' <summary>
    ''' Uses RutaArchivosPerdidaESc when it is an existing directory and GenerarRutaGeneral() when
    ''' it is not. If the configured path is empty, the previous result is reused, and
    ''' GenerarRutaGeneral() is used only when nothing has been stored yet.
    ''' </summary>
    Public Function obtenerRutaArchivo_PerdidasEsc(Optional reset As Boolean = False) As String
        Dim strRuta As String

        strRuta = RutaArchivosPerdidaESc

        If (Not strRuta Is Nothing AndAlso strRuta.Length > 0) Then
            If (System.IO.Directory.Exists(strRuta)) Then
                ae = strRuta
            Else
                ae = GenerarRutaGeneral()
            End If
        End If

        If (ae Is Nothing) Then
            ae = GenerarRutaGeneral()
        End If

        Return ae
    End Function


    ''' <summary>
    ''' Renames sOrigen to sDestino inside the source file's own directory; a rooted sDestino makes
    ''' Path.Combine return it unchanged, so the file moves there instead. A missing source or an
    ''' empty destination returns silently, and all exceptions are swallowed, so callers must check
    ''' the files to know whether the move happened.
    ''' </summary>
    Public Sub renombarArchivoSeguro(ByVal sOrigen As String, ByVal sDestino As String)

        Try
            Dim sDirectorio As String
            Dim sArchDestino As String

            If Not File.Exists(sOrigen) Then
                Exit Sub
            End If

            If (sDestino Is Nothing) Then
                Exit Sub
            End If

            If sDestino.Length <= 0 Then
                Exit Sub
            End If

            sDirectorio = Path.GetDirectoryName(sOrigen)
            sArchDestino = Path.Combine(sDirectorio, sDestino)

            ' File.Move raises an error when the destination exists, hence the delete first. The
            ' two steps are not atomic, so a failure after the delete leaves only the source.
            If File.Exists(sArchDestino) Then
                'Borramos el archivo destino
                File.Delete(sArchDestino)
            End If

            File.Move(sOrigen, sArchDestino)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Maps hazard codes 1 to 6 to names from the Multilenguaje resources. Any other code, or an
    ''' exception during the lookup, gives the Peligro label followed by the number; for example, 9
    ''' gives that label plus ": 9".
    ''' </summary>
    Public Function ObtieneNombrePeligro(NumPeligro As Integer) As String
        Try
            Select Case NumPeligro
                Case 1
                    Return My.Resources.Multilenguaje.Marea
                Case 2
                    Return My.Resources.Multilenguaje.Viento
                Case 3
                    Return My.Resources.Multilenguaje.Tsunami
                Case 4
                    Return My.Resources.Multilenguaje.Granizo
                Case 5
                    Return My.Resources.Multilenguaje.Inundacion
                Case 6
                    Return My.Resources.Multilenguaje.Huracan
                Case Else
                    Return My.Resources.Multilenguaje.Peligro + ": " + CStr(NumPeligro)
            End Select
        Catch ex As System.Exception

        End Try

        Return My.Resources.Multilenguaje.Peligro + ": " + CStr(NumPeligro)
    End Function

End Module
