' Stand-in for the outside library Crisis.Geometry, written from its callers in this project.
Namespace Crisis.Geometry
    ''' <summary>A ring of vertices, 1-based, not closed (the last vertex joins the first).</summary>
    Public Class Poligono
        Private mvarV() As PointType
        Public NombrePol As String = ""

        Public Sub New(ByVal n As Integer)
            ReDim mvarV(n)
        End Sub

        Public ReadOnly Property Nver() As Integer
            Get
                Return UBound(mvarV)
            End Get
        End Property

        ''' <summary>Stores a copy of p.</summary>
        Public Sub SetVertex(ByVal i As Integer, ByVal p As PointType)
            mvarV(i) = New PointType(p.x, p.y, p.z)
        End Sub

        Public Function Vertice(ByVal i As Integer) As PointType
            Return mvarV(i)
        End Function

        Public Sub IgualaCon(ByVal pol As Poligono)
            ReDim mvarV(pol.Nver)
            For i As Integer = 1 To pol.Nver
                SetVertex(i, pol.Vertice(i))
            Next
            NombrePol = pol.NombrePol
        End Sub

        ''' <summary>Positive for a clockwise ring (a shapefile's outer ring), negative for a counter-clockwise
        ''' one (a hole). Absoluta drops the sign; EnKm gives km2, reading x, y as lon/lat degrees (KiloNormaliza).</summary>
        Public Function Area(Optional ByVal Absoluta As Boolean = False, Optional ByVal EnKm As Boolean = False) As Double
            Dim s As Double = 0
            For i As Integer = 1 To Nver
                Dim a As PointType = mvarV(i), b As PointType = mvarV(i Mod Nver + 1)
                If EnKm Then a = a.KiloNormaliza(mvarV(1)) : b = b.KiloNormaliza(mvarV(1))
                s += (b.x * a.y - a.x * b.y) / 2
            Next
            If Absoluta Then Return Math.Abs(s)
            Return s
        End Function

        ''' <summary>s = -1 makes the ring clockwise, s = 1 counter-clockwise, reversing the vertices if needed.</summary>
        Public Sub PonSentido(ByVal s As Integer)
            If Area() * s > 0 Then Array.Reverse(mvarV, 1, Nver)
        End Sub

        ''' <summary>The area centroid (z = 0).</summary>
        Public Function Centroide() As PointType
            Dim c As New PointType(0, 0, 0)
            For i As Integer = 1 To Nver
                Dim a As PointType = mvarV(i), b As PointType = mvarV(i Mod Nver + 1)
                Dim k As Double = b.x * a.y - a.x * b.y
                c.x += (a.x + b.x) * k : c.y += (a.y + b.y) * k
            Next
            Return c / (6 * Area())
        End Function

        ''' <summary>Ear clipping: 1-based triangles (element 0 unused) running the ring's way. Each fault met
        ''' adds a message to problems. n is not used (every caller passes 0).</summary>
        Public Function Triangulate(ByVal problems As ArrayList, ByVal n As Integer) As Triangulo()
            Dim T(0) As Triangulo
            If Nver < 3 Then problems.Add(NombrePol & ": fewer than 3 vertices") : Return T
            Dim sentido As Integer = Math.Sign(Area())
            Dim L As New System.Collections.Generic.List(Of PointType)
            For i As Integer = 1 To Nver
                L.Add(mvarV(i))
            Next
            Do While L.Count > 3
                Dim oreja As Integer = -1
                For i As Integer = 0 To L.Count - 1
                    Dim a As PointType = L((i + L.Count - 1) Mod L.Count), b As PointType = L(i), c As PointType = L((i + 1) Mod L.Count)
                    ' An ear turns the ring's way (or not at all) and holds no other vertex, edges included.
                    If New Triangulo(a, b, c).Area(False) * sentido < 0 Then Continue For
                    oreja = i
                    For Each p As PointType In L
                        If Not (p Is a Or p Is b Or p Is c) AndAlso Toca(a, b, c, p) Then oreja = -1 : Exit For
                    Next
                    If oreja >= 0 Then Exit For
                Next
                If oreja < 0 Then problems.Add(NombrePol & ": no ear found with " & L.Count & " vertices left") : Return T
                ReDim Preserve T(UBound(T) + 1)
                T(UBound(T)) = New Triangulo(L((oreja + L.Count - 1) Mod L.Count), L(oreja), L((oreja + 1) Mod L.Count))
                L.RemoveAt(oreja)
            Loop
            ReDim Preserve T(UBound(T) + 1)
            T(UBound(T)) = New Triangulo(L(0), L(1), L(2))
            Return T
        End Function

        ' True when p lies in triangle a b c or on its edges.
        Private Shared Function Toca(ByVal a As PointType, ByVal b As PointType, ByVal c As PointType, ByVal p As PointType) As Boolean
            Dim s1 As Double = New Triangulo(a, b, p).Area(False), s2 As Double = New Triangulo(b, c, p).Area(False), s3 As Double = New Triangulo(c, a, p).Area(False)
            Return Not ((s1 < 0 Or s2 < 0 Or s3 < 0) And (s1 > 0 Or s2 > 0 Or s3 > 0))
        End Function
    End Class
End Namespace
