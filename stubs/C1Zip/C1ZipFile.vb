' Stand-in for ComponentOne's C1.C1Zip, which no package registry serves: a small working
' replacement over System.IO.Compression with only the members that AutoUpdate calls.
Namespace C1.C1Zip
    Public Class C1ZipFile
        Public ReadOnly Entries As New C1ZipEntryCollection

        ' Writes a new, empty archive.
        Public Sub Create(fileName As String)
            ZipFile.Open(fileName, ZipArchiveMode.Create).Dispose()
            Entries.FileName = fileName
        End Sub

        Public Sub Open(fileName As String)
            Entries.FileName = fileName
        End Sub
    End Class

    Public Class C1ZipEntryCollection
        Friend FileName As String

        ' Writes the file into the archive on the spot, under its own name, so the archive is
        ' complete without a Close.
        Public Sub Add(file As String)
            Using archive = ZipFile.Open(FileName, ZipArchiveMode.Update)
                archive.CreateEntryFromFile(file, file.Substring(file.LastIndexOfAny("\/".ToCharArray()) + 1))
            End Using
        End Sub

        ' Extracts every entry under the folder, replacing the files that are there.
        Public Sub ExtractFolder(folder As String)
            Using archive = ZipFile.OpenRead(FileName)
                For Each entry In archive.Entries
                    Dim target = Path.Combine(folder, entry.FullName)
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    If entry.Name <> "" Then entry.ExtractToFile(target, True)
                Next
            End Using
        End Sub
    End Class
End Namespace
