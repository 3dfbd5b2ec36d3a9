' Implements IConfigProvider without any file, registry or path behind it. Every path lookup, COM
' registry path, config data request and ini section lookup returns String.Empty. App switches
' report none, and the DB type is the app id itself. SetIniSetting returns True and GetIniSetting
' returns the caller's default. The overloads that take a file name drop it and forward to the
' four-argument forms. Log and trace calls build a timestamped text block and pass it to WriteLog
' with appName.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32

Class ConfigAzure
    Implements IConfigProvider

#Region "Implements IConfigProvider"

#Region "GetCalrevelRootDirectory Functions"

    Friend Function GetAppPath() As String Implements IConfigProvider.GetAppPath
        Return String.Empty
    End Function

    Friend Function GetDataPath(ByVal subdirectoryName As String) As String Implements IConfigProvider.GetDataPath
        Return String.Empty
    End Function

    Friend Function GetCalrevelRootPath(ByVal onlyIfExists As Boolean, ByVal excludeSharePaths As Boolean) As String Implements IConfigProvider.GetCalrevelRootPath
        Return String.Empty
    End Function

    Friend Function GetCalrevelInstallPathFromReg() As String Implements IConfigProvider.GetCalrevelInstallPathFromReg
        Return String.Empty
    End Function

#End Region

    Friend Function GetDBTypeFromAppId(ByVal appId As String) As String Implements IConfigProvider.GetDBTypeFromAppId
        ' The app id comes back unchanged as the DB type name, so callers keyed on DB type see the
        ' app id.
        Return appId
    End Function

#Region "App Switch functions"
    Public Function HasAppSwitch(ByVal appId As String) As Boolean Implements IConfigProvider.HasAppSwitch
        Return False
    End Function

    Public Function GetAppSwitch(appId As String) As List(Of String) Implements IConfigProvider.GetAppSwitch
        ' Returns Nothing rather than an empty list, so callers that enumerate the result or call
        ' Find on it must test for Nothing first.
        Return Nothing
    End Function

    Public Function SetAppConnection(appId As String, appConnection As String) As Boolean Implements IConfigProvider.SetAppConnection
        Return False
    End Function
#End Region


    Public Function GetCOMRegPath(ByVal progId As String, ByVal progType As Config.COMType) As String Implements IConfigProvider.GetCOMRegPath
        Return String.Empty
    End Function


    Friend Function GetConfigData(ByVal appName As String) As String Implements IConfigProvider.GetConfigData
        Return String.Empty
    End Function

#Region "GetIniSection functions"

    ''' <param name="sectionName">
    ''' ByRef   used for fast compares
    ''' </param>
    ''' <param name="iniFile">
    ''' ByRef   used for fast read
    ''' </param>
    Friend Function GetIniSection(ByRef sectionName As String, ByRef iniFile As String) As String Implements IConfigProvider.GetIniSection

        Return String.Empty
    End Function

#End Region


#Region "SetIniSetting functions"

    ''' <summary>
    ''' Joins the three parts with underscores, e.g. ("Sales", "DB", "Port") gives "Sales_DB_Port".
    ''' </summary>
    Private Shared Function GetSettingKey(appName As String, section As String, setting As String) As String
        Return String.Format("{0}_{1}_{2}", appName, section, setting)
    End Function

    ''' <summary>
    ''' fileName is not used; the call forwards to the four-argument overload.
    ''' </summary>
    Friend Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String, ByVal fileName As String) As Boolean Implements IConfigProvider.SetIniSetting
        Return SetIniSetting(appName, section, setting, value)
    End Function

    ''' <summary>
    ''' Always returns True, because the Try body cannot throw. Nothing is stored, so a later
    ''' GetIniSetting still yields its defaultValue.
    ''' </summary>
    Friend Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal value As String) As Boolean Implements IConfigProvider.SetIniSetting
        Dim result As Boolean

        Try
            result = True
        Catch
            result = False
        End Try

        Return result
    End Function

#End Region

#Region "GetIniSetting functions"

    ''' <summary>
    ''' Overridable, unlike the four-argument form; fileName is dropped before forwarding.
    ''' </summary>
    Friend Overridable Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal defaultValue As String, ByVal fileName As String) As String Implements IConfigProvider.GetIniSetting

        Return GetIniSetting(appName, section, setting, defaultValue)


    End Function

    ''' <summary>
    ''' Both return paths yield defaultValue, including when it is Nothing, so the result is exactly
    ''' the caller's default.
    ''' </summary>
    Friend Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal defaultValue As String) As String Implements IConfigProvider.GetIniSetting

        Dim value As String

        value = defaultValue
        If Not IsNothing(value) Then
            Return value
        End If

        Return defaultValue

    End Function

#End Region

#Region "LogMessage functions"
    ''' <summary>
    ''' When messageArray is an array, each element goes on its own line and message is not used;
    ''' otherwise message follows the header. The header uses the current culture for day and month
    ''' names and puts the milliseconds after a colon, so a time of 14:05:09 with 42 ms ends in
    ''' "14:05:09:42 ".
    ''' </summary>
    Friend Function LogMessage(ByVal appName As String, ByVal message As String, ByVal messageArray As Object) As Boolean Implements IConfigProvider.LogMessage
        Dim timeNow As DateTime = DateTime.Now
        Dim sb As New StringBuilder

        Try
            sb.AppendFormat(Globalization.CultureInfo.CurrentUICulture, "Log Date: {0}:{1} ", timeNow.ToString("ddd dd MMM yyyy HH:mm:ss"), timeNow.Millisecond)

            If Not IsNothing(messageArray) AndAlso IsArray(messageArray) Then
                Dim tmp() As Object = Nothing
                ' Array covariance lets DirectCast accept reference-type arrays such as String().
                ' A value-type array such as Integer() throws here, and the Catch turns that into
                ' False.
                tmp = DirectCast(messageArray, Object())
                ' LBound to UBound covers the whole array; an empty array adds nothing after the
                ' header.
                For index As Integer = LBound(tmp) To UBound(tmp)
                    sb.Append(tmp(index) & Environment.NewLine)
                Next
            Else
                sb.Append(message + Environment.NewLine)
            End If
            WriteLog(appName, sb.ToString)
            Return True
        Catch
            Return False
        End Try
    End Function
#End Region

#Region "LogTraceMessage functions"

    ''' <summary>
    ''' Produces two lines. The first is "TraceLog.&lt;appName&gt;" followed directly by " Time: "
    ''' with yyyy-MM-dd HH:mm:ss and then the milliseconds. The second holds Member, Stage and
    ''' Detail. Any exception is swallowed, so tracing never raises to the caller.
    ''' </summary>
    Friend Sub LogTraceMessage(ByVal appName As String, ByVal codeMember As String, ByVal codeStage As String, ByVal detail As String) Implements IConfigProvider.LogTraceMessage
        Dim timeNow As DateTime = DateTime.Now
        Dim sb As New StringBuilder

        Try
            sb.AppendFormat(Globalization.CultureInfo.CurrentUICulture, "TraceLog.{0}", appName)
            sb.Append(String.Format(" Time: {0}:{1}{2}", timeNow.ToString("yyyy-MM-dd HH:mm:ss"), timeNow.Millisecond, Environment.NewLine))
            sb.Append(String.Format(" Member: {0}  Stage: {1}  Detail: {2}{3}", codeMember, codeStage, detail, Environment.NewLine))
            WriteLog(appName, sb.ToString)
        Catch
        End Try

    End Sub

#End Region

#End Region

    Private Sub WriteLog(ByVal fileName As String, ByVal content As String)
        Try
        Catch
        End Try
    End Sub

End Class
