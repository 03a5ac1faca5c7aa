Imports Crisis.Geometry
Imports WELTEZO.RandomFunctions
Imports Crisis2008.Hipocentro
Imports Crisis2008.NewAttenuation.DimensionClasses

Namespace NewAttenuation.AttenuationInterfaces

    ''' <summary>
    ''' A ground-motion model: the intensity at a site, as a random variable, for a spectral period
    ''' and a hypocentre, with its ranges of validity and a description.
    ''' </summary>
    <CLSCompliant(True)> Public Interface IAttenuationModel
        ReadOnly Property ShortName As String
        ReadOnly Property DistanceType As Enumeraciones.Enumeraciones.TipoDistancia
        ''' <summary>
        ''' Site is in the kilometre coordinates of the hypocentre; SiteInDegrees is the same site
        ''' in longitude and latitude.
        ''' </summary>
        Function getAcceleration(ByVal Period As Double, ByVal Site As PointType, ByVal SiteInDegrees As PointType, ByVal hypocenter As Hypocenter) As VariableAleatoria
        ReadOnly Property MinimumValidDistance As Double
        ReadOnly Property MaximumValidDistance As Double
        ReadOnly Property MinimumValidMagnitude As Double
        ReadOnly Property MaximumValidMagnitude As Double
        ReadOnly Property OriginalUnits As String
        ReadOnly Property BriefDescription As String
        ReadOnly Property ResidualDistribution As TipoDistribucion
        ReadOnly Property PhysicalDimension As Dimensione
    End Interface

End Namespace
