''' <summary>
''' Enumerations shared by the hazard and attenuation parts. Where the callers use two names for
''' one thing (the data reader sets one and the computation tests the other), both names carry the
''' same value.
''' </summary>
<CLSCompliant(True)> Public Module Enumerations

    ''' <summary>
    ''' Geometry of a seismic source. The data file's zone codes 0, 1 and 2 (wide zone, band with
    ''' associated seismicity, point) are the area, line and point sources.
    ''' </summary>
    Public Enum TipoSource
        sinDefinir = 0
        Area = 1
        Line = 2
        Point = 3
        Fault = 4
        ALEATORY = 5
        ZonaAmplia = Area
        ZonaConSismicidadAsociada = Line
        ZonaPuntual = Point
    End Enum

    ''' <summary>
    ''' Computation sites: a rectangular grid or a list of sites read from a file.
    ''' </summary>
    Public Enum TipoSitios
        Grid = 0
        List = 1
        Rectangulo = Grid
        ListaSitios = List
    End Enum

    ''' <summary>
    ''' Occurrence process of a source: Poisson (truncated Gutenberg-Richter) or characteristic.
    ''' </summary>
    Public Enum TipoProceso
        Poisson = 1
        Caracteristico = 2
        Caracteristica = Caracteristico
    End Enum

    ''' <summary>
    ''' Source-to-site distance. The numbers are the codes of the data and table files: 1 (and 0)
    ''' Joyner-Boore, 2 rupture, 3 seismogenic, 4 epicentral; focal distance follows.
    ''' </summary>
    Public Enum TipoDistancia
        Sin_definir = 0
        Rjb = 1
        Rrup = 2
        Rseis = 3
        Repi = 4
        Rfoc = 5
        CualquierFuncionAtenuacion = 6
        Jb = Rjb
    End Enum

    ''' <summary>
    ''' Plane a source is projected on to be triangulated: 1 is XY, 2 is XZ and 3 is YZ.
    ''' </summary>
    Public Enum TipoCoor
        Ninguno = 0
        LatitudY0 = 1
        LongitudX0 = 2
        ProfundidadZ0 = 3
    End Enum

End Module
