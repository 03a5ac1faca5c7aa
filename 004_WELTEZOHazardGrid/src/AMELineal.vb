' Stores a sequence of linear scenarios (EscenarioLineal) in one binary file and answers
' intensity, grid header, drawing and hazard map queries from it. Writing runs OpenWrite, which
' writes a provisional header, then AddScenario once per scenario, then Close, which rewinds and
' rewrites the header with the final scenario count and widened bounds. Reading runs OpenRead,
' which parses the header, walks every record once to build 1-based byte pointers, names and
' frequencies, then loads scenario 1. ReadScenario later seeks to one pointer and loads that
' scenario into the single shared mvarEscLin. mvarCurrentScenarioNumber records which scenario is
' loaded, so repeated requests skip the disk.
Imports WELTEZO.HazardGrid.EscenarioLineal
Imports WELTEZO.MetadatosCAPRA
Imports WELTEZO.RandomFunctions
Imports Crisis.Geometry
Imports WELTEZO.FileTypes
Imports Crisis.Graph2
Imports WELTEZO.FileTypes.Enumeraciones
Imports WELTEZO.SiteEffects
Imports Crisis.Attenuation.Attenuation
Imports Crisis.GeneralClasses.Clases
Imports Crisis.GeneralFunctions
Imports System.Drawing


