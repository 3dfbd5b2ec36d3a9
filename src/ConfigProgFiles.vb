Imports System.IO

Friend Class ConfigProgFiles
    Inherits ConfigBase

    ''' <summary>
    ''' An existing target is never overwritten. Program
    ''' Files\Calrevel\Config\Sample_&lt;appName&gt;.ini is preferred; when it is missing or the copy
    ''' throws, the base behaviour runs instead.
    ''' </summary>
    Protected Overrides Sub CopySampleIniIfExists(ByVal targetFileName As String, ByVal appName As String)
        Dim sampleFileName As String
        If File.Exists(targetFileName) Then Return
        sampleFileName = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Calrevel\Config\Sample_" + appName + ".ini"
        If File.Exists(sampleFileName) Then
            Try
                File.Copy(sampleFileName, targetFileName)
            Catch ex As System.Exception
                MyBase.CopySampleIniIfExists(targetFileName, appName)
            End Try
        Else
            MyBase.CopySampleIniIfExists(targetFileName, appName)
        End If
    End Sub

    ''' <summary>
    ''' Resolution order: the parent of the app path when that parent is named Calrevel in any letter
    ''' case, then Program Files\Calrevel when it exists, then the app path itself.
    ''' </summary>
    Friend Overrides Function GetCalrevelRootPath(ByVal onlyIfExists As Boolean, ByVal excludeSharePaths As Boolean) As String

        Dim appPath As String = GetAppPath()

        'parent of appPath must be "Calrevel".  If it is, then thats the Calrevel directory
        Dim startDirInfo As New System.IO.DirectoryInfo(appPath)
        Dim parentInfo As System.IO.DirectoryInfo = startDirInfo.Parent
        If parentInfo IsNot Nothing Then
            ' Example: an app path of C:\Apps\Calrevel\Sales returns C:\Apps\Calrevel with a folder
            ' separator appended.
            If parentInfo.Name.ToLower() = "calrevel" Then
                Return IOUtils.AppendFolderSeparator(parentInfo.FullName)
            End If
        End If

        Dim shareVersionDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Calrevel")
        If Directory.Exists(shareVersionDir) Then
            Return IOUtils.AppendFolderSeparator(shareVersionDir)
        End If

        Return IOUtils.AppendFolderSeparator(appPath)

    End Function

    ''' <summary>
    ''' Creates CommonApplicationData\Calrevel and the optional subfolder on demand. Returns an empty
    ''' string when the resulting folder still does not exist or the check throws.
    ''' </summary>
    Friend Overrides Function GetDataPath(ByVal subdirectoryName As String) As String
        Dim appDataDirectory As String
        'Try CommonAppData - default for install share version
        appDataDirectory = ConfigProgFiles.GetAppDataDirectory()

        IOUtils.CreateFolderIfNotExists(appDataDirectory)

        If Not String.IsNullOrEmpty(subdirectoryName) Then
            appDataDirectory = Path.Combine(appDataDirectory, subdirectoryName)
            IOUtils.CreateFolderIfNotExists(appDataDirectory)
        End If

        Try
            If Not String.IsNullOrEmpty(appDataDirectory) AndAlso Directory.Exists(appDataDirectory) Then
                Return IOUtils.AppendFolderSeparator(appDataDirectory)
            Else
                Return String.Empty
            End If
        Catch
            Return String.Empty
        End Try
    End Function

    Private Shared Function GetAppDataDirectory() As [String]
        Dim appDataDirectory As String
        appDataDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        appDataDirectory = Path.Combine(appDataDirectory, "Calrevel")

        IOUtils.CreateFolderIfNotExists(appDataDirectory)

        Return IOUtils.AppendFolderSeparator(appDataDirectory)
    End Function
End Class
