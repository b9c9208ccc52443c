''' <summary>
''' Recognizes ZIP archives by their leading bytes and narrows a ZIP header to a concrete format
''' from its first entry. headerCheck tests two byte patterns held in fields. The first only marks
''' the record as ZIP and declines when the current record is already ZIP or OLE, while the second
''' fills in a plain zip at once. getFRDetails reads the local file header, taking the name length
''' at offset 26 and the name at 30, and for a mimetype entry its size at 18 and text at 38.
''' pos_in_mem backs it with a search of the whole buffer.
''' </summary>
Public Class zipSignature
    Implements ISignature

    Dim zip_header As Byte() = {&H50, &H4B, &H3, &H4}
    ''' <summary>
    ''' Its last four bytes repeat zip_header but its first four differ, so a buffer starting with
    ''' this pattern fails the first test and is taken only by headerCheck's second branch.
    ''' </summary>
    Dim zip_header2 As Byte() = {&H50, &H4B, &H30, &H30, &H50, &H4B, &H3, &H4}

    Private enablebd As Boolean = True

    Private file_extension As String

    Public Sub New()
    End Sub

    Public ReadOnly Property description() As String Implements ISignature.description
        Get
            Return "Zip 压缩文件"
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
    ''' file_recovery is only read, to decide whether to decline; output goes to file_recovery_new,
    ''' which every False path leaves untouched.
    ''' </summary>
    Function headerCheck(ByVal Buffer As Byte(), ByVal safe_header_only As Short, ByRef file_recovery As clsFileRecovery, ByRef file_recovery_new As clsFileRecovery) As Boolean Implements ISignature.headerCheck
        If memcmp(Buffer, zip_header) Then

            ' if the type was erroneously categorized to OLE, bail out and do it the normal way
            If file_recovery.file_type = "OLE" Then
                Return False
            End If

            ' Don't try and save over the same file recovery info again
            If file_recovery.file_type <> "" And file_recovery.file_type = "ZIP" Then
                Return False
            End If

            ' Only file_type is set here; extension, description and category for this pattern are
            ' chosen by getFRDetails.
            file_recovery_new.file_type = "ZIP"

            ' File recovered is zip file, now we have to figure out what type of zip file
            Return True
        ElseIf memcmp(Buffer, zip_header2) Then
            file_recovery_new.extension = "zip"
            file_recovery_new.description = "Zip 压缩文件"
            file_recovery_new.catNd = "miscNode"
            file_recovery_new.file_type = "ZIP"
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Every branch sets file_type to ZIP plus extension, description and category; only the docx,
    ''' xlsx, pptx and plain zip outcomes set fileIcon.
    ''' </summary>
    Public Shared Sub getFRDetails(ByVal Buffer As Byte(), ByRef file_recovery_new As clsFileRecovery)
        Dim mimetype_len As Long
        Dim slen As Integer
        file_recovery_new.min_filesize = 21

        ' Bytes 26–27 hold the first entry's name length; comparing it with the needle's length
        ' stops a longer name that merely starts with the needle, such as "mimetypeX" (9), from
        ' matching.
        slen = CInt(le(Buffer, 26, 27))
        If slen = 8 And memcmp(Buffer, "mimetype", 30) Then ' distinguish between new and old style open office files 
            ' Some type of open office file
            mimetype_len = le(Buffer, 18, 21)
            ' Each test pairs the exact length with the text: "application/vnd.sun.xml.calc" is 28
            ' characters, shared with draw, so the text tells those two apart.
            If mimetype_len = 28 And memcmp(Buffer, "application/vnd.sun.xml.calc", 38) Then
                file_recovery_new.extension = "sxc"
                file_recovery_new.description = "OpenOffice Calc 文件"
                file_recovery_new.catNd = "officeNode"
                file_recovery_new.file_type = "ZIP"
            ElseIf mimetype_len = 28 And memcmp(Buffer, "application/vnd.sun.xml.draw", 38) Then
                file_recovery_new.extension = "sxd"
                file_recovery_new.description = "OpenOffice Draw 文件"
                file_recovery_new.catNd = "officeNode"
                file_recovery_new.file_type = "ZIP"
            ElseIf mimetype_len = 31 And memcmp(Buffer, "application/vnd.sun.xml.impress", 38) Then
                file_recovery_new.extension = "sxi"
                file_recovery_new.description = "OpenOffice Impress 文件"
                file_recovery_new.catNd = "officeNode"
                file_recovery_new.file_type = "ZIP"
            ElseIf mimetype_len = 30 And memcmp(Buffer, "application/vnd.sun.xml.writer", 38) Then
                file_recovery_new.extension = "sxw"
                file_recovery_new.description = "OpenOffice Writer 文件"
                file_recovery_new.catNd = "officeNode"
                file_recovery_new.file_type = "ZIP"
            ElseIf mimetype_len = 39 And memcmp(Buffer, "application/vnd.oasis.opendocument.text", 38) Then
                file_recovery_new.extension = "odt"
                file_recovery_new.description = "OpenOffice Text 文件"
                file_recovery_new.catNd = "officeNode"
                file_recovery_new.file_type = "ZIP"
            ElseIf mimetype_len = 43 And memcmp(Buffer, "application/vnd.oasis.opendocument.graphics", 38) Then
                file_recovery_new.extension = "odg"
                file_recovery_new.description = "OpenOffice Graphics 文件"
                file_recovery_new.catNd = "officeNode"
                file_recovery_new.file_type = "ZIP"
            ElseIf mimetype_len = 46 And memcmp(Buffer, "application/vnd.oasis.opendocument.spreadsheet", 38) Then
                file_recovery_new.extension = "ods"
                file_recovery_new.description = "OpenOffice Spreadsheet 文件"
                file_recovery_new.catNd = "officeNode"
                file_recovery_new.file_type = "ZIP"
            ElseIf mimetype_len = 47 And memcmp(Buffer, "application/vnd.oasis.opendocument.presentation", 38) Then
                file_recovery_new.extension = "odp"
                file_recovery_new.description = "OpenOffice Presentation 文件"
                file_recovery_new.catNd = "officeNode"
                file_recovery_new.file_type = "ZIP"
            Else ' if it is none of thes types, let's just assume it is an open office file
                ' A longer type such as application/vnd.oasis.opendocument.text-template (48
                ' characters) matches no length above and ends here as sxw.
                file_recovery_new.extension = "sxw"
                file_recovery_new.description = "OpenOffice Writer 文件"
                file_recovery_new.catNd = "officeNode"
                file_recovery_new.file_type = "ZIP"
            End If
        ElseIf slen = 19 And memcmp(Buffer, "[Content_Types].xml", 30) Then
            ' slen 19 is the length of "[Content_Types].xml". pos_in_mem scans the whole buffer,
            ' and the first folder name tested that appears wins, so a buffer holding both "word/"
            ' and "xl/" becomes docx; one holding none also becomes docx.
            If pos_in_mem(Buffer, "word/") Then
                file_recovery_new.extension = "docx"
                file_recovery_new.description = "MS Word 文件"
                file_recovery_new.catNd = "officeNode"
                file_recovery_new.fileIcon = "officeIco"
                file_recovery_new.file_type = "ZIP"
            ElseIf pos_in_mem(Buffer, "xl/") Then
                file_recovery_new.extension = "xlsx"
                file_recovery_new.description = "MS Excel 文件"
                file_recovery_new.catNd = "officeNode"
                file_recovery_new.fileIcon = "officeIco"
                file_recovery_new.file_type = "ZIP"
            ElseIf pos_in_mem(Buffer, "ppt/") Then
                file_recovery_new.extension = "pptx"
                file_recovery_new.description = "MS Powerpoint 文件"
                file_recovery_new.catNd = "officeNode"
                file_recovery_new.fileIcon = "officeIco"
                file_recovery_new.file_type = "ZIP"
            Else
                file_recovery_new.extension = "docx"
                file_recovery_new.description = "MS Word 文件"
                file_recovery_new.catNd = "officeNode"
                file_recovery_new.fileIcon = "officeIco"
                file_recovery_new.file_type = "ZIP"
            End If
        ElseIf slen = 8 And memcmp(Buffer, "Song.xml", 30) Then
            ' Song.xml is also 8 characters, so an 8-character name that failed the mimetype test
            ' is compared here.
            file_recovery_new.extension = "xrns"
            file_recovery_new.description = "Renoise 音乐文件"
            file_recovery_new.catNd = "musicNode"
            file_recovery_new.file_type = "ZIP"
        ElseIf slen = 4 And memcmp(Buffer, "Home", 30) Then
            file_recovery_new.extension = "sh3d"
            file_recovery_new.description = "Sweet Home 3D Design 文件"
            file_recovery_new.catNd = "miscNode"
            file_recovery_new.file_type = "ZIP"
        Else
            ' Any other first entry ends here as plain zip, including a name whose length differs
            ' from its needle.
            file_recovery_new.extension = "zip"
            file_recovery_new.description = "Zip 压缩文件"
            file_recovery_new.catNd = "miscNode"
            file_recovery_new.fileIcon = "miscIco"
            file_recovery_new.file_type = "ZIP"
        End If
    End Sub

    ''' <summary>
    ''' Returns the index just past the first match, or 0 for none; a match at 0 still returns
    ''' needle.Length, so every match is nonzero and callers test the result as a flag, e.g. "xl/"
    ''' found at 100 returns 103.
    ''' </summary>
    Private Shared Function pos_in_mem(ByVal buffer() As Byte, ByVal needle As String) As Integer
        Dim i As Integer
        For i = 0 To UBound(buffer)
            If memcmp(buffer, needle, CShort(i)) Then
                Return i + needle.Length
            End If
        Next i
        Return 0
    End Function

    Public ReadOnly Property max_filesize() As Long Implements ISignature.max_filesize
        Get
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
