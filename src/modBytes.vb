''' <summary>
''' Byte helpers the signatures use to read the block at hand.
''' </summary>
Public Module modBytes
    ''' <summary>
    ''' True when the needle's bytes stand in buffer at offset; False when they would run past its end.
    ''' </summary>
    Public Function memcmp(ByVal buffer As Byte(), ByVal needle As Byte(), Optional ByVal offset As Short = 0) As Boolean
        If offset + needle.Length > buffer.Length Then Return False
        For i As Integer = 0 To needle.Length - 1
            If buffer(offset + i) <> needle(i) Then Return False
        Next i
        Return True
    End Function

    Public Function memcmp(ByVal buffer As Byte(), ByVal needle As String, Optional ByVal offset As Short = 0) As Boolean
        Return memcmp(buffer, System.Text.Encoding.ASCII.GetBytes(needle), offset)
    End Function

    ''' <summary>
    ''' The unsigned little-endian number in bytes first to last, inclusive.
    ''' </summary>
    Public Function le(ByVal buffer As Byte(), ByVal first As Integer, ByVal last As Integer) As Long
        Dim value As Long = 0
        For i As Integer = last To first Step -1
            value = value * 256 + buffer(i)
        Next i
        Return value
    End Function

    ''' <summary>
    ''' The unsigned big-endian number in bytes first to last, inclusive.
    ''' </summary>
    Public Function evaluateBytes(ByVal buffer As Byte(), ByVal first As Integer, ByVal last As Integer) As Long
        Dim value As Long = 0
        For i As Integer = first To last
            value = value * 256 + buffer(i)
        Next i
        Return value
    End Function
End Module
