''' <summary>
''' Plays the scanner's part: reads the first block of each file and runs the signatures over it.
''' Usage: dotnet run --project example -- FILE...
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim signatures As ISignature() = {New riffSignature(), New sqliteSignature(), New zipSignature()}

        For Each path As String In args
            Dim Buffer(4095) As Byte
            Using fs As New System.IO.FileStream(path, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                ' Files shorter than 4096 bytes don't throw here, and the unread tail of Buffer
                ' stays zero.
                fs.ReadAtLeast(Buffer, Buffer.Length, False)
            End Using

            Dim found As clsFileRecovery = Nothing
            For Each sig As ISignature In signatures
                If Not sig.enable_by_default Then Continue For
                Dim file_recovery_new As New clsFileRecovery()
                ' Each check gets a fresh, empty previous result, so the ZIP check's refusal after
                ' an OLE or ZIP result never applies here. The first signature to claim the block
                ' wins.
                If sig.headerCheck(Buffer, 0, New clsFileRecovery(), file_recovery_new) Then
                    found = file_recovery_new
                    Exit For
                End If
            Next sig

            If found Is Nothing Then
                Console.WriteLine("{0}: not recognised", path)
                Continue For
            End If
            ' A plain ZIP header is claimed with file_type "ZIP" but no extension. getFRDetails
            ' then fills in the extension from the block's entries.
            If found.file_type = "ZIP" And found.extension Is Nothing Then
                zipSignature.getFRDetails(Buffer, found)
            End If
            Console.WriteLine("{0}: {1}, {2}, {3}, {4} bytes", path, found.extension, found.description, found.catNd, found.calculated_file_size)
        Next path
    End Sub
End Module
