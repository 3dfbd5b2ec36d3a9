Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Globalization

''' <summary>
''' Class to manage configuration data source access.
''' Has been extracted from the legacy Config Class
''' </summary>
Friend Class ConfigBase
    Implements IConfigProvider

    ''' <summary>
    ''' Shared across all instances and app ids. It is Nothing until HasAppSwitch first runs with a
    ''' non-empty id, and then it stays fixed for the process.
    ''' </summary>
    Private Shared _hasAppSwitch As Boolean?

#Region "INI Files"

    ''' <summary>
    ''' Gets the INI file setting.
    ''' When there is no INI entry, creates one with the default value.
    ''' </summary>
    ''' <param name="appName"></param>
    ''' <param name="section"></param>
    ''' <param name="setting"></param>
    ''' <param name="defaultValue"></param>
    ''' <returns>SELECTed string value</returns>
    ''' <remarks></remarks>
    Friend Overridable Function GetIniSetting(ByVal appName As String, ByVal section As String, _
        ByVal setting As String, ByVal defaultValue As String) As String _
        Implements IConfigProvider.GetIniSetting

        ' defaultValue is returned without any write when no INI file can be located or created.
        Dim fileName As String = Me.GetIniFileName(appName)
        If String.IsNullOrEmpty(fileName) Then
            Return defaultValue
        End If

        ' Reading with an empty default makes a missing entry and a blank entry look the same, so
        ' a blank entry is also overwritten with defaultValue.
        Dim result As String = Me.GetIniSetting(appName, section, setting, "", fileName)

        If String.IsNullOrEmpty(result) = True Then
            'set the INI entry to the default value
            Me.SetIniSetting(appName, section, setting, defaultValue, fileName)
            Return defaultValue
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns the target INI file for the specified AppID - does not validate if the file
    ''' was created or exists.
    ''' </summary>
    ''' <param name="appName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function GetIniFileName(ByVal appName As String) As String
        ' GetDataPath returns only a folder that exists, so an empty result falls back to the
        ' executable's folder.
        Dim dataPath As String = Me.GetDataPath("Config")
        If String.IsNullOrEmpty(dataPath) Then
            dataPath = Me.GetAppPath
        ElseIf System.IO.Directory.Exists(dataPath) = False Then
            LogMessageToEventLog("Calrevel", "Failed to create Calrevel Config directory at " & dataPath, Nothing)
            Return String.Empty
        End If

        ' appName Forms gives <data path>\Config\Forms.ini. Calling this method can create both
        ' the folder and the file.
        Dim iniFilePath As String = System.IO.Path.Combine(dataPath, String.Concat(appName, ".ini"))

        ' The sample copy must run before the file is created. CopySampleIniIfExists does nothing
        ' once the target exists, so creating the empty file first would hide the sample.
        Me.CopySampleIniIfExists(iniFilePath, appName) 'copy the ini file to the data path if it exists
        If String.IsNullOrEmpty(iniFilePath) = False AndAlso System.IO.File.Exists(iniFilePath) = False _
        AndAlso IOUtils.CreateFileSafe(iniFilePath) = False Then
            LogMessageToEventLog("Calrevel", "Failed to create INI file at " & iniFilePath, Nothing)
            Return String.Empty
        End If

        Return iniFilePath
    End Function

    ''' <summary>
    ''' Gets the INI file setting from the specified INI file.
    ''' </summary>
    ''' <param name="appName"></param>
    ''' <param name="section"></param>
    ''' <param name="setting"></param>
    ''' <param name="defaultValue"></param>
    ''' <param name="fileName"></param>
    ''' <returns>
    ''' SELECTed string value or DefaultValue if no section was found
    ''' </returns>
    ''' <remarks></remarks>
    Friend Overridable Function GetIniSetting(ByVal appName As String, ByVal section As String, _
        ByVal setting As String, ByVal defaultValue As String, ByVal fileName As String) As String _
        Implements IConfigProvider.GetIniSetting

        If String.IsNullOrEmpty(fileName) Then
            Return defaultValue
        End If

        ' A Nothing default is passed to the API as "".
        If defaultValue Is Nothing Then
            defaultValue = ""
        End If

        'loop because of CDROM process timeout issues
        Dim bufferSize As Integer = 100
        Dim count As Integer
        Dim output As String
        Do
            ' The string's length must match the size passed to the API, which writes into it.
            output = New String(" "c, bufferSize)
            count = ConfigBase.NativeMethods.GetPrivateProfileString(section, setting, defaultValue, output, bufferSize, fileName)
            ' GetPrivateProfileString reports truncation by returning size - 1. A count of 99 from
            ' the 100-character buffer doubles the buffer to 200 and reads again. A value exactly
            ' 99 characters long also costs one extra read, which returns 99 against 199 and
            ' exits.
            If count = bufferSize - 1 Then
                bufferSize = bufferSize * 2
            Else
                Exit Do
            End If
        Loop

        ' count excludes the terminating NUL, so only the value or the default is returned.
        Return output.Substring(0, count)

    End Function

    ''' <summary>
    ''' Checks for the existence of a sample ini corresponding to the specified app name
    ''' in the appropriate folder location and will copy the file to the specified target
    ''' file name if it exists
    ''' </summary>
    ''' <param name="targetFileName">The target file name that the Sample_{app}.ini will be copied to
    ''' if the Sample_{app}.ini file is found</param>
    ''' <param name="appName">The application name to be tested for to determine whether a
    ''' Sample_{app}.ini file exists</param>
    ''' <remarks>The process in looking for the sample ini file will mirror the process of
    ''' checking for a vdf file - the local and server paths will be checked</remarks>
    Protected Overridable Sub CopySampleIniIfExists(ByVal targetFileName As String, ByVal appName As String)
        If System.IO.File.Exists(targetFileName) = True Then
            Exit Sub
        End If

        Dim sampleFileName As String
        Dim appPath As String = Me.GetAppPath
        'check default folder for sample ini
        sampleFileName = System.IO.Path.Combine(appPath, "Sample_" & appName & ".ini")
        If System.IO.File.Exists(sampleFileName) = False AndAlso System.IO.File.Exists(sampleFileName) = False Then
            'check /Config folder for sample ini
            sampleFileName = IOUtils.AppendFolderSeparator(System.IO.Path.Combine(appPath, "Config")) & "Sample_" & appName & ".ini"
            If System.IO.File.Exists(sampleFileName) = False Then
                'check the data path folder for sample ini
                sampleFileName = System.IO.Path.Combine(Me.GetDataPath("Config"), "Sample_" & appName & ".ini")
                If System.IO.File.Exists(sampleFileName) = False Then
                    sampleFileName = String.Empty
                End If
            End If
        End If

        If String.IsNullOrEmpty(sampleFileName) = False Then
            Try
                ' File.Copy does not overwrite, so it throws if the target appeared in the
                ' meantime. Any copy failure leaves the caller to create an empty file.
                System.IO.File.Copy(sampleFileName, targetFileName)
            Catch ex As Exception
                'do nothing if the Sample_{app}.ini file was not copied
                'this should be fine since an empty ini file will be generated by the calling function.
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets a single INI entry value in a specific application INI file
    ''' </summary>
    ''' <param name="appName"></param>
    ''' <param name="section"></param>
    ''' <param name="setting"></param>
    ''' <param name="value"></param>
    ''' <returns>True if value SET OK</returns>
    ''' <remarks></remarks>
    Friend Overridable Function SetIniSetting(ByVal appName As String, ByVal section As String, _
        ByVal setting As String, ByVal value As String) As Boolean Implements IConfigProvider.SetIniSetting

        Dim fileName As String = ""
        fileName = Me.GetIniFileName(appName)
        If fileName = "" Then
            Return False
        End If

        ' GetIniFileName returns a path only once the file exists or its creation was reported as
        ' successful.
        If System.IO.File.Exists(fileName) = False Then Return False

        Return Me.SetIniSetting(appName, section, setting, value, fileName)
    End Function

    ''' <summary>
    ''' Sets a single INI entry value in a specific INI file
    ''' </summary>
    ''' <param name="section"></param>
    ''' <param name="setting"></param>
    ''' <param name="value"></param>
    ''' <param name="fileName"></param>
    ''' <returns>True if value SET OK</returns>
    ''' <remarks></remarks>
    Friend Overridable Function SetIniSetting(ByVal appName As String, ByVal section As String, _
        ByVal setting As String, ByVal value As String, ByVal fileName As String) As Boolean Implements IConfigProvider.SetIniSetting

        'Return False if the file name parameter is nothing
        If String.IsNullOrEmpty(fileName) Then Return False

        ' WritePrivateProfileString would create a missing file. This check restricts writes to
        ' files that already exist.
        If System.IO.File.Exists(fileName) = False Then Return False

        Try
            Dim ret As Integer = ConfigBase.NativeMethods.WritePrivateProfileString(section, setting, value, fileName)

            'try to clear ini file on local drive
            If ret = 0 Then
                IOUtils.ClearFileReadOnly(fileName)
                ret = ConfigBase.NativeMethods.WritePrivateProfileString(section, setting, value, fileName)
            End If

            Return ret <> 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gets an entire section from the INI file as a formatted string output in the input string provided
    ''' </summary>
    ''' <param name="sectionName">Name of section to obtain</param>
    ''' <param name="iniFile">Ini File to read section from</param>
    ''' <returns>Section content OR Null string if section does not exist</returns>
    Friend Overridable Function GetIniSection(ByRef sectionName As String, ByRef iniFile As String) As String _
        Implements IConfigProvider.GetIniSection

        Dim charCount As Integer
        Dim numChars As Integer = 1024

        'Loop through and read a section value with a size double the previous
        Do
            Dim buffer As String = New String(Chr(0), numChars)
            charCount = ConfigBase.NativeMethods.GetPrivateProfileSection(sectionName, buffer, numChars, iniFile)

            'Assign the string if return value is not equal to numChars-2
            If charCount <> numChars - 2 Then
                ' The kept text is the section's key=value lines separated by NUL characters.
                ' GetAppSwitch splits on NUL and trims trailing ones.
                buffer = Left$(buffer, charCount)
                Return buffer
            End If
            numChars = numChars * 2

        Loop

    End Function

