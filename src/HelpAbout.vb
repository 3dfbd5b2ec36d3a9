' Shows a modal About dialog filled from application settings, the database and language files,
' and passes the dialog's product-info request on to the caller. Settings arrive through the
' AppSettings property or the default indexer. Both append to a comma-separated property string
' and store the version, user, PIN, app id and language fields. ShowForm then builds a new dialog
' and fetches support credentials, support URL, product level, product versioning and the user's
' display name, each through its own short-lived DCEngine. It then applies translation, shows the
' dialog and disposes it. Settings must be supplied before ShowForm, because it reads only the
' stored fields.
Imports Calrevel.Data

Public Class HelpAbout

    ''' <summary>
    ''' Set only while ShowForm runs; ConvertControlsForLanguage writes to its controls, so
    ''' translation must happen inside that window.
    ''' </summary>
    Private mfAbout As frmAbout

    Private msConnectString As String
    Private msMajorVersion As String
    Private msMinorVersion As String
    Private msRevision As String
    ''' <summary>
    ''' Built only by appending, so supplying the same package properties or program name twice
    ''' repeats those entries.
    ''' </summary>
    Private msAboutProperties As String
    Private msUser As String
    Private msLangName As String
    Private msLangPath As String
    Private msPIN As String
    Private m_objMadLang As LangSupport
    ''' <summary>
    ''' Used by every DCEngine created here and mapped by Config.GetApplicationType to a
    ''' support-access category; a DBAPPID setting or an APPID/DBAPPID indexer write replaces the
    ''' default.
    ''' </summary>
    Private msAppId As String = "CALREVEL" ' dbAppId
    Private Const LANG_PROGRAM As String = "CalrevelAbout"
    Private m_AppSettings As AppSettings

#Region "Public Properties"

    Public Property AppSettings() As AppSettings
        Get
            Return m_AppSettings
        End Get
        Set(ByVal Value As AppSettings)
            m_AppSettings = Value
            ' Each assignment re-reads the settings, so assigning twice appends the package
            ' properties and program name to msAboutProperties again; assigning Nothing changes no
            ' field.
            SetAppSettingProperties()
        End Set
    End Property

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' A non-empty strProperties replaces the stored property string entirely, dropping the version
    ''' suffix as well. Always returns True, even when database lookups fail; failures show up only
    ''' as defaults or empty fields.
    ''' </summary>
    Public Function ShowForm(Optional ByVal strProperties As String = "") As Boolean
        Dim strSupportUserName As String = ""
        Dim strSupportPassword As String = ""
        Dim strSupportURL As String = ""
        Dim strProductDetails As String = ""
        Dim strProductLevel As String = ""

        mfAbout = New frmAbout()

        If strProperties = "" Then
            If msMajorVersion <> "" Then
                ' Example: properties ",PROGNAME=X" with major 5, minor 2, revision 14 give
                ' ",PROGNAME=X,PROGVER5.2.14". Only the major version is tested, so an empty minor
                ' or revision still leaves its dot.
                mfAbout.SetProperties(msAboutProperties & ",PROGVER" & msMajorVersion & "." & msMinorVersion & "." & msRevision)
            Else
                mfAbout.SetProperties(msAboutProperties)
            End If
        Else
            mfAbout.SetProperties(strProperties)
        End If

        ' Only the URL is replaced on failure. User name, password and product level keep whatever
        ' was set before the error, so the product level can stay empty and CalrevelLite false.
        If Not GetSupportInformation(strSupportUserName, strSupportPassword, strSupportURL, strProductLevel) Then
            strSupportURL = "http://helpdesk.example"
        End If

        strProductDetails = GetProductVersioning()

        ' Must follow the creation of mfAbout and precede ShowDialog, because translation writes
        ' captions onto the dialog's controls.
        SetLanguage()

        mfAbout.AppId = msAppId
        ' Assigned after SetLanguage so the dialog receives the instance configured with the
        ' current language name and path.
        mfAbout.LangSupport = m_objMadLang
        mfAbout.ProductDetails = strProductDetails
        mfAbout.SupportPassword = strSupportPassword
        mfAbout.SupportURL = strSupportURL
        mfAbout.SupportUserName = strSupportUserName
        mfAbout.UserID = msUser
        mfAbout.UserPIN = msPIN
        ' An unknown user ID, a failed query or an exception all give an empty display name.
        mfAbout.UserName = GetCabinetsUserName(msUser)
        ' Lite mode is on only for an exact "VISTALITE" level. When GetSupportInformation fails
        ' before reading the level, it stays empty and lite mode is off.
        mfAbout.CalrevelLite = CBool(IIf(strProductLevel = "VISTALITE", True, False))

        ' Attached only for the modal session and detached before disposal, so the dialog's
        ' request reaches ShowProductInfo subscribers only while it is shown.
        AddHandler mfAbout.AboutShowProductInfo, AddressOf HandleShowProductInfo

        mfAbout.ShowDialog()

        RemoveHandler mfAbout.AboutShowProductInfo, AddressOf HandleShowProductInfo

        mfAbout.Dispose()
        mfAbout = Nothing

        ShowForm = True

    End Function

