' Stores scenarios of gridded intensities (EscenarioNormal) in one binary file; each record is a
' name string, a frequency double and NumIntensities×NumMoments grids, each grid with its own
' header and Nx×Ny cells of mvarVariableType. OpenWrite writes a provisional header, AddScenario
' appends records and widens the metadata bounds, and Close rewrites the header at position 0.
' OpenRead computes record pointers from the size of each record's first grid, then ReadScenario
' loads one scenario into mvarScenario, tracked by mvarCurrentScenarioNumber. Invalid scenario,
' intensity or moment numbers throw.
Imports WELTEZO.HazardGrid.EscenarioNormal
Imports WELTEZO.MetadatosCAPRA
Imports WELTEZO.RandomFunctions
Imports Crisis.Geometry
Imports WELTEZO.FileTypes
Imports Crisis.Graph2
Imports WELTEZO.FileTypes.Enumeraciones

Public Class AMENormal
	Inherits AMEGeneral
	Implements IAME, IHazardEntries

	Private mvarScenario As EscenarioNormal
	Private mvarFS As IO.FileStream
	Private mvarPointers() As Long
	''' <summary>
	''' Cell data type stored in the header; it sets the bytes per cell used when computing record
	''' lengths.
	''' </summary>
	Private mvarVariableType As TipoVariable

	Public Sub New()
		mvarHazardType = TipoAmenaza.Vacia
		mvarPointers = New Long() {}
		mvarScenario = New EscenarioNormal()
	End Sub

	''' <summary>
	''' Constructor for writing; the pointer array is sized from the scenario count, which is zero
	''' at this point, and OpenRead reallocates it.
	''' </summary>
	Public Sub New(newHazardType As TipoAmenaza, numInt As Integer, numMom As Integer, newRandomType As TipoDistribucion, newVariableType As TipoVariable, newMetadatos As MetadatosCAPRA.MetaDatosCAPRA)

		mvarHazardType = newHazardType
		mvarNumIntensities = numInt
		mvarNumMoments = numMom
		mvarNumScenarios = 0
		mvarRandomType = newRandomType
		mvarVariableType = newVariableType
		mvarMetaDatos = newMetadatos.SuperClon()
		mvarCurrentScenarioNumber = 0

		mvarScenario = New EscenarioNormal

		mvarPointers = New Long(NumScenarios + 1) {}
	End Sub

	''' <summary>
	''' The order must match ReadHead, with the variable type as Int32 written before the hazard
	''' type.
	''' </summary>
	Public Sub WriteHead(bw As IO.BinaryWriter) Implements IHazardEntries.WriteHead
		bw.Write(MyClassName)
		mvarMetaDatos.escribirBinario(bw)
		bw.Write(CInt(mvarVariableType))
		bw.Write(CShort(mvarHazardType))
		bw.Write(CInt(mvarRandomType))
		bw.Write(mvarNumIntensities)
		bw.Write(mvarNumScenarios)
		bw.Write(mvarNumMoments)
	End Sub

	Public Sub ReadHead(br As IO.BinaryReader) Implements IHazardEntries.ReadHead
		Dim VarString As String = br.ReadString
		If VarString <> MyClassName Then Throw New InvalidCastException("Reading AME of the wrong class: " & VarString)

		If Not mvarMetaDatos.leerBinario(br) Then Throw New InvalidCastException("Errors reading metadata " & VarString)

		mvarVariableType = CType(br.ReadInt32, TipoVariable)
		Dim variS As Int16
		variS = br.ReadInt16
		mvarHazardType = CType(variS, TipoAmenaza)
		Dim vari As Integer
		vari = br.ReadInt32
		mvarRandomType = CType(vari, TipoDistribucion)
		mvarNumIntensities = br.ReadInt32
		mvarNumScenarios = br.ReadInt32
		mvarNumMoments = br.ReadInt32
	End Sub

	''' <summary>
	''' Appends at the current stream position, between OpenWrite and Close, and widens the bounds
	''' over every intensity and moment grid of the scenario.
	''' </summary>
	Public Sub AddScenario(Esc As EscenarioNormal)
		Esc.Write(mvarFS)
		mvarNumScenarios = mvarNumScenarios + 1

		Dim newBB As New BoundingBox

		For nInt As Integer = 1 To Esc.NumIntensities
			For nMoment As Integer = 1 To Esc.NumMoments
				mvarMetaDatos.WestBound = Math.Min(mvarMetaDatos.WestBound, Esc.mvarGrids(nInt, nMoment).Xlo)
				mvarMetaDatos.EastBound = Math.Max(mvarMetaDatos.EastBound, Esc.mvarGrids(nInt, nMoment).Xhi)
				mvarMetaDatos.NorthBound = Math.Max(mvarMetaDatos.NorthBound, Esc.mvarGrids(nInt, nMoment).Yhi)
				mvarMetaDatos.SouthBound = Math.Min(mvarMetaDatos.SouthBound, Esc.mvarGrids(nInt, nMoment).Ylo)
			Next
		Next

	End Sub

	''' <summary>
	''' Returns name and frequency through ByRef, then computes the record length from the first
	''' grid's size, treating every grid in the record as that size; with a 20-byte prefix, a
	''' 60-byte grid header and 100×50 cells of 4 bytes, that is 20060 per grid, and 2×2 grids give
	''' 80260 bytes in total.
	''' </summary>
	Private Function GetLenghtNextScenario(ByRef nombre As String, ByRef frecuencia As Double) As Long
		Dim br As New IO.BinaryReader(mvarFS)
		' Set initial pointer to file position
		Dim theInicio As Long = mvarFS.Position
		Dim theName As String = br.ReadString
		Dim theFreq As Double = br.ReadDouble
		Dim theHeaderLenght As Long = mvarFS.Position - theInicio
		nombre = theName
		frecuencia = theFreq

		' Read GridHeader to get the lenght of the GridHeader
		Dim theGH As GridHeader = GridHeader.Read(mvarFS)
		' CLng makes the cell count multiply in Long, so large grids do not overflow Int32.
		Dim theHGLenght As Long = theGH.HeaderLength + CLng(theGH.Nx) * theGH.Ny * TamañoEnBytes(mvarVariableType)
		' Sum the reals grids of the different moments
		Return theHeaderLenght + Me.NumIntensities * Me.NumMoments * theHGLenght
	End Function

	Public Sub OpenWrite(fileName As String) Implements IHazardEntries.OpenWrite

		mvarFileName = fileName
		mvarFS = New IO.FileStream(fileName, IO.FileMode.Create, IO.FileAccess.Write)
		Dim bw As New IO.BinaryWriter(mvarFS)

		WriteHead(bw)
	End Sub

	Public ReadOnly Property VariableType As TipoVariable
		Get
			Return mvarVariableType
		End Get
	End Property

	Public Function OpenRead(Archivo As String) As Boolean Implements IAME.OpenRead
		If Not IO.File.Exists(Archivo) Then Return False

		mvarFileName = Archivo
		mvarFS = New IO.FileStream(Archivo, IO.FileMode.Open, IO.FileAccess.Read)
		Dim br As New IO.BinaryReader(mvarFS)
		Try
			ReadHead(br)
			mvarPointers = New Long(mvarNumScenarios + 1) {}
			mvarFrecuencias = New Double(mvarNumScenarios) {}
			mvarNombreEscenarios = New String(mvarNumScenarios) {}

			' Same plus-one pointer convention: each seek subtracts one to reach the record start.
			mvarPointers(1) = mvarFS.Position + 1
			For i = 1 To mvarNumScenarios
				mvarFS.Position = mvarPointers(i) - 1
				Dim theLenght As Long = GetLenghtNextScenario(mvarNombreEscenarios(i), mvarFrecuencias(i))
				mvarPointers(i + 1) = mvarPointers(i) + theLenght
			Next
			ReadScenario(1)
			Return True
		Catch
			'Barre perdido has been experimented here, so, we must prevent resources locked
			Close()
			' On failure Close has already released the file, and the caller gets False instead of
			' an exception.
			Return False
		End Try
	End Function

	Public ReadOnly Property CurrentScenario() As Object Implements IAME.CurrentScenario
		Get
			Return mvarScenario
		End Get
	End Property

	''' <summary>
	''' Rewrites the header only for a stream opened by OpenWrite, then resets the state and arrays
	''' so the object can be reopened.
	''' </summary>
	Public Sub Close() Implements IAME.Close
		If Not mvarFS Is Nothing Then
			If mvarFS.CanWrite Then
				' Write Header before closing to update values
				mvarFS.Position = 0
				Dim bw As New IO.BinaryWriter(mvarFS)
				WriteHead(bw)
			End If
			mvarFS.Close()
		End If

		mvarFileName = ""
		mvarCurrentScenarioNumber = 0
		mvarScenario.Close()
		mvarNombreEscenarios = New String(0) {}
		mvarFrecuencias = New Double(0) {}

		mvarPointers = New Long(0) {}

	End Sub

	Public Overrides Sub ReadScenario(NumScenario As Integer) Implements IAME.ReadScenario
		' Read scenar into a local structure
		If NumScenario = mvarCurrentScenarioNumber Then Return
		' Unlike a silent return, an out-of-range number raises IndexOutOfRangeException.
		If NumScenario < 1 Or NumScenario > mvarNumScenarios Then Throw New IndexOutOfRangeException("An attempt has been made to read an unexistent scenario, number " & CStr(NumScenario))

		mvarFS.Position = mvarPointers(NumScenario) - 1
		mvarScenario.Read(mvarFS, mvarVariableType, mvarNumIntensities, mvarNumMoments)

		mvarCurrentScenarioNumber = NumScenario
	End Sub

	Public Overrides Function GetOnlyScenarioGridHeader(numScenario As Integer) As GridHeader Implements IAME.GetOnlyScenarioGridHeader
		' For any other scenario it seeks to the record, skips the name and frequency, and reads
		' only the first grid header.
		If numScenario = mvarCurrentScenarioNumber Then Return Me(1, 1)

		' Se posiciona en el inicio del registro requerido y lee el encabezado

		mvarFS.Position = mvarPointers(numScenario) - 1
		Dim theBR As New IO.BinaryReader(mvarFS)
		Dim theNombre As String = theBR.ReadString
		Dim theFrec As Double = theBR.ReadDouble
		Dim result As GridHeader = GridHeader.Read(mvarFS)
		Return result
	End Function

	Default Public Overrides ReadOnly Property CurrentScenarioGridHeader(NumIntensity As Integer, NumMoment As Integer) As GridHeader
		Get
			Return mvarScenario.mvarGrids(NumIntensity, NumMoment).MyGridHeader
		End Get
	End Property

	''' <summary>
	''' Invalid indexes throw, a point outside the grid returns NaN, and otherwise the value is
	''' interpolated by inverse distance weighting.
	''' </summary>
	Public Overrides Function GetIntensidad(NumScenario As Integer, NumInt As Integer, NumMoment As Integer, Posicion As PointType, Argumentos() As Double) As Double

		If NumScenario <= 0 Or NumScenario > mvarNumScenarios Then Throw New IndexOutOfRangeException("At attempt has been made to compute for an unexistant escenario, number=" & CStr(NumScenario))
		If NumInt <= 0 Or NumInt > NumIntensities Then Throw New IndexOutOfRangeException("At attempt has been made to compute for an unexistant intensity, number=" & CStr(NumInt))
		If NumMoment <= 0 Or NumMoment > NumMoments Then Throw New IndexOutOfRangeException("At attempt has been made to compute for an unexistant moment, number=" & CStr(NumMoment))

		If Not (NumScenario = mvarCurrentScenarioNumber) Then ReadScenario(NumScenario)
		If Not Me(NumInt, NumMoment).InsideGrid(Posicion) Then Return Double.NaN

		Return mvarScenario.mvarGrids(NumInt, NumMoment).GetZValue(Posicion, TipoInterpolacion.InverseWeighting)
	End Function

	Public Overrides Sub GetIntensityGrid(ByRef Grid(,) As Double, numScenario As Integer, numIntensity As Integer, numMoment As Integer)
		If numScenario <> mvarCurrentScenarioNumber Then ReadScenario(numScenario)

		Dim theMyGH As GridHeader = mvarScenario.mvarGrids(numIntensity, numMoment).MyGridHeader
		' ReDim gives bounds 0..Nx and 0..Ny; only indexes from 1 are filled, so row and column 0
		' stay zero.
		ReDim Grid(theMyGH.Nx, theMyGH.Ny)

		For ix = 1 To theMyGH.Nx
			For iy = 1 To theMyGH.Ny
				Grid(ix, iy) = mvarScenario.mvarGrids(numIntensity, numMoment).GetZ(ix, iy)
			Next
		Next
	End Sub

End Class
