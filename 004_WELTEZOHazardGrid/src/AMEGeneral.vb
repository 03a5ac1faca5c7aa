' Defines the shared base for hazard sources made of numbered scenarios, each with a name, an
' annual frequency and intensity grids for several intensities and statistical moments. Derived
' classes load one scenario at a time through ReadScenario and answer point queries through
' GetIntensidad and CurrentScenarioGridHeader. This base builds on those to produce sampled grids,
' GRN objects, bitmaps, overall bounds and hazard maps. Most methods first call ReadScenario when
' the requested scenario differs from mvarCurrentScenarioNumber, so a call can leave a different
' scenario current. Progress over scenario loops is reported through the TerminoEscenarioAmenaza
' event.
Imports WELTEZO.FileTypes
Imports WELTEZO.FileTypes.Enumeraciones
Imports System.Drawing
Imports Crisis.Geometry
Imports Crisis.Graph2
Imports Crisis.GeneralClasses
Imports Crisis.GeneralFunctions
Imports Crisis.Attenuation
Imports WELTEZO.MetadatosCAPRA
Imports WELTEZO.RandomFunctions
Imports WELTEZO.SiteEffects

''' <summary>
''' Abstract because reading scenarios and evaluating intensities depend on the file layout, which
''' only a derived class knows.
''' </summary>
Public MustInherit Class AMEGeneral
    Implements IAMEGeneral


#Region "Protected Variables"
    Protected mvarHazardType As TipoAmenaza = TipoAmenaza.Vacia
    Protected mvarNumIntensities As Integer = 0  '-> NX
    Protected mvarNumMoments As Integer = 0
    Protected mvarNumScenarios As Integer = 0   ' -> ReadFromShell, mvarNumSmallFiles
    Protected mvarRandomType As TipoDistribucion    '--> from File

    Protected mvarMetaDatos As MetadatosCAPRA.MetaDatosCAPRA = New MetadatosCAPRA.MetaDatosCAPRA  '--> from Fxx file

    ''' <summary>
    ''' Both scenario arrays are read by 1-based index through Frequency and ScenarioName, so valid
    ''' entries run from 1 to mvarNumScenarios.
    ''' </summary>
    Protected mvarNombreEscenarios() As String
    Protected mvarFrecuencias() As Double

    Protected mvarFileName As String = ""

    ''' <summary>
    ''' The current-scenario accessors index the scenario arrays with this value, so it has to match
    ''' the scenario that ReadScenario last loaded.
    ''' </summary>
    Protected mvarCurrentScenarioNumber As Integer = 0

#End Region

    Private mvarActive As Boolean = True
