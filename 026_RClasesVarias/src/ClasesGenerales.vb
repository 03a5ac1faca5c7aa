Option Explicit On 

Imports System
Imports System.IO

Imports Crisis.Geometry
Imports WELTEZO.CopiaProfunda
Imports WELTEZO.FileTypes
Imports WELTEZO.Seguro

''' <summary>
''' NOTA historica: inicialmente se llamaba Demografia que a su vez albergaba la tabla de vida.
''' La idea era en principio que de guardar los datos de poblacion habia que hacerlo como una tabla de vida y además era un
''' aspecto generico a la poblacion objetivo en si misma,
''' Esta sin embargo, representa un valor de esperanza de vida de la poblacion  usada en la estimación de valor de reemplazo
''' </summary>
''' <remarks></remarks>
Public Class ModeloVida

    ''' <summary>
    ''' En el caso de que este modelo de esperanza de vida este soportando una tabla de vida  NumPeriodos sería el numero de tramos de
    ''' edad, p.e si son grupos de cinco años NumPeriodos valdría 5
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared NumPeriodos As Integer = 6
    'Sobre el actual uso del modelo:
    'Esta sobre escrita la esperanza de vida (en realidad ha quedado derivada de los valores de esperanza de ocupación) y C.O.V^2

    Private mvarEsperanza As Hashtable = New Hashtable
    ''' <summary>
    ''' Holds the squared coefficient of variation per use, not the coefficient itself.
    ''' </summary>
    Private mvarCOV2 As Hashtable = New Hashtable

    'Casos de derivacion de la tabla de función ocupación
    '1) En una edificación residencial el uso genérico (0) es una ponderación que se hace de los demás y se mantiene en la tabla
    '2) En un hotel/residencia la ponderación de los usos residencial, hotelero, oficinas (con carácter fijo), comercial (estático) se determina por medio de una mae que depende de la estrella del hotel.
    '3) En un hotel, el uso genérico (0) es una ponderación que se hace de los demás y se mantiene en la tabla e invariable.
    '3.1) Los centros comerciales no usan la tabla sólo anejos.
    '4) Un hotel rural es sobre el que se pondera pues se recibe la parte que se le adjudique de la mae de residencia/hotel y queda afinada teniendo en cuenta su novedad.
    'En cáculos en los que previamente al cálculo se reparta una población entre distintos usos se genera una hastable uso/valor

    Private mvarOcupaciones As HashTable = New Hashtable


    ''' <summary>
    ''' Para el caso de que haya mas de uno se sobrecargará la clase con constructor que reciba el path de distinto ejecutable.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' The table is read from System\TablaOcupacion.csv beside this assembly's file, not
        ' beside the calling executable. A missing file throws from File.ReadAllLines.
        Dim dataPath As String = Path.Combine(Directory.GetParent(Reflection.Assembly.GetExecutingAssembly.Location).FullName,
                                      "System",
                                      "TablaOcupacion.csv")


        Dim lines() As String = File.ReadAllLines(dataPath)

        'leemos del fichero los datos por línea
        For i As Integer = 1 To lines.Length - 1

            ' The loop starts at 1, so the first line of the file, the column header, is
            ' skipped.
            Dim line As String = lines(i)
            ' RemoveEmptyEntries drops empty fields, so a blank value shifts the later columns
            ' left. A row needs the use code, the name and NumPeriodos values, 8 fields with
            ' the default of 6, or items(1 + j) throws. A blank line throws at items(0).
            Dim items() As String = line.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

            Dim uso As Integer = 0
            Dim newOcu As Ocupacion = New Ocupacion(ModeloVida.NumPeriodos)

            'seleccionamos el segundo elemento, que es la descripción del uso
            uso = Convert.ToInt32(items(0))
            newOcu.NombreUso = items(1)

            'seleccionamos las fracciones de ocupantes de cada periodo
            For j As Integer = 1 To ModeloVida.NumPeriodos
                ' Fractions go to slots 1 to NumPeriodos from CSV columns 2 onward, parsed
                ' with the current culture.
                newOcu.FraccionOcupantes(j) = Convert.ToDouble(items(1 + j))
            Next

            'finalmente añadimos la ocupacion en la tabla
            If Not mvarOcupaciones.ContainsKey(uso) Then
                ' When a use code repeats, the first row wins, here and in both statistic
                ' tables.
                mvarOcupaciones.Add(uso, newOcu)
            End If

            ' Use 0 is the general row. It supplies the period weights and gets no statistics,
            ' so EspOcupacion(0) and CV2Ocupacion(0) return 0.
            If uso > 0 Then                 '3/dic/13!!hay que excluir el uso cero

                Dim esperanza As Double = 0
                Dim cov2 As Double = 0
                Dim cov2v As Double

                'en este punto ya podremos calcular los valores estadísticos, así que los calculamos para el índice dado

                For j As Integer = 1 To ModeloVida.NumPeriodos
                    ' ProbPeriodo reads the use 0 row, so that row must come before any
                    ' positive use in the file. Otherwise the lookup finds Nothing and this
                    ' line throws. The mean is the sum of fraction times weight over all
                    ' periods.
                    esperanza += newOcu.FraccionOcupantes(j) * ProbPeriodo(j)
                    cov2 += newOcu.FraccionOcupantes(j) ^ 2 * ProbPeriodo(j)

                Next

                If esperanza > 0 Then
                    ' This is the squared coefficient of variation, E[f^2]/E[f]^2 - 1. For
                    ' example, fractions 1,1,1,0,0,0 with weights of 1/6 each give esperanza
                    ' 0.5, cov2 0.5 and cov2v 0.5/0.25 - 1 = 1.
                    cov2v = cov2 / esperanza ^ 2 - 1
                Else
                    ' A zero mean would divide by zero, so 0 is stored instead.
                    cov2v = 0 'No tiene significado pero para no fastidiar nada
                End If

                'si no está el uso ya lo rellenamos también en las hashtables estadísticas
                If Not mvarEsperanza.ContainsKey(uso) Then
                    mvarEsperanza.Add(uso, esperanza)
                End If

                If Not mvarCOV2.ContainsKey(uso) Then
                    mvarCOV2.Add(uso, cov2v)
                End If


            End If

        Next

    End Sub

    ''' <summary>
    ''' Same parsing as above, but the table is read from systemPath\System\TablaOcupacion.csv.
    ''' </summary>
    Public Sub New(ByVal systemPath As String)

        Dim dataPath As String = Path.Combine(systemPath,
                                      "System",
                                      "TablaOcupacion.csv")


        Dim lines() As String = File.ReadAllLines(dataPath)

        'leemos del fichero los datos por línea
        For i As Integer = 1 To lines.Length - 1

            Dim line As String = lines(i)
            Dim items() As String = line.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

            Dim uso As Integer = 0
            Dim newOcu As Ocupacion = New Ocupacion(ModeloVida.NumPeriodos)

            'seleccionamos el segundo elemento, que es la descripción del uso
            uso = Convert.ToInt32(items(0))
            newOcu.NombreUso = items(1)

            'seleccionamos las fracciones de ocupantes de cada periodo
            For j As Integer = 1 To ModeloVida.NumPeriodos
                newOcu.FraccionOcupantes(j) = Convert.ToDouble(items(1 + j))
            Next

            'finalmente añadimos la ocupacion en la tabla
            If Not mvarOcupaciones.ContainsKey(uso) Then
                mvarOcupaciones.Add(uso, newOcu)
            End If

            If uso > 0 Then                 '3/dic/13!!hay que excluir el uso cero

                Dim esperanza As Double = 0
                Dim cov2 As Double = 0
                Dim cov2v As Double

                'en este punto ya podremos calcular los valores estadísticos, así que los calculamos para el índice dado

                For j As Integer = 1 To ModeloVida.NumPeriodos
                    esperanza += newOcu.FraccionOcupantes(j) * ProbPeriodo(j)
                    cov2 += newOcu.FraccionOcupantes(j) ^ 2 * ProbPeriodo(j)

                Next

                If esperanza > 0 Then
                    cov2v = cov2 / esperanza ^ 2 - 1
                Else
                    cov2v = 0 'No tiene significado pero para no fastidiar nada
                End If

                'si no está el uso ya lo rellenamos también en las hashtables estadísticas
                If Not mvarEsperanza.ContainsKey(uso) Then
                    mvarEsperanza.Add(uso, esperanza)
                End If

                If Not mvarCOV2.ContainsKey(uso) Then
                    mvarCOV2.Add(uso, cov2v)
                End If


            End If

        Next

    End Sub

    ''' <summary>
    ''' Devuelve la probabilidad del grupo de edad solicitado
    ''' </summary>
    ''' <param name="i"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ProbPeriodo(ByVal i As Integer) As Double
        ' Periods are numbered 1 to NumPeriodos. Any other value gives a weight of 0 instead
        ' of an error.
        If i <= 0 Or i > NumPeriodos Then
            Return 0
        End If
        'En la tabla de ocupación el uso general es el cero
        Dim newOcu As Ocupacion = CType(mvarOcupaciones(0), Ocupacion)
        ' The weights are the fractions of the general use 0.
        Return newOcu.FraccionOcupantes(i)

    End Function

    ''' <summary>
    ''' Devuelve la esperanza de vida en años de un uso de la ocupación
    ''' </summary>
    ''' <param name="uso">Uso de la ocupaion</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EspOcupacion(ByVal uso As Integer) As Double
        ' A use not in the table, and use 0, give 0.
        If mvarEsperanza.ContainsKey(uso) Then
            Return CType(mvarEsperanza(uso), Double)
        Else
            Return 0
        End If
    End Function

    Public Function CV2Ocupacion(ByVal uso As Integer) As Double
        If mvarCOV2.ContainsKey(uso) Then
            Return CType(mvarCOV2(uso), Double)
        Else
            Return 0
        End If
    End Function

    Public Function MaxOcupacion(ByVal uso As Integer) As Double

        If mvarOcupaciones.ContainsKey(uso) Then

            Dim acum As Double = 0
            Dim newOcu As Ocupacion = CType(mvarOcupaciones(uso), Ocupacion)

            For i As Integer = 1 To ModeloVida.NumPeriodos
                ' The maximum starts at 0, so a row of only negative fractions returns 0.
                acum = Math.Max(acum, newOcu.FraccionOcupantes(i))
            Next
            Return acum

        Else
            Return 0
        End If

    End Function

End Class

Friend Class Ocupacion

    Friend NombreUso As String = ""

    Friend FraccionOcupantes() As Double

    Public Sub New(ByVal NumPeriodos As Integer)
        ' ReDim with NumPeriodos allocates NumPeriodos + 1 slots. Slot 0 stays unused and
        ' periods use 1 to NumPeriodos. If ModeloVida.NumPeriodos is raised after loading,
        ' MaxOcupacion reads past the end of the array.
        ReDim FraccionOcupantes(NumPeriodos)
    End Sub


End Class
