''' <summary>
''' Checks that RasterizaViejo turns the bil_puntos point layer into a BIL map, reading each cell
''' from the returned MapaBIL and from GDAL's parse of the written file. It also checks that
''' RasterizaViejo returns Nothing for inputs it cannot rasterize. Dato finds a data file beside the
''' test assembly, Carpeta makes a new temporary folder for one run, and Corre runs an outside
''' program and returns all it printed.
''' </summary>
Public Class MapaBILTests
    Friend Shared Function Dato(ByVal nombre As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", nombre)
    End Function

    Friend Shared Function Carpeta() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    End Function

    Friend Shared Function Corre(ByVal programa As String, ByVal args As String) As String
        Dim psi As New System.Diagnostics.ProcessStartInfo(programa, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim p As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
        ' Standard output is read to the end before waiting, so a program that fills the pipe
        ' can't block the wait.
        Dim salida As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return salida
    End Function

    ' bil_puntos: values 2, 4, 9 in cell (1, 1), 10 in (2, 1) and 5, 9 in (3, 3) of a 4 x 4 map of
    ' 10 x 10 cells whose upper-left centre is (0, 20).
    <Theory>
    <InlineData("suma", 4.0F, 3.75F, 2.5F, 3.5F)>
    <InlineData("Promedio", 1.0F, 5.0F, 10.0F, 7.0F)>
    Public Sub RasterizaViejoLlenaElBILPorCelda(ByVal operacion As String, ByVal factor As Single, ByVal c11 As Single, ByVal c21 As Single, ByVal c33 As Single)
        Dim d As String = Carpeta()
        Try
            Dim s As New Shape
            Assert.True(s.OpenRead(Dato("bil_puntos")))
            ' The factor divides the combined value. With suma and 4, cell (1, 1) gives (2 + 4 +
            ' 9) / 4 = 3.75 and cell (3, 3) gives (5 + 9) / 4 = 3.5. With Promedio and 1 they give
            ' 5 and 7. Lower-case and mixed-case operation names are both accepted.
            Dim m As MapaBIL = s.RasterizaViejo(Path.Combine(d, "m"), 10, 10, "VAL", operacion, factor)
            s.Close()
            ' GDAL reads the map while the library still holds it open: x y value per cell, from the top row.
            Dim xyz() As String = Corre("gdal_translate", "-q -of XYZ " & Path.Combine(d, "m.bil") & " /vsistdout/").Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
            ' There is one line per cell of the 4 x 4 map; dropping empty entries keeps the final
            ' newline from adding a line.
            Assert.Equal(16, xyz.Length)
            For fila As Integer = 1 To 4
                For col As Integer = 1 To 4
                    Dim esperado As Single = 0
                    If fila = 1 And col = 1 Then esperado = c11
                    If fila = 1 And col = 2 Then esperado = c21
                    If fila = 3 And col = 3 Then esperado = c33
                    Assert.Equal(esperado, m.GetPoint(col, fila), 4)
                    Dim v() As String = xyz((fila - 1) * 4 + col - 1).Split(" "c)
                    ' GDAL's x and y are the cell centre: column 1 is at x = 0 and row 1 at y =
                    ' 20, each step moving 10, so row 3 is at y = 0.
                    Assert.Equal(New Double() {(col - 1) * 10, 30 - fila * 10, esperado}, _
                                 Array.ConvertAll(v, Function(t) Double.Parse(t, Globalization.CultureInfo.InvariantCulture)))
                Next
            Next
        Finally
            Directory.Delete(d, True)
        End Try
    End Sub

    <Fact>
    Public Sub RasterizaViejoDevuelveNothingSinOperacionCampoOPuntos()
        ' The folder doesn't exist: writing any file would throw.
        Dim nada As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "m")
        Dim pts As New Shape, pol As New Shape
        pts.OpenRead(Dato("bil_puntos"))
        pol.OpenRead(Dato("ras_acum"))
        ' Each rejection (an unknown operation, a missing field, a polygon layer) has to happen
        ' before any file is written.
        Assert.Null(pts.RasterizaViejo(nada, 10, 10, "VAL", "MAXIMO", 1))
        Assert.Null(pts.RasterizaViejo(nada, 10, 10, "NADA", "SUMA", 1))
        Assert.Null(pol.RasterizaViejo(nada, 10, 10, "VAL", "SUMA", 1))
        pts.Close()
        pol.Close()
    End Sub
End Class
