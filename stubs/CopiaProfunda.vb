' Stand-in for the outside library WELTEZO.CopiaProfunda, written from its callers in this project.
Namespace WELTEZO.CopiaProfunda
    Public Class CopiaProfunda
        ''' <summary>A deep copy of a Serializable object, made by serializing it to memory and back.</summary>
        Public Shared Function SuperClon(ByVal obj As Object) As Object
            Dim ms As New System.IO.MemoryStream
            Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            bf.Serialize(ms, obj)
            ms.Position = 0
            Return bf.Deserialize(ms)
        End Function
    End Class
End Namespace
