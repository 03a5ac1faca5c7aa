Imports Crisis.Geometry

''' <summary>
''' Puntos de una sección transversal de una grilla (ModGRN.SeccionTransversal), en el orden en
''' que se recorren; z es el valor de la grilla en cada punto.
''' </summary>
<CLSCompliant(True), Serializable()>
Public Class SeccionTransversalOblicua
    Private mvarPuntos As New List(Of PointType)

    Public Sub Agregar(ByVal punto As PointType)
        mvarPuntos.Add(punto)
    End Sub

    Public ReadOnly Property NumPuntos() As Integer
        Get
            Return mvarPuntos.Count
        End Get
    End Property

    ''' <summary>Punto i, de 1 a NumPuntos.</summary>
    Public ReadOnly Property Punto(ByVal i As Integer) As PointType
        Get
            Return mvarPuntos(i - 1)
        End Get
    End Property
End Class
