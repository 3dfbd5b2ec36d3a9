Imports System.IO
Imports System.Xml
Imports Calrevel.Data
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

''' <summary>
''' LangSupport code
''' </summary>
''' <remarks></remarks>
<CLSCompliant(True)> _
Public Class LangSupport


    ''' <summary>Constant string error source</summary>
    Private Const ERROR_SOURCE As String = "LangSupport"

    ''' <summary>Constant string that represents English</summary>
    Private Const LANGNAME_ENGLISH As String = "INTENG"

    ''' <summary>Constant string of five zeros</summary>
    Private Const CODE_PADDING As String = "00000"

    '' Message Section Name
    ''' <summary>Constant for the name of the default section.</summary>
    Private Const SECTION_DEFAULT As String = "Text"

    ''' <summary>Constant for the name of the section that houses the menus.</summary>
    Private Const SECTION_MENU As String = "Menu"

    ''' <summary>Constant for the name of the section that houses the messages.</summary>
    Private Const SECTION_MESSAGE As String = "Message"

    ''' <summary>Constant for the name of the section according to the Picture </summary>
    Private Const SECTION_PICTURE As String = "Picture"

    ''' <summary>String for the path of language file</summary>
    Private m_strLangPath As String = ""

    ''' <summary>String for custom language name</summary>
    Private m_strLangName As String = ""

    ''' <summary>String for the base language name (English, French ...)</summary>
    Private m_strBaseLangName As String = ""

    ''' <summary>String for custom language file name</summary>
    Private m_strLangFile As String = ""

    ''' <summary>String for the base language file name</summary>
    Private m_strBaseLangFile As String = ""

    ''' <summary>String for the English language file name</summary>
    Private m_strEnglishLangFile As String = ""


    ' True if LangName = English text file not customized
    ''' <summary>True if custom language is the default (English)</summary>
    Private m_blnLangDefault As Boolean

    ' True if BaseLangName = English text file not customized
    ''' <summary>True if base language is the default (English)</summary>
    Private m_blnBaseLangDefault As Boolean

    ''' <summary>Variable k=specific name</summary>
    Private m_strLangProgram As String = SECTION_DEFAULT

    ''' <summary>True for setting new language file name</summary>
    Private m_blnLoadNewLang As Boolean

    ''' <summary>String for the name of application type</summary>
    Private m_strApplicationType As String = ""

    ''' <summary>True for setting the system modal message box</summary>
    Private m_blnSystemModalMsgBox As Boolean = False

    ''' <summary>True if the language files are not available</summary>
    Private m_blnLangDisabled As Boolean = False

    ''' <summary>String for Suffix path</summary>
    Private _applicationSuffix As String = ""

    ''' <summary>String for user file name</summary>
    Private m_strUserFileName As String = ""

    ''' <summary>String for custom user file name</summary>
    Private m_strUserCustomFileName As String = ""

    ''' <summary>String for Base file name</summary>
    Private m_strBaseFileName As String = ""

    ''' <summary>String for custom base file name</summary>
    Private m_strBaseCustomFileName As String = ""

    ''' <summary>String for English file name</summary>
    Private m_strEnglishFileName As String

    ''' <summary>String for custom English file name</summary>
    Private m_strEnglishCustomFileName As String

    ''' <summary>Variable for Calrevel language code</summary>
    Private m_strCalrevelLangCode As String

    ''' <summary>Variable of IETF language code</summary>
    Private m_strIetfLangcode As String

    ''' <summary>Variable for display name of languages supported by Calrevel </summary>
    Private m_strDisplayName As String

    ''' <summary>
    ''' The language path
    ''' </summary>
    ''' <value>The language path</value>
    ''' <remarks></remarks>
    Property LangPath() As String
        Get
            Return m_strLangPath
        End Get
        Set(ByVal Value As String)
            Dim intStartBracket As Short
            Dim intEndBracket As Short

            m_strLangPath = Value

            'If [TUX] is included in the path, extract it and copy it to Application type.
            intStartBracket = InStr(m_strLangPath, "[")
            intEndBracket = InStr(m_strLangPath, "]")

            ' A bracketed prefix is moved into the application type and dropped from the path.
            ' The pair is expected at the start, since Left counts from the first character.
            ' Example: "[TUX]C:\Lang" gives type "[TUX]" and path "C:\Lang".
            If intStartBracket > 0 And intEndBracket > 0 And intStartBracket < intEndBracket Then
                m_strApplicationType = Left(m_strLangPath, intEndBracket - intStartBracket + 1)
                m_strLangPath = Right(m_strLangPath, Len(m_strLangPath) - intEndBracket)
            End If

            If m_strLangPath <> "" Then
                ' The trailing backslash lets SelectLanguage append file names directly, for
                ' example "C:\Lang" becomes "C:\Lang\".
                If Right(m_strLangPath, 1) <> "\" Then m_strLangPath = m_strLangPath & "\"
            End If
        End Set
    End Property

    ''' <summary>
    ''' The un-customized language name (English, French ...)
    ''' </summary>
    ''' <value>The un-customized language name (English, French ...)</value>
    ''' <remarks></remarks>
    Property LangName() As String
        Get
            Return m_strLangName
        End Get
        Set(ByVal Value As String)
            ' Only a real change sets the reload flag checked by SelectLanguage.
            If m_strLangName <> Value Then
                m_strLangName = Value
                m_blnLoadNewLang = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The customized language name
    ''' </summary>
    ''' <value>The customized language name</value>
    ''' <remarks></remarks>
    Property BaseLangName() As String
        Get
            Return m_strBaseLangName
        End Get
        Set(ByVal Value As String)
            If m_strBaseLangName <> Value Then
                m_strBaseLangName = Value
                m_blnLoadNewLang = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The base language file name
    ''' </summary>
    ''' <value>The base language file name</value>
    ''' <remarks></remarks>
    ReadOnly Property BaseLangFile() As String
        Get
            Return m_strBaseLangFile
        End Get
    End Property

    ''' <summary>
    ''' The language file name
    ''' </summary>
    ''' <value>The language file name</value>
    ''' <remarks></remarks>
    ReadOnly Property LangFile() As String
        Get
            Return m_strLangFile
        End Get
    End Property

    ''' <summary>
    ''' Return True if custom language equals English
    ''' </summary>
    ''' <value>True if custom language equals English</value>
    ''' <remarks></remarks>
    ReadOnly Property LangDefault() As Boolean
        Get
            Return m_blnLangDefault
        End Get
    End Property

    ''' <summary>
    ''' Return True if base language equals English
    ''' </summary>
    ''' <value>True if base language equals English</value>
    ''' <remarks></remarks>
    ReadOnly Property BaseLangDefault() As Boolean
        Get
            Return m_blnBaseLangDefault
        End Get
    End Property

    ''' <summary>
    ''' The language program variable = specific name (rather than applicaiton section)
    ''' </summary>
    ''' <value>The language program variable</value>
    ''' <remarks></remarks>
    Property LangProgram() As String
        Get
            Return m_strLangProgram
        End Get
        Set(ByVal Value As String)
            m_strLangProgram = Value
        End Set
    End Property

    ''' <summary>
    ''' The language message service system modal (not tasking the current activity)
    ''' </summary>
    ''' <value>The language message service system modal</value>
    ''' <remarks></remarks>
    Property LangMsgSystemModal() As Boolean
        Get
            Return m_blnSystemModalMsgBox
        End Get
        Set(ByVal Value As Boolean)
            m_blnSystemModalMsgBox = Value
        End Set
    End Property

    ''' <summary>
    ''' The language used in Calrevel
    ''' </summary>
    ''' <value>The language used in Calrevel</value>
    ''' <remarks></remarks>
    ReadOnly Property CalrevelLangCode() As String
        Get
            Return m_strCalrevelLangCode
        End Get
    End Property

    ''' <summary>
    ''' The language is used in the IETF
    ''' </summary>
    ''' <value>The language used in the IETF</value>
    ''' <remarks></remarks>
    ReadOnly Property IetfLangcode() As String
        Get
            Return m_strIetfLangcode
        End Get
    End Property

    ''' <summary>
    ''' The display name of language supported
    ''' </summary>
    ''' <value>The display name of language supported</value>
    ''' <remarks></remarks>
    ReadOnly Property DisplayName() As String
        Get
            Return m_strDisplayName
        End Get
    End Property


    ''' <summary>
    ''' Select the language in the language text codes file to use by name
    ''' </summary>
    ''' <param name="ApplicationSuffix">String for the name of application suffix file</param>
    ''' <remarks></remarks>
    Public Sub SelectLanguage(ByVal ApplicationSuffix As String)

        ' Runs only after LangName or BaseLangName has changed. The flag starts False.
        If m_blnLoadNewLang = False Then
            Exit Sub
        End If

        Dim strPathLangUser As String
        Dim strPathLangBase As String
        Dim strPathLangEnglish As String

        ' An empty LangName takes the base language name.
        If m_strLangName = "" Then m_strLangName = m_strBaseLangName

        'Load default file if no specific user or based language is selected
        _applicationSuffix = ApplicationSuffix
        ' Names are upper-cased, the folder is kept as given. They serve both as store keys and as the values compared
        ' below. Example: path "C:\Lang\", name "French" and suffix "App" give
        ' "C:\Lang\FRENCH_APP.XML" and custom file "C:\Lang\FRENCH_APPC.XML".
        strPathLangUser = m_strLangPath & UCase(m_strLangName & "_" & ApplicationSuffix)
        strPathLangBase = m_strLangPath & UCase(m_strBaseLangName & "_" & ApplicationSuffix)
        strPathLangEnglish = m_strLangPath & UCase(LANGNAME_ENGLISH & "_" & ApplicationSuffix)

        m_strUserCustomFileName = strPathLangUser & "C.XML"
        m_strUserFileName = strPathLangUser & ".XML"
        m_strBaseFileName = strPathLangBase & ".XML"
        m_strBaseCustomFileName = strPathLangBase & "C.XML"
        m_strEnglishFileName = strPathLangEnglish & ".XML"
        m_strEnglishCustomFileName = strPathLangEnglish & "C.XML"

        m_strLangFile = m_strUserFileName
        m_strBaseLangFile = m_strBaseFileName
        m_strEnglishLangFile = m_strEnglishFileName
        ' Stays True only if none of the English, base or user files can be cached.
        m_blnLangDisabled = True 'assume language files are not present

        ' English is cached first so base and user can fall back to it.
        If XmlCacheLangDictionary(m_strEnglishFileName, m_strEnglishCustomFileName) Then
            m_blnLangDisabled = False
        End If

        'Ensure Base Language is loaded, otherwise load English as default Base Language
        If m_strBaseFileName = m_strEnglishFileName Then
            ' A base that is English already, or fails to load, takes the English names,
            ' including m_strBaseLangName.
            LoadDefaultBaseLang()
        Else
            If XmlCacheLangDictionary(m_strBaseFileName, m_strBaseCustomFileName) Then
                m_blnLangDisabled = False
            Else
                LoadDefaultBaseLang()
            End If
        End If

        ' Must follow the base step: a user language that is the same file as the base or
        ' fails to load takes whatever the base resolved to, possibly English.
        If m_strUserFileName = m_strBaseFileName Then
            LoadDefaultUserLang()
        Else
            If XmlCacheLangDictionary(m_strUserFileName, m_strUserCustomFileName) Then
                m_blnLangDisabled = False
            Else
                LoadDefaultUserLang()
            End If
        End If

        'Test if languages are the default language English (base, local and resource)

        If m_strApplicationType <> "" Then
            ' The English flags are recomputed only when LangPath supplied an application
            ' type. Otherwise they keep their earlier values.
            If UCase(m_strLangName) = LANGNAME_ENGLISH Then
                m_blnLangDefault = True
            Else
                m_blnLangDefault = False
            End If

            If UCase(m_strBaseLangName) = LANGNAME_ENGLISH Then
                m_blnBaseLangDefault = True
            Else
                m_blnBaseLangDefault = False
            End If

        End If

        m_blnLoadNewLang = False

    End Sub


    ''' <summary>
    ''' Display a langage-specific message
    ''' </summary>
    ''' <param name="MsgBodyCode">Integer for the Message Body Code</param>
    ''' <param name="MsgType">String for the message type</param>
    ''' <param name="MsgTitleCode">Integer for the message title code</param>
    ''' <param name="MsgFieldsArray">object variable</param>
    ''' <returns>A Result value of Microsoft.VisualBasic.MsgBoxResult </returns>
    ''' <remarks></remarks>
    Function DispLangMsg(
        ByVal MsgBodyCode As Integer,
        ByVal MsgType As MsgBoxStyle,
        ByVal MsgTitleCode As Integer,
        Optional ByVal MsgFieldsArray As Object = Nothing _
        ) As MsgBoxResult
        Dim strMsgBody As String
        Dim strMsgTitle As String

        strMsgBody = GetXmlPhrase(SECTION_MESSAGE, VB6.Format(MsgBodyCode, CODE_PADDING))
        strMsgTitle = GetXmlPhrase(SECTION_MESSAGE, VB6.Format(MsgTitleCode, CODE_PADDING))
        ' The body code is appended to the title even when the title is empty. Example: title
        ' "Error" and body code 42 give "Error(00042)".
        strMsgTitle = strMsgTitle & "(" & VB6.Format(MsgBodyCode, CODE_PADDING) & ")"

        ResolvePlaceholders(strMsgBody, MsgFieldsArray)

        If m_blnSystemModalMsgBox = True Then
            ' The flag is added arithmetically, so MsgType must not already contain
            ' SystemModal when LangMsgSystemModal is True.
            MsgType = MsgType + MsgBoxStyle.SystemModal
        End If

        DispLangMsg = MsgBox(strMsgBody, MsgType, strMsgTitle)

    End Function

    ''' <summary>
    ''' Display a langage-specific message
    ''' </summary>
    ''' <param name="MsgBodyCode">Integer for the Message Body Code</param>
    ''' <param name="MsgType">String for the message type</param>
    ''' <param name="MsgTitleCode">Integer for the message title code</param>
    ''' <param name="MsgFieldsArray">Optional object variable</param>
    ''' <param name="DefaultMsgBodyText">Optional String for the default message body text</param>
    ''' <param name="DefaultMsgTitleText">Optional String for the default message title text</param>
    ''' <returns>A Result value of Microsoft.VisualBasic.MsgBoxResult </returns>
    ''' <remarks></remarks>
    Function DispLangMsgEx(
        ByVal MsgBodyCode As Integer,
        ByVal MsgType As MsgBoxStyle,
        ByVal MsgTitleCode As Integer,
        Optional ByVal MsgFieldsArray As Object = Nothing,
        Optional ByVal DefaultMsgBodyText As String = "",
        Optional ByVal DefaultMsgTitleText As String = ""
        ) As MsgBoxResult

        Dim strMsgBody As String
        Dim strMsgTitle As String

        strMsgBody = GetXmlPhrase(SECTION_MESSAGE, VB6.Format(MsgBodyCode, CODE_PADDING))
        strMsgTitle = GetXmlPhrase(SECTION_MESSAGE, VB6.Format(MsgTitleCode, CODE_PADDING))
        ' Defaults apply only when the lookup is blank after trimming. The code suffix is
        ' still added to a default title.
        If Trim(strMsgBody) = "" Then
            strMsgBody = DefaultMsgBodyText
        End If
        If Trim(strMsgTitle) = "" Then strMsgTitle = DefaultMsgTitleText
        strMsgTitle = strMsgTitle & "(" & VB6.Format(MsgBodyCode, CODE_PADDING) & ")"

        ResolvePlaceholders(strMsgBody, MsgFieldsArray)

        If m_blnSystemModalMsgBox = True Then
            MsgType = MsgType + MsgBoxStyle.SystemModal
        End If

        DispLangMsgEx = MsgBox(strMsgBody, MsgType, strMsgTitle)

    End Function

    ''' <summary>
    ''' Set the language menu with the language text code
    ''' </summary>
    ''' <param name="Control">A variable Control</param>
    ''' <param name="TextCode">Integer value for the Texte code</param>
    ''' <remarks></remarks>
    Sub SetLangMenuCaptionData(ByVal Control As Object, ByVal TextCode As Integer)
        Dim strPhrase As String

        '' Get the custom phrase or the base phrase if the user phrase is not present

        If TextCode = 0 Then Exit Sub

        ' IgnoreStdEnglish leaves the designer text in place when running in default English.
        ' A TextCode of 0 has already returned without touching the control.
        strPhrase = GetXmlPhrase(SECTION_MENU, VB6.Format(TextCode, CODE_PADDING), True)

        If strPhrase <> "" Then
            ' Control is late-bound. Unlike the caption setters this has no Try, so a control
            ' without Text raises here.
            Control.Text = strPhrase
        Else
            'Revert to the default resource value if no language menu custom or base value is found.
            Control.Text = Control.Text
        End If

    End Sub


    ''' <summary>
    ''' Set the language caption with the language text code
    ''' </summary>
    ''' <param name="Control">A variable Control</param>
    ''' <param name="TextCode">Integer value for the Texte code</param>
    ''' <remarks></remarks>
    Sub SetLangCaptionData(ByVal Control As Object, ByVal TextCode As Integer)
        Dim strPhrase As String

        '' Get the custom phrase or the base phrase if the user phrase is not present

        If TextCode = 0 Then Exit Sub

        strPhrase = ""
        strPhrase = GetXmlPhrase(m_strLangProgram, VB6.Format(TextCode, CODE_PADDING), True)

        If strPhrase <> "" Then
            Try
                ' Errors from setting Text on the late-bound control are ignored. An empty
                ' phrase leaves the text unchanged.
                Control.Text = strPhrase
            Catch
            End Try
        Else
            'Name remains as the default resource value, better to load nothing
        End If

    End Sub

    ''' <summary>
    ''' Set the language caption with the language text code
    ''' </summary>
    ''' <param name="Control">A variable Control</param>
    ''' <param name="TextCode">An integer TextCode value</param>
    ''' <param name="DefaultText">Default text data</param>
    ''' <remarks></remarks>
    Sub SetLangCaptionDataEx(ByVal Control As Object, ByVal TextCode As Integer, Optional ByVal DefaultText As String = "")
        Dim strPhrase As String

        '' Get the custom phrase or the base phrase if the user phrase is not present

        If TextCode = 0 Then Exit Sub

        ' No IgnoreStdEnglish here, so English text is applied even in default English.
        strPhrase = GetXmlPhrase(m_strLangProgram, VB6.Format(TextCode, CODE_PADDING))
        If Trim(strPhrase) = "" Then strPhrase = DefaultText

        If strPhrase <> "" Then
            Try
                Control.Text = strPhrase
            Catch
            End Try
        Else
            'Name remains as the default resource value, better to load nothing
        End If

    End Sub

    ''' <summary>
    ''' Set language caption with language text code Ex
    ''' </summary>
    ''' <param name="Control">A variable Control</param>
    ''' <param name="TextCode">An integer TextCode value</param>
    ''' <param name="DefaultText">String for default text data</param>
    ''' <param name="Prefix">String Prefix</param>
    ''' <param name="Suffix">String Suffix path</param>
    ''' <remarks></remarks>
    Sub SetLangCaptionDataAppendEx(ByVal Control As Object, ByVal TextCode As Integer,
                                   Optional ByVal DefaultText As String = "", Optional ByRef Prefix As String = "", Optional ByRef Suffix As String = "")

        Dim strPhrase As String

        '' Get the custom phrase or the base phrase if the user phrase is not present


        If TextCode = 0 Then Exit Sub


        strPhrase = GetXmlPhrase(m_strLangProgram, VB6.Format(TextCode, CODE_PADDING))
        If Trim(strPhrase) = "" Then strPhrase = DefaultText

        Try
            ' Always appends, even when phrase and default are empty, so each call adds
            ' Prefix, phrase and Suffix again onto the current text.
            Control.Text = Control.Text & Prefix & strPhrase & Suffix

        Catch

        End Try


    End Sub

    ''' <summary>
    ''' Set language text code
    ''' </summary>
    ''' <param name="Control">A variable Control</param>
    ''' <param name="TextCode">An integer TextCode value</param>
    ''' <remarks></remarks>
    Sub SetLangTextData(ByVal Control As Object, ByVal TextCode As Integer)
        Dim strPhrase As String

        '' Get the custom phrase or the base phrase if the user phrase is not present

        If TextCode = 0 Then Exit Sub

        strPhrase = GetXmlPhrase(m_strLangProgram, VB6.Format(TextCode, CODE_PADDING), True)

        If strPhrase <> "" Then
            Try
                Control.Text = strPhrase
            Catch
            End Try
        Else
            'Control remains at the default resource value, better to do nothing.
        End If


    End Sub

    ''' <summary>
    ''' Get the language INI Ex
    ''' </summary>
    ''' <param name="TextCode">Integer Text Code</param>
    ''' <param name="Section">Setion with language Code</param>
    ''' <param name="DefaultText">Default text data</param>
    ''' <returns>Default text data</returns>
    ''' <remarks></remarks>
    Function GetLangINIEx(ByVal TextCode As Integer, ByVal Section As String, Optional ByVal DefaultText As String = "") As String
        Dim strPhrase As String

        '' Get the custom phrase or the base phrase if the user phrase is not present
        ''  Section is either "MenuCode", "MessageCode" or Task1CodeLimit for the specific name


        strPhrase = GetXmlPhrase(Section, VB6.Format(TextCode, CODE_PADDING))
        If Trim(strPhrase) = "" Then
            GetLangINIEx = DefaultText
        Else
            GetLangINIEx = strPhrase
        End If


    End Function

    ''' <summary>
    ''' Get the language Ini
    ''' </summary>
    ''' <param name="TextCode">integer variable TextCode</param>
    ''' <param name="Section">variable section</param>
    ''' <returns>String value</returns>
    ''' <remarks></remarks>
    Function GetLangINI(ByVal TextCode As Integer, ByVal Section As String) As String

        '' Get the custom phrase or the base phrase if the user phrase is not present
        '' Section is for a section in the ini file or specific program name

        GetLangINI = GetXmlPhrase(Section, VB6.Format(TextCode, CODE_PADDING))

    End Function

    ''' <summary>
    ''' get the language message text  
    ''' </summary>
    ''' <param name="TextCode">integer value textcode</param>
    ''' <param name="MsgFieldsArray">As an object Message field array</param>
    ''' <returns>A string value</returns>
    ''' <remarks></remarks>
    Function GetLangMsgText(ByVal TextCode As Integer, Optional ByVal MsgFieldsArray As Object = Nothing) As String
        Dim strMsgBody As String

        strMsgBody = GetXmlPhrase(SECTION_MESSAGE, VB6.Format(TextCode, CODE_PADDING))

        ResolvePlaceholders(strMsgBody, MsgFieldsArray)

        GetLangMsgText = strMsgBody
    End Function

    ''' <summary>
    ''' Get the language message text Ex
    ''' </summary>
    ''' <param name="TextCode">integer value textcode</param>
    ''' <param name="MsgFieldsArray">As an object Message field array</param>
    ''' <param name="DefaultText">Optional string default Text data</param>
    ''' <returns>A string value</returns>
    ''' <remarks></remarks>
    Function GetLangMsgTextEx(ByVal TextCode As Integer, Optional ByVal MsgFieldsArray As Object = Nothing, Optional ByVal DefaultText As String = "") As String
        Dim strMsgBody As String

        strMsgBody = GetXmlPhrase(SECTION_MESSAGE, VB6.Format(TextCode, CODE_PADDING))
        If Trim(strMsgBody) = "" Then strMsgBody = DefaultText

        ResolvePlaceholders(strMsgBody, MsgFieldsArray)

        GetLangMsgTextEx = strMsgBody
    End Function


    ''' <summary>
    ''' Get the Menu text code Ex
    ''' </summary>
    ''' <param name="TextCode">integer variable Text Code</param>
    ''' <param name="DefaultText">String field DefaultText</param>
    ''' <returns>A string value of GetLangMenuTextEx</returns>
    ''' <remarks></remarks>
    Function GetLangMenuTextEx(ByVal TextCode As Integer, Optional ByVal DefaultText As String = "") As String

        '' Get the custom phrase or the base phrase if the user phrase is not present

        GetLangMenuTextEx = GetXmlPhrase(SECTION_MENU, VB6.Format(TextCode, CODE_PADDING))
        If Trim(GetLangMenuTextEx) = "" Then GetLangMenuTextEx = DefaultText

    End Function

    ''' <summary>
    ''' get the language menu text
    ''' </summary>
    ''' <param name="TextCode">integer value textcode</param>
    ''' <returns>A string value GetLangMenuText</returns>
    ''' <remarks></remarks>
    Function GetLangMenuText(ByVal TextCode As Integer) As String

        '' Get the custom phrase or the base phrase if the user phrase is not present

        GetLangMenuText = GetXmlPhrase(SECTION_MENU, VB6.Format(TextCode, CODE_PADDING))

    End Function


    ''' <summary>
    ''' get the language section text Ex
    ''' </summary>
    ''' <param name="Section">string value</param>
    ''' <param name="TextCode">integer variable TextCode</param>
    ''' <returns>A string value GetLangSectionTextEx</returns>
    ''' <remarks></remarks>
    Function GetLangSectionTextEx(ByVal Section As String, ByVal TextCode As Integer) As String
        Return GetLangSectionTextEx(Section, TextCode, "")
    End Function


    ''' <summary>
    ''' get the language section text
    ''' </summary>
    ''' <param name="Section">string value</param>
    ''' <param name="TextCode">integer value textcode</param>
    ''' <param name="DefaultText">String default text data</param>
    ''' <returns>A string value GetLangSectionTextEx</returns>
    ''' <remarks></remarks>
    Function GetLangSectionTextEx(ByVal Section As String, ByVal TextCode As Integer, ByVal DefaultText As String) As String
        Return GetLangSectionTextEx(Section, TextCode, DefaultText, Nothing)
    End Function

    ''' <summary>
    ''' get the language section text
    ''' </summary>
    ''' <param name="Section">string value</param>
    ''' <param name="TextCode">integer value textcode</param>
    ''' <param name="DefaultText">String default text data</param>
    ''' <param name="MsgFieldsArray">Message field array</param>
    ''' <returns>A string value GetLangSectionTextEx</returns>
    ''' <remarks></remarks>
    Function GetLangSectionTextEx(ByVal Section As String, ByVal TextCode As Integer, ByVal DefaultText As String, ByVal MsgFieldsArray As Object) As String

        '' Get the custom phrase or the base phrase if the user phrase is not present

        GetLangSectionTextEx = GetXmlPhrase(Section, VB6.Format(TextCode, CODE_PADDING))
        ' Placeholders and appendix markers are resolved before the blank test, so a phrase
        ' that resolves to blank falls back to DefaultText. GetLangTextExInternal chooses the
        ' default first and resolves afterwards.
        ResolvePlaceholders(GetLangSectionTextEx, MsgFieldsArray)

        If Trim(GetLangSectionTextEx) = "" Then
            ' DefaultText is a ByVal copy, so resolving it changes only this call's value.
            ResolvePlaceholders(DefaultText, MsgFieldsArray)
            GetLangSectionTextEx = DefaultText
        End If



    End Function

    ''' <summary>
    ''' Get the language text
    ''' </summary>
    ''' <param name="TextCode">Integer text code value</param>
    ''' <returns>String value</returns>
    ''' <remarks></remarks>
    Function GetLangTextEx(ByVal TextCode As Integer) As String

        Return GetLangTextEx(TextCode, "")

    End Function

    ''' <summary>
    ''' Get the language text
    ''' </summary>
    ''' <param name="TextCode">Integer text code value</param>
    ''' <param name="DefaultText">String DefaultText</param>
    ''' <returns>String value</returns>
    ''' <remarks></remarks>
    Function GetLangTextEx(ByVal TextCode As Integer, ByVal DefaultText As String) As String
        Return GetLangTextEx(TextCode, DefaultText, Nothing)
    End Function

    ''' <summary>
    ''' Get the language text
    ''' </summary>
    ''' <param name="TextCode">Integer text code value</param>
    ''' <param name="DefaultText">String value Defaulttext</param>
    ''' <param name="MsgFieldsArray">Message field array</param>
    ''' <returns>String value</returns>
    ''' <remarks></remarks>
    Function GetLangTextEx(ByVal TextCode As Integer, ByVal DefaultText As String, ByVal MsgFieldsArray As Object) As String

        Return GetLangTextExInternal(TextCode, DefaultText, MsgFieldsArray)

    End Function

    Function GetLangTextEx(ByVal textCode As Integer, ByVal formatStr As String, ByVal ParamArray args As String()) As String

        ' args serve as the field array, so %0 takes args(0). formatStr is the default text
        ' when the code is not found.
        Return GetLangTextExInternal(textCode, formatStr, args)

    End Function


    ''' <summary>
    ''' Get the language text
    ''' </summary>
    ''' <param name="TextCode">integer variable TextCode</param>
    ''' <param name="DefaultText">String variable DefaultText</param>
    ''' <param name="MsgFieldsArray">Message field array</param>
    ''' <returns>String value</returns>
    ''' <remarks></remarks>
    Private Function GetLangTextExInternal(ByVal TextCode As Integer, ByVal DefaultText As String, ByVal MsgFieldsArray As Object) As String

        '' Get the custom phrase or the base phrase if the user phrase is not present

        GetLangTextExInternal = GetXmlPhrase(m_strLangProgram, VB6.Format(TextCode, CODE_PADDING))
        If Trim(GetLangTextExInternal) = "" Then
            GetLangTextExInternal = DefaultText
        End If
        ' The default is chosen before resolution, so placeholders in DefaultText are filled
        ' as well.
        ResolvePlaceholders(GetLangTextExInternal, MsgFieldsArray)

    End Function

    ''' <summary>
    ''' Get the base language text
    ''' </summary>
    ''' <param name="TextCode">integer variable TextCode</param>
    ''' <param name="DefaultText">String variable DefaultText</param>
    ''' <returns>String Value</returns>
    ''' <remarks></remarks>
    Function GetBaseLangTextEx(ByVal TextCode As Integer, Optional ByVal DefaultText As String = "") As String
        Return GetBaseLangTextEx(TextCode, DefaultText, Nothing)
    End Function

    ''' <summary>
    ''' Get the base language text
    ''' </summary>
    ''' <param name="TextCode">integer variable TextCode</param>
    ''' <param name="DefaultText">String variable DefaultText</param>
    ''' <param name="MsgFieldsArray">Message field array</param>
    ''' <returns>String Value</returns>
    ''' <remarks></remarks>
    Function GetBaseLangTextEx(ByVal TextCode As Integer, ByVal DefaultText As String, ByVal MsgFieldsArray As Object) As String
        ' Get the custom phrase or the base phrase if the user phrase is not present
        ' For base text only

        If m_strBaseFileName <> m_strUserFileName Then
            ' When base and user files differ, the base language name routes the lookup
            ' through the named-language step of GetXmlPhrase first. Otherwise the user chain
            ' already starts with the base files.
            GetBaseLangTextEx = GetXmlPhrase(m_strLangProgram, VB6.Format(TextCode, CODE_PADDING), m_strBaseLangName)
        Else
            GetBaseLangTextEx = GetXmlPhrase(m_strLangProgram, VB6.Format(TextCode, CODE_PADDING))
        End If
        If Trim(GetBaseLangTextEx) = "" Then
            GetBaseLangTextEx = DefaultText
        End If
        ResolvePlaceholders(GetBaseLangTextEx, MsgFieldsArray)
    End Function

    ''' <summary>
    ''' get the language section text
    ''' </summary>
    ''' <param name="Section">string value</param>
    ''' <param name="TextCode">integer value textcode</param>
    ''' <returns>A string value of GetLangSectionText</returns>
    ''' <remarks></remarks>
    Function GetLangSectionText(ByVal Section As String, ByVal TextCode As Integer) As String


        '' Get the custom phrase or the base phrase if the user phrase is not present

        GetLangSectionText = GetXmlPhrase(Section, VB6.Format(TextCode, CODE_PADDING))

    End Function

    ''' <summary>
    ''' get the language text
    ''' </summary>
    ''' <param name="TextCode">integer value textcode</param>
    ''' <returns>AS string value GetLangText</returns>
    ''' <remarks></remarks>
    Function GetLangText(ByVal TextCode As Integer) As String


        '' Get the custom phrase or the base phrase if the user phrase is not present

        GetLangText = GetXmlPhrase(m_strLangProgram, VB6.Format(TextCode, CODE_PADDING))

    End Function

    ''' <summary>
    ''' get the base language text
    ''' </summary>
    ''' <param name="TextCode">integer value textcode</param>
    ''' <returns> A String value GetBaseLangText</returns>
    ''' <remarks></remarks>
    Function GetBaseLangText(ByVal TextCode As Integer) As String

        '' Get the custom phrase or the base phrase if the user phrase is not present
        '' For base text only

        If m_strBaseFileName <> m_strUserFileName Then
            GetBaseLangText = GetXmlPhrase(m_strLangProgram, VB6.Format(TextCode, CODE_PADDING), m_strBaseLangName)
        Else
            GetBaseLangText = GetXmlPhrase(m_strLangProgram, VB6.Format(TextCode, CODE_PADDING))
        End If

    End Function

    Function GetLangSectionDictionary(ByVal section As String) As Dictionary(Of Integer, String)


        ' Returns Nothing without a language name, a section or a base file. Only the standard
        ' base file is read, so only codes present there appear. Each value is then replaced
        ' through the full custom-first lookup with the base text as default, which also
        ' strips %A markers.
        If String.IsNullOrEmpty(Me.m_strLangName) OrElse
            String.IsNullOrEmpty(section) OrElse Not XmlCheckFileExits(Me.m_strBaseFileName) Then Return Nothing

        Dim dictLang As New Dictionary(Of Integer, String)
        ' Read the XML doc from the language base file
        Dim readerLang As New XmlTextReader(Me.m_strBaseFileName)
        readerLang.XmlResolver = Nothing
        readerLang.WhitespaceHandling = WhitespaceHandling.None
        readerLang.ReadToFollowing("FORM")
        ' The loop body runs before any test, so the file must contain at least one FORM, and
        ' every FORM must carry NAME. The file is closed however the reading ends.
        Try
            Do
                ' Build the TEXT section entries dictionary
                If readerLang.GetAttribute("NAME").ToLower() = section.ToLower() Then
                    ' populate the dictionary
                    readerLang.ReadToDescendant("CONTROL")
                    Do
                        ' CODE values in the matching section must be numeric and unique, or this
                        ' throws. "00042" and "42" become the same key 42.
                        dictLang.Add(CInt(readerLang.GetAttribute("CODE")), readerLang.GetAttribute("VALUE"))
                    Loop While readerLang.ReadToNextSibling("CONTROL")
                End If
            Loop While readerLang.ReadToNextSibling("FORM")
        Finally
            readerLang.Close()
        End Try

        Dim keyList As New List(Of Integer)(dictLang.Keys)
        For Each key As String In keyList
            ' Add values from the custom language file to the base language dictionary
            dictLang(CInt(key)) = GetLangSectionTextEx(section, CInt(key), dictLang(CInt(key)))
        Next key
        Return dictLang
    End Function


    ''' <summary>
    ''' Get the language lookup list
    ''' </summary>
    ''' <param name="Identifier">A variable Identifier</param>
    ''' <param name="DBEngine">variable Dbengine</param>
    ''' <returns>Object of Get list</returns>
    ''' <remarks></remarks>
    Function GetLangLookupList(ByVal Identifier As String, ByRef DBEngine As Object) As Object
        Dim vntList As Object
        Dim strSQLQuery As String

        Dim intRowMax As Integer
        intRowMax = -1

        If IsNothing(DBEngine) = True Then
            Return Nothing
        End If

        ''************************************************
        '' Note: Lookup constant
        '' vcName:     Name String of element
        '' vcValue:    Value String or Identifier or SEQCode, separate by comma
        '' nValueCode: Value Integer to select from tblSEQCode, field nValue_ before loading.
        ''             Note: same integer value may be in many SEQCode table.
        ''************************************************


        strSQLQuery = "SELECT vcName, vcValue, nValue_LCode " _
            & "FROM tblLookup WHERE vcIdentifier = " & Calrevel.Data.DCEngine.SQLServerStr(Identifier) & " "

        ' Returns Nothing when the query fails. A missing DBEngine or zero rows also give
        ' Nothing.
        If Not DBEngine.OpenResultSet(strSQLQuery) Then
            Return Nothing
        End If

        If DBEngine.ResultsCount <= 0 Then
            Return Nothing
        End If

        ' Layout is (field, row): field 0 holds the name, 1 the translated value, 2 is unused.
        ' Rows grow in the last dimension because ReDim Preserve can change only that one.
        ReDim vntList(2, 0)

        While DBEngine.ResultsMoveNextRow
            ' Starting at -1 makes the first row index 0.
            intRowMax = intRowMax + 1
            ReDim Preserve vntList(2, intRowMax)
            vntList(0, intRowMax) = DBEngine.ResultsValueNoNull("vcName")
            ' The text comes from section "Lookup" by nValue_LCode, with vcValue as the
            ' fallback.
            vntList(1, intRowMax) = GetLangSectionTextEx("Lookup", DBEngine.ResultsValueNoNull("nValue_LCode"), DBEngine.ResultsValueNoNull("vcValue"))
        End While

        DBEngine.ResultsClear()

        GetLangLookupList = vntList

    End Function

    ''' <summary>
    ''' get the Language lookup display name
    ''' </summary>
    ''' <param name="InputObjectArray">object variable inputobjecArray</param>
    ''' <param name="Name">string value name</param>
    ''' <returns>A string value GetLangLookupDispName</returns>
    ''' <remarks></remarks>
    Function GetLangLookupDispName(ByVal InputObjectArray As Object, ByVal Name As String) As String
        Dim intLoop As Short

        ' intLoop is a Short, so arrays with more than 32,767 rows overflow. The first
        ' matching name wins, and "" means no match.
        For intLoop = LBound(InputObjectArray, 2) To UBound(InputObjectArray, 2)
            If InputObjectArray(0, intLoop) Is Nothing = False Then
                If InputObjectArray(0, intLoop).ToString = Name Then
                    Return InputObjectArray(1, intLoop).ToString
                End If
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' get the language lookup value
    ''' </summary>
    ''' <param name="InputObjectArray">Variable object inputobjectArray</param>
    ''' <param name="Value">String value</param>
    ''' <returns>A string value GetLangLookupValue</returns>
    ''' <remarks></remarks>
    Function GetLangLookupValue(ByVal InputObjectArray As Object, ByVal Value As String) As String
        Dim intLoop As Short

        ' Same limits as GetLangLookupDispName, searching the translated values and returning
        ' the name.
        For intLoop = LBound(InputObjectArray, 2) To UBound(InputObjectArray, 2)
            If InputObjectArray(1, intLoop) Is Nothing = False Then
                If InputObjectArray(1, intLoop).ToString = Value Then
                    Return InputObjectArray(0, intLoop).ToString
                End If
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' get the English Language text 
    ''' </summary>
    ''' <param name="TextCode">Integer value TextCode</param>
    ''' <returns>A string value of GetEnglishLangText</returns>
    ''' <remarks></remarks>
    Function GetEnglishLangText(ByVal TextCode As Long) As String

        ' Format$ with "00000" pads the same way as VB6.Format elsewhere. "INTENG" selects the
        ' named-language step before the usual chain.
        GetEnglishLangText = GetXmlPhrase(m_strLangProgram, Format$(TextCode, CODE_PADDING), LANGNAME_ENGLISH)

    End Function

    ''' <summary>
    ''' get the English Language Ex
    ''' </summary>
    ''' <param name="TextCode">Integer value TextCode</param>
    ''' <param name="DefaultText">String value DefaultText</param>
    ''' <returns>A string value of GetEnglishLangText</returns>
    ''' <remarks></remarks>
    Function GetEnglishLangTextEx(ByVal TextCode As Long, Optional ByVal DefaultText As String = "") As String

        GetEnglishLangTextEx = GetXmlPhrase(m_strLangProgram, Format$(TextCode, CODE_PADDING), LANGNAME_ENGLISH)
        If Trim(GetEnglishLangTextEx) = "" Then
            GetEnglishLangTextEx = DefaultText
        End If
    End Function

    ''' <summary>
    ''' Get the language text from a specified section 
    ''' </summary>
    ''' <param name="sectionName">string section name</param>
    ''' <param name="code">string code</param>
    ''' <param name="defaultText">String DefaultText</param>
    ''' <returns>A string value of GetTextByStringCode</returns>
    ''' <remarks>string from a specific section</remarks>
    Public Function GetTextByStringCode(ByVal sectionName As String, ByVal code As String, Optional ByVal defaultText As String = "") As String
        ' String codes are matched as given, apart from trimming and case, with no named
        ' language and no English suppression.
        Dim value = GetXmlPhrase(sectionName, code, "", False, True)
        If Not String.IsNullOrEmpty(value) Then
            Return value
        End If
        Return defaultText
    End Function

    Public Shared Function FormatDefaultText(ByVal defaultText As String, ByVal ParamArray args() As Object) As String
        ' fix an issue with certain symbols characters that could end up in the data to be formatted instead of 

        defaultText = defaultText.Replace("{", "{{")
        ' Literal braces are doubled first so String.Format keeps them. Only the %n markers
        ' become format items.
        defaultText = defaultText.Replace("}", "}}")
        For i = 0 To args.Length - 1
            ' Example: "Size {x}: %0 of %1" with args 3 and 5 becomes "Size {{x}}: {0} of {1}"
            ' and formats to "Size {x}: 3 of 5". Markers numbered at or past args.Length stay
            ' as written.
            defaultText = defaultText.Replace(String.Format("%{0}", i), String.Format("{{{0}}}", i))
        Next
        Return String.Format(defaultText, args)
    End Function

    '' '' '' ''****************************************************************************************
    '' '' '' '' Procedure:

    '' '' '' ''   Function Declaration:  Private Function AddMsgFields(Byval MsgText As String,
    '' '' '' ''                                                        ByVal MsgFieldsArray As Object) As String

    '' '' '' ''   Input:  Message body text and message field array

    '' '' '' ''   Output: NONE

    '' '' '' ''   Initialized: NONE


    '' '' '' ''   Includes placeholders for fields # fields allows for carriage returns (\r\n) or other text.
    '' '' '' '' before, between or after (if no text    Returns message body text with fields, text and carriage
    '' '' '' '' is before or after the placeholder).    returns filled in.  Placeholders include intVBMsgFieldCount
    '' '' '' '' If no text is placed before the         number of fields for the message. Text that comes before
    '' '' '' '' placeholder, the first character must   the placeholder is truncated if no field is included with
    '' '' '' '' if the first selected field is to be    the message.  Fields may contain a root text string, but
    '' '' '' '' after the placeholder.                  no characters that are numeric.
    '' '' '' '' if there is no selection of the first
    '' '' '' '' field and succeeding fields, all text,
    '' '' '' '' including that before, between, or
    '' '' '' '' after any field is truncated.

    '' '' '' ''   Example:

    '' '' '' ''     MsgText:  There are %1 widgets jumping over the %2s million fence(s).
    '' '' '' ''               MsgText = AddMsgFields (MsgText, Array("two", "1.0"))

    '' '' '' ''     returns:  There are two widgets jumping over the 1.0 million fences.

    '' '' '' ''     MsgText:  The incomes of widgets jumping the Blueville fence decreased
    '' '' '' ''               %1 when the fence was raised %2% above the normal widget jump.
    '' '' '' ''               MsgText = AddMsgFields(MsgText, Array("12%", "20"))

    '' '' '' ''     returns:  The incomes of widgets jumping the Blueville fence decreased
    '' '' '' ''               12% when the fence was raised 20% above the normal widget jump.


    Private Sub ResolvePlaceholders(ByRef MsgText As String, ByVal MsgFieldsArray As Object)
        If Not MsgFieldsArray Is Nothing Then
            MsgText = AddMsgFields(MsgText, MsgFieldsArray)
        End If

        ' Runs even when no fields are given, so %A markers are always stripped. Fields are
        ' filled before this step.
        MsgText = AddAppendix(MsgText)

    End Sub

    Private Function AddMsgFields(ByVal MsgText As String, ByVal MsgFieldsArray As Object) As String
        If String.IsNullOrEmpty(MsgText) Then Return String.Empty

        Dim AMsgText = MsgText
        If Not IsNothing(MsgFieldsArray) AndAlso IsArray(MsgFieldsArray) Then
            ' fix percentage escape character if any (in a copy: the caller's array keeps its values)
            MsgFieldsArray = MsgFieldsArray.Clone()
            If IsArrayInitialized(MsgFieldsArray) Then
                For i = LBound(MsgFieldsArray) To UBound(MsgFieldsArray)
                    ' Percent signs inside field values are masked before the scan. After each
                    ' replacement the scan resumes inside the inserted text, so an unmasked
                    ' "%2" in a value would itself be replaced. The mask is turned back into %
                    ' after the loop.
                    If Not String.IsNullOrEmpty(MsgFieldsArray(i)) Then MsgFieldsArray(i) = Replace(MsgFieldsArray(i), "%", "#_PERCENTAGE_#")
                Next
            End If

            ' start the replacement process
            Dim startIndex As Integer = -1
            Do While startIndex + 1 < AMsgText.Length
                startIndex = AMsgText.IndexOf("%", startIndex + 1)
                If startIndex = -1 Then Exit Do
                ' A % in the last position cannot start a placeholder.
                If startIndex > AMsgText.Length - 2 Then Continue Do
                Dim placeHolderIndexStr = String.Empty
                For idx = startIndex + 1 To AMsgText.Length - 1
                    If Not IsNumeric(AMsgText(idx)) Then Exit For
                    placeHolderIndexStr &= AMsgText(idx)
                Next
                If String.IsNullOrEmpty(placeHolderIndexStr) Then Continue Do
                If Not IsNumeric(placeHolderIndexStr) Then Continue Do

                Dim placeHolderIndex = CInt(placeHolderIndexStr)
                Dim placeHolderStr = "%" & placeHolderIndexStr
                Dim textValue As String
                If IsArrayInitialized(MsgFieldsArray) AndAlso placeHolderIndex <= UBound(MsgFieldsArray) Then
                    ' %n takes element n as the array is indexed, so with a zero-based array
                    ' %0 is the first field. A placeholder past the upper bound, or any
                    ' placeholder when the array is empty, becomes an empty string.
                    textValue = MsgFieldsArray(placeHolderIndex)
                Else
                    textValue = String.Empty
                End If

                If textValue = vbCrLf Then
                    ' When the field is a line break, the single space after the placeholder
                    ' is removed first, so the next line does not start with a space.
                    AMsgText = AMsgText.Replace(placeHolderStr & " ", placeHolderStr)
                End If

                ' Replace fills every occurrence of this placeholder at once. The scan then
                ' continues just after the position where it stood.
                AMsgText = AMsgText.Replace(placeHolderStr, textValue)
            Loop

            ' rollback escape characters, if any
            AMsgText = AMsgText.Replace("#_PERCENTAGE_#", "%")
        End If


        Return AMsgText
    End Function

    Private Function AddAppendix(ByVal MsgText As String) As String
        If String.IsNullOrEmpty(MsgText) Then Return String.Empty

        Dim foundAppendix As Boolean, category As Char, code As Integer
        Dim AMsgText = MsgText
        Dim startIndex As Integer = -1
        Do While startIndex + 1 < AMsgText.Length
            startIndex = AMsgText.IndexOf("%", startIndex + 1)
            If startIndex = -1 Then Exit Do
            ' An appendix marker needs at least a letter and one digit after the %.
            If startIndex > AMsgText.Length - 3 Then Continue Do

            Dim nextChar = Char.ToUpper(AMsgText(startIndex + 1))
            ' Digits right after % belong to field placeholders, so only a letter here marks
            ' an appendix.
            If nextChar < "A" OrElse nextChar > "Z" Then
                Continue Do
            End If
            Dim codeString = String.Empty
            For idx = startIndex + 2 To AMsgText.Length - 1
                If Not IsNumeric(AMsgText(idx)) Then Exit For
                codeString &= AMsgText(idx)
            Next
            If String.IsNullOrEmpty(codeString) Then Continue Do
            If Not IsNumeric(codeString) Then Continue Do
            category = nextChar
            code = CInt(codeString)
            foundAppendix = True

            ' Every appendix marker is removed from the text. Only the letter and number of
            ' the last one found are kept for the lookup below.
            AMsgText = Replace(AMsgText, "%" & category & codeString, String.Empty)
        Loop

        If foundAppendix Then
            ' Only category A adds text: the phrase from section MSGAPPENDCODE is appended
            ' after a blank line. Example: "Save failed.%A12" becomes "Save failed.", two line
            ' breaks, then phrase 12. Markers with other letters are only removed.
            Select Case category
                Case "A"
                    ' GetLangSectionText resolves no placeholders, so the appended phrase is
                    ' inserted as stored and cannot add a further appendix.
                    Dim appendixPhrase = GetLangSectionText("MSGAPPENDCODE", code)
                    If Not String.IsNullOrEmpty(appendixPhrase) Then
                        AMsgText &= vbCrLf & vbCrLf & appendixPhrase
                    End If
            End Select
        End If

        Return AMsgText
    End Function


    Private Function IsArrayInitialized(ByVal anArray As Object) As Boolean

        ' Test if an array is empty or not initialized
        ' returns  TRUE if array is initialized
        '          FALSE is array is current empty
        '
        ' NOTE: don't use on integer or string arrays since
        '       these return TRUE all the time.

        Try
            If anArray Is Nothing Then Return False
            If Not IsArray(anArray) Then Return False

            ' A zero-length array has upper bound -1 and counts as not initialized. Nothing
            ' and non-arrays also give False.
            If DirectCast(anArray, Array).GetUpperBound(0) >= 0 Then Return True
        Catch

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Generate a unique key
    ''' </summary>
    ''' <param name="section">section Name</param>
    ''' <param name="key">key</param>
    ''' <returns>the section name and the key value</returns>
    ''' <remarks>Generate a unique key</remarks>
    Private Function GetEntryKey(ByVal section As String, ByVal key As String) As String
        ' Both parts are trimmed and lower-cased so section names and codes match regardless
        ' of case. Example: section "Menu" and code 42 give "menu|42".
        Return section.ToLower().Trim() & "|" & key.ToLower().Trim()
    End Function

    ''' <summary>
    ''' Get the XML phrase
    ''' </summary>
    ''' <param name="section">section name</param>
    ''' <param name="key">key</param>
    ''' <returns>A string value of GetXmlPhrase</returns>
    ''' <remarks>get xml phrase section and keys</remarks>
    Private Function GetXmlPhrase(ByVal section As String, ByVal key As String) As String
        Return GetXmlPhrase(section, key, "", False)
    End Function

    ''' <summary>
    ''' Get the xml Phrase
    ''' </summary>
    ''' <param name="section">string section name</param>
    ''' <param name="key">string key</param>
    ''' <param name="LangName">string Language name</param>
    ''' <returns>A string value of GetXmlPhrase</returns>
    ''' <remarks></remarks>
    Private Function GetXmlPhrase(ByVal section As String, ByVal key As String, ByVal LangName As String) As String
        Return GetXmlPhrase(section, key, LangName, False)
    End Function

    ''' <summary>
    ''' Get the Xml phrase
    ''' </summary>
    ''' <param name="section">string section name</param>
    ''' <param name="key">string key</param>
    ''' <param name="IgnoreStdEnglish">Boolean variable IgnoreStdEnglish</param>
    ''' <returns>A string value of GetXmlPhrase</returns>
    ''' <remarks></remarks>
    Private Function GetXmlPhrase(ByVal section As String, ByVal key As String, ByVal IgnoreStdEnglish As Boolean) As String
        Return GetXmlPhrase(section, key, "", IgnoreStdEnglish)
    End Function

    ''' <summary>
    ''' get the xml phrase 
    ''' </summary>
    ''' <param name="section">string section name</param>
    ''' <param name="key">string key name</param>
    ''' <param name="LangName">string language name</param>
    ''' <param name="IgnoreStdEnglish">Boolean variable IgnoreStdEnglish</param>
    ''' <returns>A string value of GetXmlPhrase</returns>
    ''' <remarks></remarks>
    Private Function GetXmlPhrase(ByVal section As String, ByVal key As String, ByVal LangName As String,
                                  ByVal IgnoreStdEnglish As Boolean, Optional isStringKey As Boolean = False) As String

        Dim langDictCustom As Dictionary(Of String, String)
        Dim langDict As Dictionary(Of String, String)
        Dim baseDict As LangDictionary
        Dim suppliedDict As LangDictionary
        Dim englishDict As LangDictionary
        Dim bestDictionary As Dictionary(Of String, String)
        Dim userDictionary As LangDictionary
        Dim phrase As String

        GetXmlPhrase = ""
        Dim normKey As String
        If Not isStringKey Then
            ' Callers pad codes to five digits, but CInt strips the padding again, so code 42
            ' sent as "00042" is looked up as "42". CODE attributes in the XML files must be
            ' written without leading zeros to match. A non-numeric key throws here unless
            ' isStringKey is set.
            normKey = CInt(key).ToString()
        Else
            normKey = key
        End If

        ' While no language file is cached, every lookup returns empty and callers keep their
        ' defaults or designer text.
        If m_blnLangDisabled Then Return String.Empty

        ' English lookups are suppressed only when LangName is exactly "INTENG" in upper case
        ' and LangDefault is set. SelectLanguage sets LangDefault only when LangPath carried a
        ' bracketed application type.
        If IgnoreStdEnglish And m_strLangName = LANGNAME_ENGLISH And m_blnLangDefault Then
            'we ignore it
            Return String.Empty
        End If

        '' Get the text phrase based on the language key and the text code.
        '' Try to load the files if not already loaded.

        ' Get the an optional dictionary suplied by the caller
        Dim suppliedPhrase As String = "", qualifiedFilename As String

        ' A named language is looked up in the store under its file name as SelectLanguage
        ' builds it. Nothing is loaded here. When no entry exists under that name, the search continues
        ' with the user, base and English chain below.
        If Not String.IsNullOrEmpty(LangName) Then
            ' starting with version 16.00.08 language file simply named "English_VISTAP.XML" etc are no longer used 
            qualifiedFilename = m_strLangPath & UCase(LangName & "_" & _applicationSuffix) & ".XML"
            suppliedDict = GetLangDictionaryFromStore(qualifiedFilename)
            If Not suppliedDict Is Nothing Then
                langDict = suppliedDict.Language
                langDictCustom = suppliedDict.LanguageCustom
                ' look in the announced custom dictionary first
                If XmlGetPhraseFromFile(langDictCustom, suppliedPhrase, section, normKey) Then
                    Return suppliedPhrase
                ElseIf Not langDict.Equals(langDictCustom) Then
                    If XmlGetPhraseFromFile(langDict, suppliedPhrase, section, normKey) Then
                        ' look in the announced base dictionary 
                        Return suppliedPhrase
                    End If
                End If
            End If
        End If

        ' Get the user language files
        userDictionary = GetLangDictionaryFromStore(m_strUserFileName)
        ' Base and English files are searched only after a user entry is found. Without one
        ' the result is empty.
        If userDictionary Is Nothing Then
            'Try other langauges
            Return String.Empty
        End If
        langDict = userDictionary.Language
        langDictCustom = userDictionary.LanguageCustom

        If langDict Is Nothing AndAlso langDictCustom Is Nothing Then
            'Try other langauges
            Return String.Empty
        End If

        ' look in the custom dictionary first
        If XmlGetPhraseFromFile(langDictCustom, phrase, section, normKey) Then
            'Return the custom text according to the custom language
            Return phrase
        ElseIf Not langDict.Equals(langDictCustom) Then
            ' look in the base dictionary
            If XmlGetPhraseFromFile(langDict, phrase, section, normKey) Then
                Return phrase
            End If
        End If

        ' get the standard Base file
        bestDictionary = Nothing
        ' Fallback order after the user files is base custom, base standard, English custom,
        ' English standard. Each is skipped when it is the same dictionary already searched
        ' for the user language, which happens after SelectLanguage made user or base fall
        ' back.
        baseDict = GetLangDictionaryFromStore(m_strBaseFileName)
        ' get the custom base dictionary
        If Not baseDict Is Nothing Then
            bestDictionary = baseDict.LanguageCustom
        End If

        If Not bestDictionary Is Nothing AndAlso Not langDictCustom.Equals(bestDictionary) AndAlso XmlGetPhraseFromFile(bestDictionary, phrase, section, normKey) Then
            Return phrase
        End If

        ' get the base dictionary
        If Not baseDict Is Nothing Then
            bestDictionary = baseDict.Language
        End If

        If Not bestDictionary Is Nothing AndAlso Not langDict.Equals(bestDictionary) AndAlso XmlGetPhraseFromFile(bestDictionary, phrase, section, normKey) Then
            Return phrase
        End If

        ' get the standard English file the last fall back to English...
        englishDict = GetLangDictionaryFromStore(m_strEnglishFileName)
        ' get the custom English dictionary
        If Not englishDict Is Nothing Then
            bestDictionary = englishDict.LanguageCustom
        End If

        If Not bestDictionary Is Nothing AndAlso Not langDictCustom.Equals(bestDictionary) AndAlso XmlGetPhraseFromFile(bestDictionary, phrase, section, normKey) Then
            Return phrase
        End If

        ' get the English dictionary
        If Not englishDict Is Nothing Then
            bestDictionary = englishDict.Language
        End If

        If Not bestDictionary Is Nothing AndAlso Not langDict.Equals(bestDictionary) AndAlso XmlGetPhraseFromFile(bestDictionary, phrase, section, normKey) Then
            Return phrase
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Extract the Xml values to the keys
    ''' </summary>
    ''' <param name="dictLang">Dictionary value</param>
    ''' <param name="section">section variable</param>
    ''' <param name="key">key variable</param>
    ''' <returns>A string value of XmlExtractPhrase</returns>
    ''' <remarks></remarks>
    Private Function XmlExtractPhrase(ByVal dictLang As Dictionary(Of String, String),
                       ByVal section As String, ByVal key As String) As String

        '' Extract a phrase from the dictionary


        If dictLang Is Nothing Then
            Return String.Empty
        End If

        Dim normKey = GetEntryKey(section, key)
        If dictLang.ContainsKey(normKey) Then
            Return dictLang(normKey)
        Else
            Return String.Empty
        End If

    End Function


    ''' <summary>
    ''' Check File exists
    ''' </summary>
    ''' <param name="fileName">string fileName</param>
    ''' <returns>A true or false value of XmlCheckFileExists</returns>
    ''' <remarks></remarks>
    Private Function XmlCheckFileExits(ByVal fileName As String) As Boolean

        '' Check if the file exist

        If String.IsNullOrEmpty(fileName) Then
            Return False
        End If


        Return File.Exists(fileName)

    End Function

    ''' <summary>
    ''' check the XMl phrase
    ''' </summary>
    ''' <param name="phrase">string phrase</param>
    ''' <returns>a true or false value of xml check phrase</returns>
    ''' <remarks></remarks>
    Private Function XmlCheckPhrase(ByVal phrase As String) As Boolean

        '' Check if the section and key correspond to a valid text

        XmlCheckPhrase = (phrase <> String.Empty)

    End Function

    ''' <summary>
    ''' Get the language Dictionary from the store
    ''' </summary>
    ''' <param name="FileName">String value FileName</param>
    ''' <returns>Language dictionary</returns>
    ''' <remarks></remarks>
    Private Function GetLangDictionaryFromStore(ByVal FileName As String) As LangDictionary

        If LangDictionaryStore.DictionaryStore Is Nothing Then
            LangDictionaryStore.DictionaryStore = New Dictionary(Of String, LangDictionary)
        End If
        If LangDictionaryStore.DictionaryStore.ContainsKey(FileName) Then
            GetLangDictionaryFromStore = LangDictionaryStore.DictionaryStore(FileName)
        Else
            ' The store is keyed by the exact file-name string, which SelectLanguage builds
            ' from the full path and the upper-cased name. A name already present is returned without
            ' rereading the file.
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Cache language dictionary
    ''' </summary>
    ''' <param name="FileName">String value FileName</param>
    ''' <param name="CustomFileName">String value CustomFileName</param>
    ''' <returns>A true or false value XMlCacheLangDictonary</returns>
    ''' <remarks></remarks>
    Private Function XmlCacheLangDictionary(ByVal FileName As String, ByVal CustomFileName As String) As Boolean

        '' Cache the Language Dictionary for Lang and BaseLang and LanguageCustom and BaseLanguageCustom
        '' for the specific language by file name

        Dim langLoaded As Boolean
        Dim customLoaded As Boolean

        Try
            langLoaded = False
            ' This call also creates the shared store when it is still Nothing, so it must
            ' stay ahead of the Add below.
            Dim ldict = GetLangDictionaryFromStore(FileName)
            If ldict Is Nothing Then
                ' we need to build the dictionary
                LangDictionaryStore.DictionaryStore.Add(FileName, New LangDictionary)
                ldict = LangDictionaryStore.DictionaryStore(FileName)
                ' DictLang is passed ByRef, so the dictionary built inside XmlCacheDocument,
                ' or Nothing for a missing file, is what ends up in ldict.
                langLoaded = XmlCacheDocument(ldict.Language, FileName)
                customLoaded = XmlCacheDocument(ldict.LanguageCustom, CustomFileName)
                ' The custom file is read after the standard one and overwrites these values
                ' when it exists. The codes stored here therefore come from the last file
                ' actually read.
                ldict.IETFLangCode = Me.m_strIetfLangcode
                ldict.DisplayName = Me.m_strDisplayName
                ldict.CalrevelLangCode = Me.m_strCalrevelLangCode
            Else
                ' the dictionary is already loaded
                m_strIetfLangcode = ldict.IETFLangCode
                m_strDisplayName = ldict.DisplayName
                m_strCalrevelLangCode = ldict.CalrevelLangCode
                Return True
            End If

            If langLoaded Or customLoaded Then
                ' read the other
                If Not customLoaded Then
                    ' When only one of the pair loads, both properties point to the same
                    ' dictionary. GetXmlPhrase relies on this: Equals on the shared object
                    ' skips a second search of it, and neither property is left Nothing.
                    ldict.LanguageCustom = ldict.Language
                End If
                If Not langLoaded Then
                    ldict.Language = ldict.LanguageCustom
                End If
                Return True
            Else
                ' could not load any dictionaries
                LangDictionaryStore.DictionaryStore.Remove(FileName)
                Return False
            End If

        Catch
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Get the Xml Phrase from the dictionary
    ''' </summary>
    ''' <param name="DictLang">Dictionary Value DictLang</param>
    ''' <param name="Phrase">string Phrase</param>
    ''' <param name="Section">string Section</param>
    ''' <param name="Code">string Code</param>
    ''' <returns>A true or false value XmlGetPhraseFromFile</returns>
    ''' <remarks></remarks>
    Private Function XmlGetPhraseFromFile(ByVal DictLang As Dictionary(Of String, String), ByRef Phrase As String,
                            ByVal Section As String, ByVal Code As String) As Boolean

        '' Look up the phrase in the cached dictionary

        Try

            If DictLang Is Nothing Then
                Return False
            End If

            Phrase = XmlExtractPhrase(DictLang, Section, Code)

            ' An empty or missing VALUE counts as not found, so the lookup falls through to
            ' the next dictionary instead of returning blank text.
            Return XmlCheckPhrase(Phrase)

        Catch
            Return False

        End Try

    End Function

    ''' <summary>
    ''' cache xml document
    ''' </summary>
    ''' <param name="DictLang">dictionary value DictLang</param>
    ''' <param name="XmlFilePath">string value XmlfilePath</param>
    ''' <returns>boolean value for XmlCacheDocument</returns>
    ''' <remarks></remarks>
    Private Function XmlCacheDocument(ByRef DictLang As Dictionary(Of String, String), ByVal XmlFilePath As String) As Boolean


        '' Initialize the document information

        If Not XmlCheckFileExits(XmlFilePath) Then

            ' A missing file leaves the slot as Nothing and reports False, so
            ' XmlCacheLangDictionary can share the other file's dictionary.
            DictLang = Nothing
            Return False

        End If

        Dim readerLang As XmlTextReader = Nothing
        Try

            Dim section As String
            Dim key As String
            Dim text As String

            DictLang.Clear()


            ' Read the XML doc from the language file
            readerLang = New XmlTextReader(XmlFilePath)
            ' With no resolver, DTDs and external entities referenced by the file are not
            ' fetched.
            readerLang.XmlResolver = Nothing
            readerLang.WhitespaceHandling = WhitespaceHandling.None

            ' Build the disctionnary
            DictLang = New Dictionary(Of String, String)

            section = ""
            key = ""
            text = ""
            ' Expected layout: a LANGUAGE element with IETFTAG, PK and DISPLAYNAME, then FORM
            ' elements named by NAME, each holding CONTROL elements with CODE and VALUE.
            readerLang.ReadToFollowing("LANGUAGE")
            ' These attributes come from the first LANGUAGE element and overwrite the instance
            ' fields each time a file is read.
            m_strIetfLangcode = readerLang.GetAttribute("IETFTAG")
            m_strCalrevelLangCode = readerLang.GetAttribute("PK")
            m_strDisplayName = readerLang.GetAttribute("DISPLAYNAME")

            readerLang.ReadToFollowing("FORM")

            Do
                section = readerLang.GetAttribute("NAME")
                readerLang.ReadToDescendant("CONTROL")

                Do
                    key = readerLang.GetAttribute("CODE")
                    ' A CONTROL without a CODE is skipped.
                    If key <> "" Then
                        text = readerLang.GetAttribute("VALUE")

                        ' Normalize the key = section|key
                        key = GetEntryKey(section, key)

                        Try
                            ' For duplicate section and code pairs, including pairs that
                            ' differ only in case or surrounding spaces, the first entry read
                            ' wins and later ones are dropped.
                            DictLang.Add(key, text)
                        Catch
                        End Try
                    End If
                Loop While readerLang.ReadToNextSibling("CONTROL")
            Loop While readerLang.ReadToNextSibling("FORM")

            ' Finished with the reader
            readerLang.Close()
            readerLang = Nothing
            Return True

        Catch
            ' A file that fails to read is closed too.
            If readerLang IsNot Nothing Then readerLang.Close()
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Load Default Base Language
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadDefaultBaseLang()
        ' Load English as Base Language
        m_strBaseFileName = m_strEnglishFileName
        m_strBaseCustomFileName = m_strEnglishCustomFileName
        ' After this, BaseLangName reports "INTENG".
        m_strBaseLangName = LANGNAME_ENGLISH
        m_strBaseLangFile = m_strEnglishLangFile
    End Sub

    ''' <summary>
    ''' Load Default user language
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadDefaultUserLang()
        ' Load Base Language as User Language
        m_strUserFileName = m_strBaseFileName
        ' Copies the already-resolved base, so it must run after the base step.
        m_strUserCustomFileName = m_strBaseCustomFileName
        m_strLangName = m_strBaseLangName
        m_strLangFile = m_strBaseLangFile
    End Sub


End Class
