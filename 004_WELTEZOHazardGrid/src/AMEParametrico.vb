Imports Crisis.Geometry
Imports Crisis.Attenuation.Attenuation
Imports Crisis.Attenuation.Attenuation.ModeloAtenuacion
Imports System.IO
Imports System.Drawing
Imports Crisis.Graph2
Imports WELTEZO.MetadatosCAPRA
Imports WELTEZO.FileTypes
Imports WELTEZO.FileTypes.VBUtils
Imports Crisis.GeneralFunctions
Imports WELTEZO.RandomFunctions.Funciones
Imports System.Math
Imports WELTEZO.RandomFunctions
Imports Crisis.GeneralClasses

''' <summary>
''' Implementación de la interfaz IAME para resultados paramétricos de amenaza en las que para cada punto, tipo de intensidad y escenario se entregan los valores de 
''' uno o más parámetros conocidos en una distribución. El caso típico es el valor promedio y la varianza, pero la clase se ha programado en general para
''' cualquier número arbitrario de parámetros; sin embargo, ciertos métodos, como la obtención de un mapa de amenaza anual, no se han implementado para 
''' más de dos parámetros. En este caso el parámetro 1 de la intensidad es la media y el parámetro 2 la varianza asociada. La varianza de los
''' parámetros es aleatoria.
''' </summary>
''' <remarks></remarks>
Partial Public Class AMEParametrico
    Inherits AMEGeneral
    Implements IAME

#Region "Constructores"
    ''' <summary>
    ''' Crea un AME paramétrico a partir de sus metadatos, modelos de atenuación y periodos
    ''' </summary>
    ''' <param name="newMetadatos">Metadatos del AME</param>
    ''' <param name="Atmod">Modelos de atenuación empleados</param>
    ''' <param name="Periodos">Periodos empleados para el cálculo</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal newMetadatos As MetadatosCAPRA.MetaDatosCAPRA, ByVal Atmod() As ModeloAtenuacion, ByVal Periodos() As Double)
        ' The periods and attenuation models live in Atenua, which every EscenarioParametrico
        ' built here shares.
        Atenua = New DatosExtraParametrico()
        mvarMetaDatos = newMetadatos.SuperClon()
        ' Arrays are 1-based, so UBound is the number of periods and index 0 is unused.
        mvarNumIntensities = UBound(Periodos)
        mvarCurrentScenarioNumber = 0
        Dim NumAtMod As Integer = UBound(Atmod)
        ReDim Atenua.mvarAtMod(NumAtMod)
        Dim i As Integer
        For i = 1 To NumAtMod
            Atenua.mvarAtMod(i) = New ModeloAtenuacion
            Atenua.mvarAtMod(i).Initialize(0, 0, 0)
            Atenua.mvarAtMod(i) = Atmod(i)
        Next
        ReDim Atenua.mvarPeriodo(UBound(Periodos))
        For j As Integer = 1 To UBound(Periodos)
            Atenua.mvarPeriodo(j) = Periodos(j)
        Next
        mvarEscPar = New EscenarioParametrico(Atenua)
        ' The intensity is treated as lognormal. OpenRead sets this again after a file is
        ' opened.
        mvarRandomType = TipoDistribucion.LogNormal
    End Sub

    ''' <summary>
    ''' Crea un AME paramétrico vacío
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Atenua = New DatosExtraParametrico()
        mvarEscPar = New EscenarioParametrico(Atenua)
        mvarRandomType = TipoDistribucion.LogNormal
    End Sub
#End Region

#Region "propiedades"
    ''' <summary>
    ''' Periodos usados en el cálculo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Periodos() As Double()
        Get
            Return Atenua.mvarPeriodo
        End Get
    End Property

    ''' <summary>
    ''' Modelos de Atenuación empleados para el cálculo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ModelosAtenuacion() As ModeloAtenuacion()
        Get
            Return Atenua.mvarAtMod
        End Get
    End Property

#End Region

