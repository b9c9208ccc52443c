Public Class SignatureTests
    ' Writes the ASCII text into the block at offset, as it stands in a file.
    Private Shared Sub put(ByVal Buffer As Byte(), ByVal offset As Integer, ByVal text As String)
        System.Text.Encoding.ASCII.GetBytes(text).CopyTo(Buffer, offset)
    End Sub

    ' A RIFF or RIFX header with the form at offset 8 and the size field at 4–7.
    Private Shared Function riff(ByVal id As String, ByVal form As String, ByVal size As Byte()) As Byte()
        Dim Buffer(4095) As Byte
        put(Buffer, 0, id)
        size.CopyTo(Buffer, 4)
        put(Buffer, 8, form)
        Return Buffer
    End Function

    ' A ZIP local file header whose first entry has the given name.
    Private Shared Function zip(ByVal name As String) As Byte()
        Dim Buffer(4095) As Byte
        put(Buffer, 0, "PK" & Chr(3) & Chr(4))
        Buffer(26) = CByte(name.Length)
        put(Buffer, 30, name)
        Return Buffer
    End Function

    <Fact>
    Public Sub riffWaveGivesWavWithSizePlus8()
        Dim found As New clsFileRecovery()
        ' size field 1000, little-endian
        Assert.True(New riffSignature().headerCheck(riff("RIFF", "WAVE", {&HE8, &H3, 0, 0}), 0, New clsFileRecovery(), found))
        Assert.Equal("wav", found.extension)
        Assert.Equal("Wave 文件", found.description)
        Assert.Equal("musicNode", found.catNd)
        Assert.Equal(1008L, found.calculated_file_size)
    End Sub

    <Theory>
    <InlineData("RIFF", "wave")>
    <InlineData("RIFF", "AVI-")>
    <InlineData("RIFX", "WAVE")>
    Public Sub riffRejectsFormsOutsideTheRules(ByVal id As String, ByVal form As String)
        Assert.False(New riffSignature().headerCheck(riff(id, form, {0, 0, 3, &HE8}), 0, New clsFileRecovery(), New clsFileRecovery()))
    End Sub

    ' The size field is 1000, big-endian for RIFX and Cubase, little-endian for the rest.
    <Theory>
    <InlineData("RIFX", "Egg!", New Byte() {0, 0, 3, &HE8}, "aep", 1008L)>
    <InlineData("RIFF", "NUND", New Byte() {0, 0, 3, &HE8}, "cpr", 1012L)>
    <InlineData("RIFF", "ACON", New Byte() {&HE8, 3, 0, 0}, "ani", 1008L)>
    <InlineData("RIFF", "ZZZZ", New Byte() {&HE8, 3, 0, 0}, "avi", 1008L)>
    Public Sub riffFormsChooseTypeAndSize(ByVal id As String, ByVal form As String, ByVal sizeField As Byte(), ByVal ext As String, ByVal size As Long)
        Dim found As New clsFileRecovery()
        Assert.True(New riffSignature().headerCheck(riff(id, form, sizeField), 0, New clsFileRecovery(), found))
        Assert.Equal(ext, found.extension)
        Assert.Equal(size, found.calculated_file_size)
    End Sub

    ' The last case is a 4 GB database: 1048576 pages of 4096 bytes.
    <Theory>
    <InlineData(&H10, 0, New Byte() {0, 0, 0, 25}, 102400L)>
    <InlineData(0, 1, New Byte() {0, 0, 0, 2}, 131072L)>
    <InlineData(&H10, 0, New Byte() {0, &H10, 0, 0}, 4294967296L)>
    Public Sub sqliteSizeIsPagesTimesPageSize(ByVal pagesize16 As Byte, ByVal pagesize17 As Byte, ByVal pages As Byte(), ByVal size As Long)
        Dim Buffer(4095) As Byte
        put(Buffer, 0, "SQLite format 3" & Chr(0))
        ' page size big-endian at 16–17: 0x1000 is 4096, 0x0001 stands for 65536
        Buffer(16) = pagesize16
        Buffer(17) = pagesize17
        ' page count big-endian at 28–31
        pages.CopyTo(Buffer, 28)
        Dim found As New clsFileRecovery()
        Assert.True(New sqliteSignature().headerCheck(Buffer, 0, New clsFileRecovery(), found))
        Assert.Equal("sqlite", found.extension)
        Assert.Equal(size, found.calculated_file_size)
    End Sub

    <Fact>
    Public Sub zipHeaderIsClaimedWithoutExtension()
        Dim found As New clsFileRecovery()
        Assert.True(New zipSignature().headerCheck(zip("a.txt"), 0, New clsFileRecovery(), found))
        Assert.Equal("ZIP", found.file_type)
        Assert.Null(found.extension)
    End Sub

    <Theory>
    <InlineData("OLE")>
    <InlineData("ZIP")>
    Public Sub zipHeaderIsNotClaimedAfterOleOrZip(ByVal previous As String)
        Dim file_recovery As New clsFileRecovery()
        file_recovery.file_type = previous
        Dim found As New clsFileRecovery()
        Assert.False(New zipSignature().headerCheck(zip("a.txt"), 0, file_recovery, found))
        Assert.Null(found.file_type)
    End Sub

    <Fact>
    Public Sub zipSpannedHeaderGivesZipAtOnce()
        Dim Buffer(4095) As Byte
        put(Buffer, 0, "PK00PK" & Chr(3) & Chr(4))
        Dim found As New clsFileRecovery()
        Assert.True(New zipSignature().headerCheck(Buffer, 0, New clsFileRecovery(), found))
        Assert.Equal("zip", found.extension)
    End Sub

    <Fact>
    Public Sub mimetypeEntryGivesOpenDocumentType()
        Dim Buffer As Byte() = zip("mimetype")
        ' stored entry: the compressed size at 18–21 is the mimetype's length, 39
        Buffer(18) = 39
        put(Buffer, 38, "application/vnd.oasis.opendocument.text")
        Dim found As New clsFileRecovery()
        zipSignature.getFRDetails(Buffer, found)
        Assert.Equal("odt", found.extension)
        ' a ZIP64 entry leaves 0xFFFFFFFF at 18–21, which fits no known length: the Writer fallback
        System.Array.Fill(Buffer, CByte(&HFF), 18, 4)
        zipSignature.getFRDetails(Buffer, found)
        Assert.Equal("sxw", found.extension)
    End Sub

    <Theory>
    <InlineData("xl/", "xlsx")>
    <InlineData("word/ xl/", "docx")>
    <InlineData("", "docx")>
    Public Sub contentTypesArchiveGivesOfficeType(ByVal folders As String, ByVal ext As String)
        Dim Buffer As Byte() = zip("[Content_Types].xml")
        put(Buffer, 100, folders)
        Dim found As New clsFileRecovery()
        zipSignature.getFRDetails(Buffer, found)
        Assert.Equal(ext, found.extension)
    End Sub
End Class
