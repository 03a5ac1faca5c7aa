''' <summary>
''' Reads elevation data laid out as a coarse grid whose cells each point to a finer binary grid
''' file, and answers altitude queries at x,y points. IniciaTopo must run first: it reads a text
''' index holding the coarse grid bounds and a list of grid file names, then stores each listed
''' file's header and path in MT_Mallas. SacaAltitud maps a point to its coarse cell, uses that
''' cell's header to locate the four surrounding values in its file, and returns either their
''' bilinear blend or the nearest one. Each query opens and reads the file again; only headers and
''' paths are kept in memory.
''' </summary>
Module modTopo
    ''' <summary>
    ''' Header in the order the binary grid files store it: four ID bytes, two Int16 counts and six
    ''' doubles, 56 bytes in all.
    ''' </summary>
    Public Structure Head_Surfer
        'Cabeza de lee de tipo Surfer
        Dim ID1 As Byte
        Dim ID2 As Byte    'Proposito: identificarlo
        Dim ID3 As Byte
        Dim ID4 As Byte
        Dim Nx As Short    'No. de columnas (renglones)
        Dim Ny As Short    'No. de renglones (columnas)
        Dim Xlo As Double  'Coordenada X minima
        Dim Xhi As Double  'Coordenada X maxima
        Dim Ylo As Double  'Coordenada Y minima
        Dim Yhi As Double  'Coordenada Y maxima
        Dim Zlo As Double  'Valor Z minimo
        Dim Zhi As Double  'Valor Z maximo
        Public Sub LimpiaCabeza()
            ID1 = 0
            ID2 = 0
            ID3 = 0
            ID4 = 0
            Nx = 0
            Ny = 0
            Xlo = 0.0#
            Xhi = 0.0#
            Ylo = 0.0#
            Yhi = 0.0#
            Zlo = 0.0#
            Zhi = 0.0#
        End Sub
    End Structure

    Public Structure Tipo_MALLA
        'Funciona para todo tipo de tipo_Malla
        Dim Cabeza As Head_Surfer
        ''' <summary>
        ''' Grid spacing; the coarse grid divides its span by Nx, while fine grids divide by Nx - 1
        ''' because their values sit on nodes.
        ''' </summary>
        Dim Dx As Double
        Dim Dy As Double
        Dim Archivo As String
    End Structure

    Public Structure Mapa_Topo
        'Rutina para leer el mapa de topografia
        Dim MT_Narch As Integer 'No. de archivos con datos de 1 bit (opcional)
        ''' <summary>
        ''' Width of one stored value: 1 selects unsigned bytes, and any other value is read as
        ''' 2-byte Int16.
        ''' </summary>
        Dim NoBytesDato As Short 'Número de bytes que mide la información
        Dim MT_Malla_General As Tipo_MALLA 'Sólo de 1 bit (opcional)
        ''' <summary>
        ''' Sized 0..MT_Narch by ReDim; slot 0 is left empty so coarse cell number n maps directly
        ''' to slot n.
        ''' </summary>
        Dim MT_Mallas() As Tipo_MALLA 'Cabeza, Dx, Dy... 1=1 bit, 2=16 bits
        Public Sub IniciaTopo(Arch As String, Nbytes As Short)
            'Rutina que sirve para leer el mapa de topografía
            Dim Nar As IO.FileStream
            Dim Rnar As IO.StreamReader
            Dim sb1 As String
            Dim dir As String
            Dim Arch2 As String


            Dim a1, a2 As String

            ' Listed grid file names are resolved relative to the folder that holds the index
            ' file.
            dir = IO.Directory.GetParent(Arch).FullName
            '
            '--------- Leemos el mapa de Topografía -------
            sb1 = ""
            NoBytesDato = Nbytes
            Nar = New IO.FileStream(Arch, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Rnar = New IO.StreamReader(Nar)
            MT_Narch = Convert.ToInt32(Rnar.ReadLine.Trim)
            ReDim MT_Mallas(MT_Narch)
            a1 = Rnar.ReadLine
            a2 = Rnar.ReadLine
            With MT_Malla_General
                .Cabeza.Xlo = Convert.ToDouble(a1.Split(","c)(0))
                .Cabeza.Xhi = Convert.ToDouble(a1.Split(","c)(1))
                .Cabeza.Nx = Convert.ToInt32(a1.Split(","c)(2))
                .Cabeza.Ylo = Convert.ToDouble(a2.Split(","c)(0))
                .Cabeza.Yhi = Convert.ToDouble(a2.Split(","c)(1))
                .Cabeza.Ny = Convert.ToInt32(a2.Split(","c)(2))
                ' Cell-based spacing: Xlo 0, Xhi 10 and Nx 5 give Dx 2, so each coarse cell covers
                ' 2 units.
                .Dx = (.Cabeza.Xhi - .Cabeza.Xlo) / .Cabeza.Nx '---- Tamaño de pixel
                .Dy = (.Cabeza.Yhi - .Cabeza.Ylo) / .Cabeza.Ny
                .Archivo = Arch
            End With
            For i = 1 To MT_Narch
                ' The i-th listed name fills slot i, which SacaAltitud treats as coarse cell i
                ' counted row by row from the lowest X and Y, so the list must follow that order.
                sb1 = Rnar.ReadLine.Replace("""", "")
                Arch2 = IO.Path.Combine(dir, sb1)
                ' A name whose file does not exist is skipped and its slot keeps default values.
                If IO.File.Exists(Arch2) Then
                    Dim Farch As IO.FileStream
                    Dim a As IO.BinaryReader
                    Dim i1, i2, i3, i4 As Byte
                    Dim t1, t2 As Short
                    Dim X1, X2, Y1, Y2, Z1, Z2 As Double
                    Farch = New IO.FileStream(Arch2, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    a = New IO.BinaryReader(Farch)
                    ' Header fields are read little-endian in the same order as Head_Surfer
                    ' declares them.
                    i1 = a.ReadByte
                    i2 = a.ReadByte
                    i3 = a.ReadByte
                    i4 = a.ReadByte
                    t1 = a.ReadInt16
                    t2 = a.ReadInt16
                    X1 = a.ReadDouble
                    X2 = a.ReadDouble
                    Y1 = a.ReadDouble
                    Y2 = a.ReadDouble
                    Z1 = a.ReadDouble
                    Z2 = a.ReadDouble
                    With MT_Mallas(i)
                        With .Cabeza
                            .ID1 = i1
                            .ID2 = i2
                            .ID3 = i3
                            .ID4 = i4
                            .Nx = t1
                            .Ny = t2
                            .Xlo = X1
                            .Xhi = X2
                            .Ylo = Y1
                            .Yhi = Y2
                            .Zlo = Z1
                            .Zhi = Z2
                        End With
                        ' Node-based spacing: Nx 11 nodes over 0..10 gives Dx 1, with the last
                        ' node exactly at Xhi.
                        .Dx = (.Cabeza.Xhi - .Cabeza.Xlo) / (.Cabeza.Nx - 1) '---- Tamaño de pixel
                        .Dy = (.Cabeza.Yhi - .Cabeza.Ylo) / (.Cabeza.Ny - 1)
                        .Archivo = Arch2
                    End With
                    a.Close()
                    Farch.Close()
                End If
            Next i
            Rnar.Close()
            Nar.Close()

        End Sub
        '
        Public Function SacaAltitud(x As Double, y As Double, Interpola As Boolean) As Single
            '
            Dim jx As Integer
            Dim jy As Integer
            Dim ncel As Integer
            Dim xi As Double
            Dim yj As Double
            Dim uxi As Double
            Dim uyj As Double
            Dim rz As Single
            Dim z1, z2, z3, z4 As Short

            '----------- Utilizamos como referencia la altitud de la posición ------
            'primero buscamos la Malla de tipo 1 bit
            jx = Math.Floor((x - MT_Malla_General.Cabeza.Xlo) / MT_Malla_General.Dx) + 1
            jy = Math.Floor((y - MT_Malla_General.Cabeza.Ylo) / MT_Malla_General.Dy) + 1
            If (jx <= 0) Then jx = 1
            If (jx > MT_Malla_General.Cabeza.Nx) Then jx = MT_Malla_General.Cabeza.Nx
            If (jy <= 0) Then jy = 1
            If (jy > MT_Malla_General.Cabeza.Ny) Then jy = MT_Malla_General.Cabeza.Ny
            ' Row-major cell number: Nx 5, jx 3 and jy 2 give ncel 8, the index into MT_Mallas.
            ncel = (jy - 1) * MT_Malla_General.Cabeza.Nx + jx
            'Ahora buscamos la malla de mayor precisión dentro de la malla de 1 bit
            Dim NN As Integer
            Dim aj As Integer
            ' Len reports the stored size of the header structure, 56 bytes, so data offsets start
            ' right after the header.
            NN = Len(MT_Mallas(ncel).Cabeza)
            jx = Math.Floor((x - MT_Mallas(ncel).Cabeza.Xlo) / MT_Mallas(ncel).Dx) + 1
            If (jx <= 0) Then jx = 1
            ' Clamped to at most Nx - 1 so that column jx + 1, needed for the right-hand corners,
            ' still exists.
            If (jx >= MT_Mallas(ncel).Cabeza.Nx) Then jx = MT_Mallas(ncel).Cabeza.Nx - 1
            jy = Math.Floor((y - MT_Mallas(ncel).Cabeza.Ylo) / MT_Mallas(ncel).Dy) + 1
            If (jy <= 0) Then jy = 1
            If (jy >= MT_Mallas(ncel).Cabeza.Ny) Then jy = MT_Mallas(ncel).Cabeza.Ny - 1
            ' Byte offset of the lower-left node: Nx 11, 2-byte values, jx 3 and jy 2 give 56 + 2
            ' * (11 + 2) = 82.
            aj = NN + NoBytesDato * ((jy - 1) * MT_Mallas(ncel).Cabeza.Nx + jx - 1)
            '
            '
            If NoBytesDato = 1 Then
                Dim Farch As IO.FileStream
                Dim lector As IO.BinaryReader
                Dim b1, b2, b3, b4 As Byte
                Farch = New IO.FileStream(MT_Mallas(ncel).Archivo, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                lector = New IO.BinaryReader(Farch)
                lector.BaseStream.Position = aj
                b1 = lector.ReadByte
                lector.BaseStream.Position = aj + NoBytesDato
                b2 = lector.ReadByte
                ' Upper-right corner: one row (Nx values) plus one column on from aj, so with the
                ' 82 example z2 is at 84, z3 at 106 and z4 at 104.
                lector.BaseStream.Position = aj + (MT_Mallas(ncel).Cabeza.Nx + 1) * NoBytesDato
                b3 = lector.ReadByte
                lector.BaseStream.Position = aj + MT_Mallas(ncel).Cabeza.Nx * NoBytesDato
                b4 = lector.ReadByte
                z1 = b1
                z2 = b2
                z3 = b3
                z4 = b4
                lector.Close()
                Farch.Close()
            Else 'si Nbytes = 2
                Dim Farch As IO.FileStream
                Dim lector As IO.BinaryReader
                Farch = New IO.FileStream(MT_Mallas(ncel).Archivo, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                lector = New IO.BinaryReader(Farch)
                lector.BaseStream.Position = aj
                z1 = lector.ReadInt16
                lector.BaseStream.Position = aj + NoBytesDato
                z2 = lector.ReadInt16
                lector.BaseStream.Position = aj + (MT_Mallas(ncel).Cabeza.Nx + 1) * NoBytesDato
                z3 = lector.ReadInt16
                lector.BaseStream.Position = aj + MT_Mallas(ncel).Cabeza.Nx * NoBytesDato
                z4 = lector.ReadInt16
                lector.Close()
                Farch.Close()
            End If
            '
            xi = MT_Mallas(ncel).Cabeza.Xlo + (jx - 1) * MT_Mallas(ncel).Dx
            yj = MT_Mallas(ncel).Cabeza.Ylo + (jy - 1) * MT_Mallas(ncel).Dy
            ' Fractions inside the node pair, normally 0..1; when jx or jy was clamped at an edge
            ' they can fall outside that range, and the blend below then extrapolates.
            uxi = (x - xi) / MT_Mallas(ncel).Dx
            uyj = (y - yj) / MT_Mallas(ncel).Dy
            If Interpola Then
                ' Bilinear blend: uxi 0.25, uyj 0.5 and corners 100, 200, 300, 100 give 37.5 + 25
                ' + 37.5 + 12.5 = 112.5.
                rz = (1.0 - uxi) * (1.0 - uyj) * z1 + (1.0 - uyj) * uxi * z2 + uyj * uxi * z3 + (1.0 - uxi) * uyj * z4
                Return rz
            Else
                ' Nearest-corner choice; a fraction of exactly 0.5 goes to the lower node.
                If uyj <= 0.5 Then
                    If uxi <= 0.5 Then
                        Return z1
                    Else
                        Return z2
                    End If
                Else
                    If uxi <= 0.5 Then
                        Return z4
                    Else
                        Return z3
                    End If
                End If
            End If
        End Function
        '
    End Structure

End Module
