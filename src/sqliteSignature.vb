''' <summary>
''' Detects a SQLite database by matching a fixed fifteen-byte signature at the start of a buffer.
''' On a match it fills the new recovery record with a size computed from header fields, plus fixed
''' extension, description, type, icon and category values. The remaining members are properties the
''' ISignature interface requires: a settable enable flag and extension, a 52,428,800-byte size cap,
''' a minimum header distance of 0, and recover returning True.
''' </summary>
Public Class sqliteSignature
    Implements ISignature
    Dim pdf_header As Byte() = {&H25, &H50, &H44, &H46, &H2D, &H31}

    ''' <summary>
    ''' Starts as True, so the signature stays enabled until enable_by_default is set to False.
    ''' </summary>
    Private enablebd As Boolean = True

    Private file_extension As String

    Public Sub New()

    End Sub

    Public ReadOnly Property description() As String Implements ISignature.description
        Get
            Return "sqlite 数据文件"
        End Get
    End Property
    Public Property enable_by_default() As Boolean Implements ISignature.enable_by_default
        Set(ByVal value As Boolean)
            enablebd = value
        End Set
        Get
            Return enablebd
        End Get
    End Property
    Public Property extension() As String Implements ISignature.extension
        Set(ByVal value As String)
            file_extension = value
        End Set
        Get
            Return file_extension
        End Get
    End Property

    ''' <summary>
    ''' Only file_recovery_new is written, and safe_header_only and file_recovery play no part in
    ''' the check. On a mismatch nothing is changed and False is returned.
    ''' </summary>
    Function headerCheck(ByVal Buffer As Byte(), ByVal safe_header_only As Short, ByRef file_recovery As clsFileRecovery, ByRef file_recovery_new As clsFileRecovery) As Boolean Implements ISignature.headerCheck
        ' Fifteen-byte signature that must appear at offset 0 of the buffer.
        Dim SQLITE_FF_HEADER As Byte() = New Byte(14) {&H53, &H51, &H4C, &H69, _
                        &H74, &H65, &H20, &H66, _
                        &H6F, &H72, &H6D, &H61, _
                        &H74, &H20, &H33}
        Dim pagesize As Integer
        ' numpage is a Long, so the product below is a Long: 40000 pages of 65536 bytes gives
        ' 2,621,440,000, which an Integer could not hold.
        Dim numpage As Long

        If memcmp(Buffer, SQLITE_FF_HEADER, 0) Then
            ' Page size comes from bytes 16–17. Two bytes cannot hold 65536, so the value 1 stands
            ' for it.
            pagesize = CInt(evaluateBytes(Buffer, 16, 17))
            If pagesize = 1 Then pagesize = 65536
            ' Bytes 28 to 31 give the page count.
            numpage = evaluateBytes(Buffer, 28, 31)
            ' The size is the page count times the page size, e.g. 25 pages of 4096 bytes gives
            ' 102400 bytes.
            file_recovery_new.calculated_file_size = (numpage * pagesize)
            file_recovery_new.extension = "sqlite"
            file_recovery_new.description = "sqlite 数据库文件"
            file_recovery_new.file_type = "SQLITE"
            file_recovery_new.fileIcon = "miscIco"
            file_recovery_new.catNd = "miscNode"
            Return True
        End If
        Return False
    End Function

    Public ReadOnly Property max_filesize() As Long Implements ISignature.max_filesize
        Get
            ' 50 << 20 = 52,428,800 bytes.
            Return 50 << 20  ' 50MB max
        End Get
    End Property

    Public ReadOnly Property min_header_distance() As Short Implements ISignature.min_header_distance
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property recover() As Boolean Implements ISignature.recover
        Get
            Return True
        End Get
    End Property
End Class
