Imports System.IO

''' <summary>
''' Campos privados de AMEParametrico y la escritura de su archivo (IHazardEntries).
''' </summary>
Partial Public Class AMEParametrico
    Implements IHazardEntries

    ''' <summary>
    ''' Modelos de atenuación y periodos que comparten todos los escenarios.
    ''' </summary>
    Private Atenua As DatosExtraParametrico
    Private mvarEscPar As EscenarioParametrico
    Private mvarFs As FileStream

    ''' <summary>
    ''' Posición de cada escenario en el archivo más uno, desde 1.
    ''' </summary>
    Private mvarPointers() As Long
End Class