#Region "Public Properties"
    Public Overridable ReadOnly Property MyClassName() As String Implements IAMEGeneral.MyClassName
        Get
            Return [ToString]()
        End Get
    End Property

    ' It is used to avoid evaluating this fictitious WELTEZO in the sum of hazard curves and risk
    ' It's like "Enable" the hazard source
    Public Overridable Property Active() As Boolean Implements IAMEGeneral.Active
        Get
            Return mvarActive
        End Get
        Set(ByVal value As Boolean)
            mvarActive = value
        End Set
    End Property

    Public Overridable ReadOnly Property BoundsXY() As BoundingBox Implements IAMEGeneral.BoundsXY
        Get
            ' Argument order is west, east, south, north, that is XMin, XMax, YMin, YMax, all
            ' taken from the metadata rather than from any scenario grid.
            BoundsXY = New BoundingBox(mvarMetaDatos.WestBound, mvarMetaDatos.EastBound, mvarMetaDatos.SouthBound, mvarMetaDatos.NorthBound)
        End Get
    End Property

    Public Overridable Sub DisplayMetadata() Implements IAMEGeneral.DisplayMetadata
        Me.mvarMetaDatos.Display(False)
    End Sub

    Public ReadOnly Property HazardType() As TipoAmenaza Implements IAMEGeneral.HazardType
        Get
            Return mvarHazardType
        End Get
    End Property

    Public ReadOnly Property Metadata() As MetadatosCAPRA.MetaDatosCAPRA Implements IAMEGeneral.Metadata
        Get
            Return mvarMetaDatos
        End Get
    End Property

    Public ReadOnly Property NumIntensities() As Integer Implements IAMEGeneral.NumIntensities
        Get
            Return mvarNumIntensities
        End Get
    End Property

    Public ReadOnly Property NumMoments() As Integer Implements IAMEGeneral.NumMoments
        Get
            Return mvarNumMoments
        End Get
    End Property

    Public ReadOnly Property NumScenarios() As Integer Implements IAMEGeneral.NumScenarios
        Get
            Return mvarNumScenarios
        End Get
    End Property

    'Current scenario has to be read previously because it gives the distribution type
    ' of the GRNs
    Public ReadOnly Property RandomVariableType() As TipoDistribucion Implements IAMEGeneral.RandomVariableType
        Get
            Return mvarRandomType
        End Get
    End Property

    Public ReadOnly Property FileName() As String Implements IAMEGeneral.FileName
        Get
            Return mvarFileName
        End Get
    End Property


    Public ReadOnly Property currentScenarioFrequency() As Double Implements IAMEGeneral.currentScenarioFrequency
        Get
            ' Unlike Frequency, this accessor does not check its range; it reads whatever index
            ' the current scenario number holds.
            Return mvarFrecuencias(mvarCurrentScenarioNumber)
        End Get
    End Property

    Public ReadOnly Property currentScenarioName() As String Implements IAMEGeneral.currentScenarioName
        Get
            Return mvarNombreEscenarios(mvarCurrentScenarioNumber)
        End Get
    End Property

    Public ReadOnly Property CurrentScenarioNumber() As Integer Implements IAMEGeneral.CurrentScenarioNumber
        Get
            Return mvarCurrentScenarioNumber
        End Get
    End Property

    Public ReadOnly Property Frequency(ByVal index As Integer) As Double Implements IAMEGeneral.Frequency
        Get
            ' Accepts only 1 to NumScenarios. With 3 scenarios, indexes 0 and 4 both throw, and
            ' index 3 returns the last frequency.
            If index > 0 And index <= mvarNumScenarios Then
                Return mvarFrecuencias(index)
            Else
                Throw New IndexOutOfRangeException("An attempt has been made to retrieve an unexistent scenario frequency, number " & index)
            End If
        End Get
    End Property

    Public ReadOnly Property ScenarioName(ByVal index As Integer) As String Implements IAMEGeneral.ScenarioName
        Get
            If index > 0 And index <= mvarNumScenarios Then
                Return mvarNombreEscenarios(index)
            Else
                Throw New IndexOutOfRangeException("An attempt has been made to retrieve an unexistent scenario name, number " & index)
            End If
        End Get
    End Property
#End Region

