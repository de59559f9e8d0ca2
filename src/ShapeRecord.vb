Imports System.IO
Imports Crisis.Geometry

''' <summary>
''' Un registro (objeto) de un archivo .shp: tipo, caja, partes y puntos (en base 1),
''' con Z y M cuando el tipo y el contenido los traen.
''' </summary>
<Serializable()> _
Public Class ShapeRecord
    Public ShapeType As Integer
    Public Box As New BoundingBox
    Public NumParts As Integer
    ''' <summary>Longitud del contenido en palabras de 16 bits, como la da el encabezado del registro.</summary>
    Public ContentLength As Integer
    ' Parts(j) es el índice (base 1) del primer punto de la parte j; Parts(0) = 1 sirve a los tipos punto.
    Private Parts() As Integer = {1}
    Private Points() As PointType = New PointType(0) {}
    Private M() As Double = New Double(0) {}
    Private Zmin, Zmax, Mmin, Mmax As Double
    Private HasM As Boolean

    Public Sub New(ByVal newShapeType As Integer)
        ShapeType = newShapeType
    End Sub

    ''' <summary>Número de puntos de la parte (base 1); la parte 0 de los tipos punto los tiene todos.</summary>
    Default Public ReadOnly Property Item(ByVal part As Integer) As Integer
        Get
            If part < NumParts Then Return Parts(part + 1) - Parts(part)
            Return UBound(Points) + 1 - Parts(part)
        End Get
    End Property

    Public Function GetPoint(ByVal i As Integer, ByVal part As Integer) As PointType
        Return Points(Parts(part) + i - 1)
    End Function

    ''' <summary>Polilínea: longitud en km. Polígono: área (horario positivo, huecos negativos). Otros: 0.</summary>
    Public ReadOnly Property Area() As Double
        Get
            Dim a As Double = 0
            Dim p1, p2 As PointType
            For j As Integer = 1 To NumParts
                For i As Integer = 1 To Item(j) - 1
                    p1 = GetPoint(i, j)
                    p2 = GetPoint(i + 1, j)
                    If ShapeType Mod 10 = 3 Then
                        a += PointType.DistanceKm(p1, p2, 0)
                    Else
                        a += (p2.x * p1.y - p1.x * p2.y) / 2
                    End If
                Next
            Next
            Return a
        End Get
    End Property

    ''' <summary>Par-impar sobre todas las partes, con la regla de cruces de Shape.InsideShape.</summary>
    Public Function InsideShapePolygon(ByVal p As PointType) As Boolean
        Dim dentro As Boolean = False
        Dim a, b As PointType
        Dim n As Integer
        For j As Integer = 1 To NumParts
            n = Item(j)
            For i As Integer = 1 To n
                a = GetPoint(i, j)
                b = GetPoint(i Mod n + 1, j)
                If (a.y > p.y) <> (b.y > p.y) Then
                    If ((a.x - p.x) * (b.y - p.y) - (b.x - p.x) * (a.y - p.y)) / (b.y - a.y) > 0 Then dentro = Not dentro
                End If
            Next
        Next
        Return dentro
    End Function

    Public Sub Iguala(ByVal rec As ShapeRecord)
        ShapeType = rec.ShapeType
        Box.Iguala(rec.Box)
        NumParts = rec.NumParts
        ContentLength = rec.ContentLength
        Parts = CType(rec.Parts.Clone(), Integer())
        Points = CType(rec.Points.Clone(), PointType())
        M = CType(rec.M.Clone(), Double())
        Zmin = rec.Zmin : Zmax = rec.Zmax : Mmin = rec.Mmin : Mmax = rec.Mmax
        HasM = rec.HasM
    End Sub

    Public Sub LeePoint(ByVal fs As FileStream)
        Lee(fs)
    End Sub
    Public Sub LeePointZ(ByVal fs As FileStream)
        Lee(fs)
    End Sub
    Public Sub LeeMultiPoint(ByVal fs As FileStream)
        Lee(fs)
    End Sub
    Public Sub LeeMultiPointZ(ByVal fs As FileStream)
        Lee(fs)
    End Sub
    Public Sub LeePolygonPolyLine(ByVal fs As FileStream)
        Lee(fs)
    End Sub
    Public Sub LeePolygonPolylineZ(ByVal fs As FileStream)
        Lee(fs)
    End Sub

    ''' <summary>
    ''' Lee el registro en la posición del flujo: encabezado big-endian (número, longitud) y el
    ''' contenido little-endian según su tipo (ShapeType Mod 10: 1 punto, 3 polilínea, 5 polígono,
    ''' 8 multipunto; más de 10 trae Z). M se lee si el contenido sigue después de las Z.
    ''' </summary>
    Private Sub Lee(ByVal fs As FileStream)
        Dim br As New BinaryReader(fs)
        Dim i As Integer
        br.ReadInt32()
        ContentLength = System.Net.IPAddress.NetworkToHostOrder(br.ReadInt32())
        Dim fin As Long = fs.Position + 2L * ContentLength
        ShapeType = br.ReadInt32()
        Dim EsPunto As Boolean = (ShapeType Mod 10 = 1)
        NumParts = 0
        If EsPunto Then
            ReDim Points(1)
        Else
            Box.Lee(fs)
            If ShapeType Mod 10 <> 8 Then NumParts = br.ReadInt32()
            ReDim Points(br.ReadInt32())
        End If
        ReDim Parts(NumParts)
        Parts(0) = 1
        For i = 1 To NumParts
            Parts(i) = br.ReadInt32() + 1
        Next
        For i = 1 To UBound(Points)
            Points(i) = New PointType(br.ReadDouble(), br.ReadDouble(), 0)
        Next
        ' La caja de un punto es el punto mismo, para que crezca la caja del encabezado.
        If EsPunto Then Box = New BoundingBox(Points(1).x, Points(1).x, Points(1).y, Points(1).y)
        If ShapeType > 10 And Not EsPunto Then Zmin = br.ReadDouble() : Zmax = br.ReadDouble()
        For i = 1 To UBound(Points)
            If ShapeType > 10 Then Points(i).z = br.ReadDouble()
        Next
        HasM = fs.Position < fin
        ReDim M(UBound(Points))
        If HasM And Not EsPunto Then Mmin = br.ReadDouble() : Mmax = br.ReadDouble()
        For i = 1 To UBound(Points)
            If HasM Then M(i) = br.ReadDouble()
        Next
    End Sub

    ''' <summary>Escribe encabezado (número y longitud, big-endian) y contenido en la posición del flujo.</summary>
    Public Sub Escribe(ByVal fs As FileStream, ByVal recordNumber As Integer)
        Dim bw As New BinaryWriter(fs)
        Dim i As Integer
        Dim EsPunto As Boolean = (ShapeType Mod 10 = 1)
        bw.Write(System.Net.IPAddress.NetworkToHostOrder(recordNumber))
        bw.Write(System.Net.IPAddress.NetworkToHostOrder(ContentLength))
        bw.Write(ShapeType)
        If Not EsPunto Then
            Box.Escribe(fs)
            If ShapeType Mod 10 <> 8 Then bw.Write(NumParts)
            bw.Write(UBound(Points))
        End If
        For i = 1 To NumParts
            bw.Write(Parts(i) - 1)
        Next
        For i = 1 To UBound(Points)
            bw.Write(Points(i).x) : bw.Write(Points(i).y)
        Next
        If ShapeType > 10 And Not EsPunto Then bw.Write(Zmin) : bw.Write(Zmax)
        For i = 1 To UBound(Points)
            If ShapeType > 10 Then bw.Write(Points(i).z)
        Next
        If HasM And Not EsPunto Then bw.Write(Mmin) : bw.Write(Mmax)
        For i = 1 To UBound(Points)
            If HasM Then bw.Write(M(i))
        Next
    End Sub
End Class
