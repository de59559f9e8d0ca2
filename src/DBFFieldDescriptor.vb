Imports System.IO

''' <summary>Descriptor de campo de dBase III: 32 bytes en el encabezado del .dbf.</summary>
<Serializable()> _
Public Class DBFFieldDescriptor
    Public Nombre As String
    Public FieldType As Char
    Public FieldLength As Byte
    Public DecimalCount As Byte

    Public Sub New(ByVal newNombre As String, ByVal newFieldType As Char, ByVal newFieldLength As Byte, ByVal newDecimalCount As Byte)
        Nombre = newNombre
        FieldType = newFieldType
        FieldLength = newFieldLength
        DecimalCount = newDecimalCount
    End Sub

    ''' <summary>Nombre (11 bytes, rellenos con NUL, que no se devuelven), tipo, 4 reservados, longitud, decimales, 14 reservados.</summary>
    Public Sub Lee(ByVal fs As FileStream)
        Dim br As New BinaryReader(fs)
        Nombre = System.Text.Encoding.ASCII.GetString(br.ReadBytes(11)).Split(Chr(0))(0)
        FieldType = Chr(br.ReadByte())
        br.ReadBytes(4)
        FieldLength = br.ReadByte()
        DecimalCount = br.ReadByte()
        br.ReadBytes(14)
    End Sub

    Public Sub Escribe(ByVal fs As FileStream)
        Dim bw As New BinaryWriter(fs)
        bw.Write(System.Text.Encoding.ASCII.GetBytes(Left(Nombre, 11).PadRight(11, Chr(0))))
        bw.Write(CByte(Asc(FieldType)))
        bw.Write(New Byte(3) {})
        bw.Write(FieldLength)
        bw.Write(DecimalCount)
        bw.Write(New Byte(13) {})
    End Sub
End Class
