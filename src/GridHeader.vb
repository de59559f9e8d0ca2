' Describes a regular 2D grid by node counts, X and Y bounds and a Z range, and converts between
' world coordinates and 1-based node indices. Read picks a private reader by file version,
' detecting the version through ModGRN.getVersion when it is unknown, and each reader fills the
' fields straight from a FileStream. Write dispatches the same way to writers that mirror those
' layouts. Spacing is never stored: Dx and Dy are derived from bounds and counts, so formats that
' carry spacing rebuild Xhi and Yhi on reading. SacaIndices, GetCoordinates, SubHeader and
' SubIntHeader all treat node 1 as sitting at Xlo and Ylo.
Imports System.IO
Imports Crisis.Geometry
Imports System.Math
Imports WELTEZO.CopiaProfunda
Imports DrawingPoint = System.Drawing.Point

''' <summary>
''' La clase GridHeader guarda la información del dominio del grid y la
''' resolución del mismo.
''' </summary>
''' <remarks>Esta clase define la grilla y los movimientos sobre ella,
''' pero no es una grilla de datos, por lo tanto no implementa un indizador
''' como se puede suponer. Para operaciones sobre los datos asociados con la 
''' descripción que esta clase realiza, utilizar la clase ModGRN</remarks>
<Serializable(), _
 CLSCompliant(True)> _
Public Class GridHeader
#Region "Private members"
    ''' <summary>
    ''' Node counts per axis; they bound every index that SacaIndices and SubIntHeader return, and
    ''' being Int16 they cannot exceed 32767.
    ''' </summary>
    Private mvarNx As Int16 = 0
    Private mvarNy As Int16 = 0
    Private mvarXlo As Double = 0
    Private mvarXhi As Double = 0
    Private mvarYlo As Double = 0
    Private mvarYhi As Double = 0
    ''' <summary>
    ''' Z starts as an empty range, positive infinity above negative infinity, and stays so until
    ''' the full-bounds constructor, a reader that carries Z, or SetZlo and SetZhi replace it.
    ''' </summary>
    Private mvarZlo As Double = Double.PositiveInfinity
    Private mvarZhi As Double = Double.NegativeInfinity
#End Region

#Region "Constructors"
    Sub New()
    End Sub
    ''' <summary>
    ''' Copies the X and Y extent of the box; Zlo and Zhi keep their infinite defaults.
    ''' </summary>
    Sub New(ByVal newNx As Int16, ByVal newNy As Int16, ByVal Box As BoundingBox)
        mvarNx = newNx
        mvarNy = newNy
        mvarXlo = Box.Xmin
        mvarXhi = Box.Xmax
        mvarYlo = Box.Ymin
        mvarYhi = Box.Ymax
    End Sub
    Sub New(ByVal newNx As Int16, ByVal newNy As Int16, _
            ByVal newXlo As Double, ByVal newXhi As Double, _
            ByVal newYlo As Double, ByVal newYhi As Double, _
            ByVal newZlo As Double, ByVal newZhi As Double)
        mvarNx = newNx
        mvarNy = newNy
        mvarXlo = newXlo
        mvarXhi = newXhi
        mvarYlo = newYlo
        mvarYhi = newYhi
        mvarZlo = newZlo
        mvarZhi = newZhi
    End Sub
    ''' <summary>
    ''' Builds square cells of size Delta from Xmin and Ymin; the parameter order puts each maximum
    ''' first. Counts round down, so the upper bound snaps to the last whole step: Xmin 0, Xmax
    ''' 10.5, Delta 2 gives Nx = Int(5.25)+1 = 6 and Xhi = 0+2*5 = 10.
    ''' </summary>
    Sub New(ByVal Xmax As Double, ByVal Xmin As Double, ByVal Ymax As Double, _
            ByVal Ymin As Double, ByVal Delta As Double)

        Me.mvarNx = Int((Xmax - Xmin) / Delta) + 1
        Me.mvarNy = Int((Ymax - Ymin) / Delta) + 1
        mvarXlo = Xmin
        mvarXhi = Me.Xlo + Delta * (Me.Nx - 1)
        mvarYlo = Ymin
        mvarYhi = Me.Ylo + Delta * (Me.Ny - 1)

    End Sub

#End Region


