' Holds one country's geographic and portfolio data and answers point queries against it: the
' country outline, seismic design zones, grouping shapes keyed by model, site-effect grids keyed
' by hazard, a CUL catalogue and per-branch cumulus tables. Site-effect queries resolve a point to
' the first registered grid of the requested hazard whose header covers it, then ask that grid for
' the value. SacaEdificiosDeCumulo loads the master table for a "Ramo_Giro" key on demand, filters
' it by zone, scales its values and builds buildings, then empties the table cache. Close releases
' the shapes and grids, and expects mvarShapePais to have been assigned.
Imports Crisis.Geometry
Imports WELTEZO.HazardGrid
Imports WELTEZO.SiteEffects
Imports WELTEZO.FileTypes
Imports WELTEZO.Herramientas
Imports WELTEZO.Seguro
Imports WELTEZO.RandomFunctions
Imports System.IO
Imports WELTEZO.CopiaProfunda
Public Class PaisBase : Implements IPaisGeneral
    ''' <summary>
    ''' Seismic design zone region read by ZonaDiseñoPorSismo through SacaAtributoPreferido; Close
    ''' sets it to Nothing, so zone queries only work before Close.
    ''' </summary>
    Protected mvarZonasDiseñoSismico As New claseRegion
    Protected mvarZonasDiseñoSismicoSHP As New Shape
    'objeto shape del archivo que contiene la zonificación para el diseño sísmico
    Protected mvarShapesAgrupacion As New Hashtable
    'objetos shape con los archivos de agrupación de cada pais
    Protected mvarShapePais As Shape 'sobre dicha área se efectuará el cálculo 
    ''' <summary>
    ''' Keys are the hazard name, "_" and the total grid count at the moment of insertion, built by
    ''' AgregaEfectosDeSitio; values are IMallaEfectosSitio grids.
    ''' </summary>
    Protected mvarEfectosSitio As New Hashtable
    'mallas de efectos de sitio
    Protected mvarCatalogoCUL As New Hashtable
    ''' <summary>
    ''' Maps a "Ramo_Giro" key to the path of the Access file holding that branch's TB_Incisos
    ''' table.
    ''' </summary>
    Protected mvarNombreTablasCumulo As New Hashtable
    ''tablas con la información para cumulo por Ramo
    Protected mvarTablasCumulo As New Hashtable
    ''' <summary>
    ''' Returns the first grid, in registration order, whose header contains the point, so when
    ''' grids overlap the one added earliest wins; Nothing when no grid is loaded or none covers the
    ''' point.
    ''' </summary>
    Protected Function MallaConteniendoPunto(ByVal punto As Crisis.Geometry.PointType, ByVal amenaza As TipoAmenaza) As IMallaEfectosSitio
        If mvarEfectosSitio.Count = 0 Then
            Return Nothing
        End If
        'saca la primera que contenga la posición
        Dim ArrMallas As ArrayList = Me.MallasEfectosSitio(amenaza)
        If ArrMallas.Count = 0 Then Return Nothing
        For Each UnaMalla In ArrMallas
            Dim malla As IMallaEfectosSitio = UnaMalla
            If malla.MyGridHeader.InsideGrid(punto) Then Return malla
        Next
        Return Nothing
    End Function
#Region "Igeneral"
    Public Sub AgregaEfectosDeSitio(ByVal amenaza As TipoAmenaza, ByVal m As WELTEZO.SiteEffects.IMallaEfectosSitio)
        ' The counter is shared by all hazards, not kept per hazard: adding a Sismo grid, then a
        ' grid for another hazard, then a Sismo grid gives keys "Sismo_0", "<other>_1" and
        ' "Sismo_2". Each key is unique because the count grows with every Add.
        Dim cont As Integer = mvarEfectosSitio.Count
        Dim clave As String = amenaza.ToString + "_" + cont.ToString
        mvarEfectosSitio.Add(clave, m)
    End Sub
    ''' <summary>
    ''' Collects one grid per counter value, starting at 0. The scan goes through every counter up
    ''' to the number of grids loaded, and keys are matched by substring. Returns an empty list
    ''' when nothing matches.
    ''' </summary>
    Default ReadOnly Property MallasEfectosSitio(ByVal amenaza As WELTEZO.HazardGrid.TipoAmenaza) As ArrayList
        Get
            Dim Arr As New ArrayList
            Dim v As Integer = 0
            ' Trace with "Sismo_0", "<other>_1" and "Sismo_2" (Count 3) and a request for Sismo:
            ' v=0 finds a match, v=1 finds none, v=2 finds a match, and then v=3 ends the loop, so
            ' two grids come back in registration order. With no grids the body runs once, finds
            ' nothing and returns an empty list.
            While True
                For Each de As DictionaryEntry In mvarEfectosSitio
                    If de.Key.ToString.Contains(amenaza.ToString + "_" + CStr(v)) Then
                        Arr.Add(de.Value)
                        Exit For
                    End If
                Next
                v += 1
                If v >= mvarEfectosSitio.Count Then Exit While
            End While
            Return Arr
        End Get
    End Property
    ''' <summary>
    ''' A catalogue entry holds two points (DecryptCUL): 0 is the inland point and 1 the front line,
    ''' taken for a sea or a lake front. An unknown code returns Nothing.
    ''' </summary>
    Protected Function LocalizaPorCatalogo(ByVal CUL As Integer, ByVal primLinMar As Boolean, _
    ByVal primLinLago As Boolean) As Crisis.Geometry.PointType
        If mvarCatalogoCUL.ContainsKey(CUL) Then
            Dim coords() As Crisis.Geometry.PointType = mvarCatalogoCUL(CUL)
            ' Sea and lake fronts both resolve to coords(1); the sea test only decides which
            ' branch gives that same point.
            If Not primLinMar And Not primLinLago Then
                Return coords(0)
            ElseIf primLinMar Then
                Return coords(1)
            Else
                Return coords(1)
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Given a ".bin" path that does not exist yet, it first encrypts the ".dat" file with the same
    ''' name into that ".bin" path, then decrypts the ".bin" into the catalogue table.
    ''' </summary>
    Public Function AgregaCul(ByVal file As String) As Hashtable
        Dim EncryptCul As New CULEncrypt
        If Not System.IO.File.Exists(file) Then
            EncryptCul.EncryptCUL(file.Replace(".bin", ".dat"), file.Replace(".dat", ".bin"))
        End If
        Return EncryptCul.DecryptCUL(file)
    End Function
    ReadOnly Property ZonaAgrupacion(ByVal claveModelo As String, ByVal punto As PointType) As String Implements IPaisGeneral.ZonaAgrupacion
        Get
            'saca la zona de agrupacion para esa posicion y para ese tipo de modelo
            If mvarShapesAgrupacion.Contains(claveModelo) Then
                ' SISMO and VOLCAN keys read the ZONA_SISMO field, and every other key reads
                ' ZonaHidro. The field name is used only in the Shape branch; a claseRegion
                ' answers with its preferred attribute.
                Dim nombreAtributo As String
                If claveModelo = "SISMO" Or _
                claveModelo = "VOLCAN" Then
                    nombreAtributo = "ZONA_SISMO"
                Else
                    nombreAtributo = "ZonaHidro"
                End If
                ' Left untyped because the stored entry may be either a claseRegion or a Shape;
                ' each branch casts it again before use.
                Dim shpAgr
                If TypeOf mvarShapesAgrupacion(claveModelo) Is claseRegion Then
                    shpAgr = CType(mvarShapesAgrupacion(claveModelo), claseRegion)
                    Dim valorzA = CType(shpAgr, claseRegion).SacaAtributoPreferido(punto)
                    shpAgr = Nothing
                    If valorzA Is Nothing Then
                        Return ""
                    Else
                        Return valorzA.ToString
                    End If
                Else
                    Dim atr As DBFRecord
                    shpAgr = CType(mvarShapesAgrupacion(claveModelo), Shape)
                    atr = CType(shpAgr, Shape).SacaAtributoV3(punto)
                    ' A point outside every polygon, or a field without a value, yields "" rather
                    ' than an error.
                    If atr Is Nothing Then Return ""
                    Dim valorzA = atr.Valor(CType(shpAgr, Shape).GetFieldIndex(nombreAtributo))
                    shpAgr = Nothing
                    If valorzA Is Nothing Then Return ""
                    Return valorzA.ToString
                End If
            Else
                ' An unregistered model key is reported as an InvalidCastException with a
                ' formatted resource message.
                Throw New System.InvalidCastException(String.Format(My.Resources.Textos.SeHaSolicitadoZonaAgrupacionModelo_X, claveModelo))
            End If
        End Get
    End Property
    Public Sub Close() Implements IPaisGeneral.Close
        ' Only Shape entries hold files to close; claseRegion entries are simply dropped by Clear.
        For Each kv As DictionaryEntry In mvarShapesAgrupacion
            Dim shp As Shape = TryCast(kv.Value, Shape)
            If shp IsNot Nothing Then shp.Close()
        Next
        mvarShapesAgrupacion.Clear()
        mvarShapePais.Close()
        mvarZonasDiseñoSismico = Nothing
        For Each kv As DictionaryEntry In mvarEfectosSitio
            Dim malla As IMallaEfectosSitio = kv.Value
            malla.Close()
        Next
        mvarEfectosSitio.Clear()
    End Sub
    Public Function ContainsPoint(ByVal p As Crisis.Geometry.PointType) As Boolean Implements IPaisGeneral.ContainsPoint
        ' Relies on mvarShapePais having been assigned before this is called.
        Return Me.mvarShapePais.InsideShape(p)
    End Function
    ReadOnly Property ZonaDiseñoPorSismo(ByVal punto As Crisis.Geometry.PointType) As String Implements IPaisGeneral.ZonaDiseñoPorSismo
        Get
            Dim valorzD = Me.mvarZonasDiseñoSismico.SacaAtributoPreferido(punto)
            If valorzD Is Nothing Then
                Return ""
            Else
                Return (valorzD.ToString)
            End If
        End Get
    End Property
    ReadOnly Property PeriodoDeSitio(ByVal punto As Crisis.Geometry.PointType) As Double Implements IPaisGeneral.PeriodoDeSitio
        Get
            ' Only Sismo grids are searched; 0 is returned when none covers the point.
            Dim Malla As IMallaEfectosSitio = MallaConteniendoPunto(punto, TipoAmenaza.Sismo)
            If Malla Is Nothing Then
                Return 0
            Else
                Dim T = Malla.PeriodoDeSitio(punto)
                Malla = Nothing
                Return T
            End If
        End Get
    End Property
    ReadOnly Property EfectosDeSitio(ByVal amenaza As TipoAmenaza, ByVal punto As Crisis.Geometry.PointType, ByVal Parametros() As Double) As WELTEZO.SiteEffects.IREfectosSitio Implements IPaisGeneral.EfectosDeSitio
        Get
            ' Nothing means no grid of this hazard covers the point; Parametros go unchanged to
            ' the grid.
            Dim Malla As IMallaEfectosSitio = MallaConteniendoPunto(punto, amenaza)
            If Malla Is Nothing Then
                Return Nothing
            Else
                Dim REfSitio = Malla.GetSiteEffectsFromGrid(punto, Parametros)
                Malla = Nothing
                Return REfSitio
            End If
        End Get
    End Property
