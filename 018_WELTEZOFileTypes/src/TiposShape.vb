''' <summary>
''' Tipo de geometría de un archivo shape y de sus registros, con el código que lleva el archivo.
''' </summary>
<CLSCompliant(True)>
Public Enum TiposShape
    Point = 1
    PolyLine = 3
    Polygon = 5
    MultiPoint = 8
    PointZ = 11
    PolyLineZ = 13
    PolygonZ = 15
    MultiPointZ = 18
    PointM = 21
    PolyLineM = 23
    PolygonM = 25
    ' Polygon records that carry more than the standard's coordinates: codes outside its range.
    POLYGONZExtended = 115
    POLYGONMExtended = 125
    Polygon3DExtended = 135
End Enum

''' <summary>
''' Nombres anteriores de los tipos de shape, con los mismos códigos que TiposShape.
''' </summary>
<CLSCompliant(True)>
Public Module ShapeClass
    Public Enum TipoShape
        Poligono = TiposShape.Polygon
        Multipunto = TiposShape.MultiPoint
    End Enum
End Module
