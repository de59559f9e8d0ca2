''' <summary>
''' Checks two things: where a SeccionTransversalOblicua first reaches a given elevation, and that
''' the Motorola writer and reader handle integers in big-endian order.
''' </summary>
Public Class MiscTests
    <Fact> Public Sub InterseccionConCotaInterpolaElPrimerTramoQueCruza()
        Dim s As New SeccionTransversalOblicua
        Assert.Null(s.InterseccionConCota(0))
        s.Agregar(New PointType(0, 0, 100))
        s.Agregar(New PointType(10, 20, 110))
        s.Agregar(New PointType(20, 0, 100))
        ' 104 lies 0.4 of the way up the first segment, from z 100 to 110, so x = 0.4 * 10 and y =
        ' 0.4 * 20.
        Dim p As PointType = s.InterseccionConCota(104)
        Assert.Equal(4.0, p.x, 9)
        Assert.Equal(8.0, p.y, 9)
        Assert.Equal(104.0, p.z, 9)
        ' Above the highest vertex or below the lowest one, no segment crosses the elevation.
        Assert.Null(s.InterseccionConCota(111))
        Assert.Null(s.InterseccionConCota(99))
    End Sub

    <Fact> Public Sub MotorolaEscribeYLeeEnteros_BigEndian()
        Dim ms As New MemoryStream
        Dim bw As New MotorolaBinaryWriter(ms)
        bw.Write(&H1020304)
        bw.Write(CShort(&H506))
        bw.Write(-2L)
        bw.Flush()
        ' The most significant byte comes first; -2 as a 64-bit value is seven 255 bytes followed
        ' by 254.
        Assert.Equal(New Byte() {1, 2, 3, 4, 5, 6, 255, 255, 255, 255, 255, 255, 255, 254}, ms.ToArray())
        ms.Position = 0
        Dim br As New MotorolaBinaryReader(ms)
        Assert.Equal(&H1020304, br.ReadInt32())
        Assert.Equal(CShort(&H506), br.ReadInt16())
        Assert.Equal(-2L, br.ReadInt64())
    End Sub
End Class
