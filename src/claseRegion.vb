' Turns a polygon shapefile into a point-lookup table. CreaDeShape projects each polygon part onto
' an integer grid anchored at the shape's lower-left bound, builds a GDI+ Region from it and
' stores a copy of the record's attributes beside it. SacaAtributo and SacaAtributoPreferido map a
' query point onto the same grid and return the attributes, or one preferred field, of the first
' region that contains it. The region list and the attribute list are appended together at the end
' of each part, so equal indices belong to the same part.
Option Strict On
Imports System.Text
Imports System.Drawing

Imports WELTEZO.CopiaProfunda

Imports Crisis.Geometry

<Serializable()>
Public Class claseRegion
    ''' <summary>
    ''' Scale from map units to grid units; construction and lookups both multiply offsets from Xmin
    ''' and Ymin by it.
    ''' </summary>
    Private mvarResolucion As Integer
    ''' <summary>
    ''' One Region per polygon part that converted without error, in record order and then part
    ''' order.
    ''' </summary>
    Private mvarRegiones As ArrayList
    Private mvarRecDBF As ArrayList
    ''' <summary>
    ''' Field index as returned by GetFieldIndex; construction rejects zero or below.
    ''' </summary>
    Private mvarIndiceCampoPreferido As Integer
    ''' <summary>
    ''' Its Xmin and Ymin are the grid origin, and Inside serves as a quick reject before any region
    ''' is tested.
    ''' </summary>
    Private mvarLimites As New Crisis.Geometry.BoundingBox

    ''' <summary>
    ''' Returns Nothing with a message in errores when the shape is not a polygon type or lacks
    ''' campoPreferido. A part that fails to convert is skipped silently, so errores stays empty on
    ''' success.
    ''' </summary>
    Shared Function CreaDeShape(ByVal shapecompleto As Shape, ByVal resolucion As Integer, ByVal campoPreferido As String, _
                                ByRef errores As ArrayList) As claseRegion

        errores = New ArrayList
        If shapecompleto.ShapeType = SHPTpolygon OrElse shapecompleto.ShapeType = SHPTpolygonZ OrElse _
                    shapecompleto.ShapeType = SHPTpolygonM Then
        Else
            errores.Add("El shape pasado no puede convertirse a esta clase")
            Return Nothing
        End If

        Dim numRecords As Integer = shapecompleto.NumRecords
        CreaDeShape = New claseRegion()
        With CreaDeShape
            .mvarLimites = shapecompleto.Bounds
            .mvarIndiceCampoPreferido = shapecompleto.GetFieldIndex(campoPreferido.Trim())

            If .mvarIndiceCampoPreferido <= 0 Then
                errores.Add("El shape no contiene el campo " & campoPreferido.Trim())
                Return Nothing
            End If

            .mvarRegiones = New ArrayList
            .mvarRecDBF = New ArrayList
            .mvarResolucion = resolucion

            Dim numParts As Integer
            Dim poligonos()() As Poligono
            Dim nvertices As Integer
            Dim arrayPolys()() As PointF
            Dim arrayPoly() As PointF
            ' Records and parts are numbered from 1, so index 0 of poligonos and arrayPolys stays
            ' unused.
            For recmio As Integer = 1 To numRecords
                shapecompleto.LeeRecord(recmio, Encoding.Default)
                numParts = shapecompleto.RecordSHP.NumParts
                ReDim poligonos(numParts)
                For jj = 1 To numParts
                    poligonos(jj) = shapecompleto.ConvertToPolygons(recmio, jj)
                Next
                ReDim arrayPolys(numParts)
                For jj = 1 To numParts
                    Try
                        ' Only the first Poligono returned for each part is used.
                        nvertices = poligonos(jj)(1).Nver
                        ReDim arrayPoly(nvertices - 1)
                        arrayPolys(jj) = arrayPoly
                        Dim ivertice As Integer = 0
                        Dim xx As Integer
                        Dim yy As Integer
                        For mm = 1 To nvertices
                            ' Example: with Xmin 100 and resolucion 10, x 100.26 becomes CInt(2.6)
                            ' = 3. A following vertex at 100.31 also gives 3, and if its y matches
                            ' too it is dropped below.
                            xx = CInt((poligonos(jj)(1).Vertice(mm).x - .mvarLimites.Xmin) * .mvarResolucion)
                            yy = CInt((poligonos(jj)(1).Vertice(mm).y - .mvarLimites.Ymin) * .mvarResolucion)
                            If ivertice > 0 Then
                                ' Consecutive vertices that round to the same grid point are
                                ' collapsed, so ivertice counts only distinct neighbours.
                                If xx <> arrayPolys(jj)(ivertice - 1).X Or yy <> arrayPolys(jj)(ivertice - 1).Y Then
                                    arrayPolys(jj)(ivertice).X = xx
                                    arrayPolys(jj)(ivertice).Y = yy
                                    ivertice += 1
                                End If
                            Else
                                arrayPolys(jj)(ivertice).X = xx
                                arrayPolys(jj)(ivertice).Y = yy
                                ivertice += 1
                            End If
                        Next
                        ' Shrinks the array to the vertices kept, so the path gets no trailing
                        ' (0,0) entries.
                        ReDim Preserve arrayPolys(jj)(ivertice - 1)
                        Dim GraphicPath As New System.Drawing.Drawing2D.GraphicsPath
                        GraphicPath.AddPolygon(arrayPolys(jj))
                        Dim Reg As New Region(GraphicPath)
                        ' The Region holds its own copy of the geometry, so the path can be
                        ' released at once.
                        GraphicPath.Dispose()
                        ' RecordDBF holds the record last read, so its values are copied through
                        ' Iguala into a new record kept for this part.
                        Dim recDBF As New DBFRecord(Nothing, 0)
                        recDBF.Iguala(shapecompleto.RecordDBF)
                        .mvarRecDBF.Add(recDBF)
                        .mvarRegiones.Add(Reg)
                    Catch ex As Exception
                    End Try
                Next
            Next
        End With

    End Function

    ''' <summary>
    ''' Returns the whole attribute record of the first region, in construction order, that contains
    ''' Sitio. A point outside the bounds, a point in no region, or any error yields Nothing.
    ''' </summary>
    Function SacaAtributo(ByVal Sitio As PointType) As DBFRecord
        If mvarLimites.Inside(Sitio) = False Then
            Return Nothing
        Else
            Dim iRegion As Integer = 0
            Try
                For Each unaRegion As Region In mvarRegiones
                    ' The point is scaled like the vertices but not rounded, so it is tested
                    ' against the grid polygon at sub-cell precision.
                    If unaRegion.IsVisible(CSng(Sitio.x - mvarLimites.Xmin) * mvarResolucion, CSng(Sitio.y - mvarLimites.Ymin) * mvarResolucion) Then
                        Dim regAtri As DBFRecord = CType(mvarRecDBF.Item(iRegion), DBFRecord)
                        Try
                            Return regAtri
                        Catch ex As System.Exception
                            Throw New System.IndexOutOfRangeException("An attempt has been made to retrieve the value of an inexistent DB field")
                        End Try
                    End If
                    iRegion += 1
                Next
            Catch ex As System.Exception
            End Try
        End If

        Return Nothing

    End Function
    ''' <summary>
    ''' Does the same lookup as SacaAtributo but returns only the preferred field's value. Errors
    ''' while reading the field surface as IndexOutOfRangeException instead of being swallowed.
    ''' </summary>
    Function SacaAtributoPreferido(ByVal Sitio As PointType) As Object
        If mvarLimites.Inside(Sitio) = False Then
            Return Nothing
        Else
            Dim iRegion As Integer = 0
            For Each unaRegion As Region In mvarRegiones
                If unaRegion.IsVisible(CSng(Sitio.x - mvarLimites.Xmin) * mvarResolucion, CSng(Sitio.y - mvarLimites.Ymin) * mvarResolucion) Then
                    Dim regAtri As DBFRecord = CType(mvarRecDBF.Item(iRegion), DBFRecord)
                    Try : Return regAtri.Item(mvarIndiceCampoPreferido) : Catch ex As System.Exception
                        Throw New System.IndexOutOfRangeException("An attempt has been made to retrieve the value of an inexistent DB field")
                    End Try
                End If
                iRegion += 1
            Next
        End If

        Return Nothing


    End Function
    ''' <summary>
    ''' Tests each region for grid point (0,0), which corresponds to the bounds' corner (Xmin,
    ''' Ymin).
    ''' </summary>
    Sub InicializaRegiones()
        Dim contieneOrigen As Boolean
        For Each unaRegion As Region In mvarRegiones
            If unaRegion.IsVisible(0, 0) Then
                contieneOrigen = True
            End If
        Next
    End Sub

End Class
