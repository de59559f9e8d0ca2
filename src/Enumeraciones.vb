''' <summary>Formatos de grilla que saben leer y escribir GridHeader y ModGRN.</summary>
Public Enum VersionesGRNSoportadas
    Desconocida = 0
    SurferHomemadeBin = 1
    Surfer6Bin = 2
    Surfer6Binario = 2
    SurferMspBin = 3
    SurferYasirCorrupt_Bin = 4
    Surfer8Bin = 5
    Surfer8DoubleBin = 6
    Surfer7Bin = 7
    Surfer7Binario = 7
    Surfer6ASCII = 8
    Surfer7ASCII = 9
    AsciiSoloXYZ_Colombia = 10
    AppleBin = 11
    JavaBin = 12
    Ideal_con_Informacion = 13
End Enum

''' <summary>Métodos de interpolación; cada nombre en inglés es el mismo método que su par.</summary>
Public Enum TipoInterpolacion
    LowerBounds = 1
    BiCuadratica = 2
    NearestNeighbour = 3
    Bilinear = 1
    BiCuadratic = 2
    Closest = 3
End Enum

''' <summary>Códigos de tipo de shape del estándar ESRI; Generic3D no existe en el estándar.</summary>
Public Enum TiposShape
    Point = 1
    Polygon = 5
    PolygonZ = 15
    PolygonM = 25
    MultiPatch = 31
    Generic3D = 100
End Enum

Public Module Enumeraciones
    ''' <summary>Tipo de los valores de una grilla; TipoBit y TipoSingle son el mismo Single de 4 bytes.</summary>
    Public Enum TipoVariable
        TipoVacio = 0
        TipoReal = 1
        TipoEntero = 2
        TipoLargo = 3
        TipoSimple = 4
        TipoByte = 5
        TipoBit = 6
        TipoSingle = 6
    End Enum

    Public Const SHPTpolygon As Integer = TiposShape.Polygon
    Public Const SHPTpolygonZ As Integer = TiposShape.PolygonZ
    Public Const SHPTpolygonM As Integer = TiposShape.PolygonM
End Module
