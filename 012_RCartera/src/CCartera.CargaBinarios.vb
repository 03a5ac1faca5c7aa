Option Explicit On

Imports Crisis.Geometry
Imports WELTEZO.Seguro
Imports WELTEZO.SiteEffects
Imports R.ClasesVarias


Partial Public Class CCartera

  ''' <summary>
  ''' Signature for progress reports: a message plus how far the work has gone, as a percentage.
  ''' </summary>
  Public Delegate Sub AvanceEventHandler(ByVal Mensaje As String, ByVal PorcentajeDeAvance As Double)
  Public Delegate Sub AvanceRegistrosEventHandler(ByVal Mensaje1 As String, ByVal Mensaje2 As String)
  ''' <summary>
  ''' Signature for per-portfolio counts: the portfolio type code with its error, record and warning
  ''' totals.
  ''' </summary>
  Public Delegate Sub GeneraConteoErroresXCarteraEventHandler(ByVal TipoCartera As Integer, ByVal NumeroErrores As Integer, ByVal NumeroRegistros As Integer, ByVal NumeroAdvertencias As Integer)
  Public Delegate Sub NumAdvertenciasEventHandler(ByVal numAdv As String)
  Public Delegate Sub NumeroPolizasEventHandler(ByVal numPolizas As String)

  ''' <summary>
  ''' carga un archivo binario mini-cartera ligero, con los datos
  ''' de la cartera (se carga mas rapido que desde el TX3).
  ''' 
  ''' PRE: sin control estricto de errores, (excepciones solo si fallo
  ''' de otra indole). Se supone que los datos del archivo
  ''' estan libre de errores.
  ''' </summary>
  Public Sub cargarBinario_miniR(ByVal archivoBinario As String,
                                 ByRef errors() As Integer,
                                 ByRef records() As Integer,
                                 ByRef warnings() As Integer)
    ' Both start as Nothing so the Finally block can tell which of them was actually opened before
    ' a failure.
    Dim fs As System.IO.FileStream = Nothing
    Dim bs As System.IO.BinaryReader = Nothing

    ' The existence check sits outside the Try, so a missing file reaches the caller as
    ' FileNotFoundException and is not rewrapped by the Catch below.
    If Not System.IO.File.Exists(archivoBinario) Then _
      Throw New IO.FileNotFoundException("9004 " & My.Resources.Idioma.ArchivoNoExiste)

    Try
      fs = New System.IO.FileStream(archivoBinario, IO.FileMode.Open,
                                    IO.FileAccess.Read, IO.FileShare.Read)
      bs = New System.IO.BinaryReader(fs)

      ' Number of id records that follow. Each record is a length-prefixed string from ReadString
      ' followed by seven Doubles.
      Dim fields As Integer = bs.ReadInt32

      ' The seven collections are emptied first, so a load replaces the previous contents instead
      ' of adding to them.
      mvarAsegurable.Clear()
      mvarAsegurableRetenido.Clear()
      mvarValorHumano.Clear()
      mvarIndemRetIndependientes.Clear()
      mvarIndemRetAgrupadas.Clear()
      mvarIndemBrutoIndependientes.Clear()
      mvarIndemBrutoColectivas.Clear()
      '
      'PRODUCE RESULTADOS 3: 5 CARTERAS + 1 CONSOLIDADO => 6
      Dim id As String
      Dim asegurable As Double
      Dim asegRet As Double
      Dim valorHumano As Double
      Dim indRetInd As Double
      Dim indRetAgr As Double
      Dim indBrInd As Double
      Dim indBrCol As Double
      ' Leemos el total de historicos
      For S As Integer = 1 To fields
        ' The read order fixes the record layout: the id, then insurable, retained insurable,
        ' human value, and four indemnity totals. Changing the order shifts every later field in
        ' the file.
        id = bs.ReadString
        asegurable = bs.ReadDouble
        asegRet = bs.ReadDouble
        valorHumano = bs.ReadDouble
        indRetInd = bs.ReadDouble
        indRetAgr = bs.ReadDouble
        indBrInd = bs.ReadDouble
        indBrCol = bs.ReadDouble
        ' Los agregamos a la colección
        mvarAsegurable.Add(id, asegurable)
        mvarAsegurableRetenido.Add(id, asegRet)
        mvarValorHumano.Add(id, valorHumano)
        mvarIndemRetIndependientes.Add(id, indRetInd)
        mvarIndemRetAgrupadas.Add(id, indRetAgr)
        mvarIndemBrutoIndependientes.Add(id, indBrInd)
        mvarIndemBrutoColectivas.Add(id, indBrCol)
      Next

      '
      Dim cp As Integer
      ' This Int32 is read only to move past it. Its value is not used here, but skipping the read
      ' would misalign the policy count that follows.
      Dim hay_polizas As Integer = bs.ReadInt32
      cp = bs.ReadInt32 'Cantidad de Polizas
      Dim miCP As CabezaPoliza
      For j As Integer = 1 To cp
        ' LeeBinario reads from the same reader, so each header must consume exactly its own bytes
        ' for the next header to start in the right place.
        miCP = CabezaPoliza.LeeBinario(bs)
        AgregaPoliza(miCP)
      Next
      '
      'Leemos los limites
      Dim XMin As Double = bs.ReadDouble
      Dim XMax As Double = bs.ReadDouble
      Dim YMin As Double = bs.ReadDouble
      Dim YMax As Double = bs.ReadDouble
      Dim ZMin As Double = bs.ReadDouble
      Dim ZMax As Double = bs.ReadDouble
      mvarLimites = New Crisis.Geometry.BoundingBox(XMin, XMax, YMin, YMax)
      '
      Dim idx As Integer = 0
      Do
        errors(idx) = bs.ReadInt32
        records(idx) = bs.ReadInt32
        warnings(idx) = bs.ReadInt32
        idx = idx + 1
      Loop Until idx = 5
      '
    Catch ex As Exception
      ' Any failure, including a short or malformed file, becomes a plain Exception whose message
      ' is a numeric prefix plus the original message. The original exception is not attached as
      ' the inner exception.
      Throw New Exception("90106: " + ex.Message)
    Finally
      ' Runs whether the load succeeded or not, releasing whichever of the two objects was
      ' created.
      If Not (fs Is Nothing) Then fs.Close()
      If Not (bs Is Nothing) Then bs.Close()
    End Try
  End Sub
  ''' <summary>
  ''' Byte-sized codes for the four kinds of policy, numbered 1 to 4.
  ''' </summary>
  Public Enum TipoPoliza As Byte
    independiente = 1
    colectiva = 2
    riesgosNoValuables = 3
    cumulos = 4
  End Enum
  ''' <summary>
  ''' Este método carga el archivo binario guardado como histórico. 
  ''' </summary>
  ''' <param name="archivoBinario"></param>
  ''' <remarks></remarks>
  Public Sub cargarBinario(ByVal archivoBinario As String)
    ' Reads only the leading section of the layout that cargarBinario_miniR reads: the count and
    ' the id records with their seven Doubles. It stops there, leaving any policies, bounds and
    ' counts after them unread.
    Dim fs As System.IO.FileStream = Nothing
    Dim bs As System.IO.BinaryReader = Nothing

    If Not My.Computer.FileSystem.FileExists(archivoBinario) Then _
      Throw New IO.FileNotFoundException("9004 " & My.Resources.Idioma.ArchivoNoExiste)

    Try
      fs = New System.IO.FileStream(archivoBinario, IO.FileMode.Open,
                                    IO.FileAccess.Read, IO.FileShare.Read)
      bs = New System.IO.BinaryReader(fs)

      Dim fields As Integer = bs.ReadInt32

      mvarAsegurable.Clear()
      mvarAsegurableRetenido.Clear()
      mvarValorHumano.Clear()
      mvarIndemRetIndependientes.Clear()
      mvarIndemRetAgrupadas.Clear()
      mvarIndemBrutoIndependientes.Clear()
      mvarIndemBrutoColectivas.Clear()
      '
      'PRODUCE RESULTADOS 3: 5 CARTERAS + 1 CONSOLIDADO => 6
      Dim id As String
      Dim asegurable As Double
      Dim asegRet As Double
      Dim valorHumano As Double
      Dim indRetInd As Double
      Dim indRetAgr As Double
      Dim indBrInd As Double
      Dim indBrCol As Double
      ' Leemos el total de historicos
      For S As Integer = 1 To fields
        id = bs.ReadString
        asegurable = bs.ReadDouble
        asegRet = bs.ReadDouble
        valorHumano = bs.ReadDouble
        indRetInd = bs.ReadDouble
        indRetAgr = bs.ReadDouble
        indBrInd = bs.ReadDouble
        indBrCol = bs.ReadDouble
        ' Los agregamos a la colección
        mvarAsegurable.Add(id, asegurable)
        mvarAsegurableRetenido.Add(id, asegRet)
        mvarValorHumano.Add(id, valorHumano)
        mvarIndemRetIndependientes.Add(id, indRetInd)
        mvarIndemRetAgrupadas.Add(id, indRetAgr)
        mvarIndemBrutoIndependientes.Add(id, indBrInd)
        mvarIndemBrutoColectivas.Add(id, indBrCol)
      Next

    Catch ex As Exception
      ' Unlike cargarBinario_miniR, failures here are rethrown as Win32Exception. A caller that
      ' catches by exception type must allow for both kinds.
      Throw New ComponentModel.Win32Exception("9006: " + ex.Message)
    Finally
      If Not (fs Is Nothing) Then fs.Close()
      If Not (bs Is Nothing) Then bs.Close()
    End Try

  End Sub

  ''' <summary>
  ''' Carga el tipo de advertencia y los valores del campo.
  ''' </summary>
  ''' <param name="rutaArchivo">Nombre del archivo binario.</param>
  ''' <remarks></remarks>
  Public Sub cargarBinarioAdvertencias(ByVal rutaArchivo As String)
    Dim fs As System.IO.FileStream = Nothing
    Dim bs As System.IO.BinaryReader = Nothing
    Dim tipoAdvertencia As String = ""
    Dim valorAdvertencia As String = ""

    If Not My.Computer.FileSystem.FileExists(rutaArchivo) Then _
      Throw New IO.FileNotFoundException("9004: " + My.Resources.Idioma.ArchivoNoExiste)
    Try
      ' With no FileShare argument this FileStream constructor shares the file for reading only,
      ' the same as the explicit FileShare.Read used above.
      fs = New System.IO.FileStream(rutaArchivo, IO.FileMode.Open, IO.FileAccess.Read)
      bs = New System.IO.BinaryReader(fs)

      ' Number of pairs that follow. Each pair is two length-prefixed strings: the warning type,
      ' used as the key, and its value.
      Dim longitudDatos As Integer = bs.ReadInt32

      mvarAdvertenciasHT.Clear()
      ' Leemos el total de advertencias
      For S As Integer = 1 To longitudDatos
        tipoAdvertencia = bs.ReadString
        valorAdvertencia = bs.ReadString
        ' Las agregamos al HashTable
        mvarAdvertenciasHT.Add(tipoAdvertencia, valorAdvertencia)
      Next

    Catch ex As Exception
      Throw New ComponentModel.Win32Exception("9006: " + ex.Message)
    Finally
      If Not (fs Is Nothing) Then fs.Close()
      If Not (bs Is Nothing) Then bs.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Carga el tipo de error y los valores del campo.
  ''' </summary>
  ''' <param name="rutaArchivo">Nombre del archivo binario.</param>
  ''' <remarks></remarks>
  Public Sub cargarBinarioErrores(ByVal rutaArchivo As String)
    Dim fs As System.IO.FileStream = Nothing
    Dim bs As System.IO.BinaryReader = Nothing

    If Not My.Computer.FileSystem.FileExists(rutaArchivo) Then _
      Throw New IO.FileNotFoundException("9004: " + My.Resources.Idioma.ArchivoNoExiste)
    Try
      fs = New System.IO.FileStream(rutaArchivo, IO.FileMode.Open, IO.FileAccess.Read)
      bs = New System.IO.BinaryReader(fs)

      ' Same layout as the warnings file: a count, then pairs of strings. Each error type is the
      ' key and the string after it is its value.
      Dim longitudDatos As Integer = bs.ReadInt32
      mvarErroresHT.Clear()
      Dim tipoError As String = ""
      Dim valorError As String = ""
      ' Leemos el total de errores.
      For S As Integer = 1 To longitudDatos
        tipoError = bs.ReadString
        valorError = bs.ReadString
        ' Los agregamos al HashTable
        mvarErroresHT.Add(tipoError, valorError)
      Next

    Catch ex As Exception
      Throw New ComponentModel.Win32Exception("9006: " + ex.Message)
    Finally
      If Not (fs Is Nothing) Then fs.Close()
      If Not (bs Is Nothing) Then bs.Close()
    End Try
  End Sub

  Public Sub cargaBinarioRNV(ByVal rutaArchivo As String)
    Dim fs As System.IO.FileStream = Nothing
    Dim bs As System.IO.BinaryReader = Nothing

    If Not My.Computer.FileSystem.FileExists(rutaArchivo) Then _
      Throw New IO.FileNotFoundException("9004: " + My.Resources.Idioma.ArchivoNoExiste)
    Try
      fs = New System.IO.FileStream(rutaArchivo, IO.FileMode.Open, IO.FileAccess.Read)
      bs = New System.IO.BinaryReader(fs)

      ' Same count-then-string-pairs layout. The first string of each pair is the key of
      ' HashRiesgosNoValuables and the second is its data.
      Dim longitudDatos As Integer = bs.ReadInt32
      HashRiesgosNoValuables.Clear()
      Dim idjc As String = Nothing
      Dim datos As String = Nothing
      ' Leemos el total de los riesgos no valorables.
      For S As Integer = 1 To longitudDatos
        idjc = bs.ReadString
        datos = bs.ReadString
        ' Los agregamos al HashTable
        HashRiesgosNoValuables.Add(idjc, datos)
      Next

    Catch ex As Exception
      Throw New ComponentModel.Win32Exception("9006: " + ex.Message)
    Finally
      If Not (fs Is Nothing) Then fs.Close()
      If Not (bs Is Nothing) Then bs.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Opens the building stream and keeps it in fields instead of closing it. cargaIDXEdificiosUnix
  ''' reads from these fields, so it must be called after this method and before closeEdis.
  ''' </summary>
  Public Sub openEdis(ByVal rutaArchivo As String)
    fsCartera = New System.IO.FileStream(rutaArchivo, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
    brCartera = New System.IO.BinaryReader(fsCartera)
    bfCartera = New Runtime.Serialization.Formatters.Binary.BinaryFormatter
    ' With the binder set, every type named in the stream is resolved through
    ' BinderEdificios.BindToType before the formatter creates any object of that type.
    bfCartera.Binder = New BinderEdificios
  End Sub

  ''' <summary>
  ''' Admits only the types that guardaEdificios writes: the program's own classes (buildings,
  ''' insurance, vulnerability and site-effect classes, parameters), whose assemblies carry no
  ''' public key, and the Hashtables that hold them. Any other type stops the load.
  ''' </summary>
  Private Class BinderEdificios
    Inherits Runtime.Serialization.SerializationBinder

    ''' <summary>
    ''' Resolves the type from its name and assembly with Type.GetType. If nothing matches, the
    ''' result is Nothing and control falls through to the throw.
    ''' </summary>
    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
      Dim tipo As Type = Type.GetType(typeName & ", " & assemblyName)
      If tipo IsNot Nothing Then
        ' GetPublicKeyToken gives an empty array for an assembly without a strong name. A type
        ' from such an assembly is returned, and Hashtable is returned by the identity check even
        ' though its assembly has a key.
        Dim clave() As Byte = tipo.Assembly.GetName().GetPublicKeyToken()
        If tipo Is GetType(Hashtable) OrElse clave Is Nothing OrElse clave.Length = 0 Then Return tipo
      End If
      ' The exception aborts the Deserialize call in progress, so it surfaces in the second Catch
      ' of cargaIDXEdificiosUnix.
      Throw New Runtime.Serialization.SerializationException(typeName & ", " & assemblyName)
    End Function
  End Class

  ''' <summary>
  ''' Works in two phases: the index file named by rutaArchivo fills dicEdis, then the buildings and
  ''' non-valuable risks are read from the stream that openEdis left open.
  ''' </summary>
  Public Sub cargaIDXEdificiosUnix(ByVal rutaArchivo As String)
    Dim fs As System.IO.FileStream = Nothing
    Dim bs As System.IO.BinaryReader = Nothing

    Try
      fs = New System.IO.FileStream(rutaArchivo, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
      bs = New System.IO.BinaryReader(fs)

      ' The index file is a count followed, per building, by an Int32 building number and an Int64
      ' offset. Entries are added to dicEdis without clearing it first.
      Dim count As Integer = bs.ReadInt32
      For S As Integer = 1 To count
        Dim numEdi As Integer = bs.ReadInt32
        Dim offset As Long = bs.ReadInt64
        dicEdis.Add(numEdi, offset)
      Next
    Catch ex As Exception
      ' This Catch throws before the second Try is reached, so its Finally never runs for this
      ' failure. The index file has to be closed here instead.
      If Not (fs Is Nothing) Then fs.Close()
      If Not (bs Is Nothing) Then bs.Close()
      Throw New Exception("91009: idx file | " & ex.Message)
    End Try
    Try
      ' la carga de edificios AQUÍ ES PARA NIVEL1? sin cumulos?
      Dim cantEdifi As Integer = brCartera.ReadInt32
      For S As Integer = 1 To cantEdifi
        ' Deserialize returns Object, and the assignment converts it. An object of another type
        ' fails here, and the Catch below reports the failure.
        Dim DatosEdificioInterno As DatosEdificioInterno = bfCartera.Deserialize(fsCartera)
        Edificios.Add(DatosEdificioInterno)
      Next
      ' After the buildings comes a second count, then that many serialized
      ' DatosRiesgosNoValuables objects.
      Dim cantRiesgos As Integer = brCartera.ReadInt32
      For i = 0 To cantRiesgos - 1
        Dim auxDatosRNV As DatosRiesgosNoValuables = bfCartera.Deserialize(fsCartera)
        RiesgosNoValuables.Add(auxDatosRNV)
      Next
    Catch ex As Exception
      Throw New Exception("91010: " + ex.Message)
    Finally
      ' Closes only the index file. fsCartera stays open until closeEdis.
      If Not (fs Is Nothing) Then fs.Close()
      If Not (bs Is Nothing) Then bs.Close()
    End Try
  End Sub

  ''' <summary>
  ''' After releasing the stream and reader, all three fields are set to Nothing. Any later load
  ''' needs a fresh openEdis.
  ''' </summary>
  Public Sub closeEdis()
    fsCartera.Dispose()
    fsCartera.Close()
    brCartera.Dispose()
    brCartera.Close()

    brCartera = Nothing
    fsCartera = Nothing
    bfCartera = Nothing
  End Sub

  ''' <summary>
  ''' Returns sCampo unchanged when the table has a column with that name. Otherwise it returns the
  ''' text of the resource named sCampo in the current culture. sCampo must therefore be either a
  ''' column name or a resource key.
  ''' </summary>
  Public Shared Function RegresaValorINges_Esp(ByVal sCampo As String, ByVal tabla As DataColumnCollection) As String
    Dim CulturaRes As System.Globalization.CultureInfo = My.Resources.Idioma.Culture
    If Not tabla.Contains(sCampo) Then
      Return My.Resources.Idioma.ResourceManager.GetObject(sCampo, CulturaRes).ToString()
    Else
      Return sCampo
    End If
  End Function

  '' guarda las indemnizaciones de las polizas pertenecientes a independientes con riesgos retenidos colectivamente



  ' RiesgosNoValorables
  ' Coleccion que va de IDJC ® DatosRiesgosNoValuables

End Class
