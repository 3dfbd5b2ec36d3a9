''' <summary>
''' Holds settings that a typed business object collection shares with its items: the table and key
''' definition, key creation mode, padding, delimiter and field-check flags, cached column metadata
''' and the audit identity. Defaults are an empty table name, no key fields, AUTOCREATESTANDARD,
''' padding on, an empty delimiter and ErrorIfFieldNotExist False. ColumnInfo together with
''' ColumnInfoCurrentTable acts as a cache keyed by table name, and ColumnInfoCurrentTable stays
''' empty until metadata has been loaded. SetPrimaryKeyFields clears and refills the existing key
''' list instead of assigning a new one.
''' </summary>
Friend Class BusinessObjectConfig
    Public Property TableName() As String = String.Empty
    Public Property ColumnInfo() As New Generic.Dictionary(Of String, BusinessObject.ColumnInfo)
    Public Property ColumnInfoCurrentTable() As String = String.Empty
    Public Property PrimaryKeyFields() As New Generic.List(Of String)
    Public Property PKCreateMode() As BusinessObject.PrimaryKeyCreateMode = BusinessObject.PrimaryKeyCreateMode.AUTOCREATESTANDARD
    Public Property PKPadding() As Boolean = True
    Public Property OverrideDelimiterChar() As String = ""
    Public Property ErrorIfFieldNotExist() As Boolean
    Public Property TableDCList() As Data.DCList = Nothing
    Public Property AuditProgramDLLname() As String
    Public Property AuditProgramNameInUserLang() As String
    Public Property AuditUserId() As String
    Public Property AuditWorkstn() As String

    Public Sub ClearPrimaryKeyFields()
        Me.PrimaryKeyFields.Clear()
    End Sub
    Public Sub AddPrimaryKeyField(ByVal strPK As String)
        Me.PrimaryKeyFields.Add(strPK)
    End Sub

    Public Sub SetPrimaryKeyFields(ByVal primaryKeyFields() As String)
        Me.ClearPrimaryKeyFields()
        For Each strPK As String In primaryKeyFields
            AddPrimaryKeyField(strPK)
        Next
    End Sub

    Public Sub SetAuditConfig(ByVal programNameInUserLang As String, ByVal programDDLName As String,
                              ByVal userId As String, ByVal workstation As String)
        Me.AuditProgramNameInUserLang = programNameInUserLang
        Me.AuditProgramDLLname = programDDLName
        Me.AuditUserId = userId
        Me.AuditWorkstn = workstation
    End Sub

End Class
