Imports System.IO
Imports System.IO.Compression
Imports R.ResEvaluacion
Imports WELTEZO.Seguro

''' <summary>
''' The XL programmes of the models of an R_Core result project (.resSisR): one XL per model, over
''' the model's results as 027's CResEvaluacion.cargarProyecto reads them from its .datSave (the
''' portfolio's loss per event and the events' annual rates). A model is named as its file in the
''' project (SISMO for SISMO.datSave). Layers are numbered from 1.
''' </summary>
Public Class Utils

    Private ReadOnly mvarModelos As New Dictionary(Of String, XL)

    ''' <summary>
    ''' The simulation the service starts with. Every member that simulates takes its own number of
    ''' years and seed, as XLService passes them on each call.
    ''' </summary>
    Public Sub New(ByVal numeroSimulaciones As Integer, ByVal semilla As Integer)
    End Sub

    ''' <summary>
    ''' Reads every model of the project: each &lt;Model&gt;.datSave of the zip (entries named by the
    ''' full path they had when R_Core zipped them, in either path style) through cargarProyecto.
    ''' </summary>
    Public Sub LoadResSisR(ByVal path As String)
        mvarModelos.Clear()
        Dim carpeta As String = IO.Path.Combine(IO.Path.GetTempPath(), "resSisR_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(carpeta)
        Try
            Using zip As New ZipArchive(File.OpenRead(path), ZipArchiveMode.Read)
                For Each entrada As ZipArchiveEntry In zip.Entries
                    Dim nombre As String = entrada.FullName.Split("/"c, "\"c).Last()
                    If Not nombre.EndsWith(".datSave", StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim archivo As String = IO.Path.Combine(carpeta, nombre)
                    Using origen As Stream = entrada.Open(), destino As Stream = File.Create(archivo)
                        origen.CopyTo(destino)
                    End Using
                    mvarModelos(IO.Path.GetFileNameWithoutExtension(nombre)) = New XL(CResEvaluacion.cargarProyecto(archivo))
                Next
            End Using
        Finally
            Directory.Delete(carpeta, True)
        End Try
    End Sub

    Public Function ClavesModelos() As List(Of String)
        Return mvarModelos.Keys.ToList()
    End Function

    Public Function ObtieneXLobj(ByVal modelo As String) As XL
        Return mvarModelos(modelo)
    End Function

#Region "Capas"

    Public Function getCapa(ByVal modelo As String, ByVal indice As Integer) As Capa
        Return mvarModelos(modelo).Poliza(indice)
    End Function

    Public Sub ActualizaCapa(ByVal modelo As String, ByVal indice As Integer, ByVal capa As Capa)
        mvarModelos(modelo).Poliza(indice) = capa
    End Sub

    Public Sub AgregaCapa(ByVal modelo As String, ByVal capa As Capa)
        mvarModelos(modelo).Poliza.AgregaCapa(capa)
    End Sub

    ''' <summary>
    ''' The last layer is not removed but set back to the layer the model starts with, so that the
    ''' programme always has one.
    ''' </summary>
    Public Sub EliminaCapa(ByVal modelo As String, ByVal indice As Integer)
        Dim xl As XL = mvarModelos(modelo)
        If xl.Poliza.NumCapas = 1 Then
            xl.Poliza(1) = xl.CapaInicial
        Else
            xl.Poliza.EliminaCapa(indice)
        End If
    End Sub

    Public Function NumCapas(ByVal modelo As String) As Integer
        Return mvarModelos(modelo).Poliza.NumCapas
    End Function

#End Region

#Region "Primas, curvas y simulación"

    Public Function TablaPrimasPorModelo(ByVal modelo As String) As DataTable
        Return mvarModelos(modelo).TablaPrimas()
    End Function

    Public Function SimulaReinstalaciones(ByVal modelo As String, ByVal numeroSimulaciones As Integer, ByVal semilla As Integer) As DataTable
        Return mvarModelos(modelo).TablaReinstalaciones(numeroSimulaciones, semilla)
    End Function

    ''' <summary>The gross PML: it needs no simulation; the arguments are those XLService passes to every curve.</summary>
    Public Function curvaPerdidaBrutaPML(ByVal modelo As String, ByVal numeroSimulaciones As Integer, ByVal semilla As Integer) As Double(,)
        Return mvarModelos(modelo).CurvaBruta()
    End Function

    ''' <summary>The PML net of the layers: it needs no simulation; the arguments are those XLService passes to every curve.</summary>
    Public Function curvaPerdidaNetaPML(ByVal modelo As String, ByVal numeroSimulaciones As Integer, ByVal semilla As Integer) As Double(,)
        Return mvarModelos(modelo).CurvaNeta()
    End Function

    Public Function curvaPerdidaAcumuladaAnualPML(ByVal modelo As String, ByVal numeroSimulaciones As Integer, ByVal semilla As Integer) As Double(,)
        Return mvarModelos(modelo).CurvaAcumuladaAnual(numeroSimulaciones, semilla)
    End Function

    Public Sub Simulacion(ByVal modelo As String, ByVal pathOut As String, ByVal numeroSimulaciones As Integer, ByVal semilla As Integer)
        mvarModelos(modelo).EscribeSimulacion(pathOut, numeroSimulaciones, semilla)
    End Sub

#End Region

End Class
