' Reads ground-motion attenuation models and turns them into a lognormal random variable for a
' given period, magnitude, distance and depth. A ModeloAtenuacion is either a tabulated model
' (TipoBuiltIn 0) or one of the formula models held in the shared MODBI array. For a table, the
' caller sets NombreModelo and calls LeeTablaAtenuacion, or passes a BinaryReader to
' LlenaTablaAtenuacionBinaria, before any query; WriteTablaBinaria writes the layout the binary
' reader expects. Calaca then interpolates the log-valued grids, or hands built-in models to
' Calaquin, which evaluates the MODBI entry at the two bracketing periods and interpolates between
' them. Ordenadas describes the spectral ordinates with one intensity-level count shared by all
' instances, and ESitioDF interpolates a small magnitude–period factor table.
Option Strict On
Option Explicit On
Imports WELTEZO.RandomFunctions.VariableAleatoria
Imports WELTEZO.RandomFunctions
Imports Crisis.GeneralFunctions
Imports Crisis.GeneralFunctions.Enumerations
''' <summary>
''' Groups the ordinate description, the attenuation model, the built-in coefficient sets and the
''' site-factor table under one module, so the module-level DF instance and the shared MODBI array
''' are visible to all of them.
''' </summary>
<CLSCompliant(True)> Public Module Attenuation

    ''' <summary>
    ''' One module-level instance of the site-factor table, created with the module, so its
    ''' constructor fills the FT, M and T arrays once and every caller of FactorSitio through DF
    ''' shares those values.
    ''' </summary>
    Private DF As New ESitioDF

    ''' <summary>
    ''' One spectral ordinate: a period T, the smallest and largest intensity Amin and Amax, and a
    ''' units label; IntensityLevel spaces NA intensity levels geometrically between Amin and Amax.
    ''' </summary>
    <CLSCompliant(True)> Public Structure Ordenadas
        ''' <summary>
        ''' NA is Shared, so this changes the number of intensity levels for every Ordenadas value
        ''' at once, and with it the spacing each instance's IntensityLevel returns.
        ''' </summary>
        Public Shared Sub SetNA(newNA As Integer)
            mvarNA = newNA
        End Sub
        ''' <summary>
        ''' Copies the four per-instance fields from newOspec; NA is not copied because it is shared
        ''' by all instances anyway.
        ''' </summary>
        Public Sub Iguala(newOspec As Ordenadas)
            mvarAmin = newOspec.mvarAmin
            mvarAmax = newOspec.mvarAmax
            mvarT = newOspec.mvarT
            mvarUnidades = newOspec.mvarUnidades
        End Sub
        Public Shared NCMAX As Short = 100

        ''' <summary>
        ''' Amin and Amax bound the intensity levels; Delta takes the logarithm of their ratio, so
        ''' both must be positive and Amin nonzero for the levels to be finite.
        ''' </summary>
        Private mvarAmin As Double
        Private mvarAmax As Double
        ''' <summary>
        ''' Structural period of this ordinate; LeeTablaAtenuacion compares the T of the first and
        ''' last ordinate against the table's period range.
        ''' </summary>
        Private mvarT As Double
        Private mvarUnidades As String


        ''' <summary>
        ''' Number of intensity levels used by all ordinates; it is set only through SetNA and read
        ''' through the NA property.
        ''' </summary>
        Private Shared mvarNA As Integer

        ''' <summary>
        ''' Natural-log step between consecutive intensity levels. Example: Amin 0.01, Amax 1 and NA
        ''' 3 give ln(100)/2 = 2.3026. The divisor is NA - 1, so NA has to be at least 2 for a
        ''' finite step.
        ''' </summary>
        Private ReadOnly Property Delta As Double
            Get
                Return Math.Log(mvarAmax / mvarAmin) / (mvarNA - 1)
            End Get
        End Property
        Public ReadOnly Property Unidades() As String
            Get
                Return mvarUnidades
            End Get
        End Property
        Public ReadOnly Property Amax() As Double
            Get
                Return mvarAmax
            End Get
        End Property
        Public ReadOnly Property Amin() As Double
            Get
                Return mvarAmin
            End Get
        End Property
        Public ReadOnly Property T() As Double
            Get
                Return mvarT
            End Get
        End Property
        ''' <summary>
        ''' Level Ia counts from 1 and equals Amin times exp((Ia-1)*Delta). With Amin 0.01, Amax 1
        ''' and NA 3, Ia = 1, 2, 3 give 0.01, 0.1 and 1; Ia = 1 is always Amin and Ia = NA is Amax.
        ''' </summary>
        Public Function IntensityLevel(ByVal Ia As Integer) As Double
            Return Amin * Math.Exp((Ia - 1) * Delta)
        End Function
        Public Shared ReadOnly Property NA As Integer
            Get
                Return mvarNA
            End Get
        End Property

        ''' <summary>
        ''' True only when both bounds are positive and Amax strictly exceeds Amin, which is what
        ''' Delta's logarithm needs of the bounds; the shared NA is not examined here.
        ''' </summary>
        Public Function IsValid() As Boolean
            If mvarAmin > 0 And mvarAmax > 0 And mvarAmax > mvarAmin Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Builds one text line of T, Amin and Amax in scientific format, each followed by
        ''' Separador, and then the units; the default separator is two spaces.
        ''' </summary>
        Public Function ToLine(Optional ByVal Separador As String = "  ") As String
            Dim Linea As String = ""
            Linea += Format(mvarT, "scientific") & Separador
            Linea += Format(mvarAmin, "scientific") & Separador
            Linea += Format(mvarAmax, "scientific") & Separador
            Linea += mvarUnidades
            Return Linea
        End Function
        ''' <summary>
        ''' Parses a comma-separated line into a new Ordenadas: field 0 is T, 1 is Amin, 2 is Amax
        ''' and 3 is the units. Fewer than four fields raise an index exception, and non-numeric
        ''' text makes CDbl throw; Linea itself is not changed.
        ''' </summary>
        Public Shared Function DescifraLinea(ByRef Linea As String) As Ordenadas
            Dim NuevaOrdenada As New Ordenadas
            Dim Amin As Double
            Dim Amax As Double
            Dim T As Double
            Dim Unidades As String

            Dim Campos() As String
            ' Split on commas only, so spaces around the numbers are left to CDbl, which reads
            ' them with the current culture's number format.
            Campos = Split(Linea, ",")
            T = CDbl(Campos(0))
            Amin = CDbl(Campos(1))
            Amax = CDbl(Campos(2))
            Unidades = Campos(3)

            NuevaOrdenada.Llena(Amin, Amax, T, Unidades)

            Return NuevaOrdenada
        End Function


        ''' <summary>
        ''' Sets all four per-instance fields in one call; DescifraLinea relies on this after
        ''' parsing. No validation happens here, so call IsValid afterwards when the bounds come
        ''' from input.
        ''' </summary>
        Public Sub Llena(ByVal newAmin As Double, ByVal newAmax As Double, ByVal newT As Double, ByVal newUnidades As String)
            mvarAmin = newAmin
            mvarAmax = newAmax
            mvarT = newT
            mvarUnidades = newUnidades
        End Sub
        ''' <summary>
        ''' Resets the per-instance fields to zero and an empty units string; afterwards IsValid
        ''' returns False until Llena or Iguala supplies new bounds.
        ''' </summary>
        Public Sub Limpia()
            mvarAmin = 0
            mvarAmax = 0
            mvarT = 0
            mvarUnidades = ""
        End Sub


    End Structure

    ''' <summary>
    ''' Wraps a one-dimensional Double array so that an array of these can hold a separately sized
    ''' row per period; Sla uses it.
    ''' </summary>
    <CLSCompliant(True)> Public Structure Tabla1D
        Public Valor() As Double
    End Structure

    ''' <summary>
    ''' Wraps a two-dimensional Double array so each period can own its own magnitude-by-distance
    ''' grid; Acel uses it.
    ''' </summary>
    <CLSCompliant(True)> Public Structure Tabla2D
        Public Valor(,) As Double
    End Structure

    ''' <summary>
    ''' One attenuation model. For TipoBuiltIn 0 the grids below hold a table; for 1 to NUM_MODBI
    ''' the formulas of MODBI(TipoBuiltIn) are evaluated instead and only the distance grid, TipoDis
    ''' and WAmax are filled by the readers.
    ''' </summary>
    <CLSCompliant(True)> Public Structure ModeloAtenuacion

        ''' <summary>
        ''' Modelos de atenuación incluidos (usuario puede agregar uno más)
        ''' Debe coincidir con el arreglo MODBI.
        ''' </summary>
        Public Shared NUM_MODBI As Short = 4
        ''' <summary>
        ''' Upper limits on grid size; both readers append a message when NMag falls outside 2 to
        ''' Max_No_Mag or NRaD outside 2 to Max_No_R, but they keep reading rather than stop.
        ''' </summary>
        Public Shared Max_No_Mag As Short = 20
        Public Shared Max_No_R As Short = 50
        ''' <summary>
        ''' Has NUM_MODBI + 1 elements so that model number k sits at index k; element 0 is never
        ''' initialized, and TipoBuiltIn indexes this array directly.
        ''' </summary>
        Public Shared MODBI(NUM_MODBI) As ModelosBuiltIn

        ''' <summary>
        ''' Fills the coefficients of every built-in model once, before MODBI is first used.
        ''' </summary>
        Shared Sub New()
            ' Initialize(I) receives the index so that each element's NumBuiltIn matches its
            ' position, which NombreParametroBuiltIn switches on.
            For I As Integer = 1 To NUM_MODBI
                MODBI(I).Initialize(I)
            Next
        End Sub

        Public NombreModelo As String     'Nombre de archivo de datos
        ''' <summary>
        ''' Per period (from index 1), the natural logarithm of the tabulated ordinate at magnitude
        ''' index j and distance index k, both counted from 1; Calaca exponentiates after
        ''' interpolating.
        ''' </summary>
        Public Acel() As Tabla2D
        ''' <summary>
        ''' Per period, Valor(0) is one standard deviation for all magnitudes when positive; when
        ''' zero or negative, Valor(1..NMag) hold one value per magnitude instead.
        ''' </summary>
        Public Sla() As Tabla1D
        ''' <summary>
        ''' Per period truncation setting: 0 means no truncation, a positive value is an absolute
        ''' upper limit, a negative value is a number of standard deviations above the median in log
        ''' units.
        ''' </summary>
        Public WAmax() As Double
        ''' <summary>
        ''' Per period coefficient multiplied by the absolute depth H and added to the log ordinate
        ''' at every grid corner in Calaca.
        ''' </summary>
        Public CoefH() As Double
        ''' <summary>
        ''' Periods in ascending order starting at index 1; both period searches rely on that order,
        ''' and index 0 is left unused.
        ''' </summary>
        Public Periodos() As Double
        ''' <summary>
        ''' Magnitude grid point j (from 1) is Minf + (j-1)*DMag.
        ''' </summary>
        Public Minf, DMag As Double   'Inferior y espaciamiento en magn.
        Public NMag As Integer   'Número de intervalos en magnitud
        ''' <summary>
        ''' After reading, both hold natural logarithms of distance: grid point k is exp(Rinf +
        ''' (k-1)*DRad), and Calaca clamps shorter distances up to exp(Rinf).
        ''' </summary>
        Public Rinf, DRad As Double   'Inferior y espaciamiento en dist.
        Public NRaD As Integer 'Número de intervalos en distancia
        ''' <summary>
        ''' Which distance measure the model expects, read from the table header or copied from the
        ''' built-in model.
        ''' </summary>
        Public TipoDis As TipoDistancia
        ''' <summary>
        ''' 0 selects the tabulated path; any value 1 to NUM_MODBI selects MODBI at that index; the
        ''' readers throw for anything else.
        ''' </summary>
        Public TipoBuiltIn As Short
        ''' <summary>
        ''' Model parameters indexed from 1; Initialize sizes it to hold indices 1 to 3, and the
        ''' built-in formulas read as many entries as their model needs.
        ''' </summary>
        Public Parametros() As Double
        ''' <summary>
        ''' Truncation setting for built-in models, with the same sign rules as WAmax; the readers
        ''' copy it into every WAmax slot and Calaquin tests it.
        ''' </summary>
        Public WAmaxBI As Double
        ''' <summary>
        ''' Calaquin divides each built-in median by this, so it must be nonzero; 1 keeps the result
        ''' in cm/s/s.
        ''' </summary>
        Public CoefUnidades As Double 'Factor para cambiar de cm/s/s a ne de Crisis


        ''' <summary>
        ''' Sizes the arrays for NPeriodos periods with NMagnitudes by NDistancias grids, each array
        ''' indexed from 1 with index 0 allocated but unused; existing contents are discarded.
        ''' </summary>
        Public Sub Initialize(ByVal NPeriodos As Integer, ByVal NMagnitudes As Integer, ByVal NDistancias As Integer)

            ' Parametros is sized here because the built-in formulas index it from 1 up to 3.
            ReDim Parametros(3)

            ReDim Acel(NPeriodos)
            ReDim Sla(NPeriodos)
            ' Each period gets its own grid; element 0 of Acel and Sla gets no Valor array, so
            ' nothing may index period 0.
            For I As Integer = 1 To NPeriodos

                ReDim Acel(I).Valor(NMagnitudes, NDistancias)
                ReDim Sla(I).Valor(NMagnitudes)
            Next
            ReDim WAmax(NPeriodos)
            ReDim CoefH(NPeriodos)
            ReDim Periodos(NPeriodos)

        End Sub

        ''' <summary>
        ''' For a table this is the highest period index read; for a built-in model it comes from
        ''' the MODBI entry, so it is right even though Periodos stays empty.
        ''' </summary>
        Public ReadOnly Property NumPeriodos() As Integer
            Get
                Dim NPeriodos As Integer
                Select Case TipoBuiltIn
                    Case 0
                        If Periodos Is Nothing Then
                            NPeriodos = 0
                        Else
                            ' UBound gives the last index, which equals the period count because
                            ' index 0 is left unused.
                            NPeriodos = UBound(Periodos)
                        End If
                    Case Else

                        NPeriodos = MODBI(TipoBuiltIn).NumPeriodos
                End Select

                Return NPeriodos

            End Get
        End Property


        ''' <summary>
        ''' Lee la tabla de atenuación. En NombreModelo debe venir el nombre del archivo de la tabla.
        ''' </summary>
        ''' <param name="OrdEsp">Ordenadas espectrales</param>
        ''' <returns>Error from the reading process or empty if no error</returns>
        Public Function LeeTablaAtenuacion(ByVal OrdEsp() As Ordenadas) As String

            ' Reused as the maximum magnitude, then as the maximum distance, then as that
            ' distance's logarithm; for built-ins it holds the log of the upper distance.
            Dim MagM As Double
            ' Message texts indexed from 1; the value checks below append entries 6 and 7 once per
            ' offending period.
            Dim NumMensaje(8) As String

            ' Preparando el arreglo de mensajes de error
            NumMensaje(1) = "Blank file name for attenuation model "
            NumMensaje(2) = "File for attenuation model does not exist "
            NumMensaje(3) = "Wrong number of magnitudes in attenuation model "
            NumMensaje(4) = "Wrong number of distances in attenuation model "
            NumMensaje(5) = "Wrong format in attenuation model "
            NumMensaje(6) = "Intensities equal to zero are not valid in attenuation model "
            NumMensaje(7) = "A value of standard deviation is cero in model "
            NumMensaje(8) = "Inconsistency in the periods of attenuation table "

            'Temporarily  for 2D tables
            Dim NRaDAux As Integer = 20
            Dim RsupRepAux As Double = 300
            Dim Line1 As String
            Dim Vector(10) As Object

            Dim NMF As String = "", Rsup As Double
            Dim Nordx1 As Integer, Ind As Integer, Nper As Integer
            Dim J, K As Integer
            Dim Avec As Double = 0.0#
            Dim Mensajes As String = ""
            Dim ModeloModif As Boolean
            ' An empty return means the model was read without complaint; any other text is a
            ' newline-separated list of problems.
            LeeTablaAtenuacion = ""

            Try

                ' A table is read from disk only for TipoBuiltIn 0; built-ins just get their
                ' distance grid and WAmax set up.
                Select Case TipoBuiltIn
                    Case 0
                        'Leyendo la tabla de atenuación

                        Nordx1 = FreeFile()        'ASIGNA NUMERO DE UNIDAD PARA ARCHIVO A LEER
                        NMF = NombreModelo


                        ' An empty name is reported and the function returns without touching any
                        ' grid.
                        If NMF = "" Then
                            LeeTablaAtenuacion = "Blank file for attenuation model"
                            FileClose(Nordx1)
                            Exit Function
                        End If

                        If Not My.Computer.FileSystem.FileExists(NMF) And TipoBuiltIn = 0 Then
                            LeeTablaAtenuacion = "File " & NMF & " does not exist"
                            FileClose(Nordx1)
                            Exit Function
                        End If


                        ' The file starts with three values read by Input: minimum magnitude,
                        ' maximum magnitude and the number of magnitudes.
                        FileOpen(Nordx1, NMF, OpenMode.Input)
                        Input(Nordx1, Minf)
                        Input(Nordx1, MagM) 'Magnitud máxima en el archivo
                        Input(Nordx1, NMag)
                        ' Example: Minf 4.5, maximum 8.0 and NMag 8 give DMag = 3.5/7 = 0.5, so
                        ' the grid is 4.5, 5.0, ..., 8.0.
                        DMag = (MagM - Minf) / (NMag - 1)
                        ' The count is checked only after the division; an out-of-range count is
                        ' reported but reading goes on.
                        If NMag < 2 Or NMag > Max_No_Mag Then Mensajes = "Wrong number of magnitudes in attenuation model " & NMF & ". Number of magnitudes must be between 2 and " & Max_No_Mag

                        ' The next line holds minimum distance, maximum distance, number of
                        ' distances and an optional distance-type code.
                        Line1 = LineInput(Nordx1)

                        ' Vector is filled from index 1, and Ind is taken as the number of fields
                        ' found, so the fourth field is read only when Ind is 4.
                        Ind = Descifra(Line1, Vector)
                        Rinf = CDbl(Vector(1))
                        MagM = CDbl(Vector(2))
                        NRaD = CInt(Vector(3))
                        ' Codes 0 and 1, unknown codes and a missing fourth field all give Jb; 2,
                        ' 3 and 4 give Rrup, Rseis and Repi.
                        If Ind = 4 Then
                            Select Case CInt(Vector(4))
                                Case 0, 1
                                    TipoDis = TipoDistancia.Jb
                                Case 2
                                    TipoDis = TipoDistancia.Rrup
                                Case 3
                                    TipoDis = TipoDistancia.Rseis
                                Case 4
                                    TipoDis = TipoDistancia.Repi
                                Case Else
                                    TipoDis = TipoDistancia.Jb
                            End Select
                        Else
                            TipoDis = TipoDistancia.Jb
                        End If

                        Rsup = (MagM - Rinf) / (NRaD - 1)      'Espaciamiento en MR
                        ' The distance grid is uniform in natural log. Example: 5 to 500 km with
                        ' NRaD 3 gives DRad = (6.215 - 1.609)/2 = 2.303, i.e. points 5, 50 and 500
                        ' km.
                        Rinf = Math.Log(Rinf)
                        MagM = Math.Log(MagM)
                        DRad = (MagM - Rinf) / (NRaD - 1)      'Espaciamiento en MR
                        ' Like the magnitude count, this only adds a message; the spacing was
                        ' already computed with whatever NRaD held.
                        If NRaD < 2 Or NRaD > Max_No_R Then Mensajes = Mensajes & vbCr & "Wrong number of distances in attenuation model " & NMF & ". Number of distances must be between 2 and " & Max_No_R
                        Nper = 0
                        ' One block per period until end of file: a header line, then NMag*NRaD
                        ' ordinates, then NMag standard deviations when the header's sigma is not
                        ' positive.
                        While Not EOF(Nordx1)
                            Nper += 1
                            ' Because the first block does ReDim Preserve to size 1, arrays left
                            ' by an earlier read are cut back and overwritten rather than appended
                            ' to.
                            ReDim Preserve Periodos(Nper)

                            ReDim Preserve Acel(Nper)
                            ReDim Preserve Sla(Nper)
                            ' The grid for the new period is allocated fresh, without Preserve,
                            ' since it is filled completely below.
                            ReDim Acel(Nper).Valor(NMag, NRaD)
                            ReDim Sla(Nper).Valor(NMag)

                            ReDim Preserve WAmax(Nper)
                            ReDim Preserve CoefH(Nper)
                            ' The header gives period and sigma, then optional WAmax and CoefH;
                            ' missing optional fields become 0, meaning no truncation and no depth
                            ' term.
                            Line1 = LineInput(Nordx1)

                            Ind = Descifra(Line1, Vector)
                            Periodos(Nper) = CDbl(Vector(1))

                            ' A positive value is the single sigma for all magnitudes; zero or
                            ' negative signals that per-magnitude values follow the ordinates.
                            Sla(Nper).Valor(0) = CDbl(Vector(2))

                            If Ind >= 3 Then
                                WAmax(Nper) = CDbl(Vector(3))
                            Else
                                WAmax(Nper) = 0.0#
                            End If

                            If Ind >= 4 Then
                                CoefH(Nper) = CDbl(Vector(4))
                            Else
                                CoefH(Nper) = 0.0#
                            End If


                            ' Reset per period so that at most one "zero intensity" message is
                            ' added for each period block.
                            ModeloModif = False
                            ' Ordinates are read magnitude by magnitude, with all distances of one
                            ' magnitude before the next; the binary reader and writer use the same
                            ' order.
                            For J = 1 To NMag
                                For K = 1 To NRaD
                                    Input(Nordx1, Avec)
                                    ' Non-positive ordinates are replaced by 1e-20 so the
                                    ' logarithm stays finite (about -46.05) while the problem is
                                    ' reported.
                                    If Avec <= 0.0# Then
                                        If Not ModeloModif Then
                                            Mensajes = Mensajes & vbCrLf & NumMensaje(6) & NMF
                                            ModeloModif = True
                                        End If
                                        Avec = 1.0E-20
                                    End If
                                    Acel(Nper).Valor(J, K) = Math.Log(Avec)

                                Next K
                            Next J
                            ' Per-magnitude sigmas are read only when the header sigma is not
                            ' positive; non-positive values are reported once per period but kept.
                            If Sla(Nper).Valor(0) <= 0 Then
                                ModeloModif = False
                                For J = 1 To NMag
                                    Input(Nordx1, Sla(Nper).Valor(J))
                                    If Sla(Nper).Valor(J) <= 0.0 Then
                                        If Not ModeloModif Then
                                            Mensajes = Mensajes & vbCr & NumMensaje(7) & NMF
                                            ModeloModif = True
                                        End If
                                    End If
                                Next J
                            End If

                        End While

                        'Tomar la primera y última ordenada espectral
                        Dim NP As Integer = UBound(OrdEsp)
                        ' The table's period range must cover the requested ordinates. Example:
                        ' periods 0.1 to 2.0 with ordinates from 0.05 to 1.0 add a message, since
                        ' 0.1 > 0.05.
                        If Periodos(1) > OrdEsp(1).T Or Periodos(NumPeriodos) < OrdEsp(NP).T Then Mensajes = Mensajes & vbCr & "Range of periods given in attenuation table " & NMF & "does not contain the range of the computation spectral periods"

                        FileClose(Nordx1)
                        Return Mensajes 'terminó la lectura

                    ' Built-in models need no file; only the grids used by Calca-level code and
                    ' WAmax are prepared.
                    Case 1 To NUM_MODBI
                        ' Example: Rmin 1 gives Rinf = ln 1 = 0 and ln 300 = 5.704, so DRad =
                        ' 5.704/19 ≈ 0.300 over 20 points.
                        NRaD = NRaDAux
                        Rinf = Math.Log(MODBI(TipoBuiltIn).Rmin)
                        MagM = Math.Log(RsupRepAux)
                        DRad = (MagM - Rinf) / (NRaD - 1)      'Espaciamiento en MR

                        ' A fixed magnitude grid for built-ins: 8 points from 4.5 stepping 0.5,
                        ' ending at 8.0.
                        NMag = 8
                        Minf = 4.5
                        DMag = 0.5
                        TipoDis = MODBI(TipoBuiltIn).TipoDis
                        Dim NP As Integer = MODBI(TipoBuiltIn).NumPeriodos

                        ' WAmax gets one slot per built-in period, all set to WAmaxBI, so
                        ' Calaquin's negative-truncation case finds the same value at any index.
                        ReDim WAmax(NP)
                        ReDim CoefH(NP)

                        For Nper = 1 To NP
                            WAmax(Nper) = WAmaxBI
                        Next

                    ' The exception goes straight to the Catch below, which turns it into the
                    ' returned message text.
                    Case Else
                        Throw New IndexOutOfRangeException("Invalid attenuation model number")

                End Select
            Catch ex As Exception

                ' Any failure during reading, such as a malformed number or a short file, ends
                ' here; messages collected so far are kept and followed by the exception text and
                ' the file name.
                LeeTablaAtenuacion = Mensajes & vbCr & ex.Message & "  " & NMF
                FileClose(Nordx1)
            End Try

        End Function
        ''' <summary>
        ''' Binary counterpart of LeeTablaAtenuacion with the layout WriteTablaBinaria produces;
        ''' problems are collected in the returned list instead of a string, and an empty list means
        ''' success.
        ''' </summary>
        Public Function LlenaTablaAtenuacionBinaria(ByVal br As System.IO.BinaryReader, ByVal ordEsp() As Ordenadas) As ArrayList
            Dim Lista As New ArrayList

            Try
                Select Case TipoBuiltIn
                    Case 0 ' Table 2D from File
                        'Read attenuation table
                        Minf = br.ReadDouble     'Mínima Mr

                        ' Header layout: Double min magnitude, Double max magnitude, Int32 count,
                        ' Double min distance, Double max distance, Int32 count, Int32 distance
                        ' type, Int32 number of periods.
                        Dim Magmax As Double = br.ReadDouble    'Máxima Mr
                        NMag = br.ReadInt32      'Número de Mr
                        DMag = (Magmax - Minf) / (NMag - 1) 'espaciamiento en Mr
                        If NMag < 2 Or NMag > Max_No_Mag Then Lista.Add("Wrong number of magnitudes in attenuation model " & NombreModelo & ". Number of magnitudes must be between 2 and " & Max_No_Mag)

                        Rinf = br.ReadDouble
                        Dim Rsup As Double = br.ReadDouble
                        NRaD = br.ReadInt32
                        ' The stored integer is cast directly to TipoDistancia, unlike the text
                        ' reader's code mapping.
                        TipoDis = CType(br.ReadInt32, TipoDistancia)

                        ' Distances are converted to natural logs here as in the text reader, so
                        ' WriteTablaBinaria must exponentiate them back on output.
                        Rinf = Math.Log(Rinf)
                        Rsup = Math.Log(Rsup)
                        DRad = (Rsup - Rinf) / (NRaD - 1)      'Espaciamiento en MR

                        If NRaD < 2 Or NRaD > Max_No_R Then Lista.Add("Wrong number of distances in attenuation model " & NombreModelo & ". Number of distances must be between 2 and " & Max_No_R)

                        ' This local hides the NumPeriodos property inside the Select; it is the
                        ' count stored in the file.
                        Dim NumPeriodos As Integer = br.ReadInt32      'Lee la cantidad de períodos que hay en el archivo

                        For NP As Integer = 1 To NumPeriodos
                            ReDim Preserve Periodos(NP)
                            ReDim Preserve Acel(NP)
                            ReDim Preserve Sla(NP)
                            ReDim Acel(NP).Valor(NMag, NRaD)
                            ReDim Sla(NP).Valor(NMag)
                            ReDim Preserve WAmax(NP)
                            ReDim Preserve CoefH(NP)
                            ' Per period: Double period, Double sigma, Double WAmax, Double CoefH,
                            ' then NMag*NRaD Double ordinates, then NMag Double sigmas only when
                            ' the sigma is not positive.
                            Periodos(NP) = br.ReadDouble      'Lee el valor del período
                            Sla(NP).Valor(0) = br.ReadDouble      'lee la desviación estándar del período
                            WAmax(NP) = br.ReadDouble
                            CoefH(NP) = br.ReadDouble
                            For I As Integer = 1 To NMag
                                For J As Integer = 1 To NRaD
                                    ' Rsup is reused as a scratch holder for each ordinate;
                                    ' non-positive values are reported with their period,
                                    ' magnitude and distance indices and stored as ln(1e-20).
                                    Rsup = br.ReadDouble
                                    If Rsup <= 0 Then
                                        Lista.Add("Negative or zero value found in attenuation table. J, K, L = " & NP & ", " & I & ", " & J)
                                        Acel(NP).Valor(I, J) = Math.Log(1.0E-20)
                                    Else
                                        Acel(NP).Valor(I, J) = Math.Log(Rsup)
                                    End If
                                Next J
                            Next I
                            ' Like the text reader, per-magnitude sigmas are present only when the
                            ' period's sigma is not positive, so the reader and writer must agree
                            ' on this test.
                            If Sla(NP).Valor(0) <= 0 Then
                                For I As Integer = 1 To NMag
                                    Sla(NP).Valor(I) = br.ReadDouble
                                    If Sla(NP).Valor(I) <= 0 Then Lista.Add("A negative sigma value was found. J, K =" & NP & ", " & I)
                                Next I
                            End If

                        Next
                        Return Lista
                    ' Built-ins get a 20-point log distance grid from Rmin up to 200; the
                    ' magnitude grid is left as it was.
                    Case 1 To NUM_MODBI
                        ' The local NRaD hides the field, which is why the field is assigned
                        ' through Me.
                        Dim NRaD As Integer = 20
                        Dim DxIn As Double = 200
                        Me.NRaD = NRaD
                        Rinf = Math.Log(MODBI(TipoBuiltIn).Rmin)
                        Dim Rsup As Double = Math.Log(DxIn)
                        Me.DRad = (Rsup - Rinf) / (NRaD - 1)      'Espaciamiento en MR

                        TipoDis = MODBI(TipoBuiltIn).TipoDis
                        Dim NP As Integer = MODBI(TipoBuiltIn).NumPeriodos


                        ReDim WAmax(NP)
                        ReDim CoefH(NP)

                        For I As Integer = 1 To NP
                            WAmax(I) = WAmaxBI
                        Next

                        Return Lista
                    Case Else
                        Throw New IndexOutOfRangeException("Invalid attenuation model number")

                End Select
            Catch ex As Exception
                ' Any read failure, including running past the end of the stream, is added to the
                ' list along with the model name.
                Lista.Add(ex.Message & " found in " & NombreModelo)
                Return Lista
            End Try

        End Function
        ''' <summary>
        ''' Writes the binary layout read by LlenaTablaAtenuacionBinaria, undoing the log transforms
        ''' so a round trip restores the same grids.
        ''' </summary>
        Public Sub WriteTablaBinaria(ByVal bw As System.IO.BinaryWriter)

            Dim NP As Integer

            Dim Rinfn As Double
            Dim Rsupn As Double

            bw.Write(Minf)
            ' The maximum magnitude is rebuilt from the grid; with Minf 4.5, NMag 8 and DMag 0.5
            ' it is 4.5 + 7*0.5 = 8.0.
            Dim Mmax As Double = Minf + (NMag - 1) * DMag
            bw.Write(Mmax)
            bw.Write(NMag)

            Rinfn = Math.Exp(Rinf)
            ' Rinf and DRad are logs, so the end distances are recovered with Exp; e.g. Rinf = ln
            ' 5 and DRad = 2.303 over 3 points give 5 and 500.
            Rsupn = Math.Exp(Rinf + (NRaD - 1) * DRad)
            bw.Write(Rinfn)
            bw.Write(Rsupn)
            bw.Write(NRaD)
            bw.Write(CInt(TipoDis))
            ' Uses the property, so for a table this is the number of periods read.
            bw.Write(NumPeriodos)
            For NP = 1 To NumPeriodos

                bw.Write(Periodos(NP))
                bw.Write(Sla(NP).Valor(0))
                bw.Write(WAmax(NP))
                bw.Write(CoefH(NP))
                For Ind As Integer = 1 To NMag
                    For K As Integer = 1 To NRaD
                        ' Ordinates are written as values, not logs, because the reader takes
                        ' Math.Log of each one.
                        bw.Write(Math.Exp(Acel(NP).Valor(Ind, K)))
                    Next
                Next

                ' Per-magnitude sigmas are written under the same condition the reader uses to
                ' expect them.
                If Sla(NP).Valor(0) <= 0 Then
                    For Ind As Integer = 1 To NMag
                        bw.Write(Sla(NP).Valor(Ind))
                    Next
                End If
            Next
        End Sub


        ''' <summary>
        ''' Median and dispersion of a lognormal ordinate at period T, magnitude Mag, distance
        ''' Distancia and depth H; tables are interpolated here, built-ins go through Calaquin.
        ''' </summary>
        Public Function Calaca(ByVal T As Double, ByVal Mag As Double, ByVal Distancia As Double, ByVal H As Double) As VariableAleatoria

            Dim DistanciaA As Double
            ' Distances below the first grid point are raised to it, so the table is never
            ' extrapolated toward shorter distances and built-ins never see less than Rmin.
            If Distancia < Math.Exp(Rinf) Then
                DistanciaA = Math.Exp(Rinf)
            Else
                DistanciaA = Distancia
            End If

            If TipoBuiltIn = 0 Then

                'Obtiene los periodos inferior y superior a T
                Dim MInicial As Integer = SacaPeriodosInterpolacion(T)
                Dim MFinal As Integer = MInicial + 1
                MFinal = Math.Min(MFinal, NumPeriodos)
                'Ubica cuál es la magnitud inferior que está siendo usada
                Dim Mid As Integer = CInt(Int((Mag - Minf) / DMag) + 1)
                Mid = Math.Max(Mid, 1)                   'Verifica que el valor sea válido
                ' Clamping to 1..NMag-1 keeps a full cell, so a magnitude outside the grid
                ' extrapolates linearly; Mag 8.5 on a grid ending at 8.0 uses cell 7 with FracMag
                ' 2.
                Mid = Math.Min(Mid, NMag - 1)
                Dim K2D As Integer = Mid + 1
                Dim Rid, K3D As Integer
                Dim LAvec As Double = Math.Log(DistanciaA)
                'Ubica cuál es la distancia inferior que está siendo usada
                Rid = CInt(Int((LAvec - Rinf) / DRad) + 1)
                Rid = Math.Max(Rid, 1)
                Rid = Math.Min(Rid, NRaD - 1)
                K3D = Rid + 1

                'Calcula el factor de pesos correspondiente a cada
                'uno de los 8 vértices que componen el cubo de
                'magnitud, distancia y período
                Dim FracT As Double
                ' A single period gives weight 1 to MFinal, which is the same period. Example:
                ' periods 0.1, 0.2, 0.5 and T 0.3 give cell 2 and FracT = 0.1/0.3 = 0.333.
                If Not (MFinal = MInicial) Then
                    FracT = (T - Periodos(MInicial)) / (Periodos(MFinal) - Periodos(MInicial))
                Else
                    FracT = 1.0#
                End If
                Dim FracTMenos As Double = 1.0# - FracT
                Dim FracMag, FracMagMenos As Double
                ' Fractions are linear in magnitude and in log distance; with MagInf 6.0 and Mag
                ' 6.2 FracMag is 0.4.
                Dim MagInf As Double = Minf + (Mid - 1) * DMag
                FracMag = (Mag - MagInf) / DMag
                FracMagMenos = 1.0# - FracMag
                Dim DistInf As Double = Rinf + (Rid - 1) * DRad
                Dim FracDist As Double = (LAvec - DistInf) / DRad
                Dim FracDistMenos As Double = 1.0# - FracDist

                'El valor central del logaritmo de las ordenadas se calcula sumando
                'las contribuciones de los 8 vértices
                Dim Aux1, Aux2, Aux3, Aux4, Aux5, Aux6, Aux7, Aux8 As Double
                ' The depth term uses |H|, so negative depths behave like positive ones.
                Dim AbsH As Double = Math.Abs(H)
                ' Trilinear interpolation over the 8 corners of the period-magnitude-distance
                ' cell; the weights sum to 1, so adding CoefH*|H| at each corner equals adding the
                ' interpolated depth term once.
                Aux1 = (Acel(MInicial).Valor(Mid, Rid) + CoefH(MInicial) * AbsH) * FracTMenos * FracMagMenos * FracDistMenos
                Aux2 = (Acel(MInicial).Valor(K2D, Rid) + CoefH(MInicial) * AbsH) * FracTMenos * FracMag * FracDistMenos
                Aux3 = (Acel(MInicial).Valor(K2D, K3D) + CoefH(MInicial) * AbsH) * FracTMenos * FracMag * FracDist
                Aux4 = (Acel(MInicial).Valor(Mid, K3D) + CoefH(MInicial) * AbsH) * FracTMenos * FracMagMenos * FracDist
                Aux5 = (Acel(MFinal).Valor(Mid, Rid) + CoefH(MFinal) * AbsH) * FracT * FracMagMenos * FracDistMenos
                Aux6 = (Acel(MFinal).Valor(K2D, Rid) + CoefH(MFinal) * AbsH) * FracT * FracMag * FracDistMenos
                Aux7 = (Acel(MFinal).Valor(K2D, K3D) + CoefH(MFinal) * AbsH) * FracT * FracMag * FracDist
                Aux8 = (Acel(MFinal).Valor(Mid, K3D) + CoefH(MFinal) * AbsH) * FracT * FracMagMenos * FracDist
                ' Interpolation happens on log ordinates and the sum is exponentiated, giving a
                ' median that varies geometrically between grid points.
                Calaca.Central = Math.Exp(Aux1 + Aux2 + Aux3 + Aux4 + Aux5 + Aux6 + Aux7 + Aux8)

                'La dispersión se interpola en magnitud y período
                Dim DesEst1, DesEst2 As Double
                ' Dispersion is interpolated only in period and magnitude; a period with a
                ' positive single sigma contributes it at both magnitude corners.
                If Sla(MInicial).Valor(0) > 0 Then
                    DesEst1 = Sla(MInicial).Valor(0)
                    DesEst2 = DesEst1
                Else
                    DesEst1 = Sla(MInicial).Valor(Mid)
                    DesEst2 = Sla(MInicial).Valor(K2D)
                End If

                Dim DesEst3, DesEst4 As Double
                If Sla(MFinal).Valor(0) > 0 Then
                    DesEst3 = Sla(MFinal).Valor(0)
                    DesEst4 = DesEst3
                Else
                    DesEst3 = Sla(MFinal).Valor(Mid)
                    DesEst4 = Sla(MFinal).Valor(K2D)
                End If
                DesEst1 = DesEst1 * FracTMenos * FracMagMenos
                DesEst2 = DesEst2 * FracTMenos * FracMag
                DesEst3 = DesEst3 * FracT * FracMagMenos
                DesEst4 = DesEst4 * FracT * FracMag

                ' The four weights sum to 1, so equal sigmas at all corners return that sigma
                ' unchanged.
                Calaca.Dispersion = DesEst1 + DesEst2 + DesEst3 + DesEst4

                ' Determinar si se trunca o no
                Calaca.Tipo = TipoDistribucion.Lognormal
                ' Truncation follows the lower bracketing period's WAmax only.
                Select Case WAmax(MInicial)
                    Case 0
                        Calaca.Truncada = False
                    Case Is > 0
                        Calaca.Truncada = True
                        Calaca.Xmin = 0.0#
                        Calaca.Xmax = WAmax(MInicial)
                    Case Is < 0
                        Calaca.Truncada = True
                        Calaca.Xmin = 0.0#
                        ' A negative WAmax means that many dispersions above the median. Example:
                        ' Central 100, Dispersion 0.6 and WAmax -3 give Xmax = 100*exp(1.8) ≈ 605.
                        Calaca.Xmax = Math.Exp(Math.Abs(WAmax(MInicial)) * Calaca.Dispersion) * Calaca.Central
                End Select

            Else         'Modelos BuiltIn
                ' Built-in models receive the clamped distance.
                Calaca = Calaquin(T, Mag, DistanciaA, H)
            End If
        End Function
        ''' <summary>
        ''' Evaluates the built-in model at the two bracketing periods and interpolates linearly in
        ''' period; beyond the last period the median decays with the square of the period.
        ''' </summary>
        Public Function Calaquin(ByVal T As Double, ByVal Mag As Double, ByVal RR As Double, ByVal H As Double) As VariableAleatoria

            Dim TI, TF, A1I, A2I, K As Double
            Dim K1, K2 As Integer

            ' K1 and K2 are the bracketing indices; below the first period they are 1 and 2, at or
            ' above the last both are the last index.
            MODBI(TipoBuiltIn).SacaPeriodosInterpolacion(T, TI, TF, K1, K2)

            Dim VI, VF As VariableAleatoria

            ' Each built-in model has its own formula function, called once per bracketing period
            ' with the same magnitude, distance and parameters.
            Select Case TipoBuiltIn
                Case 1
                    VI = MODBI(1).CalABSI(Mag, RR, K1, Parametros)
                    VF = MODBI(1).CalABSI(Mag, RR, K2, Parametros)
                Case 2
                    VI = MODBI(2).CalSEA99(Mag, RR, K1, Parametros)
                    VF = MODBI(2).CalSEA99(Mag, RR, K2, Parametros)
                Case 3
                    VI = MODBI(3).CalDANIEL(Mag, RR, H, K1, Parametros)
                    VF = MODBI(3).CalDANIEL(Mag, RR, H, K2, Parametros)
                Case 4
                    VI = MODBI(4).CalYOUNGS(Mag, RR, H, K1, Parametros)
                    VF = MODBI(4).CalYOUNGS(Mag, RR, H, K2, Parametros)
            End Select

            ' Interpolar los valores obtenidos

            If K1 <> K2 Then
                ' Linear interpolation in period, not in log; below the first period T - TI is
                ' negative, so the line through periods 1 and 2 is extrapolated.
                K = TF - TI
                A1I = (VF.Central - VI.Central) / K
                Calaquin.Central = VI.Central + A1I * (T - TI)
                A2I = (VF.Dispersion - VI.Dispersion) / K
                Calaquin.Dispersion = VI.Dispersion + A2I * (T - TI)
            Else
                ' Beyond the last period the median scales by (TI/T)^2. Example: last period 3.0
                ' and T 6.0 give a factor 9/36 = 0.25; the dispersion is kept.
                Calaquin.Central = VI.Central * (TI * TI) / (T * T)
                Calaquin.Dispersion = VI.Dispersion
            End If
            'Convertir de cm/s/s a ne si es necesario
            Calaquin.Central = Calaquin.Central / CoefUnidades


            ' Determinar si se trunca o no
            Calaquin.Tipo = TipoDistribucion.Lognormal
            ' Same sign rules as the table case, but the test uses WAmaxBI.
            Select Case WAmaxBI
                Case 0
                    Calaquin.Truncada = False
                Case Is > 0
                    Calaquin.Truncada = True
                    Calaquin.Xmin = 0.0#
                    Calaquin.Xmax = WAmaxBI
                Case Is < 0
                    Calaquin.Truncada = True
                    Calaquin.Xmin = 0.0#
                    ' After either reader ran, WAmax holds WAmaxBI at every index, so this matches
                    ' the WAmaxBI test above.
                    Calaquin.Xmax = Math.Exp(Math.Abs(WAmax(K1)) * Calaquin.Dispersion) * Calaquin.Central
            End Select
        End Function

        ''' <summary>
        ''' Returns the lower index of the period interval that holds Tdeseado. Periodos must be
        ''' ascending from index 1. Below the first period it returns 1, and at or above the last it
        ''' returns NumPeriodos-1, or 1 when there is a single period, so the caller gets a full
        ''' interval to extrapolate from whenever one exists.
        ''' </summary>
        Private Function SacaPeriodosInterpolacion(ByVal Tdeseado As Double) As Integer

            ' Loop index for the search through Periodos when Tdeseado lies strictly inside the
            ' period range.
            Dim I As Integer

            Select Case Tdeseado
                Case Is <= Periodos(1)
                    Return 1
                Case Is >= Periodos(NumPeriodos)
                    Return Math.Max(NumPeriodos - 1, 1)
                Case Else
                    ' Returns at the first period above Tdeseado. Example: periods 0.1, 0.2, 0.5
                    ' and Tdeseado 0.3 return 2.
                    For I = 2 To NumPeriodos
                        If Periodos(I) > Tdeseado Then Return I - 1
                    Next
            End Select
        End Function

    End Structure

    ''' <summary>
    ''' Coefficients and period list of one formula-based attenuation model, filled by Initialize;
    ''' each Cal function reads only the coefficient arrays its model's case fills.
    ''' </summary>
    <CLSCompliant(True)> Public Structure ModelosBuiltIn
        Public Nombre As String                 'Nombre del modelo
        Public UnidadesOriginales As String     'Unidades originales del modelo
        Public NumParametros As Integer         'Número de parámetros
        Public NumPeriodos As Integer           'Número de períodos en el modelo
        Public NumBuiltIn As Integer            'Número que representa al modelo
        Public TipoDis As TipoDistancia
        ''' <summary>
        ''' Shortest distance the model accepts; ModeloAtenuacion uses it as the first point of the
        ''' log distance grid and Calaca clamps to it.
        ''' </summary>
        Public Rmin As Double
        ''' <summary>
        ''' Periods indexed from 1 in ascending order; SacaPeriodosInterpolacion depends on that
        ''' order and on NumPeriodos matching the filled count.
        ''' </summary>
        Public Periodo() As Double
        ''' <summary>
        ''' Coefficient arrays share the period index with Periodo; a model's case in Initialize
        ''' allocates only the arrays its formula uses, the rest stay Nothing.
        ''' </summary>
        Public Coef_1() As Double
        Public Coef_2() As Double
        Public Coef_3() As Double
        Public Coef_4() As Double
        Public Coef_5() As Double
        Public Coef_6() As Double
        Public Coef_7() As Double
        Public Coef_8() As Double
        Public Coef_9() As Double
        Public Coef_10() As Double
        Public Coef_11() As Double
        Public Coef_12() As Double
        Public Coef_13() As Double
        Public Coef_B1() As Double
        Public Coef_B2() As Double
        Public Coef_B3() As Double
        Public Coef_B4() As Double
        Public Coef_B5() As Double
        Public Coef_B6() As Double
        Public Coef_C1() As Double
        Public Coef_C2() As Double
        Public Coef_C3() As Double
        Public Coef_C4() As Double
        Public Coef_C5() As Double
        Public Coef_N() As Double
        Public Coef_Sigma() As Double


        ''' <summary>
        ''' Fills the name, units, distance type, Rmin, periods and coefficient arrays for model 1
        ''' to 4; any other number leaves everything but NumBuiltIn unset.
        ''' </summary>
        Public Sub Initialize(ByVal TipoBuiltIn As Integer)

            NumBuiltIn = TipoBuiltIn
            Select Case TipoBuiltIn
                Case 1
                    'AS97
                    Nombre = "Abrahamson & Silva (1997)"
                    UnidadesOriginales = "cm/s/s"
                    NumParametros = 3
                    NumPeriodos = 28
                    TipoDis = TipoDistancia.Repi
                    Rmin = 1.0#
                    ' The period and coefficient arrays are sized NumPeriodos + 1 so each period's
                    ' coefficients sit at the same index from 1.
                    ReDim Periodo(NumPeriodos)
                    Periodo(1) = 0.01
                    Periodo(2) = 0.02
                    Periodo(3) = 0.03
                    Periodo(4) = 0.04
                    Periodo(5) = 0.05
                    Periodo(6) = 0.06
                    Periodo(7) = 0.075
                    Periodo(8) = 0.09
                    Periodo(9) = 0.1
                    Periodo(10) = 0.12
                    Periodo(11) = 0.15
                    Periodo(12) = 0.17
                    Periodo(13) = 0.2
                    Periodo(14) = 0.24
                    Periodo(15) = 0.3
                    Periodo(16) = 0.36
                    Periodo(17) = 0.4
                    Periodo(18) = 0.46
                    Periodo(19) = 0.5
                    Periodo(20) = 0.6
                    Periodo(21) = 0.75
                    Periodo(22) = 0.85
                    Periodo(23) = 1.0#
                    Periodo(24) = 1.5
                    Periodo(25) = 2.0#
                    Periodo(26) = 3.0#
                    Periodo(27) = 4.0#
                    Periodo(28) = 5.0#
                    ' Case 1 fills the arrays CalABSI reads: Coef_1 to 6, 9 to 13, C1, C4, C5, B5,
                    ' B6 and N.
                    ReDim Coef_1(28)
                    Coef_1(1) = 1.64
                    Coef_1(2) = 1.64
                    Coef_1(3) = 1.69
                    Coef_1(4) = 1.78
                    Coef_1(5) = 1.87
                    Coef_1(6) = 1.94
                    Coef_1(7) = 2.037
                    Coef_1(8) = 2.1
                    Coef_1(9) = 2.16
                    Coef_1(10) = 2.272
                    Coef_1(11) = 2.407
                    Coef_1(12) = 2.43
                    Coef_1(13) = 2.406
                    Coef_1(14) = 2.293
                    Coef_1(15) = 2.114
                    Coef_1(16) = 1.955
                    Coef_1(17) = 1.86
                    Coef_1(18) = 1.717
                    Coef_1(19) = 1.615
                    Coef_1(20) = 1.428
                    Coef_1(21) = 1.16
                    Coef_1(22) = 1.02
                    Coef_1(23) = 0.828
                    Coef_1(24) = 0.26
                    Coef_1(25) = -0.15
                    Coef_1(26) = -0.69
                    Coef_1(27) = -1.13
                    Coef_1(28) = -1.46

                    ' The same value applies at every period, so a loop replaces the per-index
                    ' assignments.
                    ReDim Coef_2(28)
                    Dim I As Integer
                    For I = 1 To NumPeriodos
                        Coef_2(I) = 0.512
                    Next

                    ReDim Coef_3(28)
                    Coef_3(1) = -1.145
                    Coef_3(2) = -1.145
                    Coef_3(3) = -1.145
                    Coef_3(4) = -1.145
                    Coef_3(5) = -1.145
                    Coef_3(6) = -1.145
                    Coef_3(7) = -1.145
                    Coef_3(8) = -1.145
                    Coef_3(9) = -1.145
                    Coef_3(10) = -1.145
                    Coef_3(11) = -1.145
                    Coef_3(12) = -1.135
                    Coef_3(13) = -1.115
                    Coef_3(14) = -1.079
                    Coef_3(15) = -1.035
                    Coef_3(16) = -1.0052
                    Coef_3(17) = -0.988
                    Coef_3(18) = -0.9652
                    Coef_3(19) = -0.9515
                    Coef_3(20) = -0.9218
                    Coef_3(21) = -0.8852
                    Coef_3(22) = -0.8684
                    Coef_3(23) = -0.8383
                    Coef_3(24) = -0.7721
                    Coef_3(25) = -0.725
                    Coef_3(26) = -0.725
                    Coef_3(27) = -0.725
                    Coef_3(28) = -0.725

                    ReDim Coef_4(28)
                    Coef_4(1) = -0.144
                    Coef_4(2) = -0.144
                    Coef_4(3) = -0.144
                    Coef_4(4) = -0.144
                    Coef_4(5) = -0.144
                    Coef_4(6) = -0.144
                    Coef_4(7) = -0.144
                    Coef_4(8) = -0.144
                    Coef_4(9) = -0.144
                    Coef_4(10) = -0.144
                    Coef_4(11) = -0.144
                    Coef_4(12) = -0.144
                    Coef_4(13) = -0.144
                    Coef_4(14) = -0.144
                    Coef_4(15) = -0.144
                    Coef_4(16) = -0.144
                    Coef_4(17) = -0.144
                    Coef_4(18) = -0.144
                    Coef_4(19) = -0.144
                    Coef_4(20) = -0.144
                    Coef_4(21) = -0.144
                    Coef_4(22) = -0.144
                    Coef_4(23) = -0.144
                    Coef_4(24) = -0.144
                    Coef_4(25) = -0.144
                    Coef_4(26) = -0.144
                    Coef_4(27) = -0.144
                    Coef_4(28) = -0.144

                    ReDim Coef_5(28)
                    Coef_5(1) = 0.61
                    Coef_5(2) = 0.61
                    Coef_5(3) = 0.61
                    Coef_5(4) = 0.61
                    Coef_5(5) = 0.61
                    Coef_5(6) = 0.61
                    Coef_5(7) = 0.61
                    Coef_5(8) = 0.61
                    Coef_5(9) = 0.61
                    Coef_5(10) = 0.61
                    Coef_5(11) = 0.61
                    Coef_5(12) = 0.61
                    Coef_5(13) = 0.61
                    Coef_5(14) = 0.61
                    Coef_5(15) = 0.61
                    Coef_5(16) = 0.61
                    Coef_5(17) = 0.61
                    Coef_5(18) = 0.592
                    Coef_5(19) = 0.581
                    Coef_5(20) = 0.557
                    Coef_5(21) = 0.528
                    Coef_5(22) = 0.512
                    Coef_5(23) = 0.49
                    Coef_5(24) = 0.438
                    Coef_5(25) = 0.4
                    Coef_5(26) = 0.4
                    Coef_5(27) = 0.4
                    Coef_5(28) = 0.4

                    ReDim Coef_6(28)
                    Coef_6(1) = 0.26
                    Coef_6(2) = 0.26
                    Coef_6(3) = 0.26
                    Coef_6(4) = 0.26
                    Coef_6(5) = 0.26
                    Coef_6(6) = 0.26
                    Coef_6(7) = 0.26
                    Coef_6(8) = 0.26
                    Coef_6(9) = 0.26
                    Coef_6(10) = 0.26
                    Coef_6(11) = 0.26
                    Coef_6(12) = 0.26
                    Coef_6(13) = 0.26
                    Coef_6(14) = 0.232
                    Coef_6(15) = 0.198
                    Coef_6(16) = 0.17
                    Coef_6(17) = 0.154
                    Coef_6(18) = 0.132
                    Coef_6(19) = 0.119
                    Coef_6(20) = 0.091
                    Coef_6(21) = 0.057
                    Coef_6(22) = 0.038
                    Coef_6(23) = 0.013
                    Coef_6(24) = -0.049
                    Coef_6(25) = -0.094
                    Coef_6(26) = -0.156
                    Coef_6(27) = -0.2
                    Coef_6(28) = -0.2

                    ReDim Coef_9(28)
                    Coef_9(1) = 0.37
                    Coef_9(2) = 0.37
                    Coef_9(3) = 0.37
                    Coef_9(4) = 0.37
                    Coef_9(5) = 0.37
                    Coef_9(6) = 0.37
                    Coef_9(7) = 0.37
                    Coef_9(8) = 0.37
                    Coef_9(9) = 0.37
                    Coef_9(10) = 0.37
                    Coef_9(11) = 0.37
                    Coef_9(12) = 0.37
                    Coef_9(13) = 0.37
                    Coef_9(14) = 0.37
                    Coef_9(15) = 0.37
                    Coef_9(16) = 0.37
                    Coef_9(17) = 0.37
                    Coef_9(18) = 0.37
                    Coef_9(19) = 0.37
                    Coef_9(20) = 0.37
                    Coef_9(21) = 0.331
                    Coef_9(22) = 0.309
                    Coef_9(23) = 0.281
                    Coef_9(24) = 0.21
                    Coef_9(25) = 0.16
                    Coef_9(26) = 0.089
                    Coef_9(27) = 0.039
                    Coef_9(28) = 0.0

                    ReDim Coef_10(28)
                    Coef_10(1) = -0.417
                    Coef_10(2) = -0.417
                    Coef_10(3) = -0.47
                    Coef_10(4) = -0.555
                    Coef_10(5) = -0.62
                    Coef_10(6) = -0.665
                    Coef_10(7) = -0.628
                    Coef_10(8) = -0.609
                    Coef_10(9) = -0.598
                    Coef_10(10) = -0.591
                    Coef_10(11) = -0.577
                    Coef_10(12) = -0.522
                    Coef_10(13) = -0.445
                    Coef_10(14) = -0.35
                    Coef_10(15) = -0.219
                    Coef_10(16) = -0.123
                    Coef_10(17) = -0.065
                    Coef_10(18) = 0.02
                    Coef_10(19) = 0.085
                    Coef_10(20) = 0.194
                    Coef_10(21) = 0.32
                    Coef_10(22) = 0.37
                    Coef_10(23) = 0.423
                    Coef_10(24) = 0.6
                    Coef_10(25) = 0.61
                    Coef_10(26) = 0.63
                    Coef_10(27) = 0.64
                    Coef_10(28) = 0.664

                    ReDim Coef_11(28)
                    Coef_11(1) = -0.23
                    Coef_11(2) = -0.23
                    Coef_11(3) = -0.23
                    Coef_11(4) = -0.251
                    Coef_11(5) = -0.267
                    Coef_11(6) = -0.28
                    Coef_11(7) = -0.28
                    Coef_11(8) = -0.28
                    Coef_11(9) = -0.28
                    Coef_11(10) = -0.28
                    Coef_11(11) = -0.28
                    Coef_11(12) = -0.265
                    Coef_11(13) = -0.245
                    Coef_11(14) = -0.223
                    Coef_11(15) = -0.195
                    Coef_11(16) = -0.173
                    Coef_11(17) = -0.16
                    Coef_11(18) = -0.136
                    Coef_11(19) = -0.121
                    Coef_11(20) = -0.089
                    Coef_11(21) = -0.05
                    Coef_11(22) = -0.028
                    Coef_11(23) = 0.0
                    Coef_11(24) = 0.04
                    Coef_11(25) = 0.04
                    Coef_11(26) = 0.04
                    Coef_11(27) = 0.04
                    Coef_11(28) = 0.04

                    ReDim Coef_12(28)
                    Coef_12(1) = 0.0
                    Coef_12(2) = 0.0
                    Coef_12(3) = 0.0143
                    Coef_12(4) = 0.0245
                    Coef_12(5) = 0.028
                    Coef_12(6) = 0.03
                    Coef_12(7) = 0.03
                    Coef_12(8) = 0.03
                    Coef_12(9) = 0.028
                    Coef_12(10) = 0.018
                    Coef_12(11) = 0.005
                    Coef_12(12) = -0.004
                    Coef_12(13) = -0.0138
                    Coef_12(14) = -0.0238
                    Coef_12(15) = -0.036
                    Coef_12(16) = -0.046
                    Coef_12(17) = -0.0518
                    Coef_12(18) = -0.0594
                    Coef_12(19) = -0.0635
                    Coef_12(20) = -0.074
                    Coef_12(21) = -0.0862
                    Coef_12(22) = -0.0927
                    Coef_12(23) = -0.102
                    Coef_12(24) = -0.12
                    Coef_12(25) = -0.14
                    Coef_12(26) = -0.1726
                    Coef_12(27) = -0.1956
                    Coef_12(28) = -0.215

                    ReDim Coef_13(28)
                    Coef_13(1) = 0.17
                    Coef_13(2) = 0.17
                    Coef_13(3) = 0.17
                    Coef_13(4) = 0.17
                    Coef_13(5) = 0.17
                    Coef_13(6) = 0.17
                    Coef_13(7) = 0.17
                    Coef_13(8) = 0.17
                    Coef_13(9) = 0.17
                    Coef_13(10) = 0.17
                    Coef_13(11) = 0.17
                    Coef_13(12) = 0.17
                    Coef_13(13) = 0.17
                    Coef_13(14) = 0.17
                    Coef_13(15) = 0.17
                    Coef_13(16) = 0.17
                    Coef_13(17) = 0.17
                    Coef_13(18) = 0.17
                    Coef_13(19) = 0.17
                    Coef_13(20) = 0.17
                    Coef_13(21) = 0.17
                    Coef_13(22) = 0.17
                    Coef_13(23) = 0.17
                    Coef_13(24) = 0.17
                    Coef_13(25) = 0.17
                    Coef_13(26) = 0.17
                    Coef_13(27) = 0.17
                    Coef_13(28) = 0.17

                    ReDim Coef_C1(28)
                    Coef_C1(1) = 6.4
                    Coef_C1(2) = 6.4
                    Coef_C1(3) = 6.4
                    Coef_C1(4) = 6.4
                    Coef_C1(5) = 6.4
                    Coef_C1(6) = 6.4
                    Coef_C1(7) = 6.4
                    Coef_C1(8) = 6.4
                    Coef_C1(9) = 6.4
                    Coef_C1(10) = 6.4
                    Coef_C1(11) = 6.4
                    Coef_C1(12) = 6.4
                    Coef_C1(13) = 6.4
                    Coef_C1(14) = 6.4
                    Coef_C1(15) = 6.4
                    Coef_C1(16) = 6.4
                    Coef_C1(17) = 6.4
                    Coef_C1(18) = 6.4
                    Coef_C1(19) = 6.4
                    Coef_C1(20) = 6.4
                    Coef_C1(21) = 6.4
                    Coef_C1(22) = 6.4
                    Coef_C1(23) = 6.4
                    Coef_C1(24) = 6.4
                    Coef_C1(25) = 6.4
                    Coef_C1(26) = 6.4
                    Coef_C1(27) = 6.4
                    Coef_C1(28) = 6.4

                    ReDim Coef_C4(28)
                    Coef_C4(1) = 5.6
                    Coef_C4(2) = 5.6
                    Coef_C4(3) = 5.6
                    Coef_C4(4) = 5.6
                    Coef_C4(5) = 5.6
                    Coef_C4(6) = 5.6
                    Coef_C4(7) = 5.58
                    Coef_C4(8) = 5.54
                    Coef_C4(9) = 5.5
                    Coef_C4(10) = 5.39
                    Coef_C4(11) = 5.27
                    Coef_C4(12) = 5.19
                    Coef_C4(13) = 5.1
                    Coef_C4(14) = 4.97
                    Coef_C4(15) = 4.8
                    Coef_C4(16) = 4.62
                    Coef_C4(17) = 4.52
                    Coef_C4(18) = 4.38
                    Coef_C4(19) = 4.3
                    Coef_C4(20) = 4.12
                    Coef_C4(21) = 3.9
                    Coef_C4(22) = 3.81
                    Coef_C4(23) = 3.7
                    Coef_C4(24) = 3.55
                    Coef_C4(25) = 3.5
                    Coef_C4(26) = 3.5
                    Coef_C4(27) = 3.5
                    Coef_C4(28) = 3.5

                    ReDim Coef_C5(28)
                    Coef_C5(1) = 0.03
                    Coef_C5(2) = 0.03
                    Coef_C5(3) = 0.03
                    Coef_C5(4) = 0.03
                    Coef_C5(5) = 0.03
                    Coef_C5(6) = 0.03
                    Coef_C5(7) = 0.03
                    Coef_C5(8) = 0.03
                    Coef_C5(9) = 0.03
                    Coef_C5(10) = 0.03
                    Coef_C5(11) = 0.03
                    Coef_C5(12) = 0.03
                    Coef_C5(13) = 0.03
                    Coef_C5(14) = 0.03
                    Coef_C5(15) = 0.03
                    Coef_C5(16) = 0.03
                    Coef_C5(17) = 0.03
                    Coef_C5(18) = 0.03
                    Coef_C5(19) = 0.03
                    Coef_C5(20) = 0.03
                    Coef_C5(21) = 0.03
                    Coef_C5(22) = 0.03
                    Coef_C5(23) = 0.03
                    Coef_C5(24) = 0.03
                    Coef_C5(25) = 0.03
                    Coef_C5(26) = 0.03
                    Coef_C5(27) = 0.03
                    Coef_C5(28) = 0.03

                    ReDim Coef_B5(28)
                    Coef_B5(1) = 0.7
                    Coef_B5(2) = 0.7
                    Coef_B5(3) = 0.7
                    Coef_B5(4) = 0.71
                    Coef_B5(5) = 0.71
                    Coef_B5(6) = 0.72
                    Coef_B5(7) = 0.73
                    Coef_B5(8) = 0.74
                    Coef_B5(9) = 0.74
                    Coef_B5(10) = 0.74
                    Coef_B5(11) = 0.75
                    Coef_B5(12) = 0.75
                    Coef_B5(13) = 0.77
                    Coef_B5(14) = 0.77
                    Coef_B5(15) = 0.78
                    Coef_B5(16) = 0.79
                    Coef_B5(17) = 0.79
                    Coef_B5(18) = 0.8
                    Coef_B5(19) = 0.8
                    Coef_B5(20) = 0.81
                    Coef_B5(21) = 0.81
                    Coef_B5(22) = 0.82
                    Coef_B5(23) = 0.83
                    Coef_B5(24) = 0.84
                    Coef_B5(25) = 0.85
                    Coef_B5(26) = 0.87
                    Coef_B5(27) = 0.88
                    Coef_B5(28) = 0.89

                    ReDim Coef_B6(28)
                    Coef_B6(1) = 0.135
                    Coef_B6(2) = 0.135
                    Coef_B6(3) = 0.135
                    Coef_B6(4) = 0.135
                    Coef_B6(5) = 0.135
                    Coef_B6(6) = 0.135
                    Coef_B6(7) = 0.135
                    Coef_B6(8) = 0.135
                    Coef_B6(9) = 0.135
                    Coef_B6(10) = 0.135
                    Coef_B6(11) = 0.135
                    Coef_B6(12) = 0.135
                    Coef_B6(13) = 0.135
                    Coef_B6(14) = 0.135
                    Coef_B6(15) = 0.135
                    Coef_B6(16) = 0.135
                    Coef_B6(17) = 0.135
                    Coef_B6(18) = 0.132
                    Coef_B6(19) = 0.13
                    Coef_B6(20) = 0.127
                    Coef_B6(21) = 0.123
                    Coef_B6(22) = 0.121
                    Coef_B6(23) = 0.118
                    Coef_B6(24) = 0.11
                    Coef_B6(25) = 0.105
                    Coef_B6(26) = 0.097
                    Coef_B6(27) = 0.092
                    Coef_B6(28) = 0.087

                    ReDim Coef_N(28)
                    Coef_N(1) = 2.0#
                    Coef_N(2) = 2.0#
                    Coef_N(3) = 2.0#
                    Coef_N(4) = 2.0#
                    Coef_N(5) = 2.0#
                    Coef_N(6) = 2.0#
                    Coef_N(7) = 2.0#
                    Coef_N(8) = 2.0#
                    Coef_N(9) = 2.0#
                    Coef_N(10) = 2.0#
                    Coef_N(11) = 2.0#
                    Coef_N(12) = 2.0#
                    Coef_N(13) = 2.0#
                    Coef_N(14) = 2.0#
                    Coef_N(15) = 2.0#
                    Coef_N(16) = 2.0#
                    Coef_N(17) = 2.0#
                    Coef_N(18) = 2.0#
                    Coef_N(19) = 2.0#
                    Coef_N(20) = 2.0#
                    Coef_N(21) = 2.0#
                    Coef_N(22) = 2.0#
                    Coef_N(23) = 2.0#
                    Coef_N(24) = 2.0#
                    Coef_N(25) = 2.0#
                    Coef_N(26) = 2.0#
                    Coef_N(27) = 2.0#
                    Coef_N(28) = 2.0#

                ' Case 2 fills only Periodo, Coef_1, 2, 3, 5, 6, N and Sigma, the arrays CalSEA99
                ' reads.
                Case 2
                    'SEA99
                    Nombre = "SEA99 (1997)"
                    UnidadesOriginales = "cm/s/s"
                    NumParametros = 1
                    NumPeriodos = 47
                    TipoDis = TipoDistancia.Rseis
                    Rmin = 1.0#
                    ' Sized from NumPeriodos, so the 47 periods set below fill indices 1 to 47.
                    ReDim Periodo(NumPeriodos)
                    ReDim Coef_1(NumPeriodos)
                    ReDim Coef_2(NumPeriodos)
                    ReDim Coef_3(NumPeriodos)
                    ReDim Coef_5(NumPeriodos)
                    ReDim Coef_6(NumPeriodos)
                    ReDim Coef_N(NumPeriodos)
                    ReDim Coef_Sigma(NumPeriodos)

                    ' The first period is 0; the period search returns indices 1 and 2 for any T
                    ' at or below it.
                    Periodo(1) = 0.0#
                    Coef_1(1) = 3.291
                    Coef_2(1) = 0.229
                    Coef_3(1) = 0.0#
                    Coef_5(1) = -1.052
                    Coef_6(1) = 0.112
                    Coef_N(1) = 7.27
                    Coef_Sigma(1) = 0.468

                    Periodo(2) = 0.1
                    Coef_1(2) = 3.942
                    Coef_2(2) = 0.327
                    Coef_3(2) = -0.098
                    Coef_5(2) = -1.25
                    Coef_6(2) = 0.064
                    Coef_N(2) = 9.99
                    Coef_Sigma(2) = 0.63

                    Periodo(3) = 0.11
                    Coef_1(3) = 3.912
                    Coef_2(3) = 0.318
                    Coef_3(3) = -0.1
                    Coef_5(3) = -1.207
                    Coef_6(3) = 0.064
                    Coef_N(3) = 9.84
                    Coef_Sigma(3) = 0.61

                    Periodo(4) = 0.12
                    Coef_1(4) = 3.884
                    Coef_2(4) = 0.313
                    Coef_3(4) = -0.101
                    Coef_5(4) = -1.173
                    Coef_6(4) = 0.065
                    Coef_N(4) = 9.69
                    Coef_Sigma(4) = 0.591

                    Periodo(5) = 0.13
                    Coef_1(5) = 3.858
                    Coef_2(5) = 0.309
                    Coef_3(5) = -0.101
                    Coef_5(5) = -1.145
                    Coef_6(5) = 0.067
                    Coef_N(5) = 9.54
                    Coef_Sigma(5) = 0.58

                    Periodo(6) = 0.14
                    Coef_1(6) = 3.835
                    Coef_2(6) = 0.307
                    Coef_3(6) = -0.1
                    Coef_5(6) = -1.122
                    Coef_6(6) = 0.069
                    Coef_N(6) = 9.39
                    Coef_Sigma(6) = 0.568

                    Periodo(7) = 0.15
                    Coef_1(7) = 3.813
                    Coef_2(7) = 0.305
                    Coef_3(7) = -0.099
                    Coef_5(7) = -1.103
                    Coef_6(7) = 0.072
                    Coef_N(7) = 9.25
                    Coef_Sigma(7) = 0.558

                    Periodo(8) = 0.16
                    Coef_1(8) = 3.793
                    Coef_2(8) = 0.305
                    Coef_3(8) = -0.098
                    Coef_5(8) = -1.088
                    Coef_6(8) = 0.075
                    Coef_N(8) = 9.12
                    Coef_Sigma(8) = 0.551

                    Periodo(9) = 0.17
                    Coef_1(9) = 3.774
                    Coef_2(9) = 0.305
                    Coef_3(9) = -0.096
                    Coef_5(9) = -1.075
                    Coef_6(9) = 0.078
                    Coef_N(9) = 8.99
                    Coef_Sigma(9) = 0.546

                    Periodo(10) = 0.18
                    Coef_1(10) = 3.755
                    Coef_2(10) = 0.306
                    Coef_3(10) = -0.094
                    Coef_5(10) = -1.064
                    Coef_6(10) = 0.081
                    Coef_N(10) = 8.86
                    Coef_Sigma(10) = 0.542

                    Periodo(11) = 0.19
                    Coef_1(11) = 3.737
                    Coef_2(11) = 0.308
                    Coef_3(11) = -0.092
                    Coef_5(11) = -1.055
                    Coef_6(11) = 0.085
                    Coef_N(11) = 8.74
                    Coef_Sigma(11) = 0.539

                    Periodo(12) = 0.2
                    Coef_1(12) = 3.721
                    Coef_2(12) = 0.309
                    Coef_3(12) = -0.09
                    Coef_5(12) = -1.047
                    Coef_6(12) = 0.088
                    Coef_N(12) = 8.63
                    Coef_Sigma(12) = 0.536

                    Periodo(13) = 0.22
                    Coef_1(13) = 3.69
                    Coef_2(13) = 0.313
                    Coef_3(13) = -0.086
                    Coef_5(13) = -1.036
                    Coef_6(13) = 0.095
                    Coef_N(13) = 8.41
                    Coef_Sigma(13) = 0.532

                    Periodo(14) = 0.24
                    Coef_1(14) = 3.66
                    Coef_2(14) = 0.318
                    Coef_3(14) = -0.082
                    Coef_5(14) = -1.029
                    Coef_6(14) = 0.102
                    Coef_N(14) = 8.22
                    Coef_Sigma(14) = 0.531

                    Periodo(15) = 0.26
                    Coef_1(15) = 3.633
                    Coef_2(15) = 0.323
                    Coef_3(15) = -0.078
                    Coef_5(15) = -1.024
                    Coef_6(15) = 0.108
                    Coef_N(15) = 8.04
                    Coef_Sigma(15) = 0.531

                    Periodo(16) = 0.28
                    Coef_1(16) = 3.608
                    Coef_2(16) = 0.329
                    Coef_3(16) = -0.073
                    Coef_5(16) = -1.021
                    Coef_6(16) = 0.115
                    Coef_N(16) = 7.87
                    Coef_Sigma(16) = 0.532

                    Periodo(17) = 0.3
                    Coef_1(17) = 3.584
                    Coef_2(17) = 0.334
                    Coef_3(17) = -0.07
                    Coef_5(17) = -1.02
                    Coef_6(17) = 0.121
                    Coef_N(17) = 7.72
                    Coef_Sigma(17) = 0.534

                    Periodo(18) = 0.32
                    Coef_1(18) = 3.561
                    Coef_2(18) = 0.34
                    Coef_3(18) = -0.066
                    Coef_5(18) = -1.019
                    Coef_6(18) = 0.126
                    Coef_N(18) = 7.58
                    Coef_Sigma(18) = 0.534

                    Periodo(19) = 0.34
                    Coef_1(19) = 3.539
                    Coef_2(19) = 0.345
                    Coef_3(19) = -0.062
                    Coef_5(19) = -1.02
                    Coef_6(19) = 0.132
                    Coef_N(19) = 7.45
                    Coef_Sigma(19) = 0.536

                    Periodo(20) = 0.36
                    Coef_1(20) = 3.518
                    Coef_2(20) = 0.35
                    Coef_3(20) = -0.059
                    Coef_5(20) = -1.021
                    Coef_6(20) = 0.137
                    Coef_N(20) = 7.33
                    Coef_Sigma(20) = 0.539

                    Periodo(21) = 0.38
                    Coef_1(21) = 3.497
                    Coef_2(21) = 0.356
                    Coef_3(21) = -0.055
                    Coef_5(21) = -1.023
                    Coef_6(21) = 0.142
                    Coef_N(21) = 7.22
                    Coef_Sigma(21) = 0.543

                    Periodo(22) = 0.4
                    Coef_1(22) = 3.478
                    Coef_2(22) = 0.361
                    Coef_3(22) = -0.052
                    Coef_5(22) = -1.025
                    Coef_6(22) = 0.147
                    Coef_N(22) = 7.11
                    Coef_Sigma(22) = 0.545

                    Periodo(23) = 0.42
                    Coef_1(23) = 3.46
                    Coef_2(23) = 0.365
                    Coef_3(23) = -0.049
                    Coef_5(23) = -1.027
                    Coef_6(23) = 0.151
                    Coef_N(23) = 7.02
                    Coef_Sigma(23) = 0.548

                    Periodo(24) = 0.44
                    Coef_1(24) = 3.442
                    Coef_2(24) = 0.37
                    Coef_3(24) = -0.047
                    Coef_5(24) = -1.03
                    Coef_6(24) = 0.155
                    Coef_N(24) = 6.93
                    Coef_Sigma(24) = 0.55

                    Periodo(25) = 0.46
                    Coef_1(25) = 3.424
                    Coef_2(25) = 0.375
                    Coef_3(25) = -0.044
                    Coef_5(25) = -1.032
                    Coef_6(25) = 0.159
                    Coef_N(25) = 6.85
                    Coef_Sigma(25) = 0.555

                    Periodo(26) = 0.48
                    Coef_1(26) = 3.408
                    Coef_2(26) = 0.379
                    Coef_3(26) = -0.042
                    Coef_5(26) = -1.035
                    Coef_6(26) = 0.163
                    Coef_N(26) = 6.77
                    Coef_Sigma(26) = 0.556

                    Periodo(27) = 0.5
                    Coef_1(27) = 3.391
                    Coef_2(27) = 0.384
                    Coef_3(27) = -0.039
                    Coef_5(27) = -1.038
                    Coef_6(27) = 0.166
                    Coef_N(27) = 6.7
                    Coef_Sigma(27) = 0.559

                    Periodo(28) = 0.55
                    Coef_1(28) = 3.352
                    Coef_2(28) = 0.394
                    Coef_3(28) = -0.034
                    Coef_5(28) = -1.044
                    Coef_6(28) = 0.174
                    Coef_N(28) = 6.55
                    Coef_Sigma(28) = 0.566

                    Periodo(29) = 0.6
                    Coef_1(29) = 3.315
                    Coef_2(29) = 0.403
                    Coef_3(29) = -0.03
                    Coef_5(29) = -1.051
                    Coef_6(29) = 0.181
                    Coef_N(29) = 6.42
                    Coef_Sigma(29) = 0.574

                    Periodo(30) = 0.65
                    Coef_1(30) = 3.28
                    Coef_2(30) = 0.411
                    Coef_3(30) = -0.026
                    Coef_5(30) = -1.057
                    Coef_6(30) = 0.187
                    Coef_N(30) = 6.32
                    Coef_Sigma(30) = 0.579

                    Periodo(31) = 0.7
                    Coef_1(31) = 3.247
                    Coef_2(31) = 0.418
                    Coef_3(31) = -0.023
                    Coef_5(31) = -1.062
                    Coef_6(31) = 0.192
                    Coef_N(31) = 6.23
                    Coef_Sigma(31) = 0.585

                    Periodo(32) = 0.75
                    Coef_1(32) = 3.215
                    Coef_2(32) = 0.425
                    Coef_3(32) = -0.02
                    Coef_5(32) = -1.067
                    Coef_6(32) = 0.197
                    Coef_N(32) = 6.17
                    Coef_Sigma(32) = 0.592

                    Periodo(33) = 0.8
                    Coef_1(33) = 3.185
                    Coef_2(33) = 0.431
                    Coef_3(33) = -0.018
                    Coef_5(33) = -1.071
                    Coef_6(33) = 0.2
                    Coef_N(33) = 6.11
                    Coef_Sigma(33) = 0.598

                    Periodo(34) = 0.85
                    Coef_1(34) = 3.156
                    Coef_2(34) = 0.437
                    Coef_3(34) = -0.016
                    Coef_5(34) = -1.075
                    Coef_6(34) = 0.203
                    Coef_N(34) = 6.07
                    Coef_Sigma(34) = 0.602

                    Periodo(35) = 0.9
                    Coef_1(35) = 3.128
                    Coef_2(35) = 0.442
                    Coef_3(35) = -0.015
                    Coef_5(35) = -1.078
                    Coef_6(35) = 0.206
                    Coef_N(35) = 6.04
                    Coef_Sigma(35) = 0.607

                    Periodo(36) = 0.95
                    Coef_1(36) = 3.1
                    Coef_2(36) = 0.446
                    Coef_3(36) = -0.014
                    Coef_5(36) = -1.081
                    Coef_6(36) = 0.208
                    Coef_N(36) = 6.02
                    Coef_Sigma(36) = 0.615

                    Periodo(37) = 1.0#
                    Coef_1(37) = 3.074
                    Coef_2(37) = 0.45
                    Coef_3(37) = -0.014
                    Coef_5(37) = -1.083
                    Coef_6(37) = 0.21
                    Coef_N(37) = 6.01
                    Coef_Sigma(37) = 0.62

                    Periodo(38) = 1.1
                    Coef_1(38) = 3.024
                    Coef_2(38) = 0.457
                    Coef_3(38) = -0.013
                    Coef_5(38) = -1.085
                    Coef_6(38) = 0.213
                    Coef_N(38) = 6.01
                    Coef_Sigma(38) = 0.628

                    Periodo(39) = 1.2
                    Coef_1(39) = 2.977
                    Coef_2(39) = 0.462
                    Coef_3(39) = -0.014
                    Coef_5(39) = -1.086
                    Coef_6(39) = 0.214
                    Coef_N(39) = 6.03
                    Coef_Sigma(39) = 0.64

                    Periodo(40) = 1.3
                    Coef_1(40) = 2.932
                    Coef_2(40) = 0.466
                    Coef_3(40) = -0.015
                    Coef_5(40) = -1.085
                    Coef_6(40) = 0.214
                    Coef_N(40) = 6.07
                    Coef_Sigma(40) = 0.65

                    Periodo(41) = 1.4
                    Coef_1(41) = 2.889
                    Coef_2(41) = 0.469
                    Coef_3(41) = -0.017
                    Coef_5(41) = -1.083
                    Coef_6(41) = 0.213
                    Coef_N(41) = 6.13
                    Coef_Sigma(41) = 0.658

                    Periodo(42) = 1.5
                    Coef_1(42) = 2.848
                    Coef_2(42) = 0.471
                    Coef_3(42) = -0.019
                    Coef_5(42) = -1.079
                    Coef_6(42) = 0.212
                    Coef_N(42) = 6.21
                    Coef_Sigma(42) = 0.669

                    Periodo(43) = 1.6
                    Coef_1(43) = 2.809
                    Coef_2(43) = 0.472
                    Coef_3(43) = -0.022
                    Coef_5(43) = -1.075
                    Coef_6(43) = 0.21
                    Coef_N(43) = 6.29
                    Coef_Sigma(43) = 0.679

                    Periodo(44) = 1.7
                    Coef_1(44) = 2.771
                    Coef_2(44) = 0.473
                    Coef_3(44) = -0.025
                    Coef_5(44) = -1.07
                    Coef_6(44) = 0.207
                    Coef_N(44) = 6.39
                    Coef_Sigma(44) = 0.689

                    Periodo(45) = 1.8
                    Coef_1(45) = 2.735
                    Coef_2(45) = 0.472
                    Coef_3(45) = -0.029
                    Coef_5(45) = -1.063
                    Coef_6(45) = 0.204
                    Coef_N(45) = 6.49
                    Coef_Sigma(45) = 0.699

                    Periodo(46) = 1.9
                    Coef_1(46) = 2.699
                    Coef_2(46) = 0.472
                    Coef_3(46) = -0.032
                    Coef_5(46) = -1.056
                    Coef_6(46) = 0.201
                    Coef_N(46) = 6.6
                    Coef_Sigma(46) = 0.708

                    Periodo(47) = 2.0#
                    Coef_1(47) = 2.665
                    Coef_2(47) = 0.471
                    Coef_3(47) = -0.037
                    Coef_5(47) = -1.049
                    Coef_6(47) = 0.197
                    Coef_N(47) = 6.71
                    Coef_Sigma(47) = 0.718

                ' Case 3 fills Periodo, Coef_1 to 5 and Sigma, the arrays CalDANIEL reads.
                Case 3

                    'García
                    Nombre = "García et al (2005)"
                    UnidadesOriginales = "cm/s/s"
                    NumParametros = 0
                    NumPeriodos = 16
                    TipoDis = TipoDistancia.Repi
                    Rmin = 1.0#
                    ReDim Periodo(16)
                    ReDim Coef_1(16)
                    ReDim Coef_2(16)
                    ReDim Coef_3(16)
                    ReDim Coef_4(16)
                    ReDim Coef_5(16)
                    ReDim Coef_Sigma(16)

                    ' One line per period, each setting the period and its six coefficients at the
                    ' same index.
                    Periodo(1) = 0.0# : Coef_1(1) = -0.2 : Coef_2(1) = 0.59 : Coef_3(1) = -0.0039 : Coef_4(1) = 1.0# : Coef_5(1) = 0.008 : Coef_Sigma(1) = 0.645
                    Periodo(2) = 0.04 : Coef_1(2) = 0.03 : Coef_2(2) = 0.59 : Coef_3(2) = -0.0043 : Coef_4(2) = 1.0# : Coef_5(2) = 0.007 : Coef_Sigma(2) = 0.737
                    Periodo(3) = 0.05 : Coef_1(3) = 0.1 : Coef_2(3) = 0.58 : Coef_3(3) = -0.0043 : Coef_4(3) = 1.0# : Coef_5(3) = 0.008 : Coef_Sigma(3) = 0.783
                    Periodo(4) = 0.075 : Coef_1(4) = 0.2 : Coef_2(4) = 0.57 : Coef_3(4) = -0.0043 : Coef_4(4) = 1.0# : Coef_5(4) = 0.008 : Coef_Sigma(4) = 0.783
                    Periodo(5) = 0.1 : Coef_1(5) = 0.4 : Coef_2(5) = 0.55 : Coef_3(5) = -0.0041 : Coef_4(5) = 1.0# : Coef_5(5) = 0.008 : Coef_Sigma(5) = 0.76
                    Periodo(6) = 0.2 : Coef_1(6) = 0.05 : Coef_2(6) = 0.59 : Coef_3(6) = -0.0037 : Coef_4(6) = 1.0# : Coef_5(6) = 0.007 : Coef_Sigma(6) = 0.645
                    Periodo(7) = 0.3 : Coef_1(7) = -0.3 : Coef_2(7) = 0.63 : Coef_3(7) = -0.0033 : Coef_4(7) = 1.0# : Coef_5(7) = 0.005 : Coef_Sigma(7) = 0.645
                    Periodo(8) = 0.4 : Coef_1(8) = -0.6 : Coef_2(8) = 0.64 : Coef_3(8) = -0.0028 : Coef_4(8) = 1.0# : Coef_5(8) = 0.005 : Coef_Sigma(8) = 0.622
                    Periodo(9) = 0.5 : Coef_1(9) = -0.8 : Coef_2(9) = 0.67 : Coef_3(9) = -0.0024 : Coef_4(9) = 1.0# : Coef_5(9) = 0.004 : Coef_Sigma(9) = 0.599
                    Periodo(10) = 0.752 : Coef_1(10) = -1.3 : Coef_2(10) = 0.71 : Coef_3(10) = -0.002 : Coef_4(10) = 1.0# : Coef_5(10) = 0.004 : Coef_Sigma(10) = 0.622
                    Periodo(11) = 1.0# : Coef_1(11) = -1.7 : Coef_2(11) = 0.75 : Coef_3(11) = -0.0017 : Coef_4(11) = 1.0# : Coef_5(11) = 0.003 : Coef_Sigma(11) = 0.645
                    Periodo(12) = 1.493 : Coef_1(12) = -2.3 : Coef_2(12) = 0.81 : Coef_3(12) = -0.0014 : Coef_4(12) = 1.0# : Coef_5(12) = 0.002 : Coef_Sigma(12) = 0.645
                    Periodo(13) = 2.0# : Coef_1(13) = -2.7 : Coef_2(13) = 0.85 : Coef_3(13) = -0.0012 : Coef_4(13) = 1.0# : Coef_5(13) = 0.001 : Coef_Sigma(13) = 0.599
                    Periodo(14) = 3.0# : Coef_1(14) = -3.3 : Coef_2(14) = 0.89 : Coef_3(14) = -0.0009 : Coef_4(14) = 1.0# : Coef_5(14) = 0.001 : Coef_Sigma(14) = 0.599
                    Periodo(15) = 4.0# : Coef_1(15) = -3.9 : Coef_2(15) = 0.94 : Coef_3(15) = -0.0008 : Coef_4(15) = 1.0# : Coef_5(15) = 0.001 : Coef_Sigma(15) = 0.576
                    Periodo(16) = 5.0# : Coef_1(16) = -4.3 : Coef_2(16) = 0.97 : Coef_3(16) = -0.0007 : Coef_4(16) = 1.0# : Coef_5(16) = 0.001 : Coef_Sigma(16) = 0.576


                ' Case 4 fills Coef_1 to 5 for Parametros(1) = 0 and Coef_B1 to B5 for
                ' Parametros(1) = 1, matching CalYOUNGS's two branches.
                Case 4

                    'Youngs
                    Nombre = "Youngs et al (1997)"
                    UnidadesOriginales = "cm/s/s"
                    NumParametros = 2
                    NumPeriodos = 12
                    TipoDis = TipoDistancia.Repi
                    Rmin = 1.0#
                    ReDim Periodo(12)
                    ReDim Coef_1(12)
                    ReDim Coef_2(12)
                    ReDim Coef_3(12)
                    ReDim Coef_4(12)
                    ReDim Coef_5(12)
                    ReDim Coef_B1(12)
                    ReDim Coef_B2(12)
                    ReDim Coef_B3(12)
                    ReDim Coef_B4(12)
                    ReDim Coef_B5(12)
                    ' Each block sets the period and the first coefficient set at one index; the
                    ' second set follows after all periods.
                    Periodo(1) = 0.0#
                    Coef_1(1) = 0.0#
                    Coef_2(1) = 0.0#
                    Coef_3(1) = -2.552
                    Coef_4(1) = 1.45
                    Coef_5(1) = -0.1

                    Periodo(2) = 0.075
                    Coef_1(2) = 1.275
                    Coef_2(2) = 0.0#
                    Coef_3(2) = -2.707
                    Coef_4(2) = 1.45
                    Coef_5(2) = -0.1

                    Periodo(3) = 0.1
                    Coef_1(3) = 1.188
                    Coef_2(3) = -0.0011
                    Coef_3(3) = -2.655
                    Coef_4(3) = 1.45
                    Coef_5(3) = -0.1

                    Periodo(4) = 0.2
                    Coef_1(4) = 0.722
                    Coef_2(4) = -0.0027
                    Coef_3(4) = -2.528
                    Coef_4(4) = 1.45
                    Coef_5(4) = -0.1

                    Periodo(5) = 0.3
                    Coef_1(5) = 0.246
                    Coef_2(5) = -0.0036
                    Coef_3(5) = -2.454
                    Coef_4(5) = 1.45
                    Coef_5(5) = -0.1

                    Periodo(6) = 0.4
                    Coef_1(6) = -0.115
                    Coef_2(6) = -0.0043
                    Coef_3(6) = -2.401
                    Coef_4(6) = 1.45
                    Coef_5(6) = -0.1

                    Periodo(7) = 0.5
                    Coef_1(7) = -0.4
                    Coef_2(7) = -0.0048
                    Coef_3(7) = -2.36
                    Coef_4(7) = 1.45
                    Coef_5(7) = -0.1

                    Periodo(8) = 0.75
                    Coef_1(8) = -1.149
                    Coef_2(8) = -0.0057
                    Coef_3(8) = -2.286
                    Coef_4(8) = 1.45
                    Coef_5(8) = -0.1

                    Periodo(9) = 1.0#
                    Coef_1(9) = -1.736
                    Coef_2(9) = -0.0064
                    Coef_3(9) = -2.234
                    Coef_4(9) = 1.45
                    Coef_5(9) = -0.1

                    Periodo(10) = 1.5
                    Coef_1(10) = -2.634
                    Coef_2(10) = -0.0073
                    Coef_3(10) = -2.16
                    Coef_4(10) = 1.5
                    Coef_5(10) = -0.1

                    Periodo(11) = 2.0#
                    Coef_1(11) = -3.328
                    Coef_2(11) = -0.008
                    Coef_3(11) = -2.107
                    Coef_4(11) = 1.55
                    Coef_5(11) = -0.1

                    Periodo(12) = 3.0#
                    Coef_1(12) = -4.511
                    Coef_2(12) = -0.0089
                    Coef_3(12) = -2.033
                    Coef_4(12) = 1.65
                    Coef_5(12) = -0.1

                    ' The second coefficient set shares the period indices set above.
                    Coef_B1(1) = 0.0#
                    Coef_B2(1) = 0.0#
                    Coef_B3(1) = -2.329
                    Coef_B4(1) = 1.45
                    Coef_B5(1) = -0.1

                    Coef_B1(2) = 2.4
                    Coef_B2(2) = -0.0019
                    Coef_B3(2) = -2.697
                    Coef_B4(2) = 1.45
                    Coef_B5(2) = -0.1

                    Coef_B1(3) = 2.516
                    Coef_B2(3) = -0.0019
                    Coef_B3(3) = -2.697
                    Coef_B4(3) = 1.45
                    Coef_B5(3) = -0.1

                    Coef_B1(4) = 1.549
                    Coef_B2(4) = -0.0019
                    Coef_B3(4) = -2.464
                    Coef_B4(4) = 1.45
                    Coef_B5(4) = -0.1

                    Coef_B1(5) = 0.793
                    Coef_B2(5) = -0.002
                    Coef_B3(5) = -2.327
                    Coef_B4(5) = 1.45
                    Coef_B5(5) = -0.1

                    Coef_B1(6) = 0.144
                    Coef_B2(6) = -0.002
                    Coef_B3(6) = -2.23
                    Coef_B4(6) = 1.45
                    Coef_B5(6) = -0.1

                    Coef_B1(7) = -0.438
                    Coef_B2(7) = -0.0035
                    Coef_B3(7) = -2.14
                    Coef_B4(7) = 1.45
                    Coef_B5(7) = -0.1

                    Coef_B1(8) = -1.704
                    Coef_B2(8) = -0.0048
                    Coef_B3(8) = -1.952
                    Coef_B4(8) = 1.45
                    Coef_B5(8) = -0.1

                    Coef_B1(9) = -2.87
                    Coef_B2(9) = -0.0066
                    Coef_B3(9) = -1.785
                    Coef_B4(9) = 1.45
                    Coef_B5(9) = -0.1

                    Coef_B1(10) = -5.101
                    Coef_B2(10) = -0.0114
                    Coef_B3(10) = -1.47
                    Coef_B4(10) = 1.5
                    Coef_B5(10) = -0.1

                    Coef_B1(11) = -6.433
                    Coef_B2(11) = -0.0164
                    Coef_B3(11) = -1.29
                    Coef_B4(11) = 1.55
                    Coef_B5(11) = -0.1

                    Coef_B1(12) = -6.672
                    Coef_B2(12) = -0.0221
                    Coef_B3(12) = -1.347
                    Coef_B4(12) = 1.65
                    Coef_B5(12) = -0.1


            End Select

        End Sub

        ''' <summary>
        ''' Returns labels, indexed 1 to 4, describing the parameter values of the model this entry
        ''' was initialized as; entries a model does not label stay Nothing.
        ''' </summary>
        Public Function NombreParametroBuiltIn(ByVal Parametros() As Double) As String()

            Dim Nombre(4) As String

            Select Case NumBuiltIn
                Case 1

                    ' Fault-type values 0, 1 and 2 have labels; any other value gives "Undefined
                    ' value".
                    Select Case Parametros(1)
                        Case 0.0
                            Nombre(1) = "Reverse fault"
                        Case 1.0
                            Nombre(1) = "Reverse/Oblique fault"
                        Case 2.0
                            Nombre(1) = "Other type of fault"
                        Case Else
                            Nombre(1) = "Undefined value"
                    End Select

                    Select Case Parametros(2)
                        Case 0.0
                            Nombre(2) = "Not in the hanging wall"
                        Case Else
                            Nombre(2) = "In the hanging wall"
                    End Select

                    Select Case Parametros(3)
                        Case 0.0
                            Nombre(3) = "Rock or shallow soil"
                        Case Else
                            Nombre(3) = "Deep soil"

                    End Select
                    ' The fourth label is fixed text whatever the parameter values are.
                    Nombre(4) = "Truncation coefficient"
                ' Model 2 labels only its first parameter: 0 for one setting, anything else for
                ' the other.
                Case 2

                    Select Case Parametros(1)
                        Case 0.0
                            Nombre(1) = "Rock"
                        Case Else
                            Nombre(1) = "Soil"
                    End Select

                ' Model 3 has no parameters, so all four labels are empty strings.
                Case 3
                    Nombre(1) = ""
                    Nombre(2) = ""
                    Nombre(3) = ""
                    Nombre(4) = ""
                ' Model 4 labels two parameters, each 0 against anything else.
                Case 4
                    Select Case Parametros(1)
                        Case 0.0
                            Nombre(1) = "Interface"
                        Case Else
                            Nombre(1) = "Intraslab"
                    End Select

                    Select Case Parametros(2)
                        Case 0.0
                            Nombre(2) = "Rock"
                        Case Else
                            Nombre(2) = "Soil"
                    End Select


                ' A NumBuiltIn outside 1 to 4 gives "Undefined value" in all four slots.
                Case Else
                    Nombre(1) = "Undefined value"
                    Nombre(2) = "Undefined value"
                    Nombre(3) = "Undefined value"
                    Nombre(4) = "Undefined value"

            End Select

            Return Nombre
        End Function
        ''' <summary>
        ''' Finds the bracketing indices and their periods for the built-in formulas; unlike the
        ''' table search, a period at or beyond the last gives the same index twice, which Calaquin
        ''' treats as decay.
        ''' </summary>
        Friend Sub SacaPeriodosInterpolacion(ByVal Tdeseado As Double, _
                                    ByRef TInicial As Double, _
                                    ByRef TFinal As Double, _
                                    ByRef MInicial As Integer, _
                                    ByRef MFinal As Integer)

            Dim K1, K2, I As Integer

            Select Case Tdeseado
                ' At or below the first period the first two periods are used, so Calaquin
                ' extrapolates linearly from them.
                Case Is <= Periodo(1)
                    K1 = 1
                    K2 = 2
                ' K1 = K2 signals Calaquin to scale by the period ratio instead of interpolating.
                Case Is >= Periodo(NumPeriodos)
                    K1 = NumPeriodos
                    K2 = NumPeriodos
                ' K1 is the last period not above Tdeseado and K2 the first one above it.
                Case Else
                    For I = 2 To NumPeriodos
                        If Periodo(I) > Tdeseado Then
                            K1 = I - 1
                            K2 = I
                            Exit For
                        End If
                    Next
            End Select

            TInicial = Periodo(K1)
            TFinal = Periodo(K2)
            MInicial = K1
            MFinal = K2

        End Sub
        ''' <summary>
        ''' Median in cm/s/s and log dispersion for model 4; Parametros(1) chooses between two
        ''' coefficient sets and Parametros(2) enters the exponent linearly.
        ''' </summary>
        Public Function CalYOUNGS(ByVal Mag As Double, ByVal RRup As Double, ByVal H As Double, ByVal I As Integer, ByVal Parametros() As Double) As VariableAleatoria


            Dim RRup1 As Double

            Dim lnSa As Double, lavec1 As Double
            ' Parametros(2) is multiplied by a fixed coefficient in both branches.
            Dim TipoSismo As Double = Parametros(2)

            ' Only 0 and 1 pick a branch; any other value leaves lnSa at 0 and the dispersion at
            ' its default.
            Select Case Parametros(1)
                Case 0.0
                    ' The distance is increased by a term growing exponentially with magnitude
                    ' before its log is taken.
                    RRup1 = RRup + 1.7818 * Math.Exp(0.554 * Mag)
                    'recoge las ecuaciones 2a y 2b 
                    lnSa = 0.2418 + 1.414 * Mag + Coef_1(I) + Coef_2(I) * (10.0# - Mag) ^ 3 + Coef_3(I) * Math.Log(RRup1) + 0.00607 * H + 0.3846 * TipoSismo

                    ' Desviación estándar de las ecuaciones
                    CalYOUNGS.Dispersion = Coef_4(I) + Coef_5(I) * (Math.Min(Mag, 8.0#))
                ' Same structure as the first branch with the B coefficient set and different
                ' fixed constants.
                Case 1.0
                    RRup1 = RRup + 1.097 * Math.Exp(0.617 * Mag)
                    lnSa = -0.6687 + 1.438 * Mag + Coef_B1(I) + Coef_B2(I) * (10.0# - Mag) ^ 3 + Coef_B3(I) * Math.Log(RRup1) + 0.00648 * H + 0.3643 * TipoSismo

                    ' Desviación estándar de las ecuaciones
                    CalYOUNGS.Dispersion = Coef_B4(I) + Coef_B5(I) * (Math.Min(Mag, 8.0#))


            End Select


            ' lnSa is a natural logarithm; the exponential times 981 turns the value from g into
            ' cm/s/s, as the comment below says.
            lavec1 = Math.Exp(lnSa)

            ' Transforma a Gal y se guarda el resultado
            CalYOUNGS.Central = lavec1 * 981.0#


        End Function
        ''' <summary>
        ''' Median and dispersion for model 3, in base-10 logs; H enters linearly and Parametros is
        ''' not read.
        ''' </summary>
        Public Function CalDANIEL(ByVal Mag As Double, ByVal RRup As Double, ByVal H As Double, ByVal I As Integer, ByVal Parametros() As Double) As VariableAleatoria

            ' Radio de ruptura en km
            Dim R As Double
            Dim RRup1 As Double
            Dim Logaritmo As Double

            ' A magnitude-dependent length R combined with the distance below as sqrt(RRup² + R²),
            ' so the effective distance never falls below R.
            R = 0.0075 * (10.0# ^ (0.507 * Mag))

            ' Distancia hipocentral corregida
            RRup1 = Math.Sqrt(RRup ^ 2 + R ^ 2)

            ' Coef_3 multiplies the effective distance itself and Coef_4 is subtracted times its
            ' base-10 logarithm.
            Logaritmo = Coef_1(I) + Coef_2(I) * Mag + Coef_3(I) * RRup1 - Coef_4(I) * Math.Log10(RRup1) + Coef_5(I) * H

            ' The result is used as is, with no conversion factor, so the coefficients fix its
            ' units.
            CalDANIEL.Central = 10.0# ^ Logaritmo

            CalDANIEL.Dispersion = Coef_Sigma(I)


        End Function

        ''' <summary>
        ''' Median and dispersion for model 2 in base-10 logs; Parametros(1) adds Coef_6 times its
        ''' value to the log.
        ''' </summary>
        Public Function CalSEA99(ByVal Mag As Double, ByVal RJB As Double, ByVal I As Integer, ByVal Parametros() As Double) As VariableAleatoria

            Dim Logaritmo As Double
            Dim R1 As Double

            ' The distance is combined with a per-period length as sqrt(RJB² + N²), which keeps
            ' the effective distance at least Coef_N.
            R1 = Math.Sqrt(RJB ^ 2 + Coef_N(I) ^ 2)

            ' Magnitude enters as a quadratic in (Mag - 6).
            Logaritmo = Coef_1(I) + Coef_2(I) * (Mag - 6.0#) + Coef_3(I) * (Mag - 6.0#) ^ 2 + Coef_5(I) * Math.Log10(R1) + Coef_6(I) * Parametros(1)

            CalSEA99.Central = 10.0# ^ Logaritmo

            CalSEA99.Dispersion = Coef_Sigma(I)

        End Function
        ''' <summary>
        ''' Median in cm/s/s and dispersion for model 1, built from a magnitude-distance base term
        ''' plus fault-type, hanging-wall and optional site terms selected by Parametros(1), (2) and
        ''' (3).
        ''' </summary>
        Public Function CalABSI(ByVal Mag As Double, ByVal RRUP As Double, ByVal M1 As Integer, ByVal Parametros() As Double) As VariableAleatoria


            Dim FR, lnSa, TipoFal, FH, logR, fm, F_C2, F_C3, FDist, C2, C3 As Double

            ' Parametros(1) values 0, 1 and 2 give FR 1, 0.5 and 0; any other value leaves FR at
            ' 0.
            TipoFal = Parametros(1)


            Select Case TipoFal
                Case 0.0
                    FR = 1.0#
                Case 1.0
                    FR = 0.5
                Case 2.0
                    FR = 0.0#
            End Select

            ' C2 scales the hanging-wall term F_C3, and C3 = 0 skips the site correction.
            C2 = Parametros(2)
            C3 = Parametros(3)
            '************************************CÁLCULO DE LA DESVIACIÓN STANDARD 
            Select Case Mag
                ' Dispersion is Coef_B5 up to magnitude 5, falls linearly by Coef_B6 per unit, and
                ' stays at Coef_B5 - 2*Coef_B6 from 7 on; e.g. Mag 6 gives Coef_B5 - Coef_B6.
                Case Is <= 5.0#
                    CalABSI.Dispersion = Coef_B5(M1)
                Case Is >= 7.0#
                    CalABSI.Dispersion = Coef_B5(M1) - 2.0# * Coef_B6(M1)
                Case Else
                    CalABSI.Dispersion = Coef_B5(M1) - Coef_B6(M1) * (Mag - 5.0#)
            End Select


            ' Distancia Hipocentral corregida

            logR = Math.Sqrt(RRUP ^ 2 + Coef_C4(M1) ^ 2)

            ' Ecuaciones de las fases 1 y 2
            ' Para magnitud menor a la fase de saturación
            If Mag <= Coef_C1(M1) Then
                ' Below or at Coef_C1 the magnitude slope is Coef_2, above it Coef_4; both
                ' branches take the natural log of logR, which holds sqrt(RRUP² + Coef_C4²).
                lnSa = Coef_1(M1) + Coef_2(M1) * (Mag - Coef_C1(M1)) + Coef_12(M1) * (8.5 - Mag) ^ Coef_N(M1) + (Coef_3(M1) + Coef_13(M1) * (Mag - Coef_C1(M1))) * Math.Log(logR)
            Else
                ' Para magnitud mayor a la fase de saturación
                lnSa = Coef_1(M1) + Coef_4(M1) * (Mag - Coef_C1(M1)) + Coef_12(M1) * (8.5 - Mag) ^ Coef_N(M1) + (Coef_3(M1) + Coef_13(M1) * (Mag - Coef_C1(M1))) * Math.Log(logR)
            End If

            '************************************CÁLCULO DEL FACTOR F_C2************************

            Select Case Mag
                ' F_C2 is Coef_5 up to magnitude 5.8, Coef_6 from Coef_C1 on, and linear between;
                ' the first matching Case wins when the ranges touch.
                Case Is <= 5.8#
                    ' Si es menor que el inicio del rango de magnitudes
                    F_C2 = Coef_5(M1)
                Case Is >= Coef_C1(M1)
                    ' Si es mayor que el final del rango de magnitudes
                    F_C2 = Coef_6(M1)
                Case Else
                    ' Si está dentro del rango se interpola
                    F_C2 = Coef_5(M1) + (Coef_6(M1) - Coef_5(M1)) / (Coef_C1(M1) - 5.8) * (Mag - 5.8)

            End Select

            '************************************CÁLCULO DEL FACTOR F_C3************************

            Select Case Mag
                ' fm ramps linearly from 0 at magnitude 5.5 to 1 at 6.5.
                Case Is <= 5.5#
                    fm = 0.0#
                Case Is >= 6.5#
                    fm = 1.0#
                Case Else
                    fm = Mag - 5.5#
            End Select

            '************************************CÁLCULO DEL FACTOR POR DISTANCIA****************
            Select Case RRUP
                ' The distance factor is 0 below 4, rises linearly to Coef_9 at 8, stays there to
                ' 18, then decreases linearly; e.g. RRUP 6 gives Coef_9 * 0.5, and beyond 24 it is
                ' 0.
                Case Is < 4.0#
                    FDist = 0.0#
                Case 4.0# To 8.0#
                    FDist = Coef_9(M1) * (RRUP - 4.0#) / 4.0#
                Case 8.0# To 18.0#
                    FDist = Coef_9(M1)
                Case 18.0# To 24.0#
                    FDist = Coef_9(M1) * (1.0# - (RRUP - 18.0#) / 7.0#)
                Case Else
                    FDist = 0.0#

            End Select

            ' The hanging-wall term needs both a magnitude and a distance in range, since it is
            ' the product of the two ramps.
            F_C3 = fm * FDist

            ' Corrección por tipo de falla y por hanging wall
            FH = lnSa + FR * F_C2 + C2 * F_C3

            '**********************Calcular factor F_s**************************
            ' Factor de corrección por tipo de suelo
            If C3 = 0.0# Then
                ' Cálculo en cm/s/s
                CalABSI.Central = Math.Exp(FH) * 981.0#


            Else
                ' The site term depends on the rock-site value exp(FH) itself, shifted by Coef_C5
                ' before its log, and is added to FH in log space.
                Dim CoefF_s As Double = Coef_10(M1) + Coef_11(M1) * Math.Log(Math.Exp(FH) + Coef_C5(M1))

                ' Cálculo en cm/s/s
                Dim lnSa2 As Double = FH + CoefF_s

                ' As in the C3 = 0 branch, 981 converts from g to cm/s/s.
                CalABSI.Central = Math.Exp(lnSa2) * 981.0#
            End If


        End Function

    End Structure

    ''' <summary>
    ''' Site factor table interpolated bilinearly in magnitude and period.
    ''' </summary>
    <CLSCompliant(True)> Public Class ESitioDF
        ''' <summary>
        ''' Indexed (magnitude row 1-3, period column 1-10); all three rows hold the same values, so
        ''' the result varies only with period.
        ''' </summary>
        Private FT(3, 10) As Double
        ''' <summary>
        ''' Magnitudes for the three rows, ascending.
        ''' </summary>
        Private M(3) As Double
        ''' <summary>
        ''' Periods for the ten columns, ascending; FactorSitio's search depends on that order.
        ''' </summary>
        Private T(10) As Double

        ''' <summary>
        ''' Fills the table; index 0 of every array is unused, matching the 1-based search in
        ''' FactorSitio.
        ''' </summary>
        Public Sub New()
            FT(1, 1) = 0.8
            FT(1, 2) = 0.9
            FT(1, 3) = 1.0#
            FT(1, 4) = 1.2
            FT(1, 5) = 1.5
            FT(1, 6) = 2.3
            FT(1, 7) = 2.3
            FT(1, 8) = 1.6
            FT(1, 9) = 1.3
            FT(1, 10) = 1.1
            FT(2, 1) = 0.8
            FT(2, 2) = 0.9
            FT(2, 3) = 1.0#
            FT(2, 4) = 1.2
            FT(2, 5) = 1.5
            FT(2, 6) = 2.3
            FT(2, 7) = 2.3
            FT(2, 8) = 1.6
            FT(2, 9) = 1.3
            FT(2, 10) = 1.1
            FT(3, 1) = 0.8
            FT(3, 2) = 0.9
            FT(3, 3) = 1.0#
            FT(3, 4) = 1.2
            FT(3, 5) = 1.5
            FT(3, 6) = 2.3
            FT(3, 7) = 2.3
            FT(3, 8) = 1.6
            FT(3, 9) = 1.3
            FT(3, 10) = 1.1
            M(1) = 6.0#
            M(2) = 7.0#
            M(3) = 8.0#
            T(1) = 0.01
            T(2) = 0.1
            T(3) = 0.3
            T(4) = 0.5
            T(5) = 1.0#
            T(6) = 2.0#
            T(7) = 3.0#
            T(8) = 4.0#
            T(9) = 5.0#
            T(10) = 6.0#
        End Sub

        ''' <summary>
        ''' Returns the bilinearly interpolated factor; outside the tabulated ranges the edge row or
        ''' column is used, so there is no extrapolation.
        ''' </summary>
        Public Function FactorSitio(ByVal Magnitud As Double, ByVal Periodo As Double) As Double
            Dim M1, M2 As Integer
            Dim FracM As Double
            Dim T1, T2 As Integer
            Dim FracT As Double
            Dim FracMMenos, FracTMenos, F1, F2, F3, F4 As Double

            'Ubica la magnitud en la tabla
            Select Case Magnitud
                ' Below the first magnitude both rows are row 1, so FracM has no effect.
                Case Is < M(1)
                    M1 = 1
                    M2 = 1
                    FracM = 0.0#
                ' Above the last magnitude both rows are row 3, which FracM = 1 then selects.
                Case Is > M(3)
                    M1 = 3
                    M2 = 3
                    FracM = 1.0#
                Case Else
                    ' Finds the first magnitude at or above Magnitud; a value equal to M(1) gives
                    ' FracM 0 on rows 1 and 2.
                    For I As Integer = 2 To 3
                        If Magnitud <= M(I) Then
                            M1 = I - 1
                            M2 = I
                            FracM = (Magnitud - M(M1)) / (M(M2) - M(M1))
                            Exit For
                        End If
                    Next
            End Select

            'Ubica el período en la tabla
            Select Case Periodo
                ' Below the first period both columns are column 1.
                Case Is < T(1)
                    T1 = 1
                    T2 = 1
                    FracT = 0.0#
                Case Is > T(10)
                    T1 = 10
                    T2 = 10
                    FracT = 1.0#
                Case Else
                    ' Example: Periodo 0.2 lies between 0.1 and 0.3, so T1 = 2, T2 = 3 and FracT =
                    ' 0.5.
                    For I As Integer = 2 To 10
                        If Periodo <= T(I) Then
                            T1 = I - 1
                            T2 = I
                            FracT = (Periodo - T(T1)) / (T(T2) - T(T1))
                            Exit For
                        End If
                    Next
            End Select

            FracMMenos = 1.0# - FracM
            FracTMenos = 1.0# - FracT
            ' Corner order is (M1,T1), (M2,T1), (M2,T2), (M1,T2), matching the weights in the
            ' return expression.
            F1 = FT(M1, T1)
            F2 = FT(M2, T1)
            F3 = FT(M2, T2)
            F4 = FT(M1, T2)
            ' The four weights sum to 1. With Periodo 0.2 the result is 0.5*0.9 + 0.5*1.0 = 0.95
            ' at any magnitude.
            Return FracMMenos * FracTMenos * F1 + FracTMenos * FracM * F2 + FracT * FracM * F3 + FracMMenos * FracT * F4
        End Function
    End Class

End Module