#Region "Property Methods"

    ' In the Fxx, the GRN with the mean Intensity is the first one;
    ' It is the first one if it is a Small file. For the Big file, it will be the last one.
    '
    Public Overridable Sub GetIntensityGrid(ByRef Grid(,) As Double, ByVal numScenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer) Implements IAMEGeneral.GetIntensityGrid
        Dim j As Integer
        Dim i As Integer
        Dim point As PointType
        Dim grid2 As GridHeader

        ' Loading only when the number differs avoids re-reading the scenario that is already
        ' current.
        If numScenario <> mvarCurrentScenarioNumber Then
            ReadScenario(numScenario)
        End If
        grid2 = CurrentScenarioGridHeader(numIntensity, numMoment)
        ' ReDim with upper bounds Nx and Ny also creates row and column 0, which the 1-based loops
        ' below never fill, so they stay 0.
        ReDim Grid(grid2.Nx, grid2.Ny)

        For j = 1 To grid2.Nx
            For i = 1 To grid2.Ny
                point = grid2.GetCoordinates(j, i)
                ' Each cell holds the value GetIntensidad returns at the cell's coordinates, with
                ' no extra arguments.
                Grid(j, i) = GetIntensidad(numScenario, numIntensity, numMoment, point, Nothing)
            Next
        Next

    End Sub

    Public Overridable Function GetIntensityGRN(ByVal numScenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer) As ModGRN Implements IAMEGeneral.GetIntensityGRN
        Dim tmpGRN As ModGRN
        Dim tmpGrid(0, 0) As Double
        Dim i As Integer, j As Integer

        If numScenario <> mvarCurrentScenarioNumber Then
            ReadScenario(numScenario)
        End If
        ' The GRN uses the same header that GetIntensityGrid sizes its array from, so the Nx and
        ' Ny loop bounds below match the filled grid.
        tmpGRN = New ModGRN(TipoVariable.Razón, CurrentScenarioGridHeader(numIntensity, numMoment))
        GetIntensityGrid(tmpGrid, numScenario, numIntensity, numMoment)
        For j = 1 To tmpGRN.Nx
            For i = 1 To tmpGRN.Ny
                ' NaN cells are stored as 0, so the GRN always holds numbers even where the source
                ' has no value.
                If Not Double.IsNaN(tmpGrid(j, i)) Then
                    tmpGRN.SetZValue(j, i, tmpGrid(j, i))
                Else
                    tmpGRN.SetZValue(j, i, 0)
                End If
            Next
        Next
        Return tmpGRN
    End Function

    Public Overridable Function ComputeHazardMaps(ComputationGrid As Clases.MallaCalculo, NumIntensity As Integer, ReturnPeriod() As Double, NumIntensityPoints As Integer, Zini As Double, Zfin As Double, SiteEffects() As MallaEfectosSitioSismo) As ModGRN() Implements IAMEGeneral.ComputeHazardMaps

        Dim i As Integer
        Dim Interp As Double
        Dim FlagSiteEffects As Boolean = True

        'flag that will tell if the site effects layers must be applied to the seismic WELTEZO
        'Site effects layers are entered optionally.
        'Their layers will be empty if they are not entered
        If SiteEffects Is Nothing Then
            FlagSiteEffects = False
        Else
            ' Site-effect arrays are treated as 1-based, so an upper bound of 0 means no usable
            ' layer even when the array exists.
            If VBUtils.UBound(SiteEffects) <= 0 Then 'is empty
                FlagSiteEffects = False
            Else
                FlagSiteEffects = True
            End If
        End If


        ' ARRAYS FOR GRN READING
        ' variables for PEPI and PMA computation 
        Dim ZPMA(NumIntensityPoints) As Double
        Dim LstPEPI(NumIntensityPoints) As Double
        Dim Io As Integer
        Dim InterpIndex As Integer
        Dim curZ As Integer
        Dim newhigh As Double

        Dim A As Attenuation.Ordenadas
        Dim arg() As Double = Nothing
        Dim armean As Double
        Dim ArDesvia As Double

        ' uui accumulates, for each cell and intensity level, the exceedance rate
        ' of all the scenarios
        Dim uui(ComputationGrid.Nlo, ComputationGrid.Nla, NumIntensityPoints) As Double
        ' Every cell and level starts at zero exceedance rate; scenarios only ever add to it.
        Array.Clear(uui, 0, uui.Length)

        Dim upper As Integer
        ' when ReturnPeriod has the index that surpass the threshold established
        ' for maximum intensity

        Dim dL As Double
        Dim dV As Double
        Dim var_alea As VariableAleatoria
        Dim tPeriodo As Double
        Dim Y As Double
        Dim X As Double

        upper = VBUtils.UBound(ReturnPeriod)
        ' With no usable return period, or with a non-positive Zfin, which Log10 could not take,
        ' no maps are produced and Nothing is returned.
        If upper <= 0 Then
            Return Nothing
        End If
        If Zfin <= 0 Then Return Nothing

        ' Upper intensity bound is one decade above Zfin's rounded magnitude: Zfin = 500 gives
        ' Log10 ≈ 2.70, CInt gives 3, so dV = 10^4 = 10000.
        dV = 10 ^ (CInt(Math.Log10(Zfin)) + 1)

        dL = Zini
        ' A non-positive Zini gives a lower bound four decades below dV; otherwise it is one
        ' decade below Zini's rounded magnitude, so Zini = 0.05 gives Log10 ≈ −1.30, CInt gives
        ' −1, and dL = 10^−2 = 0.01.
        If dL <= 0 Then
            dL = dV / 10000
        Else
            dL = 10 ^ (CInt(Math.Log10(Zini)) - 1)
        End If

        ' INITIALIZATION
        ' Ordinates object
        A.Llena(dL, dV, 1, "Nothing")

        'setting the no valid values for the intensities levels
        Attenuation.Ordenadas.SetNA(NumIntensityPoints) 'Z


        ' Scenarios whose grid for moment 1 does not overlap this computation zone are skipped
        ' entirely, but they still count toward the progress percentage.
        Dim lZone As New BoundingBox(ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf) '  XMin, XMax, YMin, YMax)
        Dim point As New PointType

        Dim gn() As ModGRN = Nothing
        Dim Int As Integer
        var_alea = New VariableAleatoria
        ' The distribution type is set once, before the scenario loop, and the same random
        ' variable object is reused for every cell and scenario.
        var_alea.Tipo = Me.RandomVariableType
        For i = 1 To Me.NumScenarios
            ReadScenario(i)
            If lZone.Intersects(Me.CurrentScenarioGridHeader(NumIntensity, 1).ToBoundingBox) Then
                For Io = 1 To ComputationGrid.Nlo
                    For curZ = 1 To ComputationGrid.Nla

                        point = ComputationGrid.LongLat(Io, curZ)
                        ' Moment 1 is used as the central value and moment 2 as the dispersion.
                        ' Cells whose central value is not positive add nothing to the rates.
                        var_alea.Central = GetIntensidad(i, NumIntensity, 1, point, arg)

                        If var_alea.Central > 0 Then
                            var_alea.Dispersion = GetIntensidad(i, NumIntensity, 2, point, arg)

                            '*****************************************************************************
                            'checks if must be applied the site effects layer
                            'this only for seismic WELTEZO
                            'These multipliers for seismic WELTEZO site effects are in Newmark
                            '
                            If Me.HazardType = TipoAmenaza.Sismo And FlagSiteEffects = True Then
                                ' Only the first layer that contains the point is applied, because
                                ' of the Exit For. Its factor, looked up from the scenario's
                                ' intensity-1 value at that point, scales the central value only,
                                ' while the dispersion stays unchanged.
                                Dim siteFactor As Double = 1
                                For j As Integer = 1 To VBUtils.UBound(SiteEffects)
                                    If SiteEffects(j).ContainsSite(point) = True Then
                                        'get PGA for current point, scenario
                                        Dim vartmp As New VariableAleatoria
                                        vartmp.Central = GetIntensidad(i, 1, 1, point, arg)
                                        siteFactor = _
                                         SiteEffects(j).getFTInterLevel _
                                         (point, 0, vartmp.Central, NumIntensity)
                                        var_alea.Central *= siteFactor
                                        Exit For
                                    End If
                                Next
                            End If

                            For Int = 1 To NumIntensityPoints
                                ' f(a) = f(actual) + ProbEx(aleatoria) * lambda * density
                                Y = A.IntensityLevel(Int)
                                ' Adds the probability of exceeding level Y times the scenario
                                ' frequency. Example: scenarios with frequencies 0.01 and 0.002
                                ' and exceedance probabilities 0.5 and 0.9 give 0.005 + 0.0018 =
                                ' 0.0068 per year.
                                uui(Io, curZ, Int) = uui(Io, curZ, Int) + var_alea.ProbEx(Y) * Me.currentScenarioFrequency
                            Next
                        End If

                    Next ' Loop curZ
                Next ' Loop LOn
            End If
            ' Uses floating division, so scenario 3 of 4 reports 75.
            disparaEvento((i / Me.NumScenarios) * 100)
        Next ' Loop Scenario

        ' Index 0 of the result is left unset, matching the 1-based ReturnPeriod.
        ReDim gn(upper)

        For i = 1 To upper
            ' A non-positive return period yields a Nothing map at that index instead of a grid.
            If ReturnPeriod(i) > 0 Then
                gn(i) = New ModGRN(TipoVariable.Razón, ComputationGrid.Nlo, ComputationGrid.Nla, ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf, 0, 0)

                For Io = 1 To ComputationGrid.Nlo
                    For curZ = 1 To ComputationGrid.Nla
                        For Int = 1 To NumIntensityPoints
                            ZPMA(Int) = uui(Io, curZ, Int)
                            ' Intensity levels are passed as natural logarithms, paired with each
                            ' level's accumulated rate for this cell.
                            LstPEPI(Int) = Math.Log(A.IntensityLevel(Int))
                        Next
                        ' The target annual rate is the inverse of the return period, so 475 years
                        ' gives about 0.002105.
                        newhigh = 1 / ReturnPeriod(i)
                        ' The cell value stored is whatever AInterpola returns for the target rate
                        ' from this cell's rate curve over the log levels.
                        Interp = Interpolation.AInterpola(LstPEPI, ZPMA, NumIntensityPoints, newhigh, InterpIndex)
                        gn(i).SetZValue(Io, curZ, Interp)
                    Next
                Next
            Else
                gn(i) = Nothing
            End If
        Next

        ComputeHazardMaps = gn

    End Function

    ''' <summary>
    ''' Merges the grid headers of all scenarios for one intensity and moment, then reloads the
    ''' scenario that was current on entry.
    ''' </summary>
    Public Overridable Function GetBoundsXYZ(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader Implements IAMEGeneral.GetBoundsXYZ
        Dim CurrentScenario As Integer
        Dim grid2 As GridHeader
        Dim bbox As New GridHeader
        ' Sentinels of ±1e20 make sure the first scenario's limits replace them. With zero
        ' scenarios they pass through into the result unchanged.
        Dim xlo As Double = 1.0E+20
        Dim xhi As Double = -1.0E+20
        Dim ylo As Double = 1.0E+20
        Dim yhi As Double = -1.0E+20
        Dim zlo As Double = 1.0E+20
        Dim zhi As Double = -1.0E+20
        Dim nca As Short = 0
        Dim nlo As Short = 0
        Dim i As Integer

        CurrentScenario = mvarCurrentScenarioNumber
        For i = 1 To Me.NumScenarios
            ReadScenario(i)
            bbox = CurrentScenarioGridHeader(NumIntensity, NumMoment)
            xlo = Math.Min(xlo, bbox.Xlo)
            ylo = Math.Min(ylo, bbox.Ylo)
            xhi = Math.Max(xhi, bbox.Xhi)
            yhi = Math.Max(yhi, bbox.Yhi)
            zlo = Math.Min(zlo, bbox.Zlo)
            zhi = Math.Max(zhi, bbox.Zhi)
            ' The resulting grid size is the largest Nx and largest Ny seen in any scenario, not a
            ' size derived from the merged extent.
            nlo = Math.Max(nlo, bbox.Nx)
            nca = Math.Max(nca, bbox.Ny)
            disparaEvento((i / Me.NumScenarios) * 100)
        Next
        ' Restoring the scenario matters because the loop leaves the last scenario loaded, and the
        ' current-scenario accessors would otherwise report that one.
        ReadScenario(CurrentScenario)
        grid2 = New GridHeader(nlo, nca, xlo, xhi, ylo, yhi, zlo, zhi)
        Return grid2
    End Function

    Public Overridable Function DrawPureBitMap(ByVal width As Integer, ByVal height As Integer, ByVal zoom As BoundingBox, ByVal numEscenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As ColorStructure) As Bitmap Implements IAMEGeneral.DrawPureBitMap
        Dim grafWELTEZO As GraficaWELTEZO


        If numEscenario <> mvarCurrentScenarioNumber Then
            ReadScenario(numEscenario)
        End If
        ' Renders onto a new white canvas of the requested size for the zoom box, with an 8 point
        ' sans-serif font, and returns that canvas's bitmap.
        grafWELTEZO = New GraficaWELTEZO(zoom, width, height, Color.White, New Font(FontFamily.GenericSansSerif, 8, FontStyle.Regular, GraphicsUnit.Point))
        grafWELTEZO.DibujaGRN(Me.GetIntensityGRN(numEscenario, numIntensity, numMoment), ce, COMPONENTE.PURA)
        Return grafWELTEZO.BM
    End Function

    Public Overridable Sub DrawBitMap(ByRef grafWELTEZO As GraficaWELTEZO, ByVal numEscenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As ColorStructure) Implements IAMEGeneral.DrawBitMap
        If numEscenario <> mvarCurrentScenarioNumber Then
            ReadScenario(numEscenario)
        End If
        Dim grn As New ModGRN(TipoVariable.Nada)
        grn = GetIntensityGRN(numEscenario, numIntensity, numMoment)
        ' Draws into the caller's graphic object rather than creating one, so several layers can
        ' share one canvas.
        grafWELTEZO.DibujaGRN(GetIntensityGRN(numEscenario, numIntensity, numMoment), ce, COMPONENTE.PURA)
    End Sub

#End Region

#Region "MustOverride Methods"
    '' Current scenario number has to be set to the WELTEZO object
    Public MustOverride Sub ReadScenario(ByVal NumScenario As Integer) Implements IAMEGeneral.ReadScenario

    ''' <summary>
    ''' Moment 1 is used by ComputeHazardMaps as the central value and moment 2 as the dispersion;
    ''' callers pass Nothing or an argument array that is never filled here.
    ''' </summary>
    Public MustOverride Function GetIntensidad(ByVal NumScenario As Integer, ByVal NumInt As Integer, ByVal NumMoment As Integer, ByVal Posicion As PointType, ByVal Argumentos() As Double) As Double Implements IAMEGeneral.GetIntensidad

    '' Method to obtain the posible GRN Header at any time at an especified scenario
    '' (if the file is a Big file) or no argument is needed (if the file is a Small file)
    Public MustOverride ReadOnly Property CurrentScenarioGridHeader(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader Implements IAMEGeneral.CurrentScenarioGridHeader

    '' Method to obtain the posible GRN Header (only) at any scenario
    '' (if the file is a Big file). It will not modify the current scenario 
    Public MustOverride Function GetOnlyScenarioGridHeader(ByVal numScenario As Integer) As GridHeader Implements IAMEGeneral.GetOnlyScenarioGridHeader

#End Region

#Region "Events"
    ' mainform watches this event to update the progress bar
    Public Event TerminoEscenarioAmenaza As IAMEGeneral.TerminoEscenarioAmenazaEventHandler Implements IAMEGeneral.TerminoEscenarioAmenaza

    ''' <summary>
    ''' Called after each scenario by the loops in GetBoundsXYZ and ComputeHazardMaps with a
    ''' percentage from 0 to 100.
    ''' </summary>
    Public Sub disparaEvento(ByVal porcentaje As Double)
        RaiseEvent TerminoEscenarioAmenaza(porcentaje)
    End Sub
#End Region
End Class
