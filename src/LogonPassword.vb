Imports Calrevel.Data
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' An instance keeps the loaded settings, the last user row and the failed-attempt count between
''' calls, so one object can serve repeated logon attempts for the same user.
''' </summary>
Public Class LogonPassword
	''' <summary>
	''' "T" in User_strEncrypted marks a stored password as encrypted, and "N" is the value
	''' DisableUser writes to User_strEnabled.
	''' </summary>
	Const ENCRYPT_NEVER As String = "N"
	Const ENCRYPT_TRUE As String = "T"
	Const ENCRYPT_FALSE As String = "F"
	''' <summary>
	''' In PIN mode this is the required length: the tblConfigure minimum-length setting is ignored,
	''' ValidatePIN demands exactly this many characters, and GetUser pads stored PINs to it.
	''' </summary>
	Const PIN_LENGTH As Short = 4
	
	''' <summary>
	''' Every query and update goes through this late-bound object, so DBEngine must be set before
	''' any validation call.
	''' </summary>
	Private mDCEng As Object
	Private mboolPINMode As Boolean
	''' <summary>
	''' The localized word for "PIN" or "Password", set by SetLanguage and placed into message
	''' fields and dialog captions.
	''' </summary>
	Private mstrMode As String
	Private mintUserNo As Short
	Private mstrUser_strFirstName As String
	Private mstrUser_strLastName As String
	Private mstrUserId As String
	''' <summary>
	''' Stored password or PIN loaded by GetUser; it is decrypted in place when flagged as
	''' encrypted, and zero-padded in PIN mode.
	''' </summary>
	Private m_Password As String
	Private mstrEncrypted As String
	''' <summary>
	''' Never assigned, so it keeps the default Date and acts as the "no expiry" marker that GetUser
	''' stores when expiry days is 0.
	''' </summary>
	Private m_NullDate As Date
	Private m_PasswordExpiry As Date
	''' <summary>
	''' Algorithm name from User_strCalrevelFlag; a non-empty value makes ValidateUser try
	''' mobjCalrevelPwd before the plain comparison.
	''' </summary>
	Private mvarCalrevelUser As String
	Private mintMinLength As Short
	Private mintExpiryDays As Short
	Private m_WarningDays As Short
	''' <summary>
	''' Zero turns attempt counting off: a wrong password then simply returns NotValid.
	''' </summary>
	Private m_MaxAccessAttempts As Short
	Private mstrNewPassword As String
	''' <summary>
	''' Set by the SetPassword handler and read by ChangePassword once ShowDialog returns.
	''' </summary>
	Private mboolOK As Boolean
	Private mboolLanguageSet As Boolean
	''' <summary>
	''' Survives between ValidateUser calls, so consecutive failures add up; only a success or a
	''' change of UserNo resets it.
	''' </summary>
	Private m_AccessAttempts As Short
	Private mintMinAlpha As Short
	Private mintMinNumeric As Short
	Private mobjCalrevelPwd As CalrevelPwd
	
	Private WithEvents mfPassword As frmPassword
	Private mobjMadLanguage As LangSupport
	Private mboolSettingsLoaded As Boolean
	Private mstrLangName As String
	Private mstrLangPath As String
	''' <summary>
	''' Upper-cased PINNUMBERGENERATION setting; in PIN mode any value other than "ENTER" makes
	''' expiry produce information messages rather than an offer to change.
	''' </summary>
	Private mstrPinGenerate As String
	Private mboolShowUserId As Boolean
	''' <summary>
	''' Re-dimensioned at the start of each public check; elements 1 and 2 fill the placeholders of
	''' the language messages.
	''' </summary>
	Private mvarMsgFields As Object
	
	''' <summary>
	''' ChangePwd means the credentials were accepted but the caller should now have the user change
	''' them.
	''' </summary>
	Public Enum UserState
		Valid = 0
		NotValid = 1
		ChangePwd = 2
	End Enum
	
	Public WriteOnly Property DBEngine() As Object
		Set(ByVal Value As Object)
			mDCEng = Value
		End Set
	End Property
	''' <summary>
	''' The count is reset only when the number actually changes, so setting the same user again
	''' keeps earlier failures.
	''' </summary>
	Public WriteOnly Property UserNo() As Short
		Set(ByVal Value As Short)
			If mintUserNo <> Value Then
				m_AccessAttempts = 0
			End If
			mintUserNo = Value
		End Set
	End Property
	''' <summary>
	''' Clearing the flag forces a reload because the default minimum length and the use of the
	''' minimum-length setting both depend on the mode.
	''' </summary>
	Public WriteOnly Property PINMode() As Boolean
		Set(ByVal Value As Boolean)
			mboolPINMode = Value
			mboolSettingsLoaded = False
		End Set
	End Property
	Public WriteOnly Property ShowUserId() As Boolean
		Set(ByVal Value As Boolean)
			mboolShowUserId = Value
		End Set
	End Property
	Public WriteOnly Property CalrevelPwd() As CalrevelPwd
		Set(ByVal Value As CalrevelPwd)
			mobjCalrevelPwd = Value
		End Set
	End Property
	''' <summary>
	''' Clearing the flag makes the next SetLanguage call reconfigure the language object.
	''' </summary>
	Public WriteOnly Property LangName() As String
		Set(ByVal Value As String)
			mstrLangName = Value
			mboolLanguageSet = False
		End Set
	End Property
	Public WriteOnly Property LangPath() As String
		Set(ByVal Value As String)
			mstrLangPath = Value
			mboolLanguageSet = False
		End Set
	End Property
	
	''' <summary>
	''' Creates the language object once and configures it only while mboolLanguageSet is False;
	''' after an error the flag stays False, so the next call tries again.
	''' </summary>
	Private Sub SetLanguage()
		On Error GoTo LocalError
		
		If mobjMadLanguage Is Nothing Then
			mobjMadLanguage = New LangSupport
		End If
		
		If mboolLanguageSet Then
			Exit Sub
		End If
		
		mobjMadLanguage.BaseLangName = "INTENG"
		mobjMadLanguage.LangName = mstrLangName
		mobjMadLanguage.LangPath = mstrLangPath
		mobjMadLanguage.LangProgram = "LogonInfo"
		mobjMadLanguage.SelectLanguage("C")
		If mboolPINMode Then
			mstrMode = mobjMadLanguage.GetLangTextEx(3, "PIN")
		Else
			mstrMode = mobjMadLanguage.GetLangTextEx(2, "Password")
		End If
		
		mboolLanguageSet = True
		Exit Sub
		
LocalError: 
	End Sub
	
	''' <summary>
	''' Same check with messages, account disabling and expiry handling all enabled.
	''' </summary>
	Public Function ValidateUser(ByVal password As String) As UserState
		Return ValidateUser(password, True)
	End Function

	''' <summary>
	''' A CalrevelPwd check can mark the user Valid; otherwise the input must equal m_Password.
	''' Wrong input counts as a failed attempt. With enableUiElements False no message is shown, the
	''' user is never disabled and expiry is not checked. A matching password then returns Valid.
	''' </summary>
	Public Function ValidateUser(ByVal password As String, ByVal enableUiElements As Boolean) As UserState
		Dim lngDaysToExpire As Integer
		Dim intMsgId As Integer
		
		' initialize the dimension and populate later
		ReDim mvarMsgFields(2)
		
		SetLanguage()
		' Only the CalrevelPwd path below can set Valid; the plain comparison afterwards just
		' decides whether to leave it.
		Dim UserState As UserState = UserState.NotValid
		
		If Not GetPasswordSettings() Then
			Return UserState.NotValid
		End If
		
		If Not GetUser() Then
			Return UserState.NotValid
		End If
		
		'	For Calrevel users, use the Calrevel Encryption:
		If Not mobjCalrevelPwd Is Nothing Then
			If mvarCalrevelUser <> "" Then
				mobjCalrevelPwd.Algorithm = mvarCalrevelUser
				If mobjCalrevelPwd.Generate() Then
					Dim pin As Integer
					' Input that parses as an integer is checked as a PIN, anything else as a
					' password; for example "1234" goes to ValidatePIN(1234) and "ab12" to
					' ValidatePassword.
					If Integer.TryParse(password, pin) Then
						If mobjCalrevelPwd.ValidatePIN(pin) Then
							UserState = UserState.Valid
						End If
					Else
						If mobjCalrevelPwd.ValidatePassword(password) Then
							UserState = UserState.Valid
						End If
					End If
				End If
			End If
		End If
		
		'Standard, if UserState not yet determined, check password the 'old' way:
		If UserState <> UserState.Valid Then
			' A match falls through to the expiry checks even when the CalrevelPwd check failed.
			If password <> m_Password Then
				' With a maximum of 3, the first two wrong entries return NotValid with counts 1
				' and 2; the third reaches 3, shows the message and disables the user. Every
				' branch here returns NotValid; only the side effects differ.
				If m_MaxAccessAttempts > 0 Then
					m_AccessAttempts += 1
					If m_AccessAttempts >= m_MaxAccessAttempts Then
						If enableUiElements Then
							mobjMadLanguage.DispLangMsg(57153, MsgBoxStyle.Critical, 20000, Nothing)
							DisableUser()
						End If
						Return UserState.NotValid
					Else
						Return UserState
					End If
				Else
					Return UserState.NotValid
				End If
			End If
		End If
		' A successful logon starts the count of failed attempts again.
		m_AccessAttempts = 0
		
		'------------------------------------------------------------------
		'Password or pin number has been successfully validated, so
		'sees if the password or pin number has expired
		'------------------------------------------------------------------
		If Not m_PasswordExpiry <> m_NullDate Then
			Return UserState.Valid
		End If
		
		If Not enableUiElements Then
			Return UserState.Valid
		End If
		
		' Days truncates toward zero before adding 1. With expiry tomorrow 09:00 and now 15:00
		' there are 18 hours left, giving 0 + 1 = 1. Expiry today 09:00 is -6 hours, which also
		' gives 1. Expiry yesterday 09:00 is -30 hours, giving -1 + 1 = 0, which takes the expired
		' branch.
		lngDaysToExpire = m_PasswordExpiry.Subtract(Now).Days + 1
		If lngDaysToExpire > 0 Then
			UserState = UserState.Valid
			' For example, with 5 warning days and 3 days left, the warning is shown; 0 warning
			' days turns warnings off.
			If m_WarningDays > 0 And lngDaysToExpire <= m_WarningDays Then
				intMsgId = CInt(IIf(lngDaysToExpire = 0, 57150, 57151))
				mvarMsgFields(1) = mstrMode
				mvarMsgFields(2) = lngDaysToExpire
				' Generated PINs get an information message only, and the user stays Valid;
				' otherwise the user is asked, and Yes returns ChangePwd while No keeps Valid.
				If (mboolPINMode And Not mstrPinGenerate = "ENTER") Then
					If lngDaysToExpire = 0 Then
						mobjMadLanguage.DispLangMsgEx(57174, MsgBoxStyle.Information, 20000, Nothing, "Your PIN will expire today, please generate a new PIN using Calrevel Back Office.", "")
					Else
						mobjMadLanguage.DispLangMsgEx(57175, MsgBoxStyle.Information, 20000, mvarMsgFields, "Your PIN will expire in " & lngDaysToExpire & " day(s), generate a new PIN using Calrevel Back Office.", "")
					End If
				Else
					If mobjMadLanguage.DispLangMsgEx(intMsgId, MsgBoxStyle.YesNo, 20000, mvarMsgFields, "", "") = MsgBoxResult.Yes Then
						Return UserState.ChangePwd
					End If
				End If
			End If
		Else
			' An expired generated PIN blocks the logon; an expired entered password or PIN
			' instead forces ChangePwd.
			If (mboolPINMode And Not mstrPinGenerate = "ENTER") Then
				mobjMadLanguage.DispLangMsgEx(57176, MsgBoxStyle.Exclamation, 20000, Nothing, "Your PIN has expired, please generate a new PIN using Calrevel Back Office.", "")
				Return UserState.NotValid
			Else
				mvarMsgFields(1) = mstrMode
				mobjMadLanguage.DispLangMsg(57152, MsgBoxStyle.Exclamation, 20000, mvarMsgFields)
				Return UserState.ChangePwd
			End If
		End If
		
		Return UserState
	End Function
	
	''' <summary>
	''' Reloads settings and the user row so that Validate compares against the current stored
	''' value. It returns True only when the dialog was confirmed and the save succeeded; a runtime
	''' error shows its number and description and returns False.
	''' </summary>
	Public Function InvokeChangePassword(ByRef ParentForm As System.Windows.Forms.Form) As Boolean
		On Error GoTo ErrLabel

		SetLanguage()
		If Not GetPasswordSettings() Then
			Exit Function
		End If
		
		If Not GetUser() Then
			Exit Function
		End If
		
		InvokeChangePassword = ChangePassword(ParentForm)
		
		Exit Function
