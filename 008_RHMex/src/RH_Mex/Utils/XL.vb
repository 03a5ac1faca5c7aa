Option Explicit On

Imports System.Math
Imports System.Drawing
Imports WELTEZO.MiniGraph

Namespace RH_Mex.Utils
Friend Class XL
    Dim TBCapas As DataTable    'Contendra las capas de reaseguro ingresados por el usuario
    Dim PerdidaPeligro_G() As RES_PEL
    Public sRutaProyecto As String
    Dim SystemPath As String
    Dim objConn As OleDb.OleDbConnection 'Objeto de tipo connection para abrir conexion con la base de situacion
    Dim custDA As OleDb.OleDbDataAdapter 'Objeto para poblar Datasets

    Public Const sEvalEscenarios As String = "EvalEscenarios"
    Public FechaCorte As String

    Dim TR_G() As Double
    Dim PML_G() As TIPO_PRIMAS
    Dim BanPel_G() As Boolean                       'Bandera que se usa en la funcion PMLNuevo
    Dim Val_Aseg_Total_G As Double
    Dim Val_Indem_Ret_G As Double
    Dim Indem_Ret_PC_G As Double

    Dim BanPel() As Boolean
    Dim DTBXL As DataTable
    Dim DTBPrimasXCapasXL As DataTable
    Dim Datos As Curva ' grafica normal
    Dim DatosLog As Curva ' grafica logaritmica
    Dim SimulacionesTime() As Double 'Vector de variable random U(0, 1)
    Dim SimulacionesLoss() As Double 'Vector de perdida al valor del eje de las x
    Dim TB_Res As DataTable
    ''' <summary>
    ''' Starts with one all-zero Capa, so Count is 1 before any layer is added.
    ''' </summary>
    Dim ArrCapas() As Capa = {New Capa} 'arreglo que almacena unalista de objetos Capa
    ''' <summary>
    ''' The starting element counts toward this cap, so at most 19 layers can be added.
    ''' </summary>
    Const NumTotCapas As Byte = 20          'Máximo número de capas que puede tener la Poliza
    Dim tipoDePoliza As Integer = 1 'se inicializa en 1 para llamar al constructor

    Dim PMLNeto_Sng() As Single     'Almacena los valores de PML despues de la aplicacion de XL
    Dim TRet_Sng() As Single        'Almacena los valores de TR 
    Dim PMLAntesXL_Sng() As Single  'Almacena los valores de PML antes de XL, para pasarselos a GrafPerdidaBruta 
    Public Structure Capa
        Public LimiteSuperior As Double     'Limite superior de la capa
        Public coaseguro As Double          'Porcentaje de coaseguro
        Public retencion As Double          'Porcentaje de retencion
    End Structure
    ''' <summary>
    ''' The constructor opens the database and loads TB_Capas at once. A missing table throws.
    ''' </summary>
    Public Sub New(ByVal rutaSystem As String, ByVal perdidaPel() As RES_PEL, ByVal ban() As Boolean, ByVal valIndemRet As Double)
        abrirConexion(rutaSystem)
        TBCapas = obtenerDataSetTabla("TB_Capas").Tables("TB_Capas")
        PerdidaPeligro_G = perdidaPel
        BanPel_G = ban
        Val_Indem_Ret_G = valIndemRet

    End Sub
    ''' <summary>
    ''' A failed open leaves objConn as Nothing and still returns True. The failure only surfaces
    ''' when the first query runs.
    ''' </summary>
    Private Function abrirConexion(ByVal rutaArchivo As String) As Boolean
        Try
            objConn = New OleDb.OleDbConnection("Data Source=" & rutaArchivo & "; Provider=Microsoft.ACE.OLEDB.12.0; Jet OLEDB:Database Password = '';")
            objConn.Open()
        Catch ex As Exception
            objConn = Nothing
        End Try
        Return True
    End Function

    Private Function obtenerDataSetTabla(nombreTabla As String) As DataSet
        Dim dataSetCaratula As DataSet = Nothing
        Try
            ObtenerDS(dataSetCaratula, nombreTabla)
            If dataSetCaratula Is Nothing Then
                Throw New Exception(Environment.NewLine & "dataSetCaratula Is Nothing")
            End If
            If dataSetCaratula.Tables(nombreTabla) Is Nothing Then
                Throw New Exception("The table " & nombreTabla & " is Nothing.")
            End If
            ' An empty table is accepted.
            If dataSetCaratula.Tables(nombreTabla).Rows.Count <= 0 Then
            End If
        Catch ex As Exception
            Throw New Exception("ExcDB 13009: " & ex.Message)
        End Try
        Return dataSetCaratula
    End Function

    ''' <summary>
    ''' Errors are rethrown with the table name under code -13004.
    ''' </summary>
    Private Function ObtenerDS(ByRef encabezadoDS As DataSet, ByVal PsNomTabla As String) As Boolean
        Try
            Dim readerCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand("SELECT * FROM " & PsNomTabla, objConn)
            custDA = New OleDb.OleDbDataAdapter()
            custDA.SelectCommand = readerCommand
            encabezadoDS = New DataSet()
            custDA.Fill(encabezadoDS, PsNomTabla)
        Catch ex As Exception
            Throw New Exception(" -13004: " & "(" & PsNomTabla & ")" + ". " & ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Only status 1 adds a table row. Every other status leaves TBCapas unchanged and is not
    ''' reported. Coinsurance is always passed as 0.
    ''' </summary>
    Public Sub AgregarUnaCapa(ByVal LimiteMaximo As Double, ByVal Retencion As Double) 'True se realiza inserción de capa
        Try
            Dim Estatus As Integer
            Dim DTBFila_TR As DataRow
            Estatus = agregarCapa(LimiteMaximo, 0, Retencion)

            Select Case Estatus
                Case 1
                    'Inserción correcta de capa

                    DTBFila_TR = TBCapas.NewRow
                    If TBCapas.Rows.Count = 0 Then
                        DTBFila_TR.Item("NumeroCapa") = "Capa " & 1
                    Else
                        DTBFila_TR.Item("NumeroCapa") = "Capa " & CStr(TBCapas.Rows.Count + 1)
                    End If
                    DTBFila_TR.Item("Retencion") = Retencion
                    DTBFila_TR.Item("LimiteMaximo") = LimiteMaximo
                    TBCapas.Rows.Add(DTBFila_TR)
                Case 2
                Case 3
                Case 4
                Case 5
                Case 6
                Case 7
                Case 8
                Case 9
                Case 10
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Status codes: 1 added, 2 layer limit reached, 3 limit not above the last layer, 4
    ''' coinsurance out of range, 5 retention out of range, 6 coinsurance 100 with retention, 7
    ''' exception, 8 empty non-first layer, 9 limit above indemnity, 10 indemnity not positive, 11
    ''' empty layer for policy type 1. The checks run in this order, so the first failing rule sets
    ''' the code.
    ''' </summary>
    Public Function agregarCapa(ByVal LimiteSuperior As Double, ByVal coaseguro As Double, ByVal retencion As Double) As Integer
        Dim val As Integer
        Dim capaAuxiliar As Capa = New Capa
        Try
            If Val_Indem_Ret_G <= 0 Then 'Este valor se exige siempre mayor a Cero
                val = 10 'indemnizacion en caso de retencion debe ser mayor que Cero para poder añadir un excedente
                Return val
            End If

            If LimiteSuperior > Val_Indem_Ret_G Then 'Cheque si el limite Superior es mayor al Valor de la Suma Asegurada
                val = 9 '"El campo de limite máximo no puede ser mayor al valor indemnización en caso de retencion"
                Return val
            End If

            If LimiteSuperior <= 0 And coaseguro <= 0 And retencion <= 0 And tipoDePoliza = 1 Then
                'verifica para excedente limite superior de la primera capa,
                'ya que debe de ser mayor a cero para poder empezar a trabajar, y la retencion debe ser mayor a cero para los excedentes
                val = 11
                Return val
            End If

            If ArrCapas.Count >= NumTotCapas Then
                val = 2 '"El número máximo de capas fue alcanzado"
                Return val
            End If
            If LimiteSuperior <= 0 And coaseguro <= 0 And retencion <= 0 Then 'en caso de tener los 3 valores vacios automaticamente se coloca la retencion. 100
                'verifica para excedente limite superior de la primera capa, coaseguro, y la retencion para coaseguro y coaseguro -excedente
                If tipoDePoliza = 2 Or tipoDePoliza = 3 Then
                    If ArrCapas.Count = 0 Then 'SI ES PRIMERA CAPA
                        retencion = 100
                    Else
                        val = 8
                        Return val
                    End If
                End If
            End If
            ' Count > 1 keeps the first added layer from being compared with the zero starting
            ' element.
            If ArrCapas.Count > 1 Then
                capaAuxiliar = ArrCapas(ArrCapas.Count - 1)
                If LimiteSuperior <= capaAuxiliar.LimiteSuperior Then
                    val = 3 '"El campo de Limite Superior debe ser mayor al limite superior de la última capa ingresada"
                    Return val
                End If
            End If

            If coaseguro < 0 Or coaseguro > 100 Then
                val = 4 '"El valor de coaseguro es inválido. Verifique que el valor esté entre 0 y 100%"
                Return val
            End If

            If retencion < 0 Or retencion > 100 Then
                val = 5 '"El valor de retencion es inválido. Verifique que el valor esté entre 0 y 100%"
                Return val
            End If

            ' A layer with 100% coinsurance must have zero retention.
            If coaseguro = 100 And retencion <> 0 Then
                val = 6 '"Tanto el coaseguro como la retencion no pueden valer 100%"
                Return val
            End If
            '--------------
            capaAuxiliar = New Capa
            capaAuxiliar.LimiteSuperior = LimiteSuperior
            capaAuxiliar.coaseguro = coaseguro
            capaAuxiliar.retencion = retencion

            Dim n As Integer = ArrCapas.Length
            ReDim Preserve ArrCapas(n)
            ArrCapas(n) = capaAuxiliar
            Array.Sort(ArrCapas, New IComparadorCapas)
        Catch ex As Exception
            val = 7 '"Error desconocido"
            Return val
        End Try
        val = 1
        Return val
    End Function
    ''' <summary>
    ''' Opens a slot at NumRegistro. A blank row is added at the end. Each row after NumRegistro
    ''' takes the values of the row before it, and the row at NumRegistro becomes 100% retention
    ''' with no limit. Example: with 3 rows and NumRegistro 1, row 2 gets row 1's values and the new
    ''' row gets row 2's.
    ''' </summary>
    Private Function InsertaRegistroTBCapas(ByVal NumRegistro As Integer) As Boolean
        Dim Fila_Nueva As DataRow
        Dim ResCap_TB As Single, OldResCap As Single
        Dim LimCapSup_TB As Double, OldLimCapSup As Double
        Dim coaseguro_Temp As Single, oldcoaseguro As Single
        Dim Renglon As Integer = 0 'para llevar un control de la fila en la que estoy
        Fila_Nueva = TBCapas.NewRow
        TBCapas.Rows.Add(Fila_Nueva)

        For Each ROW As DataRow In TBCapas.Rows
            Select Case NumRegistro
                Case Renglon 'La CAPA EN CUESTION ES LA PRIMERA EN ORDEN, CUIDADO CON COASEGURO
                    ROW.Item("NumeroCapa") = "Capa " & CStr(Renglon + 1)
                    'Guardar la capa que se mueve a la última posición
                    If Not IsDBNull(ROW.Item("Retencion")) Then
                        ResCap_TB = CSng(ROW.Item("Retencion"))
                    End If
                    If Not IsDBNull(ROW.Item("LimiteMaximo")) Then
                        LimCapSup_TB = CSng(ROW.Item("LimiteMaximo"))
                    End If
                    ROW.Item("Retencion") = 100
                    ROW.Item("LimiteMaximo") = DBNull.Value
                    ROW.Item("Coaseguro") = DBNull.Value
                ' This matches when NumRegistro is less than Renglon, that is, rows after the
                ' inserted one.
                Case Is < Renglon ' LIMSUPANTNUMCAP < LIMSUPNUMCAP 'cUANDO REGISTRO < fila
                    OldResCap = ResCap_TB
                    OldLimCapSup = LimCapSup_TB
                    oldcoaseguro = coaseguro_Temp
                    If IsDBNull(ROW("Retencion")) Then
                        ResCap_TB = 0
                    Else
                        ResCap_TB = CSng(ROW.Item("Retencion"))
                    End If
                    If IsDBNull(ROW("LimiteMaximo")) Then
                        LimCapSup_TB = 0
                    Else
                        LimCapSup_TB = CSng(ROW.Item("LimiteMaximo"))
                    End If


                    ROW.Item("NumeroCapa") = "Capa " & CStr(Renglon + 1)
                    ROW.Item("Retencion") = OldResCap
                    ROW.Item("LimiteMaximo") = OldLimCapSup
                    ROW.Item("Coaseguro") = DBNull.Value
            End Select
            Renglon = Renglon + 1
        Next


    End Function

    ''' <summary>
    ''' The last row is never deleted. It is reset to 100% retention up to Val_Indem_Ret_G, so at
    ''' least one layer always exists.
    ''' </summary>
    Public Sub EliminarCapa(ByVal PosicionRenglon As Integer)
        If TBCapas.Rows.Count = 1 Then
            Dim DTBFila_TR As DataRow = TBCapas.Rows(0)

            DTBFila_TR.Item("Retencion") = 100

            DTBFila_TR.Item("LimiteMaximo") = Val_Indem_Ret_G
            ArrCapas(1).retencion = 100
            ArrCapas(1).LimiteSuperior = Val_Indem_Ret_G

        Else
            TBCapas.Rows(PosicionRenglon).Delete()
            ArrCapas = ArrCapas.Where(Function(c, k) k <> PosicionRenglon + 1).ToArray()
            ' Commits the deletion, so a row that ActualizaCapa accepted leaves the table too.
            TBCapas.AcceptChanges()
        End If

    End Sub

    ''' <summary>
    ''' indice is 1-based. The table row is indice - 1, while ArrCapas is indexed by indice
    ''' directly.
    ''' </summary>
    Public Sub ActualizaCapa(ByVal indice As Integer, ByVal LimiteMaximo As Double, ByVal Retencion As Double)

        If indice < 1 Or indice > TBCapas.Rows.Count Then
            Exit Sub
        End If
        Try
            Dim DTBFila_TR As DataRow = TBCapas.Rows.Item(indice - 1)

            DTBFila_TR.Item("Retencion") = Retencion

            DTBFila_TR.Item("LimiteMaximo") = LimiteMaximo

            Me.ArrCapas(indice).retencion = Retencion
            Me.ArrCapas(indice).LimiteSuperior = LimiteMaximo
            ' Commits the edit so the row reads as unchanged.
            TBCapas.AcceptChanges()
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Sub

    Public Sub Calcula()

        Dim EXL As Boolean 'Para saber si es o no exceso de pérdida (EXL=ExcessLoss) 

        Dim M() As Double, Ixl() As Double, Prior() As Double, i As Integer
        Dim Tr() As Double
        Dim PML() As TIPO_PRIMAS

        Dim temp As String
        Dim TRIntervalo As Double 'el intervalo de pasos
        Dim X As Integer

        Dim p As Integer
        Dim j As Integer
        Dim u As Integer
        Dim dx As Integer
        Dim xi As Double
        Dim Xu As Double
        Dim Xp As Double
        Dim PeligroActual As Integer
        Dim DxLog As Double 'Constante en coordenadas logarítmicas usada para interpolar y 
        ' resolver la integral de la prima del excedente en el capítulo 5
        Dim DiferenciaDP() As Double

        Dim filaXL As DataRow
        Dim R() As Double
        Dim Rng As Integer
        Dim filaLoss As DataRow
        Dim X_ret() As Double
        Dim Y_ret() As Double

        ' Any exception ends the calculation silently. Tables and arrays filled before it keep
        ' what they had.
        Try
            ''Carga Retenciones y Límites'''''''''''''''''''''''''''''''''''''''
            EXL = True 'True/False=Exceso/No-Exceso de pérdida
            Dim Retenciones() As Double 'Declara Temporales
            Dim Limites() As Double
            Retenciones = RegresaRetencion()
            Limites = RegresaLimites()

            'c-values para cálculo de primas XL
            Dim m_TRInic As Double = 1
            ' Grid of 30 return periods from 1 to 10000. The step is 9999/29 ≈ 344.79, so Tr(2) ≈
            ' 345.79 and Tr(30) = 10000. Arrays here are 1-based and index 0 stays zero.
            Dim m_TRFin As Double = 10000
            Dim m_PasosTR As Integer = 30

            '-----
            TRIntervalo = (m_TRFin - m_TRInic) / (m_PasosTR - 1)
            X = m_PasosTR


            ReDim PML(X)
            ReDim M(X)
            ReDim Ixl(X)
            ReDim Tr(X)

            For i = 1 To X
                Tr(i) = m_TRInic + (i - 1) * TRIntervalo
            Next

            PMLNuevo(500, PerdidaPeligro_G, Tr, m_PasosTR, PML, BanPel_G, 0, 0)

            'p incremento por renglón,total es X, es llenar los datos p=renglon
            For p = 1 To X
                'M almacena lo correspondiente a la perdida NO XL
                M(p) = BrutoAXL(PML(p).Retenida, Limites, Retenciones) / Val_Indem_Ret_G * 100
                ' M and Ixl are percentages of Val_Indem_Ret_G: M after the layers, Ixl before
                ' them. A zero indemnity would give NaN or Infinity, so Ixl falls back to 0.
                If Double.IsNaN(PML(p).Retenida / Val_Indem_Ret_G) Or Double.IsInfinity(PML(p).Retenida / Val_Indem_Ret_G) Then
                    Ixl(p) = 0
                Else
                    Ixl(p) = PML(p).Retenida / Val_Indem_Ret_G * 100
                End If
            Next
            dx = 50
            ' Limites is 1-based, so its upper bound is the number of layers.
            u = UBound(Limites) '  Limites es double array
            ReDim DiferenciaDP(u)
            DTBPrimasXCapasXL = CreaTBPrimasXCapasXL() 'Crea la Tabla para guardar las primas

            For i = 1 To u '  Es el número de capas. Para cada capa
                'se calcula su prima inicial y final que son los extremos del rango
                'Xi=inicio de capa, #xinicio
                xi = Math.Max(Limites(i - 1), 0.00001)
                Xu = Limites(i)
                'xi=lÍmite inferior y Xu=límite superior, serían netas
                DxLog = (Math.Log(Xu) - Math.Log(xi)) / (dx - 1)

                ReDim R(dx)
                ' Resized for each layer so Prior starts at zero before the per-peril sums.
                ReDim Prior(dx)
                For Rng = 1 To dx
                    'Xp = variable provisional del límite de la pérdida XL
                    'Aquí se pasa a coordenadas logarítmicas y luego se regresa para calcular la prima
                    'que se va a cobrar por esa capa de reaseguro
                    Xp = Exp(Math.Log(xi) + (Rng - 1) * DxLog)

                    ' se calculan las perdidas normales y con reaseguro, no es exactamente la suma
                    For PeligroActual = 1 To UBound(PerdidaPeligro_G)
                        ' R does not depend on the peril and is recomputed the same way each pass.
                        ' Only Prior adds up across perils.
                        R(Rng) = BrutoAXL(Xp, Limites, Retenciones)   'PML de reaseguro con la misma función y diferentes parámetros
                        Prior(Rng) = BetaAnu(Xp, PerdidaPeligro_G(PeligroActual).EsceRetenido, PerdidaPeligro_G(PeligroActual).NESC, PerdidaPeligro_G(PeligroActual).Frec) + Prior(Rng)
                    Next

                Next
                'Aquí se opera: se suman las áreas y se guarda su valor en la matriz Prima
                'Es la integral de PriorXCapa * Perdida
                For Rng = 2 To dx
                    ' Trapezoid rule for the integral of the annual rate over the retained loss.
                    ' Example: Prior 0.02 and 0.01, R step 10 adds (0.03*10)/2 = 0.15.
                    DiferenciaDP(i) = DiferenciaDP(i) + ((Prior(Rng - 1) + Prior(Rng)) * (R(Rng) - R(Rng - 1))) / 2

                Next Rng
                filaXL = DTBPrimasXCapasXL.NewRow
                filaXL.Item("Capa") = "Capa " & CStr(i)
                filaXL.Item("Prima") = FormatCurrency(DiferenciaDP(i))
                DTBPrimasXCapasXL.Rows.Add(filaXL)
            Next
            DTBXL = CreaTBXL()
            ReDim X_ret(UBound(M))
            ReDim Y_ret(UBound(M))
            For p = 1 To UBound(M)
                'Aquí el prgrama busca cuál frecuencia es es la que está cerca del PML
                filaXL = DTBXL.NewRow
                filaXL.Item("TR") = Tr(p)
                filaXL.Item("PMLRetenido") = FormatPercent(Ixl(p) / 100)
                filaXL.Item("PMLdespuesXL") = FormatPercent(M(p) / 100)
                filaXL.Item("PMLdespuesXLMoneda") = FormatCurrency(M(p) * Val_Indem_Ret_G / 100)
                DTBXL.Rows.Add(filaXL)
                If Double.IsNaN(M(p) * Val_Indem_Ret_G) Or Double.IsInfinity(M(p) * Val_Indem_Ret_G) Then
                    Y_ret(p) = FormatCurrency(0)
                Else
                    Y_ret(p) = M(p) * Val_Indem_Ret_G / 100
                End If

                ' Annual exceedance rate for the return period. Example: Tr = 345.79 gives about
                ' 0.00289.
                X_ret(p) = 1 / Tr(p)


            Next
            If EXL Then
                'A la gráfica se le piden dos cosas por separado
                LeerCurva(Y_ret, X_ret)  'grafica los PML y TR excedentes
                ' Needs Datos to have been set by LeerCurva. The seed is 1, so repeated runs draw
                ' the same sequence.
                Simular(10000, Datos.Ymax, Datos.Xmin, 1)  'aqui simula los resultados

                Dim Loss() As Double = DirectCast(PuntosSimulacion("SimulacionesLoss"), Double())
                Dim Time() As Double = DirectCast(PuntosSimulacion("SimulacionesTime"), Double())
                Dim Reinstalacion() As Double
                Dim Er() As Double

                '// Arreglo de arreglos
                Dim prom_reinst() As Double
                Dim perdidas_simuladas()() As Double
                Dim cont() As Integer
                Dim aux As Short
                Dim aux_ant() As Short
                ReDim Reinstalacion(u)
                ReDim Er(u)
                '//creando los arreglos
                ReDim prom_reinst(u)
                ReDim perdidas_simuladas(u)
                ReDim cont(u)
                ReDim aux_ant(u)

                ' Simulated arrays are 1-based. aux is the whole simulated year of the event.
                For i = 1 To UBound(Loss)
                    aux = Int(Time(i))
                    For j = 1 To u
                        ' Layer j attaches at Limites(j-1), and the loss it takes is capped at the
                        ' layer width. Example: limits 100 and 300 with a loss of 250 put min(150,
                        ' 200) = 150 in layer 2.
                        If Loss(i) > Limites(j - 1) Then
                            cont(j) += 1
                            ' Each layer's array grows by one per event that reaches it. An event
                            ' in the same simulated year as the layer's previous one adds that
                            ' one's entry, so each entry is the year's loss in the layer so far.
                            ' Index 0 stays 0. The whole widths newly used that year add to the count.
                            ReDim Preserve perdidas_simuladas(j)(cont(j))
                            perdidas_simuladas(j)(cont(j)) = Min(Loss(i) - Limites(j - 1), Limites(j) - Limites(j - 1))
                            If aux = aux_ant(j) Then perdidas_simuladas(j)(cont(j)) += perdidas_simuladas(j)(cont(j) - 1)
                            prom_reinst(j) += Int(perdidas_simuladas(j)(cont(j)) / (Limites(j) - Limites(j - 1))) - If(aux = aux_ant(j), Int(perdidas_simuladas(j)(cont(j) - 1) / (Limites(j) - Limites(j - 1))), 0)
                            aux_ant(j) = aux
                        End If
                    Next
                Next
                For j = 1 To u
                    For i = 1 To cont(j)
                        If perdidas_simuladas(j)(i) > Er(j) Then
                            Er(j) = perdidas_simuladas(j)(i)
                        End If
                    Next
                    ' Worst simulated loss in the layer, counted in whole layer widths. Example:
                    ' width 200 and Er 450 give 2.
                    Reinstalacion(j) = Int(Er(j) / (Limites(j) - Limites(j - 1)))
                    ' Dividing by the last event time gives an average count per simulated year.
                    prom_reinst(j) = prom_reinst(j) / Time(UBound(Loss))
                Next
                i = 0
                For Each filaLoss In DTBPrimasXCapasXL.Rows
                    i += 1
                    filaLoss.Item("PerdidaCapa") = FormatCurrency(Er(i)) 'Asignación a la tabla 
                    filaLoss.Item("Reinstalacion") = Reinstalacion(i)
                    filaLoss.Item("Reinstala_Promedio") = prom_reinst(i)
                Next
            End If
            temp = Format(Ixl(X) * Val_Indem_Ret_G / 100, "Currency")

            'Obtener la pérdida despues de XL

            ReDim PMLNeto_Sng(M.Length - 1)
            For i = 0 To PMLNeto_Sng.Length - 1 Step 1
                PMLNeto_Sng(i) = CType(M(i), Single)
            Next

            'Tipo de dato en array en TasaRet
            ReDim TRet_Sng(Tr.Length - 1)
            For i = 0 To TRet_Sng.Length - 1 Step 1
                TRet_Sng(i) = CType(Tr(i), Single)
            Next

            'Obtener la pérdida antes de XL para la gráfica de perdida bruta

            ReDim PMLAntesXL_Sng(Ixl.Length - 1)
            For i = 0 To PMLAntesXL_Sng.Length - 1 Step 1
                PMLAntesXL_Sng(i) = CType(Ixl(i), Single)
            Next

        Catch exc As Exception
        Finally

        End Try

    End Sub
    ''' <summary>
    ''' Points failing ERVValida leave Datos and DatosLog unchanged.
    ''' </summary>
    Private Sub LeerCurva(ByVal X() As Double, ByVal Y() As Double) 'Ixl, Tr, X tamaño de Tr (Tr de excedentes)
        Dim Validacion As ArrayList

        Dim Count As Integer = UBound(X)
        Try
            Validacion = ERVValida(X, Y)
            If Validacion.Count > 0 Then
                Exit Sub
            End If
            Datos = New Curva ' normal
            Datos.SetValues(X, Y, 0)  ' Te guarda, en orden los valores en Datos, SetValues es un método que pide X, Y 
            DatosLog = New Curva 'logarítmica
            Dim LX() As Double
            Dim LY() As Double
            ReDim LX(Count)
            ReDim LY(Count)

            For i As Integer = 1 To Count
                ' Log10 needs positive values, which ERVValida checks for indices 1 to Count.
                LX(i) = Log10(X(i))
                LY(i) = Log10(Y(i))
            Next
            DatosLog.SetValues(LX, LY, 0)
            DatosLog.Ancho = 2
            DatosLog.Color = Color.Red
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Draws N events as a Poisson process at rate Nuo. Losses come from the curve above Pmin,
    ''' inverted in log space. A zero seed draws from the clock. Otherwise Rnd(-1) followed by
    ''' Randomize(seed) makes the sequence repeatable.
    ''' </summary>
    Private Sub Simular(ByVal N As Integer, ByVal Nuo As Double, ByVal Pmin As Double, ByVal seed As Double)
        If seed = 0 Then
            Randomize()
        Else
            Rnd(-1)
            Randomize(seed)
        End If
        Dim i As Integer
        Dim j As Integer
        Dim i1 As Integer
        Dim Xxmin() As Double
        Dim Yymin() As Double
        Dim j1 As Integer
        ReDim Xxmin(Datos.NumPuntos)
        ReDim Yymin(Datos.NumPuntos)
        j1 = 0
        j1 = 1
        ' The first point anchors the curve at the smallest loss and the highest rate.
        Xxmin(1) = Log10(Pmin)
        Yymin(1) = Log10(Nuo)
        For j = 1 To Datos.NumPuntos
            ' Only curve points with losses above Pmin follow the anchor.
            If Datos.X(j) > Pmin Then
                j1 = j1 + 1                 ' j1 es el contador
                Xxmin(j1) = DatosLog.X(j)
                Yymin(j1) = DatosLog.Y(j)
            End If
        Next j
        ReDim Preserve Xxmin(j1)
        ReDim Preserve Yymin(j1)
        For i = 1 To j1
            ' Subtracting Log10(Nuo) turns rates into log probabilities of exceedance given that
            ' an event happens, with 0 at Pmin. Example: rate 0.01 with Nuo 1 gives -2.
            Yymin(i) = Yymin(i) - Log10(Nuo)
        Next i
        Dim DatA As Curva
        DatA = New Curva
        DatA.SetValues(Xxmin, Yymin, 0)
        Dim NumSub() As Integer
        ReDim NumSub(j1)          'Numero de subdivisiones
        Dim DeltaT As Double
        DeltaT = 0
        Dim LUn As Integer
        LUn = FreeFile()
        Dim Year As Integer
        Year = 0
        Dim Loss As Double
        Loss = 0


        Dim LossBuffer As ArrayList


        LossBuffer = New ArrayList


        ReDim SimulacionesTime(N)
        ReDim SimulacionesLoss(N)

        '---------------------------------------------
        For i1 = 1 To N
            Dim Prob0 As Double
            Dim TTemp As Double     'Tiempo
            Dim LossTemp As Double  'pérdida
            Prob0 = Rnd()                 'numero random
            ' Exponential time between events. Example: Nuo = 0.5 and Prob0 = 0.5 give about 1.386
            ' years.
            TTemp = -1 / Nuo * Math.Log(Prob0)
            DeltaT = DeltaT + TTemp
            Dim PTemp As Double  'Probabilidad 
            Dim LogLossTemp As Double
            PTemp = Rnd()
            ' Inverse transform: a uniform probability is mapped back to a log loss on the
            ' normalised curve.
            LogLossTemp = DatA.GetX(Log10(PTemp))
            LossTemp = 10 ^ LogLossTemp

            SimulacionesTime(i1) = DeltaT
            SimulacionesLoss(i1) = LossTemp


            Dim YearTemp As Integer = CInt(DeltaT)
            If YearTemp > Year Then
                Year = YearTemp
                LossBuffer.Clear()
                Loss = LossTemp
                LossBuffer.Add(LossTemp)

            Else
                LossBuffer.Add(LossTemp)
                Loss = Loss + LossTemp
            End If

            For j = 1 To j1
                If LogLossTemp >= Xxmin(j) Then    'si lossTemp es mayor a un minimo
                    NumSub(j) = NumSub(j) + 1        'aumenta el contador en la ecuación
                End If
            Next j


            If i1 Mod 100 = 0 Then
                Dim Freq(j1) As Double
                For j = 1 To j1
                    Freq(j) = NumSub(j) / DeltaT
                    If Freq(j) > 0 Then
                        Freq(j) = Log10(Freq(j))
                    Else
                        Freq(j) = DatosLog.Ymin
                    End If
                Next
            End If
        Next i1
    End Sub

    ''' <summary>
    ''' Returns one message per failed check. An empty list means the curve was accepted. Index 0 is
    ''' not checked.
    ''' </summary>
    Public Function ERVValida(ByVal P() As Double, ByVal Rate() As Double) As ArrayList
        Dim i As Integer
        ERVValida = New ArrayList
        For i = 1 To UBound(P)
            If P(i) <= 0 Then ERVValida.Add("Loss value " & CStr(i) & " is <= 0")
            If Rate(i) <= 0 Then ERVValida.Add("Rate value " & CStr(i) & " is <= 0")
        Next i
        For i = 2 To UBound(P)
            If P(i) <= P(i - 1) Then ERVValida.Add("Loss values are inconsistent (perhaps vertical) between points " & CStr(i - 1) & " and " & CStr(i))
            If Rate(i) >= Rate(i - 1) Then ERVValida.Add("Rate values are inconsistent (perhaps horizontal) between points " & CStr(i - 1) & " and " & CStr(i))
        Next i
    End Function

    ''' <summary>
    ''' Each read builds a new Hashtable over the current simulation arrays.
    ''' </summary>
    Public ReadOnly Property PuntosSimulacion() As Hashtable
        Get
            Dim puntosBuffer As Hashtable = New Hashtable()

            puntosBuffer.Add("SimulacionesLoss", SimulacionesLoss)
            puntosBuffer.Add("SimulacionesTime", SimulacionesTime)
            Return puntosBuffer

        End Get

    End Property
    Private Function CreaTBXL() As DataTable
        Try
            Dim TBXL As New DataTable("TBXL")
            Dim Col_Temp As DataColumn
            Col_Temp = New DataColumn()
            Col_Temp.DataType = System.Type.GetType("System.Int32")
            Col_Temp.ColumnName = "TR"         'Para nombrar las columnas
            Col_Temp.AutoIncrement = False
            Col_Temp.Caption = "Parent1"
            Col_Temp.ReadOnly = True
            Col_Temp.Unique = False
            TBXL.Columns.Add(Col_Temp)

            Col_Temp = New DataColumn()
            Col_Temp.DataType = System.Type.GetType("System.String")
            Col_Temp.ColumnName = "PMLRetenido"   'Lo que va a llegar al grid
            Col_Temp.AutoIncrement = False
            Col_Temp.Caption = "Parent2"
            Col_Temp.ReadOnly = True
            Col_Temp.Unique = False
            TBXL.Columns.Add(Col_Temp)

            Col_Temp = New DataColumn()
            Col_Temp.DataType = System.Type.GetType("System.String")
            Col_Temp.ColumnName = "PMLdespuesXL"
            Col_Temp.AutoIncrement = False
            Col_Temp.Caption = "Parent3"
            Col_Temp.ReadOnly = True
            Col_Temp.Unique = False
            TBXL.Columns.Add(Col_Temp)

            Col_Temp = New DataColumn()
            Col_Temp.DataType = System.Type.GetType("System.String")
            Col_Temp.ColumnName = "PMLdespuesXLMoneda"
            Col_Temp.AutoIncrement = False
            Col_Temp.Caption = "Parent3"
            Col_Temp.ReadOnly = True
            Col_Temp.Unique = False
            TBXL.Columns.Add(Col_Temp)

            CreaTBXL = TBXL
        Catch ex As Exception
            CreaTBXL = Nothing
        End Try
    End Function

    Private Function CreaTBPrimasXCapasXL() As DataTable
        Try
            Dim TB As New DataTable("TBPrimaxCapasXL")
            Dim Col_Temp As DataColumn
            Col_Temp = New DataColumn()
            Col_Temp.DataType = System.Type.GetType("System.String")
            Col_Temp.ColumnName = "Capa"
            Col_Temp.AutoIncrement = False
            Col_Temp.Caption = "Parent1"
            Col_Temp.ReadOnly = True
            Col_Temp.Unique = False
            TB.Columns.Add(Col_Temp)

            Col_Temp = New DataColumn()
            Col_Temp.DataType = System.Type.GetType("System.String")
            Col_Temp.ColumnName = "Prima"
            Col_Temp.AutoIncrement = False
            Col_Temp.Caption = "Parent2"
            Col_Temp.ReadOnly = True
            Col_Temp.Unique = False
            TB.Columns.Add(Col_Temp)

            Col_Temp = New DataColumn()
            Col_Temp.DataType = System.Type.GetType("System.String")
            Col_Temp.ColumnName = "PerdidaCapa"
            Col_Temp.AutoIncrement = False
            Col_Temp.Caption = "Parent3"
            Col_Temp.ReadOnly = False
            Col_Temp.Unique = False
            TB.Columns.Add(Col_Temp)

            Col_Temp = New DataColumn()
            Col_Temp.DataType = System.Type.GetType("System.String")
            Col_Temp.ColumnName = "Reinstalacion"
            Col_Temp.AutoIncrement = False
            Col_Temp.Caption = "Parent4"
            Col_Temp.ReadOnly = False
            Col_Temp.Unique = False
            TB.Columns.Add(Col_Temp)

            Col_Temp = New DataColumn()
            Col_Temp.DataType = System.Type.GetType("System.String")
            Col_Temp.ColumnName = "Reinstala_Promedio"
            Col_Temp.AutoIncrement = False
            Col_Temp.Caption = "Parent5"
            Col_Temp.ReadOnly = False
            Col_Temp.Unique = False
            TB.Columns.Add(Col_Temp)

            CreaTBPrimasXCapasXL = TB
        Catch ex As Exception
            CreaTBPrimasXCapasXL = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the part of a loss still kept after the layers. Every layer below the loss adds its
    ''' width times its retention percent. The layer holding the loss adds the slice above its floor
    ''' at its own retention. Example: Limites {0,100,300}, Retencion {_,20,50}, loss 200 gives
    ''' 100*20/100 + 100*50/100 = 70. What lies above the top limit is ceded to no layer and
    ''' stays whole: with limits {0,100} at 100, a loss of 250 keeps 250.
    ''' </summary>
    Private Function BrutoAXL(ByVal Perdida As Double, ByVal Limites() As Double, ByVal Retencion() As Double) As Double
        Dim u As Integer
        Dim i As Integer
        Dim Suma As Double
        Dim layer As Integer

        u = UBound(Limites)
        Suma = 0

        ' This writes into the caller's array. Index 0 is always the floor of the first layer,
        ' whatever the table held there.
        Limites(0) = 0
        ' Retencion has upper bound 0 only when there are no layers, so nothing is kept.
        If UBound(Retencion) = 0 Then Return 0
        For i = 1 To u
            If Limites(i) >= Perdida Then
                layer = i - 1   'limite inferior de la capa la cual se afectara la perdida
                Exit For
            Else
                ' capas previas
                Suma += (Limites(i) - Limites(i - 1)) * Retencion(i) / 100
            End If
        Next i
        If i > u Then Return Suma + (Perdida - Limites(u))
        BrutoAXL = Suma + (Perdida - Limites(layer)) * Retencion(layer + 1) / 100
    End Function

    ''' <summary>
    ''' The result is 1-based and index 0 stays 0. A value that does not parse becomes 0, because
    ''' TryParse sets its result to 0 on failure. Any exception returns Nothing.
    ''' </summary>
    Public Function RegresaRetencion() As Double()
        Dim Retencion() As Double
        Dim ResCap_TB As Double
        Dim NumCapa As Integer
        Try
            ReDim Retencion(TBCapas.Rows.Count)
            For Each Fila As DataRow In TBCapas.Rows
                NumCapa = NumCapa + 1
                Double.TryParse(Fila.Item("Retencion"), ResCap_TB)
                Retencion(NumCapa) = ResCap_TB
            Next
            RegresaRetencion = Retencion
        Catch ex As Exception
            RegresaRetencion = Nothing
        End Try

    End Function
    '---
    'Regresa el array de limites superiores de las capas
    Public Function RegresaLimites() As Double()
        Dim LimitesSup() As Double
        Dim LimCapSup_TB As Double
        Dim NumCapa As Integer
        Try
            ReDim LimitesSup(TBCapas.Rows.Count)
            For Each Fila As DataRow In TBCapas.Rows
                NumCapa = NumCapa + 1
                Double.TryParse(Fila.Item("LimiteMaximo"), LimCapSup_TB)
                LimitesSup(NumCapa) = LimCapSup_TB
            Next
            RegresaLimites = LimitesSup
        Catch ex As Exception
            RegresaLimites = Nothing
        End Try

    End Function

    Public Function getXLData() As DataTable
        Return Me.DTBXL
    End Function

    ''' <summary>
    ''' Net loss in currency at return periods 50 to 2500. It is linearly interpolated between the
    ''' two grid periods around each target. Example: 50 lies between Tr(1) = 1 and Tr(2) ≈ 345.79,
    ''' so i = 2.
    ''' </summary>
    Public Function curvaPerdidaBruta() As Double(,)

        Dim v_limitesSup() As Double = {0, 50, 100, 200, 500, 1000, 1500, 2500}
        Dim i, j As Integer
        Dim p1 As Double

        ' Seven rows, one per target period after the leading 0.
        Dim PGA(6, 1) As Double 'Para construir la grafica de Perdida Bruta

        For j = 1 To v_limitesSup.Length - 1
            For k As Integer = 0 To PMLNeto_Sng.Length - 1
                If TRet_Sng(k) > v_limitesSup(j) Then
                    i = k
                    Exit For
                End If
            Next k
            p1 = Interpolacionlinear(v_limitesSup(j), TRet_Sng(i - 1), TRet_Sng(i), PMLNeto_Sng(i - 1) * Val_Indem_Ret_G / 100, PMLNeto_Sng(i) * Val_Indem_Ret_G / 100)

            PGA(j - 1, 0) = v_limitesSup(j)
            PGA(j - 1, 1) = p1
        Next
        Return PGA
    End Function
    Public Function curvaPerdidaBrutaTasas() As Double(,)
        Dim i As Integer
        Dim PGA(TRet_Sng.Length - 1, 1) As Double 'Para construir la grafica de Perdida Bruta

        ' Index 0 is skipped, so the last row of PGA stays zero.
        For i = 1 To TRet_Sng.Length - 1
            PGA(i - 1, 0) = TRet_Sng(i)
            PGA(i - 1, 1) = PMLNeto_Sng(i)
        Next
        Return PGA
    End Function

    ''' <summary>
    ''' When x0 equals x1, the midpoint of y0 and y1 is returned instead of dividing by zero.
    ''' Example: x = 50 between (1, 10) and (345.79, 80) gives about 19.95.
    ''' </summary>
    Public Function Interpolacionlinear(x As Double, x0 As Double, x1 As Double, y0 As Double, y1 As Double) As Double
        If (x1 - x0 = 0) Then
            Return (y0 + y1) / 2
        End If
        Return y0 + ((x - x0) / (x1 - x0)) * (y1 - y0)
    End Function
    Public Function getPrimas() As DataTable
        Return Me.DTBPrimasXCapasXL
    End Function


End Class
End Namespace
