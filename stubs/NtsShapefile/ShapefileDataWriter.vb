' Stand-in for ShapefileDataWriter and DbaseFileHeader of the package NetTopologySuite.IO.ShapeFile,
' which is not served here. Only the members that part 028 calls; the shapefile itself is written
' by NetTopologySuite.IO.Esri.Shapefile. Linked as source into the projects that use it.
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers

Namespace Global.NetTopologySuite.IO

    ''' <summary>
    ''' Column layout of the .dbf that goes beside the shapefile.
    ''' </summary>
    Public Class DbaseFileHeader
        Friend ReadOnly Campos As New List(Of DbfField)

        Public Property NumRecords As Integer

        ''' <summary>
        ''' Adds a column of dBase type C (text), N (number), F (float), L (logical) or D (date).
        ''' </summary>
        Public Sub AddColumn(fieldName As String, fieldType As Char, fieldLength As Integer, decimalCount As Integer)
            Select Case Char.ToUpperInvariant(fieldType)
                Case "C"c
                    Campos.Add(New DbfCharacterField(fieldName, fieldLength))
                Case "N"c
                    If decimalCount = 0 Then
                        Campos.Add(New DbfNumericInt64Field(fieldName, fieldLength))
                    Else
                        Campos.Add(New DbfNumericDoubleField(fieldName, fieldLength, decimalCount))
                    End If
                Case "F"c
                    Campos.Add(New DbfFloatField(fieldName, fieldLength, decimalCount))
                Case "L"c
                    Campos.Add(New DbfLogicalField(fieldName, fieldLength))
                Case "D"c
                    Campos.Add(New DbfDateField(fieldName, fieldLength))
                Case Else
                    Throw New NotSupportedException($"dBase field type {fieldType}")
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' Writes features to &lt;fileName&gt;.shp/.shx/.dbf with the columns of Header.
    ''' </summary>
    Public Class ShapefileDataWriter
        Private ReadOnly archivo As String

        Public Property Header As DbaseFileHeader

        Public Sub New(fileName As String)
            archivo = fileName
        End Sub

        Public Sub Write(featureCollection As IList(Of IFeature))
            If featureCollection.Count = 0 Then Return
            Dim opciones As New ShapefileWriterOptions(TipoDeForma(featureCollection(0).Geometry), Header.Campos.ToArray())
            Using escritor = Shapefile.OpenWrite(archivo, opciones)
                escritor.Write(featureCollection)
            End Using
        End Sub

        Private Shared Function TipoDeForma(geometria As Geometry) As ShapeType
            Select Case geometria.OgcGeometryType
                Case OgcGeometryType.Point : Return ShapeType.Point
                Case OgcGeometryType.MultiPoint : Return ShapeType.MultiPoint
                Case OgcGeometryType.LineString, OgcGeometryType.MultiLineString : Return ShapeType.PolyLine
                Case OgcGeometryType.Polygon, OgcGeometryType.MultiPolygon : Return ShapeType.Polygon
                Case Else : Throw New NotSupportedException(geometria.GeometryType)
            End Select
        End Function
    End Class

End Namespace
