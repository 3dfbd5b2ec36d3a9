Imports System
Imports System.Runtime.InteropServices
Imports System.Data
Imports System.Data.Odbc
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.Compatibility

''' <summary>
''' Namespaced front for the root-level Config. Each member forwards its arguments unchanged.
''' </summary>
Public NotInheritable Class Config

#Region "Declarations etc."

    ''' <summary>
    ''' These numbers are fixed codes, so do not renumber them. From WebFramework on they differ
    ''' from DatabaseType (14 versus 7), so never cast one enum to the other.
    ''' </summary>
    Public Enum ApplicationType
        Unknown = 0
        Cinema = 1
        HeadOffice = 2
        FilmProgramming = 3
        VoucherManagement = 4
        StaffSchedulingCinema = 5
        StaffSchedulingHeadOffice = 6
        InternetTicketing = 7
        CallCentre = 8
        IVR = 9
        Loyalty = 10
        Creche = 11
        StaffTimeClock = 12
        CashDesk = 13
        WebFramework = 14
        GroupSales = 15
        CardPromotions = 16
    End Enum

    ''' <summary>
    ''' Cinema through StaffSchedulingHeadOffice share their numbers with ApplicationType, but later
    ''' members do not.
    ''' </summary>
    Public Enum DatabaseType
        Unknown = 0
        Cinema = 1
        HeadOffice = 2
        FilmProgramming = 3
        VoucherManagement = 4
        StaffSchedulingCinema = 5
        StaffSchedulingHeadOffice = 6
        WebFramework = 7
        Loyalty = 8
        Creche = 9
        StoreAndForward = 10
        ApplicationPortal = 11
        CardPromotions = 12
    End Enum

    ''' <summary>
    ''' Value 1 is unused. Keep EXE at 2 and do not assume the values are contiguous.
    ''' </summary>
    Public Enum COMType
        DLL = 0
        EXE = 2
    End Enum
