Option Explicit On
Option Infer Off

Imports System.IO
Imports Crisis.Geometry

''' <summary>
''' Esta clase permite abrir un archivo Shape para consulta o creación de un nuevo archivo
''' </summary>
<Serializable()> _
<CLSCompliant(True)> Public Class Shape
    '
    ' Declaración de variables internas. 
    ' La variables públicas son utilizadas por las propiedades o los métodos de 
    ' acceso a la clase. 
    ' Las variables comenzadas con mvar, son privadas y no son accesibles. Se acceden
    ' vía una propiedad o método
    Private HeaderSHP As New SHPHeader(0) '       Encabezados de archivos SHP (datos) y SHX (índices)
    Private HeaderSHX As New SHPHeader(0)
    Private HeaderDBF As New DBFHeader '       Encabezado de archivo DBF (Data Base Files)
    Private Campos() As DBFFieldDescriptor '   Arreglo de campos
    Private Pointer As New Hashtable '      Puntero de registros SHP 
    Private fsSHP As FileStream '       Flujos internos de archivo (SHP, SHX, DBF)
    Private fsSHX As FileStream '
    Private fsDBF As FileStream '
    Private BaseFile As String '        Nombre del archivo de datos sin extensión (DBF, SHP)
    Public ReadOnly Property FileName() As String ' 
        Get
            Return BaseFile
        End Get
    End Property
    Private mvarCurrentRecord As Integer '  Número de Registro Actual
    Private mvarRecordSHP As ShapeRecord '  Registro actual de tipo Shape
    Private mvarRecordDBF As DBFRecord '    Registro actual de tipo dbf
    Private OpenMode As OpenMode '          Modo de apertura de los archivos
    Private mvarIndex As New Hashtable '    Posición de cada campo según su nombre
    '
    ' Declaración de propiedades públicas (FUNCTION)
    '
    Public ReadOnly Property Fields() As DBFFieldDescriptor()
        Get
            Return Campos
        End Get
    End Property
    Default Public ReadOnly Property Field(ByVal index As Integer) As DBFFieldDescriptor
        Get
            ' Indexes outside 1..NumCampos return Nothing instead of throwing.
            If (index <= NumCampos) And (index >= 1) Then
                Return Campos(index)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property ShapeType() As Integer
        'Devuelve el tipo de shape definido en el archivo Shape
        Get
            Return HeaderSHP.ShapeType
        End Get
    End Property
    Public ReadOnly Property RecordSHP() As ShapeRecord
        Get
            Return mvarRecordSHP
        End Get
    End Property
    Public ReadOnly Property RecordDBF() As DBFRecord
        Get
            Return mvarRecordDBF
        End Get
    End Property
    Public ReadOnly Property RecordLength() As Integer
        'Longitud de un Registro del DBF 
        Get
            Return HeaderDBF.RecordLength
        End Get
    End Property
    Public ReadOnly Property CurrentRecord() As Integer
        'Número de Registro actual
        Get
            Return mvarCurrentRecord
        End Get
    End Property
    Public ReadOnly Property NumCampos() As Integer
        'Número de Campos del DBF
        Get
            If Campos Is Nothing Then
                Return 0
            Else
                ' Campos is 1-based with element 0 unused, so its upper bound equals the field
                ' count.
                Return UBound(Campos)
            End If
        End Get
    End Property
    Public ReadOnly Property NumRecords() As Integer
        'Número de registros del DBF
        Get
            Return HeaderDBF.NumRecords
        End Get
    End Property
    '
    ' Recolectores públicos de datos (SUB)
    '

    ''' <summary>
    ''' Abre el archivo Shape especificado en modo Read/Write
    ''' </summary>
    ''' <param name="ArchivoBase">El nombre del archivo Shape o el nombre del archivo Shape con extensión dbf</param>
    ''' <returns>Vertdadero si el archivo pudo ser abierto. Falso en el caso contrario</returns>
    Public Function OpenReadWrite(ByVal ArchivoBase As String) As Boolean
        '
        Dim Errores As ArrayList
        Errores = OpenReadOpenWrite(ArchivoBase, FileAccess.ReadWrite)
        If Errores.Count > 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Factory Method: Regresa un Shape abierto en modo Read
    ''' </summary>
    ''' <param name="ArchivoBase">El nombre de la base del archivo</param>
    ''' <param name="errores">Un arreglo que contiene los errores identificados durante la apertura del archivo</param>
    Public Shared Function getShapeOpenedToRead(ByVal ArchivoBase As String, ByRef errores As ArrayList) As Shape
        getShapeOpenedToRead = New Shape
        errores = getShapeOpenedToRead.OpenReadOpenWrite(ArchivoBase, FileAccess.Read)
        Return getShapeOpenedToRead
    End Function

    ''' <summary>
    ''' Abre el archivo Shape especificado en modo Read
    ''' </summary>
    ''' <param name="ArchivoBase">El nombre del archivo Shape o el nombre del archivo Shape con extensión dbf</param>
    ''' <returns>Vertdadero si el archivo pudo ser abierto. Falso en el caso contrario</returns>
    Public Function OpenRead(ByVal ArchivoBase As String) As Boolean
        '
        Dim Errores As ArrayList
        Errores = OpenReadOpenWrite(ArchivoBase, FileAccess.Read)
        If Errores.Count > 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Abre el archivo Shape para lectura o escritura
    ''' <example>
    ''' <code>
    ''' Dim shape as new Shape
    ''' shape.OpenReadOpenWrite("Municipios",FileAccess.ReadWrite)
    ''' </code>
    ''' </example>
    ''' </summary>
    ''' <param name="Archivo">Nombre del archivo de datos espaciales (quitando las extensiones .dbf, .shp)</param>
    ''' <param name="Modo">Modo de apertura: Read para lectura, ReadWrite para adición de registros</param>
    ''' <returns>Un arreglo que contiene los errores al abrir el archivo. Si el arreglo tiene 0 elementos, el archivo 
    ''' fue exitosamente abierto</returns>
    ''' <remarks>Al usarse en el modo ReadWrite, Se asume que todos los archivos de registros existentes fueron creados 
    ''' con este soporte, por lo  tanto, no se insertará ningún registro al final del 
    ''' archivo</remarks>
    Private Function OpenReadOpenWrite(ByVal Archivo As String, ByVal Modo As FileAccess) As ArrayList

        '
        Dim Errores As New ArrayList
        Dim NumRecordsFromSHX As Integer
        Dim NumRecordsFromDBF As Integer
        '
        Dim ArchSHP As String
        Dim ArchSHX As String
        Dim ArchDBF As String

        ' 
        Dim BaseDBF As String = ""
        ' Only .dbf and .shp are stripped, and any other name is taken as the base as given.
        Dim Ext As String = LCase(Path.GetExtension(Archivo))
        If Ext = ".dbf" Or Ext = ".shp" Then
            BaseDBF = Path.Combine(Path.GetDirectoryName(Archivo), Path.GetFileNameWithoutExtension(Archivo))
        Else
            BaseDBF = Archivo
        End If
        ArchSHP = BaseDBF & ".shp"
        ArchSHX = BaseDBF & ".shx"
        ArchDBF = BaseDBF & ".dbf"
        '
        If Not File.Exists(ArchSHP) Then Errores.Add("File " & ArchSHP & " does not exist")
        If Not File.Exists(ArchSHX) Then Errores.Add("File " & ArchSHX & " does not exist")
        If Not File.Exists(ArchDBF) Then Errores.Add("File " & ArchDBF & " does not exist")
        ' Missing files are reported before any stream is opened.
        If Errores.Count > 0 Then
            Return Errores
        End If

        'Abre los archivos
        fsSHP = New FileStream(ArchSHP, FileMode.Open, Modo)
        fsSHX = New FileStream(ArchSHX, FileMode.Open, Modo)
        fsDBF = New FileStream(ArchDBF, FileMode.Open, Modo)
        '
        '   Leer encabezados
        HeaderDBF.Lee(fsDBF)
        HeaderSHP.Lee(fsSHP)
        ' Reading the SHX header leaves the stream at byte 100, so the index loop below reads
        ' the entries in order without seeking. The DBF header read likewise leaves the DBF
        ' stream at byte 32, where the field descriptors begin.
        HeaderSHX.Lee(fsSHX)
        ' Checa consistencia
        NumRecordsFromSHX = (HeaderSHX.FileLength - 50) \ 4
        NumRecordsFromDBF = HeaderDBF.NumRecords
        '
        If NumRecordsFromSHX <> NumRecordsFromDBF Then
            fsSHP.Close()
            fsSHX.Close()
            fsDBF.Close()
            Errores.Add("Numbers of records in the SHX file (" & NumRecordsFromSHX & ") and in the DBF file (" & NumRecordsFromDBF & " do not coincide")
            Return Errores
        End If
        '
        '   Leer campos. El último campo
        '   es el de LOGICAL FLAG
        OpenMode = OpenMode.Input
        ' The DBF header is 32 bytes, then 32 bytes per field descriptor, then one 0x0D
        ' terminator byte. A HeaderStructureLength of 129 gives (129 - 32 - 1) \ 32 = 3
        ' fields.
        Dim NCampos As Integer = (HeaderDBF.HeaderStructureLength - 32 - 1) \ 32
        Dim r As Integer
        mvarIndex = New Hashtable
        ReDim Campos(NCampos)
        For r = 1 To NCampos
            Campos(r) = New DBFFieldDescriptor(" ", "C"c, 1, 0)
            Campos(r).Lee(fsDBF)
            ' Field positions are 1-based. Hashtable.Add throws on a repeated field name, and
            ' lookups by name are case-sensitive.
            mvarIndex.Add(Campos(r).Nombre, r)
        Next
        '
        Dim IndexRecord As New SHPIndexRecord
        Dim i As Integer
        Pointer.Clear()
        For i = 1 To NumRecordsFromSHX
            IndexRecord.Lee(fsSHX)
            ' Offset is an Integer, so the value itself goes into Pointer and the reused
            ' IndexRecord can be overwritten on the next pass. Keys run 1..NumRecords, and
            ' Hashtable.Add throws if a key already exists.
            Pointer.Add(i, IndexRecord.Offset)
        Next
        '
        mvarRecordSHP = New ShapeRecord(0)
        mvarRecordDBF = New DBFRecord(True, 0)
        ' Opening leaves record 1 loaded as the current record.
        LeeRecordSHP(1)
        LeeRecordDBF(1, Nothing)
        ' BaseFile is set only once every check has passed.
        BaseFile = BaseDBF
        '
        If Modo = FileAccess.Read Then
            OpenMode = OpenMode.Input
        Else
            OpenMode = OpenMode.Append
        End If
        '
        Return Errores
    End Function
    Public Sub OpenCreate(ByVal ArchBase As String, ByVal TipoShape As Integer, ByVal newCampo() As DBFFieldDescriptor)
        OpenCreateBase(ArchBase, TipoShape, newCampo)
    End Sub
    Public Sub OpenCreate(ByVal ArchBase As String, ByVal TipoShape As Integer, ByVal arrayCampo As ArrayList)
        'Crea un nuevo archivo Shape, ArchBase es el archivo base sin 
        'extensiones
        Dim DescCampos(arrayCampo.Count) As DBFFieldDescriptor
        Dim r As Integer
        Dim newCampo As DBFFieldDescriptor
        For r = 1 To arrayCampo.Count
            newCampo = CType(arrayCampo(r - 1), DBFFieldDescriptor)
            DescCampos(r) = New DBFFieldDescriptor(newCampo.Nombre, newCampo.FieldType, newCampo.FieldLength, newCampo.DecimalCount)
        Next
        OpenCreateBase(ArchBase, TipoShape, DescCampos)
    End Sub
    Private Sub OpenCreateBase(ByVal ArchBase As String, ByVal TipoShape As Integer, ByVal newCampo() As DBFFieldDescriptor)
        '
        Dim ArchDBF As String
        Dim ArchSHP As String
        Dim ArchSHX As String
        Dim OffsetRecordStart As Integer
        Dim LL As Integer
        Dim RecordLength As Integer
        Dim YY, MM, DD As Byte
        Dim NumNuevos As Integer
        ' newCampo is 1-based, and element 0 is ignored.
        NumNuevos = UBound(newCampo)

        ArchDBF = ArchBase & ".dbf"
        ArchSHP = ArchBase & ".shp"
        ArchSHX = ArchBase & ".shx"
        '
        ' Crea los campos.
        ' El último incluye el Register Deletion Flag
        ' (desactualización de registro)
        mvarIndex = New Hashtable
        For LL = 1 To NumNuevos
            AddCampo(newCampo(LL).Nombre, newCampo(LL).FieldType, newCampo(LL).FieldLength, newCampo(LL).DecimalCount)
            mvarIndex.Add(newCampo(LL).Nombre, LL)
        Next
        RecordLength = ComputeRecordLength()
        '
        ' Inicia el encabezado del DBF
        OffsetRecordStart = (NumCampos + 1) * 32 + 1
        ' The DBF date holds the year as an offset from 1900 in one byte.
        YY = Today.Year - 1900
        MM = CByte(Today.Month)
        DD = CByte(Today.Day)
        HeaderDBF = New DBFHeader(YY, MM, DD, 0, CShort(OffsetRecordStart), CShort(RecordLength))
        HeaderSHP = New SHPHeader(TipoShape)
        HeaderSHX = New SHPHeader(TipoShape)
        '
        'Apertura de archivos
        File.Delete(ArchSHP)
        File.Delete(ArchSHX)
        File.Delete(ArchDBF)
        '
        fsSHP = New FileStream(ArchSHP, FileMode.Create, FileAccess.Write)
        fsSHX = New FileStream(ArchSHX, FileMode.Create, FileAccess.Write)
        fsDBF = New FileStream(ArchDBF, FileMode.Create, FileAccess.Write)
        '
        'Escribe el header
        HeaderDBF.Escribe(fsDBF)
        HeaderSHP.Escribe(fsSHP)
        HeaderSHX.Escribe(fsSHX)
        '
        'Inicia variables de uso interno
        BaseFile = ArchBase
        mvarCurrentRecord = 0
        mvarRecordSHP = New ShapeRecord(TipoShape)
        mvarRecordDBF = New DBFRecord(True, NumNuevos)
        OpenMode = OpenMode.Output
        '
        '   Inicia el puntero
        Pointer.Clear()
        '
    End Sub
    Public Sub Close()
        'Cierra los archivos. Si el OpenMode es OpenMode.Output u OpenMode.Append
        'Actualiza el estado de los archivos SHP, SHX, y DBF.
        If OpenMode = OpenMode.Output Or OpenMode = OpenMode.Append Then
            Dim j As Integer
            ' 0x1A marks the end of the DBF data and 0x0D ends the field descriptor array.
            Dim EndOfFile As Byte = &H1A
            Dim fd As Byte = &HD
            Dim bw As New BinaryWriter(fsDBF)
            fsDBF.Position = 0
            HeaderDBF.Escribe(fsDBF)
            For j = 1 To NumCampos
                Campos(j).Escribe(fsDBF)
            Next
            bw.Write(fd)
            ' Record NumRecords + 1 starts right after the last record, which is where the
            ' end-of-file byte goes.
            fsDBF.Position = OffsetRecordDBF(NumRecords + 1)
            bw.Write(EndOfFile)
            ' Escribe seeks to position 0, so the header is overwritten in place whatever the
            ' stream position is.
            HeaderSHP.Escribe(fsSHP)
            HeaderSHX.Escribe(fsSHX)
        End If
        '
        'fin de actualización
        '
        If Not fsSHP Is Nothing Then fsSHP.Close()
        If Not fsSHX Is Nothing Then fsSHX.Close()
        If Not fsDBF Is Nothing Then fsDBF.Close()
        ' Resetting the mode keeps Close from rewriting headers a second time.
        OpenMode = Nothing
    End Sub

    ''' <summary>
    ''' Reemplaza el registro actual DBF por el registro DBF señalado
    ''' </summary>
    ''' <param name="DBFRec">El registro a incluirse</param>
    ''' <returns>True si el registro es reemplazado; False en el caso contrario</returns>
    Public Function ReplaceCurrentDBFRecord(ByVal DBFRec As DBFRecord) As Boolean
        'Reemplaza el registro actual del archivo DBF
        If OpenMode <> OpenMode.Append Then
            Return False
        End If
        If DBFRec.NumCampos <> NumCampos Then
            Return False
        End If
        Dim offset As Long = OffsetRecordDBF(mvarCurrentRecord)
        Me.fsDBF.Position = offset
        WriteRecordDBF(DBFRec)
        mvarRecordDBF = DBFRec
        Return True
    End Function
    ''' <summary>
    ''' Añade un record al shape con su correspondiente dbf
    ''' </summary>
    ''' <param name="DBFRec">El registro DBF</param>
    ''' <param name="SHPRec">El registro Shape correspondiente</param>
    Public Sub AddRecord(ByVal DBFRec As DBFRecord, ByVal SHPRec As ShapeRecord)
        'Añade un record al final del archivo Shape
        If OpenMode = OpenMode.Input Then
            Throw New System.Exception("Trying to write in a SHP file opened in read mode. No record was added")
        End If
        '
        Dim ShapeIndexRecord As New SHPIndexRecord
        Dim OffsetSHP As Integer
        Dim OffsetSHX As Long
        '
        '   Añade el registro al DBF, después del último
        mvarCurrentRecord = NumRecords + 1
        Dim OffsetDBF As Long = OffsetRecordDBF(mvarCurrentRecord)
        fsDBF.Position = OffsetDBF
        WriteRecordDBF(DBFRec)
        '
        ' Datos del archivo SHX
        OffsetSHP = HeaderSHP.FileLength
        OffsetSHX = OffsetRecordSHX(mvarCurrentRecord)
        ShapeIndexRecord.Offset = OffsetSHP
        ShapeIndexRecord.ContentLength = SHPRec.ContentLength
        '
        ' Graba los índices
        fsSHX.Position = OffsetSHX
        ShapeIndexRecord.Escribe(fsSHX)
        '
        ' Enseguida graba el registro SHP
        Dim Offset As Integer = 2 * OffsetSHP
        fsSHP.Position = Offset
        SHPRec.Escribe(fsSHP, mvarCurrentRecord)
        '
        ' Actualiza el Header
        Try
            Pointer.Add(mvarCurrentRecord, OffsetSHP)
        Catch ex As Exception
            Try
                GC.WaitForPendingFinalizers()
                GC.Collect()
            Catch
            End Try
            Pointer.Add(mvarCurrentRecord, OffsetSHP)
        End Try
        HeaderDBF.NumRecords = mvarCurrentRecord
        ' The record header adds 4 words (two 32-bit integers) and the content length is also
        ' in words. The first record at FileLength 50 with 20 words of content leaves
        ' FileLength at 74.
        HeaderSHP.FileLength = HeaderSHP.FileLength + 4 + SHPRec.ContentLength
        ' Both header boxes grow to include every added record.
        HeaderSHP.Box.JoinWith(SHPRec.Box)
        ' Each record adds one 8-byte index entry, which is 4 words, to the SHX length.
        HeaderSHX.FileLength = HeaderSHX.FileLength + 4
        HeaderSHX.Box.JoinWith(SHPRec.Box)
        '
        mvarRecordSHP.Iguala(SHPRec)
        mvarRecordDBF.Iguala(DBFRec)
    End Sub
    Public Function CreateDBFRecord(ByVal DeletionFlag As Byte, ByVal newValores() As Object, ByVal NCampos As Integer) As DBFRecord
        Dim i As Integer
        CreateDBFRecord = New DBFRecord(DeletionFlag, NCampos)
        ' Values are 1-based and the copy runs to this file's NumCampos, not NCampos, so
        ' newValores needs at least NumCampos + 1 elements.
        For i = 1 To NumCampos
            CreateDBFRecord.mvarValor(i) = newValores(i)
        Next i
    End Function
    Public Sub LeeRecord(ByVal index As Integer, Optional ByVal Formato As System.Text.Encoding = Nothing)
        LeeRecordDBF(index, Formato)
        LeeRecordSHP(index)
    End Sub
    Public Sub LeeRecordDBF(ByVal index As Integer, Optional ByVal Formato As System.Text.Encoding = Nothing)
        '
        'Lee el index-ésimo record del archivo DBF
        Dim br As BinaryReader
        If Me.OpenMode = OpenMode.Output Then
            Throw New InvalidCastException("Trying to read in a DB file opened in create mode. No record was read")
        End If

        If Formato Is Nothing Then
            ' LangDriver 87 or 89 selects Windows ANSI (1252), as WriteRecordDBF writes it, and 89
            ' is the default written by DBFHeader. Any other driver value falls back to Latin-1,
            ' one character a byte.
            Select Case Me.HeaderDBF.LangDriver
                Case 87, 89
                    br = New BinaryReader(fsDBF, System.Text.Encoding.GetEncoding(1252))
                Case Else
                    br = New BinaryReader(fsDBF, System.Text.Encoding.GetEncoding(28591))
            End Select
        Else
            br = New BinaryReader(fsDBF, Formato)
        End If
        '
        mvarRecordDBF.mvarValor = New Object(NumCampos) {}
        mvarCurrentRecord = index

        fsDBF.Position = OffsetRecordDBF(index)
        Dim i As Integer
        Dim initial As Integer
        Dim RecordLength As Integer
        RecordLength = HeaderDBF.RecordLength - 1
        Dim c(RecordLength - 1) As Char
        Dim ult As Integer
        Dim cadena As String

        ' Every DBF record starts with a one-byte deletion flag. The field data follows it,
        ' which is why one byte is subtracted from RecordLength.
        mvarRecordDBF.DeletionFlag = br.ReadByte()

        c = br.ReadChars(RecordLength)
        cadena = New String(c)

        initial = 0
        For i = 1 To NumCampos
            ult = initial + Campos(i).FieldLength
            ' Fields are cut by character count from the decoded string. When the string is
            ' shorter than the field layout expects, the field becomes a single space.
            If cadena.Length >= ult Then
                ' Values are kept as raw strings with their padding. Trimming and numeric
                ' conversion happen in GetCurrentValueOfField.
                mvarRecordDBF.mvarValor(i) = cadena.Substring(initial, Campos(i).FieldLength)
            Else
                mvarRecordDBF.mvarValor(i) = " "
            End If
            initial = ult
        Next
        '
    End Sub
    Public Sub LeeRecordSHP(ByVal index As Integer)
        '
        'lee un registro del archivo Shape
        If OpenMode = OpenMode.Output Then
            Throw New System.Exception("Trying to read in a SHP file opened in create mode. No record was added")
        End If
        '
        'Lee el shape
        Dim iOffset As Long = OffsetRecordSHP(index) * 2 '
        '
        fsSHP.Position = iOffset
        mvarCurrentRecord = index
        '
        Select Case HeaderSHP.ShapeType
            Case 1
                mvarRecordSHP.LeePoint(fsSHP)
            Case 3, 5
                mvarRecordSHP.LeePolygonPolyLine(fsSHP)
            Case 8
                mvarRecordSHP.LeeMultiPoint(fsSHP)
            Case 11
                mvarRecordSHP.LeePointZ(fsSHP)
            Case 18
                mvarRecordSHP.LeeMultiPointZ(fsSHP)
            Case 13, 15
                mvarRecordSHP.LeePolygonPolylineZ(fsSHP)
            Case Else
                ' The M and MultiPatch types are not read, and RecordSHP becomes Nothing for
                ' them.
                mvarRecordSHP = Nothing
        End Select
        '
    End Sub

    Private Sub AddCampo(ByVal Name As String, _
                            ByVal Tipo As Char, _
                            ByVal Longitud As Byte, _
                            ByVal DC As Byte)
        'Añade un campo al final del arreglo de campos
        Dim i As Integer = NumCampos
        ReDim Preserve Campos(i + 1)
        Campos(i + 1) = New DBFFieldDescriptor(Name, Tipo, Longitud, DC)
    End Sub
    Private Sub WriteRecordDBF(ByVal Rec As DBFRecord)
        'Escribe los datos de un registro DBF en la posición del FileStream
        Dim bw As New BinaryWriter(fsDBF)
        Dim c As Byte
        Dim i, ll As Integer
        Dim cadena As String = ""
        ' Incluye el deletion flag
        bw.Write(Rec.DeletionFlag)
        '
        'Formatea los campos
        For i = 1 To NumCampos
            cadena = Formatea(Rec.mvarValor(i), i)
            For ll = 1 To Campos(i).FieldLength
                c = Asc(Mid(cadena, ll, 1))
                bw.Write(c)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Regresa el valor de un campo. El campo DEBE ser identificado SIEMPRE con su LLAVE
    ''' <example>
    ''' <code>
    ''' Dim shape as New Shape
    ''' Dim cvegeo as string
    ''' cvegeo= CStr(shape.GetCurrentValueOfField("CVE_GEO"))
    ''' </code>
    ''' </example>
    ''' </summary>
    ''' <param name="fieldName">El nombre del campo cuyo valor se requiere (el campo DEBE ser identificado SIEMPRE con su LLAVE)</param>
    ''' <param name="forceNumericResult">True para que fuerce forzosamente el resultado a ser de tipo 
    ''' numérico; false en el caso contrario. Si forceNumericResult es true, el resultado NUNCA es NULO (se convierte en 0)</param>
    ''' <returns>El valor indicado en el registro correspondiente. Si el shape file no está en READ o APPEND, 
    ''' y si el campo es numérico debe forzosamente devolverse NULO, entonces el resultado NO es VALIDO</returns>
    ''' <remarks>NOTA IMPORTANTE: ESTA CLASE CARECE DE LA FUNCION GETCURRRENTVALUEOFFIELD que tiene la clase 
    ''' WELTEZO.Project.Arcview.Shape. Para compatibilizar los resultados obtenidos con ambos archivos,
    ''' esta funcion trata de imitar a la de la otra versión.<br/>
    ''' En particular, si forceAsNumeric=True, un string vacio DEVUELVE 0. 
    ''' </remarks>
    Public Function GetCurrentValueOfField(ByVal fieldName As String, Optional ByVal forceNumericResult As Boolean = False) As Object
        Dim index As Integer
        index = CInt(mvarIndex.Item(fieldName))
        If index < 1 Or index > NumCampos Then
            Throw New IndexOutOfRangeException("Desde GetCurrentValueOfField; index= " & index)
        End If
        Dim PreRes As String
        PreRes = CType(mvarRecordDBF(index), String)
        ' Blank numeric fields come back as 0. Other numeric text goes through CDbl, which
        ' throws on text that is not a number. Character fields come back with their padding.
        If Campos(index).FieldType = "N"c Or Campos(index).FieldType = "F"c Or forceNumericResult Then
            'En este caso el elemento es numerico
            If Trim(PreRes) = "" Then
                Return 0
            Else
                Return CDbl(PreRes)
            End If
        Else
            Return PreRes
        End If
    End Function
    ''' <summary>
    ''' Regresa el valor de un campo. El campo debe ser identificado por el número ordinal
    ''' de su posicion. Si no lo recuerda con exactitud, lea la documentación del shape y
    ''' hágalo of course your own risk.
    ''' <example>
    ''' <code>
    ''' Dim shape as New Shape
    ''' Dim cvegeo as string
    ''' cvegeo= CStr(shape.GetCurrentValueOfField(2))
    ''' </code>
    ''' </example>
    ''' </summary>
    ''' <param name="index">El número ordinal del campo (base 1). </param>
    ''' <param name="forceNumericResult">True para que fuerce forzosamente el resultado a ser de tipo 
    ''' numérico; false en el caso contrario. Si forceNumericResult es true, el resultado NUNCA es NULO (se convierte en 0)</param>
    ''' <returns>El valor indicado en el registro correspondiente. Si el shape file no está en READ o APPEND, 
    ''' y si el campo es numérico debe forzosamente devolverse NULO, entonces el resultado NO es VALIDO</returns>
    ''' <remarks>NOTA IMPORTANTE: ESTA CLASE CARECE DE LA FUNCION GETCURRRENTVALUEOFFIELD que tiene la clase 
    ''' WELTEZO.Project.Arcview.Shape. Para compatibilizar los resultados obtenidos con ambos archivos,
    ''' esta funcion trata de imitar a la de la otra versión.<br/>
    ''' En particular, si forceAsNumeric=True, un string vacio devuelve 0. 
    ''' </remarks>
    Public Function GetCurrentValueOfField(ByVal index As Integer, Optional ByVal forceNumericResult As Boolean = False) As Object
        ' Field positions are 1-based.
        If index < 1 Or index > NumCampos Then
            Throw New IndexOutOfRangeException("Desde GetCurrentValueOfField; index= " & index)
        End If
        Dim PreRes As String
        PreRes = CType(mvarRecordDBF(index), String)
        If Campos(index).FieldType = "N"c Or Campos(index).FieldType = "F"c Or forceNumericResult Then
            'En este caso el elemento es numerico
            If Trim(PreRes) = "" Then
                Return 0
            Else
                Return CDbl(PreRes)
            End If
        Else
            Return PreRes
        End If
    End Function

    ''' <summary>
    ''' Devuelve Lims del shape
    ''' </summary>
    Public Function Bounds() As BoundingBox
        Return HeaderSHP.Box
    End Function

    ''' <summary>
    ''' Area del shape. Solo tiene caso para Shapes de tipo polígono
    ''' </summary>
    Public Function Area(ByVal numObject As Integer, _
                         ByVal numPart As Integer, _
                         Optional ByVal degreesToKm2 As Boolean = False) As Double
        'Devuelve el area del shape si se trata de un shape de tipo Polígono, PolygonM o PolygonZ
        ' En otro caso, regresa cero
        '
        Dim SomePoligonos() As Poligono
        ' Only polygon types have area, and every other type returns 0.
        If Not (ShapeType = TiposShape.Polygon Or _
                ShapeType = TiposShape.PolygonM Or _
                ShapeType = TiposShape.PolygonZ) Then
            'El tipo de shape no es polígono
            Return 0
        End If
        '
        SomePoligonos = ConvertToPolygons(numObject, numPart)
        ' ConvertToPolygons returns element 0 as an unused placeholder, so an upper bound of 0
        ' means no polygons.
        If UBound(SomePoligonos) <= 0 Then 'El arreglo está vacío
            Return 0
        End If
        Dim i, j As Integer
        If degreesToKm2 Then
            Dim P0 As PointType
            ' Each ring is re-expressed relative to its own first vertex before the area is
            ' taken.
            For i = 1 To UBound(SomePoligonos)
                P0 = SomePoligonos(i).Vertice(1)
                For j = 1 To SomePoligonos(i).NVer
                    SomePoligonos(i).SetVertex(j, SomePoligonos(i).Vertice(j).KiloNormaliza(P0))
                Next
            Next
        End If
        Area = 0
        For i = 1 To UBound(SomePoligonos)
            Area += SomePoligonos(i).Area
        Next
    End Function
    ''' <summary>
    ''' Devuelve los polígonos y las polilíneas del Shape; de alguna manera: convierte el 
    ''' shape a un arreglo de polígonos
    ''' </summary>
    ''' <param name="numObject">Indica el índice del objeto dentro del shape que debe extraerse (en base 1). Si
    ''' numobject=0, extrae todos los objetos</param>
    ''' <param name="numPart">Indica que parte debe extraerse. Si numobject=0, extrae todos las partes.</param>
    Public Function ConvertToPolygons(ByVal numObject As Integer, _
                                       ByVal numPart As Integer) As Poligono()
        '
        'Todos los arreglos en esta función se definen en base 1
        '
        Dim o As Integer
        Dim i, j As Integer
        ' The result is 1-based, and element 0 stays as a placeholder.
        Dim SomePoligonos(0) As Poligono
        Dim NumVert As Integer
        Dim Pol As Poligono
        Dim Index As Integer
        Dim FI, LA, FP, LP As Integer
        Try
            '   Primer ciclo
            ' determina los objetos a analizar
            Select Case numObject
                Case 0
                    FI = 1
                    LA = Me.NumRecords
                ' Object numbers outside 1..NumRecords return the empty placeholder array.
                Case 1 To Me.NumRecords
                    FI = numObject
                    LA = numObject
                Case Else
                    Return SomePoligonos
            End Select
            ' Segundo ciclo
            ' Determina la parte a analizar
            For o = FI To LA
                ' Reading each record moves the current record of this Shape.
                Me.LeeRecordSHP(o)
                Select Case numPart
                    Case 0
                        FP = 1
                        LP = Me.RecordSHP.NumParts
                    Case 1 To Me.RecordSHP.NumParts
                        FP = numPart
                        LP = numPart
                    Case Else
                        FP = 1
                        LP = 0
                End Select
                '   Tercer ciclo
                ' Recorre las partes del objeto
                For i = FP To LP
                    NumVert = Me.RecordSHP(i)
                    Pol = New Poligono(NumVert)
                    For j = 1 To NumVert
                        Pol.SetVertex(j, Me.RecordSHP.GetPoint(j, i))
                    Next j
                    Pol.NombrePol = "Polygon " & CStr(o) & "  Part " & CStr(i)
                    Index = UBound(SomePoligonos) + 1
                    ReDim Preserve SomePoligonos(Index)
                    SomePoligonos(Index) = New Poligono(NumVert)
                    SomePoligonos(Index).IgualaCon(Pol)
                Next
            Next
            ConvertToPolygons = SomePoligonos
        Catch ex As Exception
            ' Any failure yields an empty result (upper bound 0) instead of an exception.
            SomePoligonos = Nothing
            ReDim SomePoligonos(0)
            ConvertToPolygons = SomePoligonos
            Exit Function
        End Try
    End Function

    Public Function GetFieldIndex(ByVal Nombre As String) As Integer
        'Devuelve la posicion del campo en la variable
        'objeto mvarIndex. Devuelve cero si no encuentra al campo
        If mvarIndex.ContainsKey(Nombre) Then
            Return CInt(mvarIndex.Item(Nombre))
        Else
            Return 0
        End If
    End Function
    Public Function Formatea(ByVal Value As Object, ByVal NCampo As Integer) As String
        'Regresa una cadena formateada para escribirse en el 
        'archivo de salida
        Dim DecimalPlace As String
        Dim LL, NChars As Integer
        Dim Blank As String = Space(CInt(Campos(NCampo).FieldLength))
        DecimalPlace = ""
        Dim tempStr As String
        Select Case Campos(NCampo).FieldType
            Case "C"c
                tempStr = Trim(CStr(Value))
            Case "N"c
                '
                Dim Realvalue As Double
                ' Empty numeric values are written as 0.
                If Trim(CStr(Value)) = "" Then Value = "0"
                Realvalue = Math.Round(CDbl(Value), Campos(NCampo).DecimalCount)
                tempStr = Trim(Realvalue.ToString)
                '
            Case "F"c
                '   En el caso del FT_Float, el dato se redondea al
                '   número de decimales del campo.
                If Trim(CStr(Value)) = "" Then Value = "0"
                ' The format has one zero per decimal: with DecimalCount 3 the format is
                ' "0.000" and 2.5 becomes "2.500".
                DecimalPlace = "0."
                For LL = 1 To Campos(NCampo).DecimalCount
                    DecimalPlace = DecimalPlace & "0"
                Next
                tempStr = Format(CDbl(Value), DecimalPlace)
            Case Else   'Unrecognized data type
                If Trim(CStr(Value)) = "" Then Value = "0"
                tempStr = Trim(CStr(Value))
        End Select
        '
        '
        ' En cualquiera de estos casos, hay que verificar la longitud
        ' de la cadena final, para no empalmarnos con el campo
        ' siguiente, y solo cortar por la derecha
        '
        NChars = Math.Min(Len(tempStr), CInt(Campos(NCampo).FieldLength))
        Mid(Blank, 1, NChars) = tempStr
        Return Blank
    End Function
    Private Function OffsetRecordSHP(ByVal index As Integer) As Long
        'Devuelve la posición del index-ésimo registro en la variable Pointer
        OffsetRecordSHP = CLng(Pointer.Item(index))
    End Function
    Private Function OffsetRecordDBF(ByVal index As Integer) As Long
        'Devuelve la posición del Index-ésimo registro del archivo DBF dentro del archivo
        OffsetRecordDBF = HeaderDBF.HeaderStructureLength + _
                            (index - 1) * HeaderDBF.RecordLength
    End Function
    Private Function OffsetRecordSHX(ByVal index As Integer) As Long
        'Devuelve la posición del Index-ésimo registro del archivo SHX dentro del archivo
        OffsetRecordSHX = 100 + _
                            (index - 1) * 8
    End Function
    Private Function ComputeRecordLength() As Integer
        'Calcula la longitud de un registro del DBF, incluyendo el deletion flag
        Dim i As Integer
        Dim Longitud As Integer = 1
        For i = 1 To NumCampos
            Longitud = Longitud + Campos(i).FieldLength
        Next
        Return Longitud
    End Function
    ''' <summary>
    ''' Determina si un punto está dentro de los límites del shape
    ''' 
    ''' <example>
    ''' <code>
    ''' Dim shape as new Shape
    ''' Dim Corners as New PointTypEx
    ''' Corners.CreeProyCoord(x,y)
    '''  bajoshape.OpenReadOpenWrite("BajoEstudio00.shp", FileAccess.Read)
    ''' if  InsideShape(Corners) Then
    ''' end if
    ''' </code>
    ''' </example>
    ''' </summary>
    ''' <param name="Sitio">El punto a analizar</param>
    ''' <returns>Verdadero si sitio está dentro; falso en caso contrario</returns>
    Public Function InsideShape(ByVal Sitio As Crisis.Geometry.PointType) As Boolean
        'Este algoritmo cuenta los cruces de los lados de cada parte con una
        'semirrecta horizontal que sale del punto "Sitio". Si el número de partes
        'que contienen al punto es impar, el punto está dentro del shape
        '
        Dim ShpTyp As Integer = HeaderSHP.ShapeType
        If Not (ShpTyp = TiposShape.Polygon Or _
                    ShpTyp = TiposShape.PolygonM Or _
                    ShpTyp = TiposShape.PolygonZ) Then
            Return False
        End If
        If Not InsideShapeBounds(Sitio) Then Return False
        '
        Dim Tvertices As Integer
        Dim Intsec As Integer
        Dim Tot_Intsec As Integer
        Dim i, j, c, k, ip1 As Integer
        Dim xint As Double
        Dim X() As Double = New Double(0) {}
        Dim Y() As Double = New Double(0) {}
        Dim P As PointType
        Tot_Intsec = 0
        ' Every record and part is read, so the current record ends at the last one.
        For i = 1 To Me.NumRecords
            LeeRecordSHP(i)
            For j = 1 To Me.RecordSHP.NumParts
                'Tamaño de la parte j
                Tvertices = Me.RecordSHP.Item(j)
                Intsec = 0
                ' Parts with fewer than 3 vertices enclose no area and are skipped.
                If Tvertices >= 3 Then
                    ReDim X(Tvertices - 1)
                    ReDim Y(Tvertices - 1)
                    For k = 1 To Tvertices
                        P = Me.RecordSHP.GetPoint(k, j)
                        X(k - 1) = P.x - Sitio.x
                        Y(k - 1) = P.y - Sitio.y
                    Next
                    For c = 0 To Tvertices - 1
                        ' ip1 is the previous vertex, with wraparound, so c and ip1 form one
                        ' edge. Coordinates are already shifted so that Sitio is the origin.
                        ip1 = (c + Tvertices - 1) Mod Tvertices
                        ' An edge counts only when it straddles the x-axis with one end
                        ' strictly above and the other at or below. This half-open rule stops
                        ' a vertex lying on the axis from being counted twice.
                        If (Y(c) > 0 And Y(ip1) <= 0) Or (Y(ip1) > 0 And Y(c) <= 0) Then
                            ' This is the x where the edge meets y = 0. For an edge from (2,
                            ' 1) to (2, -1): (2 * -1 - 2 * 1) / (-1 - 1) = 2. That is
                            ' positive, so the ray to the right crosses it.
                            xint = (X(c) * Y(ip1) - X(ip1) * Y(c)) / (Y(ip1) - Y(c))
                            If xint > 0 Then
                                Intsec = Intsec + 1
                            End If
                        End If
                    Next
                    ' A part holds the point when its crossing count is odd. Parts are counted
                    ' across all records, so the point is inside only when an odd number of
                    ' parts hold it. A hole inside its outer ring brings the count to 2, which
                    ' means outside.
                    If Intsec Mod 2 = 1 Then Tot_Intsec = Tot_Intsec + 1
                End If
            Next
        Next

        If Tot_Intsec Mod 2 = 0 Then
            InsideShape = False
        Else
            InsideShape = True
        End If
    End Function
    ''' <summary>
    ''' Determina si el punto señalado está dentro de los límites del shape
    ''' (bounds).
    ''' El procedimiento no verifica si el punto está dentro de alguno de los shapes
    ''' del archivo shape
    ''' </summary>
    Public Function InsideShapeBounds(ByVal Sitio As Crisis.Geometry.PointType) As Boolean
        ' The product is positive only when the point lies on the same side of both limits.
        ' With Xmin 10, Xmax 20 and x 25: (20 - 25) * (10 - 25) = 75 > 0, so the point is
        ' outside. A point exactly on a limit gives 0 and counts as inside.
        If (HeaderSHP.Box.Xmax - Sitio.x) * (HeaderSHP.Box.Xmin - Sitio.x) > 0 Then Return False
        If (HeaderSHP.Box.Ymax - Sitio.y) * (HeaderSHP.Box.Ymin - Sitio.y) > 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Saca el registro dbf de un shape file de tipo polígono, polyLine, etc, que incluye al punto SITIO
    ''' </summary>
    ''' <param name="Sitio">El punto a analizar</param>
    ''' <returns>El registro DBF del objeto que contiene al punto señalado</returns>
    ''' <remarks>Si el punto no pertenece a ninguno de los objetos del Shape, la función regresa NULL</remarks>
    Public Function SacaAtributo(ByVal Sitio As Crisis.Geometry.PointType) As DBFRecord
        'Este método usa la funcione InsideShapePolygon del objeto Shapefile
        '
        Select Case HeaderSHP.ShapeType
            Case TiposShape.Polygon, _
                TiposShape.PolygonM, _
                TiposShape.PolygonZ
            Case Else
                Return Nothing
        End Select
        If Not InsideShapeBounds(Sitio) Then Return Nothing

        Dim i As Integer
        Dim numRecords As Integer = Me.NumRecords
        ' The first record that contains the point wins, and a point outside every polygon
        ' gives Nothing.
        For i = 1 To numRecords
            LeeRecordSHP(i)
            If Me.RecordSHP.InsideShapePolygon(Sitio) Then
                LeeRecordDBF(i)
                Return Me.RecordDBF
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Saca el registro dbf de un shape file de tipo polígono, polyLine, etc, que incluye al punto SITIO. 
    ''' Esta función copia la información de los registros de un shape en el otro.
    ''' </summary>
    ''' <param name="Sitio">El punto a analizar</param>
    ''' <param name="Indicador">El conjunto de polígonos ordenados. La dimensión del vector DEBE ser el número de registros del shape + 1 (es un vector en base 1)</param>
    ''' <returns>El registro dbf del registro en cuestión</returns>
    ''' <exception cref="IndexOutOfRangeException">Si el conjunto de polígonos indicado no tiene la dimensión adecuada</exception>
    ''' <example>
    ''' <code>
    ''' Public Sub UsaAtributoPoligonoOrdenado()
    '''
    ''' 'todos los archivos SHP se asumen con proyección U.T.M.
    ''' Dim shapeParaGenerar As New Shape
    ''' Dim puntoACalcular As New Crisis.Geometry.PointType()
    ''' Dim rec As DBFRecord
    ''' Dim indicador() As Integer
    ''' Dim Proy As String = "C:\datos\SuperficiesProtegidas.dbf"
    ''' ReDim Indicador(shapeParaGenerar.NumRecords)
    ''' 'Definir el punto
    ''' puntoACalcular.y = YllCorner + NDY * Dy
    ''' puntoACalcular.x = XllCorner + NDX * Dx
    ''' rec = shapeParaGenerar.SacaAtributoPoligonosOrdenados(puntoACalcular, Indicador)
    ''' End Sub
    ''' </code>
    ''' </example>
    Public Function SacaAtributoPoligonosOrdenados(ByVal Sitio As Crisis.Geometry.PointType, ByVal Indicador() As Integer) As DBFRecord
        'Este método usa la funcione InsideShapePolygon del objeto Shapefile
        '
        'Estática....Importante
        Static ShpRecordPrevio As New ShapeRecord(TiposShape.Polygon)
        Static DBFRecPrevio As New DBFRecord(True, NumCampos)
        Static Indice As Integer = 0
        '
        Select Case HeaderSHP.ShapeType
            Case TiposShape.Polygon, _
                TiposShape.PolygonM, _
                TiposShape.PolygonZ
            Case Else
                Return Nothing
        End Select
        If Not InsideShapeBounds(Sitio) Then Return Nothing
        ' Indicador is 1-based and must hold exactly one entry per record.
        If UBound(Indicador) <> NumRecords Then
            Throw New IndexOutOfRangeException("El arreglo de indicadores no tiene el tamaño correcto")
        End If

        ' On the first call, the record at position 1 (Indicador(1)) becomes the cached polygon.
        If Indice = 0 Then
            Indice = 1
            LeeRecord(Indicador(1))
            ShpRecordPrevio.Iguala(RecordSHP)
            DBFRecPrevio.Iguala(RecordDBF)
        End If
        ' Consecutive nearby points usually fall in the same polygon, so the cached one is
        ' tested before any search.
        If ShpRecordPrevio.InsideShapePolygon(Sitio) Then
            Return DBFRecPrevio
        End If

        Dim OffSet As Integer = 1 'Desplazamiento
        Dim BajarReg As Boolean = False
        Dim I1 As Integer
        Dim I2 As Integer
        ' The search spreads outward through Indicador from the last hit, alternating below
        ' and above. From Indice 5 it tries Indicador(4), Indicador(6), Indicador(3),
        ' Indicador(7) and so on. It stops when both positions fall outside 1..NumRecords.
        Do
            BajarReg = False
            I1 = Indice - OffSet
            I2 = Indice + OffSet
            If I1 > 0 And I1 <= NumRecords Then
                LeeRecordSHP(Indicador(I1))
                If RecordSHP.InsideShapePolygon(Sitio) Then
                    LeeRecordDBF(Indicador(I1))
                    Indice = I1
                    DBFRecPrevio.Iguala(RecordDBF)
                    ShpRecordPrevio.Iguala(RecordSHP)
                    ' The returned record is the shared current-record object, and the next
                    ' read on this Shape overwrites it.
                    Return RecordDBF
                Else
                    BajarReg = True
                End If
            End If
            If I2 > 0 And I2 <= NumRecords Then
                LeeRecordSHP(Indicador(I2))
                If RecordSHP.InsideShapePolygon(Sitio) Then
                    LeeRecordDBF(Indicador(I2))
                    Indice = I2
                    DBFRecPrevio.Iguala(RecordDBF)
                    ShpRecordPrevio.Iguala(RecordSHP)
                    Return RecordDBF
                Else
                    BajarReg = True
                End If
            End If
            OffSet += 1
        Loop While BajarReg
        Return Nothing
    End Function

    ''' <summary>
    ''' Se dispara cuando el porcentaje de avance de la rasterización de una capa
    ''' de información cambia
    ''' </summary>
    ''' <param name="AvanceEnPorc">El avance en porcentaje</param>
    Public Shared Event Avance(ByVal avanceEnPorc As Double)

    ''' <summary>
    ''' Acumula las variables de un shape en los polígonos de otro shape
    ''' </summary>
    ''' <remarks>Requiere que se hayan interceptado los poligonos del shape file al archivo de 
    ''' poligonos</remarks>
    ''' <param name="nombreCampos">Los nombres de los campos a acumular (se saca el resultado en un campo
    ''' independiente para cada campo)</param>
    ''' <param name="accumulationPolygon">El shape de datos del cual resta sacar los datos</param>
    ''' <param name="resultingPolBaseFileName">El nombre base del polígono ya interceptado </param>
    ''' <returns>Un arraylist con los errores si los hay</returns>
    Public Function AcumulaEnPoligono(ByVal nombreCampos As ArrayList, _
                                      ByVal resultingPolBaseFileName As String, _
                                      ByVal accumulationPolygon As Shape) As ArrayList
        Dim errores As New ArrayList
        Select Case Me.ShapeType
            Case TiposShape.Polygon, _
                 TiposShape.PolygonM, _
                 TiposShape.PolygonZ, _
                 TiposShape.MultiPatch, _
                  TiposShape.Generic3D
                'OK!
            Case Else
                errores.Add("El archivo shape no es del tipo adecuado")
                Return errores
        End Select

        'Array que guarda la relacion campos de la lista -> campos del shape
        Dim indices() As Integer
        Dim campos() As DBFFieldDescriptor

        If nombreCampos.Count = 0 Then
            errores.Add("La lista de campos está vacía")
            Return errores
        End If
        ReDim indices(nombreCampos.Count)
        ReDim campos(nombreCampos.Count)
        For k As Integer = 1 To nombreCampos.Count
            Dim trimmedName As String = Trim(nombreCampos(k - 1).ToString)
            indices(k) = Me.GetFieldIndex(trimmedName)
            If indices(k) = 0 Then
                errores.Add("No existe el campo " & trimmedName)
            End If
            ' Every output field is a float 15 wide with 5 decimals, named after the requested
            ' field.
            campos(k) = New DBFFieldDescriptor(trimmedName, "F"c, 15, 5)
        Next
        If errores.Count > 0 Then Return errores

        claseRegion.CreaDeShape(accumulationPolygon, 10000, "NOM_MUN", errores)
        If errores.Count > 0 Then Return errores

        'Senda...
        Dim est As Double
        Dim sen As Double
        Dim MY As Double
        Dim mx As Double
        ' The 50 x 50 grid only sets the search radius. With a width of 4900 and an equal
        ' height, DX = 4900 / 49 = 100 and the radius is 50.
        Dim nx As Short = 50
        Dim ny As Short = 50
        Dim DX As Double
        Dim DY As Double

        MX = Me.Bounds.Xmin
        MY = Me.Bounds.Ymin
        est = Me.Bounds.Xmax
        sen = Me.Bounds.Ymax

        DX = (est - MX) / (nx - 1)
        DY = (sen - MY) / (ny - 1)

        ' The radius never goes below 0.005, even for a tiny or zero-size extent.
        Dim RadioBusqueda As Double = Math.Min(DX, DY) / 2 : If RadioBusqueda < 0.005 Then RadioBusqueda = 0.005

        Dim matrizListaNum(accumulationPolygon.NumRecords, nombreCampos.Count) As Double

        Dim RecPoly As Integer
        Dim RecPtos As Integer
        Dim RecShp As Integer
        Dim Ptos As ObjectSubdivision
        Dim i As Integer
        Dim valor As Double

        Ptos = New ObjectSubdivision

        RaiseEvent Avance(0)
        'Acumular en el poligono
        For RecShp = 1 To Me.NumRecords

            Me.LeeRecord(RecShp)
            Ptos.Initialize(RadioBusqueda)
            Ptos.Subdivide(Me.RecordSHP, 0)

            For RecPtos = 1 To Ptos.NumPoints
                If accumulationPolygon.InsideShapeBounds(Ptos.Point(RecPtos).Posicion) Then
                    For RecPoly = 1 To accumulationPolygon.NumRecords
                        accumulationPolygon.LeeRecordSHP(RecPoly)
                        If accumulationPolygon.RecordSHP.InsideShapePolygon(Ptos.Point(RecPtos).Posicion) Then
                            For i = 1 To nombreCampos.Count
                                ' Each subdivided point carries its weight times the record's
                                ' field value.
                                valor = CDbl(Me.GetCurrentValueOfField(indices(i), True)) * Ptos.Point(RecPtos).Peso
                                matrizListaNum(RecPoly, i) = matrizListaNum(RecPoly, i) + valor
                            Next
                            Exit For
                        End If
                    Next
                End If
            Next
            RaiseEvent Avance(RecShp / Me.NumRecords * 100)
        Next
        RaiseEvent Avance(100)

        'Escribir el shape de salida
        Dim nuevoShape As New Shape
        ' The output gets the suffix _AC and copies the accumulation polygons' geometry in
        ' their record order.
        Dim nombreCompleto As String = resultingPolBaseFileName & "_AC"
        nuevoShape.OpenCreate(nombreCompleto, accumulationPolygon.ShapeType, campos)

        Dim RecordDBF As DBFRecord

        For i = 1 To accumulationPolygon.NumRecords
            accumulationPolygon.LeeRecordSHP(i)
            RecordDBF = New DBFRecord(True, campos.Length)

            For j As Integer = 1 To nombreCampos.Count
                RecordDBF.mvarValor(j) = matrizListaNum(i, j)
            Next

            nuevoShape.AddRecord(RecordDBF, accumulationPolygon.RecordSHP)

        Next

        nuevoShape.Close()

        Return errores

    End Function

    ''' <summary>
    ''' Acumula las variables de un shape en las mallas de un archivo grd
    ''' </summary>
    ''' <remarks>No necesariamente requiere que se hayan interceptado los poligonos del shape file al archivo de poligonos</remarks>
    Public Function AcumulaEnRaster(ByVal nombreCampos As ArrayList, _
                                    ByVal rasterBaseFileName As String, _
                                    ByVal Nx As Short, _
                                    ByVal Ny As Short) As ArrayList
        Dim errores As New ArrayList
        Select Case Me.ShapeType
            Case TiposShape.Polygon, _
                 TiposShape.PolygonM, _
                 TiposShape.PolygonZ, _
                  TiposShape.MultiPatch, _
                  TiposShape.Generic3D
                'OK!
            Case Else
                errores.Add("El archivo shape no es del tipo adecuado")
                Return errores
        End Select
        Dim DX As Double
        Dim DY As Double
        Dim mx As Double
        Dim my As Double
        Dim i As Integer

        'Array que guarda la relacion campos de la lista -> campos del shape
        Dim indices() As Integer

        If nombreCampos.Count = 0 Then
            errores.Add("La lista de campos está vacía")
            Return errores
        End If
        ReDim indices(nombreCampos.Count)
        '
        For I = 1 To nombreCampos.Count
            Dim trimmedName As String = Trim(nombreCampos(I - 1).ToString)
            indices(I) = Me.GetFieldIndex(trimmedName)
            If indices(I) = 0 Then
                errores.Add("No existe el campo " & trimmedName)
            End If

        Next
        If errores.Count > 0 Then Return errores

        'Senda...
        Dim est As Double
        Dim sen As Double
        MX = Me.Bounds.Xmin
        MY = Me.Bounds.Ymin
        est = Me.Bounds.Xmax
        sen = Me.Bounds.Ymax
        ' Nx nodes span both edges, so the step is width / (Nx - 1). With Nx 11 over a width
        ' of 1000 the step is 100, and Nx must exceed 1.
        DX = (est - MX) / (Nx - 1)
        DY = (sen - MY) / (Ny - 1)

        '
        'Crea las GRN
        Dim nglist, i1 As Integer
        nglist = nombreCampos.Count
        Dim ResultGRN(nglist) As ModGRN
        For i1 = 1 To nglist
            ResultGRN(i1) = New ModGRN(Enumeraciones.TipoVariable.TipoSingle, Nx, Ny, MX, est, MY, sen, _
                                        1.0E+20, -1.0E+20)

        Next
        '
        Dim rec As Integer
        Dim rp As Integer
        Dim reca As Integer
        Dim PuntosSubdiv As ObjectSubdivision
        Dim RadioBusqueda As Double
        '
        RadioBusqueda = Math.Min(DX, DY) / 2 : If RadioBusqueda < 0.005 Then RadioBusqueda = 0.005
        '
        'Inicio del ciclo... 
        '
        RaiseEvent Avance(0)
        PuntosSubdiv = New ObjectSubdivision
        For rec = 1 To Me.NumRecords
            Me.LeeRecord(rec)
            '
            ' Subdivide el shape leido en puntos. Siempre subdivide el de mayor peso.
            PuntosSubdiv.Initialize(RadioBusqueda)
            PuntosSubdiv.Subdivide(Me.RecordSHP, 0)
            '
            For rp = 1 To PuntosSubdiv.NumPoints
                Dim point As System.Drawing.Point
                Dim value As Double
                Dim nearValue As Double

                ' All grids share one geometry, so the cell indexes come from the first grid.
                point = ResultGRN(1).SacaIndices(PuntosSubdiv.Point(rp).Posicion, TipoInterpolacion.LowerBounds)
                For reca = 1 To nglist
                    value = CDbl(Me.RecordDBF.Item(indices(reca))) * PuntosSubdiv.Point(rp).Peso
                    nearValue = ResultGRN(reca).GetZ(point.X, point.Y)
                    ' Values are summed into the cell, so several points falling in one cell
                    ' add up.
                    ResultGRN(reca).SetZValue(point.X, point.Y, value + nearValue)
                Next

            Next rp
            RaiseEvent Avance(rec / Me.NumRecords * 100)
        Next rec

        RaiseEvent Avance(100)
        'Escribir los archivos GRD
        Dim nombre As String
        For i1 = 1 To nglist
            ' One grid file per field, named base_FIELD.grd.
            nombre = rasterBaseFileName & "_" & Trim(nombreCampos(i1 - 1).ToString) & ".grd"
            ResultGRN(i1).WriteToFile(nombre, VersionesGRNSoportadas.Surfer6Binario)

        Next i1
        '
        Return errores

    End Function

    ''' <summary>
    ''' Rasteriza un shape file de tipo polígono, polygonZ ó polygonM
    ''' </summary>
    ''' <param name="datosgeo">El archivo Shape a convertir</param>
    ''' <param name="Dx">Paso de la malla en la dirección X</param>
    ''' <param name="Dy">Paso de la malla en la dirección Y</param>
    ''' <param name="nombreCampos">Los campos que se van a llevar al archivo tipo raster
    ''' resultante</param>
    ''' <param name="tipoVar">El tipo de archivo a producir: GRD o GRN</param>
    ''' <returns>Un arraylist con los errores que se hayan producido</returns>
    Public Shared Function RasterizaShape(ByVal datosgeo As String, _
                                          ByVal nombreCampos As ArrayList, _
                                          ByVal Dx As Double, _
                                          ByVal Dy As Double, _
                                          ByVal tipoVar As Enumeraciones.TipoVariable) As ArrayList
        Dim errores As New ArrayList
        Dim inerrores As New ArrayList
        Dim indices() As Integer
        Dim nx, ny As Short
        Dim nxLargo, nyLargo As Integer
        Dim resultgrn() As ModGRN
        Dim z As Double

        Dim Bajoporpoligono As Shape
        Bajoporpoligono = Shape.getShapeOpenedToRead(datosgeo, inerrores)
        If inerrores.Count > 0 Then
            errores.AddRange(inerrores)
            errores.Add("Archivo shape incorrecto. El proceso termina")
            Return errores
        End If
        Select Case Bajoporpoligono.ShapeType
            Case TiposShape.Polygon, _
                 TiposShape.PolygonM, _
                 TiposShape.PolygonZ
                'OK!
            Case Else
                Bajoporpoligono.Close()
                errores.Add("El archivo shape no es tipo polígono")
                Return errores
        End Select
        ReDim indices(nombreCampos.Count)
        '
        Dim i As Integer
        For i = 1 To nombreCampos.Count
            Dim trimmedName As String = Trim(nombreCampos(i - 1).ToString)
            indices(i) = Bajoporpoligono.GetFieldIndex(trimmedName)
            If indices(i) = 0 Then
                errores.Add("No existe el campo " & trimmedName)
            End If
        Next
        If nombreCampos.Count = 0 Then errores.Add("La lista de campos está vacía")
        If errores.Count > 0 Then
            Bajoporpoligono.Close()
            Return errores
        End If
        'Senda...
        Dim mxtbpp As Double
        Dim mytbpp As Double
        Dim esttbpp As Double
        Dim sentbpp As Double
        mxtbpp = Bajoporpoligono.Bounds.Xmin
        mytbpp = Bajoporpoligono.Bounds.Ymin
        esttbpp = Bajoporpoligono.Bounds.Xmax
        sentbpp = Bajoporpoligono.Bounds.Ymax

        'Crea las GRN
        nxLargo = CInt((esttbpp - mxtbpp) / Dx + 1)
        nyLargo = CInt(((sentbpp - mytbpp) / Dy) + 1)
        Try
            ' CShort throws OverflowException above 32767 cells per axis. The message is
            ' returned as an error.
            nx = CShort(nxLargo)
            ny = CShort(nyLargo)
        Catch ex As Exception
            errores.Add(ex.Message)
            Bajoporpoligono.Close()
            Return errores
        End Try
        Dim nglist, i1 As Integer
        nglist = nombreCampos.Count
        ReDim ResultGRN(nglist)
        For i1 = 1 To nglist
            ResultGRN(i1) = New ModGRN(tipoVar, nx, ny, mxtbpp, esttbpp, mytbpp, sentbpp, 0.0, 0.0)
        Next

        'Barrido de shape
        Dim ptg As PointType
        Dim i3, j3 As Integer
        Dim contador, recc As Integer

        contador = 0
        For i3 = 1 To nx
            For j3 = 1 To ny
                ptg = ResultGRN(1).GetCoordinates(i3, j3)
                ' InsideShape scans every record and SacaAtributo scans again, so each cell
                ' costs two passes over the file.
                If Bajoporpoligono.InsideShape(ptg) Then
                    Dim rec As DBFRecord = Bajoporpoligono.SacaAtributo(ptg)
                    For recc = 1 To nglist
                        z = CDbl(rec.Item(indices(recc)))
                        ResultGRN(recc).SetZValue(i3, j3, z)
                    Next
                End If
                contador = contador + 1
                RaiseEvent Avance((contador / (CDbl(nx) * CDbl(ny))) * 100)
            Next
        Next


        'escribe las grids en el directorio del archivo shape
        Dim dir As String
        ' Grids are written next to the shapefile and named by field only, so existing files
        ' with those names are overwritten.
        dir = Path.GetDirectoryName(datosgeo)
        For i = 1 To nglist
            Dim nombre As String = ""
            If tipoVar = Enumeraciones.TipoVariable.TipoSingle Then
                nombre = dir & "\" & Trim(nombreCampos(i - 1).ToString) & ".grd"
            Else
                nombre = dir & "\" & Trim(nombreCampos(i - 1).ToString) & ".grn"
            End If
            ResultGRN(i).WriteToFile(nombre, VersionesGRNSoportadas.Surfer6Binario)
        Next

        Bajoporpoligono.Close()
        Return errores
    End Function
    '
    Public Function RasterizaViejo(ByVal ArchBase As String, _
                    ByVal Dx As Single, _
                    ByVal DY As Single, _
                    ByVal Campo As String, _
                    ByVal Operacion As String, _
                    ByVal FactorDivisivo As Single) As MapaBIL
        'Rasteriza el archivo de puntos "BaseShape"
        'Como datos asigna el campo especificado
        'Operacion puede ser Suma o Promedio
        'Puede usarse para calcular la densidad de un punto
        '
        '   1.  Definir los parámetros del grid
        '
        Dim MapaGRN As New MapaBIL
        Dim Puntocito As New System.Drawing.Point
        Dim ubicacion As Integer
        Dim i, NX, NY As Integer
        Dim Valores(,) As Integer = New Integer(0, 0) {}
        ' The operation name is case-insensitive, but the field name below must match exactly.
        Dim uOper As String = UCase(Operacion)
        Dim P As Crisis.Geometry.PointType
        Dim valorac As Single
        Dim valorfin As Single
        Dim MX, ESTx, SENTy, MY As Double
        Dim dato As Single

        If Not ShapeType = TiposShape.Point Then Return Nothing
        Select Case uOper
            Case "SUMA", "PROMEDIO"
                'Ok
            Case Else
                Return Nothing
        End Select
        '
        '   5.  Ver cual es la posición del campo en el DBF
        '
        ubicacion = 0
        For i = 1 To NumCampos
            If Campos(i).Nombre = Campo Then
                ubicacion = i
                Exit For
            End If
        Next
        If ubicacion = 0 Then Return Nothing
        '
        '   6.  Crea el mapa de salida
        MapaGRN.OpenCreate(ArchBase)

        MX = HeaderSHP.Box.Xmin
        SENTy = HeaderSHP.Box.Ymax
        ESTx = HeaderSHP.Box.Xmax
        MY = HeaderSHP.Box.Ymin
        ' The + 2 leaves a margin column and row beyond the data extent after rounding.
        NX = CType((ESTx - MX) / Dx + 2, Integer)
        NY = CType((SENTy - MY) / DY + 2, Integer)
        'Actualiza los headers de los archivos de salida
        '
        MapaGRN.LlenaHeaders("I", NY, NX, 32, _
                                    MX, SENTy, Dx, -DY)
        If uOper = "PROMEDIO" Then ReDim Valores(NX, NY)
        '
        '   7.  Abre los shapes y rasteriza
        For i = 1 To NumRecords
            Me.LeeRecordSHP(i)
            Me.LeeRecordDBF(i, Nothing)
            P = Me.RecordSHP.GetPoint(1, 0) 'Como es de un solo punto...
            'Devuelve el índice de la celda mas cercana
            Puntocito = MapaGRN.SacaIndices(CSng(P.x), CSng(P.y), TipoInterpolacion.Closest)

            ' A zero FactorDivisivo yields an infinite Single instead of an exception.
            dato = CSng(Me.RecordDBF.mvarValor(ubicacion)) / FactorDivisivo

            Select Case uOper
                Case "SUMA"
                    MapaGRN.AddToPoint(Puntocito.X, Puntocito.Y, dato)
                Case "PROMEDIO"
                    valorac = MapaGRN.GetPoint(Puntocito.X, Puntocito.Y)
                    ' This is the mean of the previous count of values and the new one. With a
                    ' mean of 4 over 2 points and dato 7: (4 * 2 + 7) / 3 = 5.
                    valorfin = (valorac * Valores(Puntocito.X, Puntocito.Y) + dato) / (Valores(Puntocito.X, Puntocito.Y) + 1)
                    MapaGRN.AddToPoint(Puntocito.X, Puntocito.Y, valorfin - valorac)
                    '
                    Valores(Puntocito.X, Puntocito.Y) += 1
            End Select
        Next
        '
        Return MapaGRN
    End Function


    '   TABLAS INTERNAS
    '
    '   HeaderSHP       Encabezados de archivos SHP (datos) y SHX (índices)
    '   HeaderSHX
    '   Pointer         Puntero de registros SHP 
    ' 
    '   Campos()        Arreglo de campos
    '
    '   fsSHP           Manejadores de archivos FileStream (SHP, SHX, DBF)
    '   fsSHX
    '   fsDBF
    '
    '   RecordSHP       Record SHP. Si es modo LECTURA, contiene el registro
    '   RecordDBF       Record DBF. Situado actualmente en la posición Index. 
    '                   Si es modo APPEND, contiene el último registro escrito

#Region "CLASES INTERNAS"
    <Serializable()> _
    Private Class SHPHeader
        '
        '   Estructura del encabezado de un archivo SHP
        '

        Private FileCode As Integer = 9994
        Private Unused_1 As Integer = 0
        Private Unused_2 As Integer = 0
        Private Unused_3 As Integer = 0
        Private Unused_4 As Integer = 0
        Private Unused_5 As Integer = 0
        ''' <summary>
        ''' The length is in 16-bit words. 50 words is the 100-byte header, and records begin
        ''' right after it.
        ''' </summary>
        Public FileLength As Integer = 50
        Private Version As Integer = 1000
        Public ShapeType As Integer
        '   1 Point
        '   3 PolyLine
        '   5 Polygon
        '   8 MultiPoint
        '   11 PointZ
        '   13 polyLineZ
        '   15 PolygonZ
        '   18 MultiPointZ
        '   21 PointM
        '   23 PolylineM
        '   25 PolygonM
        '   28 MultiPointM
        '   31 MultiPatch

        Public Box As Crisis.Geometry.BoundingBox = New BoundingBox(1.0E+20, -1.0E+20, 1.0E+20, -1.0E+20)
        '   Box XMIN
        '       XMAX
        '       YMIN
        '       YMAX
        Private Zmin As Double = 0.0
        Private Zmax As Double = 0.0
        Private Mmin As Double = 0.0
        Private Mmax As Double = 0.0
        Public Sub IgualaCon(ByVal newShapeHeader As SHPHeader)
            With newShapeHeader
                FileCode = .FileCode
                Unused_1 = .Unused_1
                Unused_2 = .Unused_2
                Unused_3 = .Unused_3
                Unused_4 = .Unused_4
                Unused_5 = .Unused_5
                FileLength = .FileLength
                Version = .Version
                ShapeType = .ShapeType
                Box.Iguala(.Box)
                Zmin = .Zmin
                Zmax = .Zmax
                Mmin = .Mmin
                Mmax = .Mmax
            End With
        End Sub
        Public Sub Escribe(ByVal fs As FileStream)
            Dim bw As New BinaryWriter(fs)
            fs.Position = 0
            ' The file code, the unused words and the file length are big-endian, so
            ' NetworkToHostOrder swaps them on little-endian hosts. The same swap serves for
            ' writing. Version, type, box and Z/M ranges stay little-endian.
            bw.Write(System.Net.IPAddress.NetworkToHostOrder(FileCode))
            bw.Write(System.Net.IPAddress.NetworkToHostOrder(Unused_1))
            bw.Write(System.Net.IPAddress.NetworkToHostOrder(Unused_2))
            bw.Write(System.Net.IPAddress.NetworkToHostOrder(Unused_3))
            bw.Write(System.Net.IPAddress.NetworkToHostOrder(Unused_4))
            bw.Write(System.Net.IPAddress.NetworkToHostOrder(Unused_5))
            bw.Write(System.Net.IPAddress.NetworkToHostOrder(FileLength))
            bw.Write(Version)
            bw.Write(ShapeType)
            Box.Escribe(fs)
            bw.Write(Zmin)
            bw.Write(Zmax)
            bw.Write(Mmin)
            bw.Write(Mmax)
        End Sub
        Public Sub Clear()
            FileCode = 0
            FileLength = 0
            Version = 0
            ShapeType = 0
            Box.Clear()
            Zmin = 0
            Zmax = 0
            Mmin = 0
            Mmax = 0
        End Sub
        Public Sub Lee(ByVal fs As FileStream)
            Dim br As New BinaryReader(fs)
            fs.Position = 0
            FileCode = System.Net.IPAddress.NetworkToHostOrder(br.ReadInt32())
            Unused_1 = System.Net.IPAddress.NetworkToHostOrder(br.ReadInt32())
            Unused_2 = System.Net.IPAddress.NetworkToHostOrder(br.ReadInt32())
            Unused_3 = System.Net.IPAddress.NetworkToHostOrder(br.ReadInt32())
            Unused_4 = System.Net.IPAddress.NetworkToHostOrder(br.ReadInt32())
            Unused_5 = System.Net.IPAddress.NetworkToHostOrder(br.ReadInt32())
            FileLength = System.Net.IPAddress.NetworkToHostOrder(br.ReadInt32())
            Version = br.ReadInt32()
            ShapeType = br.ReadInt32()
            Box.Lee(fs)
            Zmin = br.ReadDouble()
            Zmax = br.ReadDouble()
            Mmin = br.ReadDouble()
            Mmax = br.ReadDouble()
        End Sub
        Public Sub New(ByVal newShapeType As Integer)
            ShapeType = newShapeType
        End Sub
    End Class

    <Serializable()> _
    Private Class DBFHeader
        '
        '   Estructura del encabezado de un archivo DBF
        '
        Private Version As Byte = 3
        Private YY As Byte = 0
        Private MM As Byte = 0
        Private DD As Byte = 0
        Public NumRecords As Integer = 0
        Public HeaderStructureLength As Short = 0
        Public RecordLength As Short = 0
        Private Reserved_1 As Short = 0
        Private IncTransaction As Byte = 0
        Private EncrFlag As Byte = 0
        Private FreeRecordThread As Integer = 0
        Private MultiUser As Long = 0
        Private MDXFlag As Byte = 0
        Friend LangDriver As Byte = 89
        Private Reserved_2 As Short = 0
        Public Sub IgualaCon(ByVal newDBFHeader As DBFHeader)
            'Iguala con el establecido
            With newDBFHeader 'Deuggería validar el Header
                Version = .Version
                YY = .YY
                MM = .MM
                DD = .DD
                NumRecords = .NumRecords
                HeaderStructureLength = .HeaderStructureLength
                RecordLength = .RecordLength
                Reserved_1 = .Reserved_1
                Reserved_2 = .Reserved_2
                IncTransaction = .IncTransaction
                EncrFlag = .EncrFlag
                FreeRecordThread = .FreeRecordThread
                MultiUser = .MultiUser
                MDXFlag = .MDXFlag
                LangDriver = .LangDriver
            End With
        End Sub
        Public Sub Escribe(ByVal fs As FileStream)
            Dim bw As New BinaryWriter(fs)
            fs.Position = 0
            bw.Write(Version)
            bw.Write(YY)
            bw.Write(MM)
            bw.Write(DD)
            bw.Write(NumRecords)
            bw.Write(HeaderStructureLength)
            bw.Write(RecordLength)
            bw.Write(Reserved_1)
            bw.Write(IncTransaction)
            bw.Write(EncrFlag)
            bw.Write(FreeRecordThread)
            bw.Write(MultiUser)
            bw.Write(MDXFlag)
            bw.Write(LangDriver)
            bw.Write(Reserved_2)
        End Sub
        Public Sub New()

        End Sub
        Public Sub New(ByVal newYY As Byte, _
                       ByVal newMM As Byte, _
                       ByVal newDD As Byte, _
                       ByVal newNumRecords As Integer, _
                       ByVal newHeaderStructureLength As Short, _
                       ByVal newRecordLength As Short)
            YY = newYY
            MM = newMM
            DD = newDD
            NumRecords = newNumRecords
            HeaderStructureLength = newHeaderStructureLength
            RecordLength = newRecordLength
        End Sub
        Public Sub Lee(ByVal fs As FileStream)
            Dim br As New BinaryReader(fs)
            fs.Position = 0
            Version = br.ReadByte()
            YY = br.ReadByte()
            MM = br.ReadByte()
            DD = br.ReadByte()
            NumRecords = br.ReadInt32()
            HeaderStructureLength = br.ReadInt16()
            RecordLength = br.ReadInt16()
            Reserved_1 = br.ReadInt16()
            IncTransaction = br.ReadByte()
            EncrFlag = br.ReadByte()
            FreeRecordThread = br.ReadInt32()
            MultiUser = br.ReadInt64()
            MDXFlag = br.ReadByte()
            LangDriver = br.ReadByte()
            Reserved_2 = br.ReadInt16()
        End Sub
    End Class
    <Serializable()> _
    Private Class SHPIndexRecord

        Public Offset As Integer
        Public ContentLength As Integer
        '
        Public Sub Lee(ByVal fs As FileStream)
            Dim br As New BinaryReader(fs)
            ' Offset and ContentLength are big-endian and measured in 16-bit words.
            Offset = System.Net.IPAddress.NetworkToHostOrder(br.ReadInt32())
            ContentLength = System.Net.IPAddress.NetworkToHostOrder(br.ReadInt32())
        End Sub
        '
        Public Sub Escribe(ByVal fs As FileStream)
            Dim bw As New BinaryWriter(fs)
            bw.Write(System.Net.IPAddress.NetworkToHostOrder(Offset))
            bw.Write(System.Net.IPAddress.NetworkToHostOrder(ContentLength))
        End Sub
    End Class
#End Region
End Class
