''' <summary>
''' Tests ModGRN grids against files. It writes every supported format and value type and reads them
''' back, has GDAL read the Surfer 6 binary output, and reads an ASCII grid. It also checks
''' SubIntHeader's node box and compares interpolation from memory with interpolation straight from
''' a file. Each test gets its own temporary folder, made in the constructor and removed with its
''' contents in Dispose; Malla builds the shared 4 x 3 grid, and Ejecuta runs an outside program
''' with text on its standard input.
''' </summary>
Public Class ModGRNTests
    Implements IDisposable
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "grn_" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ' 4 x 3 nodes from (10, 20), Dx = Dy = 0.5; values 11..46 fit every tipo, curved along x.
    Private Shared Function Malla(ByVal tipo As TipoVariable) As ModGRN
        ' Values run from 1 + 10 = 11 at node (1, 1) to 16 + 30 = 46 at node (4, 3), which is the
        ' range the round trip expects. Nodes lie at x 10 to 11.5 and y 20 to 21, 0.5 apart.
        Dim g As New ModGRN(tipo, 4, 3, 10.0, 11.5, 20.0, 21.0, 0.0, 0.0)
        For i As Integer = 1 To 4
            For j As Integer = 1 To 3
                g.SetZValue(i, j, i * i + 10 * j)
            Next
        Next
        Return g
    End Function

    Friend Shared Function Ejecuta(ByVal exe As String, ByVal args As String, ByVal entrada As String) As String
        Dim psi As New Diagnostics.ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using p As Diagnostics.Process = Diagnostics.Process.Start(psi)
            p.StandardInput.Write(entrada)
            ' Closing standard input tells the program its input has ended, so it can finish and
            ' its whole output can be read.
            p.StandardInput.Close()
            Dim salida As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return salida
        End Using
    End Function

    <Fact> Public Sub WriteToFileReadsBackInEveryFormatAndTipo()
        Dim f As String = Path.Combine(dir, "g.grd")
        ' Under a culture whose decimal separator is a comma.
        Dim cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        Try
            ' Zlo and Zhi become the range of the values.
            Dim esperado As New GridHeader(4, 3, 10.0, 11.5, 20.0, 21.0, 11.0, 46.0)
            For Each v As VersionesGRNSoportadas In {VersionesGRNSoportadas.Surfer6Binario, VersionesGRNSoportadas.Surfer6ASCII, _
                    VersionesGRNSoportadas.Surfer7Binario, VersionesGRNSoportadas.AppleBin, VersionesGRNSoportadas.JavaBin}
                For Each t As TipoVariable In {TipoVariable.TipoReal, TipoVariable.TipoEntero, TipoVariable.TipoLargo, _
                        TipoVariable.TipoSimple, TipoVariable.TipoByte, TipoVariable.TipoSingle}
                    Dim caso As String = v.ToString & " " & t.ToString
                    Dim g As ModGRN = Malla(t)
                    g.WriteToFile(f, v)
                    Dim r As New ModGRN(TipoVariable.TipoVacio)
                    ' Desconocida leaves the reader to work out the format from the file itself.
                    r.ReadGRNFromFile(f, VersionesGRNSoportadas.Desconocida)
                    ' Apple and Java headers keep no Z range.
                    Dim conZ As Boolean = v < VersionesGRNSoportadas.AppleBin
                    Assert.True(esperado.IsEqualTo(r.MyGridHeader, conZ), caso)
                    Dim leida As VersionesGRNSoportadas = VersionesGRNSoportadas.Desconocida
                    Using fs As New FileStream(f, FileMode.Open, FileAccess.Read)
                        Assert.True(esperado.IsEqualTo(GridHeader.Read(fs, leida), conZ), caso)
                    End Using
                    ' GridHeader.Read returns the version it found through leida. For Surfer 6
                    ' binary that value also carries the value type, which VersionToTipo must turn
                    ' back into t.
                    If v = VersionesGRNSoportadas.Surfer6Binario Then
                        Assert.Equal(t, ModGRN.VersionToTipo(leida))
                    Else
                        Assert.Equal(v, leida)
                    End If
                    For i As Integer = 1 To 4
                        For j As Integer = 1 To 3
                            ' Every value is a small integer, so an exact comparison holds for
                            ' each type.
                            Assert.True(g.GetZ(i, j) = r.GetZ(i, j), caso)
                        Next
                    Next
                Next
            Next
            Dim a As New ModGRN(TipoVariable.TipoReal, 2, 2, 0.0, 0.5, 0.0, 0.5, 0.0, 0.0)
            a.SetZValue(1, 1, 0.25)
            a.WriteToFile(f, VersionesGRNSoportadas.Surfer6ASCII)
            ' This reads back into the same object. The fraction 0.25 and the Xhi of 0.5 must
            ' survive the comma culture, and the node that was never set must read 0.
            a.ReadGRNFromFile(f, VersionesGRNSoportadas.Desconocida)
            Assert.Equal(New Double() {0.25, 0, 0.5}, New Double() {a.GetZ(1, 1), a.GetZ(2, 1), a.MyGridHeader.Xhi})
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    <Fact> Public Sub Surfer6GrdIsReadByGdal()
        Dim f As String = Path.Combine(dir, "g.grd")
        Dim g As ModGRN = Malla(TipoVariable.TipoSingle)
        g.WriteToFile(f, VersionesGRNSoportadas.Surfer6Binario)
        ' The file is 56 header bytes (a 4-byte tag, two 2-byte counts and six doubles) plus a
        ' 4-byte float for each of the 12 nodes, 104 bytes in all.
        Assert.Equal(56 + 4 * 4 * 3, New FileInfo(f).Length)
        Dim info As String = Ejecuta("gdalinfo", f, "")
        Assert.Contains("Size is 4, 3", info)
        ' GDAL gives the pixel-is-area extent, half a cell out of the nodes.
        Assert.Contains("Upper Left  (   9.7500000,  21.2500000)", info)
        ' The nodes span x 10 to 11.5 and y 20 to 21, so the reported extent adds a quarter unit
        ' on each side.
        Assert.Contains("Lower Right (  11.7500000,  19.7500000)", info)
        Dim pixeles As String = "", valores As String = ""
        For linea As Integer = 0 To 2
            For pixel As Integer = 0 To 3
                pixeles &= pixel & " " & linea & vbLf
                valores &= g.GetZ(pixel + 1, 3 - linea) & vbLf
            Next
        Next
        Assert.Equal(valores, Ejecuta("gdallocationinfo", "-valonly " & f, pixeles))
    End Sub

    <Fact> Public Sub AaiGridReadsWithRowsInPlace()
        Dim g As New ModGRN(TipoVariable.TipoReal)
        g.ReadGRNFromFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "aai_rows.asc"), VersionesGRNSoportadas.Desconocida)
        Assert.True(New GridHeader(3, 2, 95.0, 115.0, 195.0, 205.0, 0, 0).IsEqualTo(g.MyGridHeader, False))
        For i As Integer = 1 To 3
            Assert.Equal(CDbl(i), g.GetZ(i, 1))
            Assert.Equal(i + 3.0, g.GetZ(i, 2))
        Next
    End Sub

    <Fact> Public Sub SubIntHeaderCutsTheBoxOrGivesNull()
        ' 4 x 3 nodes from (10, 20), Dx = Dy = 0.5.
        Dim gh As GridHeader = Malla(TipoVariable.TipoReal).MyGridHeader
        ' The nodes are at x 10, 10.5, 11, 11.5 and y 20, 20.5, 21. The box widens to the nodes
        ' around it: x 10.5 to 11.5 (indices 2 to 4) and y 20 to 20.5 (indices 1 to 2).
        Dim b As IBoundingBox = gh.SubIntHeader(New BoundingBox(10.6, 11.2, 20.1, 20.4))
        Assert.Equal(New Integer() {2, 4, 1, 2}, New Integer() {b.Xmin, b.Xmax, b.Ymin, b.Ymax})
        ' A box wholly to the right of x = 11.5 returns the shared Null instance itself, not just
        ' an equal one.
        Assert.Same(IBoundingBox.Null, gh.SubIntHeader(New BoundingBox(13.0, 14.0, 20.0, 21.0)))
    End Sub

    <Fact> Public Sub GetZValueAgreesWithGetZValueFromBinary()
        Dim f As String = Path.Combine(dir, "g.grn")
        Dim g As ModGRN = Malla(TipoVariable.TipoEntero)
        g.WriteToFile(f, VersionesGRNSoportadas.Surfer6Binario)
        For Each m As TipoInterpolacion In {TipoInterpolacion.Closest, TipoInterpolacion.Bilinear, TipoInterpolacion.BiCuadratic}
            For Each p As PointType In {New PointType(10.2, 20.1, 0), New PointType(11.4, 20.85, 0), New PointType(10.7, 20.6, 0)}
                ' Both paths must give exactly the same Double for every mode at each point.
                Assert.Equal(ModTopo.GetZValueFromBinary(p, m, f), g.GetZValue(p, m))
            Next
        Next
    End Sub
End Class
