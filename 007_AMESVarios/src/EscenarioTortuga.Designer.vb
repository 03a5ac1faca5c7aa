Imports System.Xml.Serialization

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True),
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=False)>
Public Class EscenarioTortuga

    Public Name As String

    Public Frequency As Double

    <System.Xml.Serialization.XmlElementAttribute("Malla")>
    Public Malla() As Malla

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public id As Integer

End Class
