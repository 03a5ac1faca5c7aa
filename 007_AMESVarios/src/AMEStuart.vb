Option Strict Off
Option Explicit On

Imports WELTEZO.HazardGrid
Imports WELTEZO.FileTypes
Imports Crisis.Geometry


''' <summary>
''' Synthetic test hazard: one earthquake intensity, two moments, and random values on a fixed
''' 0..5 square. Only the header and the scenario count are stored in the file.
''' </summary>
Public Class AMEStuart
    Inherits AMEGeneral
    Implements IAME

    'Esta clase se construyó con el fin de poder tener acceso a funciones de ésta clase para el proyecto ERNMAP

    '#########################################################

    Private mvarMom() As ModGRN 'Array con los momentos
    Private mvarFs As System.IO.FileStream 'Flujo para crear o para salvar


    ''' <summary>
    ''' Only raises the count. The file header gets the final count when Close rewrites it.
    ''' </summary>
    Public Sub AddScenario()
        'Procedimiento que se utiliza en la creación del AME
        'Como el AME inicial no poseía %eventos%, tengo que agregar el número del nuevo
        'evento neutralizando la incrementación automática que existe para facilitar la 
        'comptabilidad de estructuras previas, donde no estaba diferenciada la amenaza.
        'Adicionalmente añade un escenario al AME
        mvarNumScenarios = mvarNumScenarios + 1
    End Sub

    Public Sub OpenWrite(ByVal Archivo As String)
        'Creando
        mvarFs = New System.IO.FileStream(Archivo, System.IO.FileMode.Create, System.IO.FileAccess.Write)
        Dim bw As New System.IO.BinaryWriter(mvarFs)
        'Me guardo de una vez
        bw.Write(Me.MyClassName)
        Metadata.escribirBinario(bw)
        bw.Write(mvarNumScenarios)
        mvarFileName = Archivo
    End Sub

    Public Sub Close() Implements IAME.Close
        'Creando
        If mvarFs.CanWrite Then
            Dim bw As New System.IO.BinaryWriter(mvarFs)
            'Me guardo de una vez
            mvarFs.Position = 0
            bw.Write(Me.MyClassName)
            Metadata.escribirBinario(bw)
            bw.Write(mvarNumScenarios)
        End If
        mvarFs.Close()
        mvarFileName = ""
    End Sub

    Public ReadOnly Property CurrentScenario() As Object Implements IAME.CurrentScenario
        Get
            'Esta funcion devuelve Momentos.
            CurrentScenario = mvarMom
        End Get
    End Property

    Public Overrides Sub GetIntensityGrid(ByRef Grid(,) As Double, ByVal numScenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer)
        ReDim Grid(mvarMom(1).Nx, mvarMom(1).Ny)
        For i As Integer = 1 To mvarMom(1).Nx
            For j As Integer = 1 To mvarMom(1).Ny
                Grid(i, j) = mvarMom(numMoment).GetZ(i, j)
            Next j
        Next i
    End Sub

    Public Function OpenRead(ByVal Archivo As String) As Boolean Implements IAME.OpenRead
        mvarFs = New System.IO.FileStream(Archivo, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Dim br As New System.IO.BinaryReader(mvarFs)
        Dim cad As String


        'Leyendo
        Try
            cad = br.ReadString
            mvarMetaDatos.leerBinario(br)
            mvarNumScenarios = br.ReadInt32
        Catch
            mvarFs.Close()
            Throw
        End Try
        mvarFileName = Archivo

        ' Everything but the scenario count is fixed rather than read from the file.
        mvarNumIntensities = 1
        mvarHazardType = TipoAmenaza.Sismo
        'Aqui ya no lo va a redefinir con el # de momentos del archivo
        'Ves que dice cosas en el archivo
        mvarNumMoments = 2

        ReDim mvarMom(2)
        mvarCurrentScenarioNumber = 0


        ReDim mvarFrecuencias(mvarNumScenarios)
        ReDim mvarNombreEscenarios(mvarNumScenarios)
        Dim i As Integer

        ' Names and frequencies are 1-based and generated, not read. Every scenario gets rate
        ' 0.001.
        For i = 1 To mvarNumScenarios
            mvarNombreEscenarios(i) = "Stuart scenario " & CStr(i)
            mvarFrecuencias(i) = 0.001
        Next

        ReadScenario(1)


        OpenRead = True
    End Function

    ''' <summary>
    ''' Scenario and intensity numbers are ignored; only the moment selects the grid. Outside
    ''' the grid the result is NaN.
    ''' </summary>
    Public Overrides Function GetIntensidad(ByVal NumScenario As Integer, ByVal NumInt As Integer, ByVal NumMoment As Integer, ByVal Posicion As PointType, ByVal Argumentos() As Double) As Double
        'Devuelve el momento pedido.
        'CONVENCIONES
        'Si no pertenece al mapa devuelve NaN
        If (mvarMom(NumMoment).InsideGrid(Posicion)) Then
            GetIntensidad = mvarMom(NumMoment).GetZValue(Posicion, TipoInterpolacion.Bilineal)
        Else
            GetIntensidad = Double.NaN
        End If
    End Function

    Default Public Overrides ReadOnly Property CurrentScenarioGridHeader(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader
        Get
            'Este método se utiliza para conocer las dimensiones promedio de la amenaza, como no tiene sentido en el caso de la amenaza "ente puntual"
            'se asumen las dimensiones geografícas del grid primario
            CurrentScenarioGridHeader = mvarMom(NumMoment).MyGridHeader
        End Get
    End Property

    ''' <summary>
    ''' Each newly selected scenario gets fresh random values. Repeating the current number
    ''' returns early, so values stay stable until another scenario is read.
    ''' </summary>
    Public Overrides Sub ReadScenario(ByVal NumScenario As Integer)
        Dim i, j As Integer
        Dim Bmas As BoundingBox

        If NumScenario = mvarCurrentScenarioNumber Then Exit Sub
        'Creando el AME, siempre es así en un punto
        Bmas = Me.BoundsXY 'Más grande porque las bandas pueden ser más grandes
        ' Both moments share the same 100 x 100 grid over BoundsXY. GetIntensityGrid relies on
        ' this when it sizes by moment 1.
        mvarMom(1) = New ModGRN(4, 100, 100, Bmas.Xmin, Bmas.Xmax, Bmas.Ymin, Bmas.Ymax, 0.0#, 0.0#)
        mvarMom(2) = New ModGRN(4, 100, 100, Bmas.Xmin, Bmas.Xmax, Bmas.Ymin, Bmas.Ymax, 0.0#, 0.0#)
        For i = 1 To mvarMom(1).MyGridHeader.Nx
            For j = 1 To mvarMom(1).MyGridHeader.Ny
                ' Moment 1 is random in magnitude. Moment 2 is a constant 0.3 everywhere.
                Dim M As Double = Math.Abs(VBUtils.Rnd() * 100)
                mvarMom(1).SetZValue(i, j, M)
                mvarMom(2).SetZValue(i, j, 0.3)
            Next j
        Next i

        mvarCurrentScenarioNumber = NumScenario
    End Sub

    ''' <summary>
    ''' Every scenario shares the grid of the current one.
    ''' </summary>
    Public Overrides Function GetOnlyScenarioGridHeader(ByVal numScenario As Integer) As GridHeader
        Return mvarMom(1).MyGridHeader
    End Function

    Public Overrides ReadOnly Property BoundsXY() As BoundingBox
        Get
            BoundsXY = New BoundingBox(0.0#, 5.0#, 0.0#, 5.0#)
        End Get
    End Property

    Public Overrides Function GetBoundsXYZ(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader
        GetBoundsXYZ = mvarMom(NumMoment).MyGridHeader
    End Function

End Class
