' Holds an ordered list of 3D points forming a profile, tracks its Z range as points arrive
' through Agregar, and finds where the profile first reaches a given elevation by linear
' interpolation between consecutive points.
#Region " Option Statements "
Option Explicit On
Option Strict On 
#End Region

#Region "Imports"
Imports Crisis.Geometry
#End Region

<CLSCompliant(True)> _
Public Class SeccionTransversalOblicua
    Public Lista As New List(Of PointType)
    ''' <summary>
    ''' Start outside any plausible Z so the first Agregar sets both; points added straight to Lista
    ''' bypass this tracking.
    ''' </summary>
    Public Zmax As Double = -1.0E+20
    Public Zmin As Double = 1.0E+20
    Public Sub New()

    End Sub
    Public Sub Agregar(ByVal P As PointType)
        Zmax = Math.Max(P.z, Zmax)
        Zmin = Math.Min(P.z, Zmin)
        Lista.Add(P)
    End Sub

    Public Function InterseccionConCota(ByVal Cota As Double) As PointType
        If Lista.Count < 2 Then Return Nothing
        ' Outside the tracked range there can be no crossing, so the scan is skipped.
        If (Cota > Zmax) Or (Cota < Zmin) Then Return Nothing

        For i As Integer = 1 To Lista.Count - 1
            Dim I0 As Integer = i - 1
            Dim I1 As Integer = i
            Dim p1z As Double = Lista(I0).z
            Dim p2z As Double = Lista(I1).z

            ' Zero or negative when the two ends lie on opposite sides of Cota or one equals it;
            ' the first such segment in list order wins.
            Dim CasiCero As Double = (p1z - Cota) * (p2z - Cota)
            If CasiCero <= 0.0 Then
                ' Linear fraction along the segment. Example: z values 100 and 110 with Cota 104
                ' give Alpha 0.4. A level segment at Cota gives its first point.
                Dim Alpha As Double = If(p2z = p1z, 0.0, (Cota - p1z) / (p2z - p1z))
                Dim RetPoint As PointType = Lista(I0) + (Lista(I1) - Lista(I0)) * Alpha
                Return RetPoint
            End If
        Next

        Return Nothing
    End Function

    Public ReadOnly Property PrimerPunto() As PointType
        Get
            If Lista.Count > 0 Then
                Return Lista(0)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property UltimoPunto() As PointType
        Get
            If Lista.Count > 0 Then
                Return Lista(Lista.Count - 1)
            Else
                Return Nothing
            End If
        End Get
    End Property
End Class