#End Region

    ''' <summary>
    ''' Checks the Calrevel registry key values for Install path
    ''' </summary>
    ''' <returns>Path or Null String if registry key values do not exist</returns>
    ''' <remarks>May be replaced eventually with a more user friendly data source</remarks>
    Friend Overridable Function GetCalrevelInstallPathFromReg() As String Implements IConfigProvider.GetCalrevelInstallPathFromReg
        'This is the preferred and expected installation path for version 7.0 and higher
        'Calrevel Client installations in the HKLM\Software registry location
        Dim calrevelRegPath As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\ValvaRenClient"

        'This is the preferred and expected installation path for version 7.0 and higher
        'Calrevel64/32 bit installations in the HKLM\Software\Wow6432Node registry location
        Dim calrevel3264BitRegPath As String = "Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\ValvaRenClient"

        'This is the preferred and required key for version 7.0 and higher
        Dim calrevelInstallRegKey As String = "InstallLocation"

        Dim calrevelInstallPath As String = ""

        Dim rkCalrevelInstall As Microsoft.Win32.RegistryKey = Nothing

        Try
            ' In a 32-bit process on 64-bit Windows this path is redirected to the Wow6432Node
            ' view. The second path lets a 64-bit process read a 32-bit install.
            rkCalrevelInstall = Me.OpenRegKey(calrevelRegPath)

            If rkCalrevelInstall IsNot Nothing Then
                calrevelInstallPath = CStr(rkCalrevelInstall.GetValue(calrevelInstallRegKey))
            Else
                rkCalrevelInstall = Me.OpenRegKey(calrevel3264BitRegPath)
                If rkCalrevelInstall IsNot Nothing Then
                    calrevelInstallPath = CStr(rkCalrevelInstall.GetValue(calrevelInstallRegKey))
                End If
            End If
        Catch ex As Exception
            LogMessageToEventLog("Calrevel", ex.ToString(), Nothing, "Failed to access the Calrevel install registry keys.")
        Finally
            ' At most one key is open here, because the second is opened only when the first
            ' returned Nothing.
            If rkCalrevelInstall IsNot Nothing Then
                rkCalrevelInstall.Close()
                rkCalrevelInstall = Nothing
            End If
        End Try


        ' The folder is returned, with a trailing separator, only when it exists; else "" lets the caller probe.
        If String.IsNullOrEmpty(calrevelInstallPath) = False Then
            Try
                If System.IO.Directory.Exists(calrevelInstallPath) Then
                    Return IOUtils.AppendFolderSeparator(calrevelInstallPath)
                End If
                calrevelInstallPath = ""

            Catch
                calrevelInstallPath = ""

            End Try
        Else
            LogMessageToEventLog("Calrevel", "The Calrevel install path returned an empty value.", Nothing, _
                "Failed to access the Calrevel Install registry keys.")
        End If

        Return calrevelInstallPath

    End Function

    Protected Overridable Function OpenRegKey(ByVal key As String) As Microsoft.Win32.RegistryKey
        ' The key is opened with query rights only, so no write access to HKLM is needed. A
        ' missing key returns Nothing.
        Return Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, Microsoft.Win32.RegistryKeyPermissionCheck.Default, System.Security.AccessControl.RegistryRights.QueryValues)
    End Function

#Region "Db Manager Config - Local Cache Support"
    ''' <summary>
    ''' Returns the config properties object for the supplied Windows AppId.
    ''' </summary>
    ''' <param name="appName">Name of Windows app requiring configProperties object e.g. Forms</param>
    ''' <returns>The serialized configProperties object
    ''' </returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' [Calrevel Merge Algorithm]   Creation.
    ''' </history>
    Friend Overridable Function GetConfigData(ByVal appName As String) As String Implements IConfigProvider.GetConfigData
        ' ------------------------------------------------------------------------------------
        ' CORRECT MODE - NEW CONTROL CONFIGURATION
        ' ------------------------------------------------------------------------------------

        'Supports legacy Local calrevel.vdf and New Control configuration cache folders/files

        'Operation:
        'You must manually run the Calrevel5 Client software at all client workstations
        'Databases will be created and EXE components will be installed and licenced
        'Local files will be used to serve config information to the clients

        Dim strServerDBControlTemp As String = ""
        Dim strServerDBControl As String = ""
        Dim strLocalDBControl As String = ""
        Dim strLocalVDFName As String = ""
        Dim lngErrorNumber As Integer = 0
        Dim strErrorDesc As String = ""
        Dim strServerConfigContent As String = ""
        Dim strLocalConfigContent As String = ""
        Dim boolLocalFileRefresh As Boolean = False

        Dim localCachePath As String = ""

        'VDF Probing server path yields null result - Assume Legacy Local Mode
        'NB: Legacy local mode (pre-configDb server file probing) is supported for 
        'cases when the CalrevelLocal client MSI has not been run.
        strServerDBControlTemp = Me.GetConfigServerPath(appName)

        ' An empty server path selects legacy local mode. That mode only reads <root>\ConfigDB\
        ' and never writes a cache file.
        If String.IsNullOrEmpty(strServerDBControlTemp) = True Then
            ' ------------------------------------------------------------------------------------
            ' LEGACY LOCAL MODE FOR READING LOCAL CONFIG DATABASE ONLY - KEEP ON STANDBY
            ' ------------------------------------------------------------------------------------

            'Ok Local only mode - Try get vdf for the appname and return the content of the file
            'Local cache DBControl folder must contin a cache file for the app in order to read anything
            localCachePath = GetLocalConfigDBPath()
            strLocalVDFName = VDFUtils.GetOverrideVDFName(localCachePath, appName)
            If strLocalVDFName = String.Empty Then
                Me.LogMessage("CalrevelConfigUtility", "The local file CALREVEL.vdf at '" & localCachePath & "' does not exist - Legacy configuration mode cannot be used.", Nothing)
                Return ""
            Else
                Me.LogMessage("CalrevelConfigUtility", "Local configuration mode is being used with file '" & strLocalVDFName & "'.  To avoid local config mode ensure the Calrevel Client Common Components are installed.", Nothing)
                VDFUtils.ReadConfig(localCachePath & strLocalVDFName, strLocalConfigContent)
                Return strLocalConfigContent
            End If
        End If

        'Confirm which cache folder the server file path should read/write to 
        localCachePath = GetLocalCachePathFromServerPath(strServerDBControlTemp)

        'Get the local file name to read from 
        strLocalVDFName = VDFUtils.GetOverrideVDFName(localCachePath, appName)
        VDFUtils.ReadConfig(localCachePath & strLocalVDFName, strLocalConfigContent)
        'Cache for the local drive 
        boolLocalFileRefresh = VDFUtils.IsLocalConfigRefreshRequired(localCachePath & strLocalVDFName, strLocalConfigContent)

        ' The server copy is read only when the local cache is due for refresh. Otherwise the
        ' cached content is returned without touching the server.
        If boolLocalFileRefresh Then
            Try
                'Dont cache unless the server config path exists. This may not be the case 
                'during testing or in field due to user error
                If Not System.IO.Directory.Exists(strServerDBControlTemp) Then
                    Me.LogMessage("CalrevelConfigUtility", "Error reading server vdf content. The file derived via VDF Probing: '" _
                    & strServerDBControl & "' for AppId: '" & appName _
                    & "' does not exist or is inaccessible. Error: " & lngErrorNumber _
                    & " Desc: " & strErrorDesc & ControlChars.CrLf _
                    & ". Local Cache will not be refreshed ", Nothing)
                    GoTo localRead
                Else
                    strServerDBControl = VDFUtils.GetOverrideVDFName(strServerDBControlTemp, appName)
                    VDFUtils.ReadConfig(strServerDBControlTemp & strServerDBControl, strServerConfigContent)
                End If
            Catch
            End Try
        End If

