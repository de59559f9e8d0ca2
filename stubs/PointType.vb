' Stand-in for the outside library Crisis.Geometry, written from its callers in this project.
Namespace Crisis.Geometry
    <Serializable()> _
    Public Class PointType
        Public x, y, z As Double
        Private Const RadioTierraKm As Double = 6371.0

        Public Sub New()
        End Sub

        Public Sub New(ByVal newX As Double, ByVal newY As Double, ByVal newZ As Double)
            x = newX : y = newY : z = newZ
        End Sub

        Public Sub IgualaCon(ByVal p As PointType)
            x = p.x : y = p.y : z = p.z
        End Sub

        ''' <summary>Offset from Ref in km (x east, y north), reading x as longitude and y as latitude
        ''' in degrees: an equirectangular approximation at the mean latitude. z is kept.</summary>
        Public Function KiloNormaliza(ByVal Ref As PointType) As PointType
            Dim kmPorGrado As Double = RadioTierraKm * Math.PI / 180
            Return New PointType((x - Ref.x) * kmPorGrado * Math.Cos((y + Ref.y) / 2 * Math.PI / 180), _
                                 (y - Ref.y) * kmPorGrado, z)
        End Function

        ''' <summary>Distance in km between two lon/lat points. n is not used (every caller passes 0).</summary>
        Public Shared Function DistanceKm(ByVal p1 As PointType, ByVal p2 As PointType, ByVal n As Integer) As Double
            Dim d As PointType = p2.KiloNormaliza(p1)
            Return Math.Sqrt(d.x * d.x + d.y * d.y)
        End Function

        Public Shared Operator +(ByVal p1 As PointType, ByVal p2 As PointType) As PointType
            Return New PointType(p1.x + p2.x, p1.y + p2.y, p1.z + p2.z)
        End Operator

        Public Shared Operator -(ByVal p1 As PointType, ByVal p2 As PointType) As PointType
            Return New PointType(p1.x - p2.x, p1.y - p2.y, p1.z - p2.z)
        End Operator

        Public Shared Operator *(ByVal p As PointType, ByVal f As Double) As PointType
            Return New PointType(p.x * f, p.y * f, p.z * f)
        End Operator

        Public Shared Operator /(ByVal p As PointType, ByVal f As Double) As PointType
            Return New PointType(p.x / f, p.y / f, p.z / f)
        End Operator
    End Class
End Namespace
