' Finds a per-user DB control folder for an app, falling back to the base class, and records one
' from the app's switch list. A lookup tries <appId>_LocalControl.ini, then LocalControl.ini, and
' reads DBCONTROLFOLDER_<DB type> from the CONTROL section. SetAppConnection copies the root
' Control\LocalControl.ini over the per-app file and writes that key into the copy, so the next
' lookup finds it there first.
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Per-user variant: DB control folders and app connections come from ini files under
''' LocalApplicationData\Calrevel\Control.
''' </summary>
Friend Class ConfigUser
    Inherits ConfigBase

    ''' <summary>
    ''' Uses the name lookup directly, so both methods return the same value for an app id.
    ''' </summary>
    Protected Overrides Function GetDBControlFolder(ByVal appId As String) As String

        Return GetDBControlFolderName(appId)

    End Function

    Protected Overrides Function GetDBControlFolderName(ByVal appId As String) As String

        ' An empty or Nothing appId returns String.Empty before any DB type lookup.
        If String.IsNullOrEmpty(appId) Then
            Return String.Empty
        Else

            Dim appDBFolder As String
            Dim key As String = ""
            Dim registeredDBTypeName As String = ""

            ' The ini key is built from the DB type, not the app id: a DB type of " sql" gives
            ' DBCONTROLFOLDER_SQL, upper-cased with the invariant culture.
            registeredDBTypeName = GetDBTypeFromAppId(appId)

            'see if user local control file has an entry
            key = "DBCONTROLFOLDER_" + registeredDBTypeName.Trim.ToUpper(System.Globalization.CultureInfo.InvariantCulture)

            appDBFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            If Not String.IsNullOrEmpty(appDBFolder) Then
                Dim localControlIni As String = System.IO.Path.Combine(appDBFolder, "Calrevel\Control\" + appId + "_LocalControl.ini")

                ' The app-specific file takes precedence. The shared LocalControl.ini is read only
                ' when the app file is absent, even if the app file lacks the key.
                If Not System.IO.File.Exists(localControlIni) Then
                    localControlIni = System.IO.Path.Combine(appDBFolder, "Calrevel\Control\LocalControl.ini")
                End If

                If System.IO.File.Exists(localControlIni) Then
                    ' An empty value, like a missing file, falls through to the base lookup.
                    appDBFolder = GetIniSetting("", "CONTROL", key, "", localControlIni)
                    If Not String.IsNullOrEmpty(appDBFolder) Then
                        Return IOUtils.AppendFolderSeparator(appDBFolder)
                    End If
                End If
            End If

            ' The base call receives the DB type name rather than appId.
            Return MyBase.GetDBControlFolderName(registeredDBTypeName)

        End If

    End Function

    ''' <summary>
    ''' Returns False for an empty appId, an unresolved DB type, no local app data folder, no
    ''' matching switch entry or a missing root LocalControl.ini. Exceptions inside the Try are
    ''' logged and also give False. A failure while creating the Control folder happens outside the
    ''' Try and reaches the caller.
    ''' </summary>
    Public Overrides Function SetAppConnection(appId As String, appConnection As String) As Boolean

        If String.IsNullOrEmpty(appId) Then
            Return False
        End If

        Dim registeredDBTypeName As String = GetDBTypeFromAppId(appId)

        If String.IsNullOrEmpty(registeredDBTypeName) Then
            Return False
        End If

        Dim appDataDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        If String.IsNullOrEmpty(appDataDirectory) Then
            Return False
        End If

        Dim calrevelControlDataDirectory As String = Path.Combine(appDataDirectory, "Calrevel\Control")

        If Not Directory.Exists(calrevelControlDataDirectory) Then
            Directory.CreateDirectory(calrevelControlDataDirectory)
        End If

        ' From here the variable holds the per-app ini file path, not a folder.
        calrevelControlDataDirectory = Path.Combine(calrevelControlDataDirectory, appId + "_LocalControl.ini")

        Try
            Dim matchingLine As Object

            ' An entry matches when its text before the first '=' equals appConnection exactly,
            ' case included. appConnection "Test" matches "Test=C:\TestDb" but not "Test
            ' =C:\TestDb". The value used is the text between the first and second '=', trimmed,
            ' here "C:\TestDb".
            Dim AppSwitchList As List(Of String) = GetAppSwitch(appId, True)

            ' Find the matching line.
            matchingLine = AppSwitchList.Find(Function(x) x.Split(New Char() {"="c})(0) = appConnection)

            'test for null or empty string or search failure in this block
            If String.IsNullOrEmpty(matchingLine) OrElse Not (matchingLine.IndexOf("=") > 0) Then
                Return False
            Else
                'split on '='
                matchingLine = matchingLine.Split("=")(1).Trim
            End If

            Dim sourceFileToCopyFrom As String = GetCalrevelRootPath(False, False)
            sourceFileToCopyFrom = Path.Combine(sourceFileToCopyFrom, "Control\LocalControl.ini")

            If Not File.Exists(sourceFileToCopyFrom) Then
                Return False
            End If
            ' The copy overwrites any existing per-app file, so earlier per-app settings are
            ' replaced by the root template before the key is written.
            File.Copy(sourceFileToCopyFrom, calrevelControlDataDirectory, True)
            Dim controlDirectoryToSet As String = String.Format("{0}{1}", "DBCONTROLFOLDER_", registeredDBTypeName.Trim.ToUpper(Globalization.CultureInfo.InvariantCulture))
            ' Writes the folder into the CONTROL section of the fresh per-app copy; the result of
            ' that write is the method's result.
            Return SetIniSetting("", "CONTROL", controlDirectoryToSet, matchingLine, calrevelControlDataDirectory)
        Catch ex As Exception
            LogMessage("CalrevelConfigUtility", String.Format("Unable to set App Switch in '{0}' - {1}.", calrevelControlDataDirectory, ex.Message), Nothing)
            Return False
        End Try

    End Function
End Class
