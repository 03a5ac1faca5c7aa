' Implements a ground-motion attenuation model whose medians come from a text table file. The file
' holds grids of log-acceleration over magnitude and log-distance, one grid per period.
' LeeTablaAtenuacion parses the file into the instance fields and is reached from Validate, and
' getAcceleration relies on those fields being filled. For a query, getAcceleration gets from the
' base class the two tabulated periods around the requested one. SacaAceleracion bilinearly
' interpolates each of those grids at the event's magnitude and distance, and the base class
' blends the two results. The median is then scaled by a period-dependent curve shared by all
' instances and by a units coefficient, and truncated at an interpolated maximum.
Imports Crisis2008.NewAttenuation.AttenuationClasses
Imports Crisis2008.NewAttenuation.AttenuationInterfaces
Imports Crisis2008.NewAttenuation.Parameters
Imports Crisis2008.Enumeraciones
Imports Crisis2008.NewAttenuation.DimensionClasses
Imports System.Drawing
<Serializable()> Public Class TableDFNormal
    Inherits BaseAttenuation
    Implements IAttenuationModel
    ''' <summary>
    ''' Distance measure passed to the hypocenter's GetDistance. It is set from the optional fourth
    ''' token of the distance line and stays epicentral otherwise.
    ''' </summary>
    Private mvarTipoDis As Enumeraciones.TipoDistancia = Enumeraciones.TipoDistancia.Epicentral
    Private mvarMagMin As Double
    ''' <summary>
    ''' Magnitude step, computed as (last magnitude - first magnitude) / (count - 1).
    ''' </summary>
    Private mvarDMag As Double
    Private mvarNMag As Integer
    ''' <summary>
    ''' Distance axis fields hold natural logs: ln of the first distance, then the log step and the
    ''' count. For example, 10 to 1000 with 3 points gives a step of ln(100)/2 ≈ 2.303, so the nodes
    ''' are 10, 100 and 1000.
    ''' </summary>
    Private mvarRMin As Double
    Private mvarDr As Double
    Private mvarNr As Integer
    ''' <summary>
    ''' One grid per period, starting at index 1. Value(magnitude index, distance index) holds ln
    ''' acceleration, and row 0 and column 0 are not filled.
    ''' </summary>
    Private mvarAcel() As Tabla2d
    ''' <summary>
    ''' Sigma per period. Value(0,0) is the constant sigma from the period line. When that constant
    ''' is zero or negative, Value(n,0) holds the sigma for magnitude n.
    ''' </summary>
    Private mvarSla() As Tabla2d
    ''' <summary>
    ''' Per-period coefficient multiplied by |depth| and added to the log median; it is 0 when the
    ''' period line omits it.
    ''' </summary>
    Private mvarCoefH() As Double
    ''' <summary>
    ''' Per-period maximum passed to Trunca; it is 0 when the period line omits it.
    ''' </summary>
    Private mvarWAmax() As Double
    Private mvarResDis As RandomFunctions.TipoDistribucion = RandomFunctions.TipoDistribucion.LogNormal
    Private mvarDescription As String = "Not available"
    Private mvarUnits As String = "Not available"
    Private mvarDimension As Dimensione = New Acceleration
    ''' <summary>
    ''' Site-effect curve built once by the shared constructor and used by every instance.
    ''' getAcceleration multiplies the median by its value at the requested period.
    ''' </summary>
    Private Shared mvarSiteEffects As MiniGraph.Curva

    Shared Sub New()
        ' The arrays have 42 elements but only indices 1 to 41 are assigned, so element 0 keeps
        ' its default of zero.
        Dim a(41) As Double
        Dim p(41) As Double

        a(1) = 0.0
        p(1) = 2.11135518816432

        a(2) = 0.132245
        p(2) = 2.37888423818011

        a(3) = 0.25449
        p(3) = 2.62775070392934

        a(4) = 0.376735
        p(4) = 2.38052338710408

        a(5) = 0.49898
        p(5) = 2.43519728167889

        a(6) = 0.621224
        p(6) = 2.43715417630849

        a(7) = 0.743469
        p(7) = 2.51606254031354

        a(8) = 0.865714
        p(8) = 2.80306085586279

        a(9) = 0.987959
        p(9) = 2.68963582783247

        a(10) = 1.1102
        p(10) = 2.34165787125518

        a(11) = 1.23245
        p(11) = 2.05595311238711

        a(12) = 1.35469
        p(12) = 1.96515558760658

        a(13) = 1.47694
        p(13) = 2.08166420610115

        a(14) = 1.59918
        p(14) = 2.15632882401923

        a(15) = 1.72143
        p(15) = 2.03809893932496

        a(16) = 1.84367
        p(16) = 2.18270774831977

        a(17) = 1.96592
        p(17) = 2.13505715331904

        a(18) = 2.08816
        p(18) = 2.18549765506341

        a(19) = 2.21041
        p(19) = 2.03947795085098

        a(20) = 2.33265
        p(20) = 1.80330949393363

        a(21) = 2.4549
        p(21) = 1.65170554212411

        a(22) = 2.57714
        p(22) = 1.65427565796006

        a(23) = 2.69939
        p(23) = 1.69907364897107

        a(24) = 2.82163
        p(24) = 1.84656707821585

        a(25) = 2.94388
        p(25) = 1.91790381005829

        a(26) = 3.06612
        p(26) = 1.96366236303511

        a(27) = 3.18837
        p(27) = 2.12230198068547

        a(28) = 3.31061
        p(28) = 2.212732486325

        a(29) = 3.43286
        p(29) = 2.23514989960904

        a(30) = 3.5551
        p(30) = 2.15206534428989

        a(31) = 3.67735
        p(31) = 1.9860310425201

        a(32) = 3.79959
        p(32) = 1.85836563585343

        a(33) = 3.92184
        p(33) = 1.81960998853428

        a(34) = 4.04408
        p(34) = 1.75508239327552

        a(35) = 4.16633
        p(35) = 1.71386114885288

        a(36) = 4.28857
        p(36) = 1.66633302809148

        a(37) = 4.41082
        p(37) = 1.71425263564837

        a(38) = 4.53306
        p(38) = 1.74334667903525

        a(39) = 4.65531
        p(39) = 1.70025038535649

        a(40) = 4.77755
        p(40) = 1.64231755472171

        a(41) = 5.0
        p(41) = 1.62664887578522

        mvarSiteEffects = New MiniGraph.Curva(1, Color.Azure)
        mvarSiteEffects.SetValues(a, p, 0)

    End Sub
    ''' <summary>
    ''' Registers the table-file parameter, accepting .atn and .asc files. Also removes the
    ''' inherited sigma-truncation parameter; truncation in getAcceleration uses the per-period
    ''' maxima from the table instead.
    ''' </summary>
    Public Sub New()
        Me.mvarUserName = ""
        Dim f As New ArrayList
        f.Add("*.atn")
        f.Add("*.asc")
        Dim Pf As New ParFile("Attenuation Table", "Empty", f)
        Me.mvarParameters.Add(Pf.Name, Pf)
        Me.mvarParameters.Remove(Crisis2008.NewAttenuation.AttenuationClasses.BaseAttenuation.SigmaTruncationName)
    End Sub
    ''' <summary>
    ''' Re-reads the table file on every call. Within this class, this is the only path that fills
    ''' the grids that getAcceleration reads.
    ''' </summary>
    Public Overrides Function Validate() As ArrayList
        Dim errores As ArrayList = MyBase.Validate
        Dim t As ArrayList = Me.LeeTablaAtenuacion
        Dim i As Integer
        For i = 0 To t.Count - 1
            errores.Add(t.Item(i).ToString)
        Next
        Return errores
    End Function

    Public ReadOnly Property ShortName As String Implements IAttenuationModel.ShortName
        Get
            Return "Table DF Normal"
        End Get
    End Property

    Public ReadOnly Property DistanceType As Enumeraciones.TipoDistancia Implements IAttenuationModel.DistanceType
        Get
            Return mvarTipoDis
        End Get
    End Property

    Public Function getAcceleration(Period As Double, Site As Crisis.Geometry.PointType, SiteInDegrees As Crisis.Geometry.PointType, hypocenter As Crisis2008.Hipocentro.Hypocenter) As RandomFunctions.VariableAleatoria Implements IAttenuationModel.getAcceleration
        Dim T1 As Double
        Dim T2 As Double
        Dim WAmax As Double
        Dim nT1 As Integer
        Dim nT2 As Integer
        Dim LogA1 As New RandomFunctions.VariableAleatoria(RandomFunctions.TipoDistribucion.LogNormal)
        Dim LogA2 As New RandomFunctions.VariableAleatoria(RandomFunctions.TipoDistribucion.LogNormal)
        Dim Log As New RandomFunctions.VariableAleatoria(RandomFunctions.TipoDistribucion.LogNormal)
        ' T1 and T2 are the bracketing tabulated periods; nT1 and nT2 are their indices into the
        ' per-period arrays.
        Me.SacaPeriodosInterpolacion(Period, T1, T2, nT1, nT2)
        LogA1 = Me.SacaAceleracion(nT1, Site, hypocenter)
        LogA2 = Me.SacaAceleracion(nT2, Site, hypocenter)
        Log = Me.InterExtraPolate(Period, LogA1, T1, LogA2, T2)
        ' The site factor is applied after blending over period, so it uses the requested period
        ' rather than the tabulated ones.
        Log.Central = Log.Central * mvarSiteEffects.GetY(Period)
        Log.Tipo = RandomFunctions.TipoDistribucion.LogNormal
        Log.Central = Log.Central / Me.Parameter("Units coefficient").Value
        ' Equal bracketing periods would make the linear formula divide by zero. Otherwise, with
        ' T1=0.5 (max 2), T2=1.0 (max 4) and Period 0.75, WAmax = 2 + 0.25*2/0.5 = 3.
        If T1 = T2 Then
            WAmax = mvarWAmax(nT1)
        Else
            WAmax = mvarWAmax(nT1) + (Period - T1) * (mvarWAmax(nT2) - mvarWAmax(nT1)) / (T2 - T1)
        End If
        Return MyBase.Trunca(Log, WAmax)

    End Function

    Public ReadOnly Property MinimumValidDistance As Double Implements IAttenuationModel.MinimumValidDistance
        Get
            ' The minimum distance is stored as a log, so Exp restores the distance.
            Return Math.Exp(mvarRMin)
        End Get
    End Property

    Public ReadOnly Property MaximumValidDistance As Double Implements IAttenuationModel.MaximumValidDistance
        Get
            ' Last distance node; with the example axis, exp(ln 10 + 2*2.303) = 1000.
            Return Math.Exp(mvarRMin + (mvarNr - 1) * mvarDr)
        End Get
    End Property

    Public ReadOnly Property MaximumValidMagnitude As Double Implements IAttenuationModel.MaximumValidMagnitude
        Get
            ' Last magnitude node; for example, 4 + (5-1)*1 = 8.
            Return mvarMagMin + (mvarNMag - 1) * mvarDMag
        End Get
    End Property

    Public ReadOnly Property MinimumValidMagnitude As Double Implements IAttenuationModel.MinimumValidMagnitude
        Get
            Return mvarMagMin
        End Get
    End Property

    Public ReadOnly Property OriginalUnits As String Implements IAttenuationModel.OriginalUnits
        Get
            Return mvarUnits
        End Get
    End Property

    Public ReadOnly Property BriefDescription As String Implements IAttenuationModel.BriefDescription
        Get
            Return mvarDescription & " Includs site efects for ATProf"
        End Get
    End Property

    Public ReadOnly Property ResidualDistribution As RandomFunctions.TipoDistribucion Implements IAttenuationModel.ResidualDistribution
        Get
            Return mvarResDis
        End Get
    End Property
    ''' <summary>
    ''' Wraps a 2-D array so that the per-period arrays of grids can be grown with ReDim Preserve
    ''' one period at a time.
    ''' </summary>
    <Serializable()> Private Structure Tabla2d
        Dim Value(,) As Double
    End Structure

    Public ReadOnly Property PhysicalDimension As Dimensione Implements IAttenuationModel.PhysicalDimension
        Get
            Return mvarDimension
        End Get
    End Property

    ''' <summary>
    ''' Expected layout: optional "#:key:value" header lines, then a magnitude line, then a distance
    ''' line. After that come repeated period blocks, each a period line followed by the grid values
    ''' and optional sigmas. Problems are returned as messages rather than thrown.
    ''' </summary>
    Public Function LeeTablaAtenuacion() As ArrayList
        Dim Errores As New ArrayList
        Dim FileName As String = Me.Parameter("Attenuation Table").Value
        Dim fic As Integer = FreeFile()
        Try
            Dim Ta As String
            Dim T3(100) As String
            Dim NumT As Integer

            Dim i1 As Double
            Dim i2 As Double
            Dim l As String
            Dim Elementos() As String
            Dim Linea As String
            Dim n As Integer
            Dim n1 As Integer
            Dim n2 As Integer
            ' A blank name or a missing file returns an error before anything is opened or parsed.
            If FileName = "" Then
                Errores.Add("Blank file for attenuation model")
                FileClose(fic)
                Return Errores
            End If
            If Not My.Computer.FileSystem.FileExists(FileName) Then
                Errores.Add("File " & FileName & " does not exist")
                FileClose(fic)
                Return Errores
            End If
            FileOpen(fic, FileName, OpenMode.Input)
            ' Blank lines are skipped. The first non-blank line whose first ':' field is not "#"
            ' ends the loop and stays in l as the magnitude line.
            Do
                l = LineInput(fic)
                If Not l.Trim = "" Then
                    Elementos = l.Split(":"c)
                    If Elementos(0).Trim = "#" Then
                        Select Case UCase(Elementos(1).Trim)
                            Case "DESCRIPTION"
                                mvarDescription = Elementos(2).Trim
                            Case "UNITS"
                                mvarUnits = Elementos(2).Trim
                            Case "DISTRIBUTION"
                                ' The numeric code in the file is stored directly as the residual
                                ' distribution type.
                                mvarResDis = CInt(Elementos(2).Trim)
                            Case "DIMENSION"
                                ' An unknown dimension name is reported, and the previous
                                ' dimension is kept.
                                Dim d As Dimensione = DimensionClassFactory.getDimension(Elementos(2).Trim)
                                If d Is Nothing Then
                                    Errores.Add(Elementos(2).Trim & " is not a valid dimension for the intensities of GM models")
                                Else
                                    mvarDimension = d
                                End If
                        End Select
                    Else
                        Exit Do
                    End If
                End If
            Loop

            ' The magnitude line is read from T3(1) onward as first magnitude, last magnitude and
            ' count, with NumT as the token count.
            NumT = Crisis2008.Text.Text.Descifra(l, T3)
            ' leemos parametros de que depende la amp media
            mvarMagMin = Val(T3(1))
            i1 = Val(T3(2))
            mvarNMag = CInt(T3(3))
            ' Example: magnitudes 4 to 8 with a count of 5 give a step of 1.
            mvarDMag = (i1 - mvarMagMin) / (mvarNMag - 1)
            If mvarNMag < 2 Then Errores.Add("Wrong number of magnitudes in attenuation model " & FileName & ". Number of magnitudes must be equal or greater than 2")
            Ta = LineInput(fic)
            NumT = Crisis2008.Text.Text.Descifra(Ta, T3)
            mvarRMin = Val(T3(1))
            i2 = Val(T3(2))
            mvarNr = CInt(T3(3))

            ' A distance-type code is honoured only when the line has exactly four tokens. Codes
            ' outside 0 to 4 leave the current type unchanged.
            If NumT = 4 Then
                Select Case CInt(T3(4))
                    Case 0, 1
                        mvarTipoDis = Enumeraciones.TipoDistancia.Epicentral
                    Case 2
                        mvarTipoDis = Enumeraciones.TipoDistancia.Joyner_Boore
                    Case 3
                        mvarTipoDis = Enumeraciones.TipoDistancia.HipocentralFallas
                    Case 4
                        mvarTipoDis = Enumeraciones.TipoDistancia.Logartmica
                End Select
            Else
                mvarTipoDis = Enumeraciones.TipoDistancia.Epicentral
            End If

            ' Converting to logs makes the grid uniform in ln distance, which SacaAceleracion
            ' relies on when it locates cells.
            mvarRMin = Math.Log(mvarRMin)
            i2 = Math.Log(i2)
            mvarDr = (i2 - mvarRMin) / (mvarNr - 1)
            If mvarNr < 2 Then Errores.Add("Wrong number of distances in attenuation model " & FileName & ". Number of distances must be greater or equal than 2")
            ' Each pass reads one period block until end of file. The arrays grow by one per pass,
            ' so n2 ends as the number of periods.
            ReDim mvarAcel(0)
            n2 = 0
            Do
                n2 = n2 + 1
                ReDim Preserve mvarAcel(n2)
                ReDim mvarAcel(n2).Value(mvarNMag, mvarNr)
                ReDim Preserve mvarSla(n2)
                ReDim mvarSla(n2).Value(mvarNMag, 0)
                ReDim Preserve mvarPeriodo(n2)
                ReDim Preserve mvarCoefH(n2)
                ReDim Preserve mvarWAmax(n2)
                ' leemos matrices de amplificacion y desviaciones tipicas
                Linea = LineInput(fic)
                NumT = Crisis2008.Text.Text.Descifra(Linea, T3)
                mvarPeriodo(n2) = Val(T3(1))  ' Periodos de cada matriz 
                mvarSla(n2).Value(0, 0) = Val(T3(2)) '  Dispersion constante(si es negativa se toma el valor de las tablas)
                If NumT >= 3 Then  ' Valor maximo de la aceleracion 
                    mvarWAmax(n2) = Val(T3(3))
                Else
                    mvarWAmax(n2) = 0.0
                End If
                If NumT >= 4 Then
                    mvarCoefH(n2) = Val(T3(4))
                Else
                    mvarCoefH(n2) = 0.0
                End If

                ' Values are read one magnitude row at a time, with Nr distances per row, and
                ' stored as natural logs.
                For n1 = 1 To mvarNMag
                    For n = 1 To mvarNr
                        Input(fic, i1)
                        If i1 <= 0 Then
                            ' A zero or negative entry is recorded as an error, and loading continues.
                            Errores.Add("Null acceleration value found for element " & n2 & "," & n1 & "," & n & "in file " & FileName)
                            mvarAcel(n2).Value(n1, n) = Math.Log(10 ^ -20)
                        Else
                            mvarAcel(n2).Value(n1, n) = Math.Log(i1)
                        End If
                    Next
                Next

                ' Per-magnitude sigmas follow the grid only when the constant sigma on the period
                ' line is zero or negative.
                If mvarSla(n2).Value(0, 0) <= 0 Then
                    For n1 = 1 To mvarNMag
                        Input(fic, mvarSla(n2).Value(n1, 0))
                        If mvarSla(n2).Value(n1, 0) <= 0 Then Errores.Add("Negative sigma value found in element " & n2 & "," & n1 & " of file " & FileName)
                    Next
                End If

            Loop Until EOF(fic)
            FileClose(fic)
            ' The table is marked unchanged only after a complete read.
            mvarHasChanged = False
            Return Errores
        Catch ex As Exception
            ' Any I/O or parse exception ends loading, and fields filled before the failure keep
            ' their partly read values.
            Errores.Add(ex.Message & "  " & FileName)
            FileClose(fic)
            Return Errores
        End Try

    End Function

    ''' <summary>
    ''' Returns a lognormal variable for period index IT. The median is interpolated bilinearly in
    ''' magnitude and ln distance over the grid, plus the depth term.
    ''' </summary>
    Private Function SacaAceleracion(ByVal IT As Integer, ByVal Sitio As Crisis.Geometry.PointType, ByVal Foco As Crisis2008.Hipocentro.Hypocenter) As RandomFunctions.VariableAleatoria
        Dim Aceleracion As New RandomFunctions.VariableAleatoria(RandomFunctions.TipoDistribucion.LogNormal)
        Dim logr As Double
        Dim r As Double
        Dim m As Double
        Dim logr1 As Double
        Dim m1 As Double
        Dim NR As Integer
        Dim NM As Integer
        Dim W1 As Double, W2 As Double, W3 As Double
        r = Foco.GetDistance(Sitio, Me.mvarTipoDis)
        Dim Prof As Double = Foco.GetProf(Sitio)
        m = Foco.Magnitud
        'determinamos los valores de las magnitudes
        If r < Math.Exp(mvarRMin) Then
            Dim a1 As Double
            a1 = Math.Exp(mvarRMin)
            r = a1
        End If

        ' Example: m=5.5 on an axis from 4 with step 1 gives NM = Int(1.5)+1 = 2, m1 = 5 and W1 =
        ' 0.5. Clamping to NMag-1 keeps NM+1 in range, so m=9 on an axis ending at 8 uses NM=4
        ' with W1=2, a linear extrapolation.
        NM = Int((m - mvarMagMin) / mvarDMag) + 1
        NM = Math.Max(NM, 1)
        NM = Math.Min(NM, mvarNMag - 1)
        ' y de las distancias 
        logr = Math.Log(r)
        ' Example: r=50 on the 10-to-1000 axis gives (3.912-2.303)/2.303 ≈ 0.70, so NR=1,
        ' logr1=2.303 and W2 ≈ 0.70.
        NR = Int((logr - mvarRMin) / mvarDr) + 1
        NR = Math.Max(NR, 1)
        NR = Math.Min(NR, mvarNr - 1)
        ' Estimacion de la aceleracion
        logr1 = mvarRMin + (NR - 1) * mvarDr
        m1 = mvarMagMin + (NM - 1) * mvarDMag
        W1 = (m - m1) / mvarDMag
        W2 = (logr - logr1) / mvarDr
        Dim terminoProfundidad As Double

        ' Weights the four corners of the cell in log space; the weights sum to 1 for any W1 and
        ' W2.
        W3 = (1 - W1) * (1 - W2) * Me.mvarAcel(IT).Value(NM, NR) + W1 * (1 - W2) * Me.mvarAcel(IT).Value(NM + 1, NR) + W1 * (W2) * Me.mvarAcel(IT).Value(NM + 1, NR + 1) + (1 - W1) * (W2) * Me.mvarAcel(IT).Value(NM, NR + 1)

        ' The depth term adds CoefH*|depth| to the log, which multiplies the median by
        ' exp(CoefH*|depth|).
        terminoProfundidad = Me.mvarCoefH(IT) * Math.Abs(Prof)

        W3 = W3 + terminoProfundidad
        ' Converts the log value back to an acceleration median.
        Aceleracion.Central = Math.Exp(W3)
        If mvarSla(IT).Value(0, 0) > 0 Then
            Aceleracion.Dispersion = mvarSla(IT).Value(0, 0)
        Else
            ' With no constant sigma, the dispersion is interpolated only along magnitude, reusing
            ' W1.
            Aceleracion.Dispersion = (1 - W1) * mvarSla(IT).Value(NM, 0) + W1 * mvarSla(IT).Value(NM + 1, 0)
        End If

        Aceleracion.Tipo = RandomFunctions.TipoDistribucion.LogNormal
        Return Aceleracion
    End Function
End Class
