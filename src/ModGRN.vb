Imports System.IO
Imports Crisis.Geometry

''' <summary>
''' Grilla con sus valores: el GridHeader y un arreglo (Nx, Ny) de Double con base 1, el nodo (1, 1)
''' en (Xlo, Ylo). Lee y escribe cada formato que lee y escribe GridHeader.
''' </summary>
<Serializable()> _
Public Class ModGRN
    Public Const Surfer6HeaderLength As Integer = 56
    Private Const AppleHeaderLength As Integer = 20
    Private Const Surfer7DataTag As Integer = &H41544144 '"DATA"

    ' The 56-byte binary family: each version stands for one value type and carries its own tag.
    Private Shared ReadOnly mvarFamilia() As VersionesGRNSoportadas = {VersionesGRNSoportadas.SurferHomemadeBin, _
        VersionesGRNSoportadas.Surfer6Bin, VersionesGRNSoportadas.SurferMspBin, VersionesGRNSoportadas.SurferYasirCorrupt_Bin, _
        VersionesGRNSoportadas.Surfer8Bin, VersionesGRNSoportadas.Surfer8DoubleBin}
    Private Shared ReadOnly mvarTipos() As Enumeraciones.TipoVariable = {Enumeraciones.TipoVariable.TipoEntero, _
        Enumeraciones.TipoVariable.TipoSingle, Enumeraciones.TipoVariable.TipoLargo, Enumeraciones.TipoVariable.TipoSimple, _
        Enumeraciones.TipoVariable.TipoByte, Enumeraciones.TipoVariable.TipoReal}
    Private Shared ReadOnly mvarTags() As String = {"DSBI", "DSBB", "DSBL", "DSBS", "DSBY", "DSBD"}

    Private mvarTipo As Enumeraciones.TipoVariable
    Private mvarHeader As GridHeader
    Private mvarZ(,) As Double

#Region "Constructors"
    Sub New(ByVal tipo As Enumeraciones.TipoVariable)
        Me.New(tipo, New GridHeader)
    End Sub
    Sub New(ByVal tipo As Enumeraciones.TipoVariable, ByVal header As GridHeader)
        mvarTipo = tipo
        mvarHeader = header
        ReDim mvarZ(header.Nx, header.Ny)
    End Sub
    Sub New(ByVal tipo As Enumeraciones.TipoVariable, ByVal newNx As Int16, ByVal newNy As Int16, _
            ByVal xlo As Double, ByVal xhi As Double, ByVal ylo As Double, ByVal yhi As Double, _
            ByVal zlo As Double, ByVal zhi As Double)
        Me.New(tipo, New GridHeader(newNx, newNy, xlo, xhi, ylo, yhi, zlo, zhi))
    End Sub
#End Region

    ReadOnly Property MyGridHeader() As GridHeader
        Get
            Return mvarHeader
        End Get
    End Property
    ReadOnly Property Nx() As Int16
        Get
            Return mvarHeader.Nx
        End Get
    End Property
    ReadOnly Property Ny() As Int16
        Get
            Return mvarHeader.Ny
        End Get
    End Property

    Public Function GetZ(ByVal i As Integer, ByVal j As Integer) As Double
        Return mvarZ(i, j)
    End Function
    Public Sub SetZValue(ByVal i As Integer, ByVal j As Integer, ByVal value As Double)
        mvarZ(i, j) = value
    End Sub

    ''' <summary>El valor del nodo que elige SacaIndices, o para BiCuadratic los cuatro nodos de la
    ''' celda pesados por ModTopo.Interpola, como ModTopo.GetZValueFromBinary.</summary>
    Public Function GetZValue(ByVal Punto As PointType, ByVal Metodo As TipoInterpolacion) As Double
        Dim IB As System.Drawing.Point = mvarHeader.SacaIndices(Punto, Metodo)
        If Metodo = TipoInterpolacion.BiCuadratic Then _
            Return ModTopo.Interpola(Punto, IB, mvarHeader, mvarZ(IB.X, IB.Y), mvarZ(IB.X + 1, IB.Y), _
                                     mvarZ(IB.X + 1, IB.Y + 1), mvarZ(IB.X, IB.Y + 1))
        Return mvarZ(IB.X, IB.Y)
    End Function
    Public Function GetCoordinates(ByVal ICol As Integer, ByVal JRow As Integer) As PointType
        Return mvarHeader.GetCoordinates(ICol, JRow)
    End Function
    Public Function SacaIndices(ByVal Punto As PointType, ByVal Metodo As TipoInterpolacion) As System.Drawing.Point
        Return mvarHeader.SacaIndices(Punto, Metodo)
    End Function
    Public Function InsideGrid(ByVal Punto As PointType) As Boolean
        Return mvarHeader.InsideGrid(Punto)
    End Function

