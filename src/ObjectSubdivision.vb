Partial Public Class ObjectSubdivision
    ''' <summary>Añade p al final de Point; Point(0) queda sin usar.</summary>
    Public Sub AddPoint(ByVal p As PuntoDeCalculo)
        Dim n As Integer = NumPoints + 1
        ReDim Preserve Point(n)
        Point(n) = New PuntoDeCalculo(p)
    End Sub
End Class
