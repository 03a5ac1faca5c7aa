Imports WELTEZO.HazardGrid
Imports WELTEZO.FileTypes
Imports WELTEZO.MetadatosCAPRA
Imports WELTEZO.RandomFunctions
Imports Crisis.Geometry
Imports System.IO
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports WELTEZO.FileTypes.Enumeraciones

''' <summary>
''' This represents implementation of IAME interface to represent
''' an AME file packed into an XML.
''' </summary>
''' <remarks>
''' This was called Tortuga because of a velocity relations among AME Grid files and XML serialization functions
''' </remarks>
Public Class AMETortuga
    Inherits AMEGeneral
    Implements IAME

    ''' <summary>
    ''' Variable that stores the name of text files containing grids,
    ''' indexed by the Scenario and moment and intensity indexes.
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarArchivos As Hashtable = New Hashtable()

    ''' <summary>
    ''' Matrix of Grids, indexed by Intensity (rows) and Moment (columns).
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarMallas(,) As ModGRN

    Private readingScenario As Integer = 1

    ''' <summary>
    ''' Factor to multiply AME units (by default 1, unitless)
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarFactorUnidades As Double = 1.0

    ''' <summary>
    ''' Creates a new instance
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()

    End Sub


    Public Sub New(ByVal newNumInt As Integer,
                   ByVal newNumMom As Integer,
                   ByVal newHazardType As TipoAmenaza,
                   ByVal newRandomType As TipoDistribucion,
                   ByVal newMD As MetaDatosCAPRA)

        mvarNumIntensities = newNumInt
        mvarNumMoments = newNumMom
        mvarHazardType = newHazardType
        mvarRandomType = newRandomType
        mvarMetaDatos = newMD.SuperClon()
    End Sub

    ''' <summary>
    ''' Event that occurs when reading AMEs.
    ''' </summary>
    ''' <param name="numEscenario">The number of scenario being loaded.</param>
    ''' <remarks></remarks>
    Public Shadows Event Avance(ByVal numEscenario As Integer)

    ''' <summary>
    ''' Shared so that the Shared CovertToTortuga can report progress. It fires once per scenario
    ''' after that scenario's grids are written.
    ''' </summary>
    Public Shared Event AvanceShared(ByVal NumScenario As Integer)


    ''' <summary>
    ''' Returns the current grid header for Intensity and moment indicated
    ''' </summary>
    ''' <param name="NumIntensity">Number of intensity required.</param>
    ''' <param name="NumMoment">Number of moment required.</param>
    ''' <returns>The Grid Header object.</returns>
    ''' <remarks></remarks>
    Default Public Overrides ReadOnly Property CurrentScenarioGridHeader(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As WELTEZO.FileTypes.GridHeader
        Get
            Return mvarMallas(NumIntensity, NumMoment).MyGridHeader()
        End Get
    End Property

    ''' <summary>
    ''' Gets the value of Intensity for a given location.
    ''' </summary>
    ''' <param name="NumScenario">Scenario number in a 1-NumScen range.</param>
    ''' <param name="NumInt">Intensity number in a 1-NumIntensities range.</param>
    ''' <param name="NumMoment">Moment number in a 1-NumMoments range.</param>
    ''' <param name="Posicion">An instance of PosicionType that contains Lat, Lon, Coord X or Coord Y position to calculate the intensity on.</param>
    ''' <param name="Argumentos">A double array of additional Arguments for the AME, must be sent in the same order in which they were returned by the AME.GetRequiredResultArguments().</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetIntensidad(ByVal NumScenario As Integer, ByVal NumInt As Integer, ByVal NumMoment As Integer, ByVal Posicion As PointType, ByVal Argumentos() As Double) As Double
        ' Switching scenario re-reads all NumIntensities × NumMoments grid files, so callers
        ' should visit scenarios in order rather than jumping back and forth.
        If NumScenario <> CurrentScenarioNumber Then
            ReadScenario(NumScenario)
        End If

        ' A point outside the grid gives NaN rather than an extrapolated value, so callers must
        ' test for NaN before summing or comparing.
        If mvarMallas(NumInt, NumMoment).InsideGrid(Posicion) Then
            Return mvarMallas(NumInt, NumMoment).GetZValue(Posicion, TipoInterpolacion.Bilineal)
        Else
            Return Double.NaN
        End If
    End Function

    ''' <summary>
    ''' Reads a Scenario in the mvarMallas ModGRN array.
    ''' </summary>
    ''' <param name="NumScenario">Scenario Number in a 1-NumScenarios range.</param>
    ''' <remarks></remarks>
    Public Overrides Sub ReadScenario(ByVal NumScenario As Integer)
        If NumScenario = CurrentScenarioNumber Then Exit Sub

        Dim ContMom As Integer
        Dim ContInt As Integer

        If NumScenario < 1 Or NumScenario > mvarNumScenarios Then
            Throw New IndexOutOfRangeException("An attempt has been made to read an unexistent scenario, number " & NumScenario)
        End If

        Try
            'Loop through the Scenario file, reading for each intensity and moment
            'the relevant responses
            'and loading them in the ModGRN objects within the mvarMallas array

            For ContInt = 1 To NumIntensities
                For ContMom = 1 To NumMoments
                    'Getting memory for the ModGRN
                    mvarMallas(ContInt, ContMom) = New ModGRN(TipoVariable.Intensidad)
                    Dim vArchivos = CType(mvarArchivos(NumScenario - 1), String(,))

                    'Assigning to ModGRN properties
                    Dim errLectura = mvarMallas(ContInt, ContMom).ReadGRNFromFile(GridFileName(NumScenario, ContInt, ContMom))
                    If errLectura <> "" Then Throw New Exception(errLectura)

                    'Some adjustments
                    Select Case ContMom
                        ' Moment 1 is always multiplied by the unit factor. Moment 2 is multiplied
                        ' only for Truncada, Normal and LogNormal distributions. Higher moments
                        ' are never scaled. With the default factor of 1.0 nothing changes.
                        Case 1
                            mvarMallas(ContInt, ContMom).Escala(mvarFactorUnidades)
                        Case 2
                            Select Case mvarRandomType
                                Case TipoDistribucion.Truncada, TipoDistribucion.Normal, TipoDistribucion.LogNormal
                                    mvarMallas(ContInt, ContMom).Escala(mvarFactorUnidades)
                                Case Else

                            End Select
                    End Select
                Next
            Next
        Catch
            ' Any failure is rethrown as a new exception naming the file at the loop position
            ' where it happened. The original exception is not carried along.
            Throw New Exception("Unexpexted error reading scenario file " & GridFileName(NumScenario, ContInt, ContMom))
        End Try

        ' The current number is set only after every grid has loaded, so a failed read is retried
        ' on the next request instead of being treated as loaded.
        mvarCurrentScenarioNumber = NumScenario

    End Sub

    ''' <summary>
    ''' Returns a grid with a certain Intensity x Moment
    ''' </summary>
    ''' <param name="numScenario">Number of scenario to read the grid from.</param>
    ''' <param name="numIntensity">Intensity number to retrieve.</param>
    ''' <param name="numMoment">Moment number to retrieve.</param>
    ''' <returns>An instance of ModGRN containing values for a given intensity and moment.</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetIntensityGRN(ByVal numScenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer) As ModGRN
        If numScenario <> Me.mvarCurrentScenarioNumber Then
            ReadScenario(numScenario)
        End If

        ' The caller gets the loaded grid object itself. The next scenario load assigns new
        ' objects to the array, so a reference held from before keeps the earlier scenario's
        ' values.
        Return mvarMallas(numIntensity, numMoment)
    End Function

    ''' <summary>
    ''' Header of the intensity 1, moment 1 grid of a scenario, read from its file without loading
    ''' the scenario.
    ''' </summary>
    Public Overrides Function GetOnlyScenarioGridHeader(ByVal numScenario As Integer) As WELTEZO.FileTypes.GridHeader
        If numScenario = mvarCurrentScenarioNumber Then Return Me(1, 1)
        Dim G As New ModGRN(TipoVariable.TipoDouble)
        Dim err As String = G.ReadValidateHeaderFromFile(GridFileName(numScenario, 1, 1))
        If err <> "" Then Throw New IOException(err)
        Return G.MyGridHeader
    End Function

    Public ReadOnly Property CurrentScenario() As Object Implements IAME.CurrentScenario
        Get
            Return mvarMallas
        End Get
    End Property


    ''' <summary>
    ''' This method opens a file that constains multiple GRN grids, one for each
    ''' intensity and moment, and loads its header information.
    ''' </summary>
    ''' <param name="Archivo">Path of the file with the AME.</param>
    ''' <returns>True in case of success, False in case of failure.</returns>
    ''' <remarks></remarks>
    Public Function OpenRead(ByVal Archivo As String) As Boolean Implements IAME.OpenRead
        If Not File.Exists(Archivo) Then
            Return False
        End If

        Dim SR As StreamReader = New StreamReader(Archivo)
        Try
            Dim xs As XmlSerializer = New XmlSerializer(GetType(AMETortugaRW))
            Dim t = CType(xs.Deserialize(SR), AMETortugaRW)
            mvarNumScenarios = t.NumScenarios
            mvarNumIntensities = t.NumIntensities
            mvarNumMoments = t.NumMoments
            mvarRandomType = CType(t.RandomType, TipoDistribucion)
            mvarHazardType = CType(t.HazardType, TipoAmenaza)
            mvarMetaDatos = t.METADATOS
            ' Relative grid names are resolved against the folder of the index file. Rooted names
            ' are kept as written.
            Dim newDir = Path.GetDirectoryName(Path.GetFullPath(Archivo)) & "\"

            ' Hashtable.Add throws on a key that already exists, so entries from a previous open
            ' must be removed first.
            mvarArchivos.Clear()
            ' The upper bound is NumScenarios, so scenario numbers 1..NumScenarios index directly
            ' and slot 0 is left unused.
            ReDim mvarFrecuencias(t.NumScenarios)
            ReDim mvarNombreEscenarios(t.NumScenarios)

            For Each scen As EscenarioTortuga In t.ESCENARIOS
                ' Scenarios whose id is above NumScenarios are ignored. A repeated id makes Add
                ' throw, which the Catch below logs before returning False.
                If scen.id <= NumScenarios Then
                    mvarFrecuencias(scen.id) = scen.Frequency
                    mvarNombreEscenarios(scen.id) = scen.Name
                    ' Bounds are the counts themselves, so 1-based intensity and moment ids fit.
                    ' Combinations with no Malla entry stay Nothing and are reported by the check
                    ' below.
                    Dim fileMatrix(NumIntensities, NumMoments) As String
                    For Each m In scen.Malla
                        If IO.Path.IsPathRooted(m.fileName) Then
                            fileMatrix(m.IDIntensidad, m.IDMomento) = m.fileName
                        Else
                            fileMatrix(m.IDIntensidad, m.IDMomento) = newDir & m.fileName
                        End If
                    Next

                    mvarArchivos.Add(scen.id, fileMatrix)
                End If
            Next

            'Chech Files Exist for Each Scenario-Intensity-Moment Combination
            Dim ErrorMessages As New ArrayList()
            ' Every combination is checked and all problems are collected before anything is
            ' loaded, so one run reports every missing or unreadable grid.
            For ns = 1 To NumScenarios
                For ni = 1 To NumIntensities
                    For nm = 1 To NumMoments
                        Dim fName = GridFileName(ns, ni, nm)
                        ' In Visual Basic a Nothing string compares equal to "", so unset matrix
                        ' entries are caught here as well.
                        If fName = "" Then
                            ErrorMessages.Add(String.Format("Filename for scenario {0}, intensity {1}, moment {2} was not specified",
                                                                 ns, ni, nm))
                        Else
                            If Not IO.File.Exists(fName) Then
                                ErrorMessages.Add(String.Format("Filename {0} for scenario {1}, intensity {2}, moment {3} does not exist",
                                                                 fName, ns, ni, nm))
                            Else
                                ' Each grid is fully read once here as a check. Scenario 1 is then
                                ' read again by ReadScenario(1).
                                Dim G As New ModGRN(Enumeraciones.TipoVariable.Intensidad)
                                Dim err = G.ReadGRNFromFile(fName)
                                If err <> "" Then
                                    ErrorMessages.Add(String.Format("Filename {0} for scenario {1}, intensity {2}, moment {3} could not be opened due to the following reason: {4}",
                                                                 fName, ns, ni, nm, err))

                                End If
                            End If
                        End If
                    Next
                Next
            Next

            'Report error messages
            If ErrorMessages.Count > 0 Then
                ' The error log sits beside the executing assembly and is overwritten on each
                ' failed open.
                Dim FO As String = IO.Path.Combine(
                    IO.Directory.GetParent(Reflection.Assembly.GetExecutingAssembly().Location).FullName,
                    "ErrorsReadingTortuga.err")
                Dim SW As New StreamWriter(FO, False)
                For Each errLine As String In ErrorMessages
                    SW.WriteLine(errLine)
                Next
                SW.Flush()
                SW.Close()
                Return False
            End If
            'End of Checking File Existence

            Me.Active = True

            mvarFileName = Archivo

            ' The grid matrix is allocated only after validation succeeds. ReadScenario depends on
            ' it.
            ReDim mvarMallas(t.NumIntensities, t.NumMoments)
            mvarCurrentScenarioNumber = 0
            ReadScenario(1)

            Return True
        Catch ex As Exception
            ' Exceptions are not propagated. Their message is written to the same log file and the
            ' open reports False.
            Dim FO As String = IO.Path.Combine(
                IO.Directory.GetParent(Reflection.Assembly.GetExecutingAssembly().Location).FullName,
                "ErrorsReadingTortuga.err")
            Dim SW As New StreamWriter(FO, False)
            SW.WriteLine(ex.Message)
            SW.Flush()
            SW.Close()
            Return False
        Finally
            SR.Close()
        End Try


    End Function

    ''' <summary>
    ''' Close reading files.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close() Implements IAME.Close
        ' This leaves an array with no rows, so any grid access throws until the next successful
        ' OpenRead.
        ReDim mvarMallas(-1, 1)

        mvarArchivos.Clear()
    End Sub

    ''' <summary>
    ''' Keys are 1-based scenario numbers. A missing scenario or an out-of-range index returns "".
    ''' An unset entry returns Nothing.
    ''' </summary>
    Friend ReadOnly Property GridFileName(ByVal numScenario As Integer, ByVal numInt As Integer, ByVal numMom As Integer) As String
        Get
            Try
                Dim mat = CType(mvarArchivos(numScenario), String(,))
                Return mat(numInt, numMom)
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Adds scenarios to the Tortuga.
    ''' </summary>
    ''' <param name="newScenario">A partially specified ACIM scenario from which
    ''' frequency, name, and list of grids will be extracted.</param>
    ''' <remarks></remarks>
    Public Sub AddScenario(ByVal newScenario As EscenarioTortuga)
        ' The new scenario takes the next number. Its grid names are stored exactly as given, not
        ' resolved against any folder. A repeated intensity/moment pair overwrites the earlier
        ' name.
        mvarNumScenarios += 1

        ReDim Preserve mvarFrecuencias(mvarNumScenarios)
        ReDim Preserve mvarNombreEscenarios(mvarNumScenarios)
        mvarFrecuencias(mvarNumScenarios) = newScenario.Frequency
        mvarNombreEscenarios(mvarNumScenarios) = newScenario.Name

        Dim fileMatrix(NumIntensities, mvarNumMoments) As String
        For Each m In newScenario.Malla
            fileMatrix(m.IDIntensidad, m.IDMomento) = m.fileName
        Next

        mvarArchivos.Add(mvarNumScenarios, fileMatrix)
    End Sub

    ''' <summary>
    ''' Creates a .AME XML file for an existent ACIM structure.
    ''' </summary>
    ''' <param name="Ame">An already existing AME object.</param>
    ''' <param name="directory">Directory to create the .AME file in.</param>
    ''' <param name="baseFileName">Base filename to use when reading GRIDs.</param>
    ''' <remarks></remarks>
    Public Shared Sub CovertToTortuga(ByVal Ame As IAME,
                                             ByVal directory As String,
                                             ByVal baseFileName As String)
        If Not IO.Directory.Exists(directory) Then
            IO.Directory.CreateDirectory(directory)
        End If


        ' The index file is named after baseFileName with an .AME extension, and an existing file
        ' of that name is overwritten.
        Dim amefile As String = directory & "\" &
            Path.GetFileNameWithoutExtension(baseFileName) & ".AME"

        Dim T As New AMETortugaRW
        T.NumScenarios = Ame.NumScenarios
        T.NumIntensities = Ame.NumIntensities
        T.NumMoments = Ame.NumMoments
        T.RandomType = Ame.RandomVariableType
        T.HazardType = Ame.HazardType
        T.METADATOS = Ame.Metadata

        ReDim T.ESCENARIOS(Ame.NumScenarios - 1)
        For i = 1 To Ame.NumScenarios
            Dim j As Integer = -1
            T.ESCENARIOS(i - 1) = New EscenarioTortuga
            T.ESCENARIOS(i - 1).Frequency = Ame.Frequency(i)
            T.ESCENARIOS(i - 1).Name = Ame.ScenarioName(i)
            T.ESCENARIOS(i - 1).id = i
            ' The array holds NumIntensities × NumMoments slots. j starts at -1 and is incremented
            ' before use, so slots fill from 0. For example, 2 × 2 gives 4 slots with 0–3 filled.
            ReDim T.ESCENARIOS(i - 1).Malla(Ame.NumIntensities * Ame.NumMoments - 1)
            For k = 1 To Ame.NumIntensities
                For n = 1 To Ame.NumMoments
                    ' For example, scenario 3, intensity 1, moment 2 becomes SC3_I1_M2.grd. It is
                    ' stored without a folder, so OpenRead resolves it against the index's folder.
                    Dim nombre As String = "SC" & i & "_I" & k & "_M" & n & ".grd"
                    Dim G = Ame.GetIntensityGRN(i, k, n)
                    G.WriteToFile(directory & "\" & nombre, VersionesGRNSoportadas.GRN_AMENativo_v2)
                    j += 1
                    T.
                        ESCENARIOS(i - 1).
                        Malla(j) = New Malla
                    T.ESCENARIOS(i - 1).Malla(j).fileName = nombre
                    T.ESCENARIOS(i - 1).Malla(j).IDIntensidad = k
                    T.ESCENARIOS(i - 1).Malla(j).IDMomento = n
                Next
            Next
            RaiseEvent AvanceShared(i)
        Next

        Dim xs As XmlSerializer = New XmlSerializer(GetType(AMETortugaRW))

        Dim listWriter As StreamWriter = New StreamWriter(amefile)
        xs.Serialize(listWriter, CObj(T))
        listWriter.Close()

    End Sub

    ''' <summary>
    ''' Makes a copy of this AME to a different folder, including all intensity grids.
    ''' </summary>
    ''' <param name="directory">Directory to write the new (copied) AME.</param>
    ''' <remarks>It will generate a new FileName, which can be read from FileName property.</remarks>
    Public Shadows Sub WriteInNewDirectory(ByVal directory As String)
        Dim origFile = FileName
        If Not IO.Directory.Exists(directory) Then
            IO.Directory.CreateDirectory(directory)
        End If
        Dim amefile As String = directory & "\" &
                    Path.GetFileNameWithoutExtension(origFile) & ".AME"
        'Delete the files in directory that this copy will write, except source grids
        Dim Origenes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Destinos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Destinos.Add(Path.GetFullPath(amefile))
        For ns = 1 To NumScenarios
            For ni = 1 To NumIntensities
                For nm = 1 To NumMoments
                    Dim g = GridFileName(ns, ni, nm)
                    Origenes.Add(Path.GetFullPath(g))
                    Destinos.Add(Path.GetFullPath(directory & "\" & Path.GetFileName(g)))
                Next
            Next
        Next
        Dim Archivos = IO.Directory.GetFiles(directory)
        For Each archivo As String In Archivos
            If Destinos.Contains(Path.GetFullPath(archivo)) AndAlso Not Origenes.Contains(Path.GetFullPath(archivo)) Then
                File.Delete(archivo)
            End If
        Next

        'Copy Grid Files

        For ns = 1 To NumScenarios
            For ni = 1 To NumIntensities
                For nm = 1 To NumMoments
                    Dim gridFile = GridFileName(ns, ni, nm)
                    Dim newGridfile = directory & "\" & Path.GetFileName(gridFile)
                    ' Grids from different folders that share a file name collide here, because
                    ' Copy does not overwrite and throws.
                    If Not String.Equals(Path.GetFullPath(gridFile), Path.GetFullPath(newGridfile), StringComparison.OrdinalIgnoreCase) Then
                        File.Copy(gridFile, newGridfile)
                    End If
                Next
            Next
        Next

        ' Only file names are written, so the new index refers to the copies beside it.
        Dim T As New AMETortugaRW(Me, False)
        T.ExportToXml(amefile)
    End Sub

    ''' <summary>
    ''' Replaces the Metadata of this AME with nre Metadata.
    ''' </summary>
    ''' <param name="newMetada">New Metadatata to replace into this AME.</param>
    ''' <remarks></remarks>
    Public Sub ReplaceMetadata(ByVal newMetada As MetaDatosCAPRA)
        mvarMetaDatos = newMetada.SuperClon
    End Sub

    ''' <summary>
    ''' Forces the filename to be a given filename.
    ''' </summary>
    ''' <param name="newFilename">New FileName, normally used when saving a file
    '''  by a different name without reopening (which deletes all data).</param>
    ''' <remarks></remarks>
    Public Sub SetFileName(ByVal newFilename As String)
        mvarFileName = newFilename
    End Sub

    ''' <summary>
    ''' Gets a single scenario for this Tortuga as a scenario-like structure.
    ''' </summary>
    ''' <param name="numScenario">Scenario number.</param>
    ''' <returns>A structure resembling a scenario, but without results, only File names that can be used
    ''' to read response grids.</returns>
    ''' <remarks></remarks>
    Public Function GetScenarioRW(ByVal numScenario As Integer) As EscenarioTortuga
        ' Out-of-range numbers return Nothing instead of throwing.
        If numScenario <= 0 Or numScenario > NumScenarios Then
            Return Nothing
        End If
        Dim a As New EscenarioTortuga
        a.Frequency = mvarFrecuencias(numScenario)
        a.Name = mvarNombreEscenarios(numScenario)
        ' The array is sized exactly and ordered intensity-major from index 0. id is left at 0 and
        ' file names are returned as stored.
        ReDim a.Malla(NumMoments * NumIntensities - 1)
        Dim Contador As Integer = 0
        For ni = 1 To NumIntensities
            For nm = 1 To NumMoments
                a.Malla(Contador) = New Malla With {
                    .IDIntensidad = ni,
                    .IDMomento = nm,
                    .fileName = GridFileName(numScenario, ni, nm)
                }
                Contador += 1
            Next
        Next

        Return a
    End Function

End Class