#End Region
#Region "IPaisGeneral"
    Public ReadOnly Property ShapePais() As WELTEZO.FileTypes.Shape Implements IPaisGeneral.ShapePais
        Get
            Return mvarShapePais
        End Get
    End Property
    ''' <summary>
    ''' Recibe la descripción de un cumulo para un determinado país, estado y año
    ''' y saca título por cada uno de los incisos que conforman el edificio
    ''' </summary>
    ''' <param name="c">Cúmulo cuyos bienes se quieren extraer</param>
    ''' <returns>Array con los datos del inmueble</returns>
    Public Function SacaEdificiosDeCumulo(ByVal c As DatosCumulo, ByVal paisesAutorizados As Hashtable, ByVal modelosAutorizados As Hashtable, _
    ByVal fechaDeCorte As Date, ByVal poliza As CabezaPoliza, ByVal Ramo As String, Optional ByRef Errores As ArrayList = Nothing) As ArrayList Implements IPaisGeneral.SacaEdificiosDeCumulo
        'saca de las tablas maestras los datos por inmueble
        Dim Arrret As New ArrayList
        ' Messages accumulate in Errores, and because it is ByRef a caller that passed Nothing
        ' still receives the list.
        If Errores Is Nothing Then Errores = New ArrayList
        Dim clave As String = c.Ramo + "_" + c.Giro
        ' The key follows the "Ramo_Giro" format of mvarNombreTablasCumulo; with no table for it,
        ' the method returns an empty list and no file is read.
        If Not mvarNombreTablasCumulo.ContainsKey(clave) Then
            Errores.Add(My.Resources.Textos.CumuloSinTablasEnRamo)
            Return Arrret
        End If
        Dim strTipoInmueble As String
        If Not c.TieneValor Then
            Errores.Add(My.Resources.Textos.CumuloSinValor)
            Return Arrret
        End If
        Dim Selecc As DataRow()
        Dim filtro As String
        Dim Tinm As DataTable
        ' The Access file is read only once per key until the cache is cleared.
        If Not mvarTablasCumulo.ContainsKey(clave) Then
            Dim ado As New R.ClasesGenerales.CAdoNet
            Dim dt As New DataTable
            Dim archivo As String = mvarNombreTablasCumulo.Item(clave).ToString
            dt = ado.LeerBDAccess(archivo, "TB_Incisos")
            mvarTablasCumulo.Add(clave, dt)
        End If
        Tinm = mvarTablasCumulo.Item(clave)
        ' Single quotes in the zone are doubled so the DataTable filter stays valid, e.g. zone A'B
        ' becomes ZONA = 'A''B'.
        filtro = "ZONA = '" & Replace(c.Zona, "'", "''") & "'"
        Selecc = Tinm.Select(filtro)
        'filtra segun el tipo de inmuebles
        If Selecc.Length <= 0 Then
            Errores.Add(String.Format(My.Resources.Textos.SinRegistrosCondicion_X, filtro))
            Return Arrret
        End If
        For j As Integer = 0 To Selecc.Length - 1
            ' Select returns the cached table's own rows, so the stored factor is overwritten in
            ' place by factor × cumulus total, e.g. 0.25 × 1,000,000 gives 250,000.
            Selecc(j).Item("INM_VALOR_ASEGURABLE") = CDbl(Selecc(j).Item("INM_VALOR_ASEGURABLE")) * c.ValorInmueble
            Selecc(j).Item("CONT_VALOR_ASEGURABLE") = CDbl(Selecc(j).Item("CONT_VALOR_ASEGURABLE")) * c.ValorContenidos
            Selecc(j).Item("CONSEC_VALOR_ASEGURABLE") = CDbl(Selecc(j).Item("CONSEC_VALOR_ASEGURABLE")) * c.ValorConsecuenciales
            Selecc(j).Item("CONVENIO_VALOR_ASEGURABLE") = CDbl(Selecc(j).Item("CONVENIO_VALOR_ASEGURABLE")) * c.ValorConvenio
            Selecc(j).Item("INM_DEDUCIBLE") = c.Deducible
            Selecc(j).Item("CONT_DEDUCIBLE") = c.Deducible
            Selecc(j).Item("CONSEC_DEDUCIBLE") = c.Deducible
            Selecc(j).Item("CONVENIO_DEDUCIBLE") = c.Deducible
            Selecc(j).Item("INM_COASEGURO") = c.Coaseguro
            Selecc(j).Item("CONT_COASEGURO") = c.Coaseguro
            Selecc(j).Item("CONSEC_COASEGURO") = c.Coaseguro
            Selecc(j).Item("CONVENIO_COASEGURO") = c.Coaseguro
            'limite maximo por inmueble
            Selecc(j).Item("INM_LIMITE_MAXIMO") = CDbl(Selecc(j).Item("INM_VALOR_ASEGURABLE"))
            Selecc(j).Item("CONT_LIMITE_MAXIMO") = CDbl(Selecc(j).Item("CONT_VALOR_ASEGURABLE"))
            Selecc(j).Item("CONSEC_LIMITE_MAXIMO") = CDbl(Selecc(j).Item("CONSEC_VALOR_ASEGURABLE"))
            Selecc(j).Item("CONVENIO_LIMITE_MAXIMO") = CDbl(Selecc(j).Item("CONVENIO_VALOR_ASEGURABLE"))
            'agrega el número de póliza
            Selecc(j).Item("NUM_POLIZA") = poliza.Clave
            Dim Edif As New DatosEdificio(Ramo)
            ' Rows that pass validation become buildings; the errors of the other rows are
            ' appended and those rows are skipped.
            Dim r As R.ClasesGenerales.CResultadosValidacion = Edif.LlenaEdificioAccess(Selecc(j), fechaDeCorte, poliza, paisesAutorizados, modelosAutorizados)
            If r.Errores.Count = 0 Then
                Arrret.Add(Edif)
            Else
                Errores.AddRange(r.Errores)
            End If
        Next
        ' Clearing the cache throws away the rows scaled in place, so the next call reloads
        ' unscaled factors from the file instead of scaling them again.
        CierraTablasMaestras()
        Return Arrret
    End Function
    Public Sub CierraTablasMaestras() Implements IPaisGeneral.CierraTablasMaestras
        ' Empties the cache only; the next SacaEdificiosDeCumulo reloads each table from its
        ' Access file.
        mvarTablasCumulo.Clear()
    End Sub
#End Region
End Class
