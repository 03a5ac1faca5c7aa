' Reads a tabulated ground-motion model from a text file and evaluates it for a site and
' hypocenter, scaling the result by a fixed period-dependent site-effect curve. LeeTablaAtenuacion
' fills per-period tables of log acceleration on a grid of magnitude and log distance. Alongside
' them it stores sigmas, truncation values and depth coefficients. Validate calls
' LeeTablaAtenuacion, which is the only code here that fills the tables, so it must run before any
' evaluation. getAcceleration takes the two periods bracketing the requested one and gets a
' lognormal value for each from SacaAceleracion, then blends them by period, applies the site
' factor and units coefficient, and truncates. The site-effect curve is built once by the shared
' constructor and is shared by every instance.
Imports System.Math
Imports Crisis.Geometry
Imports WELTEZO.RandomFunctions

Imports Crisis2008.Enumeraciones
Imports Crisis2008.Hipocentro
Imports Crisis2008.NewAttenuation.AttenuationInterfaces
Imports Crisis2008.NewAttenuation.AttenuationClasses
Imports Crisis2008.NewAttenuation.Parameters
Imports Crisis2008.NewAttenuation.SeismicHazardParameters
Imports WELTEZO.MiniGraph
Imports Crisis2008.Text
Imports Crisis2008.NewAttenuation.DimensionClasses
Imports System.Drawing

