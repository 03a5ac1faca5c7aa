Imports System.Xml.Serialization
Public Enum TipoUnidad
    ''' <summary>
    ''' Empty is 0, the default; reordering members renumbers them.
    ''' </summary>
    Empty
    Acceleration_of_Gravity
    Gal 'Unidades de acelaración
    m_s2 'Unidades de acelaración
    m_s  'Unidades de velocidad   
    Km_h
    m
    cm
    Pa   'Unidades de Presion
    Psi
    Dimensionless
End Enum
