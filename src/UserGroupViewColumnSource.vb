' Reads per-form column restriction settings for user groups from the database and turns them into
' lists of column names. There are two parallel families: one keys columns by the cabinet's view
' id in tblViewColumn and tblUserGroupViewColumn, and the "HeadOffice" one keys them by cabinet
' name in tblUserGroupRestrictedColumn, where rows with a NULL group code act as the defaults.
' Public wrappers pass either a group code or a user ID to a private worker. The worker collects
' the group's visible columns and, when hidden ones are asked for, subtracts them from the default
' list of the same family. Every method is shared and keeps no state between calls.
Imports System.Text
Imports Calrevel.Data

Public Class UserGroupViewColumnSource


    ''' <summary>
    ''' Each value placed into the query text below goes through this helper, which defers to
    ''' DCEngine.SQLServerStr for formatting.
    ''' </summary>
    Public Shared Function SQLStr(ByVal Value As Object) As String
        Return DCEngine.SQLServerStr(Value)
    End Function

    ''' <summary>
    ''' The cabinet name picks which restriction column of tblUser_Group is read; for example
    ''' "Reorder Report" reads UserG_strRestrictedReorderView.
    ''' </summary>
    Public Shared Function GetIsRestrictedFieldForFormFromUserID(ByVal cabinetName As String, ByVal dbEngine As DCEngine, ByVal userID As String) As Boolean

        GetIsRestrictedFieldForFormFromUserID = False

        Dim strRestrictedField As String
        Dim sqlStr1 As New StringBuilder
        sqlStr1.Append("SELECT ")
        Select Case cabinetName
            Case "Stocktake Entry"
                sqlStr1.Append(" UserG_strRestrictedStocktakeView ")
            Case "Reorder Report"
                sqlStr1.Append(" UserG_strRestrictedReorderView ")
            Case "Client Order"
                sqlStr1.Append(" UserG_strRestrictedClientOrder ")
        End Select
        ' The user's group code is looked up by a subquery on tblUser, so one round trip returns
        ' the flag.
        sqlStr1.AppendFormat(" FROM tblUser_Group WHERE UserG_strCode = ( SELECT UserG_strCode FROM tblUser WHERE User_intUserNo = {0} ) ", SQLStr(userID))
        ' The "" default means a missing user, a missing group or a NULL column all yield "",
        ' which makes the result False.
        strRestrictedField = CStr(dbEngine.GetValueNoNull(sqlStr1.ToString(), ""))
        ' The match is exact and case-sensitive, so "y" or "Yes" counts as not restricted.
        GetIsRestrictedFieldForFormFromUserID = ("Y").Equals(strRestrictedField)
        Return GetIsRestrictedFieldForFormFromUserID

    End Function


    ''' <summary>
    ''' Builds the default column list for a cabinet from tblViewColumn in nPosition order, leaving
    ''' out rows whose cRequired is 1. Every entry gets IsRestricted True, while IsVisible keeps its
    ''' default of False.
    ''' </summary>
    Public Shared Function GetDefaultRestrictedFields(ByVal cabinetName As String, ByVal dbEngine As DCEngine, ByVal langSection As LangSupport) As List(Of UserGroupViewColumnInfo)

        Dim fieldList As New List(Of UserGroupViewColumnInfo)
        Dim fieldRs As DCList = Nothing
        Dim sqlStr1 As New StringBuilder

        sqlStr1.Append(" SELECT vcFieldName,  nPosition, cVisible, nDescription_LCode FROM tblViewColumn AS VC ")
        sqlStr1.AppendFormat(" WHERE VC.cRequired <> 1 AND VC.nViewId = ( SELECT CV.nViewId FROM tblCabinetView AS CV WHERE CV.vcCabinetName = {0} ) ORDER BY nPosition ", SQLStr(cabinetName))

        ' When GetList reports failure, the caller gets an empty list, not Nothing.
        If dbEngine.GetList(sqlStr1.ToString, fieldRs) Then
            While fieldRs.MoveNext


                Dim fieldName As String = CStr(fieldRs.FieldValue("vcFieldName"))
                Dim temp As Integer = -1
                ' A row is kept only if its language code parses as an integer and its field name
                ' is non-empty; for example a code of "12" gives LangCode 12, while a non-numeric
                ' code drops the row.
                If Integer.TryParse(CStr(fieldRs.FieldValue("nDescription_LCode")), temp) AndAlso Not String.IsNullOrEmpty(fieldName) Then
                    Dim langString As String = ""
                    ' The hidden-column path passes Nothing here, which leaves LangString as "".
                    If langSection IsNot Nothing Then
                        langString = langSection.GetLangSectionText("tblViewColumn", temp)
                    End If

                    fieldList.Add(New UserGroupViewColumnInfo With {.FieldName = fieldName, .FormName = cabinetName, .IsRestricted = True, .LangString = langString, .LangCode = temp})
                End If
            End While

        End If

        Return fieldList


    End Function


    ''' <summary>
    ''' Has the same shape and filtering as GetDefaultRestrictedFields. Here the defaults are the
    ''' tblUserGroupRestrictedColumn rows for this cabinet name whose UserG_strCode is NULL, ordered
    ''' by RestrictedCol_intPosition.
    ''' </summary>
    Public Shared Function GetDefaultRestrictedFieldsHeadOffice(ByVal cabinetName As String, ByVal dbEngine As DCEngine, ByVal langSection As LangSupport) As List(Of UserGroupViewColumnInfo)

        Dim fieldList As New List(Of UserGroupViewColumnInfo)
        Dim fieldRs As DCList = Nothing
        Dim sqlStr1 As New StringBuilder

        sqlStr1.Append(" SELECT RestrictedCol_strColumnName,  RestrictedCol_intPosition, RestrictedCol_strVisible, RestrictedCol_intLangCode FROM tblUserGroupRestrictedColumn AS RC ")
        sqlStr1.AppendFormat(" WHERE RestrictedCol_strCabinetName = {0} AND UserG_strCode IS NULL  ORDER BY RestrictedCol_intPosition ", SQLStr(cabinetName))

        If dbEngine.GetList(sqlStr1.ToString, fieldRs) Then
            While fieldRs.MoveNext


                Dim fieldName As String = CStr(fieldRs.FieldValue("RestrictedCol_strColumnName"))
                Dim temp As Integer = -1
                If Integer.TryParse(CStr(fieldRs.FieldValue("RestrictedCol_intLangCode")), temp) AndAlso Not String.IsNullOrEmpty(fieldName) Then
                    Dim langString As String = ""
                    If langSection IsNot Nothing Then
                        ' Head-office entries still take their text from the "tblViewColumn"
                        ' language section.
                        langString = langSection.GetLangSectionText("tblViewColumn", temp)
                    End If

                    fieldList.Add(New UserGroupViewColumnInfo With {.FieldName = fieldName, .FormName = cabinetName, .IsRestricted = True, .LangString = langString, .LangCode = temp})
                End If
            End While

        End If

        Return fieldList


    End Function

    ''' <summary>
    ''' Looks up the visible columns by group code, passing Nothing for the user ID.
    ''' </summary>
    Public Shared Function GetSelectedRestrictedFieldCodesFromUserGroupCode(ByVal form As String, ByVal dBEngine As DCEngine, ByVal strUserGroupCode As String) As List(Of String)

        Return GetSelectedUserGroupRestrictedFieldCodes(form, dBEngine, Nothing, strUserGroupCode)

    End Function

    ''' <summary>
    ''' Looks up the visible columns through the user's group, passing Nothing for the group code.
    ''' </summary>
    Public Shared Function GetSelectedRestrictedFieldCodesFromUserID(ByVal form As String, ByVal dbEngine As DCEngine, ByVal userID As String) As List(Of String)

        Return GetSelectedUserGroupRestrictedFieldCodes(form, dbEngine, userID, Nothing)

    End Function

    ''' <summary>
    ''' With visibleColumnsOnly False, returns the default columns that the user's group does not
    ''' mark visible.
    ''' </summary>
    Public Shared Function GetHiddenRestrictedFieldCodesFromUserID(ByVal form As String, ByVal dbEngine As DCEngine, ByVal userID As String) As List(Of String)

        Return GetSelectedUserGroupRestrictedFieldCodes(form, dbEngine, userID, Nothing, False)

    End Function

    ''' <summary>
    ''' When both a group code and a user ID are given, the group code wins because its branch is
    ''' tested first.
    ''' </summary>
    Private Shared Function GetSelectedUserGroupRestrictedFieldCodes(ByVal form As String, ByVal dbEngine As DCEngine, ByVal userID As String, ByVal strUserGroupCode As String, Optional ByVal visibleColumnsOnly As Boolean = True) As List(Of String)

        GetSelectedUserGroupRestrictedFieldCodes = New List(Of String)

        ' When both keys are Nothing, an empty list is returned and no query runs.
        If strUserGroupCode Is Nothing AndAlso userID Is Nothing Then
            Return GetSelectedUserGroupRestrictedFieldCodes
        End If

        Dim visibleField As New List(Of String)
        Dim selectedUserGroupRestrictedFieldRs As DCList
        Dim sqlStr2 As New StringBuilder
        sqlStr2.Append(" SELECT FR.Field_strName, FR.Field_strVisible ")
        If Not String.IsNullOrEmpty(strUserGroupCode) Then
            sqlStr2.AppendFormat(" FROM tblUserGroupViewColumn AS FR WHERE FR.nViewId = ( SELECT CV.nViewId FROM tblCabinetView AS CV WHERE CV.vcCabinetName = {0} ) AND FR.UserG_strCode = {1} ", SQLStr(form), SQLStr(strUserGroupCode))
        ElseIf Not String.IsNullOrEmpty(userID) Then
            ' The group is resolved from tblUser by user number, as in
            ' GetIsRestrictedFieldForFormFromUserID.
            sqlStr2.AppendFormat(" FROM tblUserGroupViewColumn AS FR WHERE FR.nViewId = ( SELECT CV.nViewId FROM tblCabinetView AS CV WHERE CV.vcCabinetName = {0} ) AND FR.UserG_strCode = ( SELECT UserG_strCode FROM tblUser WHERE User_intUserNo = {1} ) ", SQLStr(form), SQLStr(userID))
        End If
        selectedUserGroupRestrictedFieldRs = Nothing
        If dbEngine.GetList(sqlStr2.ToString, selectedUserGroupRestrictedFieldRs) Then
            While selectedUserGroupRestrictedFieldRs.MoveNext
                Dim fieldName As String = CStr(selectedUserGroupRestrictedFieldRs.FieldValueNoNull("Field_strName", ""))

                ' Only an exact "Y" marks a column visible; NULL becomes "" and any other value is
                ' treated as not visible.
                Dim isVisible As Boolean = selectedUserGroupRestrictedFieldRs.FieldValueNoNull("Field_strVisible", "").Equals("Y")
                If isVisible AndAlso Not String.IsNullOrEmpty(fieldName) Then
                    visibleField.Add(fieldName)
                End If
            End While
        End If

        ' Example: defaults A, B and C with group rows A="Y" and B="N" give [A] in visible mode
        ' and [B, C] in hidden mode. A default column with no group row at all also counts as
        ' hidden.
        If visibleColumnsOnly Then
            GetSelectedUserGroupRestrictedFieldCodes = visibleField
        Else
            ' return hidden row
            Dim defaultColumns As List(Of UserGroupViewColumnInfo) = GetDefaultRestrictedFields(form, dbEngine, Nothing)
            ' Only FieldName is used from these defaults, so the hidden list keeps their nPosition
            ' order.
            For Each column As UserGroupViewColumnInfo In defaultColumns
                ' List.Contains compares with case-sensitive string equality, so names must match
                ' the group rows exactly.
                If Not visibleField.Contains(column.FieldName) Then
                    GetSelectedUserGroupRestrictedFieldCodes.Add(column.FieldName)
                End If
            Next
        End If

    End Function


    ''' <summary>
    ''' This is the head-office counterpart of GetSelectedRestrictedFieldCodesFromUserGroupCode and
    ''' is keyed by group code.
    ''' </summary>
    Public Shared Function GetSelectedRestrictedFieldCodesFromUserGroupCodeHeadOffice(ByVal form As String, ByVal dBEngine As DCEngine, ByVal strUserGroupCode As String) As List(Of String)

        Return GetSelectedUserGroupRestrictedFieldCodesHeadOffice(form, dBEngine, Nothing, strUserGroupCode)

    End Function

    ''' <summary>
    ''' This is the head-office counterpart of GetSelectedRestrictedFieldCodesFromUserID and is
    ''' keyed by user ID.
    ''' </summary>
    Public Shared Function GetSelectedRestrictedFieldCodesFromUserIDHeadOffice(ByVal form As String, ByVal dbEngine As DCEngine, ByVal userID As String) As List(Of String)

        Return GetSelectedUserGroupRestrictedFieldCodesHeadOffice(form, dbEngine, userID, Nothing)

    End Function

    ''' <summary>
    ''' Returns the head-office default columns that the user's group does not show.
    ''' </summary>
    Public Shared Function GetHiddenRestrictedFieldCodesFromUserIDHeadOffice(ByVal form As String, ByVal dbEngine As DCEngine, ByVal userID As String) As List(Of String)

        Return GetSelectedUserGroupRestrictedFieldCodesHeadOffice(form, dbEngine, userID, Nothing, False)

    End Function

    ''' <summary>
    ''' Follows the same steps as GetSelectedUserGroupRestrictedFieldCodes, but matches on
    ''' RestrictedCol_strCabinetName directly instead of going through tblCabinetView. The
    ''' group-code branch still takes precedence over the user ID.
    ''' </summary>
    Private Shared Function GetSelectedUserGroupRestrictedFieldCodesHeadOffice(ByVal form As String, ByVal dbEngine As DCEngine, ByVal userID As String, ByVal strUserGroupCode As String, Optional ByVal visibleColumnsOnly As Boolean = True) As List(Of String)

        GetSelectedUserGroupRestrictedFieldCodesHeadOffice = New List(Of String)

        ' With no group code and no user ID, nothing is queried and an empty list comes back.
        If strUserGroupCode Is Nothing AndAlso userID Is Nothing Then
            Return GetSelectedUserGroupRestrictedFieldCodesHeadOffice
        End If

        Dim visibleField As New List(Of String)
        Dim selectedUserGroupRestrictedFieldRs As DCList
        Dim sqlStr2 As New StringBuilder
        sqlStr2.Append(" SELECT RC.RestrictedCol_strColumnName, RC.RestrictedCol_strVisible ")
        If Not String.IsNullOrEmpty(strUserGroupCode) Then
            sqlStr2.AppendFormat(" FROM tblUserGroupRestrictedColumn AS RC WHERE RestrictedCol_strCabinetName= {0}  AND RC.UserG_strCode = {1} ", SQLStr(form), SQLStr(strUserGroupCode))
        ElseIf Not String.IsNullOrEmpty(userID) Then
            ' Rows with a NULL UserG_strCode can never equal the subquery result, so the defaults
            ' are not counted as this group's settings.
            sqlStr2.AppendFormat(" FROM tblUserGroupRestrictedColumn AS RC WHERE RestrictedCol_strCabinetName= {0}  AND RC.UserG_strCode = ( SELECT UserG_strCode FROM tblUser WHERE User_intUserNo = {1} ) ", SQLStr(form), SQLStr(userID))
        End If
        selectedUserGroupRestrictedFieldRs = Nothing
        If dbEngine.GetList(sqlStr2.ToString, selectedUserGroupRestrictedFieldRs) Then
            While selectedUserGroupRestrictedFieldRs.MoveNext
                Dim fieldName As String = CStr(selectedUserGroupRestrictedFieldRs.FieldValueNoNull("RestrictedCol_strColumnName", ""))

                ' As in the other family, only an exact "Y" makes a column visible.
                Dim isVisible As Boolean = selectedUserGroupRestrictedFieldRs.FieldValueNoNull("RestrictedCol_strVisible", "").Equals("Y")
                If isVisible AndAlso Not String.IsNullOrEmpty(fieldName) Then
                    visibleField.Add(fieldName)
                End If
            End While
        End If

        ' Visible mode returns the collected list itself, while hidden mode fills the list created
        ' at the top of the method.
        If visibleColumnsOnly Then
            GetSelectedUserGroupRestrictedFieldCodesHeadOffice = visibleField
        Else
            ' return hidden row
            Dim defaultColumns As List(Of UserGroupViewColumnInfo) = GetDefaultRestrictedFieldsHeadOffice(form, dbEngine, Nothing)
            ' The hidden list is measured against the head-office defaults from
            ' GetDefaultRestrictedFieldsHeadOffice, so it is the default columns minus this group's
            ' visible ones.
            For Each column As UserGroupViewColumnInfo In defaultColumns
                If Not visibleField.Contains(column.FieldName) Then
                    GetSelectedUserGroupRestrictedFieldCodesHeadOffice.Add(column.FieldName)
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Holds one column entry for a form. The builders in this class set every property except
    ''' IsVisible, which stays False.
    ''' </summary>
    Public Class UserGroupViewColumnInfo
        Public Property FieldName As String
        Public Property FormName As String
        Public Property LangCode As Integer
        Public Property LangString As String
        Public Property IsRestricted As Boolean
        Public Property IsVisible As Boolean
    End Class

End Class
