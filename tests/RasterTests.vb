' ras_acum: A = square (0 0)-(10 10), VAL 3, and B = triangle (10 0) (10 10) (20 0), VAL 5, sharing
' the edge x = 10. ras_datos: squares of VAL 2 and 3 inside A and one of VAL 7 inside B.
Public Class RasterTests
    ''' <summary>
    ''' Opens test data with OpenRead, failing the test at once if it returns False; the caller must
    ''' close the shape.
    ''' </summary>
    Private Shared Function Abre(ByVal nombre As String) As Shape
        Dim s As New Shape
        Assert.True(s.OpenRead(MapaBILTests.Dato(nombre)))
        Return s
    End Function

    ''' <summary>
    ''' RasterizaShape writes one grid per field, named after that field, beside the shapefile; the
    ''' same layout is checked as a float .grd and as an integer .grn, and an empty error list means
    ''' success.
    ''' </summary>
    <Theory>
    <InlineData(Enumeraciones.TipoVariable.TipoSingle, ".grd")>
    <InlineData(Enumeraciones.TipoVariable.TipoEntero, ".grn")>
    Public Sub RasterizaShapePoneEnCadaNodoElValorDeSuPoligono(ByVal tipo As Enumeraciones.TipoVariable, ByVal ext As String)
        Dim d As String = MapaBILTests.Carpeta()
        Try
            For Each e As String In {".shp", ".shx", ".dbf"}
                ' The inputs are copied to a scratch folder because the grid is written next to
                ' them.
                File.Copy(MapaBILTests.Dato("ras_acum" & e), Path.Combine(d, "ras_acum" & e))
            Next
            Assert.Empty(Shape.RasterizaShape(Path.Combine(d, "ras_acum"), New ArrayList From {"VAL"}, 2.5, 2.5, tipo))
            Dim grid As String = Path.Combine(d, "VAL" & ext)
            Using fs As New FileStream(grid, FileMode.Open, FileAccess.Read)
                Dim gh As GridHeader = GridHeader.Read(fs)
                ' Spacing 2.5 over x 0..20 and y 0..10 gives 20/2.5 + 1 = 9 and 10/2.5 + 1 = 5
                ' nodes, so both ends of each range are nodes.
                Assert.Equal(New Double() {9, 5, 0, 20, 0, 10}, New Double() {gh.Nx, gh.Ny, gh.Xlo, gh.Xhi, gh.Ylo, gh.Yhi})
            End Using
            Dim g As New ModGRN(tipo)
            g.ReadGRNFromFile(grid, VersionesGRNSoportadas.Desconocida)
            For i As Integer = 1 To 9
                For j As Integer = 1 To 5
                    ' Nodes on an edge are left out.
                    Dim p As PointType = g.GetCoordinates(i, j)
                    ' -1 means unchecked; it remains only for nodes on a polygon edge, such as
                    ' (10, 5) on the shared side or (20, 0).
                    Dim esperado As Double = -1
                    If p.x > 0 And p.x < 10 And p.y > 0 And p.y < 10 Then esperado = 3
                    If p.x > 10 And p.y > 0 And p.x + p.y < 20 Then esperado = 5
                    ' Past the slanted side no polygon applies and 0 is expected: (15, 7.5) gives
                    ' 22.5 > 20, while (12.5, 2.5) gives 15 < 20 and expects 5.
                    If p.x + p.y > 20 Then esperado = 0
                    If esperado >= 0 Then Assert.Equal(esperado, g.GetZ(i, j))
                Next
            Next
            If ext = ".grd" Then
                ' GDAL must read the .grd by itself, reporting the same size and, through
                ' gdallocationinfo -geoloc, the value at map coordinates; each triple is x, y and
                ' the expected value.
                Assert.Contains("Size is 9, 5", MapaBILTests.Corre("gdalinfo", grid))
                For Each x As String In {"5 5 3", "12.5 2.5 5", "15 7.5 0"}
                    Dim v() As String = x.Split(" "c)
                    Assert.Equal(v(2), MapaBILTests.Corre("gdallocationinfo", "-valonly -geoloc " & grid & " " & v(0) & " " & v(1)).Trim())
                Next
            End If
        Finally
            Directory.Delete(d, True)
        End Try
    End Sub

    ''' <summary>
    ''' The data records carry 2, 3 and 7, so node values summing to 12 show that each record's
    ''' value is spread over the grid without loss or duplication.
    ''' </summary>
    <Fact>
    Public Sub AcumulaEnRasterSumaLosValoresDeLosRegistros()
        Dim d As String = MapaBILTests.Carpeta()
        Dim avance As New List(Of Double)
        ' Avance is shared, so the handler must be removed in Finally or it would keep collecting
        ' in later tests; progress must start at 0 and end at 100.
        Dim h As Shape.AvanceEventHandler = Sub(a) avance.Add(a)
        AddHandler Shape.Avance, h
        Try
            Dim s As Shape = Abre("ras_datos")
            Assert.Empty(s.AcumulaEnRaster(New ArrayList From {"VAL"}, Path.Combine(d, "r"), 10, 10))
            s.Close()
            Dim g As New ModGRN(Enumeraciones.TipoVariable.TipoSingle)
            g.ReadGRNFromFile(Path.Combine(d, "r_VAL.grd"), VersionesGRNSoportadas.Desconocida)
            Dim suma As Double = 0
            For i As Integer = 1 To 10
                For j As Integer = 1 To 10
                    suma += g.GetZ(i, j)
                Next
            Next
            Assert.Equal(12.0, suma, 3)
            Assert.Equal(New Double() {0, 100}, New Double() {avance(0), avance(avance.Count - 1)})
        Finally
            RemoveHandler Shape.Avance, h
            Directory.Delete(d, True)
        End Try
    End Sub

    <Fact>
    Public Sub AcumulaEnPoligonoSumaEnElPoligonoQueTieneCadaRegistro()
        Dim d As String = MapaBILTests.Carpeta()
        Try
            Dim s As Shape = Abre("ras_datos"), acum As Shape = Abre("ras_acum")
            ' Each data record adds to the ras_acum polygon that contains it: A gets 2 + 3 = 5 and
            ' B gets 7, in that order in p_AC.shp, and B keeps its triangle. The field name padded
            ' with spaces still resolves.
            Assert.Empty(s.AcumulaEnPoligono(New ArrayList From {" VAL "}, Path.Combine(d, "p"), acum))
            s.Close()
            acum.Close()
            Dim info As String = MapaBILTests.Corre("ogrinfo", "-al -q " & Path.Combine(d, "p_AC.shp"))
            Dim sumas As New List(Of String)
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(info, "VAL \(Real\) = (\S+)")
                sumas.Add(m.Groups(1).Value)
            Next
            Assert.Equal({"5.00000", "7.00000"}, sumas)
            Assert.Contains("POLYGON ((10 0,10 10,20 0,10 0))", info)
        Finally
            Directory.Delete(d, True)
        End Try
    End Sub

    <Fact>
    Public Sub ClaseRegionDaElRegistroDeCadaLadoDeLaOrillaComun()
        Dim s As Shape = Abre("ras_acum"), pts As Shape = Abre("bil_puntos")
        Dim errores As ArrayList = Nothing
        ' Points 0.1 to either side of x = 10 must fall in A and B, and (19, 9) lies past the
        ' slanted side. Each failing call returns Nothing with exactly one error, so errores holds
        ' only that call's error.
        Dim r As claseRegion = claseRegion.CreaDeShape(s, 10, "NOM_MUN", errores)
        Assert.Empty(errores)
        Assert.Equal("A", Trim(CStr(r.SacaAtributo(New PointType(9.9, 5, 0))(1))))
        Assert.Equal("B", Trim(CStr(r.SacaAtributoPreferido(New PointType(10.1, 5, 0)))))
        Assert.Null(r.SacaAtributo(New PointType(19, 9, 0)))
        Assert.Null(claseRegion.CreaDeShape(s, 10, "NADA", errores))
        Assert.Single(errores)
        Assert.Null(claseRegion.CreaDeShape(pts, 10, "VAL", errores))
        Assert.Single(errores)
        s.Close()
        pts.Close()
    End Sub

    <Theory>
    <InlineData("ras_datos", 32)>
    <InlineData("ras_linea", 512)>
    <InlineData("bil_puntos", 1)>
    Public Sub SubdivideDaPiezasConPesosQueSumanUno(ByVal nombre As String, ByVal piezas As Integer)
        ' Whatever the geometry, the weights of record 1's pieces must sum to 1; a point record
        ' yields one piece.
        Dim s As Shape = Abre(nombre)
        s.LeeRecord(1)
        Dim o As New ObjectSubdivision
        o.Initialize(1)
        o.Subdivide(s.RecordSHP)
        s.Close()
        Assert.Equal(piezas, o.NumPoints)
        Dim suma As Double = 0
        For i As Integer = 1 To o.NumPoints
            suma += o.Point(i).Peso
        Next
        Assert.Equal(1.0, suma, 5)
    End Sub

    <Fact>
    Public Sub LosTresTrabajosRechazanTipoListaVaciaYCampoAusente()
        ' The folder doesn't exist: writing any file would throw.
        Dim nada As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "x")
        Dim pts As Shape = Abre("bil_puntos"), pol As Shape = Abre("ras_datos"), acum As Shape = Abre("ras_acum")
        Dim val As New ArrayList From {"VAL"}, vacia As New ArrayList, falta As New ArrayList From {"NADA"}
        ' Each call must return exactly one error containing the given word: the shape type, the
        ' empty list, or the missing field's name.
        Dim uno As Action(Of ArrayList, String) = Sub(e, t) Assert.Contains(t, CStr(Assert.Single(e)))
        uno(pts.AcumulaEnPoligono(val, nada, acum), "tipo")
        uno(pol.AcumulaEnPoligono(vacia, nada, acum), "vac")
        uno(pol.AcumulaEnPoligono(falta, nada, acum), "NADA")
        ' The polygon target is checked too: ras_datos used as its own target must fail with an
        ' error naming NOM_MUN.
        uno(pol.AcumulaEnPoligono(val, nada, pol), "NOM_MUN")
        uno(pts.AcumulaEnRaster(val, nada, 10, 10), "tipo")
        uno(pol.AcumulaEnRaster(vacia, nada, 10, 10), "vac")
        uno(pol.AcumulaEnRaster(falta, nada, 10, 10), "NADA")
        uno(Shape.RasterizaShape(MapaBILTests.Dato("bil_puntos"), val, 1, 1, Enumeraciones.TipoVariable.TipoSingle), "tipo")
        uno(Shape.RasterizaShape(MapaBILTests.Dato("ras_datos"), vacia, 1, 1, Enumeraciones.TipoVariable.TipoSingle), "vac")
        uno(Shape.RasterizaShape(MapaBILTests.Dato("ras_datos"), falta, 1, 1, Enumeraciones.TipoVariable.TipoSingle), "NADA")
        pts.Close()
        pol.Close()
        acum.Close()
    End Sub
End Class
