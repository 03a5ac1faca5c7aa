#Disable Warning SA1204 ' Elementos estáticos en primer lugar
''' <summary>
''' Looks up postal codes in fixed-size binary tables, one reader per file. State, counters and
''' result are kept in fields, so one instance must not run two lookups at once.
''' </summary>
Public Class claseLocaliza
#Enable Warning SA1204 ' Elementos estáticos en primer lugar
	''' <summary>
	''' Column J holds, per state I: 0 lowest postal code, 1 highest, 2 record count, 3 byte offset
	''' of the first record. The header is 32 states × 4 Int32 = 512 bytes.
	''' </summary>
	Dim EstadoBASE(3, 31) As Integer   'Arreglo Con información de Colonia con primera y Ultima Posicion PorEstado
	Dim EstadoMun(3, 31) As Integer   'Arreglo Con información de Municipios con primera y Ultima Posicion PorEstado

	Dim EstadoBASEPL(3, 31) As Integer   'Arreglo Con información de Colonia con primera y Ultima Posicion PorEstado
	Dim EstadoBASEPL_x(3, 31) As Integer   'Arreglo Con información de Colonia con primera y Ultima Posicion PorEstado
	Dim EstadoMunPL(3, 31) As Integer   'Arreglo Con información de Municipios con primera y Ultima Posicion PorEstado
	Dim EstadoMunPL_x(3, 31) As Integer   'Arreglo Con información de Municipios con primera y Ultima Posicion PorEstado

	''' <summary>
	''' Same four columns as EstadoBASE for 16 ranges, read from a 256-byte header.
	''' </summary>
	Dim DelegacionDF(3, 15) As Integer    'Arreglo Con información de DFistrito Federal con primera y Ultima Posicion PorDfectural
	Dim ERNLOCGRALBASE As Integer
	Dim ERNLOCGRALMun As Integer
	Dim ERNLOCGRALBASEPL As Integer
	Dim ERNLOCGRALMunPL As Integer
	Dim ERNLOCDF As Integer

	''' <summary>
	''' Reused by every lookup. Each seek is absolute, so values left from an earlier call do no
	''' harm.
	''' </summary>
	Dim NumBytes, EXTRA, LimSup, LimInf As Long

	Dim Loc As ResLocaliza
	Dim VerPL As VerLocaliza

	Dim Nombre As String = ""
	''' <summary>
	''' Record = Int16 + Int16 + 40 name bytes + Int32 min + Int32 max + 3 Single + 2 Byte = 66.
	''' Record N starts at (N-1)*66 + offset; with offset 512, record 3 starts at 644.
	''' </summary>
	Const TamReng As Long = 66

    Dim fs1 As System.IO.FileStream
	Dim fs2 As System.IO.FileStream
	Dim fs3 As System.IO.FileStream
	Dim fs4 As System.IO.FileStream
	Dim fs5 As System.IO.FileStream
	Dim br1 As System.IO.BinaryReader
	Dim br2 As System.IO.BinaryReader
	Dim br3 As System.IO.BinaryReader
	Dim br4 As System.IO.BinaryReader
	Dim br5 As System.IO.BinaryReader

	Public Sub IniciaLocaliza()
        fs1 = New System.IO.FileStream(IO.Path.Combine(systemPath, "System", "ERNLOCGRAL.geo"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
		br1 = New System.IO.BinaryReader(fs1, System.Text.Encoding.UTF8)
		Dim I, J As Integer
		For I = 0 To 31
			For J = 0 To 3
				EstadoBASE(J, I) = br1.ReadInt32
			Next
		Next
        fs2 = New System.IO.FileStream(IO.Path.Combine(systemPath, "System", "ERNLOCMUN.geo"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
		br2 = New System.IO.BinaryReader(fs2)
		For I = 0 To 31
			For J = 0 To 3
				EstadoMun(J, I) = br2.ReadInt32
			Next
		Next

        fs3 = New System.IO.FileStream(IO.Path.Combine(systemPath, "System", "ERNLOCDF.geo"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
		br3 = New System.IO.BinaryReader(fs3)
		For I = 0 To 15
			For J = 0 To 3
				DelegacionDF(J, I) = br3.ReadInt32
			Next
		Next

        fs4 = New System.IO.FileStream(IO.Path.Combine(systemPath, "System", "ERNLOCGRALPL.geo"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
		br4 = New System.IO.BinaryReader(fs4)
		For I = 0 To 31
			For J = 0 To 3
				EstadoBASEPL(J, I) = br4.ReadInt32
			Next
		Next
        fs5 = New System.IO.FileStream(IO.Path.Combine(systemPath, "System", "ERNLOCMUNPL.geo"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
		br5 = New System.IO.BinaryReader(fs5)
		For I = 0 To 31
			For J = 0 To 3
				EstadoMunPL(J, I) = br5.ReadInt32
			Next
		Next

	End Sub
	Public Sub CierraLocaliza()

		br1.Close()
		fs1.Close()
		br2.Close()
		fs2.Close()
		br3.Close()
		fs3.Close()
		br4.Close()
		fs4.Close()
		br5.Close()
		fs5.Close()
	End Sub

	Public Function Localiza(ByVal CodigoPostal As Integer) As ResLocaliza

		Loc.CodigoPostal = CodigoPostal
		' LocalizaEstadoMunicipio must already have set VerPL. NumEstado 0 makes the index -1 and
		' throws.
		Loc.NumEstado = VerPL.NumEstado  'OJOOOO

		' Codes outside the state's min/max skip the scan and go to the municipality table.
		If CodigoPostal < EstadoBASE(0, Loc.NumEstado - 1) Or CodigoPostal > EstadoBASE(1, Loc.NumEstado - 1) Then
			BaseMunicipios(Loc)
			Return Loc
		End If

		EXTRA = EstadoBASE(3, Loc.NumEstado - 1)
		LimSup = EstadoBASE(2, Loc.NumEstado - 1)
		' Linear scan in file order. The first record whose range contains the code wins.
		For LimInf = 1 To LimSup
			'Detecta si códio Postal es Mayor
			NumBytes = +((LimInf - 1) * TamReng + EXTRA)
			' Offset 44 = 2+2+40, past the keys and name. Only the code range is read to test; the
			' full record is read after seeking back.
			br1.BaseStream.Seek(NumBytes + 44, IO.SeekOrigin.Begin)
			Loc.lCPColoniaMin = br1.ReadInt32
			Loc.lCPColoniaMax = br1.ReadInt32

			If CodigoPostal <= Loc.lCPColoniaMax And CodigoPostal >= Loc.lCPColoniaMin Then
				br1.BaseStream.Seek(NumBytes, IO.SeekOrigin.Begin)
				Loc.ClaveEstado = br1.ReadInt16
				Loc.ClaveMunicipio = br1.ReadInt16
				Dim A() As Char = br1.ReadChars(40)
				Nombre = New String(A)
				Loc.lCPColoniaMin = br1.ReadInt32
				Loc.lCPColoniaMax = br1.ReadInt32
				Loc.Longitud = br1.ReadSingle
				Loc.Latitud = br1.ReadSingle
				Loc.Altitud = br1.ReadSingle
				Loc.FacExpo = br1.ReadByte
				Loc.FacRugo = br1.ReadByte

				Return Loc
			End If
		Next

		' No record matched, so fall back to the municipality table.
		BaseMunicipios(Loc)
		Return Loc
	End Function

	Private Sub BaseMunicipios(ByRef Loc As ResLocaliza)
		Dim ClavesPHP(3, 31) As Integer

		' ClaveMunicipio = 0 is the not-found marker. Other fields keep what the last scanned
		' record or an earlier call left.
		If Loc.CodigoPostal < EstadoMun(0, (Loc.NumEstado - 1)) Or Loc.CodigoPostal > EstadoMun(1, (Loc.NumEstado - 1)) Then
			'no se encontro el código postal
			Loc.ClaveMunicipio = 0
			Exit Sub
		Else
			EXTRA = EstadoMun(3, (Loc.NumEstado - 1))
			LimSup = EstadoMun(2, (Loc.NumEstado - 1))
			For LimInf = 1 To LimSup
				'Detecta si código Postal es Mayor ó igual al inicio
				NumBytes = +((LimInf - 1) * TamReng + EXTRA)
				br2.BaseStream.Seek(NumBytes + 44, IO.SeekOrigin.Begin)
				Loc.lCPColoniaMin = br2.ReadInt32
				Loc.lCPColoniaMax = br2.ReadInt32

				If (Loc.CodigoPostal <= Loc.lCPColoniaMax) And (Loc.CodigoPostal >= Loc.lCPColoniaMin) Then
					br2.BaseStream.Seek(NumBytes, IO.SeekOrigin.Begin)
					Loc.ClaveEstado = br2.ReadInt16
					Loc.ClaveMunicipio = br2.ReadInt16
					Nombre = New String(br2.ReadChars(40))
					Loc.lCPColoniaMin = br2.ReadInt32
					Loc.lCPColoniaMax = br2.ReadInt32
					Loc.Longitud = br2.ReadSingle
					Loc.Latitud = br2.ReadSingle
					Loc.Altitud = br2.ReadSingle
					Loc.FacExpo = br2.ReadByte
					Loc.FacRugo = br2.ReadByte
					' Compares the state stored in the record with the one derived from the code.
					' A mismatch is only logged; the record is still used.
					If Loc.NumEstado <> Loc.ClaveEstado Then
                        Console.WriteLine(My.Resources.Multilenguaje.ErroDeAsignacionDeEstado)
					End If
					Exit Sub
				End If
			Next

			Loc.ClaveMunicipio = 0
			Exit Sub
		End If

	End Sub

	Public Function BaseDF(ByVal CodigoPostal As Integer) As ResLocaliza
		Loc.CodigoPostal = CodigoPostal
		'detecta a cual rango pertenece
		For I = 1 To 16
			' Ranges are tried in order. If a range holds the code but none of its records does,
			' the next range is still tried.
			If Loc.CodigoPostal >= DelegacionDF(0, I - 1) And Loc.CodigoPostal <= DelegacionDF(1, I - 1) Then
				EXTRA = DelegacionDF(3, I - 1)
				LimSup = DelegacionDF(2, I - 1)
				For LimInf = 1 To LimSup
					NumBytes = +((LimInf - 1) * TamReng + EXTRA)
					fs3.Position = NumBytes + 44
					Loc.lCPColoniaMin = br3.ReadInt32
					Loc.lCPColoniaMax = br3.ReadInt32
					If (Loc.CodigoPostal <= Loc.lCPColoniaMax) And (Loc.CodigoPostal >= Loc.lCPColoniaMin) Then
						fs3.Position = NumBytes
						Loc.ClaveEstado = br3.ReadInt16
						Loc.ClaveMunicipio = br3.ReadInt16
						Nombre = New String(br3.ReadChars(40))
						Loc.lCPColoniaMin = br3.ReadInt32
						Loc.lCPColoniaMax = br3.ReadInt32
						Loc.Longitud = br3.ReadSingle
						Loc.Latitud = br3.ReadSingle
						Loc.Altitud = br3.ReadSingle
						Loc.FacExpo = br3.ReadByte
						Loc.FacRugo = br3.ReadByte

						Return Loc
					End If

				Next
			End If
		Next
		Loc.ClaveMunicipio = 0
	End Function

	'****************LOCALIZA
	'**************PRIMERA LINEA**********
	Public Function LocalizaPrimeraLinea(ByVal CodigoPostal As Integer) As ResLocaliza

		Loc.CodigoPostal = CodigoPostal
		Loc.NumEstado = VerPL.NumEstado  'OJOOOO***************************

		'Primera Linea.-Aqui se tiene que buscar el rango de EstadoBASEPL(Estado)
		'Asignaremos los valores de NumBytes y  fs4

		'EN LA VERSION ARREGLOS DEBERA INTERVENIR POR QUE NO TODOS LOS ESTADOS
		'TIENEN DATOS EN PL
		If CodigoPostal < EstadoBASEPL(0, (Loc.NumEstado - 1)) Or CodigoPostal > EstadoBASEPL(1, (Loc.NumEstado - 1)) Then
			'no se encontro en el Estado BASE PL buscamos en la Base General
			BaseMunicipiosPrimeraLinea(Loc)
			Return Loc
		End If

		EXTRA = EstadoBASEPL(3, (Loc.NumEstado - 1))
		LimSup = EstadoBASEPL(2, (Loc.NumEstado - 1))
		For LimInf = 1 To LimSup
			'Detecta si se encuentra en el estado que se quiere buscar
			NumBytes = +((LimInf - 1) * TamReng + EXTRA)
			fs4.Position = NumBytes + 44
			Loc.lCPColoniaMin = br4.ReadInt32
			Loc.lCPColoniaMax = br4.ReadInt32
			If (CodigoPostal <= Loc.lCPColoniaMax) And (CodigoPostal >= Loc.lCPColoniaMin) Then
				'encontro el CP
				fs4.Position = NumBytes
				Loc.ClaveEstado = br4.ReadInt16
				Loc.ClaveMunicipio = br4.ReadInt16
				Nombre = New String(br4.ReadChars(40))
				Loc.lCPColoniaMin = br4.ReadInt32
				Loc.lCPColoniaMax = br4.ReadInt32
				Loc.Longitud = br4.ReadSingle
				Loc.Latitud = br4.ReadSingle
				Loc.Altitud = br4.ReadSingle
				Loc.FacExpo = br4.ReadByte
				Loc.FacRugo = br4.ReadByte

				Return Loc
			End If
		Next

		'Si no Lo encuentra buscara en la base de todo Mexico
		BaseMunicipiosPrimeraLinea(Loc)

		Return Loc
	End Function

	Private Sub BaseMunicipiosPrimeraLinea(ByRef Loc As ResLocaliza)
		Dim ClavesPHP(3, 31) As Integer

		If Loc.CodigoPostal < EstadoMunPL(0, (Loc.NumEstado - 1)) Or Loc.CodigoPostal > EstadoMunPL(1, (Loc.NumEstado - 1)) Then
			'no se encontro el código postal en el arreglo EstadoMunPL
			Loc.ClaveMunicipio = 0
			Exit Sub
		Else
			'PARTE LA NUEVA***************************
			EXTRA = EstadoMunPL(3, (Loc.NumEstado - 1))
			LimSup = EstadoMunPL(2, (Loc.NumEstado - 1))
			For LimInf = 1 To LimSup
				'Detecta si CP es mayor / menor  o igual que
				NumBytes = +((LimInf - 1) * TamReng + EXTRA)
				fs5.Position = NumBytes + 44

				Loc.lCPColoniaMin = br5.ReadInt32
				Loc.lCPColoniaMax = br5.ReadInt32
				If Loc.CodigoPostal <= Loc.lCPColoniaMax And Loc.CodigoPostal >= Loc.lCPColoniaMin Then
					fs5.Position = NumBytes
					Loc.ClaveEstado = br5.ReadInt16
					Loc.ClaveMunicipio = br5.ReadInt16
                    Nombre = New String(br5.ReadChars(40))
                    Loc.lCPColoniaMin = br5.ReadInt32
					Loc.lCPColoniaMax = br5.ReadInt32
					Loc.Longitud = br5.ReadSingle
					Loc.Latitud = br5.ReadSingle
					Loc.Altitud = br5.ReadSingle
					Loc.FacExpo = br5.ReadByte
					Loc.FacRugo = br5.ReadByte

					Exit Sub
				End If
			Next
			Loc.ClaveMunicipio = 0
			Exit Sub
		End If
	End Sub

	Public Function LocalizaEstadoMunicipio(ByVal CodigoPostal As Integer) As VerLocaliza

		Loc.CodigoPostal = CodigoPostal
		' For codes outside 20000–99999 nothing is assigned, so VerPL keeps the previous call's
		' values.
		If CodigoPostal < 20000 Or CodigoPostal > 99999 Then
			'error
		Else
			VerPL.PLEstado = False
			' Cases are tested top-down, so each one covers from the previous bound up to its own.
			' Example: 22500 gives state 2 with PLEstado True.
			Select Case CodigoPostal
				Case Is < 21000
					VerPL.NumEstado = 1
				Case Is < 23000
					VerPL.NumEstado = 2
					VerPL.PLEstado = True
				Case Is < 24000
					VerPL.NumEstado = 3
					VerPL.PLEstado = True
				Case Is < 25000
					VerPL.NumEstado = 4
					VerPL.PLEstado = True
				Case Is < 28000
					VerPL.NumEstado = 5
				Case Is < 29000
					VerPL.NumEstado = 6
					VerPL.PLEstado = True
				Case Is < 31000
					VerPL.NumEstado = 7
					VerPL.PLEstado = True
				Case Is < 34000
					VerPL.NumEstado = 8
				Case Is < 36000
					' No range yields 9, so row index 8 of the per-state tables is never reached
					' here.
					VerPL.NumEstado = 10
				Case Is < 39000
					VerPL.NumEstado = 11
				Case Is < 42000
					VerPL.NumEstado = 12
					VerPL.PLEstado = True
				Case Is < 44000
					VerPL.NumEstado = 13
				Case Is < 50000
					VerPL.NumEstado = 14
					VerPL.PLEstado = True
				Case Is < 58000
					VerPL.NumEstado = 15
				Case Is < 62000
					VerPL.NumEstado = 16
					VerPL.PLEstado = True
				Case Is < 63000
					VerPL.NumEstado = 17
				Case Is < 64000
					VerPL.NumEstado = 18
					VerPL.PLEstado = True
				Case Is < 68000
					VerPL.NumEstado = 19
				Case Is < 72000
					VerPL.NumEstado = 20
					VerPL.PLEstado = True
				Case Is < 76000
					VerPL.NumEstado = 21
				Case Is < 77000
					VerPL.NumEstado = 22
				Case Is < 78000
					VerPL.NumEstado = 23
					VerPL.PLEstado = True
				Case Is < 80000
					VerPL.NumEstado = 24
				Case Is < 83000
					VerPL.NumEstado = 25
					VerPL.PLEstado = True
				Case Is < 86000
					VerPL.NumEstado = 26
					VerPL.PLEstado = True
				Case Is < 87000
					VerPL.NumEstado = 27
					VerPL.PLEstado = True
				Case Is < 90000
					VerPL.NumEstado = 28
					VerPL.PLEstado = True
				Case Is < 91000
					VerPL.NumEstado = 29
				Case Is < 97000
					VerPL.NumEstado = 30
					VerPL.PLEstado = True
				Case Is < 98000
					VerPL.NumEstado = 31
					VerPL.PLEstado = True
				Case Is < 100000
					VerPL.NumEstado = 32
			End Select
			LocalizaEstadoMunicipio = VerPL
		End If
	End Function

	Dim polygonList As List(Of RugosidadPolygons)
	''' <summary>
	''' NV is the vertex count. Points sit at indexes 1..NV; element 0 is allocated but never
	''' filled.
	''' </summary>
	Private Structure RugosidadPolygons
		Dim NV As Integer
		Dim polygon() As PointLoc
	End Structure
#Disable Warning IDE0044 ' Agregar modificador 'readonly'
	Dim fsPX As System.IO.FileStream
#Enable Warning IDE0044 ' Agregar modificador 'readonly'
#Disable Warning IDE0044 ' Agregar modificador 'readonly'
	Dim brPX As System.IO.BinaryReader
#Enable Warning IDE0044 ' Agregar modificador 'readonly'
    ''' <summary>
    ''' Reopens and rescans the polygon file on every call. The _V2 path reads it once into
    ''' polygonList.
    ''' </summary>
    Public Function AsignaRugosidad(ByVal LongP As Single, ByVal LatP As Single) As Byte
        ' Asigna la Rugosidad de Acuerdo a un punto y un Poligono

        Dim OnPoli As Boolean
        Dim nxa As Integer
        Dim PointLoc() As PointLoc
        Dim NX As Integer
        Dim I As Integer
        ' Creamos Stream para leer base de poligonos para asignar Rugosidad a un punto
        Dim fsP As New System.IO.FileStream(IO.Path.Combine(systemPath, "System", "ERNPOLFR.GRN"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)

        ' Creamos Reader para poder leer de una manera matener el
        ' orden de bajos y altos dentro del archivo
        Dim brP As New System.IO.BinaryReader(fsP)

        ' obtiene el numero de poligonos almacenados
        Dim Template As Integer = brP.ReadInt32()

        Try

            ' Iniciamos la busqueda del poligono al que pertenece
            ' el punto dado
            For I = 1 To Template

                ' obtendremos el numero de vertices que tiene este poligono
                NX = brP.ReadInt32

                ' dimensiona el arreglo para almacenar los puntos del poligono

                Array.Resize(PointLoc, NX + 1)

                Try

                    ' carga todos los puntos del poligono
                    For nxa = 1 To NX
                        PointLoc(nxa).X = brP.ReadSingle
                        PointLoc(nxa).Y = brP.ReadSingle
                    Next
                Catch ex As Exception

                End Try

                ' verificamos si el punto pertenece al poligono
                OnPoli = InsidePoligono(PointLoc, NX, LongP, LatP)
                If OnPoli Then
                    ' 4 means the point lies inside some polygon. The scan stops at the first one
                    ' found.
                    AsignaRugosidad = 4
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try

        ' cierra el archvio de poligonos
        brP.Close()
        fsP.Close()

        ' 3 when no polygon contains the point, including when the file holds zero polygons.
        If Not OnPoli Then AsignaRugosidad = 3

    End Function
#Disable Warning SA1642 ' Los comentarios del documento de encabezado del constructor deben seguir el formato estándar.
	''' <summary>