localRead:
        ' If neither source has content, "" is returned. If only local content exists, it is
        ' returned, and the cache file is rewritten when a refresh was due. Server content always
        ' wins and is written to the cache when it differs or when a refresh was due.
        If strServerConfigContent = "" And strLocalConfigContent = "" Then
            Me.LogMessage("CalrevelConfigUtility", "Error reading server and local vdf content for AppId: '" & appName & "'. Local file: '" & strLocalVDFName & "'. Server file: '" & strServerDBControl & "'", Nothing)
            Return ""
        ElseIf strServerConfigContent = "" Then
            If boolLocalFileRefresh Then VDFUtils.WriteConfig(appName, strLocalConfigContent, localCachePath & strLocalVDFName)
            Return strLocalConfigContent
        Else
            ' The cache file is written under the server's file name strServerDBControl, not under
            ' strLocalVDFName.
            If strLocalConfigContent <> strServerConfigContent Or boolLocalFileRefresh Then VDFUtils.WriteConfig(appName, strServerConfigContent, localCachePath & strServerDBControl)
            Return strServerConfigContent
        End If

    End Function

    Protected Overridable Function GetLocalConfigCachePath() As String
        'Local components path
        Dim localCachePath As String = Me.GetDataPath("Config")
        ' The result is <data path>\Config\Cache\, created if missing.
        localCachePath = System.IO.Path.Combine(localCachePath, "Cache")
        IOUtils.CreateFolderIfNotExists(localCachePath)

        Return IOUtils.AppendFolderSeparator(localCachePath)
    End Function

    Protected Overridable Function GetLocalConfigDBPath() As String
        'Common Components path - \COMMON\ConfigDB
        Dim localCachePath As String = Me.GetCalrevelRootPath(False, False)
        IOUtils.CreateFolderIfNotExists(localCachePath)

        ' The result is <root>\ConfigDB\. The root folder is also created if missing.
        localCachePath = System.IO.Path.Combine(localCachePath, "ConfigDB")
        IOUtils.CreateFolderIfNotExists(localCachePath)

        Return IOUtils.AppendFolderSeparator(localCachePath)

    End Function
    ''' <summary>
    ''' Determines the associated LOCAL cache file path which can be used to read and write config
    ''' from the server for the 'remote' server path provided.
    ''' If the path does not yet exists it will be created.
    ''' </summary>
    ''' <param name="serverPath">A valid string path to a server cache</param>
    ''' <remarks></remarks>
    Private Function GetLocalCachePathFromServerPath(ByVal serverPath As String) As String
        Dim serverName As String
        Dim localCachePath As String = ""
        Dim vdfFolder As String

        ' A path shorter than three characters returns "".
        If Len(serverPath) < 3 Then Return ""

        'truncates trailing back slash
        Dim serverPath2 As String
        ' The trailing separator is removed first so the last-folder extraction below does not
        ' yield an empty name.
        If Right(serverPath, 1) = "\" Then
            serverPath2 = Mid(serverPath, 1, Len(serverPath) - 1)
        Else
            serverPath2 = serverPath
        End If

        'extract the server/drive name from the path
        If Left(serverPath2, 2) = "\\" Then
            serverName = Mid(serverPath2, 3, InStr(3, serverPath2, "\", CompareMethod.Text) - 3)
        ElseIf InStr(1, serverPath2, ":", CompareMethod.Text) <> 0 Then
            serverName = Mid(serverPath2, 1, InStr(1, serverPath2, ":", CompareMethod.Text) - 1)
        Else
            serverName = Mid(serverPath2, 1, InStr(1, serverPath2, "\", CompareMethod.Text) - 1)
        End If

        'extract the system folder path from the server path
        vdfFolder = Mid(serverPath2, InStrRev(serverPath2, "\") + 1)

        'create the cache folder structure
        localCachePath = IOUtils.AppendFolderSeparator(GetLocalConfigCachePath()) & serverName   'e.g C:\temp\SERVERNAME
        IOUtils.CreateFolderIfNotExists(localCachePath)

        localCachePath = IOUtils.AppendFolderSeparator(localCachePath) & vdfFolder
        IOUtils.CreateFolderIfNotExists(localCachePath)

        Return IOUtils.AppendFolderSeparator(localCachePath)
    End Function

    ''' <summary>
    ''' Gets the serverPath of the calrevel config folder on the source/intended server
    ''' </summary>
    ''' <returns>Returns the server path expected to house the intended configuration folder
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' [Calrevel Merge Algorithm]   Creation.
    ''' </history>
    Protected Overridable Function GetConfigServerPath(ByVal appName As String) As String
        ' The result always ends with a separator. It is "" when no DBCONTROLFOLDER entry is found
        ' or when any exception occurs.
        Dim dbControlFolder As String

        Try
            'First parses the default vdf for the appropriate server folder
            dbControlFolder = GetDBControlFolder(appName)

            'Continues the Legacy Calrevel vdf probing function if the DBCONTROL tag value
            'from the default vdf path returns a null string - NOTE: UNCERTAIN THIS IS STILL RELEVANT
            If dbControlFolder = "" Then
                ' This second lookup uses appName itself as the database type.
                dbControlFolder = Me.GetDBControlFolderForDBType(appName)
            End If


            ' ------------------------------------------------------------------------------------
            ' NOTE: FALL THROUGH IF NOTHING FOUND- KEEP VERSION SPECIFIC BEHAVIOUR CONSTANT:
            ' ------------------------------------------------------------------------------------

            'Return the dbControlFolder if it has one
            If dbControlFolder <> String.Empty Then
                Return IOUtils.AppendFolderSeparator(dbControlFolder)
            Else
                Me.LogMessage("CalrevelConfigUtility", "No DBControl Folder path returned using VDF probing for AppName: " & appName & ". Consult associated error logs for more detail.", Nothing)
                Return ""
            End If

        Catch
            Return ""
        Finally
        End Try

    End Function

    Private Function GetDBControlFolderForDBType(ByVal databaseType As String) As String
        Return Me.GetDBControlFolderName(databaseType)
    End Function


    ''' <summary>
    ''' Gets the DBControl folder for the correct Type, in order to check if anything
    ''' has been 'upgraded' or the control files are out of sync.
    ''' </summary>
    ''' <returns>Returns a string containing the full path to the DBControl folder if
    '''          OK, Nothing String if the folder does not exist</returns>
    ''' <remarks>
    ''' This function does the default-DB-sub-folder to DB-specific-folder mapping:
    ''' </remarks>
    ''' <history>
    ''' [Calrevel Merge Algorithm]   Creation.
    ''' </history>
    Protected Overridable Function GetDBControlFolder(ByVal appId As String) As String
        Dim dbType As String = ""

        dbType = Me.GetDBTypeFromAppId(appId)

        Return Me.GetDBControlFolderName(dbType)
    End Function


    ''' <summary>
    ''' Gets the application database type using the specified app name
    ''' </summary>
    ''' <param name="appId"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' This function ensures that the appropriate .INI entry exists and updates the
    ''' local entry from that found in \_INSTALL\AppControl.ini which should be the
    ''' most up-to-date entry.
    ''' </remarks>
    ''' <history>
    ''' [Calrevel Merge Algorithm]   Creation.
    ''' </history>
    Friend Overridable Function GetDBTypeFromAppId(ByVal appId As String) As String Implements IConfigProvider.GetDBTypeFromAppId
        Dim appControlIniPath As String = ""

        Dim sourceAppControlIniPath As String = ""
        Dim dbType As String = ""

        'Get the common components Appcontrol.ini entry

        appControlIniPath = GetCalrevelRootPath(False, False)
        appControlIniPath = System.IO.Path.Combine(appControlIniPath, "Control\AppControl.ini")

        'Verify whether an entry exists for the DB type and if so return the value
        If System.IO.File.Exists(appControlIniPath) = True Then
            dbType = GetIniSetting("", "APPDATABASETYPE", appId, "", appControlIniPath).Trim
            If dbType <> "" Then
                'Existing entry found
                Return dbType
            End If
        End If

        Try
            'Use the upgrade source folder to direct the entry to the most up to date source folder
            sourceAppControlIniPath = Me.GetAppUpgradeSourceFolder & "_INSTALL\AppControl.ini"
            dbType = GetIniSetting("", "APPDATABASETYPE", appId, "", sourceAppControlIniPath).Trim

            'If the DbType value exists then return it, otherwise continue to fallback method
            If dbType <> "" Then
                'Copy the value to the local Calrevel installation
                SetIniSetting("", "APPDATABASETYPE", appId, dbType, appControlIniPath)

                Return dbType
            End If

        Catch
        End Try

        'Fallback method if all else fails
        Return appId
    End Function

    Public Function HasAppSwitch(ByVal appId As String) As Boolean Implements IConfigProvider.HasAppSwitch
        ' Only the first non-empty appId is evaluated. Later calls return the cached answer even
        ' for a different appId. An empty appId before that returns False without caching
        ' anything.
        If String.IsNullOrEmpty(appId) = False AndAlso _hasAppSwitch.HasValue = False Then
            appId = Me.GetDBTypeFromAppId(appId)
            Dim iniSection As String = Me.GetAppSwitchIniSection(appId)
            _hasAppSwitch = String.IsNullOrEmpty(iniSection) = False
        End If

        If _hasAppSwitch.HasValue = False Then
            Return False
        End If

        Return _hasAppSwitch.Value
    End Function

    ''' <summary>
    ''' Gets the available app switch dbs
    ''' </summary>
    ''' <returns>Sub database names with corresponding app switch databases</returns>
    ''' <remarks>
    ''' </remarks>
    Friend Function GetAppSwitch(ByVal appId As String) As List(Of String) Implements IConfigProvider.GetAppSwitch
        Return Me.GetAppSwitch(appId, False)
    End Function

    Friend Function GetAppSwitch(ByVal appId As String, ByVal getSwitchConnection As Boolean) As List(Of String)
        ' Returns Nothing, not an empty list, for an empty id or a missing section.
        If String.IsNullOrEmpty(appId) = True Then Return Nothing

        appId = Me.GetDBTypeFromAppId(appId)
        Dim iniSection As String = Me.GetAppSwitchIniSection(appId)

        If String.IsNullOrEmpty(iniSection) = False Then
            ' The section text "SUBA=conn1<NUL>SUBB=conn2<NUL>" becomes {"SUBA=conn1",
            ' "SUBB=conn2"}. It becomes {"SUBA", "SUBB"} when connections are not requested.
            Dim appSwitch As New List(Of String)(iniSection.TrimEnd(New Char() {Convert.ToChar(0)}).Split(New Char() {Convert.ToChar(0)}))

            If getSwitchConnection = False Then
                For i As Integer = 0 To appSwitch.Count - 1
                    ' An entry with no "=" or starting with "=" is kept unchanged.
                    If appSwitch(i).IndexOf("=") > 0 Then
                        appSwitch(i) = appSwitch(i).Split(New Char() {"="c})(0).Trim
                    End If
                Next
            End If

            Return appSwitch
        End If

        Return Nothing
    End Function

    Private Function GetAppSwitchIniSection(ByVal appId As String) As String
        If String.IsNullOrEmpty(appId) = True Then Return Nothing

        Dim dbType As String = Me.GetDBTypeFromAppId(appId)
        If String.IsNullOrEmpty(dbType) = True Then Return Nothing

        Dim appControlIniPath As String = ""

        appControlIniPath = Me.GetCalrevelRootPath(False, False)
        appControlIniPath = System.IO.Path.Combine(appControlIniPath, "Control\AppControl.ini")

        Dim strIniSection As String = ""
        If System.IO.File.Exists(appControlIniPath) = True Then
            ' The section name is the database type plus DATABASES, e.g. FORMSDATABASES for type
            ' FORMS. The upgrade source file is read only when the local section is empty, and its
            ' section is not copied back.
            strIniSection = Me.GetIniSection(dbType & "DATABASES", appControlIniPath).Trim
        End If

        If String.IsNullOrEmpty(strIniSection) = True Then
            Try
                Dim sourceAppControlIniPath As String = ""
                sourceAppControlIniPath = Me.GetAppUpgradeSourceFolder & "_INSTALL\AppControl.ini"

                strIniSection = Me.GetIniSection(dbType & "DATABASES", sourceAppControlIniPath).Trim

            Catch
            End Try
        End If

        Return strIniSection
    End Function

    Public Overridable Function SetAppConnection(ByVal appId As String, ByVal appConnection As String) As Boolean Implements IConfigProvider.SetAppConnection
        ' Overridable. The base implementation stores nothing and always returns False.
        Return False
    End Function

    ''' <summary>
    ''' Gets the upgrade sourceserverpath from LocalControl.ini
    ''' </summary>
    ''' <returns>The path of the root folder of the sources to be upgraded onto the target</returns>
    ''' <remarks>
    ''' Locates the server path of the source i.e SERVERNAME\Product\Setup\ folder content
    ''' that will be used to upgrade the current Local Calrevel working folder.
    ''' </remarks>
    Private Function GetAppUpgradeSourceFolder() As String

        Dim calrevelControlIni As String

        'Get the Calrevel root path
        calrevelControlIni = Me.GetCalrevelRootPath(False, False)
        calrevelControlIni = System.IO.Path.Combine(calrevelControlIni, "Control\LocalControl.ini")

        Dim appUpgradeResult As String
        ' Reads APPUPGRADESOURCEFOLDER from section CONTROL of LocalControl.ini. Callers append
        ' _INSTALL\AppControl.ini directly to the result, so the separator added below is
        ' required.
        appUpgradeResult = Me.GetIniSetting("", "CONTROL", "APPUPGRADESOURCEFOLDER", "", calrevelControlIni).Trim

        'Returns the path with a trailing backslash
        Return (IOUtils.AppendFolderSeparator(appUpgradeResult))

    End Function

    Protected Overridable Function GetDBControlFolderName(ByVal databaseType As String) As String
        If String.IsNullOrEmpty(databaseType) = True Then Return String.Empty

        Dim localControlIniPath As String = ""

        localControlIniPath = Me.GetCalrevelRootPath(False, False)
        localControlIniPath = System.IO.Path.Combine(localControlIniPath, "Control\LocalControl.ini")

        'Check that the LocalControl.ini exists in case this function has fired for a DB
        'Type for which a DB subfolder has not yet been created
        If System.IO.File.Exists(localControlIniPath) = False Then Return String.Empty

        'Gets the DBControlFolder_<DBTYPE> for the specific database
        Dim iniEntry As String
        ' The type is trimmed and upper-cased with the invariant culture, so " forms" looks up
        ' DBCONTROLFOLDER_FORMS in section CONTROL.
        iniEntry = "DBCONTROLFOLDER_" & databaseType.Trim.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
        Dim appDBControlFolder As String
        ' Only the INI value is returned. The folder it names is not checked for existence.
        appDBControlFolder = Me.GetIniSetting("", "CONTROL", iniEntry, "", localControlIniPath)

        'If nothing exists in the INI then return an empty string
        If appDBControlFolder = "" Then Return String.Empty

        'Otherwise use the value from the INI to point to the control folder
        appDBControlFolder = IOUtils.AppendFolderSeparator(appDBControlFolder)

        'Returns the path with a trailing backslash
        Return (appDBControlFolder)

    End Function

    ''' <summary>
    ''' The <see cref="GetCalrevelRootPath"/> function determines the root folder of the Calrevel
    ''' installation regardless of the current Application and is needed to access any config
    ''' information from the Calrevel file system without returning any application-specific path.
    ''' </summary>
    ''' <param name="onlyIfExists">Specifies whether to test for file or folder existence</param>
    ''' <param name="excludeSharePaths">Specifies whether to exclude network share paths and only
    ''' search for local paths</param>
    ''' <returns>Returns RootPath with TrailingBacklash, Null string if could not find required
    ''' Calrevel installation files/folders </returns>
    ''' <remarks>To locate the Calrevel Working folder we need to probe for the default
    ''' control vdf file and extract the server path from there, OR alternatively use the legacy
    ''' Calrevel.vdf file under RootPath. These files should contain folder references 
    ''' to the appropriate DBControl folder for the current system. This function will be 
    ''' called by every other function that reads/writes from the Local package cache
    ''' The function will carry out the probe based on the OnlyIfExists property provided.
    ''' The local package cache may not have been created at the time of the function call</remarks>
    Friend Overridable Function GetCalrevelRootPath(ByVal onlyIfExists As Boolean, ByVal excludeSharePaths As Boolean) As String Implements IConfigProvider.GetCalrevelRootPath
        Dim calrevelRegPath As String
        Dim calrevelRootPath As String

        'Returns the install path from the registry if available
        calrevelRegPath = Me.GetCalrevelInstallPathFromReg()

        If String.IsNullOrEmpty(calrevelRegPath) = False Then
            Return calrevelRegPath
        End If

        Try
            Const DEFAULTVDF As String = "visVersionChk.control"

            Dim pathsChecked As New List(Of String)
            Dim pathsString As String = String.Empty

            ' excludeSharePaths is passed on as localDriveOnly, so it skips the \\<host
            ' name>\Calrevel\ share but not the drives.
            calrevelRegPath = IOUtils.AppendFolderSeparator(ProbeCalrevelDirectories(pathsChecked, excludeSharePaths))
            If String.IsNullOrEmpty(calrevelRegPath) Then
                For Each path As String In pathsChecked
                    pathsString = pathsString & path & System.Environment.NewLine
                Next
                ' Problems here go to the event log, not LogMessage. LogMessage finds its folder
                ' through GetDataPath, which calls back into this method.
                LogMessageToEventLog("Calrevel", "Paths Checked: " & pathsString, Nothing, _
                    "Failed to probe for Calrevel Install location using file system probing")

                'Try using the registry path for the default vdf path
                calrevelRegPath = Me.GetCOMRegPath(DEFAULTVDF, Config.COMType.DLL)

                'Get the location of the appcontrol.ini file..
                If String.IsNullOrEmpty(calrevelRegPath) = False Then
                    Dim fileInfo As System.IO.FileInfo = New System.IO.FileInfo(calrevelRegPath)
                    If fileInfo IsNot Nothing Then
                        calrevelRegPath = fileInfo.DirectoryName
                        If String.IsNullOrEmpty(calrevelRegPath) = False AndAlso System.IO.Directory.Exists(calrevelRegPath) Then
                            calrevelRootPath = IOUtils.AppendFolderSeparator(calrevelRegPath)
                            ' Exit Try skips the assignment below, so the folder holding the
                            ' registered component becomes the root path.
                            Exit Try
                        End If
                    End If
                End If

                If onlyIfExists Then
                    calrevelRootPath = ""
                    Exit Try
                End If

                'Do not probe anything further but rather only EventLog the problem and return a place holder
                'This function is only required if the DBCONTROL folder is not present and we are trying to 
                ' set up the initial environment
                LogMessageToEventLog("Calrevel", "Failed to probe for Calrevel Install location using visVersionChk registry path", Nothing)

                'Fall through - root path will default to application installed path but this must be separate to app config path functions
                'This is to ensure that appID does not have any side effects on the common root path function
                calrevelRegPath = IOUtils.GetPathRootDrive(Me.GetAppPath)
                ' The fallback folder is not checked for existence.
                If String.IsNullOrEmpty(calrevelRegPath) = False Then
                    calrevelRegPath = System.IO.Path.Combine(calrevelRegPath, "Calrevel")
                    calrevelRegPath = IOUtils.AppendFolderSeparator(calrevelRegPath)
                    LogMessageToEventLog("Calrevel", "Path used: " & calrevelRegPath, Nothing, _
                        "Failed to probe for Calrevel Install location - defaulting to application root path.")
                End If
            End If

            ' This is reached after probing succeeded or after the drive fallback, and either
            ' result is copied into calrevelRootPath.
            If calrevelRegPath Is Nothing Then
                'if the Root Path is nothing then set to an empty string
                calrevelRegPath = String.Empty
            End If
            calrevelRootPath = calrevelRegPath

        Catch ex As System.Exception
            LogMessageToEventLog("Calrevel", ex.ToString(), Nothing, _
                "Unexpected exception encountered detecting Calrevel Install location")
            calrevelRootPath = ""
        End Try

        Return calrevelRootPath
    End Function

#Region "Calrevel root functions to consolidate in future"


    ''' <summary>
    ''' Searches specific file or folder names across the Calrevel fileserver to determine
    ''' the Calrevel installation setup 
    ''' It is possible that other programs could try to masquerade as Calrevel.... Check
    ''' this is the right folder to use based on Product Info
    ''' </summary>
    ''' <param name="pathsChecked">A list of paths that were checked as part of the
    '''  file system probing process</param>
    ''' <returns>Filesystem path or Nothing String if the probe fails and the
    ''' database cannot be verified</returns>
    ''' <remarks>
    ''' The first test to be conducted is whether the files exists on the Network.  
    '''  If this is true, the process stops
    ''' If this is false then, rather than testing a network folder, which may hang
    '''  (or indeed may not be available at all) only local drives are searched for the file,
    '''  in alphabetical order.  This ensures that a "standalone" working folder on a
    '''  local drive takes precendence over other working folders on other local drives.
    ''' Some or all of those drives may also be invalid.
    ''' </remarks>
    Private Function ProbeCalrevelDirectories(ByRef pathsChecked As List(Of String), _
                                           ByVal localDriveOnly As Boolean) As String
        Dim drives As System.IO.DriveInfo()

        drives = Me.GetLogicalDrives()

        Dim calrevelPath As String = String.Empty

        'Test the network for valid folder references
        calrevelPath = ProbeCalrevelDirectory("Control\LocalControl.ini", "", pathsChecked, _
            localDriveOnly, drives)
        If calrevelPath <> "" Then Return calrevelPath

        calrevelPath = ProbeCalrevelDirectory("", "Control", pathsChecked, localDriveOnly, drives)
        If calrevelPath <> "" Then Return calrevelPath

        calrevelPath = ProbeCalrevelDirectory("visVersionChk.dll", "", pathsChecked, localDriveOnly, drives)
        If calrevelPath <> "" Then Return calrevelPath

        calrevelPath = ProbeCalrevelDirectory("", "ConfigDB", pathsChecked, localDriveOnly, drives)
        If calrevelPath <> "" Then Return calrevelPath

        Return ""

    End Function

    Protected Overridable Function GetLogicalDrives() As System.IO.DriveInfo()
        Return System.IO.DriveInfo.GetDrives()
    End Function


    ''' <summary>
    ''' Gets the server path for the config DB server
    ''' It is possible that other programs could try to masquerade as Calrevel.... Check
    ''' this is the right folder to use based on Product Info
    ''' </summary>
    ''' <param name="fileName">Name of a file, which is known to exist under the
    ''' server path where the Calrevel files are located... E.g. "visVersionChk.dll"</param>
    ''' <param name="directoryName">Name of a directory, which is known to exist under the
    ''' server path where the Calrevel files are located...E.g. "ConfigDb"</param>
    ''' <param name="pathsChecked">A list of paths that were checked as part of the
    '''  file system probing process</param>
    ''' <returns>Filesystem path or Nothing String if the probe fails and the
    ''' database cannot be verified</returns>
    ''' <remarks>
    ''' The first test to be conducted is whether the files exists on the Network.  
    '''  If this is true, the process stops
    ''' If this is false then, rather than testing a network folder, which may hang
    '''  (or indeed may not be available at all) only local drives are searched for the file,
    '''  in alphabetical order.  This ensures that a "standalone" working folder on a
    '''  local drive takes precendence over other working folders on other local drives.
    ''' Some or all of those drives may also be invalid.
    ''' </remarks>
    Private Shared Function ProbeCalrevelDirectory(ByVal fileName As String, _
                                                ByVal directoryName As String, _
                                                ByRef pathsChecked As List(Of String), _
                                                ByVal localDriveOnly As Boolean, _
                                                ByVal drives As System.IO.DriveInfo() _
                                               ) As String
        Dim testCalrevelPath As String = String.Empty

        ' Unless only local drives are requested, the \\<host name>\Calrevel\ share of this machine
        ' is tried before any drive.
        If localDriveOnly = False Then
            'First find out if any \\MACHINENAME\Calrevel location works
            Dim machineName As String = System.Net.Dns.GetHostName()

            testCalrevelPath = "\\" & machineName & "\Calrevel\"
            ' fileName takes precedence over directoryName. With both empty, the Calrevel folder
            ' itself is tested. Every candidate is added to pathsChecked before it is tested,
            ' including the one that is found.
            If fileName <> "" Then
                pathsChecked.Add(System.IO.Path.Combine(testCalrevelPath, fileName))
                If System.IO.File.Exists(System.IO.Path.Combine(testCalrevelPath, fileName)) Then
                    Return testCalrevelPath
                End If
            ElseIf directoryName <> "" Then
                pathsChecked.Add(System.IO.Path.Combine(testCalrevelPath, directoryName))
                If System.IO.Directory.Exists(System.IO.Path.Combine(testCalrevelPath, directoryName)) Then
                    Return testCalrevelPath
                End If
            Else
                pathsChecked.Add(testCalrevelPath)
                If System.IO.Directory.Exists(testCalrevelPath) Then
                    Return testCalrevelPath
                End If
            End If
        End If

        ' The caller's array is sorted in place, so every later probe call sees the same order.
        System.Array.Sort(drives, 0, drives.Length, New DriveInfoSorter)
        For Each drive As System.IO.DriveInfo In drives
            'Second, and only if a network hosted folder did not work, search for  
            '  <Drives>:\Calrevel folders
            testCalrevelPath = System.IO.Path.Combine(drive.RootDirectory.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture), "Calrevel\")
            If String.IsNullOrEmpty(fileName) = False Then
                pathsChecked.Add(System.IO.Path.Combine(testCalrevelPath, fileName))
                If System.IO.File.Exists(System.IO.Path.Combine(testCalrevelPath, fileName)) Then
                    Return testCalrevelPath
                End If
            ElseIf String.IsNullOrEmpty(directoryName) = False Then
                pathsChecked.Add(System.IO.Path.Combine(testCalrevelPath, directoryName))
                If System.IO.Directory.Exists(System.IO.Path.Combine(testCalrevelPath, directoryName)) Then
                    Return testCalrevelPath
                End If
            Else
                pathsChecked.Add(testCalrevelPath)
                If System.IO.Directory.Exists(testCalrevelPath) Then
                    Return testCalrevelPath
                End If
            End If

        Next

        Return String.Empty

    End Function

    Private Class DriveInfoSorter
        Implements System.Collections.IComparer

        ''' <summary>
        ''' Both arguments must be DriveInfo. Any other object throws ArgumentException, which
        ''' aborts Array.Sort.
        ''' </summary>
        Public Overloads Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim driveInfoX As System.IO.DriveInfo = TryCast(x, System.IO.DriveInfo)
            If driveInfoX Is Nothing Then
                Throw New ArgumentException("Not a DriveInfo object", "x")
            End If

            Dim driveInfoY As System.IO.DriveInfo = TryCast(y, System.IO.DriveInfo)
            If driveInfoY Is Nothing Then
                Throw New ArgumentException("Not a DriveInfo object", "y")
            End If

            Dim rootNameX As String = driveInfoX.RootDirectory.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
            Dim rootNameY As String = driveInfoY.RootDirectory.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
            If rootNameX = rootNameY Then
                Return 0
            ElseIf rootNameX = "D:\" OrElse (rootNameX = "C:\" AndAlso rootNameY <> "D:\") Then
                Return -1
            ElseIf rootNameY = "D:\" OrElse (rootNameY = "C:\" AndAlso rootNameX <> "D:\") Then
                Return 1
            Else
                Return String.Compare(rootNameX, rootNameY)
            End If
        End Function
    End Class

