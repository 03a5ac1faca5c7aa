Imports System.IO
Imports WELTEZO.FileTypes
Imports WELTEZO.FileTypes.Enumeraciones

''' <summary>
''' Un escenario de un AMENormal: su nombre, su frecuencia y una malla por intensidad y momento.
''' En el archivo van el nombre, la frecuencia y las mallas seguidas (intensidad por fuera,
''' momento por dentro), que es como AMENormal mide la longitud de cada registro.
''' </summary>
Public Class EscenarioNormal
    Public Name As String = ""
    Public Frecuencia As Double = 0

    ''' <summary>
    ''' Mallas del escenario, indexadas (intensidad, momento) desde 1.
    ''' </summary>
    Public mvarGrids(,) As ModGRN

    Public Sub New()
        ReDim mvarGrids(0, 0)
    End Sub

    Public ReadOnly Property NumIntensities() As Integer
        Get
            Return VBUtils.UBound(mvarGrids, 1)
        End Get
    End Property

    Public ReadOnly Property NumMoments() As Integer
        Get
            Return VBUtils.UBound(mvarGrids, 2)
        End Get
    End Property

    ''' <summary>
    ''' Las celdas se escriben en el tipo de cada malla, que debe ser el tipo de variable del AME.
    ''' </summary>
    Public Sub Write(ByVal fs As FileStream)
        Dim bw As New BinaryWriter(fs)
        bw.Write(Name)
        bw.Write(Frecuencia)
        For nInt As Integer = 1 To NumIntensities
            For nMom As Integer = 1 To NumMoments
                mvarGrids(nInt, nMom).WriteNextGRN(fs, GridUtils.VersionesGRNSoportadas.GRN_AMENativo_v2)
            Next
        Next
    End Sub

    Public Sub Read(ByVal fs As FileStream, ByVal varType As TipoVariable, ByVal nInt As Integer, ByVal nMom As Integer)
        Dim br As New BinaryReader(fs)
        Name = br.ReadString
        Frecuencia = br.ReadDouble
        ReDim mvarGrids(nInt, nMom)
        For i As Integer = 1 To nInt
            For m As Integer = 1 To nMom
                mvarGrids(i, m) = New ModGRN(varType)
                mvarGrids(i, m).ReadNextBinaryGRN(fs)
            Next
        Next
    End Sub

    Public Sub Close()
        ReDim mvarGrids(0, 0)
    End Sub
End Class
