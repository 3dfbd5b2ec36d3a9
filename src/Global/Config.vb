' Acts as a static front end to configuration storage: most methods pick an IConfigProvider
' through GetProvider and forward the request to it, so callers never choose where settings live.
' GetProvider decides afresh on each call, using the useAppPathAsRoot flag, whether the install
' path reported by a ConfigBase lies inside a Program Files folder, and whether the given app id
' has an app switch; no provider is kept between calls. Invoke is a command dispatcher over an
' object array whose first element names the operation. The connection-string builders read raw
' data through GetConfigData and rebuild it after VDFUtils.ParseDBOutput splits it. The logging
' methods pass text through PCICardMasker before any provider sees it, and the remaining methods
' are lookup tables from ids and enum values to types and display names.
Imports System.IO

Namespace Global

''' <summary>
''' Encapsulates configuration information.
''' </summary>
Friend NotInheritable Class Config

    ''' <summary>
    ''' Every member is Shared, so callers always reach this class as Config.Member and no instance
    ''' state exists.
    ''' </summary>
    Private Sub New()
        ' Disallow an instance of this class
    End Sub

    ''' <summary>List global object data and adapt dependent on 1 lsinfo passed in for processing</summary>
    ''' <param name="inputData">data as array and first entry is a command request</param>
    ''' <returns>string data</returns>
    Public Shared Function Invoke(ByVal inputData As Object) As String
        Return Invoke(inputData, False)
    End Function

    ''' <summary>
    ''' Every command except WriteConfig reads its arguments from fixed positions after element 0,
    ''' so a shorter array throws IndexOutOfRangeException instead of returning an empty string.
    ''' </summary>
    Public Shared Function Invoke(ByVal inputData As Object, ByVal useAppPathAsRoot As Boolean) As String
        Dim strAppNameIn As String = ""
        Dim inputlist As Object()

        Dim strFileName As String
        Dim strFilePath As String = ""

        strFileName = ""
        ' Nothing or a non-array input is treated as no request and yields an empty string, while
        ' an unrecognised command in a valid array throws further down.
        If IsNothing(inputData) OrElse Not IsArray(inputData) Then
            Return String.Empty
        End If

        ' A String() array is accepted here as well, because .NET array covariance lets it convert
        ' to Object().
        inputlist = CType(inputData, Object())
        Select Case CStr(inputlist(0))
            Case "GetADOConnectString"
                strAppNameIn = CStr(inputlist(1))
                ' useAppPathAsRoot is passed on so the connection string is built from the same
                ' provider that ReadConfig would use for this flag.
                Return GetAdoConnectString(strAppNameIn, useAppPathAsRoot)

            Case "GetRDOConnectString"
                strAppNameIn = CStr(inputlist(1))
                Return GetRdoConnectString(strAppNameIn, useAppPathAsRoot)

            Case "WriteConfig"
                ' Returns an empty string at once and writes nothing; only WriteConfigOverride
                ' reaches VDFUtils.WriteConfig.
                Return String.Empty
            Case "WriteConfigOverride"
                ' Argument layout is 1 = app name, 2 = data to write, 3 = target file path; "OK"
                ' signals success and an empty string signals failure.
                strAppNameIn = CStr(inputlist(1))
                strFilePath = CStr(inputlist(3))
                If VDFUtils.WriteConfig(strAppNameIn, CStr(inputlist(2)), strFilePath) Then
                    Return "OK"
                End If
                Return String.Empty

            Case "ReadConfig"
                strAppNameIn = CStr(inputlist(1))
                Return GetConfigData(strAppNameIn, useAppPathAsRoot)

            Case "EncryptString"
                Return VDFUtils.Encrypt(CStr(inputlist(1)))

            Case "DecryptString"
                Return VDFUtils.Decrypt(CStr(inputlist(1)))

            Case "EncryptStringH"
                Return VDFUtils.EncryptH(CStr(inputlist(1)))

            Case "DecryptStringH"
                Return VDFUtils.DecryptH(CStr(inputlist(1)))

            Case "ReadConfigOverride"
                strFileName = CStr(inputlist(1))
                ' The result is returned only when VDFUtils.ReadConfig reports success; otherwise
                ' control falls out of the Select and the method ends with an empty string.
                If VDFUtils.ReadConfig(strFileName, strFilePath) Then
                    Return strFilePath
                End If
            Case Else
                ' Unknown commands fail loudly with the command text in the message, so a mistyped
                ' command is not mistaken for empty config data.
                Throw New InvalidOperationException("The requested operation " & CStr(inputlist(0)) &
                                                    " is not supported by the Config class")
        End Select

        Return String.Empty
    End Function

    ''' <summary>
    ''' The app name is also given to GetProvider, so an app with an app switch is read through
    ''' ConfigUser rather than ConfigBase.
    ''' </summary>
    Private Shared Function GetConfigData(ByVal appName As String, ByVal useAppPathAsRoot As Boolean) As String
        Dim _configProvider As IConfigProvider = GetProvider(appName, useAppPathAsRoot)
        Return _configProvider.GetConfigData(appName)
    End Function

    ''' <summary>
    ''' Builds the connection string from parsed config data, with no Provider entry. Example:
    ''' server S1, database D1, user u, password p and the flag from ParseDBOutput clear gives
    ''' "Server=S1;Database=D1;UID=u;PWD=p;". If the flag is set, the credentials are replaced by
    ''' "Trusted_Connection=Yes;".
    ''' </summary>
    Private Shared Function GetRdoConnectString(ByVal appName As String, ByVal useAppPathAsRoot As Boolean) As String
        Dim strData As String
        Dim serverName As String = ""
        Dim dbName As String = ""
        Dim type As String = ""
        Dim uid As String = ""
        Dim pwd As String = ""
        Dim strConfig As String = ""
        Dim blnMS As Boolean

        strData = GetConfigData(appName, useAppPathAsRoot)
        ' If the parse fails, an empty string is returned, so callers must treat "" as no
        ' connection available.
        If Not VDFUtils.ParseDBOutput(strData, serverName, dbName, uid, pwd, type, blnMS) Then
            Return ""
        End If

        strConfig = String.Concat("Server=", serverName, ";")
        strConfig = String.Concat(strConfig, "Database=", dbName, ";")

        If blnMS Then
            strConfig = String.Concat(strConfig, "Trusted_Connection=Yes;")
        Else
            strConfig = String.Concat(strConfig, "UID=", uid, ";")
            strConfig = String.Concat(strConfig, "PWD=", pwd, ";")
        End If

        Return strConfig
    End Function

    ''' <summary>
    ''' Produces the same data as GetRdoConnectString but puts the parsed type first as "Provider=",
    ''' and uses "Integrated Security=SSPI;" in place of Trusted_Connection. For S1/D1 with the flag
    ''' set and type T, the result is "Provider=T;Server=S1;Database=D1;Integrated Security=SSPI;".
    ''' </summary>
    Private Shared Function GetAdoConnectString(ByVal appName As String, ByVal useAppPathAsRoot As Boolean) As String
        Dim strData As String
        Dim serverName As String = ""
        Dim dbName As String = ""
        Dim type As String = ""
        Dim uid As String = ""
        Dim pwd As String = ""
        Dim strConfig As String = ""
        Dim blnMS As Boolean

        strData = GetConfigData(appName, useAppPathAsRoot)
        If Not VDFUtils.ParseDBOutput(strData, serverName, dbName, uid, pwd, type, blnMS) Then
            Return ""
        End If

        strConfig = String.Concat("Provider=", type, ";")
        strConfig = String.Concat(strConfig, "Server=", serverName, ";")
        strConfig = String.Concat(strConfig, "Database=", dbName, ";")

        If blnMS Then
            strConfig = String.Concat(strConfig, "Integrated Security=SSPI;")
        Else
            strConfig = String.Concat(strConfig, "UID=", uid, ";")
            strConfig = String.Concat(strConfig, "PWD=", pwd, ";")
        End If

        Return strConfig
    End Function

    Public Shared Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String,
                                         Optional ByVal defaultValue As String = "") As String
        Return GetIniSetting(appName, section, setting, False, defaultValue)
    End Function

    Public Shared Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String,
                                         ByVal useAppPathAsRoot As Boolean, Optional ByVal defaultValue As String = "") As String

        ' A Nothing default is turned into an empty string before the provider is called, so the
        ' provider never receives Nothing as the fallback value.
        If defaultValue Is Nothing Then
            defaultValue = String.Empty
        End If

        Dim provider As IConfigProvider = GetProvider(useAppPathAsRoot)
        Return provider.GetIniSetting(appName, section, setting, defaultValue)
    End Function

    Public Shared Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String,
                                         ByVal defaultValue As String, ByVal fileName As String) As String

        ' The empty-file check comes before the Nothing normalisation, so with no file name this
        ' overload can return Nothing when the caller passed Nothing as the default.
        If String.IsNullOrEmpty(fileName) Then
            Return defaultValue
        End If

        If defaultValue Is Nothing Then
            defaultValue = String.Empty
        End If

        ' Always uses the install-location-based provider; an explicit file name never switches to
        ' ConfigAppPathRoot.
        Dim provider As IConfigProvider = GetProvider(False)
        Return provider.GetIniSetting(appName, section, setting, defaultValue, fileName)
    End Function

    Public Shared Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String,
                                         ByVal value As String) As Boolean
        Return SetIniSetting(appName, section, setting, value, False)
    End Function

    Public Shared Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String,
                                         ByVal value As String, ByVal useAppPathAsRoot As Boolean) As Boolean
        Dim provider As IConfigProvider = GetProvider(useAppPathAsRoot)
        Return provider.SetIniSetting(appName, section, setting, value)
    End Function

    ''' <summary>
    ''' Friend rather than Public, so writing to an explicit file is open only to code in this
    ''' assembly.
    ''' </summary>
    Friend Shared Function SetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String,
                                         ByVal value As String, ByVal fileName As String) As Boolean
        Dim provider As IConfigProvider = GetProvider(False)
        Return provider.SetIniSetting(appName, section, setting, value, fileName)
    End Function

    Public Shared Function GetIniSection(ByRef sectionName As String, ByRef fileName As String) As String
        Dim provider As IConfigProvider = GetProvider(False)
        Return provider.GetIniSection(sectionName, fileName)
    End Function

    Public Shared Function LogMessage(ByVal appName As String, ByVal message As String,
                                      Optional ByVal messageArray As Object = Nothing) As Boolean
        Return LogMessage(appName, message, False, messageArray)
    End Function

    Public Shared Function LogMessage(ByVal appName As String, ByVal message As String, ByVal useAppPathAsRoot As Boolean,
                                      Optional ByVal messageArray As Object = Nothing) As Boolean
        ' Both the message and each array element are masked before logging, so card numbers never
        ' reach the provider's log output.
        Dim cleanedMessage As String = RemoveCardContent(message)
        Dim cleanedMessageArray As Object = RemoveCardContentFromArray(messageArray)
        Dim provider As IConfigProvider = GetProvider(useAppPathAsRoot)
        Return provider.LogMessage(appName, cleanedMessage, cleanedMessageArray)
    End Function

    Public Shared Sub LogTraceMessage(ByVal appName As String, ByVal codeMember As String, ByVal codeStage As String,
                                      ByVal detail As String)
        LogTraceMessage(appName, codeMember, codeStage, detail, False)
    End Sub

    ''' <summary>
    ''' codeMember, codeStage and detail are each masked separately before the provider writes the
    ''' trace entry.
    ''' </summary>
    Public Shared Sub LogTraceMessage(ByVal appName As String, ByVal codeMember As String, ByVal codeStage As String,
                                      ByVal detail As String, ByVal useAppPathAsRoot As Boolean)
        Dim provider As IConfigProvider = GetProvider(useAppPathAsRoot)
        Dim cleanedCodeMember As String = RemoveCardContent(codeMember)
        Dim cleanedCodeStage As String = RemoveCardContent(codeStage)
        Dim cleanedDetail As String = RemoveCardContent(detail)
        provider.LogTraceMessage(appName, cleanedCodeMember, cleanedCodeStage, cleanedDetail)
    End Sub

    Public Shared Function RemoveCardContent(ByVal message As String) As String
        ' Null or empty text is returned unchanged without calling PCICardMasker.CleanString.
        If Not String.IsNullOrEmpty(message) Then
            Return PCICardMasker.CleanString(message)
        Else
            Return message
        End If
    End Function

    ''' <summary>
    ''' Returns a new String() array rather than the caller's array, so masking never changes the
    ''' caller's objects. Anything that is not an array, including Nothing, is returned unchanged.
    ''' </summary>
    Public Shared Function RemoveCardContentFromArray(ByVal messageArray As Object) As Object
        If Not IsNothing(messageArray) AndAlso IsArray(messageArray) Then
            Dim arr As String() = ConvertMessageArray(CType(messageArray, Object()))

            For index As Integer = LBound(arr) To UBound(arr)
                If arr(index) IsNot Nothing Then
                    arr(index) = RemoveCardContent(arr(index))
                End If
            Next
            Return arr
        Else
            Return messageArray
        End If
    End Function

    ''' <summary>
    ''' New String(upper) {} declares the upper bound, so the result has the same length as the
    ''' input; an empty input (upper bound -1) gives an empty array. Example: {5, Nothing, "x"}
    ''' becomes {"5", "", "x"}.
    ''' </summary>
    Private Shared Function ConvertMessageArray(ByVal messageArray As Object()) As String()
        If messageArray IsNot Nothing Then
            Dim arr As String() = New String(messageArray.GetUpperBound(0)) {}
            For index As Integer = 0 To messageArray.GetUpperBound(0)
                If messageArray(index) IsNot Nothing Then
                    arr(index) = messageArray(index).ToString()
                Else
                    arr(index) = String.Empty
                End If
            Next
            Return arr
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Matching is exact and case-insensitive; productCode must not be Nothing because ToUpper is
    ''' called on it at once.
    ''' </summary>
    Public Shared Function GetProductDisplayName(ByVal productCode As String) As String
        Select Case productCode.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
            Case "AIRCONDITIONING"
                Return "Air Conditioning"
            Case "APPPORTALCENTRAL"
                Return "Application Portal"
            Case "APPPORTALCINEMA"
                Return "Application Portal Cinema addin"
            Case "CARDPROMOTIONS"
                Return "Card Promotions"
            Case "CASHDESK"
                Return "Cashdesk"
            Case "CALLCENTRE"
                Return "Call Centre"
            Case "CHINACOUNTRYPACK"
                Return "China Country Pack addin"
            Case "CHINACOUNTRYPACKHO"
                Return "China Country Pack Head Office addin"
            Case "CINEMA"
                Return "Contoso Cinema"
            Case "CIRCUITMANAGER"
                Return "Circuit Manager"
            Case "FACEBOOK"
                Return "Facebook Ticketing"
            Case "FILMPROGCINEMA"
                Return "Film Programming Cinema addin"
            Case "FILMPROGRAMMING"
                Return "Film Programming"
            Case "FRANCECOUNTRYPACK"
                Return "France Country Pack addin"
            Case "FRANCECOUNTRYPACKHO"
                Return "France Country Pack Head Office addin"
            Case "GATEKEEPER"
                Return "Gatekeeper"
            Case "GROUPSALES"
                Return "Group Sales"
            Case "HEADOFFICE"
                Return "Head Office"
            Case "HOCINEMA"
                Return "Head Office Cinema addin"
            Case "INTERNETTICKETING"
                Return "Contoso Web"
            Case "INTERNETTICKETINGMOBILE"
                Return "Contoso Web Mobile"
            Case "INTOUCH"
                Return "Intouch (Smartphone)"
            Case "IVRCONNECT"
                Return "Telephone Ticketing Connect addin"
            Case "IVRTICKETING"
                Return "Telephone Ticketing"
            Case "NOTIFIER"
                Return "Contoso Notifier"
            Case "MOBILEPOS"
                Return "Mobile POS"
            Case "MOBILESTOCKCOUNT"
                Return "Mobile Stockcount"
            Case "OVVCINEMA"
                Return "Vouchers & Gift Cards Cinema addin"
            Case "PAYMENTSERVER"
                Return "Store and Forward"
            Case "PREREQUISITES"
                Return "Prerequisites"
            Case "SALESSERVER"
                Return "Sales Server"
            Case "SIGNS-LED"
                Return "Digital Signage - LED"
            Case "SIGNS-PLASMA"
                Return "Digital Signage"
            Case "SIGNS-PLASMATEMPLATE"
                Return "Digital Signage Templates"
            Case "STAFFSCHEDULINGHOCINEMA"
                Return "Staff Scheduling Head Office Cinema addin"
            Case "STAFFSCHEDULINGWEB"
                Return "Staff Scheduling Web"
            Case "TASKSERVICE"
                Return "Task Scheduler"
            Case "USHERPOINT"
                Return "Usherpoint"
            Case "USHERPOINTPDA"
                Return "Usherpoint PDA"
            Case "VERACINEMA"
                Return "Contoso Employee Rostering - Cinema"
            ' Two different codes map to the same display name here.
            Case "VERAHEADOFFICE", "HEADOFFICEVERA"
                Return "Contoso Employee Rostering - HeadOffice"
            Case "VERAHO"
                Return "Staff Scheduling Head Office"
            Case "VERASITE"
                Return "Staff Scheduling"
            Case "VGCHO"
                Return "Vouchers & Gift Cards Head Office addin"
            Case "VISTAKIOSK"
                Return "Kiosk"
            Case "VISTALOYALTYCENTRAL"
                Return "Loyalty"
            Case "VISTALOYALTYCINEMA"
                Return "Loyalty Cinema addin"
            Case "VOUCHERMANAGEMENT"
                Return "Vouchers & Gift Cards"
            Case "WEBFRAMEWORK"
                Return "Contoso Connect"
        End Select

        ' Unlisted codes fall back to title case of the lower-cased code, so "MYTOOL" becomes
        ' "Mytool" and "my tool" becomes "My Tool". Title casing uses the current culture, while
        ' matching above uses the invariant culture.
        Return System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(productCode.ToLower())
    End Function

    Public Shared Function GetApplicationType(ByVal appId As String) As ApplicationType
        ' Upper-casing with the invariant culture makes every test below case-insensitive, so
        ' "veraho1" matches the VERAHO prefix.
        Dim appIdUpper As String = appId.ToUpper(System.Globalization.CultureInfo.InvariantCulture)

        ' Ids are tested by prefix in this order, and the first match wins, so "CalrevelHO_Site2"
        ' becomes HeadOffice. Only the three Cinema ids need an exact match.
        Select Case True

            Case appIdUpper.StartsWith("VERAHO")
                Return ApplicationType.StaffSchedulingHeadOffice
            Case appIdUpper.StartsWith("VERASITE")
                Return ApplicationType.StaffSchedulingCinema
            Case appIdUpper.StartsWith("VISTAVM")
                Return ApplicationType.VoucherManagement
            Case appIdUpper.StartsWith("VISTAFS")
                Return ApplicationType.FilmProgramming
            Case appIdUpper.StartsWith("VISTAHO")
                Return ApplicationType.HeadOffice
            Case appIdUpper.StartsWith("VISTAIT")
                Return ApplicationType.InternetTicketing
            Case appIdUpper.StartsWith("VISTALOYALTY")
                Return ApplicationType.Loyalty
            Case appIdUpper.StartsWith("VISTACRECHE")
                Return ApplicationType.Creche
            Case appIdUpper.StartsWith("STAFFTIMECLOCK")
                Return ApplicationType.StaffTimeClock
            Case appIdUpper.StartsWith("VISTACASHDESK")
                Return ApplicationType.CashDesk
            Case appIdUpper.StartsWith("WEBFRAMEWORK")
                Return ApplicationType.WebFramework
            Case appIdUpper.StartsWith("VISTAGS")
                Return ApplicationType.GroupSales
            Case appIdUpper.StartsWith("NOTIFIER")
                Return ApplicationType.Notifier
            Case appIdUpper = "CALREVEL"
                Return ApplicationType.Cinema
            Case appIdUpper = "VISTAV4"
                Return ApplicationType.Cinema
            Case appIdUpper = "VISTAVX"
                Return ApplicationType.Cinema
            Case Else
                Return ApplicationType.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Unlike GetApplicationType, this classifies the type string that the provider returns for the
    ''' app id, not the id itself. As a result, the same prefix can map to a differently named
    ''' member, for example VISTAIT becomes WebFramework here but InternetTicketing in
    ''' GetApplicationType.
    ''' </summary>
    Public Shared Function GetAppDatabaseType(ByVal appId As String) As DatabaseType
        ' Note - Unique per application, multiple for cinemas

        Dim dbType As DatabaseType
        Dim provider As IConfigProvider = GetProvider(False)
        ' appId must not be Nothing, and the provider's result is upper-cased again so that the
        ' prefix tests are case-insensitive on both sides.
        Dim appType As String = provider.GetDBTypeFromAppId(appId.ToUpper(System.Globalization.CultureInfo.InvariantCulture)).ToUpper(System.Globalization.CultureInfo.InvariantCulture)

        Select Case True

            Case appType.StartsWith("VERAHO")
                dbType = DatabaseType.StaffSchedulingHeadOffice
            Case appType.StartsWith("VERASITE")
                dbType = DatabaseType.StaffSchedulingCinema
            Case appType.StartsWith("VISTAVM")
                dbType = DatabaseType.VoucherManagement
            Case appType.StartsWith("VISTAFS")
                dbType = DatabaseType.FilmProgramming
            Case appType.StartsWith("VISTAHO")
                dbType = DatabaseType.HeadOffice
            Case appType.StartsWith("VISTAIT")
                dbType = DatabaseType.WebFramework
            Case appType.StartsWith("VISTALOYALTY")
                dbType = DatabaseType.Loyalty
            Case appType.StartsWith("VISTACRECHE")
                dbType = DatabaseType.Creche
            Case appType.StartsWith("VISTASTF")
                dbType = DatabaseType.StoreAndForward
            Case appType.StartsWith("VISTAAP")
                dbType = DatabaseType.ApplicationPortal
            ' The exact CALREVEL test runs before the CALREVEL_ prefix test, so a bare "CALREVEL"
            ' is settled here and only suffixed ids reach the prefix case.
            Case appType = "CALREVEL"
                dbType = DatabaseType.Cinema
            Case appType = "VISTAV4"
                dbType = DatabaseType.Cinema
            Case appType = "VISTAVX"
                dbType = DatabaseType.Cinema
            ' Ids starting with CALREVEL_ map to Cinema here. GetApplicationType accepts only the
            ' exact ids CALREVEL, VISTAV4 and VISTAVX, so "CALREVEL_2" is a Cinema database but an
            ' Unknown application.
            Case appType.StartsWith("CALREVEL_")
                dbType = DatabaseType.Cinema
            Case appType.StartsWith("VISTACP")
                dbType = DatabaseType.CardPromotions
            Case appType.StartsWith("VISTANF")
                dbType = DatabaseType.Notifier
            Case Else
                dbType = DatabaseType.Unknown
        End Select

        Return dbType
    End Function

    ''' <summary>
    ''' Accepts only exact type ids, so "VISTAHO2" gives Unknown here although GetAppDatabaseType
    ''' maps it to HeadOffice by prefix. VISTAV4 and VISTAVX are also Unknown here, since only
    ''' CALREVEL maps to Cinema.
    ''' </summary>
    Public Shared Function GetDatabaseType(ByVal dbType As String) As DatabaseType
        Select Case dbType.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
            Case "CALREVEL"
                Return DatabaseType.Cinema
            Case "VISTAHO"
                Return DatabaseType.HeadOffice
            Case "VISTAFS"
                Return DatabaseType.FilmProgramming
            Case "VISTAVM"
                Return DatabaseType.VoucherManagement
            Case "VERASITE"
                Return DatabaseType.StaffSchedulingCinema
            Case "VERAHO"
                Return DatabaseType.StaffSchedulingHeadOffice
            Case "VISTAIT"
                Return DatabaseType.WebFramework
            Case "VISTALOYALTY"
                Return DatabaseType.Loyalty
            Case "VISTACRECHE"
                Return DatabaseType.Creche
            Case "VISTASTF"
                Return DatabaseType.StoreAndForward
            Case "VISTAAP"
                Return DatabaseType.ApplicationPortal
            Case "VISTACP"
                Return DatabaseType.CardPromotions
            Case "VISTANF"
                Return DatabaseType.Notifier
            Case Else
                Return DatabaseType.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Unknown and any unlisted value give an empty string. CallCentre, IVR and CardPromotions have
    ''' names here but are never produced by GetApplicationType.
    ''' </summary>
    Public Shared Function GetApplicationName(ByVal applicationType As ApplicationType) As String
        Select Case applicationType
            Case ApplicationType.CallCentre
                Return "Call Centre"
            Case ApplicationType.CardPromotions
                Return "Card Promotions"
            Case ApplicationType.CashDesk
                Return "CashDesk"
            Case ApplicationType.Cinema
                Return "Cinema"
            Case ApplicationType.Creche
                Return "Crèche"
            Case ApplicationType.FilmProgramming
                Return "Film Programming"
            Case ApplicationType.HeadOffice
                Return "Head Office"
            Case ApplicationType.InternetTicketing
                Return "Internet Ticketing"
            Case ApplicationType.IVR
                Return "IVR"
            Case ApplicationType.Loyalty
                Return "Loyalty"
            Case ApplicationType.StaffSchedulingCinema
                Return "Staff Scheduling"
            Case ApplicationType.StaffSchedulingHeadOffice
                Return "Staff Scheduling Head Office"
            Case ApplicationType.StaffTimeClock
                Return "Staff Clock"
            Case ApplicationType.VoucherManagement
                Return "Vouchers and Gift Cards"
            Case ApplicationType.WebFramework
                Return "Connect"
            Case ApplicationType.GroupSales
                Return "Group Sales"
            Case ApplicationType.Notifier
                Return "Notifier"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Resolves the id through the prefix rules first. "VISTAHO_X" gives "Head Office", and an
    ''' unmatched id gives an empty string.
    ''' </summary>
    Public Shared Function GetApplicationName(ByVal appId As String) As String
        Return GetApplicationName(GetApplicationType(appId))
    End Function

    Public Shared Function GetDatabaseTypeName(ByVal databaseType As DatabaseType) As String
        Select Case databaseType
            Case DatabaseType.Cinema
                Return "Cinema"
            Case DatabaseType.HeadOffice
                Return "Head Office"
            Case DatabaseType.FilmProgramming
                Return "Film Programming"
            Case DatabaseType.VoucherManagement
                Return "Vouchers and Gift Cards"
            Case DatabaseType.StaffSchedulingCinema
                Return "Staff Scheduling"
            Case DatabaseType.StaffSchedulingHeadOffice
                Return "Staff Scheduling Head Office"
            Case DatabaseType.WebFramework
                Return "Connect"
            Case DatabaseType.Loyalty
                Return "Loyalty"
            Case DatabaseType.Creche
                Return "Crèche"
            Case DatabaseType.StoreAndForward
                Return "Store and Forward"
            Case DatabaseType.ApplicationPortal
                Return "Application Portal"
            Case DatabaseType.CardPromotions
                Return "Card Promotions"
            Case DatabaseType.Notifier
                Return "Notifier"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Example: "vistait" becomes WebFramework and then "Connect"; an unmatched id gives an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetDatabaseTypeName(ByVal dbType As String) As String
        Return GetDatabaseTypeName(GetDatabaseType(dbType))
    End Function

    Public Shared Function HasAppSwitch(ByVal appId As String) As Boolean
        ' The app id is passed to GetProvider so that an app with a switch is answered by
        ' ConfigUser rather than by the default ConfigBase.
        Dim _configProvider As IConfigProvider = GetProvider(appId, False)
        Return _configProvider.HasAppSwitch(appId)
    End Function

    Public Shared Function GetAppSwitch(ByVal appId As String) As List(Of String)
        Dim _configProvider As IConfigProvider = GetProvider(appId, False)
        Return _configProvider.GetAppSwitch(appId)
    End Function

    Public Shared Function SetAppConnection(ByVal appId As String, ByVal appConnection As String) As Boolean
        Dim _configProvider As IConfigProvider = GetProvider(appId, False)
        Return _configProvider.SetAppConnection(appId, appConnection)
    End Function

    Public Shared Function GetAppPath() As String
        Dim _configProvider As IConfigProvider = GetProvider(False)
        Return _configProvider.GetAppPath()
    End Function

    Public Shared Function GetExecDrive() As String
        ' The drive root is taken from whatever path the current provider reports, so it follows
        ' the same provider choice as GetAppPath.
        Return IOUtils.GetPathRootDrive(GetAppPath())
    End Function

    Public Shared Function GetCalrevelInstallPathFromReg() As String
        Dim _configProvider As IConfigProvider = GetProvider(False)
        Return _configProvider.GetCalrevelInstallPathFromReg()
    End Function

    Public Shared Function GetCalrevelRootPath() As String
        Return GetCalrevelRootPath(False, False)
    End Function

    Public Shared Function GetCalrevelRootPath(ByVal onlyIfExists As Boolean, ByVal excludeSharePaths As Boolean) As String
        Dim _configProvider As IConfigProvider = GetProvider(False)
        Return _configProvider.GetCalrevelRootPath(onlyIfExists, excludeSharePaths)
    End Function

    Public Shared Function GetCalrevelDataPath() As String
        Return GetCalrevelDataPath(False)
    End Function

    Public Shared Function GetCalrevelDataPath(ByVal useAppPathAsRoot As Boolean) As String
        ' An empty subdirectory name asks the provider for the root data path itself; the Config,
        ' Log and Temp variants below differ only in the subdirectory they pass.
        Return GetDataPath("", useAppPathAsRoot)
    End Function

    Public Shared Function GetCalrevelConfigPath() As String
        Return GetCalrevelConfigPath(False)
    End Function

    Public Shared Function GetCalrevelConfigPath(ByVal useAppPathAsRoot As Boolean) As String
        Return GetDataPath(DIR_CONFIG, useAppPathAsRoot)
    End Function

    Public Shared Function GetCalrevelLogPath() As String
        Return GetCalrevelLogPath(False)
    End Function

    Public Shared Function GetCalrevelLogPath(ByVal useAppPathAsRoot As Boolean) As String
        Return GetDataPath(DIR_LOG, useAppPathAsRoot)
    End Function

    Public Shared Function GetCalrevelTempPath() As String
        Return GetCalrevelTempPath(False)
    End Function

    Public Shared Function GetCalrevelTempPath(ByVal useAppPathAsRoot As Boolean) As String
        Return GetDataPath(DIR_TEMP, useAppPathAsRoot)
    End Function

    Public Shared Function GetCOMRegPath(ByVal progId As String, ByVal progType As COMType) As String
        Dim _configProvider As IConfigProvider = GetProvider(False)
        Return _configProvider.GetCOMRegPath(progId, progType)
    End Function

    Private Shared Function GetDataPath(ByVal subdirectoryName As String, ByVal useAppPathAsRoot As Boolean) As String
        Dim _configProvider As IConfigProvider = GetProvider(useAppPathAsRoot)
        Return _configProvider.GetDataPath(subdirectoryName)
    End Function

    ''' <summary>
    ''' A Program Files path appearing anywhere in the given path counts as a match, compared
    ''' case-insensitively. For example, "C:\Program Files (x86)\App" matches "C:\Program Files". An
    ''' empty input falls back to the executing assembly's path.
    ''' </summary>
    Private Shared Function IsModeProgramFiles(ByVal currentFilePath As String) As Boolean
        If (String.IsNullOrEmpty(currentFilePath)) Then
            currentFilePath = IOUtils.GetExecutingAppPath()
        End If

        ' Is this assembly running from within the Program Files directory?
        Dim strProgFilesPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        Dim strCommonProgFilesPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)

        ' The non-empty guards matter because GetFolderPath returns "" when a folder is not
        ' present, and IndexOf("") returns 0, which would count as a match for every path.
        If ((strProgFilesPath <> "" AndAlso currentFilePath.IndexOf(strProgFilesPath, StringComparison.OrdinalIgnoreCase) <> -1) OrElse
            (strCommonProgFilesPath <> "" AndAlso currentFilePath.IndexOf(strCommonProgFilesPath, StringComparison.OrdinalIgnoreCase) <> -1)) Then
            Return True
        End If

        Return False
    End Function

    Private Shared Function IsModeCompactFx() As Boolean
        Return False
    End Function

    Private Shared Function IsModeAzure() As Boolean
        Return False
    End Function

    Private Shared Function GetProvider(ByVal useAppPathAsRoot As Boolean) As IConfigProvider
        Return GetProvider("", useAppPathAsRoot)
    End Function

    ''' <summary>
    ''' The checks run in a fixed order and the first hit wins: compact framework, Azure, the
    ''' useAppPathAsRoot flag, Program Files install, then app switch. A Program Files install
    ''' therefore gets ConfigProgFiles even when the app has a switch. Overloads without an app id
    ''' pass "" to the switch check.
    ''' </summary>
    Private Shared Function GetProvider(ByVal appId As String, ByVal useAppPathAsRoot As Boolean) As IConfigProvider
        If (IsModeCompactFx()) Then
            Return New ConfigCompactFx()
        ElseIf (IsModeAzure()) Then
            Return New ConfigAzure()
        ElseIf (useAppPathAsRoot) Then
            Return New ConfigAppPathRoot()
        End If

        ' A ConfigBase is created first because it supplies both the install path and the switch
        ' check used to pick the final provider, and it becomes the result when neither test
        ' matches.
        Dim configAuto As IConfigProvider = New ConfigBase()

        If IsModeProgramFiles(configAuto.GetCalrevelInstallPathFromReg()) Then
            Return New ConfigProgFiles()
        End If

        If configAuto.HasAppSwitch(appId) Then
            Return New ConfigUser()
        End If

        Return configAuto

    End Function


    ''' <summary>
    ''' The numbering differs from ApplicationType for members with the same name (WebFramework is 7
    ''' here and 14 there), so values must not be cast between the two enums.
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
        Notifier = 13
    End Enum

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
        Notifier = 17
    End Enum

    Public Enum COMType
        DLL = 0
        EXE = 2
    End Enum

    ''' <summary>
    ''' Subdirectory names handed to the provider's GetDataPath by the Config, Log and Temp path
    ''' methods.
    ''' </summary>
    Friend Const DIR_LOG As String = "Log"
    Friend Const DIR_CONFIG As String = "Config"
    Friend Const DIR_CACHE As String = "Cache"
    Friend Const DIR_TEMP As String = "Temp"

End Class

End Namespace
