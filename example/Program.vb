''' <summary>
''' Rasteriza un campo numérico de un shape de polígonos y lee la malla resultante.
''' Uso: Example.exe archivo.shp CAMPO [celdas por lado, 20 por omisión]
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("Uso: Example.exe archivo.shp CAMPO [celdas]")
            Return 1
        End If
        ' The optional third argument sets the number of cells per side and defaults to 20. CInt
        ' throws on a non-numeric value.
        Dim celdas As Integer = If(args.Length > 2, CInt(args(2)), 20)

        ' RasterizaShape escribe las mallas junto al shape: se trabaja sobre una copia.
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), "weltezo_example_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(carpeta)
        ' The copy keeps the shapefile's base name without extension, and the .shp, .shx and .dbf
        ' files are copied next to it.
        Dim copia As String = Path.Combine(carpeta, Path.GetFileNameWithoutExtension(args(0)))
        For Each ext As String In New String() {".shp", ".shx", ".dbf"}
            File.Copy(Path.ChangeExtension(args(0), ext), copia & ext)
        Next

        Dim errores As New ArrayList
        Dim shp As Shape = Shape.getShapeOpenedToRead(copia, errores)
        If errores.Count > 0 Then Return Falla(errores)
        ' The bounds are read before Close. They give both the cell size and the centre point
        ' sampled at the end.
        Dim caja As Crisis.Geometry.BoundingBox = shp.Bounds
        shp.Close()
        Dim medio As New Crisis.Geometry.PointType((caja.Xmin + caja.Xmax) / 2, (caja.Ymin + caja.Ymax) / 2, 0)

        ' The cell size is the extent divided by celdas. For example, a width of 100 with 20 cells
        ' gives 5 per side. Only the one named field is rasterized.
        errores = Shape.RasterizaShape(copia & ".shp", New ArrayList(New String() {args(1)}), _
                                       (caja.Xmax - caja.Xmin) / celdas, (caja.Ymax - caja.Ymin) / celdas, _
                                       Enumeraciones.TipoVariable.TipoSingle)
        If errores.Count > 0 Then Return Falla(errores)

        Dim malla As String = Path.Combine(carpeta, args(1) & ".grd")
        ' This starts as Desconocida, so GridHeader.Read is left to determine the format.
        Dim version As VersionesGRNSoportadas = VersionesGRNSoportadas.Desconocida
        Dim gh As GridHeader
        Using fs As New FileStream(malla, FileMode.Open, FileAccess.Read)
            gh = GridHeader.Read(fs, version)
        End Using
        Console.WriteLine("Malla {0} ({1})", malla, version)
        Console.WriteLine("Nx {0}  Ny {1}", gh.Nx, gh.Ny)
        Console.WriteLine("X {0} .. {1}", gh.Xlo, gh.Xhi)
        Console.WriteLine("Y {0} .. {1}", gh.Ylo, gh.Yhi)
        Console.WriteLine("Z {0} .. {1}", gh.Zlo, gh.Zhi)
        ' Closest takes the value of the grid node nearest to the box centre.
        Console.WriteLine("{0} en ({1}, {2}) = {3}", args(1), medio.x, medio.y, _
                          ModTopo.GetZValueFromBinary(medio, TipoInterpolacion.Closest, malla))
        Directory.Delete(carpeta, True)
        Return 0
    End Function

    ''' <summary>
    ''' Each error is printed, and 1 becomes the process exit code.
    ''' </summary>
    Private Function Falla(ByVal errores As ArrayList) As Integer
        For Each e As Object In errores
            Console.WriteLine(e)
        Next
        Return 1
    End Function
End Module
