Namespace NewAttenuation.DimensionClasses

    ''' <summary>
    ''' Physical dimension of the intensities an attenuation model gives.
    ''' </summary>
    <Serializable()> <CLSCompliant(True)> Public MustInherit Class Dimensione
        Public MustOverride ReadOnly Property Name As String
    End Class

    <Serializable()> <CLSCompliant(True)> Public Class Acceleration
        Inherits Dimensione
        Public Overrides ReadOnly Property Name As String
            Get
                Return "Acceleration"
            End Get
        End Property
    End Class

    <CLSCompliant(True)> Public Class DimensionClassFactory
        ''' <summary>
        ''' The dimension whose name is Nombre, ignoring case, or Nothing when there is none.
        ''' </summary>
        Public Shared Function getDimension(ByVal Nombre As String) As Dimensione
            Dim Conocidas() As Dimensione = {New Acceleration}
            For Each d As Dimensione In Conocidas
                If String.Equals(d.Name, Nombre, StringComparison.OrdinalIgnoreCase) Then Return d
            Next
            Return Nothing
        End Function
    End Class

End Namespace
