#If NETFRAMEWORK Then
Imports System.Runtime.Serialization.Formatters.Binary
#Else
Imports Force.DeepCloner
#End If

''' <summary>
''' Deep copy. A Module, so that inside the WELTEZO namespaces both CopiaProfunda.SuperClon and
''' CopiaProfunda.CopiaProfunda.SuperClon reach it.
''' </summary>
Public Module CopiaProfunda
    ''' <summary>
    ''' A copy that shares nothing with the original. On .NET Framework it goes through
    ''' BinaryFormatter, so the type must be Serializable and NonSerialized fields come back
    ''' empty; on .NET 10, which has no working BinaryFormatter, every field is copied.
    ''' </summary>
    Public Function SuperClon(Of T)(ByVal Objeto As T) As T
#If NETFRAMEWORK Then
        Using ms As New System.IO.MemoryStream
            Dim bf As New BinaryFormatter
            bf.Serialize(ms, Objeto)
            ms.Position = 0
            Return CType(bf.Deserialize(ms), T)
        End Using
#Else
        Return Objeto.DeepClone()
#End If
    End Function
End Module
