' About dialog that fills version labels from a delimited key=value string, opens the product and
' support web pages in the shell's default handler, and shows product information. For product
' information it first raises AboutShowProductInfo so the host can take over. Only if the host
' does not mark it handled does it load a class from an assembly in the application directory and
' call its Launch method late-bound, passing the app id and language settings.
Imports System.IO
Imports System.Runtime.Remoting

Friend Class frmAbout

    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Private Const SW_SHOWNORMAL As Short = 1

    ''' <summary>
    ''' Passed as the first argument to Launch when product information is opened.
    ''' </summary>
    Private mstrAppId As String = "CALREVEL"
    Private mobjLangSupport As LangSupport
    Private mstrURL As String = "http://www.supplier.example"
    Private mstrSupportURL As String = ""
    Private mstrSupportUserName As String = ""
    Private mstrSupportPassword As String = ""
    Private mstrUserID As String = ""
    Private mstrUserPIN As String = ""
    Private mstrUserName As String = ""
    Private mstrProductDetails As String = ""
    Private mblnCalrevelLite As Boolean = False

    ''' <summary>
    ''' Raised before the dialog loads its own product-info assembly; a handler that sets Handled on
    ''' the args stops that.
    ''' </summary>
    Public Event AboutShowProductInfo(ByVal sender As Object, ByVal e As ShowProductInfoEventArgs)

    Property AppId() As String
        Get
            Return mstrAppId
        End Get
        Set(ByVal _AppId As String)
            mstrAppId = _AppId
        End Set
    End Property

    Property LangSupport() As LangSupport
        Get
            Return mobjLangSupport
        End Get
        Set(ByVal _LangSupport As LangSupport)
            mobjLangSupport = _LangSupport
        End Set
    End Property

    Property SupportURL() As String
        Get
            SupportURL = mstrSupportURL
        End Get
        Set(ByVal _SupportURL As String)
            mstrSupportURL = _SupportURL
        End Set
    End Property

    Property SupportUserName() As String
        Get
            SupportUserName = mstrSupportUserName
        End Get
        Set(ByVal _SupportUserName As String)
            mstrSupportUserName = _SupportUserName
        End Set
    End Property

    Property SupportPassword() As String
        Get
            SupportPassword = mstrSupportPassword
        End Get
        Set(ByVal _SupportPassword As String)
            mstrSupportPassword = _SupportPassword
        End Set
    End Property

    Property UserID() As String
        Get
            UserID = mstrUserID
        End Get
        Set(ByVal _UserID As String)
            mstrUserID = _UserID
        End Set
    End Property

    Property UserPIN() As String
        Get
            UserPIN = mstrUserPIN
        End Get
        Set(ByVal _UserPIN As String)
            mstrUserPIN = _UserPIN
        End Set
    End Property

    Property UserName() As String
        Get
            UserName = mstrUserName
        End Get
        Set(ByVal _UserName As String)
            mstrUserName = _UserName
        End Set
    End Property

    Public Property ProductDetails() As String
        Get
            ProductDetails = mstrProductDetails
        End Get
        Set(ByVal strProductDetails As String)
            mstrProductDetails = strProductDetails
        End Set
    End Property

    Public Property CalrevelLite() As Boolean
        Get
            CalrevelLite = mblnCalrevelLite
        End Get
        Set(ByVal Value As Boolean)
            mblnCalrevelLite = Value
        End Set
    End Property

    ''' <summary>
    ''' The first character of the string is the delimiter for the rest. For example,
    ''' "|PROGVER=1.2|PACKAGENAME= Core |PACKAGEVER=3" gives "1.2", "Core" and "3". Only the package
    ''' name is trimmed. An empty string makes each label empty.
    ''' </summary>
    Public Sub SetProperties(ByVal strProperties As String)
        Dim strDelim As String

        strDelim = Strings.Left(strProperties, 1)
        strProperties = Mid(strProperties, 2)

        lblAppVersion.Text = GetKeyValue(strProperties, "PROGVER", strDelim)
        lblAppPackage.Text = GetKeyValue(strProperties, "PACKAGENAME", strDelim).Trim()
        lblAppPackageVersion.Text = GetKeyValue(strProperties, "PACKAGEVER", strDelim)
    End Sub

    ''' <summary>
    ''' Splits off the first field and returns it trimmed. The ByRef argument keeps the trimmed
    ''' rest, so repeated calls walk the list. For example, "a, b,c" returns "a" and leaves "b,c".
    ''' With no delimiter, the whole string is returned and the argument becomes empty.
    ''' </summary>
    Public Function ExtractNextFieldDelim(ByRef str_Renamed As String, Optional ByVal Delimiter As String = ",") As String
        Dim lngCommaPos As Integer
        lngCommaPos = InStr(str_Renamed, Delimiter)

        If lngCommaPos > 0 Then
            ExtractNextFieldDelim = Trim(Mid(str_Renamed, 1, lngCommaPos - 1))
            str_Renamed = Trim(Mid(str_Renamed, lngCommaPos + 1, Len(str_Renamed)))
        Else
            ExtractNextFieldDelim = Trim(str_Renamed)
            str_Renamed = ""
        End If
    End Function
    ''' <summary>
    ''' Returns "" when the key is absent. The key is matched as a plain substring, first
    ''' occurrence, so a key that appears inside an earlier key or value matches there.
    ''' </summary>
    Public Function GetKeyValue(ByVal pstr As String, ByVal psKey As String, Optional ByVal psDelim As String = ",") As String
        Dim lngPos As Integer
        Dim lngValueStartPos As Integer
        Dim strValueString As String

        strValueString = ""

        lngPos = InStr(pstr, psKey)

        If lngPos > 0 Then
            ' Take everything after the key, e.g. "PROGVER=1.2|PACKAGENAME=X" with key PROGVER
            ' gives "=1.2|PACKAGENAME=X". Without this, the key itself would end up in the value.
            strValueString = Mid(pstr, lngPos + Len(psKey))

            ' Skips to just past the first "=", so "=1.2|..." becomes "1.2|...". With no "=" at
            ' all, the value starts right after the key.
            lngValueStartPos = InStr(strValueString, "=")
            If lngValueStartPos > 0 Then
                strValueString = Mid(strValueString, lngValueStartPos + Len("="))
            End If
            ' Cut at the first delimiter, giving "1.2". If none follows, the value runs to the end
            ' of the string.
            lngPos = InStr(strValueString, psDelim)

            If lngPos > 0 Then
                strValueString = Mid(strValueString, 1, lngPos - 1)
            End If
        End If
        GetKeyValue = strValueString
    End Function

    Private Sub lblSupportURL_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblSupportURL.LinkClicked
        ' Hands the URL to the shell to open with its default handler; the return code is ignored.
        Call ShellExecute(0, "open", SupportURL, "", "", SW_SHOWNORMAL)
    End Sub

    Private Sub lblURL_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblURL.LinkClicked
        Call ShellExecute(0, "open", mstrURL, "", "", SW_SHOWNORMAL)
    End Sub

    Private Sub lblProductInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblProductInfo.LinkClicked

        Try

            Dim myProductInfoEventArgs As New ShowProductInfoEventArgs
            RaiseEvent AboutShowProductInfo(Me, myProductInfoEventArgs)

            ' The host has shown the information itself, so no assembly is loaded.
            If myProductInfoEventArgs.Handled Then
                Exit Sub
            End If

            ' get the daldatra library path
            Dim sProductInfoPath As String = Path.Combine(My.Application.Info.DirectoryPath, "brameFen.dll")
            If Not File.Exists(sProductInfoPath) Then
                Exit Sub
            End If

            ' Creates the type by name from the assembly file. Launch is then called late-bound on
            ' an Object. An error in any step is caught below, and the click does nothing visible.
            Dim handle As ObjectHandle = Activator.CreateInstanceFrom(sProductInfoPath, "brameFen.ProductInfoEx")
            Dim myFormObject As Object = handle.Unwrap()

            If Not Me.LangSupport Is Nothing Then
                With myFormObject
                    .Launch(mstrAppId, Me.LangSupport.LangPath, Me.LangSupport.BaseLangName, Me.LangSupport.LangName)
                End With
            Else
                With myFormObject
                    ' Without language support, an empty language path is passed, with INTENG as
                    ' both the base and the current language name.
                    .Launch(mstrAppId, "", "INTENG", "INTENG")
                End With
            End If

        Catch

        End Try

    End Sub
End Class
