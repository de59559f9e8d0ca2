Imports Crisis.Geometry
<Serializable()> _
Partial Public Class ObjectSubdivision
    Public Point(0) As PuntoDeCalculo
    Private MaxSize As Double

    ''' <summary>
    ''' Splits into four until the square root of the area drops below MaxSize, then adds the
    ''' centroid weighted by area.
    ''' </summary>
    Private Sub DivRecNueva(ByVal T As Crisis.Geometry.Triangulo)
        'FUNCIÓN AUXILIAR PARA LA RUTINA TRIANGULACION
        Dim S As Double
        Dim SubTR(4) As Triangulo
        S = T.Area(True)
        Dim Lado As Double = System.Math.Sqrt(S)
        If Lado < MaxSize Then
            Me.AddPoint(New PuntoDeCalculo(T.Centroide, S))
        Else
            'Dividir en un nivel más profundo. Empezaremos por nodos M
            SubTR = T.DivideEn4
            For I As Integer = 1 To 4
                DivRecNueva(SubTR(I))
            Next

        End If

    End Sub
    ''' <summary>
    ''' Bisects until the segment is shorter than MaxSize in km, then adds its midpoint weighted by
    ''' length.
    ''' </summary>
    Private Sub DivLinNueva(ByRef P1 As PointType, ByVal P2 As PointType)
        'Subdivide a partir de P1
        Dim M As PointType = P1 + (P2 - P1) / 2
        Dim D As Double = PointType.DistanceKm(P1, P2, 0)
        If D < MaxSize Then
            'Podemos añadir a la matriz
            Me.AddPoint(New PuntoDeCalculo(M, D))
        Else
            DivLinNueva(P1, M)
            DivLinNueva(M, P2)
        End If

    End Sub
    ''' <summary>Añade p al final de Point; Point(0) queda sin usar.</summary>
    Public Sub AddPoint(ByVal p As PuntoDeCalculo)
        Dim n As Integer = NumPoints + 1
        ReDim Preserve Point(n)
        Point(n) = New PuntoDeCalculo(p)
    End Sub
    Public Sub Initialize(ByVal newMaxSize As Double)
        ReDim Point(0)
        MaxSize = newMaxSize
    End Sub
    Public ReadOnly Property NumPoints() As Integer
        Get
            If Point Is Nothing Then Return 0
            ' Point(0) is unused, so the upper bound is the point count.
            Return UBound(Point)
        End Get
    End Property

    Public Sub Subdivide(ByVal Reg As ShapeRecord, Optional ByVal Ifile As Integer = 0)
        'Subdivides Reg to fill points not separated by more than MaxSize. Ifile>0 passes
        'debugging output information to the text file connected to Ifile
        'Ifile es fichero para volcados en caso de crash
        Dim Area As Double
        Dim i As Integer
        Dim j As Integer
        Dim TR() As Triangulo
        Dim Cont As New ArrayList
        ' Resetting here means each call replaces earlier points instead of adding to them.
        Redim Point(0)
        ' Type codes follow the shapefile standard: 5/15 polygon, 3/13 polyline, 1/11 point. Any
        ' other type leaves no points.
        Select Case Reg.ShapeType 'SI ES UN POLIGONO (EN SUPERFICIE) ACEPTA SI ES UNA POLILINEA O CUALQ ES UN SOLO PUNTO...DEBE DE ACEPTAR UNA LINEA..
            Case 5, 15			   ' polygon
                ReDim TR(0)
                Area = 0
                Dim TotalArea As Double = 0
                For j = 1 To Reg.NumParts
                    ' Each ring repeats its first point at the end, so the last point is left out.
                    Dim NumPointsInPart As Integer = Reg(j)
                    Dim Pol As New Poligono(NumPointsInPart - 1)
                    For I = 1 To NumPointsInPart - 1
                        Pol.SetVertex(I, Reg.GetPoint(I, j))
                    Next
                    Pol.PonSentido(-1) 'de forma que no nos pueda salirse ninguna area negativa
                    Area = Pol.Area(True, False)
                    TotalArea += Area
                    If System.Math.Sqrt(Area) > MaxSize Then
                        TR = Pol.Triangulate(Cont, 0)
                        ' If triangulation reports problems, the whole part falls back to a single
                        ' centroid point.
                        If Cont.Count > 0 Then
                            Me.AddPoint(New PuntoDeCalculo(Pol.Centroide, Area))
                            If Ifile > 0 Then
                                PrintLine(Ifile, "Error subdividiendo polígono")
                                For I = 1 To Cont.Count
                                    PrintLine(Ifile, Cont(I - 1).ToString)
                                Next
                                PrintLine(Ifile, "Poligono sin KN")
                                For I = 1 To Pol.Nver
                                    PrintLine(Ifile, Pol.Vertice(I).x, Pol.Vertice(I).y)
                                Next
                            End If

                        Else
                            For I = 1 To UBound(TR)
                                DivRecNueva(TR(I))
                            Next
                        End If


                    Else
                        Me.AddPoint(New PuntoDeCalculo(Pol.Centroide, Area))
                    End If
                Next
                For I = 1 To Me.NumPoints
                    ' Weights are divided by the total area of all parts; for example, parts of
                    ' area 3 and 1 give 0.75 and 0.25. A total area of 0 makes every weight NaN.
                    Point(I).Peso = Point(I).Peso / TotalArea
                Next


            Case 3, 13					 ' polyline
                For j = 1 To Reg.NumParts
                    For I = 1 To Reg(j) - 1
                        Dim P1, P2 As Crisis.Geometry.PointType
                        P1 = Reg.GetPoint(I, j)
                        P2 = Reg.GetPoint(I + 1, j)
                        DivLinNueva(P1, P2)
                    Next
                Next
                Area = Reg.Area
                If Area > 0 Then
                    For I = 1 To Me.NumPoints
                        Point(I).Peso = Point(I).Peso / Area
                    Next
                Else
                    ' Without a positive area, only the first point is kept, with weight 1.
                    ReDim Preserve Point(1)
                    Point(1).Peso = 1
                End If

            Case 1, 11							  ' point
                Me.AddPoint(New PuntoDeCalculo(Reg.GetPoint(1, 0), 1))
        End Select
    End Sub

End Class

Public Structure PuntoDeCalculo
    Public Posicion As Crisis.Geometry.PointType
    Public Peso As Double

    Public Sub New(ByVal newPos As Crisis.Geometry.PointType, ByVal newPeso As Double)
        Posicion = New Crisis.Geometry.PointType
        Posicion.IgualaCon(newPos)
        Peso = newPeso
    End Sub

    Public Sub New(ByVal newPoint As PuntoDeCalculo)
        Posicion = New Crisis.Geometry.PointType
        Posicion.IgualaCon(newPoint.Posicion)
        Peso = newPoint.Peso
    End Sub
End Structure