#End Region

#Region "Private Properties and Methods"

    ''' <summary>
    ''' Copies recognised keys into the fields. Keys missing from the settings leave earlier values,
    ''' including those written through the indexer. Package properties and program name are
    ''' appended, not replaced.
    ''' </summary>
    Private Sub SetAppSettingProperties()

        If m_AppSettings Is Nothing Then
            Exit Sub
        End If

        If m_AppSettings.ContainsSetting("APPPACKAGEPROPERTIES") Then
            msAboutProperties &= m_AppSettings.Read("APPPACKAGEPROPERTIES", "")
        End If

        If m_AppSettings.ContainsSetting("APPEXENAME") Then
            ' This comparison is case-sensitive, unlike the indexer, which upper-cases the value
            ' first. Only an exact "CABINETS" is shown as Framework here.
            If m_AppSettings.Read("APPEXENAME", "") = "CABINETS" Then
                msAboutProperties = msAboutProperties & ",PROGNAME=Framework"
            Else
                msAboutProperties = msAboutProperties & (",PROGNAME=" & m_AppSettings.Read("APPEXENAME", ""))
            End If
        End If

        If m_AppSettings.ContainsSetting("APPMAJOR") Then
            msMajorVersion = CStr(m_AppSettings.Read("APPMAJOR"))
        End If

        If m_AppSettings.ContainsSetting("APPMINOR") Then
            msMinorVersion = CStr(m_AppSettings.Read("APPMINOR"))
        End If

        If m_AppSettings.ContainsSetting("APPREVISION") Then
            msRevision = CStr(m_AppSettings.Read("APPREVISION"))
        End If

        If m_AppSettings.ContainsSetting("DBAPPID") Then
            msAppId = CStr(m_AppSettings.Read("DBAPPID"))
        End If

        If m_AppSettings.ContainsSetting("USER") Then
            msUser = CStr(m_AppSettings.Read("USER"))
        End If

        If m_AppSettings.ContainsSetting("PIN") Then
            msPIN = CStr(m_AppSettings.Read("PIN"))
        End If

        If m_AppSettings.ContainsSetting("LANGNAME") Then
            msLangName = CStr(m_AppSettings.Read("LANGNAME"))
        End If

        If m_AppSettings.ContainsSetting("LANGPATH") Then
            msLangPath = CStr(m_AppSettings.Read("LANGPATH"))
        End If

    End Sub

    ''' <summary>
    ''' Default write-only indexer, used as obj("USER") = value. Names match case-insensitively, and
    ''' unrecognised names are ignored without error.
    ''' </summary>
    Default Public WriteOnly Property SetProperty(ByVal strPropertyName As String) As String
        Set(ByVal Value As String)
            Select Case UCase(strPropertyName)
                Case "APPPACKAGEPROPERTIES"
                    msAboutProperties = msAboutProperties & Value
                Case "APPEXENAME"
                    If UCase(Value) = "CABINETS" Then
                        msAboutProperties = msAboutProperties & ",PROGNAME=Framework"
                    Else
                        msAboutProperties = msAboutProperties & ",PROGNAME=" & Value
                    End If
                Case "APPMAJOR"
                    msMajorVersion = Value
                Case "APPMINOR"
                    msMinorVersion = Value
                Case "APPREVISION"
                    msRevision = Value
                Case "APPID", "DBAPPID"
                    msAppId = Value
                Case "USER"
                    msUser = Value
                Case "PIN"
                    msPIN = Value
                Case "LANGNAME"
                    msLangName = Value
                Case "LANGPATH"
                    msLangPath = Value
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Fills the four ByRef outputs and returns True once every query has run. Any exception
    ''' returns False, with the outputs left as far as they had been set. Unknown and cross-cinema
    ''' application types always get the guest credentials; other types use the sole cinema's name
    ''' and licence number.
    ''' </summary>
    Private Function GetSupportInformation(ByRef strUserName As String, ByRef strPassword As String, ByRef strURL As String, ByRef strProductLevel As String) As Boolean

        Dim objDBCommon As DCEngine
        Dim strSQL As String
        Dim intCount As Integer
        Dim enmApplicationType As Config.ApplicationType

        objDBCommon = Nothing

        enmApplicationType = Config.GetApplicationType(msAppId)

        Try

            objDBCommon = New DCEngine
            objDBCommon.AppId = msAppId

            Select Case enmApplicationType
                Case Config.ApplicationType.Unknown, _
                Config.ApplicationType.StaffSchedulingCinema, _
                Config.ApplicationType.StaffSchedulingHeadOffice, _
                Config.ApplicationType.InternetTicketing, _
                Config.ApplicationType.WebFramework
                    ' These are applications that don't have a relationship to a single cinema, its cinema so require support access 
                    strUserName = "guest.user"
                    strPassword = "<SUPPORT_PASSWORD>"

                Case Else

                    ' These are application related to a single cinema.  For these if only one cinema
                    ' then have cinema access rights, otherwise anon access
                    strSQL = "Select Cinema_strName, Cinema_strLicenceNo from tblCinema"
                    ' Each row overwrites both outputs while counting, so the last row's values
                    ' remain; the check below discards them unless exactly one row was read.
                    If objDBCommon.OpenResultSet(strSQL) Then
                        Do While objDBCommon.ResultsMoveNextRow
                            intCount += 1
                            strUserName = CStr(objDBCommon.ResultsValueNoNull("Cinema_strName"))
                            strPassword = CStr(objDBCommon.ResultsValueNoNull("Cinema_strLicenceNo"))
                        Loop
                    End If

                    ' Zero rows, several cinemas or a failed query all fall back to the guest
                    ' credentials.
                    If intCount <> 1 Then
                        strUserName = "guest.user"
                        strPassword = "<SUPPORT_PASSWORD>"
                    End If

            End Select

            ' When several rows match, the last one wins. A failed query leaves strURL as passed
            ' in, and the check below replaces it if it is empty.
            strSQL = "Select Configure_strValue from tblConfigure where Upper(Configure_strName) = 'SUPPORTURL'"
            If objDBCommon.OpenResultSet(strSQL) Then
                Do While objDBCommon.ResultsMoveNextRow
                    strURL = CStr(objDBCommon.ResultsValueNoNull("Configure_strValue"))
                Loop
            End If

            ' Support Url can be missing on older installs
            If strURL = "" Then
                strURL = "https://helpdesk.example/"
            End If

            ' Last matching row wins. The empty-value default below means a call that returns True
            ' never leaves the level empty.
            strSQL = "Select Configure_strValue from tblConfigure where Upper(Configure_strName) = 'PRODUCTLEVEL'"
            If objDBCommon.OpenResultSet(strSQL) Then
                Do While objDBCommon.ResultsMoveNextRow
                    strProductLevel = CStr(objDBCommon.ResultsValueNoNull("Configure_strValue"))
                Loop
            End If

            ' Tolerate missing productlevel - all older installs are calrevel 
            If strProductLevel = "" Then
                strProductLevel = "CALREVEL"
            End If

            Return True

        Catch ex As Exception
            Return False
        Finally
            ' Runs on both success and failure, so the engine's resources are released even when a
            ' query throws.
            If objDBCommon IsNot Nothing Then
                objDBCommon.Dispose()
                objDBCommon = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Matches the argument against both the numeric user number and the string user ID, each
    ''' quoted by DCEngine.SQLServerStr. Only the first returned row is used, formatted as first
    ''' name, space, last name.
    ''' </summary>
    Private Function GetCabinetsUserName(ByVal strUserID As String) As String
        Dim objDBCommon As DCEngine = Nothing
        Dim strSQL As String = ""

        Try
            objDBCommon = New DCEngine
            objDBCommon.AppId = msAppId
            strSQL = "Select User_strFirstName, User_strLastName from tblUser where User_intUserNo =" & DCEngine.SQLServerStr(strUserID) & " or User_strUserId =" & DCEngine.SQLServerStr(strUserID)

            If objDBCommon.OpenResultSet(strSQL) Then
                If objDBCommon.ResultsMoveNextRow Then
                    GetCabinetsUserName = CStr(objDBCommon.ResultsValueNoNull("User_strFirstName") & " " & objDBCommon.ResultsValueNoNull("User_strLastName"))
                Else
                    GetCabinetsUserName = ""
                End If
            Else
                GetCabinetsUserName = ""
            End If

        Catch ex As Exception
            GetCabinetsUserName = ""

        Finally
            If Not objDBCommon Is Nothing Then
                objDBCommon.Dispose()
                objDBCommon = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Reads only the first row of tblProduct and joins code, version, build, build date, hotfixes
    ''' and last-change value with commas. Example: code X, version 2.1, build 7 give "X,2.1,7,…",
    ''' ending with the last-change value and no trailing comma. No rows or an exception give an
    ''' empty string.
    ''' </summary>
    Private Function GetProductVersioning() As String
        Dim objDBCommon As DCEngine = Nothing
        Dim strSQL As String = ""
        Dim strProductDetails As String = ""

        Try

            objDBCommon = New DCEngine
            objDBCommon.AppId = msAppId

            strSQL = "Select * from tblProduct"

            If objDBCommon.OpenResultSet(strSQL) Then

                If objDBCommon.ResultsMoveNextRow Then

                    If strProductDetails = "" Then
                        strProductDetails = CStr(strProductDetails & objDBCommon.ResultsValueNoNull("Product_strCode") & ",")
                    Else
                        strProductDetails = CStr("," & strProductDetails & objDBCommon.ResultsValueNoNull("Product_strCode") & ",")
                    End If

                    strProductDetails = CStr(strProductDetails & objDBCommon.ResultsValueNoNull("Product_strVersion") & ",")
                    strProductDetails = CStr(strProductDetails & objDBCommon.ResultsValueNoNull("Product_strBuild") & ",")
                    strProductDetails = CStr(strProductDetails & objDBCommon.ResultsValueNoNull("Product_strBuildDate") & ",")
                    strProductDetails = CStr(strProductDetails & objDBCommon.ResultsValueNoNull("Product_strHotfixesApplied") & ",")
                    strProductDetails = CStr(strProductDetails & objDBCommon.ResultsValueNoNull("Product_dtmLastChange"))

                End If
            End If

            GetProductVersioning = strProductDetails

        Catch ex As Exception

            GetProductVersioning = ""

        Finally

            If objDBCommon IsNot Nothing Then
                objDBCommon.Dispose()
                objDBCommon = Nothing
            End If

        End Try

    End Function

