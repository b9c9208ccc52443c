''' <summary>
''' Contract for a header recognizer: headerCheck inspects a buffer and fills the new recovery
''' record, while the properties carry a description, a size limit, settings and an extension.
''' </summary>
Public Interface ISignature
    ReadOnly Property description() As String
    ReadOnly Property min_header_distance() As Short
    ReadOnly Property max_filesize() As Long
    ReadOnly Property recover() As Boolean

    Property enable_by_default() As Boolean
    Property extension() As String
    Function headerCheck(ByVal Buffer As Byte(), ByVal safe_header_only As Short, ByRef file_recovery As clsFileRecovery, ByRef file_recovery_new As clsFileRecovery) As Boolean

End Interface