ErrLabel: 
		MsgBox("Error Encountered: " & Err.Number & " " & Err.Description, MsgBoxStyle.Critical)
	End Function
	
	''' <summary>
	''' ShowDialog blocks until the SetPassword handler hides the form; mboolOK, set by that
	''' handler, then decides whether to save.
	''' </summary>
	Private Function ChangePassword(ByRef ParentForm As System.Windows.Forms.Form) As Boolean
		mfPassword = New frmPassword
		mfPassword.ShowDialog(ParentForm)
		mfPassword.Close()
		mfPassword = Nothing
		If mboolOK Then
			ChangePassword = SavePassword()
		Else
			ChangePassword = False
		End If
	End Function
	
	''' <summary>
	''' Returns an OLE colour so callers convert it back with FromOle: the control colour for locked
	''' fields, the window colour for editable ones.
	''' </summary>
	Private Function BackColour(ByRef bLocked As Boolean) As Integer
		If bLocked Then
			BackColour = System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control)
		Else
			BackColour = System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window)
		End If
	End Function
	
	''' <summary>
	''' Resets every limit to its default before reading, so a missing or non-numeric row leaves the
	''' default. The flag is set only after a successful read, so a failed query shows a message,
	''' returns False and is retried on the next call.
	''' </summary>
	Private Function GetPasswordSettings() As Boolean
		Dim strSQL As String
		Dim strSQLParList As String
		Dim strConfigureValue As String
		Dim strConfigureName As String

		If mboolSettingsLoaded Then
			GetPasswordSettings = True
			Exit Function
		End If
		
		'initilize parameters to their defaults
		If mboolPINMode Then
			mintMinLength = PIN_LENGTH
		Else
			mintMinLength = 0
		End If
		mintExpiryDays = 0
		m_WarningDays = 0
		m_MaxAccessAttempts = 0
		mintMinAlpha = 0
		mintMinNumeric = 0
		
		strSQLParList = "'SECURITYPASSWORDMINLENGTH', 'SECURITYPASSWORDEXPIRYDAYS', 'SECURITYPASSWORDWARNINGDAYS', 'SECURITYMAXACCESSATTEMPTS', 'SECURITYPASSWORDMINCHARS', 'SECURITYPASSWORDMINNUMS', 'PINNUMBERGENERATION'"
		
		strSQL = "SELECT Configure_strName, Configure_strValue "
		strSQL = strSQL & "FROM tblConfigure "
		' Names are compared upper-cased here and by UCase below, so the case used in the table
		' does not matter.
		strSQL = strSQL & "WHERE UPPER(Configure_strName) In (" & strSQLParList & ")"
		
		If CBool(mDCEng.OpenResultSet(strSQL)) Then
			Do While mDCEng.ResultsMoveNextRow
				strConfigureName = UCase(mDCEng.ResultsValueNoNull("Configure_strName"))

				Select Case strConfigureName
					Case "SECURITYPASSWORDMINLENGTH"
						' The configured minimum length applies to passwords only.
						If Not mboolPINMode Then
							strConfigureValue = mDCEng.ResultsValueNoNull("Configure_strValue")
							If IsNumeric(strConfigureValue) Then
								mintMinLength = CShort(strConfigureValue)
							End If
						End If
					Case "SECURITYPASSWORDEXPIRYDAYS"
						strConfigureValue = mDCEng.ResultsValueNoNull("Configure_strValue")
						If IsNumeric(strConfigureValue) Then
							mintExpiryDays = CShort(strConfigureValue)
						End If
					Case "SECURITYPASSWORDWARNINGDAYS"
						strConfigureValue = mDCEng.ResultsValueNoNull("Configure_strValue")
						If IsNumeric(strConfigureValue) Then
							m_WarningDays = CShort(strConfigureValue)
						End If
					Case "SECURITYMAXACCESSATTEMPTS"
						strConfigureValue = mDCEng.ResultsValueNoNull("Configure_strValue")
						If IsNumeric(strConfigureValue) Then
							m_MaxAccessAttempts = CShort(strConfigureValue)
						End If
					Case "SECURITYPASSWORDMINCHARS"
						strConfigureValue = mDCEng.ResultsValueNoNull("Configure_strValue")
						If IsNumeric(strConfigureValue) Then
							mintMinAlpha = CShort(strConfigureValue)
						End If
					Case "SECURITYPASSWORDMINNUMS"
						strConfigureValue = mDCEng.ResultsValueNoNull("Configure_strValue")
						If IsNumeric(strConfigureValue) Then
							mintMinNumeric = CShort(strConfigureValue)
						End If
					Case "PINNUMBERGENERATION"
						strConfigureValue = mDCEng.ResultsValueNoNull("Configure_strValue")
						If Not strConfigureValue = "" Then
							mstrPinGenerate = UCase(strConfigureValue)
						End If
				End Select
			Loop 
			
			' Results are cleared before the flag is set, so the engine is free for GetUser's
			' query.
			mDCEng.ResultsClear()
			mboolSettingsLoaded = True
			GetPasswordSettings = True
		Else
			mobjMadLanguage.DispLangMsg(57161, MsgBoxStyle.Critical, 20000, Nothing)
		End If
	End Function
	
	''' <summary>
	''' GetPasswordSettings must run first because mintExpiryDays is built into the query. The
	''' expiry date is computed on the server as the PIN or password date plus that many days. No
	''' row or a runtime error leaves the result False and shows a message.
	''' </summary>
	Private Function GetUser() As Boolean
		On Error GoTo ErrLabel

		Dim strSQL As String

		strSQL = "SELECT User_strFirstName, User_strLastName, "
		
		If mboolPINMode Then
			' A non-null User_strPassword wins; otherwise the numeric PIN is converted to text.
			strSQL = strSQL & " User_intUserNo, User_strUserId, isnull(User_strPassword, convert(varchar,User_intPIN)) UserPassword, DATEADD(day," & DCEngine.SQLServerStr(mintExpiryDays) & ",User_dtmPINDate) PasswordExpiry"
		Else
			strSQL = strSQL & " User_intUserNo, User_strUserId, User_strPassword UserPassword, DATEADD(day," & DCEngine.SQLServerStr(mintExpiryDays) & ",User_dtmPasswordDate) PasswordExpiry"
		End If
		
		strSQL = strSQL & ",User_strEncrypted , User_strCalrevelFlag FROM tblUser WHERE User_intUserNo = " & DCEngine.SQLServerStr(mintUserNo)
		
		If CBool(mDCEng.OpenResultSet(strSQL)) Then
			If mDCEng.ResultsMoveNextRow Then
				mstrUser_strFirstName = mDCEng.ResultsValueNoNull("User_strFirstName")
				mstrUser_strLastName = mDCEng.ResultsValueNoNull("User_strLastName")
				mstrUserId = mDCEng.ResultsValueNoNull("User_strUserId")
				m_Password = mDCEng.ResultsValueNoNull("UserPassword")
				' A PIN is stored as a number: its leading zeros come back to the PIN's length.
				If mboolPINMode AndAlso IsNumeric(m_Password) Then m_Password = m_Password.PadLeft(mintMinLength, "0"c)
				mstrEncrypted = mDCEng.ResultsValueNoNull("User_strEncrypted")
				' Expiry days of 0 stores the null date, which ValidateUser treats as never
				' expiring.
				If mintExpiryDays = 0 Then
					m_PasswordExpiry = m_NullDate
				Else
					m_PasswordExpiry = mDCEng.ResultsValue("PasswordExpiry")
				End If
				mvarCalrevelUser = mDCEng.ResultsValueNoNull("User_strCalrevelFlag")
				' Invoke writes the decrypted text back into m_Password through its ByRef
				' argument; PINs are never decrypted.
				If mstrEncrypted = ENCRYPT_TRUE And Not mboolPINMode Then
					GetUser = Invoke("DecryptStringH", m_Password)
				Else
					GetUser = True
				End If
			End If
			mDCEng.ResultsClear()
		End If
		
