Imports System.Xml.Serialization

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True),
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=False)>
Public Class Malla

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public IDIntensidad As Integer

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public IDMomento As Integer

    <System.Xml.Serialization.XmlTextAttribute()>
    Public fileName As String

End Class