#End Region
#End Region

    ''' <summary>
    ''' Gets the Application installation path for all calrevel applications
    ''' </summary>
    ''' <returns>Returns the calrevel.control own application file path assuming it is 
    ''' running from the root application path i.e. Program Files (x86)\Calrevel\Forms
    ''' </returns>
    ''' <remarks>The default path returns the path of the Executing / calling application
    ''' should ''not'' be used to build paths to any files used by any configuration 
    ''' procedure instead for purposes such as assembly references etc. 
    ''' </remarks>
    Friend Overridable Function GetAppPath() As String Implements IConfigProvider.GetAppPath
        Return IOUtils.GetExecutingAppPath()
    End Function

    ''' <summary>
    ''' Returns the path where application data and log files are placed.
    ''' This path may be network shared with write access.
    ''' This path may be different to the application installation path.
    ''' </summary>
    ''' <param name="subdirectoryName">Subdirectory to be appended to the root calrevel folder</param>
    ''' <returns>Application data path or String.Empty if the data path does not exists and 
    ''' cannot be created.</returns>
    ''' <remarks></remarks>
    Friend Overridable Function GetDataPath(ByVal subdirectoryName As String) As String Implements IConfigProvider.GetDataPath
        Dim dataPath As String = ""

        'Use the centralised calrevel install path for log directories
        dataPath = Me.GetCalrevelRootPath(False, False)
        ' Subdirectory Log under root C:\Calrevel\ gives C:\Calrevel\Log\, created if missing. Without a
        ' subdirectory the root itself is checked.
        If String.IsNullOrEmpty(subdirectoryName) = False Then
            dataPath = System.IO.Path.Combine(dataPath, subdirectoryName)
            IOUtils.CreateFolderIfNotExists(dataPath)
        End If

        Try
            ' A folder is returned only when it exists, always with a trailing separator. "" tells
            ' callers to fall back.
            If String.IsNullOrEmpty(dataPath) = False AndAlso System.IO.Directory.Exists(dataPath) = True Then
                Return IOUtils.AppendFolderSeparator(dataPath)
            End If
            Return String.Empty
        Catch
            Return String.Empty
        End Try

    End Function

#Region "Log Files"

    Friend Overridable Function LogMessage(ByVal appName As String, ByVal message As String, _
        ByVal messageArray As Object) As Boolean Implements IConfigProvider.LogMessage

        Dim logFile As System.IO.StreamWriter = Nothing
        Dim lineNumber As Integer
        Dim errorIn As String = Nothing
        Dim logArray() As String
        Dim lastWriteDate As DateTime = System.DateTime.Now
        Dim success As Boolean = False

        Dim logFileName As String = IOUtils.GetLogFileName(GetDataPath("Log"), appName, False)
        ' Without a log file name the message goes to the event log and the result is False.
        If String.IsNullOrEmpty(logFileName) = True Then
            LogMessageToEventLog(appName, message, ConvertMessageArray(CType(messageArray, Object())), errorIn)
            Return False
        End If

        Try
            Try
                logFile = IOUtils.OpenStreamWriter(logFileName, errorIn)
                If logFile Is Nothing Then
                    LogMessageToEventLog(appName, message, ConvertMessageArray(CType(messageArray, Object())), errorIn)
                    Return False
                Else
                    ' The millisecond count is appended to the format as literal digits after the
                    ' seconds. Each entry is this date line, the message lines, then a blank
                    ' separator line.
                    logFile.WriteLine("Log Date: " & lastWriteDate.ToString("ddd dd MMM yyyy HH:mm:ss " & lastWriteDate.Millisecond))
                    ' When messageArray is an array, its lines are written and message is not
                    ' written at all.
                    If IsNothing(messageArray) = False AndAlso IsArray(messageArray) = True Then
                        logArray = ConvertMessageArray(CType(messageArray, Object()))

                        For lineNumber = LBound(logArray) To UBound(logArray)
                            If logArray(lineNumber) Is Nothing = False Then
                                logFile.WriteLine(logArray(lineNumber).ToString)
                            Else
                                logFile.WriteLine(String.Empty)
                            End If
                        Next
                    Else
                        logFile.WriteLine(message)
                    End If
                    logFile.WriteLine("")
                    Return True
                End If
            Catch ex As Exception
                LogMessageToEventLog(appName, message, ConvertMessageArray(CType(messageArray, Object())), ex.Message)
                Return False
            End Try
        Finally
            ' Finally also runs after the Return statements above, so the writer is flushed and
            ' closed on every path.
            If logFile IsNot Nothing Then
                logFile.Flush()
                logFile.Close()
            End If
        End Try

    End Function

    Friend Overridable Sub LogTraceMessage(ByVal appName As String, ByVal codeMember As String, _
        ByVal codeStage As String, ByVal detail As String) Implements IConfigProvider.LogTraceMessage

        Dim logFile As System.IO.StreamWriter = Nothing
        Dim errorIn As String = ""
        Dim logTime As DateTime = New DateTime()
        Dim logText As New System.Text.StringBuilder

        ' Trace logging never throws and never falls back to the event log. Every failure is
        ' dropped.
        Try
            logTime = DateTime.Now

            Dim logName As String = IOUtils.GetLogFileName(GetDataPath("Log"), appName, True)
            If logName = String.Empty Then Return

            logFile = IOUtils.OpenStreamWriter(logName, errorIn)

            If logFile Is Nothing Then
                Return
            Else

                logText.Append("Time: " & logTime.ToString("yyyy-MM-dd HH:mm:ss:" & logTime.Millisecond))
                logText.Append("  Member: " & codeMember & _
                    "  Stage: " & codeStage & "  Detail: " & detail)
                ' This NewLine plus WriteLine leaves a blank line after each trace entry.
                logText.Append(System.Environment.NewLine)
                logFile.WriteLine(logText.ToString())
            End If

        Catch ex As Exception
            ' do not report
        Finally
            If logFile IsNot Nothing Then
                logFile.Flush()
                logFile.Close()
            End If

        End Try

    End Sub

    Private Shared Function ConvertMessageArray(ByVal messageArray As Object()) As String()

        If messageArray IsNot Nothing Then
            ' This assumes a zero-based array. Nothing elements become "", so the result keeps the
            ' same length. A Nothing array returns Nothing.
            Dim tempArray(messageArray.GetUpperBound(0)) As String
            Dim count As Integer
            For count = 0 To messageArray.GetUpperBound(0)
                If Not messageArray(count) Is Nothing Then
                    tempArray(count) = messageArray(count).ToString
                Else
                    tempArray(count) = String.Empty
                End If
            Next

            Return tempArray
        Else
            Return Nothing
        End If

    End Function

    Private Sub LogMessageToEventLog(ByVal appName As String, ByVal message As String, ByVal messageArray() As String, Optional ByVal headerMessage As String = "")

        Dim eventLog As System.Diagnostics.EventLog = Nothing
        Dim count As Integer
        ' Entries go to the Application log under source "Calrevel Log". Any failure, including a
        ' source that cannot be created, is swallowed.
        Try
            ' An override of GetEventLog must return an EventLog or Nothing. Anything else makes
            ' CType throw, and the Catch absorbs it.
            eventLog = CType(GetEventLog(), System.Diagnostics.EventLog)
            If eventLog Is Nothing Then Exit Sub

            count = 0
            Dim logArray() As String
            Dim errorString As String = "The following error or information Log(s) could not be written to the Log file for App '" & appName & "' - the Log files may not be accessible or the logs were generated while detecting the Calrevel install location."
            If String.IsNullOrEmpty(headerMessage) = False Then
                errorString = errorString & System.Environment.NewLine & headerMessage
            End If

            ' With a message array, the header is one entry and each non-Nothing line is its own
            ' Error entry. message itself is not written.
            If IsNothing(messageArray) = False AndAlso IsArray(messageArray) = True Then
                'Report the sub - message array items to eventlog
                eventLog.WriteEntry(errorString, System.Diagnostics.EventLogEntryType.Error)
                logArray = messageArray
                For count = LBound(logArray) To UBound(logArray)
                    If Not logArray(count) Is Nothing Then

                        eventLog.WriteEntry(logArray(count).ToString(), System.Diagnostics.EventLogEntryType.Error)
                    End If
                Next

            Else
                eventLog.WriteEntry(errorString & System.Environment.NewLine & message, System.Diagnostics.EventLogEntryType.Error)
            End If

            eventLog.Close()
        Catch ex As Exception
            'could not write log to the event log
            'Note that log file failure is not consider a critical error since it is used to help diagnose logic errors.
        Finally
            If eventLog IsNot Nothing Then eventLog.Dispose()
        End Try

    End Sub

    Protected Overridable Function GetEventLog() As Object
        Return New System.Diagnostics.EventLog("Application", ".", "Calrevel Log")
    End Function

#End Region

    ''' <summary>
    '''   THIS FUNCTION CODE IS SIMILAR TO AN ADMThelpers version BUT ARE THEY THE SAME FUNCTION?
    ''' </summary>
    ''' <param name="progId">A valid COM ProgID value where the ProgID for this
    ''' component is ProgramName.ObjectName e.g. visPortRLE.RLEsettingObject
    ''' </param>
    ''' <param name="progType">See aboveinfo on what progType can be</param>
    ''' <returns>Object path as a {drive}:\{folder}\{filename}.{ext}
    '''          Returns Nothing String if progIDstring does not have an instance </returns>
    ''' <remarks>@progType can be "exe" for an object EXE (OCX or DLL or other object type files)
    ''' If an EXE type is requested, then this obtains the properties for an EXE,
    ''' else it assumes its a DLL/obj calling path (the default) and when the progType string is
    ''' either ".exe", "exe", "Exe", etc.
    ''' </remarks>
    ''' <history>
    ''' [Calrevel Merge Algorithm]   Creation.
    ''' </history>
    Friend Overridable Function GetCOMRegPath(ByVal progId As String, ByVal progType As Config.COMType) As String Implements IConfigProvider.GetCOMRegPath

        Dim subKeyStr As String = ""
        Dim progClsidStr As String = ""
        Dim subRegObj As Microsoft.Win32.RegistryKey = Nothing
        Dim clsidObj As Microsoft.Win32.RegistryKey = Nothing
        Dim regLevelStr As String = ""

        Try
            ' The default value under HKCR\<progId>\Clsid gives the CLSID. Then
            ' CLSID\<clsid>\InprocServer32 (LocalServer32 for EXE) is opened, then the same path
            ' under Wow6432Node. That key's default value is returned, or "" at any missing step
            ' or exception.
            subRegObj = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(progId & "\Clsid")
            If subRegObj Is Nothing Then
                ' ------------------------------------------------------------------------------------
                ' Cleanup for early errors and returns.
                ' ------------------------------------------------------------------------------------

                Return ""
            End If

            progClsidStr = CStr(subRegObj.GetValue("", ""))
            If String.IsNullOrEmpty(progClsidStr) Then
                Return ""
            End If

            ' Only COMType.EXE selects LocalServer32. Every other value is treated as an
            ' in-process server.
            If progType = Config.COMType.EXE Then
                regLevelStr = "\LocalServer32"
            Else
                regLevelStr = "\InprocServer32"
            End If

            clsidObj = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID\" & progClsidStr & regLevelStr)
            If clsidObj Is Nothing Then
                clsidObj = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("Wow6432Node\CLSID\" & progClsidStr & regLevelStr)
            End If

            If clsidObj Is Nothing Then
                Return ""
            End If

            subKeyStr = CStr(clsidObj.GetValue("", ""))

            ' ------------------------------------------------------------------------------------
            ' Cleanup for normal exit.
            ' ------------------------------------------------------------------------------------
            GetCOMRegPath = subKeyStr

        Catch ex As Exception
            GetCOMRegPath = ""

        Finally
            ' Both keys are closed on every exit, including the early Return statements.
            If subRegObj IsNot Nothing Then
                subRegObj.Close()
                subRegObj = Nothing
            End If
            If clsidObj IsNot Nothing Then
                clsidObj.Close()
                clsidObj = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' The Ansi declarations convert section names, keys, values and paths through the system ANSI
    ''' code page. Characters outside that code page do not survive a round trip.
    ''' </summary>
    Private NotInheritable Class NativeMethods
        '''  Declare functions to access Windows 32 APIs

        Public Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal applicationName As String, _
            ByVal keyName As String, ByVal defaultValue As String, ByVal returnedString As String, _
            ByVal size As Integer, ByVal fileName As String) As Integer

        Public Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal applicationName As String, _
            ByVal keyName As String, ByVal defaultValue As String, ByVal fileName As String) As Integer

        Public Declare Ansi Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal applicationName As String, _
            ByVal returnedString As String, ByVal size As Integer, ByVal fileName As String) As Integer

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated. It only hosts Shared
        ''' Declare entry points.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class

End Class
