' Defines the assembly-internal configuration service. It reads and writes INI settings, with
' overloads that name a specific file, and reads whole sections. It also writes log and trace
' messages and looks up application, data, install and root paths. Other members resolve COM
' registration paths and map an application id to its database type, switches and connection
' string. Writes and log calls return a Boolean.
#Region " Imports "
#End Region

Friend Interface IConfigProvider

#Region " Methods "

   Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal defaultValue As String) As String

   ''' <summary>
   ''' Same lookup as the four-argument form, but against the named file instead of one chosen by
   ''' the implementation.
   ''' </summary>
   Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal defaultValue As String, ByVal fileName As String) As String

   Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String) As Boolean

   Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String, ByVal fileName As String) As Boolean

   Function GetIniSection(ByRef sectionName As String, ByRef iniFile As String) As String

   Function LogMessage(ByVal appName As String, ByVal message As String, ByVal messageArray As Object) As Boolean

   Sub LogTraceMessage(ByVal appName As String, ByVal codeMember As String, ByVal codeStage As String, ByVal detail As String)

   Function GetDataPath(ByVal subdirectoryName As String) As String

   ''' <summary>
   ''' Two flags narrow the root path search: whether the path must exist, and whether share paths
   ''' are left out.
   ''' </summary>
   Function GetCalrevelRootPath(ByVal onlyIfExists As Boolean, ByVal excludeSharePaths As Boolean) As String

   Function GetAppPath() As String

   Function GetCalrevelInstallPathFromReg() As String

   Function GetConfigData(ByVal appName As String) As String

   Function GetCOMRegPath(ByVal progId As String, ByVal progType As Config.COMType) As String

   Function GetDBTypeFromAppId(ByVal appId As String) As String

   Function HasAppSwitch(ByVal appId As String) As Boolean

   ''' <summary>
   ''' Returns the switches as a list, while HasAppSwitch only answers yes or no for the same
   ''' application id.
   ''' </summary>
   Function GetAppSwitch(ByVal appId As String) As List(Of String)

   Function SetAppConnection(ByVal appId As String, ByVal appConnection As String) As Boolean

#End Region

End Interface
