' Opens an OLE DB connection to an Access database file and reads whole tables into DataSets for
' CResEvaluacion, and defines MiniEdificio, a read-only snapshot of one building's values and
' premiums. abrirConexion2 is the entry point: on first use it points rutaBaseDatos at
' System\DefTb.accdb beside the executable and clears dataSetGeneral. Later calls only reopen a
' closed connection. agregarTabla_Dataset fills the shared dataSetGeneral, which must be assigned
' after the first open. ObtenerDS returns a new, separate DataSet. MiniEdificio copies a
' building's figures in its constructor and derives rates per thousand and earned or unearned
' premium from them.
Option Explicit On
Option Strict On

Imports WELTEZO.LossFunctions
Imports WELTEZO.Seguro
Imports System.Drawing
Imports R.ClasesGenerales
Imports R.ClasesVarias
Imports WELTEZO.Herramientas
Imports R.Cartera
Imports WELTEZO.FileTypes
Imports WELTEZO.MiniGraph
Imports Crisis
Imports Crisis.Geometry

Partial Public Class CResEvaluacion

    ''' <summary>
    ''' Progress callback signature: a message plus a percentage value; the simulation delegate
    ''' below has the same shape.
    ''' </summary>
    Public Delegate Sub AvanceCalculoEventHandler(mensaje As String, porc As Double)
    Public Delegate Sub AvanceSimulacionesEventHandler(mensaje As String, porc As Double)

#Region "---------------------Declaracion de variables--------------------------------------------"


#End Region

#Region "---------------------Manejo de la Base de Datos------------------------------------------"

    'Atributo para la conexión a la base de datos.

    'Atributo que contiene la ruta de la base de datos.

    ''' <summary>
    ''' Método para la conexión a la base de datos.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub abrirConexion()
        ' Checked before building the connection, so a missing file is reported as ExcDB 12002
        ' rather than as a provider error.
        If Not My.Computer.FileSystem.FileExists(rutaBaseDatos) Then
            Throw (New Exception("ExcDB 12002: " & My.Resources.Idioma.ElArchivoNoEstaDisponibleParaSuAcceso)) 'ExcDB 12002
        End If
        Try
            ' A new connection object replaces whatever objConn held, and it uses the current
            ' rutaBaseDatos, which is not reset here.
            objConn = New OleDb.OleDbConnection("Data Source=" & rutaBaseDatos & "; Provider=Microsoft.ACE.OLEDB.12.0; Jet OLEDB:Database Password = '';")
            objConn.Open()
        Catch ex As Exception
            ' Any provider or open failure is rethrown with the ExcDB 12001 prefix; the original
            ' exception is kept only as message text.
            Throw (New Exception("ExcDB 12001: " & ex.Message))  'ExcDB 12001
        End Try
    End Sub

    ''' <summary>
    ''' Método que abre la conexión por defecto a la base de datos "DefTb.accdb".
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub abrirConexion2()

        ' Only the very first call, with no connection object yet, switches to the default
        ' database and discards dataSetGeneral. Callers must assign a DataSet before calling
        ' agregarTabla_Dataset.
        If objConn Is Nothing Then

            rutaBaseDatos = My.Application.Info.DirectoryPath & "\System\DefTb.accdb"
            dataSetGeneral = Nothing

            If Not My.Computer.FileSystem.FileExists(rutaBaseDatos) Then

                Throw (New Exception("ExcDB 12002: " & My.Resources.Idioma.ElArchivoNoEstaDisponibleParaSuAcceso)) 'ExcDB 12002
            End If
            Try
                objConn = New OleDb.OleDbConnection("Data Source=" & rutaBaseDatos & "; Provider=Microsoft.ACE.OLEDB.12.0; Jet OLEDB:Database Password = '';")
                objConn.Open()
            Catch ex As Exception
                Throw (New Exception("ExcDB 12001: " & ex.Message))  'ExcDB 12001
            End Try
            Exit Sub
        End If
        ' With an existing but closed connection, abrirConexion reopens the path already stored in
        ' rutaBaseDatos. If the connection is in any other state, nothing is done.
        If objConn.State = ConnectionState.Closed Then
            abrirConexion()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Agrega una tabla a un dataset.
    ''' </summary>
    ''' <param name="PsNomTabla">Nombre de la tabla en la base de datos de la cual se extrae la información.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function agregarTabla_Dataset(PsNomTabla As String) As Boolean

        Dim objCmd As OleDb.OleDbCommand

        Try

            ' Doubling "]" keeps the name inside one bracketed identifier, e.g. a]b becomes
            ' [a]]b].
            objCmd = New OleDb.OleDbCommand("SELECT * FROM [" & PsNomTabla.Replace("]", "]]") & "]", objConn)

            Dim custDA As New OleDb.OleDbDataAdapter()

            custDA.SelectCommand = objCmd

            If dataSetGeneral Is Nothing Then
                ' This exception is caught by the handler below and reported as ExcDB 12010, not
                ' as an ArgumentNullException.
                Throw (New ArgumentNullException("DataSetGeneral."))
            Else

                ' Fill puts the rows into the table named PsNomTabla inside the shared DataSet and
                ' creates that table if it is absent, so several tables can be gathered in one
                ' DataSet.
                custDA.Fill(dataSetGeneral, PsNomTabla)
            End If

        Catch ex As Exception
            Throw (New Exception("ExcDB 12010: (" & PsNomTabla & "). " & ex.Message))
        End Try

        ' Reached only on success; every failure throws, so the result is never False.
        Return True

    End Function

    ''' <summary>
    ''' Retorna un conjunto de registros para una tabla especifica retornando un oledb data adapter
    ''' </summary>
    ''' <param name="PsNomTabla">Nombre de la tabla a retornar.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenerDS(PsNomTabla As String) As DataSet

        Dim objCmd As OleDb.OleDbCommand
        Dim mObjDS As DataSet = Nothing

        Try

            ' Same bracket escaping as agregarTabla_Dataset; it uses whatever connection objConn
            ' currently holds.
            objCmd = New OleDb.OleDbCommand("SELECT * FROM [" & PsNomTabla.Replace("]", "]]") & "]", objConn)

            ' custDA is a class-level field, not a local, and each call overwrites it with a new
            ' adapter.
            custDA = New OleDb.OleDbDataAdapter()

            custDA.SelectCommand = objCmd

            mObjDS = New DataSet

            custDA.Fill(mObjDS, PsNomTabla)

        Catch ex As Exception
            ' Failures throw with the ExcDB 12009 prefix, so callers never receive Nothing.
            mObjDS = Nothing
            Throw (New Exception("ExcDB 12009: (" & PsNomTabla & "). " & ex.Message))
        End Try

        Return mObjDS

    End Function

