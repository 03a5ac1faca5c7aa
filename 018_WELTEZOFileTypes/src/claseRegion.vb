' Converts a polygon shapefile into GDI+ regions on a scaled pixel grid, so that a map point can
' be matched to the attribute record of the polygon that contains it. CreaDeShape must be called
' first: it fills two parallel lists, one Region per polygon part and a copy of its DBF record, at
' the same index. SacaAtributo and SacaAtributoPreferido rescale the query point with the same
' bounds and resolution, then test the regions in order. The first hit wins.
Option Strict Off
Option Explicit On 
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports Crisis.Geometry

<System.Serializable()> Public Class claseRegion
    ''' <summary>
    ''' Scale factor from shape units to pixel units; queries must use the same factor the regions
    ''' were built with.
    ''' </summary>
    Private mvarResolucion As Integer
    ''' <summary>
    ''' Regions in build order; entry r belongs to entry r of mvarRecDBF.
    ''' </summary>
    Private mvarRegiones As ArrayList
    Private mvarRecDBF As ArrayList
    Private mvarIndiceCampoPreferido As Integer
    ''' <summary>
    ''' Bounds of the whole shape; Xmin and Ymin are the pixel origin.
    ''' </summary>
    Private mvarLimites As New BoundingBox


    Public Shared Function CreaDeShape(ByVal shapecompleto As WELTEZO.FileTypes.Shape, ByVal resolucion As Integer, ByVal campoPreferido As String, ByRef errores As ArrayList) As claseRegion
        Dim i As Integer
        Dim j As Crisis.Geometry.Poligono()()
        Dim partes As Integer
        Dim LocalRegion As New claseRegion
        Errores = New ArrayList

        Select Case shapecompleto.shapeType
            Case TiposShape.Polygon, TiposShape.PolygonZ, TiposShape.PolygonM
            Case Else
                Errores.Add("El shape pasado no puede convertirse a esta clase")
                Return Nothing
        End Select
        Dim numRegistros As Integer
        numRegistros = shapecompleto.NumRecords
        LocalRegion.mvarLimites = shapecompleto.Bounds
        LocalRegion.mvarIndiceCampoPreferido = shapecompleto.GetFieldIndex(campoPreferido.Trim())
        ' An index of zero or less means the field was not found, so no object is returned.
        If LocalRegion.mvarIndiceCampoPreferido <= 0 Then
            Errores.Add("El shape no contiene el campo " & campoPreferido.Trim() )
            Return Nothing
        End If
        LocalRegion.mvarRegiones = New ArrayList
        LocalRegion.mvarRecDBF = New ArrayList
        LocalRegion.mvarResolucion = resolucion

        For i = 1 To numRegistros
            shapecompleto.LeeRecord(i, System.Text.Encoding.Default)
            partes = shapecompleto.RecordSHP.NumParts
            ' Parts are numbered from 1, so slot 0 stays unused.
            ReDim j(partes)
            Dim jj()() As PointF


            'Encontramos el area de relleno
            Dim k As Integer
            For k = 1 To partes
                j(k) = shapecompleto.ConvertToPolygons(i, k)
            Next
            ReDim jj(partes)
            For k = 1 To partes
                Try
                    Dim p As Integer = j(k)(1).Nver
                    ' Sized for every vertex and trimmed later, after consecutive duplicates are
                    ' dropped.
                    ReDim jj(k)(p - 1)
                    Dim l As Integer = 0

                    For kk As Integer = 1 To p
                        ' With Xmin 100 and resolution 10, x 102.34 becomes 23.4. The Integer
                        ' conversion makes it 23, so nearby vertices can collapse onto one pixel.
                        Dim X As Integer = (j(k)(1).Vertice(kk).x - LocalRegion.mvarLimites.Xmin) * LocalRegion.mvarResolucion
                        Dim y As Integer = (j(k)(1).Vertice(kk).y - LocalRegion.mvarLimites.Ymin) * LocalRegion.mvarResolucion
                        ' A vertex that lands on the same pixel as the one before it is skipped.
                        If l > 0 Then
                            If X <> jj(k)(l - 1).X Or y <> jj(k)(l - 1).Y Then
                                jj(k)(l).X = X
                                jj(k)(l).Y = y
                                l += 1
                            End If
                        Else
                            jj(k)(l).X = X
                            jj(k)(l).Y = y
                            l += 1
                        End If

                    Next
                    ReDim Preserve jj(k)(l - 1)
                    Dim myRegion As Region
                    Using myGraphicsPath As New GraphicsPath()
                        myGraphicsPath.AddPolygon(jj(k))
                        myRegion = New Region(myGraphicsPath)
                    End Using
                    ' Every part of a record stores its own copy of the same DBF record, which
                    ' keeps the two lists the same length.
                    Dim LocalDBFRecord As New DBFRecord(CByte(0), 0)
                    LocalDBFRecord.Iguala(shapecompleto.RecordDBF)
                    ' Both lists are appended only after the region is built. A part that fails
                    ' adds to neither list, so the indices stay aligned.
                    LocalRegion.mvarRecDBF.Add(LocalDBFRecord)
                    LocalRegion.mvarRegiones.Add(myRegion)
                Catch ex As Exception
                End Try

            Next
        Next
        Return LocalRegion
    End Function
    Public Function SacaAtributo(ByVal Sitio As PointType) As DBFRecord
        Dim r As Integer

        Dim localRegion As Region
        Dim LocalDBFRecord As DBFRecord
        ' Points outside the shape bounds are rejected before any region is tested.
        If Not mvarLimites.Inside(Sitio) Then Return Nothing

        r = 0
        Try
            ' Returns the record of the first region containing the point. Any exception inside
            ' the loop yields Nothing.
            For Each localRegion In mvarRegiones
                If localRegion.IsVisible((Sitio.x - mvarLimites.Xmin) * mvarResolucion, (Sitio.y - mvarLimites.Ymin) * mvarResolucion) Then
                    LocalDBFRecord = mvarRecDBF(r)
                    Try
                        Return LocalDBFRecord
                    Catch
                        Throw New IndexOutOfRangeException("An attempt has been made to retrieve the value of an inexistent DB field")
                    End Try
                End If
                r = r + 1
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The return value is untyped and is the value of the preferred field from the matching
    ''' record.
    ''' </summary>
    Public Function SacaAtributoPreferido(ByVal Sitio As PointType)
        Dim r As Integer


        Dim localRegion As Region
        Dim LocalDBFRecord As New DBFRecord(CByte(0), 0)
        If Not mvarLimites.Inside(Sitio) Then Return Nothing

        r = 0
        For Each localRegion In mvarRegiones
            If localRegion.IsVisible((Sitio.x - mvarLimites.Xmin) * mvarResolucion, (Sitio.y - mvarLimites.Ymin) * mvarResolucion) Then
                LocalDBFRecord = mvarRecDBF(r)
                Try
                    ' Indexes the record by the field position found in CreaDeShape. A failure is
                    ' rethrown as IndexOutOfRangeException.
                    Return LocalDBFRecord(mvarIndiceCampoPreferido)
                Catch
                    Throw New IndexOutOfRangeException("An attempt has been made to retrieve the value of an inexistent DB field")
                End Try
            End If
            r = r + 1
        Next
        Return Nothing

    End Function
    Public Sub InicializaRegiones()
        Dim localRegion As Region
        Dim out As Boolean
        ' Runs a hit test at pixel (0,0) on each stored region in turn.
        For Each localRegion In mvarRegiones
            If localRegion.IsVisible(0, 0) Then out = True
        Next
    End Sub


End Class
