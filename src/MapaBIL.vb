Imports System.IO

''' <summary>
''' Mapa ESRI BIL de una banda de valores Single (32 bits, little-endian), fila por fila desde
''' arriba, con su encabezado de texto .hdr. Cada cambio se escribe de inmediato en el .bil.
''' </summary>
Public Class MapaBIL
    Private mvarBase As String
    Private fsBIL As FileStream
    Private mvarNCols As Integer
    Private mvarULX As Double
    Private mvarULY As Double
    Private mvarXDim As Double
    Private mvarYDim As Double

    ''' <summary>Crea (o vacía) Base.bil; el .hdr lo escribe LlenaHeaders.</summary>
    Public Sub OpenCreate(ByVal Base As String)
        mvarBase = Base
        fsBIL = New FileStream(Base & ".bil", FileMode.Create, FileAccess.ReadWrite)
    End Sub

    ''' <summary>
    ''' ULX y ULY son el centro de la celda superior izquierda. YDim puede venir negativa (Y
    ''' hacia abajo); el .hdr lleva los tamaños positivos, como los lee el formato EHdr.
    ''' </summary>
    Public Sub LlenaHeaders(ByVal ByteOrder As String, ByVal NRows As Integer, ByVal NCols As Integer, _
                            ByVal NBits As Integer, ByVal ULX As Double, ByVal ULY As Double, _
                            ByVal XDim As Double, ByVal YDim As Double)
        mvarNCols = NCols
        mvarULX = ULX
        mvarULY = ULY
        mvarXDim = Math.Abs(XDim)
        mvarYDim = Math.Abs(YDim)
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        File.WriteAllText(mvarBase & ".hdr", _
            "BYTEORDER " & ByteOrder & vbCrLf & "LAYOUT BIL" & vbCrLf & _
            "NROWS " & NRows & vbCrLf & "NCOLS " & NCols & vbCrLf & "NBANDS 1" & vbCrLf & _
            "NBITS " & NBits & vbCrLf & "PIXELTYPE FLOAT" & vbCrLf & _
            "ULXMAP " & ULX.ToString("R", ci) & vbCrLf & "ULYMAP " & ULY.ToString("R", ci) & vbCrLf & _
            "XDIM " & mvarXDim.ToString("R", ci) & vbCrLf & "YDIM " & mvarYDim.ToString("R", ci) & vbCrLf)
        ' Todas las celdas empiezan en 0.
        fsBIL.SetLength(CLng(NRows) * NCols * 4)
        fsBIL.Flush()
    End Sub

    ''' <summary>
    ''' Columna y renglón (base 1, renglón 1 arriba) de la celda que contiene a (X, Y): la de
    ''' centro más cercano, que es la que da Closest.
    ''' </summary>
    Public Function SacaIndices(ByVal X As Single, ByVal Y As Single, ByVal Metodo As TipoInterpolacion) As System.Drawing.Point
        Return New System.Drawing.Point(CInt(Math.Round((X - mvarULX) / mvarXDim)) + 1, _
                                        CInt(Math.Round((mvarULY - Y) / mvarYDim)) + 1)
    End Function

    Public Function GetPoint(ByVal Col As Integer, ByVal Row As Integer) As Single
        fsBIL.Position = PosicionCelda(Col, Row)
        Return New BinaryReader(fsBIL).ReadSingle()
    End Function

    Public Sub AddToPoint(ByVal Col As Integer, ByVal Row As Integer, ByVal Valor As Single)
        Dim nuevo As Single = GetPoint(Col, Row) + Valor
        fsBIL.Position = PosicionCelda(Col, Row)
        Dim bw As New BinaryWriter(fsBIL)
        bw.Write(nuevo)
        bw.Flush()
    End Sub

    Private Function PosicionCelda(ByVal Col As Integer, ByVal Row As Integer) As Long
        Return ((CLng(Row) - 1) * mvarNCols + Col - 1) * 4
    End Function
End Class
