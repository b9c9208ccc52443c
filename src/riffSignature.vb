''' <summary>
''' Recognizes RIFF and RIFX containers from a header buffer and labels the new recovery record with
''' type, extension, description, category and expected size. headerCheck needs the RIFF tag at
''' offset 0 and screens the four-character form type at offset 8. It then tests known forms in a
''' fixed order and returns at the first match. A form that passes the screen but matches none is
''' recorded as AVI, and RIFX is accepted for one form only. The other members are constants and two
''' settings kept in private fields.
''' </summary>
Public Class riffSignature
    Implements ISignature
    Private enablebd As Boolean = True

    Private file_extension As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Bytes 8–11 are indexed directly, so a buffer shorter than 12 bytes that starts with RIFF
    ''' raises IndexOutOfRangeException. Every False path returns before file_recovery_new is
    ''' written.
    ''' </summary>
    Function headerCheck(ByVal Buffer As Byte(), ByVal safe_header_only As Short, ByRef file_recovery As clsFileRecovery, ByRef file_recovery_new As clsFileRecovery) As Boolean Implements ISignature.headerCheck
        ' Once the form type passes the screen, this branch always returns True, because the last
        ' test falls back to AVI instead of rejecting.
        If memcmp(Buffer, "RIFF", 0) Then

            ' make sure the 4-cc is allowed for RIFF
            If Not (Buffer(8) >= &H41 And Buffer(8) <= &H5A _
                And Buffer(9) >= &H41 And Buffer(9) <= &H5A _
                And Buffer(10) >= &H41 And Buffer(10) <= &H5A _
                And (Buffer(11) >= &H41 And Buffer(11) <= &H5A Or Buffer(11) = &H20 _
                Or Buffer(11) >= 48 And Buffer(11) <= 57)) And Not memcmp(Buffer, "cdr6", 8) Then
                ' Bytes 8–10 must be upper-case A–Z. Byte 11 may also be a space or a digit 0–9
                ' (48–57), so "AVI " passes, and so does the lower-case "cdr6" of CorelDraw 6.
                ' Anything else is rejected before any form is compared.
                Return False
            End If
            ' The size read from bytes 4–7 is stored as is. The Cubase test before the +8 step below
            ' replaces it.
            file_recovery_new.calculated_file_size = le(Buffer, 4, 7)
            ' Every accepted RIFF form keeps this file_type; the branches below differ only in the
            ' other fields they set.
            file_recovery_new.file_type = "RIFF"
            ' Set the file type information
            If memcmp(Buffer, "NUND", 8) Then
                file_recovery_new.extension = "cpr"
                file_recovery_new.description = "Cubase 项目文件"
                file_recovery_new.catNd = "miscNode"
                ' Cubase projects add 12 and return before the shared +8 step: a value of 1,000 at
                ' bytes 4–7 is recorded as 1,012.
                file_recovery_new.calculated_file_size = evaluateBytes(Buffer, 4, 7) + 12
                Return True
            End If

            ' RIFF's size field excludes the tag and the size field itself, 8 bytes in all, so a
            ' value of 1,000 gives 1,008.
            file_recovery_new.calculated_file_size = file_recovery_new.calculated_file_size + 8
            If memcmp(Buffer, "ACON", 8) Then
                file_recovery_new.extension = "ani"
                file_recovery_new.description = "Ani 文件"
                file_recovery_new.catNd = "videoNode"
                Return True
            End If

            If memcmp(Buffer, "AVI ", 8) Then
                file_recovery_new.extension = "avi"
                file_recovery_new.description = "Avi 文件"
                file_recovery_new.catNd = "videoNode"
                Return True
            End If

            If memcmp(Buffer, "CDDA", 8) Then
                file_recovery_new.extension = "cda"
                file_recovery_new.description = "cda 文件"
                file_recovery_new.catNd = "miscNode"
                Return True
            End If

            ' The three-letter needle leaves byte 11 open, so any screened form starting with CDR,
            ' such as CDR9 or "CDR ", is recorded as cdr.
            If memcmp(Buffer, "CDR", 8) Or memcmp(Buffer, "cdr6", 8) Then
                file_recovery_new.extension = "cdr"
                file_recovery_new.description = "Coredraw 文件"
                file_recovery_new.catNd = "pictureNode"
                Return True
            End If

            If memcmp(Buffer, "RMP3", 8) Or memcmp(Buffer, "WAVE", 8) Then
                file_recovery_new.extension = "wav"
                file_recovery_new.description = "Wave 文件"
                file_recovery_new.catNd = "musicNode"
                Return True
            End If

            If memcmp(Buffer, "RMID", 8) Then
                file_recovery_new.extension = "mid"
                file_recovery_new.description = "MIDI 文件"
                file_recovery_new.catNd = "musicNode"
                Return True
            End If

            ' This really IS an IDF File
            ' This needle is 8 bytes long, so it compares offsets 8–15, not just the form type.
            If memcmp(Buffer, "IDF LIST", 8) Then
                file_recovery_new.extension = "idf"
                file_recovery_new.description = "idf 文件"
                file_recovery_new.catNd = "miscNode"
                Return True
            End If

            If memcmp(Buffer, "AGNX", 8) Then
                file_recovery_new.extension = "agn"
                file_recovery_new.description = "agn 文件"
                file_recovery_new.catNd = "miscNode"
                Return True
            End If

            If memcmp(Buffer, "MDLX", 8) Then
                file_recovery_new.extension = "mdl"
                file_recovery_new.description = "mdl 文件"
                file_recovery_new.catNd = "miscNode"
                Return True
            End If

            ' This really IS a QCP File
            If memcmp(Buffer, "QLCM", 8) Then
                file_recovery_new.extension = "qcp"
                file_recovery_new.description = "QCP 文件"
                file_recovery_new.catNd = "miscNode"
                Return True
            Else ' otherwise, we don't know what this is, but it is probably generic avi.
                file_recovery_new.extension = "avi"
                file_recovery_new.description = "Avi 文件"
                file_recovery_new.fileIcon = "videoIco"
                file_recovery_new.catNd = "videoNode"
                Return True
            End If

        ElseIf memcmp(Buffer, "RIFX", 0) Then
            ' RIFX is the big-endian form of RIFF; only the Egg! form is accepted and file_type is
            ' still recorded as RIFF, while any other RIFX form returns False.
            If memcmp(Buffer, "Egg!", 8) Then
                file_recovery_new.calculated_file_size = evaluateBytes(Buffer, 4, 7) + 8
                file_recovery_new.file_type = "RIFF"
                file_recovery_new.extension = "aep"
                file_recovery_new.catNd = "miscNode"
                file_recovery_new.description = "AE 文件"
                Return True
            End If
            Return False
        End If
        Return False
    End Function

    Public ReadOnly Property max_filesize() As Long Implements ISignature.max_filesize
        Get
            ' 50 << 20 is 50 × 1,048,576 = 52,428,800 bytes.
            Return 50 << 20  ' 50MB max riff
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

    Public ReadOnly Property description() As String Implements ISignature.description
        Get
            Return "RIFF 文件"
        End Get
    End Property

    ''' <summary>
    ''' Backed by enablebd, which starts True until set.
    ''' </summary>
    Public Property enable_by_default() As Boolean Implements ISignature.enable_by_default
        Set(ByVal value As Boolean)
            enablebd = value
        End Set
        Get
            Return enablebd
        End Get
    End Property

    ''' <summary>
    ''' Kept in file_extension, apart from the per-file extension headerCheck writes into
    ''' file_recovery_new.
    ''' </summary>
    Public Property extension() As String Implements ISignature.extension
        Set(ByVal value As String)
            file_extension = value
        End Set
        Get
            Return file_extension
        End Get
    End Property
End Class