#Region "Métodos"

    ''' <summary>
    ''' Añade un escenario paramétrico al archivo y actualiza los límites de los metadatos
    ''' </summary>
    ''' <param name="Esc">Escenario a añadir</param>
    ''' <remarks></remarks>
    Public Sub AddScenario(ByVal Esc As EscenarioParametrico)
        Try
            Esc.Write(mvarFs)
            ' The count is raised only after Write succeeds. Close rewrites it to the file
            ' header.
            mvarNumScenarios += 1
            ' Bounds only grow, and only the first grid header of the scenario is used. The
            ' bounds already present in the metadata also take part in the union.
            mvarMetaDatos.WestBound = Min(mvarMetaDatos.WestBound, Esc.CurrentScenarioHeader(1, 1).Xlo)
            mvarMetaDatos.EastBound = Max(mvarMetaDatos.EastBound, Esc.CurrentScenarioHeader(1, 1).Xhi)
            mvarMetaDatos.NorthBound = Max(mvarMetaDatos.NorthBound, Esc.CurrentScenarioHeader(1, 1).Yhi)
            mvarMetaDatos.SouthBound = Min(mvarMetaDatos.SouthBound, Esc.CurrentScenarioHeader(1, 1).Ylo)
        Catch ex As Exception
            ' Any failure, whether in writing or in reading the header, is reported as this
            ' exception, and the original exception is not kept.
            Throw New InvalidCastException("Trying to add a parametric scenario of the wrong type")
        End Try
    End Sub

    Private Function GetLenghtNextScenario() As Long
        Dim br As BinaryReader = New BinaryReader(mvarFs)
        Dim gh As GridHeader = GridHeader.Read(mvarFs)
        Dim longitud As Integer = br.ReadInt32
        Return longitud
    End Function

#Region "Miembros de IHazardEntries"

    ''' <summary>
    ''' Escribe el encabezado del AME, no los punteros, a un stream de archivo
    ''' </summary>
    ''' <param name="bw">Stream de escritura para escribir a</param>
    ''' <remarks></remarks>
    Sub WriteHead(ByVal bw As BinaryWriter) Implements IHazardEntries.WriteHead
        bw.Write(MyClassName)
        mvarMetaDatos.escribirBinario(bw)
        bw.Write(mvarNumIntensities)
        bw.Write(mvarNumScenarios)
    End Sub

    ''' <summary>
    ''' Lee el encabezado del AME al inicio de la operación de abrir el archivo. Establece los valores de mvarNumIntensities y mvarScenarios
    ''' </summary>
    ''' <param name="br">Stream de lectura</param>
    ''' <remarks></remarks>
    Sub ReadHead(ByVal br As BinaryReader) Implements IHazardEntries.ReadHead
        Dim ClassName As String = br.ReadString
        If ClassName <> MyClassName Then Throw New InvalidCastException("Trying to read an AME of the wrong type: " & ClassName)
        If Not mvarMetaDatos.leerBinario(br) Then Throw New InvalidCastException("Errors reading metadata: " & ClassName)
        mvarNumIntensities = br.ReadInt32
        mvarNumScenarios = br.ReadInt32
        ' Parametric files always carry two moments, the mean and the dispersion. This count
        ' is set here and is not read from the file.
        mvarNumMoments = 2
        mvarHazardType = TipoAmenaza.Sismo
    End Sub

    ''' <summary>
    ''' Opens an IAME for Write purposes.
    ''' </summary>
    ''' <param name="Archivo">Associated filename</param>
    ''' <remarks></remarks>
    Sub OpenWrite(ByVal Archivo As String) Implements IHazardEntries.OpenWrite
        Me.mvarFileName = Archivo
        mvarCurrentScenarioNumber = 0
        ' FileMode.Create truncates an existing file of the same name.
        mvarFs = New FileStream(Archivo, FileMode.Create, FileAccess.Write)
        Dim bw As BinaryWriter = New BinaryWriter(mvarFs)
        WriteHead(bw)
        ' The file layout is header, then attenuation data, then scenarios back to back.
        ' OpenRead reads them in this same order.
        Atenua.Write(bw)
    End Sub