Public Class AMELineal
	Inherits AMEGeneral
	Implements IAME, IHazardEntries

	''' <summary>
	''' The only scenario held in memory; every query reads from it, so its contents must always
	''' match mvarCurrentScenarioNumber.
	''' </summary>
	Private mvarEscLin As EscenarioLineal
	Private mvarFs As IO.FileStream
	''' <summary>
	''' Start offset plus one of each scenario record, indexed from 1; entry NumScenarios+1 marks
	''' the end of the last record.
	''' </summary>
	Private mvarPointers() As Long

	''' <summary>
	''' Constructor for writing; the metadata is cloned so that AddScenario can widen its bounds
	''' without touching the caller's object, and the scenario count starts at zero and grows with
	''' each AddScenario.
	''' </summary>
	Public Sub New(numInt As Integer, numMom As Integer, newHazard As TipoAmenaza, newRandomType As TipoDistribucion, newMetadata As MetadatosCAPRA.MetaDatosCAPRA)
		MyBase.New()

		mvarNumIntensities = numInt
		mvarNumMoments = numMom
		mvarHazardType = newHazard
		mvarRandomType = newRandomType
		mvarMetaDatos = newMetadata.SuperClon()
		mvarCurrentScenarioNumber = 0

		mvarEscLin = New EscenarioLineal(numInt, numMom)

		mvarNumScenarios = 0
	End Sub

	''' <summary>
	''' Constructor for reading; sizes, counts and metadata are filled in later by ReadHead inside
	''' OpenRead.
	''' </summary>
	Public Sub New()
		MyBase.New()
		mvarEscLin = New EscenarioLineal(0, 0)
	End Sub

	''' <summary>
	''' Creates or overwrites the file and writes a header holding the current counts, which Close
	''' rewrites at position 0; FileShare.Read lets other readers open the file while it is being
	''' written.
	''' </summary>
	Public Sub OpenWrite(Archivo As String) Implements IHazardEntries.OpenWrite
		mvarFileName = Archivo
		mvarCurrentScenarioNumber = 0
		mvarFs = New IO.FileStream(Archivo, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)

		Dim bw As New IO.BinaryWriter(mvarFs)
		WriteHead(bw)
	End Sub

	''' <summary>
	''' The field order here must match ReadHead exactly: class name, metadata, hazard type as
	''' Int16, distribution as Int32, then intensity, scenario and moment counts as Int32.
	''' </summary>
	Public Sub WriteHead(bw As IO.BinaryWriter) Implements IHazardEntries.WriteHead
		bw.Write(MyClassName)
		mvarMetaDatos.escribirBinario(bw)
		bw.Write(CShort(mvarHazardType))
		bw.Write(CInt(mvarRandomType))
		bw.Write(mvarNumIntensities)
		bw.Write(mvarNumScenarios)
		bw.Write(mvarNumMoments)
	End Sub

	''' <summary>
	''' Reads the header in WriteHead's order and throws InvalidCastException if the stored class
	''' name differs from this class or if the metadata cannot be read.
	''' </summary>
	Public Sub ReadHead(br As IO.BinaryReader) Implements IHazardEntries.ReadHead
		Dim VarString As String = br.ReadString
		If VarString <> MyClassName Then Throw New InvalidCastException("Reading AME of the wrong class: " & VarString)

		If Not mvarMetaDatos.leerBinario(br) Then Throw New InvalidCastException("Errors reading metadata " & VarString)

		Dim vari As Integer
		Dim variS As Int16
		variS = br.ReadInt16
		mvarHazardType = CType(variS, TipoAmenaza)
		vari = br.ReadInt32
		mvarRandomType = CType(vari, TipoDistribucion)
		mvarNumIntensities = br.ReadInt32
		mvarNumScenarios = br.ReadInt32
		mvarNumMoments = br.ReadInt32
	End Sub

	''' <summary>
	''' Appends the scenario at the current stream position, so it must come after OpenWrite and
	''' before Close; bounds are widened from the header of intensity 1, moment 1 only, and any
	''' failure is rethrown as InvalidCastException.
	''' </summary>
	Public Sub AddScenario(newEsc As EscenarioLineal)
		Try
			newEsc.Write(mvarFs)
			mvarNumScenarios = mvarNumScenarios + 1

			Dim newGH As New GridHeader
			newGH = newEsc.CurrentScenarioHeader(1, 1).SuperClon()
			mvarMetaDatos.WestBound = Math.Min(mvarMetaDatos.WestBound, newGH.Xlo)
			mvarMetaDatos.EastBound = Math.Max(mvarMetaDatos.EastBound, newGH.Xhi)
			mvarMetaDatos.NorthBound = Math.Max(mvarMetaDatos.NorthBound, newGH.Yhi)
			mvarMetaDatos.SouthBound = Math.Min(mvarMetaDatos.SouthBound, newGH.Ylo)
		Catch ex As Exception
			Throw New InvalidCastException("Trying to add a wrong escenario in Lineal AME v2")
		End Try
	End Sub

	Private Function GetLenghtNextScenario() As Long
		mvarEscLin.GetLengthNextScenario(mvarFs)
	End Function

	''' <summary>
	''' The header is rewritten only when the stream is writable, that is, opened by OpenWrite;
	''' afterwards the name, pointer and frequency arrays are reset to single empty slots.
	''' </summary>
	Public Sub Close() Implements IAME.Close
		If Not mvarFs Is Nothing Then
			If mvarFs.CanWrite Then
				' Write Header before closing to update values
				mvarFs.Position = 0
				Dim bw As New IO.BinaryWriter(mvarFs)
				WriteHead(bw)
			End If
			mvarFs.Close()
		End If
		mvarFileName = ""
		mvarCurrentScenarioNumber = 0

		mvarNombreEscenarios = New String(0) {}
		mvarFrecuencias = New Double(0) {}
		mvarPointers = New Long(0) {}

		mvarEscLin.Close()
	End Sub

	''' <summary>
	''' Opens a file for reading and reads metadata and pointers to scenarios
	''' </summary>
	''' <param name="Archivo">File name</param>
	''' <returns>True in case everything goes right, false otherwise</returns>
	''' <remarks>In spite of file extension, file contents are independent of grid type (grid or AE)</remarks>
	Public Function OpenRead(Archivo As String) As Boolean Implements IAME.OpenRead
		If Not IO.File.Exists(Archivo) Then Return False

		' Set file name
		mvarFileName = Archivo

		'Open file for read
		mvarFs = New IO.FileStream(Archivo, IO.FileMode.Open, IO.FileAccess.Read)

		Try
			' Read metadata
			Dim br As New IO.BinaryReader(mvarFs)
			ReadHead(br)

			'Proceed to read different scenarios
			mvarPointers = New Long(mvarNumScenarios + 1) {}
			mvarNombreEscenarios = New String(mvarNumScenarios) {}
			mvarFrecuencias = New Double(mvarNumScenarios) {}
			' Pointers hold position plus one, and each seek subtracts one; for example, a header
			' ending at byte 120 gives pointer 121 and a seek to 120.
			mvarPointers(1) = mvarFs.Position + 1
			For i = 1 To mvarNumScenarios
				mvarFs.Position = mvarPointers(i) - 1
				mvarEscLin = New EscenarioLineal(NumIntensities, NumMoments)
				' Reading the record length also fills Name and Frecuencia, which are copied
				' below; a length of 5000 after pointer 121 gives the next pointer 5121.
				Dim theLenght As Long = mvarEscLin.GetLengthNextScenario(mvarFs)
				mvarPointers(i + 1) = mvarPointers(i) + theLenght

				mvarNombreEscenarios(i) = mvarEscLin.Name
				mvarFrecuencias(i) = mvarEscLin.Frecuencia
			Next
			' Loads the first scenario so that CurrentScenario and the header queries are valid as
			' soon as the file is open.
			ReadScenario(1)
		Catch
			mvarFs.Close()
			Throw
		End Try

		Return True
	End Function

	Public ReadOnly Property CurrentScenario() Implements IAME.CurrentScenario
		Get
			Return mvarEscLin
		End Get
	End Property

	Overrides Sub ReadScenario(NumScenario As Integer) Implements IAME.ReadScenario
		' A scenario that is already loaded is not reread, and out-of-range numbers leave the
		' current scenario unchanged without any error.
		If NumScenario = mvarCurrentScenarioNumber Then Exit Sub
		' Si el número de escenario aún está por fuera de los límites, sale sin hacer nada
		If NumScenario <= 0 Or NumScenario > NumScenarios Then Exit Sub

		' Se posiciona en el inicio del registro requerido y lee escenario
		mvarFs.Position = mvarPointers(NumScenario) - 1
		mvarEscLin.Read(mvarFs, NumIntensities, NumMoments)

		' Actualiza escenario actual
		mvarCurrentScenarioNumber = NumScenario
	End Sub

	Public Overrides Function GetOnlyScenarioGridHeader(numScenario As Integer) As GridHeader Implements IAME.GetOnlyScenarioGridHeader
		' For the loaded scenario the header comes from memory; otherwise it seeks to the record,
		' skips the name string and frequency double, and reads only the first GridHeader.
		If mvarCurrentScenarioNumber = numScenario Then Return Me(1, 1)

		' Se posiciona en el inicio del registro requerido

		Dim bw As New IO.BinaryReader(mvarFs)
		mvarFs.Position = mvarPointers(numScenario) - 1
		bw.ReadString()
		bw.ReadDouble()
		Dim result As New GridHeader
		result = GridHeader.Read(mvarFs)

		Return result
	End Function

	Default Public Overrides ReadOnly Property CurrentScenarioGridHeader(NumIntensity As Integer, NumMoment As Integer) As GridHeader
		Get
			Return mvarEscLin.CurrentScenarioHeader(NumIntensity, NumMoment)
		End Get
	End Property
	Public Overrides Function GetIntensidad(NumScenario As Integer, NumInt As Integer, NumMoment As Integer, Posicion As PointType, Argumentos() As Double) As Double

		' Out-of-range indexes return -10000 instead of throwing, a point outside that intensity
		' and moment's grid returns NaN, and otherwise the value comes from triangular
		' interpolation.
		If NumScenario <= 0 Or NumScenario > NumScenarios Then Return -10000
		If NumInt <= 0 Or NumInt > NumIntensities Then Return -10000
		If NumMoment <= 0 Or NumMoment > NumMoments Then Return -10000
		If Not (NumScenario = mvarCurrentScenarioNumber) Then ReadScenario(NumScenario)
		If Not Me(NumInt, NumMoment).InsideGrid(Posicion) Then Return Double.NaN

		Return mvarEscLin.GetZValueTriangular(Posicion, NumInt, NumMoment)
	End Function

	Public Overrides Function ComputeHazardMaps(ComputationGrid As MallaCalculo, NumIntensity As Integer, ReturnPeriod() As Double, NumIntensityPoints As Integer, Zini As Double, Zfin As Double, SiteEffects() As MallaEfectosSitioSismo) As ModGRN()
		Dim NumReturnPeriod As Integer = VBUtils.UBound(ReturnPeriod)
		If NumReturnPeriod <= 0 Then Return Nothing

		' Prepare tmporal intensity arrays
		Dim TempOrdenadas As New Ordenadas()
		' Prepare array of intensities for computing hazard maps
		Dim Zmax As Double = 3 * Zfin
		Dim Zmin As Double = Zini
		If Zmin <= 0 Then
			Zmin = Zmax / 1000

		Else
			Zmin = Zini / 3
		End If
		TempOrdenadas.Llena(Zmin, Zmax, 1, "Nothing")

		Ordenadas.SetNA(NumIntensityPoints)

		' The node coordinates come from scenario 1, and the loop below indexes every scenario by
		' those same node numbers.
		ReadScenario(1)
		Dim Xpos() As Double = mvarEscLin.ArregloX
		Dim Ypos() As Double = mvarEscLin.ArregloY
		Dim NumNodos As Integer = mvarEscLin.NumPuntos
		Dim NumPuntosPorSeccion As Integer = mvarEscLin.NumPuntosPorSeccion

		' Prepare array of aneualized reates per grid point 
		Dim TasaAnualGrid(,) As Double = New Double(NumNodos, NumIntensityPoints) {}

		Dim rv As New VariableAleatoria(RandomVariableType)
		For IdEscActual = 1 To NumScenarios
			ReadScenario(IdEscActual)

			For nodo = 1 To NumNodos
				' Moments 1 and 2 serve as the central value and the dispersion; each scenario
				' adds its exceedance probability times its annual frequency, so 0.5 at frequency
				' 0.01 adds 0.005 to that node's rate.
				rv.Central = mvarEscLin(nodo, NumIntensity, 1)
				rv.Dispersion = mvarEscLin(nodo, NumIntensity, 2)
				For actInt = 1 To NumIntensityPoints
					Dim TasaExceso As Double = TempOrdenadas.IntensityLevel(actInt)
					TasaAnualGrid(nodo, actInt) += rv.ProbEx(TasaExceso) * currentScenarioFrequency
				Next
			Next
			' Progress is reported as a percentage, so scenario 3 of 12 reports 25.
			disparaEvento(IdEscActual / NumScenarios * 100)
		Next

		Dim TempMapas(,,) As Double = New Double(NumNodos, NumReturnPeriod, 1) {}
		Dim TempArrayAlmacen As Double() = New Double(NumIntensityPoints) {}
		Dim TempArrayIntensidad As Double() = New Double(NumIntensityPoints) {}

		Dim indice As Integer
		For retPer As Integer = 1 To NumReturnPeriod
			' Non-positive return periods are skipped; their map slots stay zero here and come
			' back as Nothing.
			If ReturnPeriod(retPer) > 0 Then
				For NumNodo = 1 To NumNodos
					For NumPasoIntensidad = 1 To NumIntensityPoints
						TempArrayAlmacen(NumPasoIntensidad) = TasaAnualGrid(NumNodo, NumPasoIntensidad)
						TempArrayIntensidad(NumPasoIntensidad) = System.Math.Log(TempOrdenadas.IntensityLevel(NumPasoIntensidad))
					Next
					' Interpolates log intensity against annual rate at the rate 1/T, so T=475
					' looks up a rate of about 0.0021.
					TempMapas(NumNodo, retPer, 1) = Interpolation.AInterpola(TempArrayIntensidad, TempArrayAlmacen, NumIntensityPoints, 1 / ReturnPeriod(retPer), indice)
				Next
			End If
		Next

		' The maps are stored as a one-scenario linear file with one intensity per return period
		' and one moment, then reopened so that GetIntensidad can sample them at every computation
		' cell; the fixed temp name is overwritten on each call.
		Dim nf As String = System.IO.Path.Combine(IO.Path.GetTempPath(), "temporal.ame")
		Dim LinHG As New AMELineal(NumReturnPeriod, 1, mvarHazardType, mvarRandomType, New MetadatosCAPRA.MetaDatosCAPRA())
		LinHG.OpenWrite(nf)
		Dim AddEsc As New EscenarioLineal(Xpos, Ypos, TempMapas, NumPuntosPorSeccion, 1, "Name")
		LinHG.AddScenario(AddEsc)
		LinHG.Close()

		Dim Ame_SH As New AMELineal()
		Ame_SH.OpenRead(nf)
		Dim Maps_SH(NumReturnPeriod) As ModGRN
		For retPer As Integer = 1 To NumReturnPeriod
			If ReturnPeriod(retPer) > 0 Then
				Maps_SH(retPer) = New ModGRN(Enumeraciones.TipoVariable.Real, ComputationGrid.Nlo, ComputationGrid.Nla, ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf, 1.0E+20, -1.0E+20)
				For Nx = 1 To ComputationGrid.Nlo
					For ny = 1 To ComputationGrid.Nla
						Dim pta As PointType = ComputationGrid.LongLat(Nx, ny)
						Dim valor As Double = Ame_SH.GetIntensidad(1, retPer, 1, pta, Nothing)
						' Cells that fall outside the linear geometry take Zini.
						If Double.IsNaN(valor) Then valor = Zini
						Maps_SH(retPer).SetZValue(Nx, ny, valor)
					Next
				Next
			Else
				Maps_SH(retPer) = Nothing

			End If
		Next
		Ame_SH.Close()
		Return Maps_SH
	End Function

	''' <summary>
	''' Loads the scenario if needed, draws it on a new white surface of width×height over the zoom
	''' box, and returns that bitmap.
	''' </summary>
	Public Overrides Function DrawPureBitMap(width As Integer, height As Integer, zoom As BoundingBox, numEscenario As Integer, numIntensity As Integer, numMoment As Integer, ce As ColorStructure) As System.Drawing.Bitmap
		If Not numEscenario = mvarCurrentScenarioNumber Then ReadScenario(numEscenario)

		' Make a GraficaWELTEZO that respect the zoom to draw the scenario
		Dim myGraph As New GraficaWELTEZO(zoom, width, height, Color.White, New System.Drawing.Font(FontFamily.GenericSansSerif, 8, FontStyle.Regular, GraphicsUnit.Point))
		mvarEscLin.DrawBitMap(myGraph, numIntensity, numMoment, ce)

		Return myGraph.BM
	End Function

	''' <summary>
	''' Same drawing as DrawPureBitMap, but onto a graph supplied by the caller.
	''' </summary>
	Public Overrides Sub DrawBitMap(ByRef grafWELTEZO As GraficaWELTEZO, numEscenario As Integer, numIntensity As Integer, numMoment As Integer, ce As ColorStructure)
		If Not numEscenario = mvarCurrentScenarioNumber Then ReadScenario(numEscenario)
		mvarEscLin.DrawBitMap(grafWELTEZO, numIntensity, numMoment, ce)
	End Sub

End Class