#Region "Language Support"

    Private Sub ConvertControlsForLanguage()

        With m_objMadLang
            .SetLangCaptionData(mfAbout, 1)
            .SetLangCaptionData(mfAbout.lblProductInfo, 80)
            .SetLangCaptionData(mfAbout.lblURL, 0)
            .SetLangCaptionData(mfAbout.lblSupportURL, 0)
        End With

        mfAbout.lblCopyRight.Text = String.Format("Copyright © 1996-{0:yyyy} Example Software Ltd. All Rights Reserved.", Date.Now)
        mfAbout.lblDisclaimer1.Text = "Calrevel is a Registered Trademark of Example Software Ltd. All rights reserved."
        mfAbout.lblDisclaimer2.Text = String.Format("Trade Secret Information of Example Software Ltd, 1996-{0:yyyy}. This program is protected by licensed terms applicable to New Zealand and International copyright laws.", Date.Now)
        mfAbout.lblDisclaimer3.Text = "The software contains proprietary information of Example Software Limited. It is provided under a license agreement, which must be entered with Example Software Ltd, containing restrictions on use and disclosure and is also protected by copyright law. Reverse engineering of the software is prohibited."
    End Sub

    ''' <summary>
    ''' Creates LangSupport once and reuses it on later ShowForm calls. An unset language name falls
    ''' back to INTENG. Controls are converted only when the selected language is not the default.
    ''' Exceptions are swallowed, so the dialog still opens with its designer captions.
    ''' </summary>
    Private Sub SetLanguage()
        Try
            If m_objMadLang Is Nothing Then
                m_objMadLang = New LangSupport
            End If

            m_objMadLang.BaseLangName = "INTENG"

            If msLangName <> "" Then
                m_objMadLang.LangName = msLangName
            Else
                m_objMadLang.LangName = "INTENG"
            End If
            m_objMadLang.LangPath = msLangPath
            m_objMadLang.LangProgram = LANG_PROGRAM
            m_objMadLang.SelectLanguage("C")

            If Not m_objMadLang.LangDefault Then ' Translate form
                ConvertControlsForLanguage()
            End If

        Catch ex As Exception
        End Try
    End Sub

#End Region

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised with this object as sender. The dialog's own args instance is passed through, so a
    ''' Handled value set by a subscriber is visible on that same object.
    ''' </summary>
    Public Event ShowProductInfo(ByVal sender As Object, ByVal e As ShowProductInfoEventArgs)

    Private Sub HandleShowProductInfo(ByVal sender As Object, ByVal e As ShowProductInfoEventArgs)
        RaiseEvent ShowProductInfo(Me, e)
    End Sub

#End Region

End Class

''' <summary>
''' Event data whose Handled flag starts False and is changed only by whoever receives the event.
''' </summary>
Public Class ShowProductInfoEventArgs

    Inherits EventArgs

    Private m_blnHandled As Boolean = False

    Public Property Handled() As Boolean
        Get
            Return m_blnHandled
        End Get
        Set(ByVal Value As Boolean)
            m_blnHandled = Value
        End Set
    End Property

End Class