' Both the error path and the no-row path arrive here.
ErrLabel: 
		If Not GetUser Then
			mobjMadLanguage.DispLangMsg(57162, MsgBoxStyle.Critical, 20000, Nothing)
		End If
		Exit Function
	End Function
	
	''' <summary>
	''' PIN mode stores the number in User_intPIN. Otherwise the value is encrypted and stored with
	''' the encrypted flag set, and the matching date column is stamped with GETDATE() so expiry
	''' restarts. If encryption fails, the partly built statement is never executed.
	''' </summary>
	Private Function SavePassword() As Boolean
		On Error GoTo ErrLabel
		
		ReDim mvarMsgFields(1)
		
		Dim strSQL As String
		
		strSQL = "UPDATE tblUser"
		SavePassword = True
		' "0042" is saved as 42; GetUser pads it back to "0042" when it is read.
		If mboolPINMode And IsNumeric(mstrNewPassword) Then
			strSQL = strSQL & " SET User_intPIN = " & DCEngine.SQLServerStr(CShort(mstrNewPassword)) & ", User_dtmPINDate = GETDATE()"
		Else
			strSQL = strSQL & " SET User_strPassword = "
			' mstrNewPassword is replaced by its encrypted form, which is the text that goes into
			' the update.
			SavePassword = Invoke("EncryptStringH", mstrNewPassword)
			If SavePassword Then
				strSQL = strSQL & DCEngine.SQLServerStr(mstrNewPassword) & ", User_strEncrypted = " & DCEngine.SQLServerStr(ENCRYPT_TRUE)
			End If
			strSQL = strSQL & ", User_dtmPasswordDate = GETDATE()"
		End If
		strSQL = strSQL & " WHERE User_intUserNo = " & DCEngine.SQLServerStr(mintUserNo)
		
		If SavePassword Then
			' The statement is first queued with ExecBufferAdd, then run by ExecBuffer; either
			' step returning False reports failure.
			SavePassword = CBool(mDCEng.ExecBufferAdd(strSQL))
			If SavePassword Then
				SavePassword = mDCEng.ExecBuffer
			End If
		End If
		
		If Not SavePassword Then
			mvarMsgFields(1) = mstrMode
			mobjMadLanguage.DispLangMsg(57160, MsgBoxStyle.Critical, 20000, mvarMsgFields)
		End If
		Exit Function
ErrLabel: 
	End Function
	
	''' <summary>
	''' Marks the user disabled with "N" in User_strEnabled and shows a message if the update fails.
	''' </summary>
	Private Function DisableUser() As Boolean
		On Error GoTo ErrLabel
		
		Dim strSQL As String
		
		strSQL = "UPDATE tblUser SET " & "User_strEnabled = " & DCEngine.SQLServerStr(ENCRYPT_NEVER) & " WHERE User_intUserNo = " & DCEngine.SQLServerStr(mintUserNo)
		
		If CBool(mDCEng.ExecBufferAdd(strSQL)) Then
			DisableUser = mDCEng.ExecBuffer
		End If
		
		If Not DisableUser Then
			mobjMadLanguage.DispLangMsg(57163, MsgBoxStyle.Critical, 20000, Nothing)
		End If
		Exit Function
