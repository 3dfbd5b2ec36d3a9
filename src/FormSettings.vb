' Loads and saves settings for one domain, form and user key, stored as XML text in the
' tblModuleOption data column. Set DomainId, FormId and UserNo before calling either method,
' because together they select the row. LoadFromDB clears the current settings, reads the row and
' hands the parsed XML to the inherited ReadXML. PersistToDB builds XML through GetXML and writes
' it with the spSetModuleOptions procedure.
Option Strict On

Imports System.Xml
Imports System.Text
Imports Calrevel.Data

Public Class FormSettings
	Inherits AppSettings

	Private m_strDomainId As String = ""
	Private m_strFormId As String = ""
	Private m_intUserNo As Integer = 0

	Public Property DomainId() As String
		Get
			Return m_strDomainId
		End Get
		Set(ByVal value As String)
               ' The comparison ignores case, and a trailing two-character suffix is removed, so
               ' "SalesV4" or "salesvx" is stored as "Sales" and "Sales" stays as it is.
               If value.ToUpper.EndsWith("V4") Or value.ToUpper.EndsWith("VX") Then
                   m_strDomainId = value.Substring(0, value.Length - 2)
               Else
                   m_strDomainId = value
               End If
           End Set
	End Property

	Public Property FormId() As String
		Get
			Return m_strFormId
		End Get
		Set(ByVal Value As String)
			m_strFormId = Value
		End Set
	End Property

	Public Property UserNo() As Integer
		Get
			Return m_intUserNo
		End Get
		Set(ByVal Value As Integer)
			m_intUserNo = Value
		End Set
	End Property

	Public Function LoadFromDB(ByVal DBEngine As DCEngine) As Boolean
           Dim xmlDoc As New XmlDocument
           Dim sbSql As New StringBuilder
           Dim strData As String = ""
           Dim objList As DCList = Nothing
           Try
               With DBEngine
                   ' Settings are cleared first, so a missing row or empty data leaves them empty
                   ' while still returning True.
                   ClearSettings()
                   With sbSql
                       .Append(" SELECT ModOption_txtData FROM tblModuleOption")
                       .Append(" WHERE ModOption_strAppId = " & DCEngine.SQLServerStr(Me.DomainId))
                       ' The form id is cut to 255 characters here and in PersistToDB, so both
                       ' methods address the same row.
                       .Append(" AND ModOption_strModuleId = " & DCEngine.SQLServerStr(Left(Me.FormId, 255)))
                       .Append(" AND ModOption_intUserNo = " & DCEngine.SQLServerStr(Me.UserNo))
                   End With
                   If Not .GetList(sbSql.ToString, objList) Then
                       Return False
                   End If

                   ' No matching row is not a failure; only a failed query returns False.
                   If Not objList.MoveNext Then
                       Return True
                   End If

                   strData = CStr(objList.FieldValueNoNull("ModOption_txtData", ""))
                   If strData = "" Then
                       Return True
                   End If

                   ' Malformed XML makes LoadXml throw. Nothing catches it, so it reaches the
                   ' caller after Finally has run.
                   xmlDoc.LoadXml(strData)
                   ReadXML(xmlDoc)
               End With
               Return True
           Finally
               ' Finally disposes the list on every exit path, including the early returns.
               If Not objList Is Nothing Then
                   objList.Dispose()
                   objList = Nothing
               End If
           End Try
       End Function

	Public Function PersistToDB(ByVal DBEngine As DCEngine) As Boolean
		Dim bHasSettings As Boolean
           Dim intRetVal As Integer = -1
           Dim xmlDoc As XmlDocument = GetXML(Me, "formsettings", bHasSettings)
           Dim strData As String
           Dim sw As New System.IO.StringWriter
           Dim xmlTW As New System.Xml.XmlTextWriter(sw)
           strData = ""
           ' Data stays empty unless GetXML set bHasSettings. LoadFromDB reads an empty string back as
           ' no settings.
           If bHasSettings Then
               xmlDoc.WriteTo(xmlTW)
               sw.Flush()
               strData = sw.ToString
           End If
           ' Bounds 0 to 3 give the four parameters.
           Dim arrParams(3) As DCProcedureParam
           arrParams(0) = New DCProcedureParam("@AppId", Me.DomainId)
           arrParams(1) = New DCProcedureParam("@ModuleId", Left(Me.FormId, 255))
           arrParams(2) = New DCProcedureParam("@UserNo", Me.UserNo)
           arrParams(3) = New DCProcedureParam("@Data", strData)
           ' The save fails either when ExecSP fails or when the procedure returns anything other
           ' than 0.
           If Not DBEngine.ExecSP("spSetModuleOptions", arrParams, intRetVal) Then
               Return False
           End If
           If intRetVal <> 0 Then
               Return False
           End If
           Return True
       End Function

   End Class
