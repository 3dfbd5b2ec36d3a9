Imports System.Runtime.InteropServices
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

<ProgId("clsCalrevelPwd_NET.clsCalrevelPwd")> _
Public Class CalrevelPwd

    ''' <summary>
    ''' The clock used for hours. The constructor picks it from the user locale, and the TimeFormat
    ''' property can override it.
    ''' </summary>
    Friend Enum enTimeFormat
        tf12hour
        tf24hour
    End Enum

    ''' <summary>
    ''' Overrides the clock found in the constructor. The value decides both the time format in
    ''' SetDateFormat and whether GenerateA folds afternoon hours.
    ''' </summary>
    Friend WriteOnly Property TimeFormat() As enTimeFormat
        Set(ByVal Value As enTimeFormat)
            mtfUser = Value
        End Set
    End Property

    ''' <summary>
    ''' The members follow the order of the locale's LOCALE_IDATE digit (0, 1, 2), because GenerateA
    ''' converts that digit straight into this enum.
    ''' </summary>
    Private Enum enShortDateOrder
        sdoMDY
        sdoDMY
        sdoYMD
    End Enum

    Private Declare Function GetUserDefaultLCID Lib "kernel32" () As Integer
    Private Declare Function GetLocaleInfo Lib "kernel32" Alias "GetLocaleInfoA" (ByVal Locale As Integer, ByVal LCType As Integer, ByVal lpLCData As String, ByVal cchData As Integer) As Integer

    Private Const LOCALE_STIME As Short = &H1E
    Private Const LOCALE_STIMEFORMAT As Short = &H1003
    'The format string for the time, which includes references to the LCTYPE
    'enumeration constants above, and separator constants from this table.
    Private Const LOCALE_ITIME As Short = &H23
    'The time format, either 0 for 12-hour time, or 1 for 24-hour time.
    Private Const LOCALE_IDATE As Short = &H21
    ''' <summary>
    ''' First day-name constant. GenerateA adds a Monday-based weekday offset to it, so Monday reads
    ''' 42 and Sunday reads 48.
    ''' </summary>
    Private Const LOCALE_SDAYNAME1 As Short = 42

    Private Const LANG_ENGLISH As Short = 9
    'SubLanguage Id for English
    Private Const SUBLANG_NEUTRAL As Short = 0

    ''' <summary>
    ''' The only algorithm code Generate handles, and the value the constructor starts with.
    ''' </summary>
    Private Const DEFAULT_ALGORITHM As String = "A"

    Private mtfUser As enTimeFormat
    ''' <summary>
    ''' The PIN and password from the last successful Generate. Every Generate call first resets
    ''' them to 0 and empty.
    ''' </summary>
    Private mlngPIN As Integer
    Private mstrPassword As String
    ''' <summary>
    ''' The moment the codes are built from. Set it through DateTime before calling Generate.
    ''' </summary>
    Private mdtDateTime As Date
    Private mstrAlgorithm As String

    Public Sub New()
        Dim intUserTimeFormat As Integer
        Dim lngRet As Integer
        Dim lngBufferLen As Integer
        Dim strBuffer As String

        intUserTimeFormat = 0

        ' If anything here throws, the empty Catch skips the defaults below, so mstrAlgorithm
        ' stays Nothing and Generate returns False until Algorithm is set.
        Try
            lngBufferLen = 10
            strBuffer = New String(" ", lngBufferLen)
            lngRet = GetLocaleInfo(GetUserDefaultLCID, LOCALE_ITIME, strBuffer, lngBufferLen)

            If lngRet > 0 Then
                ' GetLocaleInfo fills the padded buffer and ends the value with a null. Val reads
                ' only the leading digits, so the 0 or 1 is picked out.
                intUserTimeFormat = Val(Microsoft.VisualBasic.Left(strBuffer, lngBufferLen - 1))

                Select Case intUserTimeFormat
                    Case 0
                        mtfUser = enTimeFormat.tf12hour
                    Case Else
                        mtfUser = enTimeFormat.tf24hour
                End Select

            Else
                'Unsuccessful:  assume default
                mtfUser = enTimeFormat.tf24hour
            End If

            mlngPIN = 0
            mstrPassword = ""
            mdtDateTime = Date.FromOADate(0)
            mstrAlgorithm = DEFAULT_ALGORITHM
        Catch ex As Exception
        End Try
    End Sub

    Public WriteOnly Property Algorithm() As String
        Set(ByVal Value As String)
            mstrAlgorithm = Value
        End Set
    End Property

    Public WriteOnly Property [DateTime]() As Date
        Set(ByVal Value As Date)
            mdtDateTime = Value
        End Set
    End Property

    Friend ReadOnly Property PIN() As Integer
        Get
            Return mlngPIN
        End Get
    End Property

    Friend ReadOnly Property Password() As String
        Get
            Return mstrPassword
        End Get
    End Property

    ''' <summary>
    ''' Joins the named Short Date format with Medium Time for a 12-hour user or Short Time
    ''' otherwise. It follows mtfUser rather than reading the locale again, so a TimeFormat override
    ''' applies.
    ''' </summary>
    Public Function SetDateFormat(ByVal dtDateTime As Date) As String
        Dim strTime As String
        Dim strDate As String

        Select Case mtfUser
            Case enTimeFormat.tf12hour
                strTime = "Medium Time"
            Case Else
                strTime = "Short Time"
        End Select

        strDate = VB6.Format(dtDateTime, "Short Date") & " " & VB6.Format(dtDateTime, strTime)

        SetDateFormat = strDate
        Exit Function
    End Function

    ''' <summary>
    ''' Puts the sublanguage above the primary language, ten bits up. For example, English (9) with
    ''' neutral (0) gives 0 * 1024 Or 9 = 9.
    ''' </summary>
    Private Function MAKELANGID(ByVal p As Short, ByVal s As Short) As Integer
        ' original API method:
        '  MakeLangID(p as integer, s as integer) as integer
        '  as Integer = ((s) * &H400 Or (p))
        MAKELANGID = s * 1024.0 Or p
    End Function

    ''' <summary>
    ''' Passes the language id through unchanged as a locale id, since And with a mask of all set
    ''' bits keeps every bit.
    ''' </summary>
    Private Function MAKELCID(ByVal lgid As Integer) As Short
        ' API method is def
        '   MakeLCID(lgid as integer) as integer
        '   as integer = lgid
        MAKELCID = lgid And &HFFFFFFFF
    End Function

    REM *****************************************************************************
    REM * Purpose      : This function decides which algorithm to use to generate
    REM *              : the alphanumeric password for the user. If stragg is null
    REM *              : then the default algorithm will be used. When calling this
    REM *              : method, the users alphanumeric choice should first be
    REM *              : validated to ensure an algorithm with its code exists.
    REM *****************************************************************************
    Public Function Generate() As Boolean
        ' Any runtime error jumps to RaiseError and returns False, with the PIN and password
        ' already cleared below.
        On Error GoTo RaiseError

        Dim lngPIN As Integer
        Dim strPassword As String

        Generate = False

        lngPIN = 0
        strPassword = ""
        mlngPIN = 0
        mstrPassword = ""

        ' Only DEFAULT_ALGORITHM is handled. Any other code, including Nothing, leaves the result
        ' False and the stored codes empty.
        Select Case mstrAlgorithm
            Case DEFAULT_ALGORITHM
                ' The stored PIN and password are written only inside this branch, so they change
                ' only when GenerateA succeeds.
                If GenerateA(lngPIN, strPassword) Then
                    mlngPIN = lngPIN
                    mstrPassword = strPassword
                    Generate = True
                End If
        End Select

RaiseError:
        Exit Function
    End Function

    ''' <summary>
    ''' Builds four digits from minute, hour, day and month, then two letters from the weekday name.
    ''' Example: 14:47 on day 25 of month 3, with a 12-hour clock and a month-day-year locale. Hour
    ''' 14 becomes 2, and minute 47 reduces to 11 then 2, giving "22". Day and month add "53", so
    ''' the PIN is 2253. On a Tuesday the password is "2253et".
    ''' </summary>
    Private Function GenerateA(ByRef lngPIN As Integer, ByRef strPassword As String) As Boolean

        On Error GoTo RaiseError

        Dim lngRet As Integer
        Dim lngBufferLen As Integer
        Dim strBuffer As String
        Dim sdo As enShortDateOrder

        Dim lngLangID As Integer
        Dim sMonth As Short
        Dim sDay As Short
        Dim sHour As Short
        Dim sMinute As Short
        Dim sSign As Short
        Dim Nstemp As String
        '*********************************************************************
        lngPIN = 0
        strPassword = ""


        GenerateA = False
        sMonth = Month(mdtDateTime)
        sDay = DateAndTime.Day(mdtDateTime)
        sHour = Hour(mdtDateTime)
        sMinute = Minute(mdtDateTime)

        '****************************************************************
        If (mtfUser = enTimeFormat.tf12hour And sHour > 12) Then
            sHour = sHour - 12
        End If
        '****************************************************************
        'CALCULATE (SM)
        While sMinute >= 10
            Nstemp = sMinute
            sMinute = CShort(Microsoft.VisualBasic.Left(Nstemp, 1)) + CShort(Microsoft.VisualBasic.Right(Nstemp, 1))
        End While
        ' Takes the last digit of the reduced minute, then the last digit of the hour, so hours 12
        ' and 22 both give 2.
        strPassword = Microsoft.VisualBasic.Right(sMinute, 1) & Microsoft.VisualBasic.Right(sHour, 1)
        '*******************************************************************
        lngBufferLen = 64
        strBuffer = New String(" ", lngBufferLen)
        ' If this locale call fails, the method returns False, and Generate discards the two
        ' digits already built.
        lngRet = GetLocaleInfo(GetUserDefaultLCID, LOCALE_IDATE, strBuffer, lngBufferLen)
        If lngRet > 0 Then
            ' Subtracting one from the returned length drops the terminating null it counts.
            sdo = CInt(Microsoft.VisualBasic.Left(strBuffer, lngRet - 1))

            Select Case sdo
                Case enShortDateOrder.sdoDMY
                    ' For the DMY order the month digit comes first; every other order puts the
                    ' day digit first.
                    strPassword = strPassword & Microsoft.VisualBasic.Right(sMonth, 1) & Microsoft.VisualBasic.Right(sDay, 1)
                Case Else
                    strPassword = strPassword & Microsoft.VisualBasic.Right(sDay, 1) & Microsoft.VisualBasic.Right(sMonth, 1)
            End Select

            lngLangID = MAKELANGID(LANG_ENGLISH, SUBLANG_NEUTRAL)
            ' Reads the day name from the English locale rather than the user's, so the letters do
            ' not depend on the user's language. Counting weekdays from Monday makes Monday select
            ' LOCALE_SDAYNAME1.
            lngRet = GetLocaleInfo(MAKELCID(lngLangID), LOCALE_SDAYNAME1 + Weekday(mdtDateTime, FirstDayOfWeek.Monday) - 1, strBuffer, lngBufferLen)
            If lngRet > 0 Then
                ' The PIN is the four digits read as a number, so a leading zero is lost. For
                ' example, "0253" becomes 253.
                lngPIN = strPassword
                ' Appends the third letter, then the first letter, of the day name in lower case.
                ' For example, Tuesday gives "et".
                strPassword = strPassword & LCase(Microsoft.VisualBasic.Mid(strBuffer, 3, 1) & Microsoft.VisualBasic.Mid(strBuffer, 1, 1))
                GenerateA = True

            End If
        End If

RaiseError:
        Exit Function
    End Function

    ''' <summary>
    ''' Compares against the PIN from the last successful Generate. Before one succeeds, the stored
    ''' PIN is 0.
    ''' </summary>
    Public Function ValidatePIN(ByVal lngPIN As Integer) As Boolean
        ValidatePIN = (lngPIN = mlngPIN)
        Exit Function
    End Function

    ''' <summary>
    ''' Compares against the password from the last successful Generate. Before one succeeds, the
    ''' stored password is empty.
    ''' </summary>
    Public Function ValidatePassword(ByVal strPassword As String) As Boolean
        ValidatePassword = (strPassword = mstrPassword)
        Exit Function
    End Function

End Class
