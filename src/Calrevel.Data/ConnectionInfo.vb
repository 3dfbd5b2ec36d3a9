Namespace Global.Calrevel.Data

    ''' <summary>
    ''' How a DCEngine connects: through the Calrevel configuration of AppId when UseINI is set,
    ''' else through ConnectionString.
    ''' </summary>
    <Serializable()>
    Public Class ConnectionInfo
        Public Property AppId As String = ""
        Public Property UseINI As Boolean
        Public Property ConnectionString As String = ""
    End Class

End Namespace