#Region "Input-Output"
    ''' <summary>Lee encabezado y valores; con Desconocida la versión la detecta getVersion. Una
    ''' grilla binaria toma el tipo de su versión.</summary>
    Public Sub ReadGRNFromFile(ByVal archivo As String, ByVal version As VersionesGRNSoportadas)
        Using fs As New FileStream(archivo, FileMode.Open, FileAccess.Read)
            mvarHeader = GridHeader.Read(fs, version)
            ReDim mvarZ(Nx, Ny)
            Select Case version
                Case VersionesGRNSoportadas.Surfer6ASCII, VersionesGRNSoportadas.AsciiSoloXYZ_Colombia
                    ' The header's StreamReader read ahead, so the text is read again from the start
                    ' past the header lines (5, or 6 with the line ReadColombia skips).
                    Dim lineas() As String = File.ReadAllLines(archivo)
                    Dim valores As New Queue(Of String)
                    For k As Integer = If(version = VersionesGRNSoportadas.Surfer6ASCII, 5, 6) To lineas.Length - 1
                        For Each s As String In lineas(k).Split(New Char() {" "c, vbTab, ","c}, StringSplitOptions.RemoveEmptyEntries)
                            valores.Enqueue(s)
                        Next
                    Next
                    ' Surfer 6 ASCII rows go from Ylo; the cell-registered ASCII grid stores the top row first.
                    Recorre(version = VersionesGRNSoportadas.AsciiSoloXYZ_Colombia, _
                            Sub(i, j) mvarZ(i, j) = Double.Parse(valores.Dequeue, Globalization.CultureInfo.InvariantCulture))
                Case Else
                    Dim br As BinaryReader = If(version = VersionesGRNSoportadas.JavaBin, New MotorolaBinaryReader(fs), New BinaryReader(fs))
                    Dim tipo As Enumeraciones.TipoVariable = VersionToTipo(version)
                    If version = VersionesGRNSoportadas.Surfer7Bin Then
                        ' ReadSurfer7Binario leaves the stream at the end: walk the sections to DATA.
                        fs.Position = 0
                        Do Until br.ReadInt32 = Surfer7DataTag
                            fs.Seek(br.ReadInt32, SeekOrigin.Current)
                        Loop
                        br.ReadInt32() 'DATA size
                    Else
                        mvarTipo = tipo
                    End If
                    Recorre(EsApple(version), Sub(i, j) mvarZ(i, j) = LeeValor(br, tipo))
            End Select
        End Using
    End Sub

    ''' <summary>Escribe encabezado y valores, con Zlo y Zhi puestos al rango de los valores. Con
    ''' cualquier versión de la familia binaria de 56 bytes escribe la del tipo de la grilla.</summary>
    Public Sub WriteToFile(ByVal archivo As String, ByVal version As VersionesGRNSoportadas)
        Dim zlo As Double = Double.PositiveInfinity
        Dim zhi As Double = Double.NegativeInfinity
        Recorre(False, Sub(i, j)
                           zlo = Math.Min(zlo, mvarZ(i, j))
                           zhi = Math.Max(zhi, mvarZ(i, j))
                       End Sub)
        mvarHeader.SetZlo(zlo)
        mvarHeader.SetZhi(zhi)
        If Array.IndexOf(mvarFamilia, version) >= 0 Then version = TipoToVersion(mvarTipo)

        Using fs As New FileStream(archivo, FileMode.Create)
            mvarHeader.Write(fs, version)
            If version = VersionesGRNSoportadas.Surfer6ASCII Then
                Dim sw As New StreamWriter(fs)
                Recorre(False, Sub(i, j) sw.Write(mvarZ(i, j).ToString(Globalization.CultureInfo.InvariantCulture) & If(i = Nx, vbCrLf, " ")))
                sw.Flush()
            Else
                Dim bw As BinaryWriter = If(version = VersionesGRNSoportadas.JavaBin, New MotorolaBinaryWriter(fs), New BinaryWriter(fs))
                If version = VersionesGRNSoportadas.Surfer7Bin Then bw.Write(Surfer7DataTag) : bw.Write(CInt(Nx) * Ny * 8)
                Dim tipo As Enumeraciones.TipoVariable = VersionToTipo(version)
                Recorre(EsApple(version), Sub(i, j) EscribeValor(bw, tipo, mvarZ(i, j)))
                bw.Flush()
            End If
        End Using
    End Sub

    ''' <summary>Visita los nodos fila por fila, columna 1 primero, desde la fila 1 o desde la Ny.</summary>
    Private Sub Recorre(ByVal desdeArriba As Boolean, ByVal accion As Action(Of Integer, Integer))
        For jj As Integer = 1 To Ny
            For i As Integer = 1 To Nx
                accion(i, If(desdeArriba, Ny + 1 - jj, jj))
            Next
        Next
    End Sub

    ' Apple and Java headers start at the top left corner, so their rows go from the top.
    Private Shared Function EsApple(ByVal version As VersionesGRNSoportadas) As Boolean
        Return version = VersionesGRNSoportadas.AppleBin Or version = VersionesGRNSoportadas.JavaBin
    End Function

    Private Shared Function LeeValor(ByVal br As BinaryReader, ByVal tipo As Enumeraciones.TipoVariable) As Double
        Select Case tipo
            Case Enumeraciones.TipoVariable.TipoReal : Return br.ReadDouble
            Case Enumeraciones.TipoVariable.TipoEntero : Return br.ReadInt32
            Case Enumeraciones.TipoVariable.TipoLargo : Return br.ReadInt64
            Case Enumeraciones.TipoVariable.TipoSimple : Return br.ReadInt16
            Case Enumeraciones.TipoVariable.TipoByte : Return br.ReadByte
            Case Else : Return br.ReadSingle
        End Select
    End Function

    Private Shared Sub EscribeValor(ByVal bw As BinaryWriter, ByVal tipo As Enumeraciones.TipoVariable, ByVal valor As Double)
        Select Case tipo
            Case Enumeraciones.TipoVariable.TipoReal : bw.Write(valor)
            Case Enumeraciones.TipoVariable.TipoEntero : bw.Write(CInt(valor))
            Case Enumeraciones.TipoVariable.TipoLargo : bw.Write(CLng(valor))
            Case Enumeraciones.TipoVariable.TipoSimple : bw.Write(CShort(valor))
            Case Enumeraciones.TipoVariable.TipoByte : bw.Write(CByte(valor))
            Case Else : bw.Write(CSng(valor))
        End Select
    End Sub
#End Region

#Region "Shared"
    ''' <summary>Detecta la versión por los bytes del comienzo del archivo y deja el stream donde
    ''' lo encontró.</summary>
    Public Shared Function getVersion(ByVal fs As FileStream) As VersionesGRNSoportadas
        Dim b(AppleHeaderLength - 1) As Byte
        Dim posicion As Long = fs.Position
        fs.Position = 0
        Dim leidos As Integer = fs.Read(b, 0, b.Length)
        fs.Position = posicion

        Dim tag As String = System.Text.Encoding.ASCII.GetString(b, 0, 4)
        If Array.IndexOf(mvarTags, tag) >= 0 Then Return mvarFamilia(Array.IndexOf(mvarTags, tag))
        If tag = "DSAA" Then Return VersionesGRNSoportadas.Surfer6ASCII
        If tag = "DSRB" Then Return VersionesGRNSoportadas.Surfer7Bin
        If LCase(System.Text.Encoding.ASCII.GetString(b, 0, 5)) = "ncols" Then Return VersionesGRNSoportadas.AsciiSoloXYZ_Colombia
        If leidos < AppleHeaderLength Then Return VersionesGRNSoportadas.Desconocida
        ' Apple and Java headers have no tag: the length must match Nx * Ny read in their byte order.
        Dim bytes As Long = NumBytes(VersionToTipo(VersionesGRNSoportadas.AppleBin))
        If fs.Length = AppleHeaderLength + CLng(BitConverter.ToInt32(b, 12)) * BitConverter.ToInt32(b, 16) * bytes Then _
            Return VersionesGRNSoportadas.AppleBin
        Array.Reverse(b) ' Nx and Ny now sit little-endian at 4 and 0
        If fs.Length = AppleHeaderLength + CLng(BitConverter.ToInt32(b, 0)) * BitConverter.ToInt32(b, 4) * bytes Then _
            Return VersionesGRNSoportadas.JavaBin
        Return VersionesGRNSoportadas.Desconocida
    End Function

    ''' <summary>La marca de 4 bytes de una versión de la familia binaria de 56 bytes.</summary>
    Public Shared Function getID(ByVal version As VersionesGRNSoportadas) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(mvarTags(Array.IndexOf(mvarFamilia, version)))
    End Function

    Public Shared Function NumBytes(ByVal tipo As Enumeraciones.TipoVariable) As Integer
        Select Case tipo
            Case Enumeraciones.TipoVariable.TipoReal, Enumeraciones.TipoVariable.TipoLargo : Return 8
            Case Enumeraciones.TipoVariable.TipoEntero, Enumeraciones.TipoVariable.TipoSingle : Return 4
            Case Enumeraciones.TipoVariable.TipoSimple : Return 2
            Case Enumeraciones.TipoVariable.TipoByte : Return 1
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>La versión de la familia binaria de 56 bytes que guarda valores de ese tipo.</summary>
    Public Shared Function TipoToVersion(ByVal tipo As Enumeraciones.TipoVariable) As VersionesGRNSoportadas
        Return mvarFamilia(Array.IndexOf(mvarTipos, tipo))
    End Function

    ''' <summary>El tipo de los valores de una versión: el suyo en la familia binaria, Int16 en
    ''' Apple y Java, Double en las demás.</summary>
    Public Shared Function VersionToTipo(ByVal version As VersionesGRNSoportadas) As Enumeraciones.TipoVariable
        If Array.IndexOf(mvarFamilia, version) >= 0 Then Return mvarTipos(Array.IndexOf(mvarFamilia, version))
        If EsApple(version) Then Return Enumeraciones.TipoVariable.TipoSimple
        Return Enumeraciones.TipoVariable.TipoReal
    End Function
#End Region

End Class
