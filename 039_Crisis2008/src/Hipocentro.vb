Imports Crisis.Geometry
Imports Crisis2008.Enumeraciones

Namespace Hipocentro

    ''' <summary>
    ''' A point source: its focus, in the same kilometre coordinates as the sites with z the depth,
    ''' and its magnitude.
    ''' </summary>
    <Serializable()> <CLSCompliant(True)> Public Class Hypocenter
        Private mvarFoco As PointType
        Private mvarMagnitud As Double

        Public Sub New(ByVal Foco As PointType, ByVal Magnitud As Double)
            mvarFoco = New PointType(Foco)
            mvarMagnitud = Magnitud
        End Sub

        Public Property Magnitud As Double
            Get
                Return mvarMagnitud
            End Get
            Set(ByVal value As Double)
                mvarMagnitud = value
            End Set
        End Property

        ''' <summary>
        ''' Depth of the focus below the site, as an absolute difference.
        ''' </summary>
        Public Function GetProf(ByVal Sitio As PointType) As Double
            Return System.Math.Abs(mvarFoco.z - Sitio.z)
        End Function

        ''' <summary>
        ''' Epicentral and Joyner-Boore distances are horizontal: a point source has no rupture
        ''' surface beyond its epicentre. The other kinds are the straight distance to the focus.
        ''' </summary>
        Public Function GetDistance(ByVal Sitio As PointType, ByVal Tipo As Enumeraciones.TipoDistancia) As Double
            Dim Dx As Double = mvarFoco.x - Sitio.x
            Dim Dy As Double = mvarFoco.y - Sitio.y
            Select Case Tipo
                Case Enumeraciones.TipoDistancia.Epicentral, Enumeraciones.TipoDistancia.Joyner_Boore
                    Return System.Math.Sqrt(Dx * Dx + Dy * Dy)
                Case Else
                    Return System.Math.Sqrt(Dx * Dx + Dy * Dy + (mvarFoco.z - Sitio.z) ^ 2)
            End Select
        End Function
    End Class

End Namespace
