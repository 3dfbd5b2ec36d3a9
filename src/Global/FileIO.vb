' Static helpers wrap common file-system, version and Windows-share operations so callers get a
' Boolean, an empty value or an error string instead of an exception. Most mutating methods follow
' one pattern: an existence check, an optional read-only flag clear, the System.IO call, then
' catch handlers that turn PathTooLong, UnauthorizedAccess, IO and other exceptions into an
' errorMessage passed ByRef. Delete and copy routines rely on ClearFileReadOnly or
' ClearDirReadOnly running first. CopyFile can defer to FileIsNewerVersion, which combines
' file-version and write-time comparison. Sharing goes through WMI and then adds an NTFS rule for
' the Everyone SID to the folder.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

Namespace Global

''' <summary>
''' wrapper for File and IO functions
''' </summary>
Friend NotInheritable Class FileIO

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, since every member is
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary> get simple pc name </summary>
    Public Shared Function GetComputerName(ByRef pcName As String) As Boolean
        ' The host name comes from the DNS resolver API; the method returns True whenever
        ' GetHostName returns, so the result carries no failure information.
        pcName = Dns.GetHostName()
        Return True
    End Function

    ''' <summary>test if a file exists</summary>
    Public Shared Function FileExists(ByVal path As String) As Boolean
        ' Any exception during the check is swallowed and reported as False, the same as a missing
        ' file.
        Try
            If System.IO.File.Exists(path) Then
                Return True
            End If
        Catch
        End Try
        Return False
    End Function

    ''' <summary>test if a folder exists</summary>
    Public Shared Function FolderExists(ByVal path As String) As Boolean
        Try
            If System.IO.Directory.Exists(path) Then
                Return True
            End If
        Catch
        End Try
        Return False
    End Function

    ''' <summary>test if a file or directory exists</summary>
    Public Shared Function FileOrFolderExists(ByVal path As String) As Boolean

        ' The file and folder checks sit in separate Try blocks so that an exception in the file
        ' check still lets the folder check run.
        Try
            If System.IO.File.Exists(path) Then
                Return True
            End If
        Catch
        End Try

        Try
            If System.IO.Directory.Exists(path) Then
                Return True
            End If
        Catch
        End Try

        Return False

    End Function

    ''' <summary>
    ''' compare two version strings formatted as 99999.9999.999.9999 or any other version format
    ''' </summary>
    ''' <param name="version1">the left version string to examine (1.2.0, 1.11.3.1, 2001.1.0)</param>
    ''' <param name="version2">the right version string to examine (1.2.0, 1.11.3.1, 2001.1.0)</param>
    ''' <returns>
    ''' 0  version Is Equal
    ''' 1  version1 is greater than version2
    ''' -1 version1 is less than version2
    ''' </returns>
    ''' <remarks>
    ''' Our stadard build version format is 99999.9999.999.9999
    ''' Major.Minor/Sub.Size/BuildPart
    ''' Actually format is irrelevant
    ''' </remarks>
    Public Shared Function CompareVersionString(ByVal version1 As String, ByVal version2 As String) As Short
        Dim version1Parts() As String
        Dim version2Parts() As String
        Dim versionParts1 As String
        Dim versionParts2 As String
        Dim versionValue1 As Integer
        Dim versionValue2 As Integer
        Dim index As Integer
        Dim maxCount As Integer

        ' Nothing and empty are treated alike and rank below any non-empty version, so ("", "1.0")
        ' gives -1 and (Nothing, "") gives 0.
        If String.IsNullOrEmpty(version1) And String.IsNullOrEmpty(version2) Then
            Return 0
        ElseIf String.IsNullOrEmpty(version1) And Not String.IsNullOrEmpty(version2) Then
            Return -1
        ElseIf Not String.IsNullOrEmpty(version1) And String.IsNullOrEmpty(version2) Then
            Return 1
        End If

        version1Parts = version1.Split(CChar("."))
        version2Parts = version2.Split(CChar("."))
        index = 0
        versionParts1 = ""
        versionParts2 = ""
        ' maxCount is the highest index of the longer array, so the loop visits every segment of
        ' both strings.
        maxCount = version1Parts.Length - 1
        If (version2Parts.Length - 1) > maxCount Then
            maxCount = version2Parts.Length - 1
        End If

        For index = 0 To maxCount

            If index > version1Parts.Length - 1 Then versionParts1 = "0" Else versionParts1 = version1Parts(index)
            If index > version2Parts.Length - 1 Then versionParts2 = "0" Else versionParts2 = version2Parts(index)

            ' Empty segments, as in "1..3", count as zero.
            If versionParts1 = "" Then versionParts1 = "0"
            If versionParts2 = "" Then versionParts2 = "0"

            ' The numeric comparison runs only when both segments parse as Integer; this keeps
            ' "10" above "9", which text ordering would reverse.
            If Integer.TryParse(versionParts1, versionValue1) AndAlso Integer.TryParse(versionParts2, versionValue2) Then

                If versionValue1 < versionValue2 Then Return -1
                If versionValue1 > versionValue2 Then Return 1

            Else

                ' When either segment is not a plain integer, the segments are compared as text.
                ' For example, "2b" against "10" compares "2" with "1" first, so the result is 1.
                If versionParts1 < versionParts2 Then Return -1
                If versionParts1 > versionParts2 Then Return 1

            End If

        Next

        ' Reached only when all segments are equal after padding.
        Return 0

    End Function

    ''' <summary>
    ''' The source counts as newer when its file version is higher or, failing that, when its last
    ''' write time is later. The date check runs even when the version is lower, so an older-version
    ''' file written more recently still yields True.
    ''' </summary>
    Public Shared Function FileIsNewerVersion(ByVal fileSource As System.IO.FileInfo, ByVal fileTarget As System.IO.FileInfo) As Boolean

        Dim versionInfoS As FileVersionInfo = FileVersionInfo.GetVersionInfo(fileSource.FullName)
        Dim versionInfoD As FileVersionInfo = FileVersionInfo.GetVersionInfo(fileTarget.FullName)

        If VersionIsNewer(versionInfoS, versionInfoD) Then
            Return True
        End If

        If FileDateTimeIsNewer(fileSource, fileTarget) Then
            Return True
        End If

        Return False

    End Function

    Private Shared Function VersionIsNewer(ByVal versionSource As FileVersionInfo, ByVal versionTarget As FileVersionInfo) As Boolean

        If versionSource.FileMajorPart > versionTarget.FileMajorPart Then Return True
        If versionSource.FileMajorPart < versionTarget.FileMajorPart Then Return False

        If versionSource.FileMinorPart > versionTarget.FileMinorPart Then Return True
        If versionSource.FileMinorPart < versionTarget.FileMinorPart Then Return False

        If versionSource.FileBuildPart > versionTarget.FileBuildPart Then Return True
        If versionSource.FileBuildPart < versionTarget.FileBuildPart Then Return False

        If versionSource.FilePrivatePart > versionTarget.FilePrivatePart Then Return True
        If versionSource.FilePrivatePart < versionTarget.FilePrivatePart Then Return False

        Return False

    End Function

    Public Shared Function FileDateTimeIsNewer(ByVal fileSource As System.IO.FileInfo, ByVal fileTarget As System.IO.FileInfo) As Boolean

        ' Only a strictly later write time counts; equal timestamps give False.
        Return (DateTime.Compare(fileSource.LastWriteTime, fileTarget.LastWriteTime) > 0)

    End Function

    ''' <summary>
    ''' Returns the FileVersion string with commas replaced by periods, the separator
    ''' CompareVersionString splits on. A missing file or a Nothing FileVersion ends in the catch
    ''' and yields an empty string.
    ''' </summary>
    Public Shared Function GetFileVersion(ByVal fileName As String) As String

        Try
            Dim fileVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(fileName)
            Return fileVersion.FileVersion.Replace(",", ".")
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Renames an existing file aside by appending an underscore and a 14-digit yyyyMMddHHmmss
    ''' timestamp before the extension. A missing source means nothing happens, and any failure
    ''' during the rename is silently ignored.
    ''' </summary>
    Public Shared Sub RollOverFileWithDate(ByVal sourceFile As String)

        If Not System.IO.File.Exists(sourceFile) Then Return

        Try

            Dim targetFile As String
            Dim fileName As String = IO.Path.GetFileNameWithoutExtension(sourceFile)
            Dim extension As String = IO.Path.GetExtension(sourceFile)
            Dim dirName As String = IO.Path.GetDirectoryName(sourceFile)

            targetFile = IO.Path.Combine(dirName, fileName & "_" & DateTime.Now.ToString("yyyyMMddHHmmss") & extension)
            ' A second roll-over within the same second would collide with the timestamp name, so
            ' a GUID name is used instead; any existing file with that name is deleted so Move
            ' cannot fail on it.
            If IO.File.Exists(targetFile) Then
                targetFile = IO.Path.Combine(dirName, fileName & "_" & Guid.NewGuid().ToString & extension)
                If IO.File.Exists(targetFile) Then
                    IO.File.Delete(targetFile)
                End If
            End If

            ' File.Move does not overwrite, which is why the target name must not exist at this
            ' point.
            IO.File.Move(sourceFile, targetFile)
        Catch
        End Try

    End Sub

    ''' <summary>read text from a file</summary>
    Public Shared Function GetFileText(ByVal path As String, ByRef fileText As String, ByRef errorMessage As String) As Boolean
        ' On success fileText holds the whole file and errorMessage is left untouched. On failure
        ' fileText keeps the caller's value and errorMessage describes the failure, ending in a
        ' newline for the specific cases.
        Dim rd As StreamReader = Nothing
        Try
            rd = New StreamReader(path)
            fileText = rd.ReadToEnd()
            GetFileText = True
        Catch ex As System.IO.PathTooLongException
            errorMessage = "Unable to read '" & path & "'. The file name is too long." & System.Environment.NewLine
            GetFileText = False
        Catch ex As UnauthorizedAccessException
            errorMessage = "File permission denied for read '" & path & "'." & System.Environment.NewLine
            GetFileText = False
        Catch ex As System.IO.IOException
            errorMessage = "Unable to read '" & path & "'. The file is in use by another process." & System.Environment.NewLine
            GetFileText = False
        Catch ex As Exception
            errorMessage = "Unable to read '" & path & "' " & ex.Message
            GetFileText = False
        Finally
            ' Finally closes the reader on both success and failure so the file is not left open.
            If Not rd Is Nothing Then rd.Close()
        End Try
    End Function

    ''' <summary>create new file</summary>
    Public Shared Function CreateFileSafe(ByVal path As String) As Boolean
        ' File.Create makes an empty file or truncates an existing one to zero length. The stream
        ' is closed at once so the file is not left locked, and any exception gives False.
        Dim fs As FileStream = Nothing
        Try
            fs = File.Create(path)
            Return True
        Catch
            Return False
        Finally
            If Not fs Is Nothing Then
                fs.Close()
                fs = Nothing
            End If
        End Try
    End Function

    ''' <summary>get only directory name</summary>
    Public Shared Function GetDirectoryNameOnly(ByVal path As String) As String
        ' Returns the last path segment, for example "b" for "C:\a\b". The path is not checked for
        ' existence, and an invalid path gives an empty string.
        Try
            Dim directryInfo As New DirectoryInfo(path)
            Return directryInfo.Name
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>write text to a file</summary>
    Public Shared Function WriteFileText(ByRef path As String, ByRef fileText As String, ByRef errorMessage As String) As Boolean
        ' The writer opens in append mode, so text goes after any existing content and the file is
        ' created if absent. Because fileText is ByRef, a caller that passes Nothing gets its
        ' variable set to an empty string.
        Dim sw As StreamWriter = Nothing
        Try
            Dim sections() As String
            Dim i As Integer
            sw = New StreamWriter(path, True)
            If fileText Is Nothing Then fileText = String.Empty 'to avoid runtime errors from split
            ' The loop starts at index 1, so the first element produced by this split is never
            ' written; keep the pattern and the start index in step when changing either.
            sections = Regex.Split(fileText, ".*^", RegexOptions.Multiline)
            For i = 1 To sections.Length - 1
                sw.Write(sections(i))
            Next
            Return True
        Catch ex As System.IO.PathTooLongException
            errorMessage = "Unable to write to '" & path & "'. The file name is too long." & System.Environment.NewLine
            Return False
        Catch ex As UnauthorizedAccessException
            errorMessage = "File permission denied for write '" & path & "'." & System.Environment.NewLine
            Return False
        Catch ex As System.IO.IOException
            errorMessage = "Unable to write to '" & path & "'. The file is in use by another process." & System.Environment.NewLine
            Return False
        Catch ex As Exception
            errorMessage = "Unable to write to '" & path & "' " & ex.Message
            Return False
        Finally
            ' Flush runs before Close so buffered text reaches the file even when a write threw
            ' part way.
            If Not sw Is Nothing Then
                sw.Flush()
                sw.Close()
            End If
        End Try
    End Function

    ''' <summary>get filename extension</summary>
    Public Shared Function GetFileExtension(ByVal fileName As String) As String
        ' Strips every period from the extension, so "report.txt" gives "txt" and a name without
        ' an extension gives "".
        Return GetFileExtensionWithPeriod(fileName).Replace(".", "")
    End Function

    ''' get filename extension
    Public Shared Function GetFileExtensionWithPeriod(ByVal fileName As String) As String
        ' Path.GetExtension keeps the leading period (".txt"). Appending "" turns a Nothing result
        ' into an empty string, so callers can chain string methods.
        Return System.IO.Path.GetExtension(fileName) & ""
    End Function

    ''' <summary>delete a file</summary>
    Public Shared Function DeleteFile(ByVal path As String, ByRef errorMessage As String) As Boolean
        ' A path that is not an existing file returns True, so callers treat "already gone" as
        ' success. errorMessage is written only on failure.
        If System.IO.File.Exists(path) Then
            Try
                ' File.Delete refuses read-only files, so the flag is cleared first.
                ClearFileReadOnly(path)
                System.IO.File.Delete(path)
            Catch ex As System.IO.PathTooLongException
                errorMessage = "Unable to delete '" & path & "'. The file name is too long." & System.Environment.NewLine
                Return False
            Catch ex As UnauthorizedAccessException
                errorMessage = "Permission denied for delete '" & path & "'." & System.Environment.NewLine
                Return False
            Catch ex As System.IO.IOException
                errorMessage = "Unable to delete '" & path & "'. The file is in use by another process." & System.Environment.NewLine
                Return False
            Catch ex As Exception
                errorMessage = "Unable to delete '" & path & "'. " & ex.Message & ". The file may be in use by another process." & System.Environment.NewLine
                Return False
            End Try
        End If
        Return True
    End Function

    ''' <summary>clear ReadOnly flag from file</summary>
    Public Shared Sub ClearFileReadOnly(ByVal path As String)
        ' Xor runs only when the ReadOnly bit is set, so here it always clears that bit and leaves
        ' other attributes intact. Exceptions propagate to the caller, where the delete and copy
        ' handlers report them.
        Dim fi As System.IO.FileInfo = New System.IO.FileInfo(path)
        If (fi.Attributes And IO.FileAttributes.ReadOnly) <> 0 Then
            fi.Attributes = fi.Attributes Xor IO.FileAttributes.ReadOnly
        End If
    End Sub

    ''' <summary>clear ReadOnly flag from files and Directory</summary>
    Public Shared Sub ClearDirReadOnly(ByVal path As String)
        ' Walks the tree depth-first, clearing ReadOnly on files. The directories' own attributes
        ' are not changed.
        Dim fileNames() As String = System.IO.Directory.GetFiles(path)
        For Each fileName As String In fileNames
            ClearFileReadOnly(fileName)
        Next
        Dim directoryNames() As String = System.IO.Directory.GetDirectories(path)
        For Each directoryName As String In directoryNames
            ClearDirReadOnly(directoryName)
        Next
    End Sub

    ''' <summary>delete a directory</summary>
    Public Shared Function DeleteDirectory(ByVal path As String, ByRef errorMessage As String) As Boolean
        ' errorMessage is reset first, so an empty message after the call means no failure. A
        ' missing folder counts as success.
        errorMessage = ""
        If System.IO.Directory.Exists(path) Then
            Try
                ' A recursive Directory.Delete fails on read-only files, so the whole tree is
                ' cleared beforehand.
                ClearDirReadOnly(path)
                System.IO.Directory.Delete(path, True)
            Catch ex As System.IO.PathTooLongException
                errorMessage = "Unable to delete '" & path & "'. The file name is too long." & System.Environment.NewLine
                Return False
            Catch ex As UnauthorizedAccessException
                errorMessage = "Permission denied for delete '" & path & "'." & System.Environment.NewLine
                Return False
            Catch ex As System.IO.IOException
                errorMessage = "Unable to delete '" & path & "'. The file is in use by another process." & System.Environment.NewLine
                Return False
            Catch ex As Exception
                errorMessage = "Unable to delete '" & path & "'. " & ex.Message & ". The file may be in use by another process." & System.Environment.NewLine
                Return False
            End Try
        End If
        Return True
    End Function

    ''' <summary>delete all files in a specific directory
    '''  recurses into sub-directories, clears Read-only flags, but does not remove directories themselves</summary>
    Public Shared Function DeleteDirectoryFiles(ByVal path As String, ByRef errorMessage As String) As Boolean
        ' The shared ByRef errorMessage lets a failure in a nested call surface unchanged. The
        ' first failing subfolder stops the loop, keeps its message and returns False.
        errorMessage = String.Empty

        If System.IO.Directory.Exists(path) Then

            Try

                ClearDirReadOnly(path)

                Dim dirInfo As New DirectoryInfo(path)

                ' Subfolders are emptied before this folder's own files. The folders themselves
                ' remain, so an emptied tree keeps its structure.
                For Each subdir As DirectoryInfo In dirInfo.GetDirectories
                    If Not DeleteDirectoryFiles(subdir.FullName, errorMessage) Then Return False
                Next

                For Each file As FileInfo In dirInfo.GetFiles()
                    file.Delete()
                Next

            Catch ex As System.IO.PathTooLongException
                errorMessage = "Unable to delete all files under the path '" & path & "'. The file name is too long." & System.Environment.NewLine
                Return False
            Catch ex As UnauthorizedAccessException
                errorMessage = "Permission denied for delete '" & path & "'." & System.Environment.NewLine
                Return False
            Catch ex As System.IO.IOException
                errorMessage = "Unable to delete '" & path & "'. A file is in use by another process." & System.Environment.NewLine
                Return False
            Catch ex As Exception
                errorMessage = "Unable to delete '" & path & "'. " & ex.Message & ". A file may be in use by another process." & System.Environment.NewLine
                Return False
            End Try
        End If
        Return True
    End Function

    ''' <summary>create a directory</summary>
    Public Shared Function CreateDirectory(ByVal path As String, ByRef errorMessage As String) As Boolean
        ' An existing folder returns True at once, and Directory.CreateDirectory also creates any
        ' missing parent folders. errorMessage is not reset on success.
        Try
            If System.IO.Directory.Exists(path) = True Then
                Return True
            End If
            System.IO.Directory.CreateDirectory(path)
            Return True
        Catch ex As System.IO.PathTooLongException
            errorMessage = "Unable to create '" & path & "'. The folder name is too long." & System.Environment.NewLine
            Return False
        Catch ex As UnauthorizedAccessException
            errorMessage = "File permission denied for create '" & path & "'." & System.Environment.NewLine
            Return False
        Catch ex As IO.DirectoryNotFoundException When path.StartsWith("\\")
            errorMessage = "Unable to create '" & path & "'. Could not find a part of the path, perhaps the specified share does not exist on the server." & System.Environment.NewLine
            Return False
        Catch ex As Exception
            ' ". " is added only when the exception message does not already end with a newline,
            ' so the sentences join cleanly.
            errorMessage = "Unable to create '" & path & "'. " & ex.Message & If(ex.Message.EndsWith(System.Environment.NewLine), String.Empty, ". ") & "The folder may be in use by another process." & System.Environment.NewLine
            Return False
        End Try
    End Function

    ''' <summary>copy a file</summary>
    Public Shared Function CopyFile(ByVal path As String, ByVal targetPath As String, ByRef errorMessage As String) As Boolean
        ' Copies and overwrites without checking versions.
        Return CopyFile(path, targetPath, errorMessage, False)
    End Function

    ''' <summary>
    ''' With onlyIfNewerVersion True, an existing target that FileIsNewerVersion does not rate as
    ''' older than the source makes the method return True without copying. Callers therefore see a
    ''' skipped copy as success.
    ''' </summary>
    Public Shared Function CopyFile(ByVal sourcePath As String, ByVal targetPath As String, ByRef errorMessage As String, ByVal onlyIfNewerVersion As Boolean) As Boolean

        Try

            If System.IO.File.Exists(targetPath) Then
                If onlyIfNewerVersion Then
                    If Not FileIsNewerVersion(New FileInfo(sourcePath), New FileInfo(targetPath)) Then Return True
                End If
                ' File.Copy with overwrite fails on a read-only target, so the flag is cleared
                ' before copying.
                ClearFileReadOnly(targetPath)
            End If

            System.IO.File.Copy(sourcePath, targetPath, True)
            Return True

        Catch ex As PathTooLongException
            errorMessage = "Unable to copy '" & sourcePath & "' to '" & targetPath & "'. The folder name is too long." & System.Environment.NewLine
            Return False
        Catch ex As UnauthorizedAccessException
            errorMessage = "File permission denied for copy '" & sourcePath & "' to '" & targetPath & "'" & System.Environment.NewLine
            Return False
        Catch ex As FileNotFoundException
            errorMessage = "Unable to copy '" & sourcePath & "' to '" & targetPath & "'. The source file could not be found." & System.Environment.NewLine
            Return False
        Catch ex As System.IO.IOException
            errorMessage = "Unable to copy '" & sourcePath & "' to '" & targetPath & "'. The file is in use by another process." & System.Environment.NewLine
            Return False
        Catch ex As Exception
            errorMessage = "Unable to copy '" & sourcePath & "' to '" & targetPath & "'. " & ex.Message & ". The file may be in use by another process." & System.Environment.NewLine
            Return False
        End Try

    End Function

    ''' <summary>get length of a file</summary>
    Public Shared Function GetFileLen(ByVal path As String) As Long
        ' A missing or inaccessible file yields 0, the same as an empty file, because
        ' FileInfo.Length throws when the file does not exist.
        Dim fileinfo As System.IO.FileInfo = Nothing
        Try
            fileinfo = New System.IO.FileInfo(path)
            GetFileLen = fileinfo.Length
        Catch
            GetFileLen = 0
        Finally
            If Not fileinfo Is Nothing Then
                fileinfo = Nothing
            End If
        End Try
    End Function

    ''' <summary>get modified date of a file</summary>
    Public Shared Function GetFileModified(ByVal path As String) As Date
        ' Any exception yields the default Date value that CDate(Nothing) produces.
        Dim fileinfo As System.IO.FileInfo = Nothing
        Try
            fileinfo = New System.IO.FileInfo(path)
            GetFileModified = fileinfo.LastWriteTime
        Catch
            GetFileModified = CDate(Nothing)
        Finally
            If Not fileinfo Is Nothing Then
                fileinfo = Nothing
            End If
        End Try
    End Function

    ''' <summary>add directory separator at end of path string (E.G. "c:\" or "/")</summary>
    Public Shared Function AddDirSep(ByVal path As String) As String
        ' Whitespace is trimmed before the check, so "C:\temp " becomes "C:\temp\" on Windows. A
        ' path already ending in the platform separator is returned with trimming only.
        If path Is Nothing Then Throw New ArgumentNullException("path")
        If Not path.Trim().EndsWith(System.IO.Path.DirectorySeparatorChar) Then
            Return path.Trim() & System.IO.Path.DirectorySeparatorChar
        End If
        Return path.Trim()
    End Function

    ''' <summary>remove directory separator at end of path string</summary>
    Public Shared Function RemoveDirSep(ByVal path As String) As String
        ' Removes only one trailing separator after trimming, so "C:\temp\" becomes "C:\temp" and
        ' "C:\" becomes "C:".
        If path Is Nothing Then Throw New ArgumentNullException("path")
        If path.Trim().EndsWith(System.IO.Path.DirectorySeparatorChar) Then
            Return path.Trim().Substring(0, path.Trim().Length - 1)
        End If
        Return path.Trim()
    End Function

    ''' <summary>
    ''' Runs the Exception overload, then in Finally copies its exception message into errorMessage
    ''' after the return value is computed. No exception means an empty string.
    ''' </summary>
    Public Shared Function ShareDirectoryToEveryone(ByVal path As String, ByVal shareName As String, ByRef errorMessage As String) As Boolean
        Dim ex As Exception = Nothing
        Try
            Return ShareDirectoryToEveryone(path, shareName, ex)
        Finally
            errorMessage = If(ex Is Nothing, String.Empty, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a Windows share through WMI Win32_Share.Create with an Everyone ACE, then adds an
    ''' allow rule for Everyone to the folder's NTFS ACL. Failures, including WMI return codes
    ''' turned into exceptions below, come back through the exception parameter with False.
    ''' </summary>
    Public Shared Function ShareDirectoryToEveryone(ByVal path As String, ByVal shareName As String, ByRef exception As Exception) As Boolean

        Dim ace As System.Security.AccessControl.FileSystemAccessRule
        Dim ace1 As System.Management.ManagementObject
        Dim UNCPath() As String
        Dim modified As Boolean

        Try

            ' The trailing separator is removed first, so neither the share path nor the ACL path
            ' carries one.
            path = RemoveDirSep(path)
            Dim shareHostName As String = My.Computer.Name
            Dim testPath As String = path
            UNCPath = Nothing

            Dim wmiQuery As String = Nothing
            If path.StartsWith("\\") Then
                ' For "\\server\share\sub", removing the double backslashes and splitting gives
                ' server, share and sub: the host, the share name and the folders below the share.
                UNCPath = path.Replace("\\", String.Empty).Split(New Char() {System.IO.Path.DirectorySeparatorChar}, System.StringSplitOptions.RemoveEmptyEntries)

                If UNCPath.Length < 2 Then
                    Throw New System.Exception("Unresolved UNC path: " & path)
                End If

                shareHostName = UNCPath(0)
                ' The share name is escaped for WQL, with backslashes doubled and single quotes
                ' escaped, before it is embedded in the query.
                wmiQuery = "Select * From Win32_Share Where Name = '" & UNCPath(1).Replace("\", "\\").Replace("'", "\'") & "'"
            End If

            ' Local paths target this machine's WMI namespace; UNC paths target the server named
            ' in the path.
            Dim scope As String = "\\" & shareHostName & "\root\cimv2"

            If Not String.IsNullOrEmpty(wmiQuery) Then
                Dim searcher As New System.Management.ManagementObjectSearcher(scope, wmiQuery)
                ' testPath takes the server-local path of the share. With several matches the last
                ' one wins, and with none testPath stays the UNC path.
                For Each share1 As Management.ManagementObject In searcher.Get
                    testPath = share1("path").ToString
                Next

                ' The remaining UNC segments are appended to the share's local path, so
                ' "\\server\share\sub" maps to the share folder's local path plus "sub".
                If UNCPath.Length > 2 Then
                    For i As Integer = 2 To UNCPath.Length - 1
                        testPath = System.IO.Path.Combine(testPath, UNCPath(i))
                    Next
                End If
            End If

            Dim managementClass As New System.Management.ManagementClass(scope, "Win32_Share", New System.Management.ObjectGetOptions())
            Dim inParams As Management.ManagementBaseObject = managementClass.GetMethodParameters("Create")

            ' The Everyone (world) SID is built from its well-known type and converted to bytes,
            ' the form the Win32_Trustee SID property takes.
            Dim everyoneIdentifier As New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing)
            Dim everyone(everyoneIdentifier.BinaryLength) As Byte
            everyoneIdentifier.GetBinaryForm(everyone, 0)

            Dim everyoneTrustee As System.Management.ManagementObject = New System.Management.ManagementClass("Win32_Trustee").CreateInstance()
            everyoneTrustee("SID") = everyone

            Dim aceClass As New System.Management.ManagementClass("Win32_ACE")
            ace1 = aceClass.CreateInstance()
            ace1("AccessMask") = 2032127
            ace1("AceFlags") = 3
            ace1("AceType") = 0
            ace1("Trustee") = everyoneTrustee

            Dim securityDescriptorClass As New System.Management.ManagementClass("Win32_SecurityDescriptor")
            Dim security As System.Management.ManagementObject = securityDescriptorClass.CreateInstance()
            security("ControlFlags") = 4
            ' The descriptor's DACL holds just the single Everyone ACE built above.
            security("DACL") = New System.Management.ManagementObject() {ace1}

            inParams("Description") = shareName
            inParams("Name") = shareName
            inParams("Path") = testPath
            inParams("Type") = 0
            inParams("Access") = security

            ' Create is invoked with the share name, description, resolved local path and security
            ' descriptor; its ReturnValue selects the outcome below.
            Dim outParams As Management.ManagementBaseObject = managementClass.InvokeMethod("Create", inParams, Nothing)
            Dim returnValue As UInt32 = Convert.ToUInt32(outParams.Properties("ReturnValue").Value)

            Select Case returnValue
                Case 0 ' Success
                Case 2
                    Throw New UnauthorizedAccessException("Access denied")
                Case 9
                    Throw New InvalidOperationException("Invalid name")
                Case 10
                    Throw New InvalidOperationException("Invalid level")
                Case 21
                    Throw New InvalidOperationException("Invalid parameter")
                Case 22
                    ' This return code ends the method with True before the NTFS rule is added,
                    ' leaving the exception parameter as the caller passed it.
                    Return True
                Case 23
                    Throw New InvalidOperationException("Redirected Path")
                Case 24
                    Throw New InvalidOperationException("Unknown device Or directory")
                Case 25
                    Throw New InvalidOperationException("Net name not found")
                Case Else
                    Throw New InvalidOperationException(String.Format("Unknown Error ({0})", outParams.Properties("ReturnValue").Value))
            End Select

            ' The NTFS rule uses the original path (UNC or local), not the server-local testPath.
            Dim directorySecurity As System.Security.AccessControl.DirectorySecurity = System.IO.Directory.GetAccessControl(path)
            ' ContainerInherit passes the rule to subfolders but not directly to files in the
            ' folder. The rights list leaves out Delete, ChangePermissions and TakeOwnership.
            ace = New System.Security.AccessControl.FileSystemAccessRule(everyoneIdentifier, System.Security.AccessControl.FileSystemRights.ReadData Or System.Security.AccessControl.FileSystemRights.WriteData Or System.Security.AccessControl.FileSystemRights.AppendData Or System.Security.AccessControl.FileSystemRights.ReadExtendedAttributes Or System.Security.AccessControl.FileSystemRights.WriteExtendedAttributes Or System.Security.AccessControl.FileSystemRights.ExecuteFile Or System.Security.AccessControl.FileSystemRights.ReadAttributes Or System.Security.AccessControl.FileSystemRights.WriteAttributes Or System.Security.AccessControl.FileSystemRights.ReadPermissions, System.Security.AccessControl.InheritanceFlags.ContainerInherit, System.Security.AccessControl.PropagationFlags.None, System.Security.AccessControl.AccessControlType.Allow)
            modified = False
            ' Add merges the rule with any existing allow rule for the same SID; the modified flag
            ' it sets is not inspected.
            directorySecurity.ModifyAccessRule(System.Security.AccessControl.AccessControlModification.Add, ace, modified)
            ' SetAccessControl writes the change to the folder; ModifyAccessRule alone affects
            ' only the in-memory copy.
            System.IO.Directory.SetAccessControl(path, directorySecurity)

            exception = Nothing
            Return True

        Catch ex As Exception
            ' Any exception, whether thrown above or by the WMI calls, lands here. A share created
            ' before the failure stays in place while False is returned.
            exception = ex
            Return False
        End Try
    End Function

End Class

End Namespace
