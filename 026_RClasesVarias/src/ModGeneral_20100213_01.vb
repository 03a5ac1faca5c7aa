Imports WELTEZO.HazardGrid
Imports WELTEZO.Seguro

<CLSCompliant(True)> Public Interface IModGeneral
    ReadOnly Property ListaDeAmenazas() As ArrayList
    ReadOnly Property Temporalidad() As CTempo
    ReadOnly Property ListaDeAmenazasActivas() As ArrayList
End Interface

<CLSCompliant(True)> Public Interface IModParticular
    ReadOnly Property Nombre() As String
    ''' <summary>
    ''' The building is passed ByRef, so the whole instance may be replaced.
    ''' </summary>
    Sub Asegunes(ByRef Ed As DatosEdificio)
End Interface

''' <summary>
''' A hazard model as the evaluation and the buildings use it: its hazards and temporalities, its name
''' and its conditions on a building.
''' </summary>
<CLSCompliant(True)> Public Interface IModeloWELTEZO
    Inherits IModGeneral, IModParticular
End Interface
