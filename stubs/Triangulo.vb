' Stand-in for the outside library Crisis.Geometry, written from its callers in this project.
Namespace Crisis.Geometry
    Public Class Triangulo
        Private mvarA, mvarB, mvarC As PointType

        Friend Sub New(ByVal a As PointType, ByVal b As PointType, ByVal c As PointType)
            mvarA = a : mvarB = b : mvarC = c
        End Sub

        ''' <summary>Positive when the vertices run clockwise, as Poligono.Area; Absoluta drops the sign.</summary>
        Public Function Area(ByVal Absoluta As Boolean) As Double
            Dim s As Double = ((mvarC.x - mvarA.x) * (mvarB.y - mvarA.y) - (mvarB.x - mvarA.x) * (mvarC.y - mvarA.y)) / 2
            If Absoluta Then Return Math.Abs(s)
            Return s
        End Function

        ''' <summary>The mean of the three vertices.</summary>
        Public Function Centroide() As PointType
            Return (mvarA + mvarB + mvarC) / 3
        End Function

        ''' <summary>The four triangles cut by the edge midpoints, 1-based (element 0 unused), each
        ''' running the same way as this one.</summary>
        Public Function DivideEn4() As Triangulo()
            Dim mAB As PointType = (mvarA + mvarB) / 2, mBC As PointType = (mvarB + mvarC) / 2, mCA As PointType = (mvarC + mvarA) / 2
            Return New Triangulo() {Nothing, New Triangulo(mvarA, mAB, mCA), New Triangulo(mAB, mvarB, mBC), _
                                    New Triangulo(mCA, mBC, mvarC), New Triangulo(mAB, mBC, mCA)}
        End Function
    End Class
End Namespace
