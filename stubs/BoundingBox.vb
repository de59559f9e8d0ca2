' Stand-in for the outside library Crisis.Geometry, written from its callers in this project.
Imports System.IO

Namespace Crisis.Geometry
    <Serializable()> _
    Public Class BoundingBox
        Public Xmin, Xmax, Ymin, Ymax As Double

        Public Sub New()
        End Sub

        Public Sub New(ByVal newXmin As Double, ByVal newXmax As Double, ByVal newYmin As Double, ByVal newYmax As Double)
            Xmin = newXmin : Xmax = newXmax : Ymin = newYmin : Ymax = newYmax
        End Sub

        Public Sub Iguala(ByVal b As BoundingBox)
            Xmin = b.Xmin : Xmax = b.Xmax : Ymin = b.Ymin : Ymax = b.Ymax
        End Sub

        Public Sub Clear()
            Xmin = 0 : Xmax = 0 : Ymin = 0 : Ymax = 0
        End Sub

        ''' <summary>Shrinks to the overlap with b.</summary>
        Public Sub IntersectWith(ByVal b As BoundingBox)
            Xmin = Math.Max(Xmin, b.Xmin) : Xmax = Math.Min(Xmax, b.Xmax)
            Ymin = Math.Max(Ymin, b.Ymin) : Ymax = Math.Min(Ymax, b.Ymax)
        End Sub

        ''' <summary>Grows to hold b.</summary>
        Public Sub JoinWith(ByVal b As BoundingBox)
            Xmin = Math.Min(Xmin, b.Xmin) : Xmax = Math.Max(Xmax, b.Xmax)
            Ymin = Math.Min(Ymin, b.Ymin) : Ymax = Math.Max(Ymax, b.Ymax)
        End Sub

        ''' <summary>ConBordes: boxes that only touch at an edge or corner count as intersecting.</summary>
        Public Function Intersects(ByVal b As BoundingBox, ByVal ConBordes As Boolean) As Boolean
            If ConBordes Then Return b.Xmin <= Xmax And b.Xmax >= Xmin And b.Ymin <= Ymax And b.Ymax >= Ymin
            Return b.Xmin < Xmax And b.Xmax > Xmin And b.Ymin < Ymax And b.Ymax > Ymin
        End Function

        ''' <summary>True when p lies in the box, edges included.</summary>
        Public Function Inside(ByVal p As PointType) As Boolean
            Return p.x >= Xmin And p.x <= Xmax And p.y >= Ymin And p.y <= Ymax
        End Function

        ''' <summary>Reads four little-endian Doubles in the shapefile's order Xmin, Ymin, Xmax, Ymax
        ''' at the stream's position.</summary>
        Public Sub Lee(ByVal fs As Stream)
            Dim br As New BinaryReader(fs)
            Xmin = br.ReadDouble() : Ymin = br.ReadDouble() : Xmax = br.ReadDouble() : Ymax = br.ReadDouble()
        End Sub

        ''' <summary>Writes the box as Lee reads it, at the stream's position.</summary>
        Public Sub Escribe(ByVal fs As Stream)
            Dim bw As New BinaryWriter(fs)
            bw.Write(Xmin) : bw.Write(Ymin) : bw.Write(Xmax) : bw.Write(Ymax)
        End Sub
    End Class
End Namespace
