''' <summary>
''' Exercises the shared FileIO helpers against real files under Root, and each test works in its
''' own subfolder. Most helpers report failure through a Boolean result plus a ByRef error string.
''' The tests check that this string stays empty on success and carries the path or the system
''' message on failure. Other tests cover version comparison, dated log roll-over and separator
''' trimming. They also cover the share call, which fails here with NotImplementedException.
''' </summary>
Public Class FileIOTests

    ''' <summary>
    ''' Creates the folder if needed and returns its path.
    ''' </summary>
    Private Shared Function NewDir(name As String) As String
        Dim d As String = Path.Combine(Root, name)
        Directory.CreateDirectory(d)
        Return d
    End Function

    <Fact>
    Public Sub F1_FileIO()
        Dim d As String = Path.Combine(Root, "f1"), subDir As String = Path.Combine(d, "sub")
        Dim f As String = Path.Combine(subDir, "a.txt"), c As String = Path.Combine(d, "b.txt")
        Dim err As String = "", text As String = Nothing, pc As String = Nothing
        Assert.True(FileIO.GetComputerName(pc))
        Assert.Equal(Net.Dns.GetHostName(), pc)
        Assert.True(FileIO.CreateDirectory(subDir, err))
        ' These use And rather than AndAlso, so every predicate runs even when an earlier one is
        ' False.
        Assert.True(FileIO.FolderExists(subDir) And Not FileIO.FileExists(subDir) And FileIO.FileOrFolderExists(subDir))
        Dim lines As String = "one" & vbCrLf & "two" & vbLf
        Assert.True(FileIO.WriteFileText(f, lines, err))
        ' A second write appends instead of replacing, because the read-back holds both texts.
        Assert.True(FileIO.WriteFileText(f, "three", err))
        Assert.True(FileIO.GetFileText(f, text, err))
        Assert.Equal(lines & "three", text)
        Assert.True(FileIO.FileExists(f) And FileIO.FileOrFolderExists(f) And Not FileIO.FolderExists(f))
        ' 14 bytes: one (3) + CRLF (2) + two (3) + LF (1) + three (5). Line endings are kept
        ' exactly as written.
        Assert.Equal(14L, FileIO.GetFileLen(f))
        Assert.InRange(FileIO.GetFileModified(f), Now.AddMinutes(-1), Now)
        Assert.Equal("txt", FileIO.GetFileExtension(f))
        Assert.Equal(".txt", FileIO.GetFileExtensionWithPeriod(f))
        Assert.Equal("", FileIO.GetFileExtension(subDir))
        ' A trailing separator is ignored, which gives the last folder name.
        Assert.Equal("sub", FileIO.GetDirectoryNameOnly(subDir & Path.DirectorySeparatorChar))
        Assert.True(FileIO.CopyFile(f, c, err))
        Assert.Equal(14L, FileIO.GetFileLen(c))
        ' Cuts the existing copy down to zero bytes.
        Assert.True(FileIO.CreateFileSafe(c))
        Assert.Equal(0L, FileIO.GetFileLen(c))
        File.SetAttributes(f, FileAttributes.ReadOnly)
        ' Clears the read-only flag on files in subfolders too, since f lies in sub.
        FileIO.ClearDirReadOnly(d)
        Assert.False(File.GetAttributes(f).HasFlag(FileAttributes.ReadOnly))
        File.SetAttributes(c, FileAttributes.ReadOnly)
        FileIO.ClearFileReadOnly(c)
        Assert.False(File.GetAttributes(c).HasFlag(FileAttributes.ReadOnly))
        Assert.True(FileIO.DeleteFile(c, err))
        Assert.False(FileIO.FileExists(c))
        File.WriteAllText(c, "x")
        ' Deletes files recursively but keeps the folders: sub survives while a.txt and b.txt are
        ' removed.
        Assert.True(FileIO.DeleteDirectoryFiles(d, err))
        Assert.True(FileIO.FolderExists(subDir) And Not FileIO.FileExists(f) And Not FileIO.FileExists(c))
        Assert.True(FileIO.DeleteDirectory(d, err))
        Assert.False(FileIO.FolderExists(d))
        Assert.Equal("", err)
    End Sub

    <Fact>
    Public Sub F1_Versions()
        ' Missing parts count as 0, and parts compare as numbers, so 1.10 ranks above 1.9.
        Assert.Equal(0S, FileIO.CompareVersionString("1.2", "1.2.0"))
        Assert.Equal(-1S, FileIO.CompareVersionString("1.2", "1.2.1"))
        Assert.Equal(1S, FileIO.CompareVersionString("1.10", "1.9"))
        ' An empty part counts as 0.
        Assert.Equal(0S, FileIO.CompareVersionString("1..3", "1.0.3"))
        Assert.Equal(-1S, FileIO.CompareVersionString("10", "9a"))
        ' Nothing equals an empty string, but an empty string ranks below 0.
        Assert.Equal(0S, FileIO.CompareVersionString(Nothing, ""))
        Assert.Equal(-1S, FileIO.CompareVersionString("", "0"))
        Assert.Equal(1S, FileIO.CompareVersionString("0", Nothing))
        Dim d As String = NewDir("f1v"), dll As String = GetType(FileIOTests).Assembly.Location
        Dim old As String = Path.Combine(d, "old.txt"), fresh As String = Path.Combine(d, "new.txt"), err As String = ""
        File.WriteAllText(old, "old")
        File.SetLastWriteTime(old, New Date(2000, 1, 1))
        File.WriteAllText(fresh, "new")
        ' Only the test assembly carries a version, so plain text files give an empty string.
        Assert.Equal("1.0.0.0", FileIO.GetFileVersion(dll))
        Assert.Equal("", FileIO.GetFileVersion(old))
        ' A file with a version beats one without. Between two files without versions, the later
        ' write time wins.
        Assert.True(FileIO.FileIsNewerVersion(New FileInfo(dll), New FileInfo(fresh)))
        Assert.True(FileIO.FileIsNewerVersion(New FileInfo(fresh), New FileInfo(old)))
        Assert.False(FileIO.FileIsNewerVersion(New FileInfo(old), New FileInfo(dll)))
        Assert.True(FileIO.FileDateTimeIsNewer(New FileInfo(fresh), New FileInfo(old)))
        Assert.False(FileIO.FileDateTimeIsNewer(New FileInfo(old), New FileInfo(fresh)))
        ' With True, the copy happens only when the source is newer: old does not overwrite fresh,
        ' but fresh does overwrite old.
        Assert.True(FileIO.CopyFile(old, fresh, err, True))
        Assert.Equal("new", File.ReadAllText(fresh))
        Assert.True(FileIO.CopyFile(fresh, old, err, True))
        Assert.Equal("new", File.ReadAllText(old))
        Assert.Equal("", err)
    End Sub

    <Fact>
    Public Sub F1_RollOverFileWithDate()
        Dim d As String = NewDir("f1r"), log As String = Path.Combine(d, "app.log")
        ' There is nothing to roll over when the file is absent.
        FileIO.RollOverFileWithDate(log)
        Assert.Empty(Directory.GetFiles(d))
        File.WriteAllText(log, "1")
        FileIO.RollOverFileWithDate(log)
        Dim rolled As String = Path.GetFileName(Directory.GetFiles(d).Single())
        ' The file is renamed with a yyyyMMddHHmmss stamp put before the extension.
        Assert.Matches("^app_\d{14}\.log$", rolled)
        Assert.InRange(Date.ParseExact(rolled.Substring(4, 14), "yyyyMMddHHmmss", Nothing), Now.AddSeconds(-5), Now)
        ' Takes the current stamp and the next two seconds, so that the plain dated name is
        ' already in use.
        For i As Integer = 0 To 2
            File.WriteAllText(Path.Combine(d, "app_" & Now.AddSeconds(i).ToString("yyyyMMddHHmmss") & ".log"), "")
        Next
        File.WriteAllText(log, "2")
        FileIO.RollOverFileWithDate(log)
        Assert.False(File.Exists(log))
        ' When that name is taken, the roll-over uses a name containing dashes instead, and the
        ' original file is gone.
        Assert.Equal("2", File.ReadAllText(Directory.GetFiles(d, "app_*-*-*.log").Single()))
    End Sub

    <Fact>
    Public Sub F1_DirSep()
        Dim s As Char = Path.DirectorySeparatorChar
        ' Surrounding spaces are trimmed before a single separator is added.
        Assert.Equal("a" & s, FileIO.AddDirSep(" a "))
        Assert.Equal("a" & s, FileIO.AddDirSep("a" & s & " "))
        Assert.Equal("a", FileIO.RemoveDirSep(" a" & s & " "))
        ' Only one trailing separator is removed.
        Assert.Equal("a" & s, FileIO.RemoveDirSep("a" & s & s))
        Assert.Equal("a", FileIO.RemoveDirSep("a"))
    End Sub

    <Fact>
    Public Sub F1_ErrorPaths()
        Dim d As String = NewDir("f1e"), missing As String = Path.Combine(d, "missing.txt"), err As String = "", text As String = Nothing
        Assert.False(FileIO.GetFileText(missing, text, err))
        Assert.Contains(missing, err)
        Assert.False(FileIO.CopyFile(missing, Path.Combine(d, "b.txt"), err))
        Assert.EndsWith("The source file could not be found." & Environment.NewLine, err)
        ' Deleting a missing file counts as success, and the missing file's length reads 0.
        Assert.True(FileIO.DeleteFile(missing, err))
        Assert.Equal(0L, FileIO.GetFileLen(missing))
        File.WriteAllText(missing, "")
        ' A file standing in the way makes directory creation fail, and the message starts with
        ' the target path.
        Assert.False(FileIO.CreateDirectory(Path.Combine(missing, "sub"), err))
        Assert.StartsWith("Unable to create '" & Path.Combine(missing, "sub") & "'. ", err)
        ' Writing to a folder path fails, and the message names that folder.
        Assert.False(FileIO.WriteFileText(d, "x", err))
        Assert.Contains(d, err)
    End Sub

    <Fact>
    Public Sub F2_ShareDirectoryToEveryone()
        Dim ex As Exception = Nothing, msg As String = Nothing
        ' Both overloads fail the same way. One returns the exception and the other returns its
        ' Message.
        Assert.False(FileIO.ShareDirectoryToEveryone(Root, "CalTest", ex))
        Assert.IsType(Of NotImplementedException)(ex)
        Assert.False(FileIO.ShareDirectoryToEveryone(Root, "CalTest", msg))
        Assert.Equal(ex.Message, msg)
    End Sub

End Class
