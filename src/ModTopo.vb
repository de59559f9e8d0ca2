Option Explicit On 
Imports Crisis.Geometry
<Serializable(), CLSCompliant(True)> _
Public Class ModTopo

    'Class that stores and manages topogaphy data. Multiple GRNs may be used to store topograhpy data in a mosaic style.
    'the different grids are composed of a general header and a list of file names and there are routines to retreive
    'altitudes from the different grids.

    Private mvarNumeroDeArchivos As Integer
    Private mvarTipo As Enumeraciones.TipoVariable
    Private mvarCabeza As New GridHeader
    Private mvarMallas() As ModGRN
    Private mvarCurrentGridNumber As Integer = 0
    Private mvarCurrentGrid As ModGRN
    Private mvarArchivos() As String
    Private mvarInicializada As Boolean = False
    Private NumLecturas As Integer
    Public ReadOnly Property TipoVar() As Enumeraciones.TipoVariable
        Get
            Return mvarTipo
        End Get
    End Property
    Public ReadOnly Property GeneralHeader() As GridHeader
        Get
            Return mvarCabeza
        End Get
    End Property
    Public ReadOnly Property NumMallas() As Integer
        Get
            Return mvarNumeroDeArchivos
        End Get
    End Property
    Public ReadOnly Property Limites() As Crisis.Geometry.BoundingBox
        Get
            Return mvarCabeza.ToBoundingBox
        End Get
    End Property
    Default Public ReadOnly Property GridHeader(ByVal index As Integer) As GridHeader
        Get
            ' Grid headers are 1-based; 0 and anything above NumMallas throw.
            If index > 0 And index <= mvarNumeroDeArchivos Then
                Return mvarMallas(index).MyGridHeader
            Else
                Throw New IndexOutOfRangeException("An attempt has been made to retrieve an unexistent grid header")
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns a list of error messages; an empty list means success. The initialised flag and the
    ''' tile cache are cleared first, so a failed reload leaves the instance unusable.
    ''' </summary>
    Public Function IniciaTopo(ByVal Arch As String) As ArrayList
        mvarInicializada = False
        mvarCurrentGridNumber = 0
        Dim errores As New ArrayList
        If Arch = "" Or LCase(Arch) = "empty" Then
            'if it doesn't have a file name it will never be initialized
            errores.Add("Es necesario especificar un nombre de archivo para modTopo")
            Return errores
        End If
        If Not IO.File.Exists(Arch) Then
            errores.Add("No existe el archivo modTopo " & Arch)
            Return errores
        End If

        ' Relative grid names in the list are resolved against the directory of the modTopo file.
        Dim directoryName As String = IO.Path.GetDirectoryName(arch) & "\"

        Dim FichTopo As Integer = FreeFile()
        Try
            Dim existeMalla As Boolean = False
            FileOpen(FichTopo, Arch, OpenMode.Input)
            Dim N As Integer
            Dim TipoInt As Integer
            Input(FichTopo, N)
            Input(FichTopo, TipoInt)
            mvarNumeroDeArchivos = N
            mvarTipo = CType(TipoInt, Enumeraciones.TipoVariable)
            Select Case mvarTipo
                Case Enumeraciones.TipoVariable.TipoReal, Enumeraciones.TipoVariable.TipoBit, Enumeraciones.TipoVariable.TipoByte, Enumeraciones.TipoVariable.TipoEntero, Enumeraciones.TipoVariable.TipoLargo, Enumeraciones.TipoVariable.TipoSimple
                Case Else
                    mvarTipo = Enumeraciones.TipoVariable.TipoVacio
                    FileClose(FichTopo)
                    errores.Add("No se reconoce el siguiente tipo de variable: " & TipoInt)
                    Return errores
            End Select

            ' Arrays are sized N so grids are addressed 1..N; index 0 stays unused.
            ReDim mvarMallas(N), mvarArchivos(N)

            Dim Xmin As Double, Ymin As Double, Nx As Short, Ny As Short, SizeX As Double, SizeY As Double

            'Static header shared between all grids in the file.
            Input(FichTopo, Xmin)
            Input(FichTopo, Ymin)

            ' The file stores Nx, SizeX, SizeY, Ny in this order. These reads must keep that order
            ' or every later value shifts.
            Input(FichTopo, Nx)
            Input(FichTopo, SizeX)
            Input(FichTopo, SizeY)
            Input(FichTopo, Ny)

            mvarCabeza = New GridHeader(Nx, Ny, Xmin, Xmin + Nx * SizeX, Ymin, Ymin + Ny * SizeY, 0.0, 0.0)

            Dim currentAltitudesGridFile As String

            'Stores the first grid found in the file.
            Dim memorizedGrid As Integer = 0
            For nG As Integer = 1 To mvarNumeroDeArchivos
                mvarMallas(nG) = New ModGRN(mvarTipo)
                'variable para guardar el nombre del fichero de mallas
                currentAltitudesGridFile = ""
                Input(FichTopo, currentAltitudesGridFile)

                If IO.Path.IsPathRooted(currentAltitudesGridFile) Then
                    'The grid file is an absolute path
                Else
                    currentAltitudesGridFile = directoryName & currentAltitudesGridFile
                End If
                If IO.File.Exists(currentAltitudesGridFile) Then
                    Dim fs As New IO.FileStream(currentAltitudesGridFile, IO.FileMode.Open, IO.FileAccess.Read)

                    Dim version As VersionesGRNSoportadas = VersionesGRNSoportadas.Desconocida
                    Dim mallaHeader As GridHeader
                    Try
                        mallaHeader = Global.WELTEZO.FileTypes.GridHeader.Read(fs, version)
                    Finally
                        fs.Close()
                    End Try
                    Dim result As ArrayList = CorrigeEncabezado(mallaHeader, currentAltitudesGridFile, version)
                    If result.Count = 0 Then


                        mvarMallas(nG) = New ModGRN(mvarTipo, mallaHeader)
                        mvarArchivos(nG) = currentAltitudesGridFile

                        Select Case version
                            Case VersionesGRNSoportadas.Desconocida, VersionesGRNSoportadas.Surfer6ASCII, VersionesGRNSoportadas.Surfer7ASCII, VersionesGRNSoportadas.Surfer7Binario
                                'Do nothing
                            Case Else
                                Dim size1 As Long = ModGRN.Surfer6HeaderLength + CLng(mvarMallas(nG).Nx) * CLng(mvarMallas(nG).Ny) * ModGRN.NumBytes(mvarTipo)
                                Dim myFileInfo As New IO.FileInfo(currentAltitudesGridFile)
                                Dim size2 As Long = myFileInfo.Length
                                ' Expected size is header plus Nx*Ny values; for example, 100x50
                                ' four-byte values give header length + 20000. A mismatch only
                                ' adds a message, but that message alone makes initialisation fail
                                ' below.
                                If size1 <> size2 Then errores.Add("El archivo " & currentAltitudesGridFile & " no tiene el tamaño correcto")
                        End Select
                        existeMalla = True
                        'Almacena el número de la primera malla que existe
                        If memorizedGrid = 0 Then memorizedGrid = nG
                    Else
                        errores.AddRange(result)
                    End If
                Else
                    ' A missing grid file is tolerated. Its name stays blank, so lookups over that
                    ' tile return NaN and SacaSubMalla skips it.
                    mvarArchivos(nG) = ""
                End If
            Next
            ' Any message fails the whole initialisation, even if other grids loaded. That
            ' includes a size mismatch or a rejected header in a single grid.
            If existeMalla And errores.Count = 0 Then
                ' Loading the first valid grid sets mvarCurrentGrid before the instance is marked
                ' initialised.
                CargaMalla(memorizedGrid)
                mvarInicializada = True
                Return errores
            Else
                errores.Add("No existe ningún archivo de malla de topografía en el archivo " & Arch)
                Return errores
            End If

        Catch ex As Exception
            ' Exceptions come back as messages rather than being thrown, and the instance stays
            ' uninitialised.
            errores.Add(ex.Message)
            Return errores
        Finally
            FileClose(FichTopo)
        End Try
    End Function

    ''' <summary>
    ''' Builds a new grid of type tipoV over subGridHeader by sampling each overlapping grid in
    ''' turn. Each overlapping grid is loaded whole and replaces the cached one. Cells that fall
    ''' inside no grid are never set.
    ''' </summary>
    Public Function SacaSubMalla(ByVal subGridHeader As GridHeader, ByVal tipoV As Enumeraciones.TipoVariable) As ModGRN

        If Not mvarInicializada Then Throw New Exception("This instance of modTopo has not been properly initialized")

        Dim newModGRN As New ModGRN(tipoV, subGridHeader)

        Dim subMallaLimites As Crisis.Geometry.BoundingBox = subGridHeader.ToBoundingBox

        For iMalla As Integer = 1 To NumMallas
            If mvarArchivos(iMalla) = "" Then Continue For

            If subMallaLimites.Intersects(mvarMallas(iMalla).MyGridHeader.ToBoundingBox, True) Then
                'La submalla y la malla j se solapan
                'Vamos a sacar los límites de la mala j-ésima
                Dim limitesComunes As New BoundingBox
                limitesComunes.Iguala(subMallaLimites)
                limitesComunes.IntersectWith(mvarMallas(iMalla).MyGridHeader.ToBoundingBox)

                Dim IIMIN, JJMIN, IIMAX, JJMAX, I, J As Integer
                Dim lowerLeft As Crisis.Geometry.PointType
                Dim iLowerLeft As System.Drawing.Point
                lowerLeft = New PointType(limitesComunes.Xmin, limitesComunes.Ymin, 0)
                iLowerLeft = subGridHeader.SacaIndices(lowerLeft, TipoInterpolacion.LowerBounds)

                Dim upperRight As Crisis.Geometry.PointType
                Dim iUpperRight As System.Drawing.Point
                upperRight = New PointType(limitesComunes.Xmax, limitesComunes.Ymax, 0)
                iUpperRight = subGridHeader.SacaIndices(upperRight, TipoInterpolacion.LowerBounds)

                IIMIN = iLowerLeft.X
                ' The +1 takes the range one cell past the upper corner of the common box.
                ' InsideGrid below drops points outside the current grid.
                IIMAX = iUpperRight.X + 1
                'Las submallas crecen hacia arriba - izquierda
                JJMIN = iLowerLeft.Y
                JJMAX = iUpperRight.Y + 1

                'Ahora hacemos los loops para sacar las Z
                CargaMalla(iMalla)

                For I = IIMIN To IIMAX
                    For J = JJMIN To JJMAX
                        Dim localPoint As PointType = newModGRN.GetCoordinates(I, J)
                        Dim altitude As Double = 0
                        'CONTROLAR DENTRO-FUERA
                        If mvarCurrentGrid.InsideGrid(localPoint) Then
                            altitude = mvarCurrentGrid.GetZValue(localPoint, TipoInterpolacion.BiCuadratic)
                            newModGRN.SetZValue(I, J, altitude)
                        End If
                    Next J
                Next I
            End If
        Next

        Return newModGRN

    End Function

    ''' <summary>
    ''' Reads only the values it needs straight from the grid file on each call and leaves the
    ''' cached grid untouched. Returns NaN outside the mosaic or over a missing tile.
    ''' </summary>
    Public Function SacaAltitud(ByVal Sitio As Crisis.Geometry.PointType, ByVal Metodo As TipoInterpolacion) As Double
        'función que devuelve la altura de un punto en función del modelo topográfico de la clase.
        If Not mvarInicializada Then Throw New Exception("This instance of modTopo has not been properly initialized")

        Dim IM As Integer = SacaNumeroDeMalla(Sitio)
        If IM <= 0 Or IM > mvarNumeroDeArchivos Then
            Return Double.NaN
        End If
        If mvarArchivos(IM) = "" Then
            'el archivo está vacío
            Return Double.NaN
        End If

        Return ModTopo.GetZValueFromBinary(Sitio, Metodo, mvarArchivos(IM), mvarMallas(IM).MyGridHeader, mvarTipo)

    End Function
    ''' <summary>
    ''' Loads the whole tile holding the point and caches only that tile. Queries that alternate
    ''' between tiles therefore reread a file each time.
    ''' </summary>
    Public Function SacaAltitudCargada(ByVal Sitio As Crisis.Geometry.PointType, ByVal Metodo As TipoInterpolacion) As Double
        'función que devuelve la altura de un punto en función del modelo topográfico de la clase.
        If Not mvarInicializada Then Throw New Exception("This instance of modTopo has not been properly initialized")

        Dim IM As Integer = SacaNumeroDeMalla(Sitio)
        ' The cached tile was already loaded as a valid grid, so the range checks are skipped for
        ' it.
        If IM = mvarCurrentGridNumber Then
            'Do nothing
        Else
            If IM <= 0 Or IM > mvarNumeroDeArchivos Then
                Return Double.NaN
            End If
            If mvarArchivos(IM) = "" Then
                'el archivo está vacío
                Return Double.NaN
            End If

            CargaMalla(IM)
        End If
        Return mvarCurrentGrid.GetZValue(Sitio, Metodo)
    End Function

    ''' <summary>
    ''' Single-grid cache, where 0 in mvarCurrentGridNumber means nothing is loaded. NumLecturas
    ''' counts how many grid files have been read.
    ''' </summary>
    Private Sub CargaMalla(ByVal N As Integer)
        'Lo primero que hacemos es comprobar si la malla que necesitamos no es la que ya está cargada para ahorrar tiempo.
        If N = mvarCurrentGridNumber Then Exit Sub
        mvarCurrentGrid = New ModGRN(mvarTipo)
        mvarCurrentGrid.ReadGRNFromFile(mvarArchivos(N), VersionesGRNSoportadas.Desconocida)
        mvarCurrentGridNumber = N

        NumLecturas += 1
    End Sub

    ''' <summary>
    ''' Returns a message for each header that cannot be part of a mosaic; an empty list accepts the
    ''' grid.
    ''' </summary>
    Private Function CorrigeEncabezado(ByRef header As GridHeader, ByVal archivo As String, ByVal version As VersionesGRNSoportadas) As ArrayList
        Dim errores As New ArrayList
        If header Is Nothing Then
            errores.Add("Error en la lectura del encabezado del archivo " & archivo)
            Return errores
        End If

        Select Case version
            Case VersionesGRNSoportadas.Desconocida
                errores.Add("Error en la malla " & archivo & ": versión modGRN desconocida")
            Case VersionesGRNSoportadas.Surfer7Binario
                errores.Add("Error en la malla " & archivo & ": las mallas Surfer7 binario no pueden ser parte de un modTopo")
            Case VersionesGRNSoportadas.Surfer6ASCII, VersionesGRNSoportadas.Surfer7ASCII
                errores.Add("Error en la malla " & archivo & ": las mallas ASCII no pueden ser parte de un modTopo")
            Case Else
                Dim tipoVersionImpuesto As VersionesGRNSoportadas = ModGRN.TipoToVersion(mvarTipo)
                If tipoVersionImpuesto <> version Then errores.Add("El tipo de variable indicada en el modTopo no es compatible con el tipo encontrado en la malla " & archivo)

        End Select
        Return errores
    End Function
    ''' <summary>
    ''' Opens the file on every call. When Gh is passed, Tipo is used exactly as given and sets the
    ''' value size, so the two must be passed together.
    ''' </summary>
    Public Shared Function GetZValueFromBinary(ByVal Punto As Crisis.Geometry.PointType, ByVal Metodo As TipoInterpolacion, ByVal Archivo As String, Optional ByVal Gh As GridHeader = Nothing, Optional ByVal Tipo As Enumeraciones.TipoVariable = Enumeraciones.TipoVariable.TipoVacio) As Double
        'Reads the Altitude of a point without the need of loading the grid values in memory. If Gh=Nothing
        'the routine will read the grid Header from the file; if the file type is actually a binary
        'grid it will read enough data point frop the file to interpolate nect to the point.

        Dim fh As IO.BinaryReader
        Dim fsh As IO.FileStream
        Dim valor As Double = 0

        If Gh Is Nothing Then
            'We read the grid Header from the file.
            fsh = New IO.FileStream(Archivo, IO.FileMode.Open, IO.FileAccess.Read)
            Dim version As VersionesGRNSoportadas
            Gh = Global.WELTEZO.FileTypes.GridHeader.Read(fsh, version)
            fsh.Close()
            Select Case version
                ' Only fixed-layout binary versions can be read by seeking; the others throw.
                Case VersionesGRNSoportadas.Desconocida, VersionesGRNSoportadas.Surfer6ASCII, VersionesGRNSoportadas.Surfer7Binario, VersionesGRNSoportadas.Surfer7ASCII, VersionesGRNSoportadas.Ideal_con_Informacion
                    Throw New Exception("Direct binary reading is not implemented for version " & version.ToString)
                Case Else
                    Tipo = ModGRN.VersionToTipo(version)
            End Select
        End If

        Dim bytes As Integer = ModGRN.NumBytes(Tipo)
        Dim fs As New IO.FileStream(Archivo, IO.FileMode.Open, IO.FileAccess.Read)
        Dim IB As System.Drawing.Point = Gh.SacaIndices(Punto, Metodo)
        ' Grid values follow the header row by row, with IB 1-based. For example, Nx=100, IB=(3,2)
        ' and 4-byte values give an offset of header length + (1*100+2)*4 = header length + 408.
        ' The offset is kept here as 1 plus that, and 1 is taken off again on each seek.
        Dim comienzo As Long = 1 + ModGRN.Surfer6HeaderLength + (((IB.Y - 1) * Gh.Nx) + (IB.X - 1)) * bytes

        Dim bL, bR, tL, tR As Double

        fh = New IO.BinaryReader(fs)
        Select Case Metodo
            ' Closest and Bilinear both return the stored value of the cell chosen by SacaIndices.
            ' Any other method leaves the result at 0.
            Case TipoInterpolacion.Closest, TipoInterpolacion.Bilinear
                'Nos colocamos en el registro que contiene el elemento correspondiente a IB
                fs.Position = comienzo - 1
                'Read the variable
                Select Case Tipo
                    Case Enumeraciones.TipoVariable.TipoReal
                        valor = fh.ReadDouble
                    Case Enumeraciones.TipoVariable.TipoEntero
                        valor = fh.ReadInt32
                    Case Enumeraciones.TipoVariable.TipoLargo
                        valor = fh.ReadInt64
                    Case Enumeraciones.TipoVariable.TipoSimple
                        valor = fh.ReadInt16
                    Case Enumeraciones.TipoVariable.TipoByte
                        valor = fh.ReadByte
                    Case Enumeraciones.TipoVariable.TipoBit
                        valor = fh.ReadSingle
                End Select


            Case TipoInterpolacion.BiCuadratic
                'Devolveremos el promedio de las alturas del punto, del más
                'cercano, del siguiente en la dirección de x, el siguiente en 
                'dirección x, y el siguiente en las dirección de las y
                '(constituyen los 4 vértices más próximos de la celdilla donde
                'está el punto).
                'BTCUADRATIC
                Dim posic1 As Long = comienzo - 1
                Dim posic2 As Long = comienzo + bytes - 1
                ' posic2 is the next cell in x and posic4 the same column one row on (Nx values
                ' further). posic3 is the cell diagonal to both. So bL and bR come from row IB.Y,
                ' and tL and tR from row IB.Y+1.
                Dim posic3 As Long = comienzo + (Gh.Nx + 1) * bytes - 1
                Dim posic4 As Long = comienzo + Gh.Nx * bytes - 1

                Select Case Tipo
                    Case Enumeraciones.TipoVariable.TipoReal
                        fs.Position = posic1
                        bL = fh.ReadDouble
                        fs.Position = posic2
                        bR = fh.ReadDouble
                        fs.Position = posic3
                        tR = fh.ReadDouble
                        fs.Position = posic4
                        tL = fh.ReadDouble
                    Case Enumeraciones.TipoVariable.TipoEntero
                        fs.Position = posic1
                        bL = fh.ReadInt32
                        fs.Position = posic2
                        bR = fh.ReadInt32
                        fs.Position = posic3
                        tR = fh.ReadInt32
                        fs.Position = posic4
                        tL = fh.ReadInt32
                    Case Enumeraciones.TipoVariable.TipoLargo
                        fs.Position = posic1
                        bL = fh.ReadInt64
                        fs.Position = posic2
                        bR = fh.ReadInt64
                        fs.Position = posic3
                        tR = fh.ReadInt64
                        fs.Position = posic4
                        tL = fh.ReadInt64
                    Case Enumeraciones.TipoVariable.TipoSimple
                        fs.Position = posic1
                        bL = fh.ReadInt16
                        fs.Position = posic2
                        bR = fh.ReadInt16
                        fs.Position = posic3
                        tR = fh.ReadInt16
                        fs.Position = posic4
                        tL = fh.ReadInt16
                    Case Enumeraciones.TipoVariable.TipoByte
                        fs.Position = posic1
                        bL = fh.ReadByte
                        fs.Position = posic2
                        bR = fh.ReadByte
                        fs.Position = posic3
                        tR = fh.ReadByte
                        fs.Position = posic4
                        tL = fh.ReadByte
                    Case Enumeraciones.TipoVariable.TipoBit
                        fs.Position = posic1
                        bL = fh.ReadSingle
                        fs.Position = posic2
                        bR = fh.ReadSingle
                        fs.Position = posic3
                        tR = fh.ReadSingle
                        fs.Position = posic4
                        tL = fh.ReadSingle
                End Select

                valor = ModTopo.Interpola(Punto, IB, Gh, bL, bR, tR, tL)

        End Select

        fs.Close()
        fh.Close()
        Return valor
    End Function

    Friend Shared Function Interpola(ByVal Punto As Crisis.Geometry.PointType, ByVal Indices As System.Drawing.Point, ByVal gh As GridHeader, ByVal z1 As Double, ByVal z2 As Double, ByVal z3 As Double, ByVal z4 As Double) As Double
        'Esta Interpola en el caso del BTCUADRATIC
        Dim P1 As Crisis.Geometry.PointType = gh.GetCoordinates(Indices.X, Indices.Y)
        Dim X, Y As Double
        ' X and Y are the point's offset from cell Indices, measured in cells. They stay within
        ' 0..1 only when that cell is the lower-left corner of the point's cell; otherwise the
        ' formula extrapolates.
        X = (Punto.x - P1.x) / gh.Dx
        Y = (Punto.y - P1.y) / gh.Dy

        ' The four corner weights always sum to 1. For example, X=0.25 and Y=0.5 give 0.375*z1 +
        ' 0.125*z2 + 0.125*z3 + 0.375*z4.
        Interpola = (1 - X) * (1 - Y) * z1 + (1 - Y) * X * z2 + Y * X * z3 + (1 - X) * Y * z4

    End Function
    Private Function SacaNumeroDeMalla(ByVal Sitio As Crisis.Geometry.PointType) As Integer
        'DADO UN PUNTO DEVUELVE EL NUMERO DE MALLA EN LA QUE ESTA
        'Y EL PUNTO DENTRO
        'leo los lados de la malla básica
        Dim DeltaY As Double = (mvarCabeza.Yhi - mvarCabeza.Ylo) / mvarCabeza.Ny
        Dim DeltaX As Double = (mvarCabeza.Xhi - mvarCabeza.Xlo) / mvarCabeza.Nx
        'calculo la columna y la fila en la que estaría y redondeo hacia abajo
        Dim J As Integer = Int((Sitio.x - mvarCabeza.Xlo) / DeltaX + 1)
        Dim I As Integer = Int((Sitio.y - mvarCabeza.Ylo) / DeltaY + 1)

        ' Grids are numbered row by row from the lower-left tile, starting at 1, with the general
        ' header's Nx per row. For example, Nx=3 puts column 2 of row 2 at grid 5. Int rounds
        ' down, so a point left of or below the mosaic gets a column or row of 0 or less.
        If J < 1 Or J > mvarCabeza.Nx Then Return 0
        Return (I - 1) * mvarCabeza.Nx + J

    End Function
End Class
