''' <summary>
''' Enumeraciones de las grillas: formatos de archivo que leen y escriben ModGRN y GridHeader, y
''' métodos con que se sacan valores de una grilla.
''' </summary>
<CLSCompliant(True)>
Public Module GridUtils

    ''' <summary>
    ''' Formato de un archivo de grilla; ModGRN.getID y ModGRN.getVersion pasan de uno a otro.
    ''' </summary>
    Public Enum VersionesGRNSoportadas
        NoSoportada = 0
        Surfer6ASCII = 1
        Surfer6Binario = 2
        Surfer7Binario = 3
        Colombia = 4
        GRNByte = 5
        GRNShort = 6
        GRNInteger = 7
        GRNLong = 8
        GRNDouble = 9
        GridV4x = 10
        GRN_AMENativo_v2 = 11
        BINARIO_CON_CABEZAS = 12
        amePrm1 = 13
    End Enum

    ''' <summary>
    ''' LowerBounds toma el nodo inferior izquierdo de la celda, Closest el nodo más cercano y
    ''' BiCuadratic pondera los cuatro nodos de la celda. Los otros nombres son los que usan las
    ''' demás partes para esos mismos métodos. EsListaDeSitios busca el sitio de coordenadas
    ''' iguales en una lista.
    ''' </summary>
    Public Enum TipoInterpolacion
        LowerBounds = 1
        BiCuadratic = 2
        Closest = 3
        EsListaDeSitios = 4
        Bilineal = BiCuadratic
        InverseWeighting = BiCuadratic
        Nearest = Closest
        VecinoMasCercano = Closest
    End Enum

End Module
