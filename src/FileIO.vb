Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.Odbc
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.IO


''' <summary>
''' Namespaced front for the root-level FileIO. Every member forwards unchanged, so all behaviour
''' lives in the root routines.
''' </summary>
Public NotInheritable Class FileIO
#Region "Variables etc"
#End Region

#Region "Functions and subroutines"

    ''' <summary>
    ''' Gets the computer name from anywhere on the network.
    ''' </summary>
    ''' <param name="pcName">Name of the computer to check for.</param>
    ''' <returns>True or False, depending on whether the computer was found.</returns>
    ''' <remarks>The computer name string is passed by reference and may be blank (or any other value)
    ''' when passed to this function - actually, to save any possible confusion, pass a blank string.
    ''' Returns: the computer name (string), passed by reference, or a blank string
    ''' if no computer name found.</remarks>
    Public Overloads Shared Function GetComputerName(ByRef pcName As String) As Boolean
        ' Global. is required for the same reason as in Config: an unqualified FileIO here names
        ' this class and would call itself. pcName is ByRef and passed straight through, so the
        ' caller's variable receives the name.
        Return Global.FileIO.GetComputerName(pcName)
    End Function

    ''' <summary>
    ''' Checks whether the specified file exists.
    ''' </summary>
    ''' <param name="path">Path and filename of file to check.</param>
    ''' <returns>True if the specified file exists.</returns>
    ''' <remarks>Flags for search attributes: pass 0 (zero) to search for normal
    ''' read/write files. The default value for flags should detect most files.
    ''' The middle value will detect read only files.
    ''' vbFile Or vbHidden </remarks>
    Public Shared Function FileExists(ByVal path As String) As Boolean
        Return Global.FileIO.FileExists(path)
    End Function

    ''' <summary>
    ''' Checks whether the specified folder exists.
    ''' </summary>
    ''' <param name="path">Path of folder to check.</param>
    ''' <returns>True if the specified folder exists.</returns>
    ''' <remarks>Flags for search attributes: pass 0 (zero) to search for normal
    ''' read/write files. The default value for flags should detect most files.
    ''' The middle value will detect read only files.
    ''' vbFile Or vbHidden </remarks>
    Public Shared Function FolderExists(ByVal path As String) As Boolean
        Return Global.FileIO.FolderExists(path)
    End Function

    ''' <summary>
    ''' Determines whether a file or folder exists
    ''' </summary>
    ''' <param name="path">File to check for existance</param>
    ''' <returns>True or false</returns>
    ''' <remarks></remarks>
    Public Shared Function FileOrFolderExists(ByVal path As String) As Boolean
        Return Global.FileIO.FileOrFolderExists(path)
    End Function

    ''' <summary>
    ''' Compares version numbers. If the first value is greater than the secword, returns 1, if it's less than
    ''' the second, returns -1, and if both values are equal, returns 0.
    ''' </summary>
    ''' <param name="version1">First version string to compare</param>
    ''' <param name="version2">Second version string to compare</param>
    ''' <returns>1 if version1 greater than version 2, -1 if version 2 greater than version 1, else 0</returns>
    ''' <remarks></remarks>
    Public Shared Function CompareVersionString(ByVal version1 As String, ByVal version2 As String) As Short
        Return Global.FileIO.CompareVersionString(version1, version2)
    End Function

    ''' <summary>
    ''' Determines whether a given source file has a revision date later than a target file.
    ''' </summary>
    ''' <param name="fileSource">the source file</param>
    ''' <param name="fileTarget">The target file</param>
    ''' <returns>True if the source has a later revision date than the target, else false</returns>
    ''' <remarks></remarks>
    Public Shared Function FileIsNewerVersion(ByVal fileSource As FileInfo, ByVal fileTarget As FileInfo) As Boolean
        Return Global.FileIO.FileIsNewerVersion(fileSource, fileTarget)
    End Function

    ''' <summary>
    ''' Determines whether a given source file has a revision date later than a target file.
    ''' </summary>
    ''' <param name="fileSource">The file to check</param>
    ''' <param name="fileTarget">The file to check against</param>
    ''' <returns>True if the source file is later than the target file.</returns>
    ''' <remarks></remarks>
    Public Shared Function FileDateTimeIsNewer(ByVal fileSource As FileInfo, ByVal fileTarget As FileInfo) As Boolean
        Return Global.FileIO.FileDateTimeIsNewer(fileSource, fileTarget)
    End Function

    ''' <summary>
    ''' Returns the file version for the Win32 executable file
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    ''' <remarks>NOTE: The FileVersion is *not* the product version number, calculated
    ''' from the AssemblyVersion attribute in the combined AssemblyInfo file for the product, but the individual modules.</remarks>
    Public Shared Function GetFileVersion(ByVal fileName As String) As String
        Return Global.FileIO.GetFileVersion(fileName)
    End Function

    ''' <summary>
    ''' Renames a file to the name with the date timestamp appended.
    ''' If the original file was fileName.ext, then upon the roll over, the file name will change
    ''' to fileName.ext.yyyymmddhhmmss, where yyyymmddhhmmss is the current sortable full date time.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub RollOverFileWithDate(ByVal sourceFile As String)
        Global.FileIO.RollOverFileWithDate(sourceFile)
    End Sub

    ''' <summary>
    ''' Copies a text file to a String variable.
    ''' </summary>
    ''' <param name="path">Full path to file to be loaded. Required.</param>
    ''' <param name="fileText">File contents, written to by the method, pass byRef.</param>
    ''' <param name="errorMessage">Error message, if any, written to by the method, pass byRef.</param>
    ''' <returns>File load result, true on success, false on failure.</returns>
    ''' <remarks>The file text and error message strings (byRef) do not need to
    ''' have any values set prior to calling this function.</remarks>
    Public Shared Function GetFileText(ByVal path As String, ByRef fileText As String, ByRef errorMessage As String) As Boolean
        ' fileText and errorMessage reach the caller's variables directly through the ByRef chain.
        Return Global.FileIO.GetFileText(path, fileText, errorMessage)
    End Function

    ''' <summary>
    ''' Creates file (no backup of existing file if the file already exists).
    ''' Used to clear the error log.
    ''' </summary>
    ''' <param name="path">File name to create</param>
    ''' <returns>True if the file was created successfully</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateFileSafe(ByVal path As String) As Boolean
        Return Global.FileIO.CreateFileSafe(path)
    End Function

    ''' <summary>
    ''' Gets the directory name only from a path, such as c:\foo.bar would 
    ''' return c:\ in the directory string. Works for drives and shares. Does 
    ''' not support relative paths. Avoids loss of performance and error 
    ''' checking inherent in using collections.
    ''' </summary>
    ''' <param name="path">Path and file name to extract the directory from. For 
    ''' a directory only, results in error.</param>
    ''' <returns>The directory portion of the passed path without backslashes, 
    ''' for example, c:\ is returned as c:.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDirectoryNameOnly(ByVal path As String) As String
        Return Global.FileIO.GetDirectoryNameOnly(path)
    End Function

    ''' <summary>
    ''' Saves text to a text file.
    ''' </summary>
    ''' <param name="path">Fully qualified path and filename to save. Required.</param>
    ''' <param name="fileText">Text to save to the file. Required.</param>
    ''' <param name="errorMessage">Error message, if any, written to by the method. Required.</param>
    ''' <returns>Result, true on success, false on failure.</returns>
    ''' <remarks>The name of a temporary file (with no extension, but a TMP at the end),
    ''' the file text and error message strings (byRef) do not need to
    ''' have any values set prior to calling this function.</remarks>
    Public Shared Function WriteFileText(ByRef path As String, ByRef fileText As String, ByRef errorMessage As String) As Boolean
        ' All three parameters are ByRef, including path and fileText, so any change the root
        ' routine makes to them reaches the caller's variables. Expressions passed here go as
        ' temporary copies and changes to them are lost.
        Return Global.FileIO.WriteFileText(path, fileText, errorMessage)
    End Function

    ''' <summary>
    ''' Gets the extension from a file name. For example, file.txt would return 'txt'. No '.' is 
    ''' present in the results.
    ''' </summary>
    ''' <param name="fileName">The file name to get the extension from.</param>
    ''' <returns>The extension without the period, for example, file.txt returns txt</returns>
    ''' <remarks>NOTE: some invalid Windows file names will fail - for example
    ''' AUTOEXEC.BAT. abc.def.ghi will always return ghi, but if the source
    ''' name includes a period, for example .txt, then valid extensions containing
    ''' periods may also be returned.</remarks>
    Public Shared Function GetFileExtension(ByVal fileName As String) As String
        Return Global.FileIO.GetFileExtension(fileName)
    End Function

    ''' <summary>
    ''' Gets the extension from a file name, including the dot. For example, file.txt 
    ''' returns '.txt'.
    ''' </summary>
    ''' <param name="fileName">File name to get the extension from.</param>
    ''' <returns>The extension including the period, for example, file.txt returns .txt.</returns>
    ''' <remarks>NOTE: the same invalid Windows file names will cause errors 
    ''' (example: AUTOEXEC.BAT). The extensions will be returned the same as with
    ''' GetFileExtension - extensions containing a period (for example .txt) in the
    ''' file name will not be included (this is normal for Win32 file handling).</remarks>
    Public Shared Function GetFileExtensionWithPeriod(ByVal fileName As String) As String
        Return Global.FileIO.GetFileExtensionWithPeriod(fileName)
    End Function

    '''<summary>
    '''Deletes a file and properly logs any error(s).
    '''</summary>
    '''<param name="path">Full path of file to delete</param>
    ''' <param name="errorMessage">Error message, blank if no error.</param>
    '''<returns>Failure or success, False or True</returns>
    '''<remarks></remarks>
    Public Shared Function DeleteFile(ByVal path As String, ByRef errorMessage As String) As Boolean
        ' errorMessage is passed ByRef straight through, so the caller's variable receives
        ' whatever the root routine writes.
        Return Global.FileIO.DeleteFile(path, errorMessage)
    End Function

    ''' <summary>
    ''' Clears the ReadOnly attribute from a file
    ''' </summary>
    ''' <param name="path">File to remove readonly from</param>
    ''' <remarks></remarks>
    Public Shared Sub ClearFileReadOnly(ByVal path As String)
        Global.FileIO.ClearFileReadOnly(path)
    End Sub

    ''' <summary>
    ''' Clears the ReadOnly attribute from a directory (folder)
    ''' </summary>
    ''' <param name="path">Directory (folder) to remove readonly from</param>
    ''' <remarks></remarks>
    Public Shared Sub ClearDirReadOnly(ByVal path As String)
        Global.FileIO.ClearDirReadOnly(path)
    End Sub

    '''<summary>
    '''Deletes a directory.
    '''</summary>
    '''<param name="path">Directory to delete.</param>
    ''' <param name="errorMessage">Error message if any.</param>
    '''<returns>True or False, f or t</returns>
    '''<remarks></remarks>
    Public Shared Function DeleteDirectory(ByVal path As String, ByRef errorMessage As String) As Boolean
        Return Global.FileIO.DeleteDirectory(path, errorMessage)
    End Function

    '''<summary>
    '''Deletes all files in a directory, but does not remove the directory itself.
    '''</summary>
    '''<remarks></remarks>
    Public Shared Function DeleteDirectoryFiles(ByVal path As String, ByRef errorMessage As String) As Boolean
        Return Global.FileIO.DeleteDirectoryFiles(path, errorMessage)
    End Function


    '''<summary>
    '''Creates a directory.
    '''</summary>
    '''<remarks></remarks>
    Public Shared Function CreateDirectory(ByVal path As String, ByRef errorMessage As String) As Boolean
        Return Global.FileIO.CreateDirectory(path, errorMessage)
    End Function

    '''<summary>
    '''Copies a file.
    '''</summary>
    '''<remarks></remarks>    
    Public Shared Function CopyFile(ByVal path As String, ByVal targetPath As String, ByRef errorMessage As String) As Boolean
        ' This overload takes no onlyIfNewerVersion and forwards to the three-argument root form.
        Return Global.FileIO.CopyFile(path, targetPath, errorMessage)
    End Function

    '''<summary>
    '''Copies a file.
    '''</summary>
    '''<remarks></remarks>
    Public Shared Function CopyFile(ByVal sourcePath As String, ByVal targetPath As String, ByRef errorMessage As String, ByVal onlyIfNewerVersion As Boolean) As Boolean
        Return Global.FileIO.CopyFile(sourcePath, targetPath, errorMessage, onlyIfNewerVersion)
    End Function

    '''<summary>
    '''returns the file length of a given path
    '''</summary>
    '''<remarks></remarks>
    Public Shared Function GetFileLen(ByVal path As String) As Long
        ' The result is a Long, so lengths beyond the Int32 range fit.
        Return Global.FileIO.GetFileLen(path)
    End Function
    '''<summary>
    '''returns the file modified date of a given path
    '''</summary>
    Public Shared Function GetFileModified(ByVal path As String) As DateTime
        Return Global.FileIO.GetFileModified(path)
    End Function

    ''' <summary>
    ''' Adds a directory seperator to the end of a path if it is not already present.
    ''' </summary>
    ''' <param name="path">String containing the path (may or may not end ia a \</param>
    ''' <returns>string ending in a \</returns>
    ''' <remarks></remarks>
    Public Shared Function AddDirSep(ByVal path As String) As String
        Return Global.FileIO.AddDirSep(path)
    End Function

    ''' <summary>
    ''' Removes a directory separator from the end of a path if it is there.
    ''' </summary>
    ''' <param name="path">String containing the path</param>
    ''' <returns>string without a trailing \</returns>
    ''' <remarks></remarks>
    Public Shared Function RemoveDirSep(ByVal path As String) As String
        Return Global.FileIO.RemoveDirSep(path)
    End Function

    ''' <summary>
    ''' Shares a directory once it has been created, to Everyone, UNC path.
    ''' </summary>
    ''' <param name="path">Full path of the folder to share to Everyone.</param>
    ''' <param name="shareName">Name as shared on the network, for example Bingo or Database.</param>
    ''' <returns>1 on success, Win32 error otherwise, -1 if folder or share name is blank/missing.</returns>
    ''' <remarks>NOTE: <ShareName> (UNC path) must be at root level, not in a sub folder.</remarks>    
    Public Shared Function ShareDirectoryToEveryone(ByVal path As String, ByVal shareName As String, ByRef errorMessage As String) As Boolean
        ' The declared result is Boolean, so callers test True or False. errorMessage is filled
        ' through ByRef.
        Return Global.FileIO.ShareDirectoryToEveryone(path, shareName, errorMessage)
    End Function

    ''' <summary>
    ''' Shares a directory once it has been created, to Everyone, UNC path.
    ''' </summary>
    ''' <param name="path">Full path of the folder to share to Everyone.</param>
    ''' <param name="shareName">Name as shared on the network, for example Bingo or Database.</param>
    ''' <returns>1 on success, Win32 error otherwise, -1 if folder or share name is blank/missing.</returns>
    ''' <remarks>NOTE: <ShareName> (UNC path) must be at root level, not in a sub folder.</remarks>    
    Public Shared Function ShareDirectoryToEveryone(ByVal path As String, ByVal shareName As String, ByRef exception As Exception) As Boolean
        ' The two overloads differ only in the ByRef type of the last argument. A typed variable
        ' must be passed to pick one, because an untyped Nothing cannot choose between them.
        Return Global.FileIO.ShareDirectoryToEveryone(path, shareName, exception)
    End Function

#End Region

End Class