ErrLabel: 
	End Function
	
	Private Sub mfPassword_SetForm() Handles mfPassword.SetForm
		Dim idMsgOffset As Integer

		' PIN mode adds 100 to the caption IDs, so the title uses text 101 instead of 1; OK and
		' Cancel share IDs 150 and 160 in both modes.
		If mboolPINMode Then
			idMsgOffset = 100
		Else
			idMsgOffset = 0
		End If
		
		With mfPassword
			.Text = mobjMadLanguage.GetLangTextEx(idMsgOffset + 1, "Calrevel " & mstrMode & " Change")
			.lblUser.Text = mobjMadLanguage.GetLangTextEx(10, "User")
			If mboolShowUserId Then
				.txtUser.Text = mstrUserId
			Else
				.txtUser.Text = CStr(mintUserNo)
			End If
			' The user field is read-only and shaded like a locked control.
			.txtUser.ReadOnly = True
			.txtUser.BackColor = ColorTranslator.FromOle(BackColour(True))
			
			.lblOldPassword.Text = mobjMadLanguage.GetLangTextEx(idMsgOffset + 20, "&Old " & mstrMode)
			.txtOldPassword.ReadOnly = False
			.txtOldPassword.BackColor = ColorTranslator.FromOle(BackColour(False))
			
			.lblNewPassword.Text = mobjMadLanguage.GetLangTextEx(idMsgOffset + 30, "&New " & mstrMode)
			.txtNewPassword.ReadOnly = False
			.txtNewPassword.BackColor = ColorTranslator.FromOle(BackColour(False))
			
			.lblConfirmPassword.Text = mobjMadLanguage.GetLangTextEx(idMsgOffset + 40, "&Confirm " & mstrMode)
			.txtConfirmPassword.ReadOnly = False
			.txtConfirmPassword.BackColor = ColorTranslator.FromOle(BackColour(False))
			
			.cmdOK.Text = mobjMadLanguage.GetLangTextEx(150, "OK")
			.cmdCancel.Text = mobjMadLanguage.GetLangTextEx(160, "Cancel")
		End With
	End Sub
	
	''' <summary>
	''' Four checks run in order, each only if the previous one passed: old value correct, new
	''' equals confirm, new differs from old, then the PIN or password rules. Each failure shows its
	''' own message, and any failure clears all three boxes and returns focus to the old value.
	''' </summary>
	Private Function Validate() As Boolean
		On Error GoTo ErrLabel

		ReDim mvarMsgFields(1)
		
		With mfPassword
			If mboolPINMode Then
				' PINs compare as numbers, so "42" matches a stored "0042"; if either value is
				' non-numeric, the result stays False.
				If IsNumeric(.txtOldPassword.Text) And IsNumeric(m_Password) Then
					Validate = CShort(.txtOldPassword.Text) = CShort(m_Password)
				End If
			Else
				Validate = (.txtOldPassword.Text = m_Password)
			End If
			If Not Validate Then
				'Old and new password do not match or incorrect password entered
				mvarMsgFields(1) = mstrMode
				mobjMadLanguage.DispLangMsg(57154, MsgBoxStyle.Critical, 20000, mvarMsgFields)
			End If
			
			If Validate Then
				If mboolPINMode Then
					Validate = IsNumeric(.txtNewPassword.Text) AndAlso IsNumeric(.txtConfirmPassword.Text) AndAlso CShort(.txtNewPassword.Text) = CShort(.txtConfirmPassword.Text)
				Else
					Validate = (.txtNewPassword.Text = .txtConfirmPassword.Text)
				End If
				If Not Validate Then
					'New and confirm passwords do not match
					mvarMsgFields(1) = mstrMode
					mobjMadLanguage.DispLangMsg(57155, MsgBoxStyle.Information, 20000, mvarMsgFields)
				End If
			End If
			
			If Validate Then
				If mboolPINMode Then
					Validate = Not (CShort(.txtNewPassword.Text) = CShort(m_Password))
				Else
					Validate = Not (.txtNewPassword.Text = m_Password)
				End If
				If Not Validate Then
					'New password cannot be the same as old password
					mvarMsgFields(1) = mstrMode
					mobjMadLanguage.DispLangMsg(57156, MsgBoxStyle.Information, 20000, mvarMsgFields)
				End If
			End If
			
			If Validate Then
				If mboolPINMode Then
					' ValidatePIN also checks the exact length, so "42" is rejected here even
					' though it passed the numeric comparisons above.
					Validate = ValidatePIN(CStr(.txtNewPassword.Text))
				Else
					Validate = ValidatePassword((.txtNewPassword.Text), False)
				End If
			End If
			
			If Not Validate Then
				.txtOldPassword.Text = ""
				.txtNewPassword.Text = ""
				.txtConfirmPassword.Text = ""
				.txtOldPassword.Focus()
			End If
		End With
		
		Exit Function
ErrLabel: 
	End Function
	
	
	''' <summary>
	''' A PIN is accepted only if it is numeric and its length equals mintMinLength; with a length
	''' of 4, "123" and "12a4" both fail and the required length is shown.
	''' </summary>
	Public Function ValidatePIN(ByRef strPIN As String) As Boolean
		Dim boolOK As Boolean
		
		ReDim mvarMsgFields(1)
		
		SetLanguage()
		
		boolOK = GetPasswordSettings()
		
		If boolOK Then
			boolOK = Len(strPIN) = mintMinLength And IsNumeric(strPIN)
			If Not boolOK Then
				mvarMsgFields(1) = CStr(mintMinLength)
				mobjMadLanguage.DispLangMsg(57066, MsgBoxStyle.Information, 20000, mvarMsgFields)
			End If
		End If
		
		ValidatePIN = boolOK
		
	End Function
	
	''' <summary>
	''' Checks the minimum length, then minimum counts of letters and digits, stopping at the first
	''' rule that fails and showing its message. When boolEncrypt is True, the caller's string is
	''' replaced by its encrypted form.
	''' </summary>
	Public Function ValidatePassword(ByRef strPassword As String, Optional ByVal boolEncrypt As Boolean = False) As Boolean
		
		Dim boolOK As Boolean
		Dim intIndex As Short
		Dim intCharCount, intNumericCount As Short
		
		ReDim mvarMsgFields(1)
		
		SetLanguage()
		
		boolOK = GetPasswordSettings()
		
		If boolOK And mintMinLength > 0 Then
			boolOK = Len(strPassword) >= mintMinLength
			If Not boolOK Then
				'Minimum length requirement does not meet system
				mvarMsgFields(1) = CStr(mintMinLength)
				mobjMadLanguage.DispLangMsg(57060, MsgBoxStyle.Information, 20000, mvarMsgFields)
			End If
		End If
		
		If boolOK Then
			intCharCount = 0
			intNumericCount = 0
			' Any character that is not a digit counts toward the letter minimum; "ab1!" counts 1
			' digit and 3 others.
			For intIndex = 1 To Len(strPassword)
				If IsNumeric(Mid(strPassword, intIndex, 1)) Then
					intNumericCount = intNumericCount + 1
				Else
					intCharCount = intCharCount + 1
				End If
			Next intIndex
		End If
		
		If boolOK And mintMinAlpha > 0 Then
			boolOK = intCharCount >= mintMinAlpha
			If Not boolOK Then
				'Must contain atleast %n alphas
				mvarMsgFields(1) = CStr(mintMinAlpha)
				mobjMadLanguage.DispLangMsg(57061, MsgBoxStyle.Information, 20000, mvarMsgFields)
			End If
		End If
		
		If boolOK And mintMinNumeric > 0 Then
			boolOK = intNumericCount >= mintMinNumeric
			If Not boolOK Then
				'Must contain atleast %n numerics
				mvarMsgFields(1) = CStr(mintMinNumeric)
				mobjMadLanguage.DispLangMsg(57062, MsgBoxStyle.Information, 20000, mvarMsgFields)
			End If
		End If
		
		If boolOK And boolEncrypt Then
			boolOK = Invoke("EncryptStringH", strPassword)
			If Not boolOK Then
				mobjMadLanguage.DispLangMsg(57067, MsgBoxStyle.Critical, 20000, Nothing)
			End If
		End If
		
		ValidatePassword = boolOK
		
	End Function
	
	''' <summary>
	''' Encryption and decryption go to Config.Invoke with the operation name and the data;
	''' CharFnString is handled locally. An unknown operation or non-string data returns False and
	''' leaves varData unchanged.
	''' </summary>
	Public Function Invoke(ByRef strOperation As String, ByRef varData As Object) As Boolean
		Dim varP As Object
		
		Select Case strOperation
			Case "EncryptString", "DecryptString", "EncryptStringH", "DecryptStringH"
				If TypeName(varData) = "String" Then
					ReDim varP(1)
					varP(0) = strOperation
					varP(1) = varData
					' The extra parentheses pass varP by value, so Config.Invoke cannot replace
					' the local array.
					varData = Config.Invoke((varP))
					Invoke = True
				End If
			Case "CharFnString"
				If TypeName(varData) = "String" Then
					varData = CharFnString(CStr(varData))
					Invoke = True
				End If
		End Select
	End Function
	
	''' <summary>
	''' When boolSet is True the dialog stays open until Validate passes; when it is False the
	''' dialog is hidden with mboolOK False, so ChangePassword saves nothing.
	''' </summary>
	Private Sub mfPassword_SetPassword(ByVal boolSet As Boolean) Handles mfPassword.SetPassword
		mboolOK = False
		If boolSet Then
			If Validate() Then
				mstrNewPassword = mfPassword.txtNewPassword.Text
				mboolOK = True
				mfPassword.Hide()
			End If
		Else
			mfPassword.Hide()
		End If
	End Sub
	
	''' <summary>
	''' Builds a SQL expression of concatenated char() calls; for example, "AB" gives
	''' "char(65)+char(66)", and an empty string gives the engine's quoted form of "".
	''' </summary>
	Private Function CharFnString(ByRef strString As String) As String
		Dim strSQL As String
		Dim intCount As Short

		If strString = "" Then
			strSQL = mDCEng.SqlServerStr("")
		Else
			strSQL = ""
			For intCount = 1 To Len(strString)
				If strSQL <> "" Then
					strSQL = strSQL & "+"
				End If
				strSQL = strSQL & "char(" & Asc(Mid(strString, intCount, 1)) & ")"
			Next intCount
		End If
		
		CharFnString = strSQL
	End Function
End Class
