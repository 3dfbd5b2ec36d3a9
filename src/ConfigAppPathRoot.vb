''' <summary>
''' Sends every location to the application path: the data, local config cache and local config DB
''' paths all return GetAppPath(). Config data is read from the override VDF file name that
''' VDFUtils.GetOverrideVDFName builds from that path and appName.
''' </summary>
Friend Class ConfigAppPathRoot
    Inherits ConfigBase

    Friend Overrides Function GetDataPath(ByVal subdirectoryName As String) As String
        'same as app path root
        Return MyBase.GetAppPath()
    End Function

    Friend Overrides Function GetConfigData(ByVal appName As String) As String
        Dim configFileName As String = VDFUtils.GetOverrideVDFName(MyBase.GetAppPath(), appName)
        Dim configData As String = ""
        VDFUtils.ReadConfig(configFileName, configData)

        Return configData

    End Function

    Protected Overrides Function GetLocalConfigCachePath() As String
        Return MyBase.GetAppPath()
    End Function

    Protected Overrides Function GetLocalConfigDBPath() As String
        Return MyBase.GetAppPath()
    End Function
End Class
