Imports Crisis.Geometry
Imports WELTEZO.FileTypes

''' <summary>
''' Interfaz para las mallas de efectos de sitio
''' </summary>
Public Interface IMallaEfectosSitio

    ''' <summary>
    ''' Devuelve los efectos de sitio en un punto
    ''' </summary>
    Function GetSiteEffectsFromGrid(ByVal punto As PointType, ByVal Periodos() As Double) As IREfectosSitio

    ''' <summary>Devuelve la cabecera de la malla</summary>
    ReadOnly Property MyGridHeader() As GridHeader

    ''' <summary>
    ''' Cierra las listas y el proyecto
    ''' </summary>
    Sub Close()

    ''' <summary>
    ''' Abre una malla para leer de ella
    ''' </summary>
    ''' <param name="fileName">El nombre del archivo</param>
    Function OpenRead(ByVal fileName As String) As ArrayList

    ''' <summary>
    ''' Periodo fundamental del sitio en un punto
    ''' </summary>
    ReadOnly Property PeriodoDeSitio(ByVal punto As PointType) As Double

End Interface