#Enable Warning SA1642 ' Los comentarios del documento de encabezado del constructor deben seguir el formato estándar.
	''' ABRE EL ARCHIVO DE POLYGONOS DE RUGOSIDAD
#Disable Warning SA1642 ' Los comentarios del documento de encabezado del constructor deben seguir el formato estándar.
	''' </summary>
#Enable Warning SA1642 ' Los comentarios del documento de encabezado del constructor deben seguir el formato estándar.
	''' <summary>
	''' Must run before CargaPoligonosRugosidad_V2, which reads from this reader and fills this
	''' list.
	''' </summary>
	Public Sub InicializaRugosidad()
		fsPX = New System.IO.FileStream(IO.Path.Combine(systemPath, "System", "ERNPOLFR.GRN"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
		brPX = New System.IO.BinaryReader(fsPX)
		polygonList = New List(Of RugosidadPolygons)
	End Sub
#Disable Warning SA1642 ' Los comentarios del documento de encabezado del constructor deben seguir el formato estándar.
	''' <summary>
#Enable Warning SA1642 ' Los comentarios del documento de encabezado del constructor deben seguir el formato estándar.
	''' Cierra los polygonos de RUGOSIDAD
#Disable Warning SA1642 ' Los comentarios del documento de encabezado del constructor deben seguir el formato estándar.
	''' </summary>
#Enable Warning SA1642 ' Los comentarios del documento de encabezado del constructor deben seguir el formato estándar.
	''' <summary>
	''' Can run as soon as the polygons are loaded; AsignaRugosidad_V2 uses only the in-memory list.
	''' </summary>
	Public Sub CierraRugosidad()
		brPX.Close()
		fsPX.Close()
	End Sub
#Disable Warning SA1642 ' Los comentarios del documento de encabezado del constructor deben seguir el formato estándar.
	''' <summary>
#Enable Warning SA1642 ' Los comentarios del documento de encabezado del constructor deben seguir el formato estándar.
	''' Carga en BUFFER todos los poligonos de rugosidad
#Disable Warning SA1642 ' Los comentarios del documento de encabezado del constructor deben seguir el formato estándar.
	''' </summary>
#Enable Warning SA1642 ' Los comentarios del documento de encabezado del constructor deben seguir el formato estándar.
	''' <summary>
	''' Reads from the reader's current position, so it expects to run once, right after
	''' InicializaRugosidad.
	''' </summary>
	Public Sub CargaPoligonosRugosidad_V2()
		Dim nxa As Integer
		Dim I As Integer
		Dim Template As Integer = brPX.ReadInt32()
		Dim PointLoc() As PointLoc

		Dim NX As Integer

		Try

			For I = 1 To Template
				'obtiene el numero de vertices del poligono
				NX = brPX.ReadInt32

				' ReDim without Preserve makes a new array on each pass. Each list entry keeps a
				' reference to its own array; reusing one buffer would leave every entry with the
				' last polygon's points.
				ReDim PointLoc(NX)

				Try
					For nxa = 1 To NX
						PointLoc(nxa).X = brPX.ReadSingle
						PointLoc(nxa).Y = brPX.ReadSingle
					Next
				Catch ex As Exception

				End Try
				Dim TEMP As New RugosidadPolygons
				TEMP.NV = NX
				TEMP.polygon = PointLoc
				polygonList.Add(TEMP)
			Next
		Catch ex As Exception

		End Try

	End Sub
	''' <summary>
	''' Tests the preloaded polygons in list order and returns 4 on the first hit. An empty list
	''' returns 3.
	''' </summary>
	Public Function AsignaRugosidad_V2(ByVal LongP As Single, ByVal LatP As Single) As Byte
		' Asigna la Rugosidad de Acuerdo a un punto y un Poligono

		Dim OnPoli As Boolean
		For Each ET In polygonList

			'verificamos si el punto pertenece al poligono
			OnPoli = InsidePoligono(ET.polygon, ET.NV, LongP, LatP)
			If OnPoli = True Then
				AsignaRugosidad_V2 = 4
				Exit For
			End If

		Next

		If OnPoli = False Then AsignaRugosidad_V2 = 3

	End Function

End Class