#End Region
#Region "Miembros de IHazardValues"

    ''' <summary>
    ''' Obtiene la intensidad interpolada para el periodo requerido y para el punto considerado.
    ''' </summary>
    ''' <param name="NumScenario">Número de Escenario</param>
    ''' <param name="T">Periodo para el cual se requieren las intensidades</param>
    ''' <param name="Posicion">Posición sobre la que se desea obtener la intensidad interpolada</param>
    ''' <returns>Valor de la variable aleatoria asociada que se ha interpolado</returns>
    ''' <remarks></remarks>
    Function GetIntensidadInterpolada(ByVal NumScenario As Integer, ByVal T As Double, ByVal Posicion As PointType) As VariableAleatoria
        If NumScenario <= 0 Or NumScenario > NumScenarios Then Throw New Exception("Se ha intentado calcular una intensidad interpolada en T para un escenario inexistente")
        If NumScenario <> mvarCurrentScenarioNumber Then ReadScenario(NumScenario)
        Dim NumPer As Integer = UBound(Periodos)
        Dim IntAnterior As Integer
        Dim IntPosterior As Integer

        Dim varAux As VariableAleatoria = New VariableAleatoria(RandomVariableType)

        ' Only the grid of the first intensity and first moment is checked, on the assumption
        ' that all grids share one extent. Points off the grid give NaN for both parameters.
        If Not Me(1, 1).InsideGrid(Posicion) Then
            varAux.Central = Double.NaN
            varAux.Dispersion = Double.NaN
            Return varAux
        End If

        ' Periods are assumed to be in ascending order. A T outside the stored range is
        ' clamped to the first or last period, with no extrapolation.
        Select Case T
            Case Is <= Periodos(1)
                IntAnterior = 1
                IntPosterior = 1
            Case Is >= Periodos(NumPer)
                IntAnterior = NumPer
                IntPosterior = NumPer
            Case Else
                ' This finds the first period at or above T. If T equals a stored period
                ' exactly, alfa is 1 and that period's values are used.
                For i As Integer = 2 To NumPer
                    If Periodos(i) >= T Then
                        IntPosterior = i
                        IntAnterior = i - 1
                        Exit For
                    End If
                Next
        End Select

        If IntAnterior = IntPosterior Then
            varAux.Central = mvarEscPar.GetIntensity(Posicion, IntAnterior, 1)
            varAux.Dispersion = mvarEscPar.GetIntensity(Posicion, IntAnterior, 2)
        Else
            Dim DeltaTInt As Double = Periodos(IntPosterior) - Periodos(IntAnterior)
            ' For example, with periods 0.1 and 0.5 and T = 0.2, alfa is 0.25 and beta is
            ' 0.75. The result is then 0.75 times the lower-period values plus 0.25 times the
            ' upper-period values.
            Dim alfa As Double = (T - Periodos(IntAnterior)) / DeltaTInt
            Dim beta As Double = 1 - alfa
            Dim VarInt1 As VariableAleatoria = New VariableAleatoria(RandomVariableType)
            VarInt1.Central = mvarEscPar.GetIntensity(Posicion, IntAnterior, 1)
            VarInt1.Dispersion = mvarEscPar.GetIntensity(Posicion, IntAnterior, 2)
            Dim VarInt2 As VariableAleatoria = New VariableAleatoria(RandomVariableType)
            VarInt2.Central = mvarEscPar.GetIntensity(Posicion, IntPosterior, 1)
            VarInt2.Dispersion = mvarEscPar.GetIntensity(Posicion, IntPosterior, 2)
            ' The mean and the dispersion are each interpolated linearly with the same
            ' weights.
            varAux.Central = beta * VarInt1.Central + alfa * VarInt2.Central
            varAux.Dispersion = beta * VarInt1.Dispersion + alfa * VarInt2.Dispersion
        End If

        Return varAux

    End Function


    ''' <summary>
    ''' Gets the current parametric scenario associated with this AME
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CurrentScenario() As Object Implements IHazardValues.CurrentScenario
        Get
            Return mvarEscPar
        End Get
    End Property
    ''' <summary>
    ''' Cierra el AME al terminar de trabajar con él.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close() Implements IHazardValues.Close
        If Not mvarFs Is Nothing Then
            If mvarFs.CanWrite Then
                ' The header is overwritten in place at offset 0 so that it records the
                ' scenario count reached through AddScenario. It must take exactly as many
                ' bytes as the header written by OpenWrite, or it will overwrite the data that
                ' follows.
                mvarFs.Position = 0
                Dim bw As BinaryWriter = New BinaryWriter(mvarFs)
                Me.WriteHead(bw)
            End If
            mvarFs.Close()
        End If
        mvarFileName = ""
        mvarCurrentScenarioNumber = 0
        Me.mvarEscPar.Close()
        ' Pointers become an empty array. The name and frequency arrays keep a single unused
        ' slot.
        ReDim mvarPointers(-1)
        mvarNumScenarios = 0
        mvarNumIntensities = 0
        ReDim mvarNombreEscenarios(0)
        ReDim mvarFrecuencias(0)
    End Sub

    Public Function OpenRead(ByVal Archivo As String) As Boolean Implements IHazardValues.OpenRead
        If Not File.Exists(Archivo) Then Return False

        mvarFileName = Archivo
        mvarFs = New FileStream(Archivo, FileMode.Open, FileAccess.Read, FileShare.Read)
        Try
            Dim br As BinaryReader = New BinaryReader(mvarFs)
            Me.ReadHead(br)
            Dim i As Integer
            For i = 1 To NUM_MODBI
                MODBI(i).Initialize(i)
            Next
            Atenua.Read(br, mvarNumIntensities)
            mvarEscPar = New EscenarioParametrico(Atenua)

            ReDim mvarPointers(mvarNumScenarios + 1)
            ReDim mvarFrecuencias(mvarNumScenarios)
            ReDim mvarNombreEscenarios(mvarNumScenarios)
            mvarPointers(1) = mvarFs.Position + 1
            Dim lenght As Long
            For i = 1 To mvarNumScenarios
                ' Pointers are stored as byte offset plus one, so every seek subtracts one.
                ' mvarPointers(i + 1) is written for the last scenario, which is why the array
                ' holds NumScenarios + 1 entries.
                mvarFs.Position = mvarPointers(i) - 1
                ' Scenario i + 1 starts where scenario i ends, so each offset depends on the one
                ' before it. Name and Frequency are taken from mvarEscPar right after this call,
                ' so they must stay after it.
                lenght = mvarEscPar.GetLengthNextScenario(mvarFs)

                mvarPointers(i + 1) = mvarPointers(i) + lenght
                mvarNombreEscenarios(i) = mvarEscPar.Name
                mvarFrecuencias(i) = mvarEscPar.Frequency
            Next

            ' The first scenario is loaded so that the grid headers are available at once. With
            ' zero scenarios this call does nothing.
            ReadScenario(1)
            mvarRandomType = TipoDistribucion.LogNormal
        Catch
            mvarFs.Close()
            Throw
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Entrega la cabecera de la malla
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>En realidad todos los escenarios tienen la misma malla y sólo cabe un escenario en total</remarks>
    Default Public Overrides ReadOnly Property CurrentScenarioGridHeader(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader
        Get
            Return mvarEscPar.CurrentScenarioHeader(NumIntensity, NumMoment)
        End Get
    End Property

    ''' <summary>
    ''' Lee la intensidad de un punto de la rejilla para el momento de interés
    ''' </summary>
    ''' <param name="NumScenario">Número de escenario</param>
    ''' <param name="NumInt">Número del tipo de intensidad</param>
    ''' <param name="NumMoment">Número del momento estadístico</param>
    ''' <param name="Posicion">Posición sobre la que se desea obtener la intensidad </param>
    ''' <param name="Argumentos">Opcional. Campo que contiene los argumentos para la evaluación cuando no es posible resolver la intensidad mediante una interpolación
    ''' simple. </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetIntensidad(ByVal NumScenario As Integer, ByVal NumInt As Integer, ByVal NumMoment As Integer, ByVal Posicion As PointType, ByVal Argumentos() As Double) As Double
        ' Invalid scenario, intensity or moment indices return the sentinel -10000 rather than
        ' throwing. A point outside the grid returns NaN.
        If NumScenario <= 0 Or NumScenario > NumScenarios Then Return -10000
        If NumInt <= 0 Or NumInt > NumIntensities Then Return -10000
        If NumMoment <= 0 Or NumMoment > NumMoments Then Return -10000
        If NumScenario <> mvarCurrentScenarioNumber Then ReadScenario(NumScenario)
        If Not Me(NumInt, NumMoment).InsideGrid(Posicion) Then Return Double.NaN
        If Argumentos Is Nothing Then
            Return mvarEscPar.GetIntensity(Posicion, NumInt, NumMoment)
        Else 'Aparece un caso aquí en el que se requerirá evaluar fuera de los puntos básicos de tiempo de retorno
            ' Argumentos(0) is taken as the period T. In this path NumInt is ignored and the
            ' value is interpolated across all periods.
            Dim varint As VariableAleatoria = GetIntensidadInterpolada(NumScenario, Argumentos(0), Posicion)
            Select Case NumMoment
                Case 1 : Return varint.Central
                Case 2 : Return varint.Dispersion
                Case Else : Throw New InvalidCastException("A higher-order moment has been requested to a parametric AME, which is able to furnish only up two the second moment")
            End Select
        End If
    End Function

    ''' <summary>
    ''' Lee un escenario del archivo, convirtiéndolo en el escenario actual
    ''' </summary>
    ''' <param name="NumScenario">Número del escenario a leer, entre 1 y NumScenarios</param>
    ''' <remarks></remarks>
    Public Overrides Sub ReadScenario(ByVal NumScenario As Integer)
        ' Out-of-range numbers are ignored silently, and the current scenario stays loaded.
        If NumScenario = mvarCurrentScenarioNumber Then Exit Sub
        If NumScenario <= 0 Or NumScenario > NumScenarios Then Exit Sub
        ' A fresh scenario object is built on every read, so any reference obtained earlier
        ' through CurrentScenario keeps the old data.
        mvarEscPar = New EscenarioParametrico(Atenua)
        mvarFs.Position = mvarPointers(NumScenario) - 1
        mvarEscPar.Read(mvarFs, NumIntensities)
        mvarCurrentScenarioNumber = NumScenario
    End Sub

    ''' <summary>
    ''' Recupera la cabecera del escenario scenarioNumber
    ''' </summary>
    ''' <param name="numScenario">Número de escenario entre 1 y NumScenarios</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetOnlyScenarioGridHeader(numScenario As Integer) As GridHeader
        If (Me.mvarCurrentScenarioNumber = numScenario) Then
            Return (Me.CurrentScenarioGridHeader(1, 1))
        Else
            ' This reads only the first grid header without loading the scenario. The current
            ' scenario stays unchanged, but the stream position moves.
            Me.mvarFs.Position = (Me.mvarPointers(numScenario) - 1)
            Dim bytes As BinaryReader = New BinaryReader(Me.mvarFs)
            ' A string and a double come before the header in each scenario record, so they
            ' are skipped in that order.
            bytes.ReadString()
            bytes.ReadDouble()
            Return GridHeader.Read(Me.mvarFs)
        End If
    End Function

    Public Overrides Function DrawPureBitMap(width As Integer, height As Integer, zoom As BoundingBox, numEscenario As Integer, numIntensity As Integer, numMoment As Integer, ce As ColorStructure) As Bitmap
        ' Only the requested scenario is loaded before drawing, and it stays current
        ' afterwards.
        If (numEscenario <> Me.mvarCurrentScenarioNumber) Then
            Me.ReadScenario(numEscenario)
        End If
        ' The bitmap is drawn on a white background, with an 8-point sans-serif font for any
        ' text.
        Dim E As GraficaWELTEZO = New GraficaWELTEZO(zoom, width, height, Color.White, New Font(FontFamily.GenericSansSerif, 8.0!, FontStyle.Regular, GraphicsUnit.Point))
        Me.mvarEscPar.DrawBitMap(E, numIntensity, numMoment, ce)
        Return E.BM
    End Function

#End Region
#End Region 'Métodos

End Class 'AMEParametrico 