#Region "Properties"
    ''' <summary>
    ''' Spacing between adjacent nodes, derived from bounds and count. The division is in Double, so
    ''' Nx of 1 gives NaN or infinity instead of an exception. Example: Xlo 0, Xhi 100, Nx 11 gives
    ''' 10.
    ''' </summary>
    ReadOnly Property Dx() As Double
        Get
            Return (mvarXhi - mvarXlo) / (mvarNx - 1)
        End Get
    End Property

    ReadOnly Property Dy() As Double
        Get
            Return (mvarYhi - mvarYlo) / (mvarNy - 1)
        End Get
    End Property

    ReadOnly Property Xlo() As Double
        Get
            Return mvarXlo
        End Get
    End Property
    ReadOnly Property Xhi() As Double
        Get
            Return mvarXhi
        End Get
    End Property

    ReadOnly Property Ylo() As Double
        Get
            Return mvarYlo
        End Get
    End Property
    ReadOnly Property Yhi() As Double
        Get
            Return mvarYhi
        End Get
    End Property


    ReadOnly Property Nx() As Int16
        Get
            Return mvarNx
        End Get
    End Property
    ReadOnly Property Ny() As Int16
        Get
            Return mvarNy
        End Get
    End Property


    ReadOnly Property Zlo() As Double
        Get
            Return mvarZlo
        End Get
    End Property
    ReadOnly Property Zhi() As Double
        Get
            Return mvarZhi
        End Get
    End Property

    ''' <summary>
    ''' Absolute spans, so they stay positive even when a header holds its bounds in descending
    ''' order.
    ''' </summary>
    ReadOnly Property Ancho() As Double
        Get
            Return Abs(Me.Xhi - Me.Xlo)
        End Get
    End Property

    ReadOnly Property Alto() As Double
        Get
            Return Abs(Me.Yhi - Me.Ylo)
        End Get
    End Property

    ''' <summary>
    ''' Measures the width along the middle Y line: both X ends sit at the average of Ylo and Yhi,
    ''' and the X component KiloNormaliza gives between them is multiplied by 1000.
    ''' </summary>
    ReadOnly Property AnchoEnMetros() As Double
        Get
            Dim yPromedio As Double = (Me.Ylo + Me.Yhi) / 2
            Dim p1 As New PointType(mvarXlo, yPromedio, 0.0)
            Dim p2 As New PointType(mvarXhi, yPromedio, 0.0)
            Return p2.KiloNormaliza(p1).x * 1000
        End Get
    End Property

    ''' <summary>
    ''' Both points carry the Y bounds in their first coordinate with zero elsewhere; the X
    ''' component of KiloNormaliza is then scaled by 1000 as in AnchoEnMetros.
    ''' </summary>
    ReadOnly Property AltoEnMetros() As Double
        Get
            Dim p1 As New PointType(mvarYlo, 0.0, 0.0)
            Dim p2 As New PointType(mvarYhi, 0.0, 0.0)
            Return p2.KiloNormaliza(p1).x * 1000
        End Get
    End Property

    ReadOnly Property MidPoint() As PointType
        Get
            Return New PointType((Me.Xhi + Me.Xlo) / 2, (Me.Yhi + Me.Ylo) / 2, 0.0)
        End Get
    End Property
#End Region

#Region "Methods"

#Region "Input-Output"
    ''' <summary>
    ''' Lee el encabezado por informacion de archivo.
    ''' </summary>
    ''' <param name="fs">Stream donde se encuentra el archivo</param>
    ''' <param name="version">La version se puede dar para forzar la lectura de un casteo, 
    ''' si da desconocido lo resolvera la funcion ModGRN.getVersion</param>
    ''' <returns>Un nuevo GridHeader</returns>
    ''' <remarks>No deja el stream en el mismo lugar adonde lo encontro.</remarks>
    Public Shared Function Read(ByRef fs As FileStream, _
                                Optional ByRef Version As VersionesGRNSoportadas = VersionesGRNSoportadas.Desconocida) As GridHeader
        Dim gh As New GridHeader
        ' Version is ByRef, so when it arrives as Desconocida the caller gets back the version
        ' detected from the stream.
        If Version = VersionesGRNSoportadas.Desconocida Then _
            Version = ModGRN.getVersion(fs)

        ' The six binary variants listed first share one header layout, the one ReadSurfer6Binario
        ' parses and WriteBinary writes.
        Select Case Version
            Case VersionesGRNSoportadas.SurferHomemadeBin, _
                 VersionesGRNSoportadas.Surfer6Bin, _
                 VersionesGRNSoportadas.SurferMspBin, _
                 VersionesGRNSoportadas.SurferYasirCorrupt_Bin, _
                 VersionesGRNSoportadas.Surfer8Bin, _
                 VersionesGRNSoportadas.Surfer8DoubleBin
                gh.ReadSurfer6Binario(fs)
            Case VersionesGRNSoportadas.Surfer7Bin
                gh.ReadSurfer7Binario(fs)
            Case VersionesGRNSoportadas.AsciiSoloXYZ_Colombia
                gh.ReadColombia(fs)
            Case VersionesGRNSoportadas.Surfer6ASCII
                gh.ReadSurfer6ASCII(fs)
            Case VersionesGRNSoportadas.AppleBin
                gh.ReadAppleBin(fs)
            Case VersionesGRNSoportadas.JavaBin
                gh.ReadJavaBin(fs)
            ' Any other version, including Desconocida when getVersion cannot resolve it, ends in
            ' InvalidCastException.
            Case Else
                gh = Nothing
                Throw New InvalidCastException("Versión de archivo no soportada en lectura de GridHeader: " + Version.ToString)
        End Select

        Return gh
    End Function
    ''' <summary>
    ''' Reads five text lines from the current position. StreamReader buffers ahead, so the
    ''' FileStream position afterwards can lie past the header rather than at the first data line. A
    ''' line missing because the stream ended comes back as Nothing and makes Split throw.
    ''' </summary>
    Private Sub ReadSurfer6ASCII(ByRef fs As FileStream)
        Dim line() As String
        Dim streamR As New StreamReader(fs)
        Dim a As String

        ' The first line is read only to move past it; WriteASCII puts its format tag there.
        a = streamR.ReadLine
        line = a.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        'Polemica linea

        a = streamR.ReadLine
        line = a.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        ' Counts come before bounds; Int16.Parse throws above 32767 and uses the current culture,
        ' while the Double values use the invariant one.
        mvarNx = Int16.Parse(line(0))
        mvarNy = Int16.Parse(line(1))

        a = streamR.ReadLine
        line = a.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        mvarXlo = Double.Parse(line(0), Globalization.CultureInfo.InvariantCulture)
        mvarXhi = Double.Parse(line(1), Globalization.CultureInfo.InvariantCulture)

        a = streamR.ReadLine
        line = a.Split(New Char() {" "c, vbTab, ","c}, StringSplitOptions.RemoveEmptyEntries)
        mvarYlo = Double.Parse(line(0), Globalization.CultureInfo.InvariantCulture)
        mvarYhi = Double.Parse(line(1), Globalization.CultureInfo.InvariantCulture)

        a = streamR.ReadLine
        line = a.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        mvarZlo = Double.Parse(line(0), Globalization.CultureInfo.InvariantCulture)
        mvarZhi = Double.Parse(line(1), Globalization.CultureInfo.InvariantCulture)

    End Sub
    ''' <summary>
    ''' Each of the first five lines holds a label and a value, and only the second token is used:
    ''' Nx, Ny, Xlo, Ylo and one spacing. Z stays at its infinite defaults because this format
    ''' carries none.
    ''' </summary>
    Private Sub ReadColombia(ByVal fs As FileStream)
        Dim line() As String
        Dim streamR As New StreamReader(fs)
        Dim a As String
        Dim Dx As Double

        a = streamR.ReadLine
        line = a.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        mvarNx = Int16.Parse(line(1))

        a = streamR.ReadLine
        line = a.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        mvarNy = Int16.Parse(line(1))

        a = streamR.ReadLine
        line = a.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        mvarXlo = Double.Parse(line(1), Globalization.CultureInfo.InvariantCulture)

        a = streamR.ReadLine
        line = a.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        mvarYlo = Double.Parse(line(1), Globalization.CultureInfo.InvariantCulture)

        a = streamR.ReadLine
        line = a.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' This local Dx shadows the property, and the one spacing serves both axes: Nx 101, Xlo
        ' 500, spacing 10 gives Xhi 500+100*10 = 1500.
        Dx = Double.Parse(line(1), Globalization.CultureInfo.InvariantCulture)

        'Calculo los lados opuestos
        mvarXhi = mvarXlo + (mvarNx - 1) * Dx
        mvarYhi = mvarYlo + (mvarNy - 1) * Dx

        'Me salteo la linea siguiente que tiene texto inútil
        a = streamR.ReadLine
    End Sub
    ''' <summary>
    ''' Reads tagged sections, each starting with an Int32 tag and an Int32 byte count. Only the
    ''' grid section is parsed; every other section is skipped by its count. The loop runs until the
    ''' stream position reaches its length, so the whole stream is consumed, not just the header.
    ''' </summary>
    Private Sub ReadSurfer7Binario(ByVal fs As FileStream)
        Dim br As New BinaryReader(fs)
        Dim ID_Tag_1 As Integer
        Dim ID_Tag_2 As Integer
        Dim Version As Integer

        ID_Tag_1 = br.ReadInt32
        ID_Tag_2 = br.ReadInt32
        Version = br.ReadInt32

        ' Only the first tag is checked; the second is read and ignored, and version 1 or 2 is
        ' accepted.
        If ID_Tag_1 <> 1112691524 Then _
            Throw New System.InvalidCastException("Archivo Surfer 7 con formato incorrecto. ID_Tag_1 = " & CStr(ID_Tag_1))
        If (Version <> 1) And (Version <> 2) Then _
            Throw New System.Exception("Formato Surfer 7 no soportado: Versión = " & CStr(Version))

        Do
            Dim ID_Tag_3 As Integer
            Dim BytesToSkip As Integer
            Dim Dx, Dy As Double
            ID_Tag_3 = br.ReadInt32
            BytesToSkip = br.ReadInt32
            Select Case ID_Tag_3
                Case 1145655879   '<- "GRID"
                    ' This section stores rows before columns, and the lower-left corner plus
                    ' spacing rather than both bounds. Its ten values, two Int32 and eight Double,
                    ' come to 72 bytes, so BytesToSkip is not needed here. Example: Xlo 0, Nx 11,
                    ' Dx 2.5 gives Xhi 25. Assigning the Int32 counts to the Int16 fields throws
                    ' OverflowException above 32767.
                    mvarNy = br.ReadInt32
                    mvarNx = br.ReadInt32
                    mvarXlo = br.ReadDouble
                    mvarYlo = br.ReadDouble
                    Dx = br.ReadDouble
                    Dy = br.ReadDouble
                    mvarXhi = mvarXlo + (mvarNx - 1) * Dx
                    mvarYhi = mvarYlo + (mvarNy - 1) * Dy
                    mvarZlo = br.ReadDouble
                    mvarZhi = br.ReadDouble
                    br.ReadDouble() 'xSkew
                    br.ReadDouble() 'rot
                Case Else
                    br.ReadBytes(BytesToSkip)
            End Select
        Loop While fs.Position < fs.Length
    End Sub
    ''' <summary>
    ''' Reads five Int32 fixed-point fields scaled by 1,000,000: top Y, left X, one spacing for both
    ''' axes, then Nx and Ny. The bottom Y is derived downward: yhi 5,000,000, delta 250,000, yn 5
    ''' gives Ylo (5,000,000 − 1,000,000)/1,000,000 = 4 and Yhi 5. The products use Integer
    ''' arithmetic, so a large delta times count overflows before the division. Z is reset to the
    ''' empty infinite range because the format has no Z bounds.
    ''' </summary>
    Private Sub ReadAppleBin(ByVal fs As FileStream)
        Const tolerance As Integer = 1000000
        Dim br As New BinaryReader(fs)
        Dim yhi As Integer = br.ReadInt32
        Dim xmin As Integer = br.ReadInt32
        Dim delta As Integer = br.ReadInt32
        Dim xn As Integer = br.ReadInt32
        Dim yn As Integer = br.ReadInt32

        mvarNx = xn
        mvarNy = yn
        mvarXlo = xmin / tolerance
        mvarXhi = (xmin + delta * (xn - 1)) / tolerance
        mvarYlo = (yhi - delta * (yn - 1)) / tolerance
        mvarYhi = yhi / tolerance
        mvarZlo = Double.PositiveInfinity
        mvarZhi = Double.NegativeInfinity
    End Sub
    ''' <summary>
    ''' Same five fields and arithmetic as ReadAppleBin, read through MotorolaBinaryReader instead
    ''' of BinaryReader; keep the two in step when changing either.
    ''' </summary>
    Private Sub ReadJavaBin(ByVal fs As FileStream)
        Const tolerance As Integer = 1000000
        Dim br As New MotorolaBinaryReader(fs)
        Dim yhi As Integer = br.ReadInt32
        Dim xmin As Integer = br.ReadInt32
        Dim delta As Integer = br.ReadInt32
        Dim xn As Integer = br.ReadInt32
        Dim yn As Integer = br.ReadInt32

        mvarNx = xn
        mvarNy = yn
        mvarXlo = xmin / tolerance
        mvarXhi = (xmin + delta * (xn - 1)) / tolerance
        mvarYlo = (yhi - delta * (yn - 1)) / tolerance
        mvarYhi = yhi / tolerance
        mvarZlo = Double.PositiveInfinity
        mvarZhi = Double.NegativeInfinity


    End Sub
    ''' <summary>
    ''' Reads the layout WriteBinary writes: a four-byte tag that is not checked, Int16 counts, then
    ''' the X, Y and Z bounds as Double pairs, taken directly with nothing derived.
    ''' </summary>
    Private Sub ReadSurfer6Binario(ByVal fs As FileStream)
        Dim br As BinaryReader
        Dim tag() As Byte

        br = New BinaryReader(fs)
        tag = br.ReadBytes(4)  'DSBB
        mvarNx = br.ReadInt16
        mvarNy = br.ReadInt16
        mvarXlo = br.ReadDouble()
        mvarXhi = br.ReadDouble()
        mvarYlo = br.ReadDouble()
        mvarYhi = br.ReadDouble()
        mvarZlo = br.ReadDouble()
        mvarZhi = br.ReadDouble()
    End Sub

    ''' <summary>
    ''' Escribe el GridHeader como si estuviera como una sección más dentro de otro grn más grande
    ''' </summary>
    ''' <exception cref="InvalidCastException"></exception>
    Public Sub Write(ByVal fs As FileStream, ByVal version As VersionesGRNSoportadas)
        ' Each branch writes from the current stream position and leaves the stream open.
        Select Case version
            Case VersionesGRNSoportadas.Surfer7Bin
                Me.WriteSurfer7(fs)
            Case VersionesGRNSoportadas.SurferHomemadeBin, _
                 VersionesGRNSoportadas.Surfer6Bin, _
                 VersionesGRNSoportadas.SurferMspBin, _
                 VersionesGRNSoportadas.SurferYasirCorrupt_Bin, _
                 VersionesGRNSoportadas.Surfer8Bin, _
                 VersionesGRNSoportadas.Surfer8DoubleBin
                Me.WriteBinary(fs, version)
            Case VersionesGRNSoportadas.AppleBin
                Me.WriteAppleBin(fs)
            Case VersionesGRNSoportadas.JavaBin
                Me.WriteJavaBin(fs)
            Case VersionesGRNSoportadas.Surfer6ASCII
                ' The writer is flushed so the text reaches fs before returning, and left
                ' undisposed because disposing it would close fs.
                Dim sw As New StreamWriter(fs)
                Me.WriteASCII(sw)
                sw.Flush()
            Case Else
                Throw New InvalidCastException("Writing of GridHeader has not been programmed for version " + version.ToString)
        End Select
    End Sub
    ''' <summary>
    ''' Stores spacing instead of upper bounds, so ReadSurfer7Binario rebuilds Xhi as Xlo+(Nx−1)·Dx
    ''' and a header round-trips up to floating-point rounding. Counts are widened to Int32 because
    ''' the section stores four-byte counts, and Ny precedes Nx as in the reader. The declared size
    ''' 72 is the two Int32 and eight Double values that follow it.
    ''' </summary>
    Friend Sub WriteSurfer7(ByVal fs As FileStream)
        Dim bw As New BinaryWriter(fs)
        bw.Write(1112691524)  'Id_Tag_1
        bw.Write(4)           'Id_Tag_2
        bw.Write(1)           'Version
        bw.Write(1145655879)  'Id_Tag_3 "GRID"
        bw.Write(72)          'size
        bw.Write(CInt(Me.Ny)) 'Ny
        bw.Write(CInt(Me.Nx)) 'Nx
        bw.Write(Me.Xlo)      'Xlo
        bw.Write(Me.Ylo)      'Ylo
        bw.Write(Me.Dx)       'Dx
        bw.Write(Me.Dy)       'Dy
        bw.Write(Me.Zlo)      'Zlo
        bw.Write(Me.Zhi)      'Zhi
        bw.Write(0.0)         'xSkew
        bw.Write(1.70141E+38) 'rot
    End Sub
    ''' <summary>
    ''' Mirrors ReadSurfer6Binario field for field: the version's tag from ModGRN.getID, the Int16
    ''' counts written as two bytes each, then the six Double bounds.
    ''' </summary>
    Friend Sub WriteBinary(ByVal fs As FileStream, ByVal version As VersionesGRNSoportadas)
        Dim bw As New BinaryWriter(fs)
        bw.Write(ModGRN.getID(version))
        bw.Write(Me.Nx)
        bw.Write(Me.Ny)
        bw.Write(Me.Xlo)
        bw.Write(Me.Xhi)
        bw.Write(Me.Ylo)
        bw.Write(Me.Yhi)
        bw.Write(Me.Zlo)
        bw.Write(Me.Zhi)
    End Sub
    ''' <summary>
    ''' Fixed-point form that ReadAppleBin reads back, storing the top Y rather than the bottom.
    ''' Only Dx is written, so after reading Dy equals Dx. CInt rounds to nearest, e.g. Xlo
    ''' 12.3456789 becomes 12345679, and throws OverflowException once a scaled value leaves the
    ''' Int32 range, beyond about ±2147.48.
    ''' </summary>
    Friend Sub WriteAppleBin(ByVal fs As FileStream)
        Const tolerance As Integer = 1000000
        Dim bw As New BinaryWriter(fs)
        bw.Write(CInt(Me.Yhi * tolerance))
        bw.Write(CInt(Me.Xlo * tolerance))
        bw.Write(CInt(Me.Dx * tolerance))
        bw.Write(CInt(Me.Nx))
        bw.Write(CInt(Me.Ny))
    End Sub
    ''' <summary>
    ''' Same fields and scaling as WriteAppleBin through MotorolaBinaryWriter, matching ReadJavaBin.
    ''' </summary>
    Friend Sub WriteJavaBin(ByVal fs As FileStream)
        Const tolerance As Integer = 1000000
        Dim bw As New MotorolaBinaryWriter(fs)
        bw.Write(CInt(Me.Yhi * tolerance))
        bw.Write(CInt(Me.Xlo * tolerance))
        bw.Write(CInt(Me.Dx * tolerance))
        bw.Write(CInt(Me.Nx))
        bw.Write(CInt(Me.Ny))
    End Sub
    Friend Sub WriteASCII(ByRef sr As StreamWriter)
        sr.WriteLine("DSAA")
        ' Values use the invariant culture's point, because ReadSurfer6ASCII also splits on commas.
        Dim c As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        ' Values are separated by three spaces; the reader splits on spaces with empty entries
        ' removed, so any run of spaces parses the same.
        sr.WriteLine(Me.Nx.ToString + "   " + Me.Ny.ToString)
        sr.WriteLine(Me.Xlo.ToString(c) + "   " + Me.Xhi.ToString(c))
        sr.WriteLine(Me.Ylo.ToString(c) + "   " + Me.Yhi.ToString(c))
        sr.WriteLine(Me.Zlo.ToString(c) + "   " + Me.Zhi.ToString(c))
    End Sub