#End Region


End Class

''' <summary>
''' Holds one building's values, taken at construction from its input data and from the evaluation
''' results at the same index. All members are read-only.
''' </summary>
Public Class MiniEdificio

    Dim mvarValAseg As Double
    Dim mvarValRet As Double
    Dim mvarOcupantes As Integer
    Dim mvarPrima As PrimaMultiple
    Dim mvarEPMax As PrimaMultiple
    Dim mvarFacNoDev As Double
    Dim mvarFacDev As Double
    Dim mvarZonaAgrupacion As String
    Dim mvarNumReg As Integer
    Dim mvarNumCamposOpc As Integer     'CAMBIO 18-04-2012
    Dim mvarValorRetenido As Double     'CAMBIO 23-10-2012
    Dim mvarTipoCartera As Integer
    Dim mvarFactorRetencion As Double

    'CAMBIO 23/09/2009
    Public Sub New(ByVal edi As DatosEdificioInterno, ByVal res As CResEvaluacion, ByVal index As Integer)
        mvarValAseg = edi.ValorAsegurable
        ' Retained value as indemnifiable to retention; ValorRetenido returns this, not
        ' mvarValorRetenido.
        mvarValRet = edi.ValorIndemnizableARetencion
        mvarOcupantes = edi.ElementosSeguro.Ocupantes
        ' The premium and the maximum expected loss come from res at the same index as the
        ' building, so index must match the building's position in res.
        mvarPrima.IgualaCon(res.PrimaEdificio(index))
        mvarFacDev = edi.FactorDevengado
        mvarFacNoDev = edi.FactorNoDevengado
        mvarEPMax.IgualaCon(res.EPMaxEdificio(index))
        mvarNumReg = edi.NumRegistro
        mvarZonaAgrupacion = edi.ZonaAgrupacion(res.ModeloAsociado)
        mvarNumCamposOpc = edi.NumCamposOpcVacios   'CAMBIO 18-04-2012 10:46:05 a.m.
        mvarValorRetenido = edi.ValorARetener
        mvarTipoCartera = edi.ValorTipoCartera
        mvarFactorRetencion = edi.ValorFactorRetencion
    End Sub

    Public ReadOnly Property TipoCartera() As Integer
        Get
            TipoCartera = mvarTipoCartera
        End Get
    End Property


    Public ReadOnly Property NumRegistro() As Integer
        Get
            NumRegistro = mvarNumReg
        End Get
    End Property

    Public ReadOnly Property ZonaAgrupacion() As String
        Get
            ZonaAgrupacion = mvarZonaAgrupacion
        End Get
    End Property

    Public ReadOnly Property ValorAsegurable() As Double
        Get
            ValorAsegurable = mvarValAseg
        End Get
    End Property

    Public ReadOnly Property ValorRetenido() As Double
        Get
            ValorRetenido = mvarValRet
        End Get
    End Property

    Public ReadOnly Property ValorRetenidoBruto() As Double
        Get
            ' Gross retained value is insured value times the retention factor, e.g. 100000 * 0.3
            ' = 30000.
            ValorRetenidoBruto = mvarValAseg * mvarFactorRetencion
        End Get
    End Property

    Public ReadOnly Property ValorHumano() As Integer
        Get
            ValorHumano = mvarOcupantes
        End Get
    End Property

    Public ReadOnly Property PrimaTotal() As Double
        Get
            PrimaTotal = mvarPrima.Total
        End Get
    End Property

    Public ReadOnly Property PrimaRetenida() As Double
        Get
            PrimaRetenida = mvarPrima.Retenida
        End Get
    End Property

    Public ReadOnly Property PrimaHumana() As Double
        Get
            PrimaHumana = mvarPrima.Humana
        End Get
    End Property

    Public ReadOnly Property PrimaTotalAM() As Double
        Get
            If mvarValAseg > 0 Then
                ' Rate per thousand of insured value, e.g. a total premium of 250 on 100000 gives
                ' 2.5. A non-positive insured value yields 0 rather than dividing.
                PrimaTotalAM = mvarPrima.Total / mvarValAseg * 1000
            Else
                PrimaTotalAM = 0
            End If
        End Get
    End Property

    Public ReadOnly Property PrimaRetenidaAM(ByVal RespectoTotal As Boolean) As Double
        Get
            If mvarValAseg > 0 Then
                ' True measures the retained premium against the full insured value; False
                ' measures it against the retained value. Either gives 0 when its divisor is not
                ' positive, and both give 0 if the insured value is not positive.
                If RespectoTotal Then
                    PrimaRetenidaAM = mvarPrima.Retenida / mvarValAseg * 1000
                ElseIf mvarValRet > 0 Then
                    PrimaRetenidaAM = mvarPrima.Retenida / mvarValRet * 1000
                Else
                    PrimaRetenidaAM = 0
                End If
            Else
                PrimaRetenidaAM = 0
            End If
        End Get
    End Property

    Public ReadOnly Property PrimaHumanaAM() As Double
        Get
            If mvarOcupantes > 0 Then
                ' Per thousand occupants, e.g. a human premium of 4 for 2 occupants gives 2000. No
                ' occupants gives 0.
                PrimaHumanaAM = mvarPrima.Humana / mvarOcupantes * 1000
            Else
                PrimaHumanaAM = 0
            End If
        End Get
    End Property

    Public ReadOnly Property PrimaTotalDevengada() As Double
        Get
            ' Earned portion is the premium times the earned factor, e.g. 1200 * 0.25 = 300. The
            ' unearned properties below use the unearned factor in the same way.
            PrimaTotalDevengada = mvarPrima.Total * mvarFacDev
        End Get
    End Property

    Public ReadOnly Property PrimaRetenidaDevengada() As Double
        Get
            PrimaRetenidaDevengada = mvarPrima.Retenida * mvarFacDev
        End Get
    End Property

    Public ReadOnly Property PrimaTotalNoDevengada() As Double
        Get
            PrimaTotalNoDevengada = mvarPrima.Total * mvarFacNoDev
        End Get
    End Property

    Public ReadOnly Property PrimaRetenidaNoDevengada() As Double
        Get
            PrimaRetenidaNoDevengada = mvarPrima.Retenida * mvarFacNoDev
        End Get
    End Property

    Public ReadOnly Property EPCriticaTotal() As Double
        Get
            ' Critical values are read from the maximum expected-loss record copied at
            ' construction, split into total, retained and human parts.
            EPCriticaTotal = mvarEPMax.Total
        End Get
    End Property

    Public ReadOnly Property EPCriticaRetenida() As Double
        Get
            EPCriticaRetenida = mvarEPMax.Retenida
        End Get
    End Property

    Public ReadOnly Property EPCriticaHumana() As Double
        Get
            EPCriticaHumana = mvarEPMax.Humana
        End Get
    End Property

    'CAMBIO 18-04-2012 10:46:05 a.m.
    Public ReadOnly Property NumOpcionalesVacios() As Integer
        Get
            ' Count of empty optional fields, taken from the building data when the object was
            ' built.
            NumOpcionalesVacios = mvarNumCamposOpc
        End Get
    End Property


End Class
