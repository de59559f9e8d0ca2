' Stand-in for the outside library Crisis.Geometry, written from its callers in this project.
Namespace Crisis.Geometry
    ''' <summary>A box of integer (grid node) indices.</summary>
    Public Class IBoundingBox
        Public ReadOnly Xmin, Xmax, Ymin, Ymax As Integer

        ''' <summary>The box that holds no node (node indices start at 1).</summary>
        Public Shared ReadOnly Null As New IBoundingBox(0, 0, 0, 0)

        Public Sub New(ByVal newXmin As Integer, ByVal newXmax As Integer, ByVal newYmin As Integer, ByVal newYmax As Integer)
            Xmin = newXmin : Xmax = newXmax : Ymin = newYmin : Ymax = newYmax
        End Sub
    End Class
End Namespace
