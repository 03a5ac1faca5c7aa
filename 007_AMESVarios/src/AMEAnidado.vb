Option Strict Off
Option Explicit On

Imports System.Drawing
Imports WELTEZO.HazardGrid
Imports WELTEZO.FileTypes
Imports Crisis.Geometry
Imports Crisis.GeneralClasses

''' <summary>
''' Corresponde a un objeto AME nuevo que contiene mapas de subAMES.
''' carga estos mapas como la clase nativa AMENormal
''' </summary>
''' <remarks></remarks>
Public Class AMEAnidado
    Implements IAME
    '------------------------------------------------------------------------------
    'Arreglo de AMES
    Private mvarSubAmes() As AMENormal

    Private mvarActive As Boolean
    Private mvarFileName As String

    '****************************************************************************************
    'Métodos
    '****************************************************************************************

    Public ReadOnly Property CurrentScenarioGridHeader(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader Implements IAME.CurrentScenarioGridHeader
        Get
            'Este método se utiliza para conocer las coordenadas espaciales del AME, en primer lugar cargamos las coordenadas del AME primario
            Return mvarSubAmes(0).CurrentScenarioGridHeader(NumIntensity, NumMoment)

        End Get
    End Property


    ''' <summary>
    ''' Looks up intensity at one point. Nested sub-grids 1..n are tried in file order, and the
    ''' first one that has data and contains the point answers. Sub-grid 0 is the primary grid
    ''' and is used only as the fallback.
    ''' </summary>
    Public Function GetIntensidad(ByVal NumScenario As Integer, ByVal NumInt As Integer, ByVal NumMoment As Integer, ByVal Posicion As PointType, ByVal Argumentos() As Double) As Double Implements IAME.GetIntensidad
        Dim ImaxSubAME As Integer


        ImaxSubAME = NumSubAmes()

        ' The loop starts at 1 on purpose: the primary grid is never tested here, so a finer
        ' nested grid always takes priority over it where they overlap. NumSubAmes returns the
        ' last index, not the count.
        For i As Integer = 1 To ImaxSubAME
            'Comprobamos si el mapa actual inlcuye información de ese punto
            If Not (NumScenario = mvarSubAmes(i).CurrentScenarioNumber) Then mvarSubAmes(i).ReadScenario(NumScenario)

            ' A sub-grid whose maximum for this intensity and moment is not above zero counts
            ' as empty for this scenario and is skipped, even if the point lies inside it.
            If TieneInfoAME(mvarSubAmes(i), NumInt, NumMoment) Then
                'Consultamos si el punto está dentro de los límites del subAME
                If mvarSubAmes(i).CurrentScenarioGridHeader(NumInt, NumMoment).InsideGrid(Posicion) Then
                    'Si posee información de ese punto obtenemos la intensidad de ese SubAME
                    Return mvarSubAmes(i).GetIntensidad(NumScenario, NumInt, NumMoment, Posicion, Nothing)
                End If
            End If
        Next
        'Si llegamos acá quiere decir que no hay ningún AME que contenga el punto; consultamos el SubAME primario
        Return mvarSubAmes(0).GetIntensidad(NumScenario, NumInt, NumMoment, Posicion, Nothing)
    End Function

    Public Function GetOnlyScenarioGridHeader(ByVal numScenario As Integer) As WELTEZO.FileTypes.GridHeader Implements IAME.GetOnlyScenarioGridHeader
        Return mvarSubAmes(0).GetOnlyScenarioGridHeader(numScenario)
    End Function

    Public Sub ReadScenario(ByVal NumScenario As Integer) Implements IAME.ReadScenario

        For Each SubAme As AMENormal In mvarSubAmes
            SubAme.ReadScenario(NumScenario)
        Next

    End Sub

    Public Sub Close() Implements IAME.Close
        For Each SubAme As AMENormal In mvarSubAmes
            If Not SubAme Is Nothing Then SubAme.Close()
        Next
        ' Leaves an empty array. NumSubAmes then returns -1, so loops "To" it do not run.
        ReDim mvarSubAmes(-1)
        mvarFileName = ""
    End Sub

    ''' <summary>
    ''' Keyed by sub-grid index. Only sub-grids with data for intensity 1, moment 1 in the
    ''' current scenario are included.
    ''' </summary>
    Public ReadOnly Property CurrentScenario() As Object Implements IAME.CurrentScenario
        Get

            Dim i As Integer
            Dim Col As New Hashtable
            Dim imax As Integer

            imax = NumSubAmes()
            For i = 0 To imax
                'Ver si tiene info en este escenario: pregunto alguna intensidad y momento
                If TieneInfoAME(mvarSubAmes(i), 1, 1) Then Col.Add(i, mvarSubAmes(i).CurrentScenario)
            Next
            Return Col
        End Get
    End Property

    ''' <summary>
    ''' Index file layout: a first line that is not used, a line with the number of sub-grids,
    ''' then one file path per line. The first path becomes the primary grid.
    ''' </summary>
    Public Function OpenRead(ByVal Archivo As String) As Boolean Implements IAME.OpenRead
        If Not System.IO.File.Exists(Archivo) Then Return False

        Dim cad, Carpeta As String
        Dim nSubAmes, i As Integer
        Dim Subam As AMENormal
        Dim NomArchivo As String
        Dim exito As Boolean

        Using Fs As New System.IO.FileStream(Archivo, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Using Sr As New System.IO.StreamReader(Fs)

                Carpeta = System.IO.Path.GetDirectoryName(Archivo)
                cad = Sr.ReadLine.Trim 'AMEVarios
                ' With Option Strict Off the text is converted to Integer implicitly, so a
                ' non-numeric count throws here.
                nSubAmes = Sr.ReadLine.Trim
                ReDim mvarSubAmes(nSubAmes - 1)

                'Carga los Subames
                exito = True
                For i = 1 To nSubAmes
                    NomArchivo = Sr.ReadLine.Trim
                    ' A relative path is resolved against the folder of the index file, not
                    ' the working directory.
                    If System.IO.Path.IsPathRooted(NomArchivo) Then
                    Else
                        NomArchivo = System.IO.Path.Combine(Carpeta, NomArchivo)
                    End If

                    Subam = New AMENormal
                    ' A failed sub-grid does not stop the loop. Its slot stays Nothing, and
                    ' Close, which skips Nothing entries, releases the ones that did open.
                    If Not Subam.OpenRead(NomArchivo) Then
                        exito = False
                    Else
                        mvarSubAmes(i - 1) = Subam
                    End If
                Next

                'Cierra todos los archivos de texto
            End Using
        End Using

        If Not exito Then
            Close()
            Return False
        End If

        'Revisión que sean compatibles
        For i = 1 To nSubAmes - 1

            If Not AMESSonCompatibles(mvarSubAmes(0), mvarSubAmes(i)) Then
                Close()
                Return False
            End If
        Next

        ' The object is marked active only after every sub-grid has opened and passed the
        ' compatibility check.
        mvarActive = True
        mvarFileName = Archivo

        Return True

    End Function

    Public Property Active() As Boolean Implements IAME.Active
        Get
            Active = mvarActive
        End Get
        Set(ByVal Value As Boolean)
            mvarActive = Value
        End Set
    End Property

    Public ReadOnly Property BoundsXY() As BoundingBox Implements IAME.BoundsXY
        Get
            Return mvarSubAmes(0).BoundsXY
        End Get
    End Property

    Public Function ComputeHazardMaps(ByVal ComputationGrid As Clases.MallaCalculo, ByVal NumIntensity As Integer, ByVal ReturnPeriod() As Double, ByVal NumIntensityPoints As Integer, ByVal Zini As Double, ByVal Zfin As Double, ByVal SiteEffects() As WELTEZO.SiteEffects.MallaEfectosSitioSismo) As ModGRN() Implements IAME.ComputeHazardMaps
        Dim DoSiteEffects As Boolean
        If SiteEffects Is Nothing Then
            DoSiteEffects = False
        Else
            ' Site-effect arrays are 1-based. An array holding only element 0 turns site
            ' effects off.
            If VBUtils.UBound(SiteEffects) <= 0 Then
                DoSiteEffects = False
            Else
                DoSiteEffects = True

            End If
        End If

        'Procedimiento que devuelve un mapa, para cada período de retorno, con la intensidad media de la amenaza
        'para dicho período de retorno
        'SiteEffects es un array de mallas donde están los efectos de sitio
        Dim y() As Double = New Double(NumIntensityPoints) {}
        Dim x() As Double = New Double(NumIntensityPoints) {}
        Dim i, Index As Integer
        Dim IndiceInterp As Integer
        Dim NumRTs As Integer '# de períodos de retorno
        Dim Inten As Double, a, b As Double
        Dim ImaxSites As Integer
        Dim Ordenadas As Crisis.Attenuation.Attenuation.Ordenadas
        Dim FC As Double

        Ordenadas = New Crisis.Attenuation.Attenuation.Ordenadas
        ' For each grid node and intensity level, this accumulates the annual exceedance rate
        ' summed over all scenarios. Index 0 in each dimension is unused.
        Dim ProbsFaltantes(,,) As Double = New Double(ComputationGrid.Nlo, ComputationGrid.Nla, NumIntensityPoints) {}
        Array.Clear(ProbsFaltantes, 0, ProbsFaltantes.Length)
        'Número de períodos de retorno
        NumRTs = VBUtils.UBound(ReturnPeriod)
        ' Return periods are 1-based. An array with only element 0 gives no maps.
        If NumRTs <= 0 Then
            'No hay períodos de retorno para computar el mapa
            Return Nothing
        End If
        If Zfin <= 0.0# Then
            'Error: intensidades negativas o nulas
            Return Nothing
        End If
        ' CInt rounds to the nearest integer rather than truncating. For Zfin = 350, log10 is
        ' 2.54, which rounds to 3, so b = 10^4. For Zfin = 200, log10 is 2.30, which rounds to
        ' 2, so b = 1000.
        b = 10 ^ (CInt(Math.Log10(Zfin)) + 1)

        ' Without a positive lower intensity, the range starts four decades below b. For Zini
        ' = 0.5, log10 is -0.30, which rounds to 0, so a = 0.1.
        If Zini <= 0.0# Then
            a = b / 10000.0#
        Else
            a = 10 ^ (CInt(Math.Log10(Zini)) - 1)
        End If

        Ordenadas.Llena(a, b, 1.0#, "Nothing")
        'QWE: Introducido
        Crisis.Attenuation.Attenuation.Ordenadas.SetNA(NumIntensityPoints)
        Dim limitesMalla As New BoundingBox(ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf)
        Dim P As New PointType
        Dim NewVar As New WELTEZO.RandomFunctions.VariableAleatoria
        NewVar.Tipo = RandomVariableType
        For NS As Integer = 1 To NumScenarios
            ReadScenario(NS)
            ' Scenarios whose primary grid misses the calculation area are skipped. The nested
            ' grids are inside the primary one, so they cannot reach the area either.
            If (limitesMalla.Intersects(CurrentScenarioGridHeader(NumIntensity, 1).ToBoundingBox())) Then


                For i1 As Integer = 1 To ComputationGrid.Nlo
                    'QWE Cambiar Vectores
                    For j As Integer = 1 To ComputationGrid.Nla

                        'Ver si tengo que cambiar orden 
                        P = ComputationGrid.LongLat(i1, j)

                        'Específico de la distribución, sólo está implementado para Log-Normal el resto tiene que comprobarse
                        'tomando momentos como en AME95
                        'De todas maneras el que hay ahora está definido de tal manera que quedan las distribuciones anteriores
                        'QWE: ANIDADOS
                        NewVar.Central = GetIntensidad(NS, NumIntensity, 1, P, Nothing)
                        ' Nodes with no positive central intensity add nothing. NaN also fails
                        ' this test.
                        If NewVar.Central > 0 Then
                            NewVar.Dispersion = GetIntensidad(NS, NumIntensity, 2, P, Nothing)
                            'Buscar la malla donde está, sacar el valor y ponerlo ahí, si no obtengo 1 ahí.
                            If HazardType = TipoAmenaza.Sismo And DoSiteEffects Then
                                'QWE: probar
                                FC = 1.0#
                                ImaxSites = VBUtils.UBound(SiteEffects)
                                For k As Integer = 1 To ImaxSites
                                    If SiteEffects(k).ContainsSite(P) Then
                                        Dim ValIni As New WELTEZO.RandomFunctions.VariableAleatoria
                                        ' The reference value passed for the amplification is
                                        ' intensity 1, moment 1, whatever intensity is being
                                        ' mapped.
                                        ValIni.Central = GetIntensidad(NS, 1, 1, P, Nothing)
                                        FC = SiteEffects(k).getFTInterLevel(P, 0, ValIni.Central, NumIntensity)
                                        NewVar.Central = NewVar.Central * FC
                                        Exit For
                                    End If
                                Next
                            End If

                            'Con el valor medio de la intensidad; copnstruimos el nivel de intensidad
                            'Extraemos la dispersión de la intensidad en ese punto
                            'Para ubicarnos necesitamos saber el primer y último nivel de intensidad del escenario
                            'Extraer los puntos de la función de distribución acumulada
                            'Calcular el ProbEx utilizando los Ordenadas como argumento

                            For Index = 1 To NumIntensityPoints
                                ' a is reused as scratch here because the lower bound is no
                                ' longer needed once the ordinates have been filled.
                                a = Ordenadas.IntensityLevel(Index)
                                ProbsFaltantes(i1, j, Index) = ProbsFaltantes(i1, j, Index) + NewVar.ProbEx(a) * currentScenarioFrequency
                            Next Index
                            'Fin: mucho más rápido 

                        End If

                    Next j
                Next i1
            End If
            ' Integer division with "/" yields a Double in VB. Scenario 3 of 12 reports 25.
            RaiseEvent TerminoEscenarioAmenaza(NS / NumScenarios * 100)
        Next NS


        '#################################################################################################################################

        'Genera los ModGRN's tantos como períodos de retorno hubiera
        Dim salida(NumRTs) As ModGRN

        ' Output is 1-based like ReturnPeriod. A non-positive period leaves Nothing in its
        ' slot.
        For i = 1 To NumRTs
            If ReturnPeriod(i) > 0 Then
                salida(i) = New ModGRN(4, ComputationGrid.Nlo, ComputationGrid.Nla, ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf, 0.0#, 0.0#)

                For i1 As Integer = 1 To ComputationGrid.Nlo
                    'QWE Cambiar Vectores
                    For j As Integer = 1 To ComputationGrid.Nla
                        'QWE: métodos más rápidos
                        For Index = 1 To NumIntensityPoints
                            y(Index) = ProbsFaltantes(i1, j, Index)
                            ' The curve is interpolated in natural-log intensity at the target
                            ' annual rate. For T = 475 the rate is about 0.0021.
                            x(Index) = Math.Log(Ordenadas.IntensityLevel(Index))
                        Next
                        Inten = Crisis.GeneralFunctions.Interpolation.AInterpola(x, y, NumIntensityPoints, 1.0# / ReturnPeriod(i), IndiceInterp)
                        'Asigna el valor de intensidad computado
                        salida(i).SetZValue(i1, j, Inten)
                    Next j
                Next i1
            Else
                salida(i) = Nothing
            End If
        Next i
        Return salida
    End Function

    ''' <summary>
    ''' Frequencies, names and scenario numbering are read from the primary grid alone, which is
    ''' valid because compatibility forces them equal across sub-grids.
    ''' </summary>
    Public ReadOnly Property currentScenarioFrequency() As Double Implements IAME.currentScenarioFrequency
        Get
            currentScenarioFrequency = mvarSubAmes(0).currentScenarioFrequency
        End Get
    End Property

    Public ReadOnly Property currentScenarioName() As String Implements IAME.currentScenarioName
        Get
            currentScenarioName = mvarSubAmes(0).currentScenarioName
        End Get
    End Property

    Public ReadOnly Property CurrentScenarioNumber() As Integer Implements IAME.CurrentScenarioNumber
        Get
            CurrentScenarioNumber = mvarSubAmes(0).CurrentScenarioNumber
        End Get
    End Property

    Public Sub DisplayMetadata() Implements IAME.DisplayMetadata
        mvarSubAmes(0).DisplayMetadata()
    End Sub

    Public Sub DrawBitMap(ByRef grafWELTEZO As Crisis.Graph2.GraficaWELTEZO, ByVal numEscenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As Crisis.Graph2.ColorStructure) Implements IAME.DrawBitMap
        If Not numEscenario = Me.CurrentScenarioNumber Then ReadScenario(numEscenario)
        Dibuja(grafWELTEZO, numEscenario, numIntensity, numMoment, ce, 0)
    End Sub

    Public Function DrawPureBitMap(ByVal width As Integer, ByVal height As Integer, ByVal zoom As BoundingBox, ByVal numEscenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As Crisis.Graph2.ColorStructure) As System.Drawing.Bitmap Implements IAME.DrawPureBitMap
        'Dibuja un mapa de la intensidad del mapa con las caracteristicas dadas por @param
        'Hace un mapa del tamanno(ANCHOxALTO) del que se ingresa en @param
        'Hace un zoom segun lo determinado en @param
        If Not numEscenario = Me.CurrentScenarioNumber Then ReadScenario(numEscenario)
        Dim MiGrafica As New Crisis.Graph2.GraficaWELTEZO(zoom, width, height, Color.White, New Font(FontFamily.GenericSansSerif, 8, FontStyle.Regular, GraphicsUnit.Point))
        Dibuja(MiGrafica, numEscenario, numIntensity, numMoment, ce, 0)
        Return MiGrafica.BM
    End Function

    Public ReadOnly Property FileName() As String Implements IAME.FileName
        Get
            FileName = mvarFileName
        End Get
    End Property

    Public ReadOnly Property Frequency(ByVal index As Integer) As Double Implements IAME.Frequency
        Get
            Frequency = mvarSubAmes(0).Frequency(index)
        End Get
    End Property

    ''' <summary>
    ''' Scans every scenario and returns the union extent over all sub-grids with data. nx and
    ''' ny are the largest cell counts of any sub-grid, not counts matching the union extent.
    ''' </summary>
    Public Function GetBoundsXYZ(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader Implements IAME.GetBoundsXYZ
        Dim xmin, xmax, ymin, ymax, zmin, zmax As Double
        Dim nx, ny As Short
        Dim i, j As Integer
        Dim Salida As GridHeader
        Dim Current As Integer


        'Guarda el número del escenario actual
        Current = CurrentScenarioNumber

        ' If no sub-grid has data in any scenario, these sentinels come back unchanged, with
        ' min above max.
        xmin = 1.0E+20
        xmax = -1.0E+20
        ymin = 1.0E+20
        ymax = -1.0E+20
        zmin = 1.0E+20
        zmax = -1.0E+20

        nx = 0
        ny = 0

        For j = 1 To NumScenarios

            ReadScenario(j)

            Dim ImaxSubAME As Integer


            ImaxSubAME = NumSubAmes()
            Dim Grid As GridHeader

            For i = 0 To ImaxSubAME
                'Lee las dimensiones de cada uno de los SubAMES
                If TieneInfoAME(mvarSubAmes(i), NumIntensity, NumMoment) Then
                    Grid = mvarSubAmes(i).CurrentScenarioGridHeader(NumIntensity, NumMoment)
                    xmin = Math.Min(xmin, Grid.Xlo)
                    ymin = Math.Min(ymin, Grid.Ylo)

                    xmax = Math.Max(xmax, Grid.Xhi)
                    ymax = Math.Max(ymax, Grid.Yhi)
                    zmin = Math.Min(zmin, Grid.Zlo)
                    zmax = Math.Max(zmax, Grid.Zhi)

                    nx = Math.Max(nx, Grid.Nx)
                    ny = Math.Max(ny, Grid.Ny)
                End If

            Next

            RaiseEvent TerminoEscenarioAmenaza(j / NumScenarios * 100)

        Next
        'Ahora debe devolver el score al escenario original
        ReadScenario(Current)

        'Construye el grid header
        Salida = New GridHeader(nx, ny, xmin, xmax, ymin, ymax, zmin, zmax)
        Return Salida

    End Function

    ''' <summary>
    ''' The output uses the primary grid's dimensions. Finer nested values are only sampled at
    ''' primary node positions. Row and column 0 stay unused.
    ''' </summary>
    Public Sub GetIntensityGrid(ByRef Grid(,) As Double, ByVal numScenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer) Implements IAME.GetIntensityGrid
        Dim mvarGrid As GridHeader
        Dim P As PointType
        Dim i, j As Integer

        If Not numScenario = CurrentScenarioNumber Then ReadScenario(numScenario)

        'Ubica el punto en el primer SubAme que encuentre.
        mvarGrid = Me.CurrentScenarioGridHeader(numIntensity, numMoment)

        'Problema sin solución: Los SubAMES, al poder tener una granularidad diferente pueden originar problemas en la concordancia.
        'Se construye una función genérica que devuelve las dimensiones del area asi:
        'por ahora no!
        ReDim Grid(mvarGrid.Nx, mvarGrid.Ny)

        For i = 1 To mvarGrid.Nx
            For j = 1 To mvarGrid.Ny
                P = mvarGrid.GetCoordinates(i, j)
                Grid(i, j) = GetIntensidad(numScenario, numIntensity, numMoment, P, Nothing)
            Next j
        Next i
    End Sub

    Public Function GetIntensityGRN(ByVal numScenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer) As ModGRN Implements IAME.GetIntensityGRN
        Dim Salida As ModGRN
        Dim i, j As Integer
        Dim Grid(,) As Double

        If Not numScenario = CurrentScenarioNumber Then ReadScenario(numScenario)

        Salida = New ModGRN(4, Me.CurrentScenarioGridHeader(numIntensity, numMoment))

        ' Placeholder only: GetIntensityGrid re-dimensions the array from the primary header.
        ReDim Grid(0, 0)
        GetIntensityGrid(Grid, numScenario, numIntensity, numMoment)

        For i = 1 To Salida.Nx
            For j = 1 To Salida.Ny
                Salida.SetZValue(i, j, Grid(i, j))
            Next
        Next
        Return Salida
    End Function

    Public ReadOnly Property HazardType() As TipoAmenaza Implements IAME.HazardType
        Get
            HazardType = mvarSubAmes(0).HazardType
        End Get
    End Property

    Public ReadOnly Property Metadata() As WELTEZO.MetadatosCAPRA.MetaDatosCAPRA Implements IAME.Metadata
        Get
            Metadata = mvarSubAmes(0).Metadata
        End Get
    End Property

    Public ReadOnly Property MyClassName() As String Implements IAME.MyClassName
        Get
            MyClassName = Me.ToString
        End Get
    End Property

    Public ReadOnly Property NumIntensities() As Integer Implements IAME.NumIntensities
        Get
            NumIntensities = mvarSubAmes(0).NumIntensities
        End Get
    End Property

    Public ReadOnly Property NumMoments() As Integer Implements IAME.NumMoments
        Get
            NumMoments = mvarSubAmes(0).NumMoments
        End Get
    End Property

    Public ReadOnly Property NumScenarios() As Integer Implements IAME.NumScenarios
        Get
            NumScenarios = mvarSubAmes(0).NumScenarios
        End Get
    End Property

    Public ReadOnly Property RandomVariableType() As WELTEZO.RandomFunctions.TipoDistribucion Implements IAME.RandomVariableType
        Get
            RandomVariableType = mvarSubAmes(0).RandomVariableType
        End Get
    End Property

    Public ReadOnly Property ScenarioName(ByVal index As Integer) As String Implements IAME.ScenarioName
        Get
            ScenarioName = mvarSubAmes(0).ScenarioName(index)
        End Get
    End Property

    ''' <summary>
    ''' Every sub-grid must match the primary grid in scenario count, intensities, moments,
    ''' hazard type, and per-scenario frequency and name. This lets the scenario properties
    ''' below read from sub-grid 0 alone.
    ''' </summary>
    Private Shared Function AMESSonCompatibles(ByVal ameMaestro As AMENormal, ByVal ame2 As AMENormal) As Boolean
        Dim i, j As Integer
        Dim G1 As GridHeader
        Dim G0 As GridHeader


        'Un AME es compatible si cumple los siguientes requerimientos:
        If Not ameMaestro.NumScenarios = ame2.NumScenarios Then Return False
        If Not ameMaestro.NumIntensities = ame2.NumIntensities Then Return False
        If Not ameMaestro.NumMoments = ame2.NumMoments Then Return False
        If Not ameMaestro.HazardType = ame2.HazardType Then Return False
        'Para cada escenario existene las mismas intensidades
        For i = 1 To ameMaestro.NumScenarios
            ' Both objects are left on the last scenario read here, not on the one they were
            ' on before.
            ameMaestro.ReadScenario(i)
            ame2.ReadScenario(i)

            If Not (ameMaestro.Frequency(i) = ame2.Frequency(i)) Then Return False
            If Not (ameMaestro.ScenarioName(i) = ame2.ScenarioName(i)) Then Return False

            For j = 1 To ameMaestro.NumIntensities
                For k As Integer = 1 To ameMaestro.NumMoments
                    'Si esta información se encuentra, exige que el área del AME Maestro contenga al AME actual
                    If TieneInfoAME(ame2, j, k) Then
                        'En cuanto a los límites espaciales: el AME maestro contiene completamente a los demás
                        G0 = ame2.CurrentScenarioGridHeader(j, k)
                        G1 = ameMaestro.CurrentScenarioGridHeader(j, k)
                        If G1.Xlo > G0.Xlo Then Return False
                        If G1.Xhi < G0.Xhi Then Return False
                        If G1.Ylo > G0.Ylo Then Return False
                        If G1.Yhi < G0.Yhi Then Return False
                    End If

                Next
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the upper bound of the array, which is the count minus one. With three sub-grids
    ''' it returns 2, so callers loop "To" this value.
    ''' </summary>
    Private Function NumSubAmes() As Integer
        'Devuelve el número de SubAMES madre.
        If mvarSubAmes Is Nothing Then
            NumSubAmes = 0
        Else
            NumSubAmes = VBUtils.UBound(mvarSubAmes)
        End If
    End Function

    ''' <summary>
    ''' A sub-grid "has information" only when its maximum value is strictly positive. A zero or
    ''' negative maximum means the sub-grid does not apply to the current scenario.
    ''' </summary>
    Private Shared Function TieneInfoAME(ByVal ame As AMENormal, ByVal numIntensity As Integer, ByVal numMoment As Integer) As Boolean
        If ame.CurrentScenarioGridHeader(numIntensity, numMoment).Zhi > 0 Then
            TieneInfoAME = True
        Else
            TieneInfoAME = False
        End If
    End Function

    ''' <summary>
    ''' Each pixel is mapped to map coordinates and filled through GetIntensidad. Colours are
    ''' scaled against the primary grid's Zlo..Zhi for every sub-grid. NaN pixels keep whatever
    ''' is already in the bitmap. A blending of 0 overwrites.
    ''' </summary>
    Private Sub Dibuja(ByRef graf As Crisis.Graph2.GraficaWELTEZO, ByVal numScenario As Integer, ByVal numInt As Integer, ByVal numMoment As Integer, ByVal colStruc As Crisis.Graph2.ColorStructure, ByVal blending As Byte)
        Dim Valor As Double
        Dim P As New PointType
        Dim Icolor, IcolorA As Color
        Dim r, g, b As Integer
        Dim Encabezado As GridHeader



        Encabezado = Me.CurrentScenarioGridHeader(numInt, numMoment)


        ' An existing bitmap is drawn onto, not replaced, so blending can read the previous
        ' pixels.
        If graf.BM Is Nothing Then graf.BM = New Bitmap(graf.EscalaPixels.Width, graf.EscalaPixels.Height)

        For k As Integer = 0 To graf.EscalaPixels.Width - 1
            For j As Integer = 0 To graf.EscalaPixels.Height - 1
                'Dibuja un punto
                P.x = graf.PixToLogX(k)
                P.y = graf.PixToLogY(j)

                'Pensando en el futuro
                Valor = GetIntensidad(numScenario, numInt, numMoment, P, Nothing)
                'Pinta si es el caso
                If Not Double.IsNaN(Valor) Then

                    Icolor = colStruc.GetColor(Valor, Encabezado.Zhi, Encabezado.Zlo)
                    If blending > 0 Then
                        'Se lee el color anterior, y se le hace blending
                        IcolorA = graf.BM.GetPixel(k, j)
                        ' Integer weighted mix with both terms rounded down. With blending
                        ' 128, new R = 200 and old R = 100: 200*128\255 = 100, 100*127\255 =
                        ' 49, giving 149. The result never exceeds 255.
                        r = ((CInt(Icolor.R) * blending) \ 255) + ((CInt(IcolorA.R) * (255 - blending)) \ 255)
                        g = ((CInt(Icolor.G) * blending) \ 255) + ((CInt(IcolorA.G) * (255 - blending)) \ 255)
                        b = ((CInt(Icolor.B) * blending) \ 255) + ((CInt(IcolorA.B) * (255 - blending)) \ 255)
                        ' Alpha is taken from the new colour only.
                        Icolor = Color.FromArgb(Icolor.A, r, g, b)
                    End If

                    graf.BM.SetPixel(k, j, Icolor)
                End If
            Next
        Next
    End Sub

    'Eventos public
    Public Event TerminoEscenarioAmenaza(ByVal percentage As Double) Implements IAME.TerminoEscenarioAmenaza

End Class
