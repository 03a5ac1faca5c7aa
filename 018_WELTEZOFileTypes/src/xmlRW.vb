Imports System.Xml

''' <summary>
''' Arma un documento XML elemento por elemento y lo guarda.
''' </summary>
''' <remarks>
''' addKE devuelve el número del elemento creado, que sirve de padre a los siguientes; el padre 0
''' es el documento mismo.
''' </remarks>
<CLSCompliant(True)>
Public Class xmlRW
    Private mvarDoc As New XmlDocument
    Private mvarNodos As New List(Of XmlNode)

    Public Sub New()
        mvarDoc.AppendChild(mvarDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
        mvarNodos.Add(mvarDoc)
    End Sub

    ''' <summary>
    ''' Agrega el elemento key bajo el elemento padre. Un elemento que no es nodo lleva value como
    ''' texto.
    ''' </summary>
    Public Function addKE(ByVal key As String, ByVal value As String, ByVal padre As Integer, Optional ByVal esNodo As Boolean = False) As Integer
        Dim elemento As XmlElement = mvarDoc.CreateElement(key)
        If Not esNodo Then elemento.InnerText = value
        mvarNodos(padre).AppendChild(elemento)
        mvarNodos.Add(elemento)
        Return mvarNodos.Count - 1
    End Function

    Public Sub writeXML(ByVal archivo As String)
        mvarDoc.Save(archivo)
    End Sub
End Class