''' <summary>
''' Table-driven attenuation model whose grids, sigmas and per-period coefficients all come from the
''' file named by the "Attenuation Table" parameter.
''' </summary>
<Serializable> _
Public Class TableDFSubduccion
    Inherits BaseAttenuation
    Implements IAttenuationModel

    ' La idea principal de este modelo es poder generar nuevas tablas con otros niveles de suelo 
    ' ya que la presentada inicialmente corresponde a suelo tipo A

    Private mvarTipoDis As Enumeraciones.TipoDistancia = Enumeraciones.TipoDistancia.Jb
    ''' <summary>
    ''' Magnitude grid: first value, step and point count; the step is derived from the file's
    ''' minimum, maximum and count.
    ''' </summary>
    Private mvarMagMin, mvarDMag As Double, mvarNMag As Integer
    ''' <summary>
    ''' Distance grid kept in natural-log units: mvarRMin is ln(Dmin) and mvarDr is the step in
    ''' ln(distance).
    ''' </summary>
    Private mvarRMin, mvarDr As Double, mvarNr As Integer
    ''' <summary>
    ''' Per-period arrays are filled from index 1 upward, so element 0 is never read by
    ''' SacaAceleracion.
    ''' </summary>
    Private mvarAcel() As Tabla2d, mvarSla() As Tabla2d, mvarCoefH() As Double
    ''' <summary>
    ''' Truncation value per period, read as the optional third field of each period line (0 when
    ''' absent).
    ''' </summary>
    Private mvarWAmax() As Double
    Private mvarResDis As TipoDistribucion = TipoDistribucion.LogNormal

    ''' <summary>
    ''' Shared, so one curve serves all instances; it is set only in the shared constructor.
    ''' </summary>
    Private Shared mvarSiteEffects As Curva
    Private mvarDescription As String = "Not available"
    Private mvarUnits As String = "Not available"
    Private mvarDimension As Dimensione = New Acceleration


    ''' <summary>
    ''' Registers the table-file parameter and drops the inherited sigma-truncation parameter;
    ''' truncation here comes from the per-period values read from the table.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mvarUserName = ""

        Dim list As New ArrayList
        list.Add("*.atn") : list.Add("*.asc")
        Dim par As New ParFile("Attenuation Table", "Empty", list)
        mvarParameters.Add(par.Name, par)

        MyBase.mvarParameters.Remove(SigmaTruncationName)

    End Sub

    ''' <summary>
    ''' Base validation messages come first, then any messages from reading the table file; reading
    ''' the file is what loads the model.
    ''' </summary>
    Public Overrides Function Validate() As System.Collections.ArrayList
        Dim val As ArrayList = MyBase.Validate()

        Dim valres As ArrayList = Me.LeeTablaAtenuacion

        For i As Integer = 0 To valres.Count - 1
            val.Add(valres(i).ToString)
        Next

        Return val
    End Function

    Public ReadOnly Property ShortName As String _
                                      Implements IAttenuationModel.ShortName
        Get
            Return "Table DF Subduction"
        End Get
    End Property

    Public ReadOnly Property DistanceType() As Enumeraciones.TipoDistancia _
                                                   Implements IAttenuationModel.DistanceType
        Get
            Return mvarTipoDis
        End Get
    End Property

    Public Overloads Function getAcceleration(ByVal Period As Double, _
                                     ByVal Site As Crisis.Geometry.PointType, _
                                     ByVal SiteInDegrees As Crisis.Geometry.PointType, _
                                     ByVal hypocenter As Crisis2008.Hipocentro.Hypocenter) As RandomFunctions.VariableAleatoria Implements IAttenuationModel.getAcceleration

        Dim t1, t2, tr, w1, w2 As Double
        Dim I1, I2 As Integer

        Dim med1 As New VariableAleatoria(TipoDistribucion.LogNormal)
        Dim med2 As New VariableAleatoria(TipoDistribucion.LogNormal)
        Dim medtr As New VariableAleatoria(TipoDistribucion.LogNormal)

        ' Finds the bracketing periods t1 and t2 and their table indices I1 and I2, which index
        ' every per-period array.
        Call SacaPeriodosInterpolacion(Period, t1, t2, I1, I2)
        med1 = SacaAceleracion(I1, Site, hypocenter)
        med2 = SacaAceleracion(I2, Site, hypocenter)
        medtr = InterExtraPolate(Period, med1, t1, med2, t2)
        ' Site factor taken from the shared curve at the requested period, not at either table
        ' period.
        medtr.Central = medtr.Central * mvarSiteEffects.GetY(Period)
        medtr.Tipo = TipoDistribucion.LogNormal
        medtr.Central = medtr.Central / CType(Parameter("Units coefficient").Value, Double)
       
        ' Truncation is linear in period between the two table values, e.g. t1=0.1 (3.0) and
        ' t2=0.2 (4.0) at period 0.15 gives 3.5; equal periods use I1 directly, avoiding a zero
        ' divisor.
        If t1 = t2 Then
            tr = mvarWAmax(I1)
        Else
            tr = mvarWAmax(I1) + (Period - t1) * (mvarWAmax(I2) - mvarWAmax(I1)) / (t2 - t1)
        End If
        Return Trunca(medtr, tr)

    End Function

    Public ReadOnly Property MinimumValidDistance() As Double Implements Crisis2008.NewAttenuation.AttenuationInterfaces.IAttenuationModel.MinimumValidDistance
        Get
            ' mvarRMin holds ln(Dmin), so Exp restores the distance.
            Return Exp(mvarRMin)
        End Get
    End Property

    Public ReadOnly Property MaximumValidDistance() As Double Implements Crisis2008.NewAttenuation.AttenuationInterfaces.IAttenuationModel.MaximumValidDistance
        Get
            ' Rebuilds Dmax from the log-spaced grid: ln(Dmin) plus (Nr-1) steps.
            Return Exp(mvarRMin + (mvarNr - 1) * mvarDr)
        End Get
    End Property

    Public ReadOnly Property MaximumValidMagnitude() As Double Implements Crisis2008.NewAttenuation.AttenuationInterfaces.IAttenuationModel.MaximumValidMagnitude
        Get
            Return mvarMagMin + (mvarNMag - 1) * mvarDMag
        End Get
    End Property

    Public ReadOnly Property MinimumValidMagnitude() As Double Implements Crisis2008.NewAttenuation.AttenuationInterfaces.IAttenuationModel.MinimumValidMagnitude
        Get
            Return mvarMagMin
        End Get
    End Property

    Public ReadOnly Property OriginalUnits() As String Implements Crisis2008.NewAttenuation.AttenuationInterfaces.IAttenuationModel.OriginalUnits
        Get
            Return mvarUnits
        End Get
    End Property

    Public ReadOnly Property BriefDescription() As String Implements Crisis2008.NewAttenuation.AttenuationInterfaces.IAttenuationModel.BriefDescription
        Get
            Return mvarDescription & ". Includes DF site effects for subduction events"
        End Get
    End Property

    Public ReadOnly Property ResidualDistribution() As RandomFunctions.TipoDistribucion Implements Crisis2008.NewAttenuation.AttenuationInterfaces.IAttenuationModel.ResidualDistribution
        Get
            Return mvarResDis
        End Get
    End Property

    Public ReadOnly Property PhysicalDimension() As Crisis2008.NewAttenuation.DimensionClasses.Dimensione Implements Crisis2008.NewAttenuation.AttenuationInterfaces.IAttenuationModel.PhysicalDimension
        Get
            Return mvarDimension
        End Get
    End Property


    ''' <summary>
    ''' Holds one 2-D grid; acceleration tables use (magnitude, distance) from 1, sigma tables use
    ''' only column 0, with row 0 as a single sigma and rows 1..NMag per magnitude.
    ''' </summary>
    <Serializable> _
Private Structure Tabla2d
        Dim Value(,) As Double
    End Structure

    ''' <summary>
    ''' Returns a list of problem messages, empty when the file reads cleanly; the model fields are
    ''' overwritten as the file is read, even when messages are added.
    ''' </summary>
    Public Function LeeTablaAtenuacion() As ArrayList
        ' Descripciˇn de la forma de definir las tablas:
        ' x_min, dx, nx 
        ' y_min, dy, ny
        ' H_foco
        ' 1         2         3           4 .....
        ' 2         3         4
        ' 3         4         5
        '
        'donde 1 estß a dist xmin, altura ymin con foco en 1 etc.

        Dim message As New ArrayList

        Dim valores() As Double
        Dim strValue As String = Parameter("Attenuation Table").Value

        Dim sl As Double, s2 As Double, Tr As Double
        Dim i As Integer, cad(100) As String
        Dim nombrefichero As String
        Dim iu As Integer = FreeFile()

        Try
            nombrefichero = strValue
            If strValue = "" Then
                message.Add("Blank file for attenuation model")
                FileClose(iu)
                Return message
            End If
            If Not My.Computer.FileSystem.FileExists(strValue) Then
                message.Add("File " & strValue & " does not exist")
                FileClose(iu)
                Return message
            End If

            FileOpen(iu, strValue, OpenMode.Input)

            Dim sread As String, vCad() As String

            ' Header loop: blank lines are skipped, lines whose first ':'-field is "#" set
            ' metadata, and the first other line ends the loop still held in sread.
            Do
                ' Primera Línea
                sread = LineInput(iu)
                If sread.Trim <> "" Then
                    ' Header lines look like "# : KEY : value"; only the third field is used, so
                    ' text after a further ':' is dropped.
                    vCad = sread.Split(":")
                    If vCad(0).Trim = "#" Then
                        Select Case UCase(vCad(1).Trim)
                            Case "DESCRIPTION"
                                mvarDescription = vCad(2).Trim
                            Case "UNITS"
                                mvarUnits = vCad(2).Trim
                            Case "DISTRIBUTION"
                                mvarResDis = CType(vCad(2).Trim, TipoDistribucion)
                            Case "DIMENSION"
                                Dim dim1 As Dimensione = Crisis2008.NewAttenuation.DimensionClasses.DimensionClassFactory.getDimension(vCad(2).Trim)
                                If dim1 Is Nothing Then
                                    message.Add(vCad(2).Trim & " is not a valid dimension for the intensities of GM models")
                                Else : mvarDimension = dim1
                                End If
                        End Select
                    Else : Exit Do
                    End If
                End If
            Loop

            ' The returned count tells how many fields were parsed; fields are read from cad(1).
            i = Descifra(sread, cad)

            mvarMagMin = Val(cad(1))
            sl = Val(cad(2))
            mvarNMag = CType(cad(3), Integer)
            ' Example: minimum 5, maximum 8.5, count 8 gives a step of (8.5-5)/7 = 0.5.
            mvarDMag = (sl - mvarMagMin) / (mvarNMag - 1)
            If mvarNMag < 2 Then
                message.Add("Wrong number of magnitudes in attenuation model " & strValue & ". Number of magnitudes must be equal or greater than 2")
            End If

            ' Segunda  Línea
            sl = 0.0
            s2 = 0.0

            sread = LineInput(iu)
            i = Descifra(sread, cad)

            'Dmin, Dmax, Num de puntos
            mvarRMin = Val(cad(1))
            s2 = Val(cad(2))
            mvarNr = CType(cad(3), Integer)

            ' An optional fourth field selects the distance measure; 0, 1 or a missing field give
            ' Jb, and an unlisted code leaves the current value.
            If i = 4 Then
                Select Case CType(cad(4), Integer)
                    Case 0, 1
                        mvarTipoDis = Enumeraciones.TipoDistancia.Jb
                    Case 2
                        mvarTipoDis = Enumeraciones.TipoDistancia.Rhypo
                    Case 3
                        mvarTipoDis = Enumeraciones.TipoDistancia.Repi
                    Case 4
                        mvarTipoDis = Enumeraciones.TipoDistancia.Rrup
                End Select
            Else
                mvarTipoDis = Enumeraciones.TipoDistancia.Jb
            End If
            ' Example: Dmin 10, Dmax 500, 20 points gives ln 10 = 2.3026 and a step of
            ' (6.2146-2.3026)/19 = 0.2059.
            mvarRMin = Log(mvarRMin)
            s2 = Log(s2)
            mvarDr = (s2 - mvarRMin) / (mvarNr - 1)
            If mvarNr < 2 Then
                message.Add("Wrong number of distances in attenuation model " & strValue & ". Number of distances must be greater or equal than 2")
            End If

            ReDim mvarAcel(0)

            ' Leo la tabla de valores
            Dim j, k, m As Integer

            ' One pass per period block; m counts blocks from 1 and every per-period array is
            ' grown to m.
            m = 0
            Do
                m = m + 1
                ReDim Preserve mvarAcel(m)
                ReDim mvarAcel(m).Value(mvarNMag, mvarNr)

                ReDim Preserve mvarSla(m)
                ReDim mvarSla(m).Value(mvarNMag, 0)

                ReDim Preserve mvarPeriodo(m)
                ReDim Preserve mvarCoefH(m)
                ReDim Preserve mvarWAmax(m)

                sread = LineInput(iu)
                i = Descifra(sread, cad)

                ' Period line: period, sigma, then optional truncation value and depth
                ' coefficient.
                mvarPeriodo(m) = Val(cad(1))
                mvarSla(m).Value(0, 0) = Val(cad(2))
                If i >= 3 Then
                    mvarWAmax(m) = Val(cad(3))
                Else
                    mvarWAmax(m) = 0.0
                End If
                If i >= 4 Then
                    mvarCoefH(m) = Val(cad(4))
                Else
                    mvarCoefH(m) = 0.0
                End If

                ' Values are read magnitude by magnitude, with all distances for one magnitude
                ' before the next; Input reads delimited values, so line breaks inside the block
                ' do not matter.
                For j = 1 To mvarNMag
                    For k = 1 To mvarNr
                        Input(iu, sl)
                        ' Non-positive values are reported and stored as ln(1e-20), so the log
                        ' table stays finite.
                        If sl <= 0.0 Then
                            message.Add("Null acceleration value found for element " & m & "," & j & "," & k & "in file " & strValue)
                            mvarAcel(m).Value(j, k) = Log(1.0E-20)
                        Else : mvarAcel(m).Value(j, k) = Log(sl)
                        End If
                    Next
                Next

                ' A non-positive sigma on the period line means NMag per-magnitude sigmas follow
                ' the acceleration values.
                If mvarSla(m).Value(0, 0) <= 0.0 Then
                    For j = 1 To mvarNMag
                        Input(iu, mvarSla(m).Value(j, 0))
                        If mvarSla(m).Value(j, 0) <= 0.0 Then message.Add("Negative sigma value found in element " & m & "," & j & " of file " & strValue)
                    Next
                End If

                ' Reading stops only when end of file is reached right after a complete block.
                If EOF(iu) Then Exit Do
            Loop
            FileClose(iu)
            mvarHasChanged = False
            Return message
        Catch excepcion As Exception
            message.Add(excepcion.Message & "  " & strValue)
            FileClose(iu)
            Return message
        End Try

    End Function

    ''' <summary>
    ''' Returns a lognormal value for table period IT, with its central value taken from bilinear
    ''' interpolation in log acceleration over magnitude and ln(distance).
    ''' </summary>
    Private Function SacaAceleracion(ByVal IT As Integer, ByVal Sitio As PointType, _
                                      ByVal Foco As Hypocenter) As VariableAleatoria
        Dim med As New VariableAleatoria(TipoDistribucion.LogNormal)

        Dim lr, d1, d2, m1, m2 As Double

        Dim IM, IR As Integer
        Dim pM, pR, aux, vmin As Double


        ' Distance uses the measure chosen by the file's distance code; depth feeds the depth term
        ' below.
        Dim distancia As Double = Foco.GetDistance(Sitio, mvarTipoDis)
        Dim prof As Double = Foco.GetProf(Sitio)

        Dim d As Double = Foco.Magnitud

        ' Distances below Dmin are raised to Dmin; distances above Dmax are not clamped and are
        ' extrapolated from the last cell.
        If distancia < Exp(mvarRMin) Then
            lr = Exp(mvarRMin)
        Else
            lr = distancia
        End If

        'Chequeo de lamagnitud y la distancia
        IM = Int((d - mvarMagMin) / mvarDMag) + 1
        ' Indices are clamped to 1..N-1 so index+1 stays inside the grid, while pM and pR are not
        ' clamped, so outside values extrapolate linearly. Example: M=6.3, Mmin 5, step 0.5 gives
        ' Int(2.6)+1 = 3, m1 = 6.0, pM = 0.6.
        IM = Max(IM, 1) : IM = Min(IM, mvarNMag - 1)
        Dim ld As Double = System.Math.Log(lr)
        IR = Int((ld - mvarRMin) / mvarDr) + 1
        IR = Max(IR, 1) : IR = Min(IR, mvarNr - 1)

        m1 = mvarMagMin + (IM - 1) * mvarDMag
        m2 = mvarRMin + (IR - 1) * mvarDr
        pM = (d - m1) / mvarDMag
        pR = (ld - m2) / mvarDr

        'Acel   
        vmin = (1 - pM) * (1 - pR) * mvarAcel(IT).Value(IM, IR) + pM * (1 - pR) * _
            mvarAcel(IT).Value(IM + 1, IR) + pM * pR * mvarAcel(IT).Value(IM + 1, IR + 1) + _
            (1 - pM) * pR * mvarAcel(IT).Value(IM, IR + 1)
        ' New (2019/04/30): Add the depth dependance
        vmin = vmin + mvarCoefH(IT) * Abs(prof)

        ' The table stores logs, so the central value is the exponential of the interpolated log
        ' plus the depth term.
        med.Central = Exp(vmin)

        ' A positive single sigma applies to all magnitudes; otherwise the per-magnitude sigmas
        ' are interpolated linearly with the same pM.
        If mvarSla(IT).Value(0, 0) > 0.0 Then
            med.Dispersion = mvarSla(IT).Value(0, 0)
        Else : med.Dispersion = (1 - pM) * mvarSla(IT).Value(IM, 0) + pM * mvarSla(IT).Value(IM + 1, 0)
        End If

        med.Tipo = TipoDistribucion.LogNormal

        Return med

    End Function

    ''' <summary>
    ''' Builds the shared site-effect curve from twelve (period, factor) pairs stored at indices 1
    ''' to 12, with index 0 left at zero; getAcceleration reads it with GetY(Period).
    ''' </summary>
    Shared Sub New()
        Dim vx(12) As Double, vy(12) As Double
        vx(1) = 0.005 : vy(1) = 0.6
        vx(2) = 0.1 : vy(2) = 0.7
        vx(3) = 0.2 : vy(3) = 0.915416666666667
        vx(4) = 0.3 : vy(4) = 1.18666666666667
        vx(5) = 0.5 : vy(5) = 1.45833333333333
        vx(6) = 1.0 : vy(6) = 3.40291666666667
        vx(7) = 1.5 : vy(7) = 4.79291666666667
        vx(8) = 2.0 : vy(8) = 6.05208333333333
        vx(9) = 3.0 : vy(9) = 6.0
        vx(10) = 4.0 : vy(10) = 2.8
        vx(11) = 5.0 : vy(11) = 2.0
        vx(12) = 6.0 : vy(12) = 1.3
        mvarSiteEffects = New Curva(1, Color.Azure)
        mvarSiteEffects.SetValues(vx, vy, 0)

    End Sub


End Class
