Imports System.Diagnostics

Imports Calrevel.Data

''' <summary>
''' WebHelpService provides an abstraction for accessing Web-based documentation in the form of Wiki pages.
''' </summary>
Public Class WebHelpService

    Private ReadOnly _db As DCEngine
    Private ReadOnly _startProcess As Action(Of ProcessStartInfo)

    Public Sub New(db As DCEngine)
        Me.New(db, Sub(startInfo As ProcessStartInfo) Process.Start(startInfo))
    End Sub

    Friend Sub New(db As DCEngine, startProcess As Action(Of ProcessStartInfo))
        _db = db
        _startProcess = startProcess
    End Sub

    Public Const SystemSetting_Name As String = "WebHelpDefault"

    ''' <summary>
    ''' Appends query string parameters to the URI for calrevel wiki page.
    ''' </summary>
    ''' <param name="webHelp">Calrevel web help base uri.</param>
    ''' <param name="appCode">Calrevel application code.</param>
    ''' <param name="objectId">Calrevel object id.</param>
    ''' <param name="preferredLangIniFile">Preferred language ini file.</param>
    ''' <returns>A System.Uri object to a Calrevel wiki page.</returns>
    Public Function BuildUri(webHelp As Uri, appCode As String, objectId As Integer, preferredLangIniFile As String) As Uri

        Dim ietfTag As String = CType(_db.GetValueNoNull("dbo.tblLanguage", "Lang_strIETF_Tag", String.Format("WHERE Lang_strINIFile = {0}", DCEngine.SQLServerStr(preferredLangIniFile)), Nothing), String)

        Dim builder As New UriBuilder(webHelp)

        ' Add missing trailing slash
        If Not builder.Path.EndsWith("/"c) Then
            builder.Path += "/"
        End If

        ' Append query string
        Return New Uri(builder.Uri, String.Format("api?appCode={0}&objectId={1}&ietfTag={2}", _
                                                         appCode, _
                                                         objectId, _
                                                         ietfTag))
    End Function

    ''' <summary>
    ''' Displays Calrevel wiki page with help.
    ''' </summary>
    ''' <param name="webHelp">Calrevel web help base uri.</param>
    ''' <param name="appCode">Calrevel application code.</param>
    ''' <param name="objectId">Calrevel object id.</param>
    ''' <param name="preferredLangIniFile">Preferred language ini file.</param>
    Public Sub ShowWebHelp(webHelp As Uri, appCode As String, objectId As Integer, preferredLangIniFile As String)
        Dim uriBuilt As Uri
        Try
            uriBuilt = BuildUri(webHelp, appCode, objectId, preferredLangIniFile)
        Catch ex As Exception
            Throw New ApplicationException("Calrevel Help is not installed.", ex)
        End Try
        Dim startInfo = New ProcessStartInfo() _
        With {
            .FileName = uriBuilt.ToString(),
            .UseShellExecute = True
        }
        _startProcess(startInfo)
    End Sub
End Class
