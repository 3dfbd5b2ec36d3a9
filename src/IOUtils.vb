Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Static helpers for locating the application folder, adding or removing trailing separators,
''' creating and archiving files, and choosing a log file name that rolls over once the file grows
''' past a size limit.
''' </summary>
Friend NotInheritable Class IOUtils

    Private Sub New()
    End Sub

#Region " App path utilities "

    ''' <summary>
    ''' Returns the folder of the entry assembly, falling back to the calling assembly and then the
    ''' executing assembly, with a trailing separator added; any exception, or a folder that does
    ''' not exist, yields an empty string.
    ''' </summary>
    Friend Shared Function GetExecutingAppPath() As String
        Dim appPath As String = ""

        Try
            If Reflection.Assembly.GetEntryAssembly IsNot Nothing Then
                ' CodeBase is a URI string, so the directory part may still carry a file: prefix,
                ' which the checks below strip off.
                appPath = Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly.GetName.CodeBase)
            ElseIf Reflection.Assembly.GetCallingAssembly IsNot Nothing Then
                appPath = Path.GetDirectoryName(Reflection.Assembly.GetCallingAssembly.GetName.CodeBase)
            Else
                appPath = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase)
            End If

            ' Two prefix forms are handled. With a backslash the whole "file:\" is cut, so
            ' "file:\C:\App" becomes "C:\App". With a forward slash only "file:" is cut, so the
            ' leading slash stays.
            If (appPath.ToLower.StartsWith("file:\")) Then
                appPath = appPath.Substring("file:\".Length)
            ElseIf (appPath.ToLower.StartsWith("file:/")) Then
                appPath = appPath.Substring("file:".Length)
            End If

            ' The separator is appended only once the folder is confirmed to exist, so callers can
            ' concatenate a file name onto the result directly.
            If (Directory.Exists(appPath)) Then
                Return AppendFolderSeparator(appPath)
            End If
        Catch
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the root of the path, for example "C:\" for "C:\Logs\a.log", and returns an empty
    ''' string for Nothing or empty input instead of passing it on to GetPathRoot.
    ''' </summary>
    Friend Shared Function GetPathRootDrive(ByVal path As String) As String
        If (String.IsNullOrEmpty(path)) Then
            Return String.Empty
        End If

        Return System.IO.Path.GetPathRoot(path)
    End Function

#End Region

    ''' <summary>
    ''' Creates an empty file when none exists and closes the stream at once so the file is not held
    ''' open. Returns True if the file already existed or was created, and False only if creation
    ''' threw.
    ''' </summary>
    Friend Shared Function CreateFileSafe(ByVal [file] As String) As Boolean
        If Not System.IO.File.Exists([file]) Then
            Dim fs As FileStream = Nothing
            Try
                fs = System.IO.File.Create([file])
                Return True
            Catch ex As Exception
                Return False
            Finally
                If fs IsNot Nothing Then
                    fs.Close()
                    fs = Nothing
                End If
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Moves fromFile into toFilePath under up to three names, trying each only if the previous
    ''' move threw. For name "X" and ".log" it tries X.log, then X.&lt;current millisecond&gt;.log
    ''' such as X.123.log, then X.&lt;32 hex digits&gt;.log.
    ''' </summary>
    Friend Shared Function ArchiveFileSafe(ByVal fromFile As String, ByVal toFilePath As String, ByVal toFileName As String, ByVal toFileExtension As String) As Boolean
        Try
            Dim archiveFilePath As String = Path.Combine(toFilePath, toFileName & toFileExtension)
            Try
                File.Move(fromFile, archiveFilePath)
                Return True
            Catch
                ' A failed move still counts as success when the source file no longer exists,
                ' since it is gone from its original place.
                If (Not File.Exists(fromFile)) Then
                    Return True
                End If
            End Try

            archiveFilePath = Path.Combine(toFilePath, String.Format("{0}.{1}{2}", toFileName, Date.Now.Millisecond, toFileExtension))
            Try
                File.Move(fromFile, archiveFilePath)
                Return True
            Catch
                If (Not File.Exists(fromFile)) Then
                    Return True
                End If
            End Try

            ' The "N" format gives 32 hex digits without hyphens, which makes a clash with an
            ' existing archive name very unlikely.
            archiveFilePath = Path.Combine(toFilePath, String.Format("{0}.{1}{2}", toFileName, Guid.NewGuid().ToString("N"), toFileExtension))
            Try
                File.Move(fromFile, archiveFilePath)
                Return True
            Catch
                Return False
            End Try

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the platform directory separator unless the path already ends with one. An empty or
    ''' Nothing path returns an empty string rather than a bare separator.
    ''' </summary>
    Friend Shared Function AppendFolderSeparator(ByVal filePath As String) As String
        If Len(filePath) = 0 Then
            Return String.Empty
        End If

        If Microsoft.VisualBasic.Right(filePath, 1) <> Path.DirectorySeparatorChar Then
            Return (filePath & Path.DirectorySeparatorChar)
        Else
            Return filePath
        End If

    End Function

    ''' <summary>
    ''' Drops a single trailing separator only, so a path ending in two separators keeps one.
    ''' </summary>
    Friend Shared Function RemoveFolderSeparator(ByVal filePath As String) As String
        If Microsoft.VisualBasic.Right(filePath, 1) = Path.DirectorySeparatorChar Then
            Return filePath.Substring(0, filePath.Length - 1)
        Else
            Return filePath
        End If
    End Function

    ''' <summary>
    ''' CreateDirectory also creates any missing parent folders.
    ''' </summary>
    Friend Shared Sub CreateFolderIfNotExists(ByVal directoryPath As String)
        If Not Directory.Exists(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If
    End Sub

    ''' <summary>
    ''' Retries File.AppendText with no pause until it succeeds, so a file briefly locked by another
    ''' writer can be opened once it is released. Each failure stores its message in errorMessage,
    ''' and the loop returns Nothing once the Seconds component of the elapsed time exceeds 5.
    ''' </summary>
    Friend Shared Function OpenStreamWriter(ByVal filePath As String, ByRef errorMessage As String) As StreamWriter
        Dim writer As TextWriter = Nothing
        Dim Begin As DateTime = Now

        Do
            Try
                writer = File.AppendText(filePath)
                ' File.AppendText returns a StreamWriter, so this cast holds; the caller owns the
                ' returned writer and must close it.
                Return CType(writer, StreamWriter)
            Catch ex As Exception
                errorMessage = ex.Message
                Dim secElapsed As TimeSpan
                secElapsed = Now.Subtract(Begin)
                If secElapsed.Seconds > 5 Then
                    Return Nothing
                End If
            End Try
        Loop
    End Function

    Friend Shared Sub ClearFileReadOnly(ByVal path As String)
        Dim fi As New FileInfo(path)
        ' Remove Read-only attribute 
        If (fi.Attributes And FileAttributes.ReadOnly) <> 0 Then
            ' Xor flips the read-only bit. The check above guarantees the bit is set, so flipping
            ' it clears it and leaves the other attributes unchanged.
            fi.Attributes = fi.Attributes Xor FileAttributes.ReadOnly
        End If
    End Sub

    Friend Shared Function GetLogFileName(ByVal logPath As String, ByVal appName As String) As String
        Return GetLogFileName(logPath, appName, False)
    End Function

    Friend Shared Function GetLogFileName(ByVal logPath As String, ByVal appName As String, ByVal isTraceLog As Boolean) As String
        Return GetLogFileName(logPath, appName, isTraceLog, False)
    End Function
    ''' <summary>
    ''' Uses logPath plus appName.log, or appName.Trace.log for trace logs, and creates the file if
    ''' it is missing. When the existing file exceeds 500000 bytes, it is archived in logPath as
    ''' appName_ or appName.Trace_ followed by a 14-digit timestamp and ".log", and a fresh empty
    ''' file is created under the original name.
    ''' </summary>
    Friend Shared Function GetLogFileName(ByVal logPath As String, ByVal appName As String, ByVal isTraceLog As Boolean, ByVal useAppPathAsRoot As Boolean) As String
        Dim LogFileName As String = String.Empty
        Dim NewLogFileName As String = String.Empty

        If isTraceLog Then
            LogFileName = String.Format("{0}{1}{2}", AppendFolderSeparator(logPath), appName, ".Trace.log")
        Else
            LogFileName = String.Format("{0}{1}{2}", AppendFolderSeparator(logPath), appName, ".log")
        End If

        'Check to see if the current log file exists
        If (Not File.Exists(LogFileName)) Then
            'Log file doesn't exist, so continue using it.
            CreateFileSafe(LogFileName)
            Return LogFileName
        Else
            Dim fileprop As FileInfo = New FileInfo(LogFileName)
            ' Files of 500000 bytes or less are reused as they are.
            If fileprop.Length > 500000 Then
                'Max size has been exceed so move the existing file.
                Try
                    If (isTraceLog) Then
                        NewLogFileName = String.Format("{0}{1}{2}", appName, ".Trace_", Now.ToString("yyyyMMddHHmmss"))
                    Else
                        NewLogFileName = String.Format("{0}{1}{2}", appName, "_", Now.ToString("yyyyMMddHHmmss"))
                    End If

                    ' The archive result is not checked. If the move fails, the original file
                    ' stays in place and CreateFileSafe below leaves it untouched, so logging
                    ' continues into the large file.
                    IOUtils.ArchiveFileSafe(LogFileName, logPath, NewLogFileName, ".log")
                    CreateFileSafe(LogFileName)
                Catch
                    Return String.Empty
                End Try
            End If
        End If
        Return LogFileName
    End Function

End Class
