Imports WELTEZO.FileTypes

''' <summary>
''' Lectura de los archivos que escriben OpenWrite, OpenWriteLineal y OpenWriteParametrico.
''' </summary>
Partial Public Class HazardGridAntiguo

  ''' <summary>
  ''' Lee la base (cabecera, frecuencias y nombres), los modelos y periodos de un archivo
  ''' paramétrico y la posición de cada escenario, y carga el primero. Devuelve False si el
  ''' archivo no existe o sus modelos de atenuación no se pueden leer.
  ''' </summary>
  Public Function OpenRead(ByVal Archivo As String) As Boolean
    If Not IO.File.Exists(Archivo) Then Return False
    mvarFile = Archivo
    mvarFs = New IO.FileStream(Archivo, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
    Dim br As New IO.BinaryReader(mvarFs)

    mvarVariableType = CType(br.ReadInt32, TipoVariable)
    mvarHazardType = CType(br.ReadInt16, TipoAmenaza)
    mvarModo = CType(br.ReadInt16, TipoAME)
    mvarRandomType = CType(br.ReadInt32, WELTEZO.RandomFunctions.TipoDistribucion)
    mvarNumIntensities = br.ReadInt32
    mvarNumScenarios = br.ReadInt32
    mvarNumMoments = br.ReadInt32

    ReDim mvarFrequency(mvarNumScenarios)
    ReDim mvarScenarioName(mvarNumScenarios)
    For j As Integer = 1 To mvarNumScenarios
      mvarFrequency(j) = br.ReadDouble
      mvarScenarioName(j) = New String(Array.ConvertAll(br.ReadBytes(NumBytesNombre), Function(b) ChrW(b))).TrimEnd(ChrW(0))
    Next

    If mvarModo = TipoAME.Parametrico Then
      If LeeModelos().Count > 0 Then
        mvarFs.Close()
        Return False
      End If
      ReDim mvarPeriodo(mvarNumIntensities)
      For j As Integer = 1 To mvarNumIntensities
        mvarPeriodo(j) = br.ReadDouble
      Next
    End If

    ReDim mvarPointers(mvarNumScenarios + 1)
    mvarPointers(1) = mvarFs.Position + 1
    For j As Integer = 1 To mvarNumScenarios
      mvarFs.Position = mvarPointers(j) - 1
      If mvarModo = TipoAME.Parametrico Then
        mvarSismoPar.Lee(mvarFs)
      Else
        For k As Integer = 1 To mvarNumIntensities * mvarNumMoments
          Dim saltada As New ModGRN(mvarVariableType)
          saltada.ReadNextBinaryGRN(mvarFs)
        Next
      End If
      mvarPointers(j + 1) = mvarFs.Position + 1
    Next

    mvarCurrentScenario = 0
    ReadScenario(1)
    Return True
  End Function

End Class
