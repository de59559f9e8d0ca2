''' <summary>
''' Un registro de un archivo .dbf: la marca de borrado (un espacio, &amp;H20, vivo; "*" borrado)
''' y los valores de los campos en base 1.
''' </summary>
<Serializable()> _
Public Class DBFRecord
    Public DeletionFlag As Byte
    Public mvarValor() As Object

    ''' <summary>flag: un Byte se toma como la marca; True o Nothing dan un registro vivo (&amp;H20).</summary>
    Public Sub New(ByVal flag As Object, ByVal numCampos As Integer)
        If TypeOf flag Is Byte Then DeletionFlag = CByte(flag) Else DeletionFlag = &H20
        ReDim mvarValor(numCampos)
    End Sub

    Public ReadOnly Property NumCampos() As Integer
        Get
            Return UBound(mvarValor)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal i As Integer) As Object
        Get
            Return mvarValor(i)
        End Get
    End Property

    Public Sub Iguala(ByVal rec As DBFRecord)
        DeletionFlag = rec.DeletionFlag
        mvarValor = CType(rec.mvarValor.Clone(), Object())
    End Sub
End Class