#End Region

    Public Shared Function Invoke(ByVal inputData As Object) As String
        ' Global. is required here. Inside Calrevel.Common, Config names this class, so an
        ' unqualified call would resolve back to this method and recurse.
        Return Global.Config.Invoke(inputData)
    End Function

    Public Shared Function Invoke(ByVal inputData As Object, ByVal useAppPathAsRoot As Boolean) As String
        Return Global.Config.Invoke(inputData, useAppPathAsRoot)
    End Function

    Public Shared Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, Optional ByVal defaultValue As String = "") As String
        Return Global.Config.GetIniSetting(appName, section, setting, defaultValue)
    End Function

    Public Shared Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal useAppPathAsRoot As Boolean, Optional ByVal defaultValue As String = "") As String
        Return Global.Config.GetIniSetting(appName, section, setting, useAppPathAsRoot, defaultValue)
    End Function

    Public Shared Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal defaultValue As String, ByVal fileName As String) As String
        Return Global.Config.GetIniSetting(appName, section, setting, defaultValue, fileName)
    End Function

    Public Shared Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String) As Boolean
        Return Global.Config.SetIniSetting(appName, section, setting, value)
    End Function

    Public Shared Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String, ByVal useAppPathAsRoot As Boolean) As Boolean
        Return Global.Config.SetIniSetting(appName, section, setting, value, useAppPathAsRoot)
    End Function

    ''' <summary>
    ''' Both arguments are ByRef and passed straight through, so any change the root routine makes
    ''' reaches the caller's variables.
    ''' </summary>
    Public Shared Function GetIniSection(ByRef sectionName As String, ByRef fileName As String) As String
        Return Global.Config.GetIniSection(sectionName, fileName)
    End Function

    ''' <summary>
    ''' messageArray is passed on exactly as given, and Nothing is the default.
    ''' </summary>
    Public Shared Function LogMessage(ByVal appName As String, ByVal message As String, Optional ByVal messageArray As Object = Nothing) As Boolean
        Return Global.Config.LogMessage(appName, message, messageArray)
    End Function

    Public Shared Function LogMessage(ByVal appName As String, ByVal message As String, ByVal useAppPathAsRoot As Boolean, Optional ByVal messageArray As Object = Nothing) As Boolean
        Return Global.Config.LogMessage(appName, message, useAppPathAsRoot, messageArray)
    End Function

    Public Shared Sub LogTraceMessage(ByVal appName As String, ByVal codeMember As String, ByVal codeStage As String, ByVal detail As String)
        Global.Config.LogTraceMessage(appName, codeMember, codeStage, detail)
    End Sub

    Public Shared Sub LogTraceMessage(ByVal appName As String, ByVal codeMember As String, ByVal codeStage As String, ByVal detail As String, ByVal useAppPathAsRoot As Boolean)
        Global.Config.LogTraceMessage(appName, codeMember, codeStage, detail, useAppPathAsRoot)
    End Sub

    ''' <summary>
    ''' Removes card content (all but last 4 digits) from the inputString.
    ''' Only masks first occurrance of each unique card number.
    ''' </summary>
    ''' <param name="message">String to mask Card content</param>
    ''' <returns>Masked String</returns>
    ''' <remarks></remarks>    
    Public Shared Function RemoveCardContent(message As String) As String
        Return Global.Config.RemoveCardContent(message)
    End Function

    ''' <summary>
    ''' A convenience function to allow you to remove card content from the last message in the stack when a call is logged to a known array thread
    ''' </summary>
    ''' <param name="messageArray"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RemoveCardContentFromArray(ByVal messageArray As Object) As Object
        Return Global.Config.RemoveCardContentFromArray(messageArray)
    End Function

    Public Shared Function GetProductDisplayName(ByVal productCode As String) As String
        Return Global.Config.GetProductDisplayName(productCode)
    End Function

    Public Shared Function GetApplicationType(ByVal appId As String) As ApplicationType
        Return Global.Config.GetApplicationType(appId)
    End Function

    Public Shared Function GetAppDatabaseType(ByVal appId As String) As Config.DatabaseType
        Return Global.Config.GetAppDatabaseType(appId)
    End Function    

    Public Shared Function GetDatabaseType(ByVal dbType As String) As Config.DatabaseType
        Return Global.Config.GetDatabaseType(dbType)
    End Function

    Public Shared Function GetApplicationName(ByVal applicationType As ApplicationType) As String
        Return Global.Config.GetApplicationName(CType(applicationType, Global.Config.ApplicationType))
    End Function

    Public Shared Function GetApplicationName(ByVal appId As String) As String
        Return Global.Config.GetApplicationName(appId)
    End Function

    Public Shared Function GetDatabaseTypeName(ByVal databaseType As DatabaseType) As String
        Return Global.Config.GetDatabaseTypeName(CType(databaseType, Global.Config.DatabaseType))
    End Function

    Public Shared Function GetDatabaseTypeName(ByVal dbType As String) As String
        Return Global.Config.GetDatabaseTypeName(dbType)
    End Function

    Public Shared Function GetAppPath() As String
        Return Global.Config.GetAppPath
    End Function

    ''' <summary>
    ''' Set the disc drive for teh application.  e.g. F:\.  The format of the string is '<drive letter>:', uppercase.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>This method uses the GetAppPath method to retreive the disk drive containing the application from which the method is called.</remarks>
    Public Shared Function GetExecDrive() As String
        Return Global.Config.GetExecDrive
    End Function

    ''' <summary>
    ''' Get the Calrevel Install Path root drive and directory from the registry. Format "c:\Calrevel\" with traiing '\'
    ''' This path entry is a COS level variable not a suite variable.  This means there is only one copy and all suites use it
    ''' in this function we bury the fact that the reg entry is held at COS level such that all code calling this function works through the legacy arrangement as we are in the process of
    ''' changing the meaning of the Calrevel Install Path with Ph3 of file system changes in 501, to behave dyanmically
    ''' </summary>
    ''' <returns>'<drive letter>:\<INDI>\</returns>
    ''' <remarks>
    '''<para>Reg entry auto set by installer
    '''<para>Should only be called AFTER Login if we return your app path</para>
    ''' This method will return this Calrevel 5.00 root path entry from the registry if we are in that mode but is NOT suitable for use when we are on a multi-disk installation as it will not return the correct home disk for the drives.  
    ''' In a multi-disk installation, users should use GetCalrevelRootPath() to get the full correct path of the Calrevel installation.
    ''' </remarks>
    Public Shared Function GetCalrevelInstallPathFromReg() As String
        Return Global.Config.GetCalrevelInstallPathFromReg
    End Function

    Public Shared Function GetCalrevelRootPath() As String
        Return Global.Config.GetCalrevelRootPath
    End Function

    Public Shared Function GetCalrevelRootPath(ByVal onlyIfExists As Boolean, ByVal excludeSharePaths As Boolean) As String
        Return Global.Config.GetCalrevelRootPath(onlyIfExists, excludeSharePaths)
    End Function

    Public Shared Function GetCalrevelDataPath() As String
        Return Global.Config.GetCalrevelDataPath()
    End Function

    Public Shared Function GetCalrevelDataPath(ByVal useAppPathAsRoot As Boolean) As String
        Return Global.Config.GetCalrevelDataPath(useAppPathAsRoot)
    End Function

    Public Shared Function GetCalrevelConfigPath() As String
        Return Global.Config.GetCalrevelConfigPath()
    End Function

    Public Shared Function GetCalrevelConfigPath(ByVal useAppPathAsRoot As Boolean) As String
        Return Global.Config.GetCalrevelConfigPath(useAppPathAsRoot)
    End Function

    Public Shared Function GetCalrevelLogPath() As String
        Return Global.Config.GetCalrevelLogPath()
    End Function

    Public Shared Function GetCalrevelLogPath(ByVal useAppPathAsRoot As Boolean) As String
        Return Global.Config.GetCalrevelLogPath(useAppPathAsRoot)
    End Function

    Public Shared Function GetCalrevelTempPath() As String
        Return Global.Config.GetCalrevelTempPath()
    End Function

    Public Shared Function GetCalrevelTempPath(ByVal useAppPathAsRoot As Boolean) As String
        Return Global.Config.GetCalrevelTempPath(useAppPathAsRoot)
    End Function

    Public Shared Function GetCOMRegPath(ByVal progId As String, ByVal progType As COMType) As String
        Return Global.Config.GetCOMRegPath(progId, progType)
    End Function

    Public Shared Function HasAppSwitch(appId As String) As Boolean
        Return Global.Config.HasAppSwitch(appId)
    End Function

    Public Shared Function GetAppSwitch(appId As String) As List(Of String)
        Return Global.Config.GetAppSwitch(appId)
    End Function    

    Public Shared Function SetAppConnection(appId As String, appConnection As String) As Boolean
        Return Global.Config.SetAppConnection(appId, appConnection)
    End Function

    ''' <summary>
    ''' Obsolete function that returns the SQL Server Host component of the Arc0 connection string for the specified engine
    ''' </summary>
    ''' <param name="objDBEngine">A reference to the engine against which the connection string is created</param>
    ''' <returns>The MS SQL Server Hostname for the server and instance of the connection in the form '<host>\<instance>' or just the host on its own if this connection is on the default instance
    ''' </returns>
    ''' <remarks>This method is retained for backwards compatibility reasons, but has been superceded by the DCEngine's ServerNetworkName property</remarks>
    <Obsolete("This method is no longer supported.  Use Calrevel.Data.DCEngine.GetServerNetworkName.  This method will be removed in future versions.")>
    Public Shared Function GetServerName(ByRef objDBEngine As Calrevel.Data.DCEngine) As String
        ' The Obsolete attribute here only warns, so this method is still callable.
        Dim Strsql As String = ""
        Dim ParPosition As Short = 0
        Dim ServerName As String = ""

        ' A Nothing engine gives an empty string without touching the database. Every other path
        ' either returns a name or throws.
        If objDBEngine Is Nothing Then
            GetServerName = ""
            Exit Function
        End If

        With objDBEngine
            Strsql = "SELECT @@ServerName As Srvr"

            ' The server's own @@ServerName is preferred. The engine's ServerName is used only
            ' when the query fails to open or returns no row.
            If .OpenResultSet(Strsql) AndAlso .ResultsMoveNextRow Then
                ServerName = CStr(.ResultsValue("Srvr"))
            Else
                ServerName = objDBEngine.ServerName
            End If

            ' An empty name from both sources is treated as a failed connection.
            If ServerName = "" Then
                Throw New ApplicationException("The application database connection could not be established") 'this is a mandatory piece of data
            End If

            ' Keeps only the host part, so "SQL01\CINEMA" gives "SQL01" and a name with no
            ' backslash is returned whole. InStr is 1-based, so Left takes ParPosition - 1
            ' characters.
            ParPosition = InStr(ServerName, "\")
            If ParPosition > 0 Then
                ServerName = Left(ServerName, ParPosition - 1)
            End If

            GetServerName = ServerName
        End With
    End Function

End Class
