''' <summary>
''' Numerical routines of the hazard computation: angles, the magnitude density, Simpson
''' integration over magnitude, Laguerre concentrations and the Delaunay split of a polygon into
''' triangles. Arrays are 1-based. Inside namespace Crisis.Math the name Math is this module, so
''' the framework's functions are called as System.Math.
''' </summary>
<CLSCompliant(True)> Public Module Math

    ''' <summary>
    ''' Angle of the vector (x, y) measured counter-clockwise from the x axis, in radians from 0 up
    ''' to 2*pi. The null vector gives 0.
    ''' </summary>
    Public Function Atn2(ByVal x As Double, ByVal y As Double) As Double
        If x = 0 AndAlso y = 0 Then Return 0.0
        Dim Angulo As Double = System.Math.Atan2(y, x)
        If Angulo < 0 Then Angulo += 2 * System.Math.PI
        Return Angulo
    End Function

    ''' <summary>
    ''' Probability density of magnitude M for a Gutenberg-Richter law with slope Beta truncated
    ''' between M0 and Mu, so that it integrates to 1 over [M0, Mu]. Outside that range it is 0.
    ''' </summary>
    Public Function PM(ByVal M As Double, ByVal M0 As Double, ByVal Beta As Double, ByVal Mu As Double) As Double
        If M < M0 OrElse M > Mu OrElse Mu <= M0 Then Return 0.0
        If Beta = 0 Then Return 1.0 / (Mu - M0)
        Return Beta * System.Math.Exp(-Beta * (M - M0)) / (1.0 - System.Math.Exp(-Beta * (Mu - M0)))
    End Function

    ''' <summary>
    ''' Integral of the values F(1..N), sampled every H, by Simpson's one-third rule. With an even
    ''' number of points the last interval is added by the trapezoidal rule.
    ''' </summary>
    Public Function SimpsonTercioVector(ByVal F() As Double, ByVal N As Integer, ByVal H As Double) As Double
        Return Simpson(Function(i) F(i), N, H)
    End Function

    ''' <summary>
    ''' Same as SimpsonTercioVector on column Columna of F, that is F(1..N, Columna).
    ''' </summary>
    Public Function SimpsonTercioMatriz(ByVal F(,) As Double, ByVal Columna As Integer, ByVal N As Integer, ByVal H As Double) As Double
        Return Simpson(Function(i) F(i, Columna), N, H)
    End Function

    Private Function Simpson(ByVal F As Func(Of Integer, Double), ByVal N As Integer, ByVal H As Double) As Double
        If N < 2 Then Return 0.0
        Dim Ultimo As Integer = N
        Dim Suma As Double = 0.0
        If N Mod 2 = 0 Then
            Ultimo = N - 1
            Suma = 0.5 * H * (F(N - 1) + F(N))
        End If
        If Ultimo < 3 Then Return Suma
        Dim S As Double = F(1) + F(Ultimo)
        For i As Integer = 2 To Ultimo - 1
            S += If(i Mod 2 = 0, 4.0, 2.0) * F(i)
        Next
        Return Suma + S * H / 3.0
    End Function

    ''' <summary>
    ''' Part of the integral of the curve F(1..N), sampled at M0, M0+DM, ..., that lies between
    ''' magnitudes MInf and MSup, with F taken as linear between samples. The limits are clipped to
    ''' the sampled range; MSup below MInf gives a negative value.
    ''' </summary>
    Public Function CalContriV(ByVal MInf As Double, ByVal MSup As Double, ByVal F() As Double, ByVal M0 As Double, ByVal DM As Double, ByVal N As Integer) As Double
        If N < 2 OrElse DM <= 0 Then Return 0.0
        If MSup < MInf Then Return -CalContriV(MSup, MInf, F, M0, DM, N)
        Dim MFin As Double = M0 + (N - 1) * DM
        Dim A As Double = System.Math.Max(MInf, M0)
        Dim B As Double = System.Math.Min(MSup, MFin)
        If B <= A Then Return 0.0
        Dim Suma As Double = 0.0
        For i As Integer = 1 To N - 1
            Dim Xi As Double = M0 + (i - 1) * DM
            Dim Izq As Double = System.Math.Max(A, Xi)
            Dim Der As Double = System.Math.Min(B, Xi + DM)
            If Der > Izq Then
                Dim Fi As Double = F(i) + (F(i + 1) - F(i)) * (Izq - Xi) / DM
                Dim Fd As Double = F(i) + (F(i + 1) - F(i)) * (Der - Xi) / DM
                Suma += 0.5 * (Fi + Fd) * (Der - Izq)
            End If
        Next
        Return Suma
    End Function

    ''' <summary>
    ''' Gauss-Laguerre concentrations of a gamma variable with shape P and rate Alfa (mean P / Alfa):
    ''' N values (index 1 to N) with weights adding up to 1 that reproduce its first 2N-1 moments.
    ''' The values are the eigenvalues of the Jacobi matrix of the Laguerre polynomials of order
    ''' P - 1, divided by Alfa, and each weight is the squared first component of its eigenvector.
    ''' </summary>
    Public Function LAGUER(ByVal N As Integer, ByVal P As Double, ByVal Alfa As Double) As WELTEZO.RandomFunctions.ProbabilityConcentration()
        Dim Jacobi As MathNet.Numerics.LinearAlgebra.Matrix(Of Double) = MathNet.Numerics.LinearAlgebra.Matrix(Of Double).Build.Dense(N, N)
        For k As Integer = 1 To N
            Jacobi(k - 1, k - 1) = 2 * k - 1 + (P - 1)
            If k < N Then
                Jacobi(k - 1, k) = System.Math.Sqrt(k * (k + P - 1))
                Jacobi(k, k - 1) = Jacobi(k - 1, k)
            End If
        Next
        Dim Evd = Jacobi.Evd(MathNet.Numerics.LinearAlgebra.Symmetricity.Symmetric)
        Dim Salida(N) As WELTEZO.RandomFunctions.ProbabilityConcentration
        For k As Integer = 1 To N
            Salida(k).Value = Evd.EigenValues(k - 1).Real / Alfa
            Salida(k).Weight = Evd.EigenVectors(0, k - 1) ^ 2
        Next
        Return Salida
    End Function

    ''' <summary>
    ''' Centre (X0, Y0) and squared radius Rsq of the circle through three points. Collinear
    ''' points leave all three at -999.
    ''' </summary>
    Public Sub Circum(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double,
                      ByVal X3 As Double, ByVal Y3 As Double, ByRef X0 As Double, ByRef Y0 As Double, ByRef Rsq As Double)
        X0 = -999
        Y0 = -999
        Rsq = -999
        Dim F1m As Double = X3 - X1
        Dim F1k As Double = Y3 - Y1
        Dim F2m As Double = X2 - X1
        Dim F2k As Double = Y2 - Y1
        Dim Deter As Double = F1m * F2k - F2m * F1k
        If Deter = 0 Then Exit Sub
        ' The centre is where the perpendicular bisectors of edges 1-3 and 1-2 meet.
        Dim Z1 As Double = 0.5 * (Y1 + Y3) * F1k + 0.5 * (X1 + X3) * F1m
        Dim Z2 As Double = 0.5 * (Y1 + Y2) * F2k + 0.5 * (X1 + X2) * F2m
        X0 = (Z1 * F2k - Z2 * F1k) / Deter
        Y0 = -(Z1 * F2m - Z2 * F1m) / Deter
        Rsq = (X1 - X0) ^ 2 + (Y1 - Y0) ^ 2
    End Sub

    ''' <summary>
    ''' Splits the polygon of N points listed counter-clockwise in Ixy (indices into the columns of
    ''' xy, whose rows 1 and 2 hold x and y) into M triangles by clipping one Delaunay ear at a
    ''' time. Ixy3(1..3, k) receives the vertices of triangle k. Ixy is consumed.
    ''' </summary>
    Public Sub Deldivide(ByVal N As Integer, ByVal Ixy() As Short, ByVal xy(,) As Double, ByRef M As Integer, ByVal Ixy3(,) As Short)
        M = 0
        Dim Quedan As Integer = N
        For k As Integer = N To 3 Step -1
            M += 1
            Delsplit(Quedan, Ixy, xy, Ixy3, M)
        Next
    End Sub

    ''' <summary>
    ''' Records in column NCol the first ear whose triangle passes the Delaunay test, removes its
    ''' middle vertex from Ixy and lowers N by one. With three points left it records them.
    ''' </summary>
    Private Sub Delsplit(ByRef N As Integer, ByVal Ixy() As Short, ByVal xy(,) As Double, ByVal Ixy3(,) As Short, ByVal NCol As Integer)
        If N = 3 Then
            For k As Integer = 1 To 3
                Ixy3(k, NCol) = Ixy(k)
                Ixy(k) = 0
            Next
            N = 0
            Exit Sub
        End If
        For i As Integer = 1 To N
            Dim Anterior As Integer = If(i = 1, N, i - 1)
            Dim Siguiente As Integer = If(i = N, 1, i + 1)
            If EsDelaunay(N, Ixy, xy, Ixy(Anterior), Ixy(i), Ixy(Siguiente)) Then
                Ixy3(1, NCol) = Ixy(Anterior)
                Ixy3(2, NCol) = Ixy(i)
                Ixy3(3, NCol) = Ixy(Siguiente)
                For j As Integer = i To N - 1
                    Ixy(j) = Ixy(j + 1)
                Next
                Ixy(N) = 0
                N -= 1
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' True when the points J1, J2, J3 turn counter-clockwise and no other point of the polygon
    ''' lies strictly inside their circumscribed circle.
    ''' </summary>
    Private Function EsDelaunay(ByVal N As Integer, ByVal Ixy() As Short, ByVal xy(,) As Double, ByVal J1 As Integer, ByVal J2 As Integer, ByVal J3 As Integer) As Boolean
        Dim X1 As Double = xy(1, J1), Y1 As Double = xy(2, J1)
        Dim X2 As Double = xy(1, J2), Y2 As Double = xy(2, J2)
        Dim X3 As Double = xy(1, J3), Y3 As Double = xy(2, J3)
        Dim Area As Double = (X2 - X1) * (Y3 - Y1) - (X3 - X1) * (Y2 - Y1)
        If Area <= 0 Then Return False
        Dim X0, Y0, Rsq As Double
        Circum(X1, Y1, X2, Y2, X3, Y3, X0, Y0, Rsq)
        If Rsq = -999 Then Return False
        For j As Integer = 1 To N
            Dim P As Integer = Ixy(j)
            Dim Xp As Double = xy(1, P), Yp As Double = xy(2, P)
            If (Xp = X1 AndAlso Yp = Y1) OrElse (Xp = X2 AndAlso Yp = Y2) OrElse (Xp = X3 AndAlso Yp = Y3) Then Continue For
            If (Xp - X0) ^ 2 + (Yp - Y0) ^ 2 < Rsq * (1 - 0.000000001) Then Return False
        Next
        Return True
    End Function

End Module
