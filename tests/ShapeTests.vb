''' <summary>
''' Checks shapefile reading, area and point-in-polygon queries, open errors, copying records into
''' new files and rewriting DBF records, using GDAL's ogrinfo output as an outside reference. xUnit
''' builds a new instance for each test, so the constructor gives every test its own copy of the
''' shp_* data files in a unique temporary folder, with a copia subfolder for outputs, and Dispose
''' deletes it afterwards. Because of this, tests may delete, overwrite or append to these files
''' without affecting one another.
''' </summary>
Public Class ShapeTests
    Implements IDisposable
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "shp_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Dir, "copia"))
        For Each f As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"), "shp_*")
            File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>
    ''' Opens for reading through getShapeOpenedToRead, which fills errores; the name may come with
    ''' a .shp or .dbf extension or none, and any error fails the test.
    ''' </summary>
    Private Function Abre(ByVal nombre As String) As Shape
        Dim errores As ArrayList = Nothing
        Abre = Shape.getShapeOpenedToRead(Path.Combine(Dir, nombre), errores)
        Assert.Empty(errores)
    End Function

    ' ogrinfo -al sin la fecha del dbf.
    Private Function Ogr(ByVal carpeta As String, ByVal nombre As String) As String
        ' Runs ogrinfo inside the given folder on a relative name, so the output for the original
        ' and for the copy can be compared as text.
        Dim psi As New Diagnostics.ProcessStartInfo("ogrinfo", "-al " & nombre & ".shp")
        psi.WorkingDirectory = carpeta : psi.UseShellExecute = False : psi.RedirectStandardOutput = True
        Dim p As Diagnostics.Process = Diagnostics.Process.Start(psi)
        Dim lineas() As String = p.StandardOutput.ReadToEnd().Split(Chr(10))
        p.WaitForExit()
        ' DBF_DATE lines are dropped because the DBF header date differs between a newly written
        ' file and the original.
        Return String.Join(vbLf, Array.FindAll(lineas, Function(l) Not l.Contains("DBF_DATE")))
    End Function

    <Fact> Public Sub LeeCamposDeTextoYNumericos()
        Dim s As Shape = Abre("shp_pts.shp")
        Assert.Equal(2, s.NumRecords)
        Assert.Equal("valor", s.Field(2).Nombre)
        Assert.Equal(2, s.GetFieldIndex("valor"))
        ' Opening already loads a current record, so values are read before any LeeRecord; text
        ' comes back padded to the field width.
        Assert.Equal("uno   ", s.GetCurrentValueOfField("nombre"))
        Assert.Equal(1.5, s.GetCurrentValueOfField(2))
        s.LeeRecord(2)
        Assert.Equal("cuatro", s.GetCurrentValueOfField(1))
        Assert.Equal(-2.25, s.GetCurrentValueOfField("valor"))
        Assert.Equal(0.0, CDbl(s.GetCurrentValueOfField("nota", True)))
        Dim p As PointType = s.RecordSHP.GetPoint(1, 0)
        Assert.Equal(3.0, p.x)
        Assert.Equal(-4.0, p.y)
        s.Close()
        ' A bare file name with its extension opens from the current folder.
        Dim errores As ArrayList = Nothing
        ' A name with no folder resolves against the current directory, which is switched to Dir
        ' and then restored.
        Dim previa As String = Directory.GetCurrentDirectory()
        Directory.SetCurrentDirectory(Dir)
        Shape.getShapeOpenedToRead("shp_pts.shp", errores).Close()
        Directory.SetCurrentDirectory(previa)
        Assert.Empty(errores)
    End Sub

    <Fact> Public Sub AreasDePoligonosYLongitudDePolilineas()
        Dim s As Shape = Abre("shp_polys")
        ' Part 0 means the whole record: record 1 has an outer ring of area 100 and a hole, part
        ' 2, at -4, so 100 - 4 = 96.
        Assert.Equal(96.0, s.Area(1, 0), 9)
        Assert.Equal(-4.0, s.Area(1, 2), 9)
        Assert.Equal(100.0, s.Area(2, 0), 9)
        ' Part 2 of every record: only record 1, with its hole, has one.
        Assert.Equal(1, UBound(s.ConvertToPolygons(0, 2)))
        s.LeeRecordSHP(1)
        Assert.Equal(96.0, s.RecordSHP.Area, 9)
        Assert.InRange(s.Area(3, 0, True), 12364 * 0.99, 12364 * 1.01)
        s.Close()
        Dim z As Shape = Abre("shp_polyz")
        Assert.Equal(1.0, z.Area(1, 0), 9)
        Assert.True(z.InsideShape(New PointType(0.5, 0.5, 0)))
        z.Close()
        ' Los pesos de la subdivisión son longitudes en km entre la longitud del registro.
        Dim l As Shape = Abre("shp_lines.dbf")
        ' A polyline has no area, and with Initialize(1000) record 2 splits into two pieces of
        ' equal weight, 0.5 each.
        Assert.Equal(0.0, l.Area(1, 0))
        l.LeeRecordSHP(2)
        Dim sd As New ObjectSubdivision
        sd.Initialize(1000)
        sd.Subdivide(l.RecordSHP)
        Assert.Equal(2, sd.NumPoints)
        Assert.Equal(0.5, sd.Point(1).Peso, 9)
        l.Close()
    End Sub

    <Fact> Public Sub DentroFueraYEnElHuecoConSusAtributos()
        Dim s As Shape = Abre("shp_polys")
        Dim dentro As New PointType(1, 1, 0), hueco As New PointType(3, 3, 0)
        Dim enB As New PointType(15, 5, 0), fuera As New PointType(50, 5, 0)
        Assert.True(s.InsideShape(dentro))
        ' The point (3, 3) lies within record 1's outer ring but in its hole, so it counts as
        ' outside and yields no attributes.
        Assert.False(s.InsideShape(hueco))
        Assert.False(s.InsideShape(fuera))
        Assert.True(s.InsideShape(enB))
        Assert.Equal("A", s.SacaAtributo(dentro)(1))
        Assert.Equal("B", s.SacaAtributo(enB)(1))
        Assert.Null(s.SacaAtributo(hueco))
        Assert.Null(s.SacaAtributo(fuera))
        ' Reversed order: the first call starts from Indicador(1), record 3.
        Dim ind() As Integer = {0, 3, 2, 1}
        Assert.Equal("C", s.SacaAtributoPoligonosOrdenados(New PointType(100.5, 0.5, 0), ind)(1))
        ' Later calls must still find B and then A wherever the previous search stopped, and
        ' points that match no record give Nothing.
        Assert.Equal("B", s.SacaAtributoPoligonosOrdenados(enB, ind)(1))
        Assert.Equal("A", s.SacaAtributoPoligonosOrdenados(dentro, ind)(1))
        Assert.Null(s.SacaAtributoPoligonosOrdenados(hueco, ind))
        Assert.Null(s.SacaAtributoPoligonosOrdenados(fuera, ind))
        s.Close()
    End Sub

    <Fact> Public Sub ErroresAlAbrir()
        Dim errores As ArrayList = Nothing
        File.Delete(Path.Combine(Dir, "shp_lines.shx"))
        Shape.getShapeOpenedToRead(Path.Combine(Dir, "shp_lines"), errores)
        ' A missing .shx gives exactly this message, naming the full path.
        Assert.Equal("File " & Path.Combine(Dir, "shp_lines.shx") & " does not exist", Assert.Single(errores))
        ' Pairing the three-record shp_polys geometry with the two-record shp_pts DBF makes the
        ' counts disagree; getShapeOpenedToRead reports it, replacing the earlier error, and
        ' OpenRead returns False.
        File.Copy(Path.Combine(Dir, "shp_pts.dbf"), Path.Combine(Dir, "shp_polys.dbf"), True)
        Shape.getShapeOpenedToRead(Path.Combine(Dir, "shp_polys"), errores)
        Assert.StartsWith("Numbers of records in the SHX file (3) and in the DBF file (2", CStr(Assert.Single(errores)))
        Assert.False(New Shape().OpenRead(Path.Combine(Dir, "shp_polys")))
    End Sub

    <Fact> Public Sub CreaConRegistrosCopiadosYOgrinfoLosLista()
        For Each nombre As String In {"shp_pts", "shp_lines", "shp_polys", "shp_polyz"}
            Dim s As Shape = Abre(nombre)
            Dim campos As New ArrayList(s.Fields)
            ' Entry 0 of Fields is removed before OpenCreate, leaving entries 1 onward as the new
            ' file's columns.
            campos.RemoveAt(0)
            Dim c As New Shape
            c.OpenCreate(Path.Combine(Dir, "copia", nombre), s.ShapeType, campos)
            For i As Integer = 1 To s.NumRecords
                s.LeeRecord(i)
                ' &H20 is the dBase flag for a record that is not deleted; the copy reuses each
                ' source record's values and geometry.
                c.AddRecord(c.CreateDBFRecord(&H20, s.RecordDBF.mvarValor, c.NumCampos), s.RecordSHP)
            Next
            c.Close()
            c = Abre(Path.Combine("copia", nombre))
            c.LeeRecord(s.NumRecords)
            Assert.Equal(s.NumRecords, c.NumRecords)
            Assert.Equal(CByte(&H20), c.RecordDBF.DeletionFlag)
            Assert.Equal(s.GetCurrentValueOfField(1), c.GetCurrentValueOfField(1))
            ' Area(0, 0) covers every record and part, so equal totals show that the geometry was
            ' copied.
            Assert.Equal(s.Area(0, 0), c.Area(0, 0))
            c.Close()
            s.Close()
            Dim o As String = Ogr(Dir, nombre)
            Assert.Contains("Feature Count: " & s.NumRecords, o)
            ' Apart from the DBF date, ogrinfo must print the same listing for the copy as for the
            ' source.
            Assert.Equal(o, Ogr(Path.Combine(Dir, "copia"), nombre))
        Next
    End Sub

    <Fact> Public Sub ReemplazaElRegistroDBFActual()
        Dim s As New Shape
        Assert.True(s.OpenReadWrite(Path.Combine(Dir, "shp_polys")))
        s.LeeRecord(2)
        Dim r As New DBFRecord(True, 2)
        r.mvarValor(1) = "Z" : r.mvarValor(2) = 9
        ' A record with one value is refused for this two-field file.
        Assert.False(s.ReplaceCurrentDBFRecord(New DBFRecord(True, 1)))
        Assert.True(s.ReplaceCurrentDBFRecord(r))
        s.LeeRecord(2)
        Assert.Equal("Z", s.GetCurrentValueOfField("nombre"))
        s.Close()
        s = Abre("shp_polys")
        s.LeeRecord(2)
        Assert.Equal(9.0, s.GetCurrentValueOfField("valor"))
        Assert.Equal(CByte(&H20), s.RecordDBF.DeletionFlag)
        ' Opened only for reading, the same replacement is refused.
        Assert.False(s.ReplaceCurrentDBFRecord(r))
        s.Close()
        ' Opened to read and write, AddRecord appends after the last record.
        s = New Shape
        Assert.True(s.OpenReadWrite(Path.Combine(Dir, "shp_polys")))
        s.LeeRecord(1)
        ' Appends record 1's geometry with the Z values; the checks below expect 4 records, record
        ' 3 untouched and the new record with area 96, and ogrinfo must agree on the count.
        s.AddRecord(r, s.RecordSHP)
        s.Close()
        s = Abre("shp_polys")
        Assert.Equal(4, s.NumRecords)
        s.LeeRecord(3)
        Assert.Equal("C", Trim(s.GetCurrentValueOfField("nombre")))
        s.LeeRecord(4)
        Assert.Equal("Z", Trim(s.GetCurrentValueOfField("nombre")))
        Assert.Equal(96.0, s.Area(4, 0), 9)
        s.Close()
        Assert.Contains("Feature Count: 4", Ogr(Dir, "shp_polys"))
    End Sub

    <Fact> Public Sub TextoConAcentosYSignosVuelveIgual()
        Dim s As Shape = Abre("shp_pts")
        Dim c As New Shape
        c.OpenCreate(Path.Combine(Dir, "copia", "acentos"), s.ShapeType, New ArrayList From {New DBFFieldDescriptor("nombre", "C"c, 10, 0)})
        ' Values are 1-based, so slot 0 is Nothing and slot 1 fills the only field.
        c.AddRecord(c.CreateDBFRecord(&H20, {Nothing, "Ñandú+1"}, 1), s.RecordSHP)
        c.Close()
        s.Close()
        c = Abre(Path.Combine("copia", "acentos"))
        Assert.Equal("Ñandú+1", Trim(c.GetCurrentValueOfField("nombre")))
        c.Close()
        Assert.Contains("nombre (String) = Ñandú+1", Ogr(Path.Combine(Dir, "copia"), "acentos"))
        ' Another language driver byte (3, Windows ANSI) reads the same text.
        Using fs As New FileStream(Path.Combine(Dir, "copia", "acentos.dbf"), FileMode.Open)
            ' Offset 29 of a DBF header holds the language driver byte.
            fs.Position = 29
            fs.WriteByte(3)
        End Using
        c = Abre(Path.Combine("copia", "acentos"))
        Assert.Equal("Ñandú+1", Trim(c.GetCurrentValueOfField("nombre")))
        c.Close()
    End Sub
End Class
