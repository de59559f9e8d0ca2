Option Explicit On

Imports System.IO

Public Class MotorolaBinary
    Shared Function ToMotorolaInteger(ByVal myBytes() As Byte) As Integer
        ' Reverses the caller's array in place. The result is big-endian only where
        ' BitConverter.IsLittleEndian is True.
        Array.Reverse(myBytes)
        Return BitConverter.ToInt32(myBytes, 0)
    End Function

    Shared Function ToMotorolaShort(ByVal myBytes() As Byte) As Short
        Array.Reverse(myBytes)
        Return BitConverter.ToInt16(myBytes, 0)
    End Function

    Shared Function ToMotorolaLong(ByVal myBytes() As Byte) As Long
        Array.Reverse(myBytes)
        Return BitConverter.ToInt64(myBytes, 0)
    End Function

End Class

'''  Motorola byte order major
Public Class MotorolaBinaryWriter
    Inherits IO.BinaryWriter


    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal output As Stream)
        MyBase.New(output)
    End Sub

    Public Sub New(ByVal output As Stream, ByVal encoding As System.Text.Encoding)
        MyBase.New(output, encoding)
    End Sub

    'Write the 4 bytes Integer value in motorola formated binary form
    Public Overrides Sub Write(ByVal value As Integer)
        ' The base writer writes the swapped value little-endian, so the bytes land in big-endian
        ' order. Overloads not overridden here, such as Double, still write little-endian.
        MyBase.Write(MotorolaBinary.ToMotorolaInteger(BitConverter.GetBytes(value)))
    End Sub

    'Write the 2 bytes Short value in motorola formated binary form
    Public Overrides Sub Write(ByVal value As Short)
        MyBase.Write(MotorolaBinary.ToMotorolaShort(BitConverter.GetBytes(value)))
    End Sub

    'Write the 8 bytes Long value in motorola formated binary form
    Public Overrides Sub Write(ByVal value As Long)
        MyBase.Write(MotorolaBinary.ToMotorolaLong(BitConverter.GetBytes(value)))
    End Sub

End Class


Public Class MotorolaBinaryReader
    Inherits IO.BinaryReader

    Public Sub New(ByVal input As System.IO.Stream)
        MyBase.New(input)
    End Sub

    Public Sub New(ByVal input As System.IO.Stream, ByVal encoding As System.Text.Encoding)
        MyBase.New(input, encoding)
    End Sub
    'Read 4 bytes in motorola format and convert to Integer
    Public Overrides Function ReadInt32() As Integer
        ' Near the end of the stream ReadBytes can return fewer than 4 bytes, and BitConverter
        ' then throws.
        Return MotorolaBinary.ToMotorolaInteger(MyBase.ReadBytes(4))
    End Function

    'Read 2 bytes in motorola format and convert to Short
    Public Overrides Function ReadInt16() As Short
        Return MotorolaBinary.ToMotorolaShort(MyBase.ReadBytes(2))
    End Function

    'Read 8 bytes in motorola format and convert to Long
    Public Overrides Function ReadInt64() As Long
        Return MotorolaBinary.ToMotorolaLong(MyBase.ReadBytes(8))
    End Function

End Class