#End Region

    ''' <summary>
    ''' After construction or Read, the Z bounds are the only fields that can still change; these
    ''' setters do not check that Zlo stays below Zhi.
    ''' </summary>
    Public Sub SetZhi(ByVal newZhi As Double)
        mvarZhi = newZhi
    End Sub
    Public Sub SetZlo(ByVal newZlo As Double)
        mvarZlo = newZlo
    End Sub

    Public Function SuperClon() As GridHeader
        Return CopiaProfunda.CopiaProfunda.SuperClon(Me)
    End Function

    ''' <summary>Devuelve el subindice al nodo que se encuentra más a la izquierda-abajo del
    ''' punto coordenado Punto en las coordenadas del manejador de grilla.</summary>
    Public Function SacaIndices(ByVal Punto As PointType, ByVal Metodo As TipoInterpolacion) As DrawingPoint
        ' Converts to a 1-based fractional position, so Xlo maps to 1.0. Example: Xlo 0, Dx 10, x
        ' 25 gives 3.5.
        Dim iCol As Integer, jRow As Integer
        Dim PuntoFloatCol As Double = (Punto.x - Me.Xlo) / Me.Dx + 1
        Dim PuntoFloatRow As Double = (Punto.y - Me.Ylo) / Me.Dy + 1
        Dim solucion As DrawingPoint

        Select Case Metodo
            ' Truncates to the node left-below, clamped to 1..N−1 so that node i+1 always exists
            ' for interpolation. In the example 3.5 gives column 3; a point left of the grid at
            ' −0.5 gives Int −1 and is clamped to 1.
            Case TipoInterpolacion.BiCuadratica, _
                 TipoInterpolacion.LowerBounds
                iCol = Int(PuntoFloatCol)
                jRow = Int(PuntoFloatRow)
                iCol = Math.Max(iCol, 1)
                iCol = Math.Min(iCol, Me.Nx - 1)
                jRow = Math.Max(jRow, 1)
                jRow = Math.Min(jRow, Me.Ny - 1)
            ' Rounds to the nearest node, clamped to 1..N. CInt rounds halves to even, so 3.5
            ' gives 4 but 2.5 gives 2.
            Case TipoInterpolacion.NearestNeighbour
                iCol = CInt(PuntoFloatCol)
                jRow = CInt(PuntoFloatRow)
                iCol = Math.Max(iCol, 1)
                iCol = Math.Min(iCol, Me.Nx)
                jRow = Math.Max(jRow, 1)
                jRow = Math.Min(jRow, Me.Ny)
        End Select

        ' Any other TipoInterpolacion matches no Case, leaving both indices at 0.
        solucion.X = iCol
        solucion.Y = jRow
        Return solucion
    End Function

    ''' <summary>Devuelve el punto coordenado del vértice indexado del Grid Data</summary>
    Public Function GetCoordinates(ByVal ICol As Integer, ByVal JRow As Integer) As PointType
        Dim Punto As New PointType(0, 0, 0)

        ' Inverse of SacaIndices with index 1 at Xlo and Ylo; indices are not checked, so values
        ' outside 1..Nx or 1..Ny extrapolate beyond the bounds.
        Punto.x = Me.Xlo + Me.Dx * (ICol - 1)
        Punto.y = Me.Ylo + Me.Dy * (JRow - 1)

        Return Punto
    End Function
    Public Function InsideX(ByVal X As Double) As Boolean
        ' The product of the distances to both bounds is zero or negative only when X lies between
        ' them, inclusive, whichever bound is larger. Example: bounds 0 and 10 with X 12 give 12·2
        ' = 24 > 0, so False; X 10 gives 0, so True.
        If (X - Xlo) * (X - Xhi) > 0 Then Return False
        Return True
    End Function
    Public Function InsideY(ByVal Y As Double) As Boolean
        If (Y - Ylo) * (Y - Yhi) > 0 Then Return False
        Return True
    End Function
    Public Function InsideGrid(ByVal Coordinates As PointType) As Boolean
        If Not InsideX(Coordinates.x) Then Return False
        If Not InsideY(Coordinates.y) Then Return False
        Return True
    End Function


    Public Function ToBoundingBox() As BoundingBox
        Return New BoundingBox(mvarXlo, mvarXhi, mvarYlo, mvarYhi)
    End Function

    Public Function IsEqualTo(ByVal gh As GridHeader, ByVal includeZ As Boolean, Optional ByVal NumRND As Integer = 5) As Boolean
        ' Bounds match after rounding to NumRND decimals, counts match exactly, and Z is compared
        ' exactly only when includeZ is set. With the default 5, 10.000001 and 10.000004 both
        ' round to 10.0. Two untouched infinite Z ranges compare equal, since infinity equals
        ' itself.
        If Not Math.Round(Xlo, NumRND) = Math.Round(gh.Xlo, NumRND) Then Return False
        If Not Math.Round(Xhi, NumRND) = Math.Round(gh.Xhi, NumRND) Then Return False
        If Not Math.Round(Ylo, NumRND) = Math.Round(gh.Ylo, NumRND) Then Return False
        If Not Math.Round(Yhi, NumRND) = Math.Round(gh.Yhi, NumRND) Then Return False
        If Not Nx = gh.Nx Then Return False
        If Not Ny = gh.Ny Then Return False

        If Not includeZ Then Return True

        If Not Zhi = gh.Zhi Then Return False
        If Not Zlo = gh.Zlo Then Return False

        Return True
    End Function

    Public Function KiloNormalized(ByVal KNPoint As PointType, ByVal z As Double) As GridHeader
        ' Passes both corners through KiloNormaliza relative to KNPoint with the given z, keeps
        ' the node counts and sets Z to zero rather than the infinite range.
        Dim ul As New PointType(Xlo, Ylo, z)
        Dim lr As New PointType(Xhi, Yhi, z)
        Dim kn_ul As PointType = ul.KiloNormaliza(KNPoint)
        Dim kn_lr As PointType = lr.KiloNormaliza(KNPoint)
        Return New GridHeader(Me.Nx, Me.Ny, kn_ul.x, kn_lr.x, kn_ul.y, kn_lr.y, 0.0, 0.0)
    End Function

    ''' <summary>Deveulve el bounding rectangle que contiene al bounding box, con las coordenadas del banco de datos</summary>
    Public Function SubHeader(ByVal BB As BoundingBox) As GridHeader
        Dim IndUL As DrawingPoint
        Dim IndLR As DrawingPoint
        Dim ULPoint As PointType
        Dim LRPoint As PointType
        Dim subNx As Int16, subNy As Int16

        'Encuentro los indices Upper-Left y lower-right del bounding rectangle deseado
        IndUL = SacaIndices(New PointType(BB.Xmin, BB.Ymin, 0.0), TipoInterpolacion.LowerBounds)
        IndUL.X = Math.Max(IndUL.X, 1)
        IndUL.Y = Math.Max(IndUL.Y, 1)
        IndLR = SacaIndices(New PointType(BB.Xmax, BB.Ymax, 0.0), TipoInterpolacion.LowerBounds)
        ' One node past the lower-bound index of the far corner, so the subgrid covers the whole
        ' box. Example: Xlo 0, Dx 10, Nx 11, box X 25..62 gives columns 3 to 8, that is X 20..70,
        ' with subNx 6.
        IndLR.X = Math.Min(IndLR.X + 1, Me.Nx)
        IndLR.Y = Math.Min(IndLR.Y + 1, Me.Ny)

        'Calculo NX, NY de la nueva mascara
        subNx = CShort(IndLR.X - IndUL.X + 1)
        subNy = CShort(IndLR.Y - IndUL.Y + 1)

        ULPoint = Me.GetCoordinates(IndUL.X, IndUL.Y)
        LRPoint = Me.GetCoordinates(IndLR.X, IndLR.Y)

        'Creo la nueva cabecera
        If subNx > 0 And subNy > 0 Then
            ' Because SacaIndices clamps, a box wholly outside the grid still yields two nodes
            ' along the nearest edge; counts drop to zero or below only when the box's maximum
            ' lies below its minimum, and then a zero-count header is returned.
            Return New GridHeader(subNx, subNy, ULPoint.x, LRPoint.x, ULPoint.y, LRPoint.y, 0.0, 0.0)
        Else
            Return New GridHeader(0, 0, ULPoint.x, LRPoint.x, ULPoint.y, LRPoint.y, 0.0, 0.0)
        End If
    End Function

    ''' <summary>Deveulve el bounding rectangle que contiene al bounding box,
    ''' con las coordenadas de la grilla discreta (y no con las coordenadas de los
    ''' datos.)</summary>
    Public Function SubIntHeader(ByVal BB As BoundingBox) As IBoundingBox
        Dim IndUL As DrawingPoint
        Dim IndLR As DrawingPoint

        'Encuentro los indices Upper-Left y lower-right del bounding rectangle deseado
        ' The node left-below each corner, as SacaIndices gives it but not clamped to the grid.
        IndUL = New DrawingPoint(Int((BB.Xmin - Me.Xlo) / Me.Dx + 1), Int((BB.Ymin - Me.Ylo) / Me.Dy + 1))
        IndLR = New DrawingPoint(Int((BB.Xmax - Me.Xlo) / Me.Dx + 1), Int((BB.Ymax - Me.Ylo) / Me.Dy + 1))
        ' The far corner is extended by one node before the outside checks, so a box ending half a
        ' step left of Xlo gets index 1 and is kept as column 1 rather than Null.
        IndLR.X += 1
        IndLR.Y += 1

        ' Null only when both corners lie beyond the same side on either axis; otherwise the
        ' corners are clamped to 1..N. Example: Xlo 0, Dx 10, Nx 11, box X −15..30 gives −1 and 5,
        ' clamped to columns 1..5.
        If IndUL.X < 1 And IndLR.X < 1 Then Return IBoundingBox.Null
        If IndUL.X > Me.Nx And IndLR.X > Me.Nx Then Return IBoundingBox.Null
        If IndUL.Y < 1 And IndLR.Y < 1 Then Return IBoundingBox.Null
        If IndUL.Y > Me.Ny And IndLR.Y > Me.Ny Then Return IBoundingBox.Null

        IndUL.X = Math.Max(IndUL.X, 1)
        IndUL.Y = Math.Max(IndUL.Y, 1)
        IndLR.X = Math.Min(IndLR.X, Me.Nx)
        IndLR.Y = Math.Min(IndLR.Y, Me.Ny)

        Return New IBoundingBox(IndUL.X, IndLR.X, IndUL.Y, IndLR.Y)

    End Function
#End Region

End Class
