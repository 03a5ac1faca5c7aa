Imports WELTEZO.HazardGrid
Imports System.ComponentModel
Imports System.Drawing

<Serializable()> _
    Public Class ConvertidorParametros
    Inherits ExpandableObjectConverter

    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        ' Only Integer is added as a source type, so a packed ARGB value can become a Color; every
        ' other source type is judged by the expandable-object base converter.
        If (sourceType Is GetType(Integer)) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function 'CanConvertFrom


    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf (value) Is Integer Then
            ' Color.FromArgb reads the Integer as alpha in the top byte, then red, green and blue;
            ' for example -16776961 (hex FF0000FF) gives opaque blue.
            Return Color.FromArgb(CType(value, Integer))
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function 'ConvertFrom

    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
        If (destinationType Is GetType(Integer)) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function 'CanConvertTo

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        ' Both the target and the value are checked, so a non-Color value falls through to the
        ' base converter. ToArgb reverses FromArgb, so a round trip keeps all four channels.
        If (destinationType Is GetType(Integer)) AndAlso (TypeOf (value) Is Color) Then
            Return CType(value, Color).ToArgb()
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function 'ConvertTo
End Class
