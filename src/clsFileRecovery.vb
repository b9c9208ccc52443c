''' <summary>
''' The result a signature fills in headerCheck (file_recovery_new) and reads back as the previous
''' result (file_recovery). A new instance is the empty result.
''' </summary>
Public Class clsFileRecovery
    Public calculated_file_size As Long
    Public min_filesize As Long

    Public file_type As String
    Public extension As String
    Public description As String
    Public catNd As String
    Public fileIcon As String
End Class
