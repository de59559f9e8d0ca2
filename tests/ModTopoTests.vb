''' <summary>
''' Tests ModTopo, which loads a list of tile grids and answers altitude and sub-grid queries over
''' the mosaic they form. The constructor writes tiles 1 to 3 as Surfer 6 binary files in a new
''' folder and keeps them in teselas, whose own GetZValue gives the expected answers. Lista writes a
''' list file, and Mosaico and SoloT2 build loaded instances. Other tests cover bad lists and calls
''' made before a successful load.
''' </summary>
Public Class ModTopoTests
    Implements IDisposable
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "topo_" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Index 0 is unused; the tiles are numbered 1 to 3.
    ''' </summary>
    Private ReadOnly teselas(3) As ModGRN

    ' Tiles 1 to 3 of a 2 x 2 mosaic of 10 x 10 tiles from (0, 0), 6 x 6 nodes each; tile 4 is missing.
    Public Sub New()
        Directory.CreateDirectory(dir)
        For k As Integer = 1 To 3
            ' Tile 1 starts at (0, 0), tile 2 at (10, 0) and tile 3 at (0, 10); tile 4 would be at
            ' (10, 10).
            Dim x0 As Double = ((k - 1) Mod 2) * 10, y0 As Double = ((k - 1) \ 2) * 10
            teselas(k) = New ModGRN(TipoVariable.TipoBit, 6, 6, x0, x0 + 10, y0, y0 + 10, 0, 0)
            For i As Integer = 1 To 6
                For j As Integer = 1 To 6
                    ' The 100 * k term makes each tile's values differ, so a value read from the
                    ' wrong tile is caught.
                    teselas(k).SetZValue(i, j, 100 * k + i * i + j)
                Next
            Next
            teselas(k).WriteToFile(Path.Combine(dir, "t" & k & ".grd"), VersionesGRNSoportadas.Surfer6Binario)
        Next
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ' The list file: "N, tipo", "Xmin, Ymin, Nx, SizeX, SizeY, Ny", then one quoted file name a line,
    ' relative to the list's folder (under Mono this needs MONO_IOMAP=all, as the path is joined with "\").
    Private Function Lista(ByVal cabecera As String, ByVal ParamArray archivos() As String) As String
        Dim f As String = Path.Combine(dir, Path.GetRandomFileName())
        Dim texto As String = cabecera
        For Each a As String In archivos
            texto &= vbCrLf & """" & a & """"
        Next
        File.WriteAllText(f, texto)
        Return f
    End Function

    Private Function Mosaico() As ModTopo
        Dim topo As New ModTopo
        ' IniciaTopo returns its messages; an empty result means the load worked, even though
        ' t4.grd does not exist.
        Assert.Empty(topo.IniciaTopo(Lista("4, 6" & vbCrLf & "0, 0, 2, 10, 10, 2", "t1.grd", "t2.grd", "t3.grd", "t4.grd")))
        Return topo
    End Function

    ' The mosaic, with tile 1 cached, loaded again from a list whose one tile is t2.grd at (10, 0).
    Private Function SoloT2() As ModTopo
        Dim topo As ModTopo = Mosaico()
        ' The second list is loaded into the same instance and has its one tile at (10, 0);
        ' queries there must still give tile 2's values.
        Assert.Empty(topo.IniciaTopo(Lista("1, 6" & vbCrLf & "10, 0, 1, 10, 10, 1", "t2.grd")))
        Return topo
    End Function

    <Fact> Public Sub AltitudesComeFromEachTileAndNaNElsewhere()
        Dim topo As ModTopo = Mosaico()
        For Each m As TipoInterpolacion In {TipoInterpolacion.Closest, TipoInterpolacion.Bilinear, TipoInterpolacion.BiCuadratic}
            For k As Integer = 1 To 3
                ' The same offset is used inside each tile: (3.3, 5.7), (13.3, 5.7) and (3.3,
                ' 15.7).
                Dim p As New PointType(((k - 1) Mod 2) * 10 + 3.3, ((k - 1) \ 2) * 10 + 5.7, 0)
                Dim z As Double = teselas(k).GetZValue(p, m)
                Assert.Equal(z, topo.SacaAltitud(p, m))
                Assert.Equal(z, topo.SacaAltitudCargada(p, m))
            Next
            ' Over the missing tile, left of the upper row, right of the lower row, above.
            For Each p As PointType In {New PointType(15, 15, 0), New PointType(-1, 15, 0), New PointType(25, 5, 0), New PointType(5, 21, 0)}
                ' Double.Equals counts NaN as equal to NaN, so this asserts that the result is
                ' NaN.
                Assert.Equal(Double.NaN, topo.SacaAltitud(p, m))
                Assert.Equal(Double.NaN, topo.SacaAltitudCargada(p, m))
            Next
        Next
        Dim q As New PointType(13.3, 5.7, 0)
        Assert.Equal(teselas(2).GetZValue(q, TipoInterpolacion.BiCuadratic), SoloT2().SacaAltitudCargada(q, TipoInterpolacion.BiCuadratic))
    End Sub

    <Fact> Public Sub SacaSubMallaTakesEachTilesValues()
        ' Nodes at x = 5, 8 fall in tile 1, at x = 11, 14 in tile 2.
        Dim malla As ModGRN = Mosaico().SacaSubMalla(New GridHeader(4, 3, 5.0, 14.0, 2.0, 6.0, 0.0, 0.0), TipoVariable.TipoReal)
        For i As Integer = 1 To 4
            For j As Integer = 1 To 3
                Dim p As PointType = malla.GetCoordinates(i, j)
                Assert.Equal(teselas(If(p.x < 10, 1, 2)).GetZValue(p, TipoInterpolacion.BiCuadratic), malla.GetZ(i, j))
            Next
        Next
        ' Node (3, 2) is at (11, 4), inside tile 2, so the reloaded single-tile instance must give
        ' the same value.
        Assert.Equal(malla.GetZ(3, 2), SoloT2().SacaSubMalla(malla.MyGridHeader, TipoVariable.TipoReal).GetZ(3, 2))
    End Sub

    <Fact> Public Sub WrongListsReturnTheirMessages()
        teselas(1).WriteToFile(Path.Combine(dir, "a.grd"), VersionesGRNSoportadas.Surfer6ASCII)
        teselas(1).WriteToFile(Path.Combine(dir, "s7.grd"), VersionesGRNSoportadas.Surfer7Binario)
        Dim real As New ModGRN(TipoVariable.TipoReal, teselas(2).MyGridHeader)
        real.WriteToFile(Path.Combine(dir, "r.grn"), VersionesGRNSoportadas.Surfer6Binario)
        File.Copy(Path.Combine(dir, "t2.grd"), Path.Combine(dir, "big.grd"))
        ' The files made here are a.grd in Surfer 6 ASCII, s7.grd in Surfer 7 binary, r.grn with
        ' tile 2's header but real-typed values, and big.grd, which is tile 2 with one extra byte.
        File.AppendAllText(Path.Combine(dir, "big.grd"), "x")
        ' Each bad tile comes after a good one.
        Dim dos As String = "2, 6" & vbCrLf & "0, 0, 2, 10, 10, 1"
        ' Each case pairs a list path with part of the first expected message. The cases are: no
        ' name, a missing list, a tipo of 9, each bad tile, and last a list where no tile exists.
        For Each caso As String() In {({"", "Es necesario especificar"}), _
                ({Path.Combine(dir, "no.txt"), "No existe el archivo modTopo"}), _
                ({Lista("2, 9" & vbCrLf & "0, 0, 2, 10, 10, 1", "t1.grd", "t2.grd"), "No se reconoce"}), _
                ({Lista(dos, "t1.grd", "a.grd"), "las mallas ASCII"}), _
                ({Lista(dos, "t1.grd", "s7.grd"), "Surfer7 binario"}), _
                ({Lista(dos, "t1.grd", "r.grn"), "no es compatible"}), _
                ({Lista(dos, "t1.grd", "big.grd"), "correcto"}), _
                ({Lista(dos, "t4.grd", "t5.grd"), "No existe ning"})}
            Assert.Contains(caso(1), CStr(New ModTopo().IniciaTopo(caso(0))(0)))
        Next
    End Sub

    <Fact> Public Sub JobsThrowUntilIniciaTopoSucceeds()
        Dim topo As New ModTopo
        ' The load fails on an empty name, so the instance stays unloaded for the jobs below.
        topo.IniciaTopo("")
        Dim p As New PointType(1, 1, 0)
        For Each trabajo As Action In {Sub() topo.SacaAltitud(p, TipoInterpolacion.Closest), _
                Sub() topo.SacaAltitudCargada(p, TipoInterpolacion.Closest), _
                Sub() topo.SacaSubMalla(New GridHeader(2, 2, 0, 1, 0, 1, 0, 0), TipoVariable.TipoBit)}
            ' Assert.Throws needs the exact type, so each job must throw a plain Exception.
            Assert.Contains("not been properly initialized", Assert.Throws(Of Exception)(trabajo).Message)
        Next
    End Sub
End Class
