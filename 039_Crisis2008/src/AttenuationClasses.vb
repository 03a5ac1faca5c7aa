Imports WELTEZO.RandomFunctions
Imports Crisis2008.NewAttenuation.Parameters

Namespace NewAttenuation.AttenuationClasses

    ''' <summary>
    ''' What the attenuation models share: their parameters by name (every model starts with a
    ''' units coefficient, which divides the intensities, and a sigma truncation), the spectral
    ''' periods of their coefficients (mvarPeriodo, 1-based and ascending), and the interpolation
    ''' between those periods and the truncation of the result.
    ''' </summary>
    <Serializable()> <CLSCompliant(True)> Public MustInherit Class BaseAttenuation
        Public Shared ReadOnly SigmaTruncationName As String = "Sigma truncation"
        Private Const UnitsCoefficientName As String = "Units coefficient"

        Protected mvarParameters As New Hashtable
        Protected mvarUserName As String = ""
        Protected mvarHasChanged As Boolean = True
        Protected mvarPeriodo() As Double

        Protected Sub New()
            Dim Unidades As New ParPrimitive(UnitsCoefficientName, TipoParametro.TDouble, 1.0, 1.0E-20, 1.0E+20)
            mvarParameters.Add(Unidades.Name, Unidades)
            Dim Truncamiento As New ParPrimitive(SigmaTruncationName, TipoParametro.TDouble, 0.0, 0.0, 100.0)
            mvarParameters.Add(Truncamiento.Name, Truncamiento)
        End Sub

        ''' <summary>
        ''' The parameter named Nombre, or Nothing when the model has none of that name.
        ''' </summary>
        Public Function Parameter(ByVal Nombre As String) As IParameter
            Return CType(mvarParameters(Nombre), IParameter)
        End Function

        Public ReadOnly Property UnitsCoefficient As Double
            Get
                Return CDbl(Parameter(UnitsCoefficientName).Value)
            End Get
        End Property

        ''' <summary>
        ''' Standard deviations above the median at which the intensity is cut, 0 for none or when
        ''' the model has removed the parameter.
        ''' </summary>
        Public ReadOnly Property SigmaTruncation As Double
            Get
                Dim p As IParameter = Parameter(SigmaTruncationName)
                If p Is Nothing Then Return 0.0
                Return CDbl(p.Value)
            End Get
        End Property

        ''' <summary>
        ''' Messages about numeric parameters whose value lies outside their limits; empty when
        ''' there is nothing wrong.
        ''' </summary>
        Public Overridable Function Validate() As ArrayList
            Dim Errores As New ArrayList
            For Each p As IParameter In mvarParameters.Values
                Dim Clase As IParameterClass = p.getParameterClass
                If Clase.isPrimitive AndAlso CType(Clase, ParPrimitive).ParameterType <> TipoParametro.TString AndAlso p.Value IsNot Nothing Then
                    If CDbl(p.Value) < CDbl(Clase.getLowerLimit) Or CDbl(p.Value) > CDbl(Clase.getUpperLimit) Then
                        Errores.Add("Parameter " & p.Name & " must be between " & Clase.getLowerLimit.ToString & " and " & Clase.getUpperLimit.ToString)
                    End If
                End If
            Next
            Return Errores
        End Function

        ''' <summary>
        ''' The variable cut at NumSigmas standard deviations above its median (the sign is
        ''' ignored); 0 leaves it untruncated.
        ''' </summary>
        Protected Function Trunca(ByVal v As VariableAleatoria, ByVal NumSigmas As Double) As VariableAleatoria
            If NumSigmas = 0 Then Return v
            v.Truncada = True
            v.Xmin = 0.0
            v.Xmax = v.Central * System.Math.Exp(System.Math.Abs(NumSigmas) * v.Dispersion)
            Return v
        End Function

        ''' <summary>
        ''' Interpolates, or extrapolates outside [T1, T2], the results V1 at period T1 and V2 at
        ''' T2 to period T: the logarithm of the median and the dispersion linearly in the period.
        ''' Equal periods give V1.
        ''' </summary>
        Protected Function InterExtraPolate(ByVal T As Double, ByVal V1 As VariableAleatoria, ByVal T1 As Double, ByVal V2 As VariableAleatoria, ByVal T2 As Double) As VariableAleatoria
            If T1 = T2 Then Return V1
            Dim Frac As Double = (T - T1) / (T2 - T1)
            Dim Salida As VariableAleatoria = V1
            If V1.Central > 0 AndAlso V2.Central > 0 Then
                Salida.Central = System.Math.Exp(System.Math.Log(V1.Central) + Frac * (System.Math.Log(V2.Central) - System.Math.Log(V1.Central)))
            Else
                Salida.Central = V1.Central + Frac * (V2.Central - V1.Central)
            End If
            Salida.Dispersion = V1.Dispersion + Frac * (V2.Dispersion - V1.Dispersion)
            Return Salida
        End Function

        ''' <summary>
        ''' The two periods of mvarPeriodo that bracket T and their indices: the first two below the
        ''' first period, the last one twice at or above the last period.
        ''' </summary>
        Protected Sub SacaPeriodosInterpolacion(ByVal T As Double, ByRef T1 As Double, ByRef T2 As Double, ByRef I1 As Integer, ByRef I2 As Integer)
            Dim N As Integer = UBound(mvarPeriodo)
            If T >= mvarPeriodo(N) Then
                I1 = N
                I2 = N
            ElseIf T <= mvarPeriodo(1) Then
                I1 = 1
                I2 = System.Math.Min(2, N)
            Else
                I2 = 2
                Do While mvarPeriodo(I2) <= T
                    I2 += 1
                Loop
                I1 = I2 - 1
            End If
            T1 = mvarPeriodo(I1)
            T2 = mvarPeriodo(I2)
        End Sub
    End Class

End Namespace
