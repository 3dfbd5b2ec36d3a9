Option Explicit On

Imports System.Text

''' <summary>
''' To be used by high level classes to start work on a specific table
''' </summary>
''' <remarks></remarks>
Public Class DataPack
    Private m_objBusiness As BusinessObject
    Private mAuditor As Auditor

    ''' <summary>
    ''' Get the internal BusinessObject
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BusinessObject() As BusinessObject
        Get
            Return m_objBusiness
        End Get
    End Property

    ''' <summary>
    ''' Determine whether to error if non existant field specified in Pr()
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ErrorIfFieldNotExist() As Boolean
        Get
            Return m_objBusiness.ErrorIfFieldNotExist
        End Get
        Set(ByVal Value As Boolean)
            m_objBusiness.ErrorIfFieldNotExist = Value
        End Set
    End Property

    Public Property DBEngine() As Calrevel.Data.DCEngine
        Get
            Return m_objBusiness.DBEngine
        End Get
        Set(ByVal Value As Calrevel.Data.DCEngine)
            m_objBusiness.DBEngine = Value
        End Set
    End Property

    Public Shared ReadOnly Property DelimiterChar() As String
        Get
            Return Calrevel.Common.BusinessObject.DelimiterChar
        End Get
    End Property

    Public ReadOnly Property TableColumnInfo() As Dictionary(Of String, BusinessObject.ColumnInfo)
        Get
            Return m_objBusiness.TableColumnInfo
        End Get
    End Property

    ''' <summary>
    ''' Set the table name.
    ''' To be called by high level object
    ''' </summary>
    ''' <param name="strTableName"></param>
    ''' <remarks></remarks>
    Public Sub SetTable(ByVal strTableName As String)
        m_objBusiness.SetTableName(strTableName)
    End Sub

    ''' <summary>
    ''' Set the primary key - can have more than once call
    ''' </summary>
    ''' <param name="strPK">the field name to set as a primary key</param>
    ''' <remarks></remarks>
    Public Sub SetPrimaryKey(ByVal strPK As String)
        m_objBusiness.AddPrimaryKeyField(strPK)
    End Sub

    ''' <summary>
    ''' Clear the primary key fields
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearPrimaryKeys()
        m_objBusiness.ClearPrimaryKeyFields()
    End Sub

    Private mstrAuditProgramNameInUserLang As String
    Private mstrAuditProgramDLLname As String
    Private mstrAuditUserId As String
    Private mstrAuditWorkstn As String
    Private mstrAppID As String = ""
    Private m_strOverrideDelimiterChar As String = ""

    Public Sub New()
        m_objBusiness = New BusinessObject()
    End Sub

    ''' <summary>
    ''' Delegates the setting of audit info to BusinessObject
    ''' </summary>
    ''' <param name="programNameInUserLang"></param>
    ''' <param name="programDllName"></param>
    ''' <param name="userId"></param>
    ''' <param name="workstation"></param>
    ''' <remarks></remarks>
    Public Sub SetAuditEnvironment(ByVal programNameInUserLang As String, _
               ByVal programDllName As String, _
               ByVal userId As String, _
               ByVal workstation As String)
        m_objBusiness.SetAuditEnvironment(programNameInUserLang, programDllName, userId, workstation)
    End Sub

    Public Enum SaveMode
        UPDATE = 0
        INSERT = 1
        DELETE = 2
        AUTODETECT = 3
    End Enum

    ''' <summary>
    ''' Override the class DelimiterChar when loading a single record as BusinessObject.
    ''' Needed to override the single-character BusinessObject.DelimiterChar which always add this
    ''' delimiter into the key field's actual data, something which is NOT ALLOWED.
    ''' A typical example is when the primary key is numeric and a space character is used to populate
    ''' the key column, with the delimiter also the space character because we do not want to specify
    ''' multiple columns in the key column. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' Always call this overload before calling 'load', and that you reset to "" when finished.
    ''' </remarks>
    Public Property OverrideDelimiterChar() As String
        Get
            Return m_strOverrideDelimiterChar
        End Get
        Set(ByVal Value As String)
            m_strOverrideDelimiterChar = Value
        End Set
    End Property

    ''' <summary>
    ''' An empty or Nothing override falls back to the shared BusinessObject delimiter.
    ''' </summary>
    Private Function GetFieldDelimiter() As String
        If String.IsNullOrEmpty(m_strOverrideDelimiterChar) Then
            Return DelimiterChar
        Else
            Return m_strOverrideDelimiterChar
        End If
    End Function

    ''' <summary>
    ''' Get business object using the SetTable, SetPrimaryKey
    ''' methods preset for primary key. Key values delimited by the class
    ''' delmiter. Works with single column key or concatenated key (with delimiter).
    ''' </summary>
    ''' <param name="PKCode">Delimited list or a single value (for a single primary key field)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBusinessObject(ByVal PKCode As String) As BusinessObject
        Dim lstPKValues As New List(Of String)
        If PKCode IsNot Nothing Then
            ' Splits on the delimiter, left to right. With a delimiter of "|", "A|B|C" gives
            ' A, B, C. "A|" gives A and an empty value. A value with no delimiter gives a
            ' single item.
            While (PKCode.Contains(Me.GetFieldDelimiter))
                lstPKValues.Add(Left(PKCode, InStr(PKCode, Me.GetFieldDelimiter) - 1))
                PKCode = Mid(PKCode, InStr(PKCode, Me.GetFieldDelimiter) + Len(Me.GetFieldDelimiter))
            End While
            lstPKValues.Add(PKCode)
        End If
        Return GetBusinessObject(lstPKValues)
    End Function

    ''' <summary>
    ''' Get business object using the SetTable, SetPrimaryKey
    ''' methods preset for primary key(s). 
    ''' </summary>
    ''' <param name="PKCodeList">The values of the preset primary key(s) to find. List should have the same amount of items as there are preset primary key(s).</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' BusinessObject assumes that the PK delimiter character ALWAYS stays as the class DelimiterChar property.
    ''' Therefore if records are keyed with other PK delimiter strings in the table, override the class
    ''' DelimiterChar property as assigned.
    ''' </remarks>
    Public Function GetBusinessObject(ByVal PKCodeList As List(Of String)) As BusinessObject
        If m_objBusiness.TableName = "" Then
            ' Table name is empty
            Return Nothing
        End If

        ' The values are matched to the key fields by position. Two key fields need exactly
        ' two values, in the order they were added with SetPrimaryKey.
        If (m_objBusiness.PrimaryKeyFields.Count <> PKCodeList.Count) Then
            ' Number of values passed not same as number of preset primary key fields
            Return Nothing
        End If

        Dim objEng As Calrevel.Data.DCEngine = m_objBusiness.DBEngine
        Dim SQLStatement As String
        SQLStatement = "SELECT * FROM " & m_objBusiness.TableName & " WHERE "
        For i As Integer = 0 To m_objBusiness.PrimaryKeyFields.Count - 1
            SQLStatement &= m_objBusiness.PrimaryKeyFields(i) & " = " & Calrevel.Data.DCEngine.SQLServerStr(PKCodeList(i)) & " AND "
        Next

        ' Chop off last AND
        SQLStatement = Left(SQLStatement, Len(SQLStatement) - 5)

        Dim lngIndex As Long
        Dim objBusObj As BusinessObject
        If Not objEng.OpenResultSet(SQLStatement) Then
            Return Nothing
        End If
        If Not objEng.ResultsMoveNextRow Then
            Return Nothing
        End If

        ' Only the column values are put on this object. The table name and primary keys set
        ' on this DataPack are not copied to it.
        objBusObj = New BusinessObject()

        For lngIndex = 0 To objEng.ResultsNumCols - 1
            objBusObj.PrSet(objEng.ResultsColName(CInt(lngIndex)), objEng.ResultsValue(lngIndex))
        Next

        ' Only the first row is read. Any further rows are discarded when the result set is
        ' cleared.
        objEng.ResultsClear()

        Return objBusObj
    End Function

    ''' <summary>
    ''' Build the BusinessObject from a SQL statement that the outer application can construct itself to select only one record,
    ''' or multiple records where the first one found will be used to create the BusinessObject.
    ''' </summary>
    ''' <param name="SQLStatement"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Only the values of the very first record found is stored in the returned BusinessObject
    ''' </remarks>
    Public Function GetBusinessObjectForSQL(ByVal SQLStatement As String) As BusinessObject
        Dim objEng As Calrevel.Data.DCEngine = m_objBusiness.DBEngine
        Dim lngIndex As Long
        Dim objBusObj As BusinessObject
        If Not objEng.OpenResultSet(SQLStatement) Then
            Return Nothing
        End If
        If Not objEng.ResultsMoveNextRow Then
            Return Nothing
        End If

        objBusObj = New BusinessObject()

        For lngIndex = 0 To objEng.ResultsNumCols - 1
            objBusObj.PrSet(objEng.ResultsColName(CInt(lngIndex)), objEng.ResultsValue(lngIndex))
        Next

        objEng.ResultsClear()

        Return objBusObj
    End Function

    ''' <summary>
    ''' Build a BusinessObjectCollection from a SQL statement that the outer application constructs itself
    ''' </summary>
    ''' <param name="SQLStatement"></param>
    ''' <returns></returns>
    Public Function GetBusinessObjectsForSQL(ByVal SQLStatement As String) As BusinessObjectCollection
        Dim CollBusinessObject As New BusinessObjectCollection
        Dim objEng As Calrevel.Data.DCEngine = m_objBusiness.DBEngine
        Dim lngIndex As Long
        Dim objBusObj As BusinessObject
        ' A failed query returns Nothing, while a query with no rows returns an empty
        ' collection, so callers can tell the two apart.
        If Not objEng.OpenResultSet(SQLStatement) Then
            Return Nothing
        End If
        While objEng.ResultsMoveNextRow
            objBusObj = New BusinessObject()
            For lngIndex = 0 To objEng.ResultsNumCols - 1
                objBusObj.PrSet(objEng.ResultsColName(CInt(lngIndex)), objEng.ResultsValue(lngIndex))
            Next
            CollBusinessObject.Add(objBusObj)
        End While

        objEng.ResultsClear()
        Return CollBusinessObject
    End Function

    Public Enum PrimaryKeyCreateMode
        AUTOCREATESTANDARD = 0
        SKIPAUTOCREATE = 1
        SQLIDENTITY = 2
        FILLGAPS = 4
    End Enum

    Public Property PKCreateMode() As PrimaryKeyCreateMode
        Get
            ' The cast goes by number, so these values must stay equal to those of
            ' BusinessObject.PrimaryKeyCreateMode. FILLGAPS is 4, not 3.
            Return CType(m_objBusiness.PKCreateMode, PrimaryKeyCreateMode)
        End Get
        Set(ByVal Value As PrimaryKeyCreateMode)
            m_objBusiness.PKCreateMode = CType(Value, BusinessObject.PrimaryKeyCreateMode)
        End Set
    End Property

    Public Property LastIdentityPK() As Integer
        Get
            Return m_objBusiness.LastIdentityPK
        End Get
        Set(ByVal Value As Integer)
            m_objBusiness.LastIdentityPK = Value
        End Set
    End Property

    ''' <summary>
    ''' Save the business object to the designated table.
    ''' Delegated.
    ''' </summary>
    ''' <param name="oBusObj"></param>
    ''' <param name="sMode"></param>
    ''' <remarks>
    ''' </remarks>
    Public Sub SaveBusinessObject(ByRef oBusObj As BusinessObject, ByVal sMode As String)
        SaveBusinessObject(oBusObj, sMode, Nothing)
    End Sub

    ''' <summary>
    ''' Save the business object to the designated table.
    ''' As the regular Save overload, but allowing for passing of a list of additional SQL insert/update/delete
    ''' to be added in the same transaction as the main BusinessObject
    ''' </summary>
    ''' <param name="oBusObj"></param>
    ''' <param name="sMode"></param>
    ''' <param name="AdditionalSQLStatements">Supplementary SQL statements to add to the updates done by the main BusinessObject</param>
    ''' <remarks>
    ''' </remarks>
    Public Sub SaveBusinessObject(ByRef oBusObj As BusinessObject, ByVal sMode As String, ByVal AdditionalSQLStatements As List(Of String))
        ' Saves the object passed in, not this DataPack's own record. The table and keys set
        ' here are not applied to it.
        oBusObj.Save(sMode, AdditionalSQLStatements)
    End Sub

    ''' <summary>
    ''' Create a new code number - such as an assembly number.
    ''' </summary>
    ''' <param name="TableName">Name of table to poll</param>
    ''' <param name="CodeField">Name of numeric field to poll</param>
    ''' <returns>A Long new unique code</returns>
    ''' <remarks>
    ''' Delegates to BusinessObject version</remarks>
    Public Function GetNewCode(ByRef TableName As String, ByRef CodeField As String) As String
        ' Delegates with False as the third argument.
        Return m_objBusiness.GetNewCode(TableName, CodeField, False)
    End Function

    Private Sub GetRows(ByVal vntRowId As Object)
        m_objBusiness.Load(CStr(vntRowId))
    End Sub

    Private Function GetField(ByVal strFieldname) As String
        Return m_objBusiness.Pr(strFieldname)
    End Function

    Public Function GetFieldLen(ByVal strFieldname) As Integer
        Return m_objBusiness.GetFieldLen(strFieldname)
    End Function

    ''' <summary>
    ''' Assign field empty values and whether nullable etc
    ''' </summary>
    Public Function GetTableStructureInfo() As Boolean
        ' Any exception is swallowed and reported only as False.
        Try
            m_objBusiness.GetTableStructureInfo()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Find the maximum whole number value (i.e. no decimal places) for a specified SQL datatype and precision/scale.
    '''
    ''' NB: at current only nvarchar is NOT universal, in addition to int support
    ''' </summary>
    ''' <param name="SQLDataTypeName"></param>
    ''' <param name="Precision"></param>
    ''' <param name="Scale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetMaxWholeValue(ByVal SQLDataTypeName As String, ByVal Precision As Integer, ByVal Scale As Integer) As Int64
        Return Calrevel.Common.BusinessObject.GetMaxWholeValue(SQLDataTypeName, Precision, Scale)
    End Function

    ' Data
    Public Sub SetField(ByVal strFieldname As String, ByVal vntDataValue As Object)
        m_objBusiness.PrSet(strFieldname, vntDataValue)
    End Sub



    ''' <summary>
    ''' Save data to the database
    ''' </summary>
    ''' <param name="Mode">SaveMode specifying how object behaves</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveData(ByVal Mode As SaveMode) As Boolean
        Dim strMode As String = ""
        ' A value outside the enum leaves strMode empty, which the string overload documents
        ' as autodetect.
        Select Case Mode
            Case SaveMode.DELETE
                strMode = "DELETE"
            Case SaveMode.INSERT
                strMode = "INSERT"
            Case SaveMode.UPDATE
                strMode = "UPDATE"
            Case SaveMode.AUTODETECT
                strMode = "AUTODETECT"
        End Select

        Return SaveData(strMode)
    End Function

    ''' <summary>
    ''' Save data to the database
    ''' </summary>
    ''' <param name="strMode">Empty string for AUTODETECT, or BusinessObject.strMODE_INSERT,
    ''' BusinessObject.strMODE_UPDATE, or BusinessObject.strMODE_DELETE constants</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' The default empty string value means AUTODETECT - save mode determined by whether
    ''' the primary key is found in the table (UPDATE) or not (INSERT).
    ''' </remarks>
    Public Function SaveData(Optional ByVal strMode As String = "") As Boolean
        ' Any exception from the save is swallowed. The caller only sees False, with no
        ' detail.
        Try
            m_objBusiness.Save(If(strMode = "", "AUTODETECT", strMode))
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Sub ClearData()
        m_objBusiness.ClearData()
    End Sub

    Public Function WriteData() As Boolean
        Dim bRes As Boolean
        bRes = m_objBusiness.WriteData("")
        ' Runs whatever WriteData returned, so LastIdentityPK is refreshed right after the
        ' write attempt.
        m_objBusiness.SetLastIdentity()
        Return bRes
    End Function


    Public Class AuditDetail
        Public mstrDBAction_IUD As String
        Public mstrTableName As String
        Public mstrRecordsAffectedFldValueList As String
        Public mstrSQL As String

        ''' <summary>
        ''' Add accepts "LI" and "LO", but this getter reports them as Unknown, and the setter
        ''' rejects anything but Insert, Update and Delete. For that reason Add writes the code
        ''' into the field directly.
        ''' </summary>
        Property DbAction() As DbAction
            Get
                Select Case (mstrDBAction_IUD)
                    Case "I" : Return DbAction.Insert
                    Case "U" : Return DbAction.Update
                    Case "D" : Return DbAction.Delete
                    Case Else : Return DbAction.Unknown
                End Select
            End Get
            Set(ByVal value As DbAction)
                Dim DbActionStringValue As String
                Select Case (value)
                    Case DbAction.Insert : DbActionStringValue = "I"
                    Case DbAction.Update : DbActionStringValue = "U"
                    Case DbAction.Delete : DbActionStringValue = "D"
                    Case Else : DbActionStringValue = Nothing
                End Select
                If ((String.IsNullOrEmpty(DbActionStringValue))) Then
                    Throw New ArgumentException("Invalid DbAction set")
                End If
                mstrDBAction_IUD = DbActionStringValue
            End Set
        End Property

        Property TableName() As String
            Get
                Return mstrTableName
            End Get
            Set(ByVal Value As String)
                mstrTableName = Value
            End Set
        End Property

        Property RecordsAffectedFieldValueList() As String
            Get
                Return mstrRecordsAffectedFldValueList
            End Get
            Set(ByVal Value As String)
                mstrRecordsAffectedFldValueList = Value
            End Set
        End Property

        Property Sql() As String
            Get
                Return mstrSQL
            End Get
            Set(ByVal Value As String)
                mstrSQL = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Collects audit details for one save and writes them to tblAuditLog. It also passes them
    ''' to an optional custom auditor named in tblConfigure.
    ''' </summary>
    Public Class Auditor
        Implements IAuditor
        ' AUDIT CONSTRUCTION: Add audit log detail information as failure/code points
        ' Alert DoActions which is run inside the business objects main save transaction
        Const APP_NAME As String = "visDataPack.Auditor"

        Private _programUsedLocalLangText As String
        Private _programDllName As String
        Private _userId As String
        Private _workstation As String

        Private _customAuditDllName As String
        Private _isAuditingEnabled As Boolean
        Private _isAuditingSql As Boolean
        Private _auditDatetimeStamp As DateTime
        Private _isHeadOffice As Boolean

        Private _auditDetailCollection As Collection

        Private _dbEngine As Calrevel.Data.DCEngine
        Private _appId As String = ""
        Private _dbConnectionString As String = ""
        Private _customAuditor As Object

        Private _isReadConfigSettingsDone As Boolean = False

        Private _doClearDataInCustomAuditor As Boolean

        Public Sub New()
            _isAuditingEnabled = False
            _customAuditDllName = String.Empty
            _isAuditingSql = False
            _auditDetailCollection = New Collection
        End Sub

        Public Function Init(ByVal programUsedLocalLangText As String, _
                             ByVal programDllname As String, _
                             ByVal userId As String, _
                             ByVal workstation As String, _
                             ByVal dbConnectionString As String, _
                             Optional ByVal appId As String = "", _
                             Optional ByVal timeOffset As TimeSpan? = Nothing) As Boolean
            ' Starts a new batch: earlier details are dropped, and the custom auditor is
            ' reloaded on its next use.
            ClearAuditDetails()
            _programUsedLocalLangText = programUsedLocalLangText
            _programDllName = programDllname
            _userId = userId
            _workstation = workstation
            _dbConnectionString = dbConnectionString
            _appId = appId
            ' All details in a batch share this single stamp, taken from the server clock once
            ' per Init. For example, a server time of 10:00 with a timeOffset of 2 hours is
            ' stamped 12:00.
            _auditDatetimeStamp = GetSqlDateTime()
            If (timeOffset.HasValue) Then
                _auditDatetimeStamp = _auditDatetimeStamp.Add(CType(timeOffset, TimeSpan))
            End If
            Return True
        End Function

        Public Function Add(ByVal dbAction As String, _
                            ByVal tableName As String, _
                            ByVal recordsAffectedFieldValueList As String, _
                            ByVal strSQL As String, _
                            Optional ByVal strReservedFutureUse1 As String = "", _
                            Optional ByVal strReservedFutureUse2 As String = "") As Boolean

            ' Uppercased before checking, so "i" or "li" are accepted.
            dbAction = UCase(dbAction)

            Select Case dbAction
                Case "I", "U", "D", "LI", "LO"
                    ' Valid action
                Case Else
                    ' PROGRAMMER ERROR
                    Throw New ApplicationException("Programmer error - not a valid code. Action must be one of I,U,D,LI,LO")
            End Select

            recordsAffectedFieldValueList = Trim(recordsAffectedFieldValueList)
            ' Trims first, then drops a leading "WHERE " in any case. For example, "  where Id
            ' = 5" is stored as "Id = 5". Trim turns Nothing into an empty string.
            If UCase(Left(recordsAffectedFieldValueList, 6)) = "WHERE " Then _
               recordsAffectedFieldValueList = Trim(Mid(recordsAffectedFieldValueList, 7))

            Dim detail As AuditDetail = New AuditDetail
            ' Set through the field rather than DbAction so the "LI" and "LO" codes are kept;
            ' the property setter would throw for them.
            detail.mstrDBAction_IUD = UCase(Trim(dbAction))
            detail.TableName = Trim(tableName)
            detail.RecordsAffectedFieldValueList = recordsAffectedFieldValueList
            detail.Sql = strSQL

            ' Collection is 1-based, which is why WriteAuditDetails loops from 1.
            _auditDetailCollection.Add(detail)

            Return True
        End Function

        Public Function DoActionsBeforeDBWrite() As Boolean Implements IAuditor.DoActionsBeforeDBWrite
            ' Reads the configuration on first use, so the database is queried even when
            ' auditing turns out to be off.
            If (Not IsAuditRequired()) Then _
                Return True
            If InitCustomAuditor() Then
                ' Errors raised by the late-bound custom auditor are ignored, and this method
                ' always returns True.
                On Error Resume Next
                _customAuditor.DoActionsBeforeDBWrite()
            End If
            Return True
        End Function

        Public Function WriteAuditDetails() As Boolean Implements IAuditor.WriteAuditDetails
            If (Not IsAuditRequired()) Then _
                Return True

            ' The header is built once and repeated before each VALUES row. The optional
            ' Aud_strSQL column must be added here and in each row together.
            Dim sbInsertAuditStatementHdr As StringBuilder = New StringBuilder()
            sbInsertAuditStatementHdr.Append("INSERT INTO tblAuditLog ( ")
            sbInsertAuditStatementHdr.Append("Aud_dtmDateTime, User_intUserNo, Workstation_strCode, Aud_strProgramDesc, ")
            sbInsertAuditStatementHdr.Append("Aud_strProgramCode, Aud_strDBAction, Aud_strDBObject, Aud_strWhereClause")
            If (_isAuditingSql) Then sbInsertAuditStatementHdr.Append(", Aud_strSQL")
            sbInsertAuditStatementHdr.AppendLine(")")

            Dim engine As Calrevel.Data.DCEngine = _dbEngine
            engine.ExecBufferClear()
            Dim sbExec As New StringBuilder
            For loopCount As Integer = 1 To _auditDetailCollection.Count
                Dim detail As AuditDetail = DirectCast(_auditDetailCollection(loopCount), AuditDetail)
                Dim sbInsertAuditStatement As New StringBuilder
                ' CInt throws for a non-numeric user id before anything is executed. Left cuts
                ' the texts to at most 40 or 200 characters, so a 250-character where clause
                ' keeps its first 200.
                sbInsertAuditStatement.AppendFormat(("VALUES ({0},{1},{2},{3},{4},{5},{6},{7}"), _
                                                       Calrevel.Data.DCEngine.SQLServerStr(_auditDatetimeStamp), _
                                                       Calrevel.Data.DCEngine.SQLServerStr(CInt(_userId)), _
                                                       Calrevel.Data.DCEngine.SQLServerStr(_workstation), _
                                                       Calrevel.Data.DCEngine.SQLServerStr(Left(_programUsedLocalLangText, 40)), _
                                                       Calrevel.Data.DCEngine.SQLServerStr(Left(_programDllName, 40)), _
                                                       Calrevel.Data.DCEngine.SQLServerStr(detail.mstrDBAction_IUD), _
                                                       Calrevel.Data.DCEngine.SQLServerStr(Left(detail.TableName, 40)), _
                                                       Calrevel.Data.DCEngine.SQLServerStr(Left(detail.RecordsAffectedFieldValueList, 200)))
                If (_isAuditingSql) Then
                    sbInsertAuditStatement.AppendFormat(",{0}", Calrevel.Data.DCEngine.SQLServerStr(detail.mstrSQL))
                End If
                sbInsertAuditStatement.AppendLine(")")
                ' Each detail becomes its own INSERT statement. Three details give three
                ' statements, sent together in one Exec.
                sbExec.AppendFormat("{0} {1}", sbInsertAuditStatementHdr.ToString(), sbInsertAuditStatement.ToString())
            Next
            ' With no details, nothing is executed.
            If sbExec.Length > 0 Then
                engine.Exec(sbExec.ToString())
            End If
            engine = Nothing


            ' The custom auditor runs after the tblAuditLog rows have been executed.
            If InitCustomAuditor() Then
                On Error Resume Next
                _customAuditor.WriteAuditDetails()
            End If

            ' Resets the batch so the next save starts empty and the custom auditor is given
            ' fresh data.
            ClearAuditDetails()
            Return True
        End Function

        Private Function IsAuditRequired() As Boolean
            Dim auditRequired As Boolean = False
            ReadConfigSettings()
            If (Not _isAuditingEnabled) Then
                auditRequired = False
            ElseIf (_isAuditingEnabled) Then
                auditRequired = True
            End If
            Return auditRequired
        End Function

        Private Function ReadConfigSettings() As Boolean
            Dim auditingEnabled As String = ""
            Dim auditingRecordSQL As String = ""
            Dim isHeadOfficeFlag As String = ""
            ' The flag is set before connecting, so settings are read at most once per
            ' Auditor, even if the read fails. Later changes to tblConfigure are not seen by
            ' this instance, and a failed read leaves auditing disabled.
            If (Not _isReadConfigSettingsDone) Then
                _isReadConfigSettingsDone = True
                If (Not InitDbEngine()) Then Return False
                Dim sql As String
                sql = _
                     "SELECT " & _
                         "Configure_strName, Configure_strValue " & _
                     "FROM tblConfigure  " & _
                     "WHERE Configure_strName " & _
                     "IN " & _
                         " ('AuditingEnabled', 'AuditingCustomDLLName', 'AuditingRecordSQL', 'HeadOfficeFlag')"
                Dim engine As Calrevel.Data.DCEngine = _dbEngine
                If Not engine.OpenResultSet(sql) Then Return False
                Do While (engine.ResultsMoveNextRow)
                    Select Case CType(engine.ResultsValueNoNull("Configure_strName", ""), String)
                        Case "AuditingEnabled"
                            auditingEnabled = engine.ResultsValueNoNull("Configure_strValue")
                        Case "AuditingCustomDLLName"
                            _customAuditDllName = engine.ResultsValueNoNull("Configure_strValue")
                        Case "AuditingRecordSQL"
                            auditingRecordSQL = engine.ResultsValueNoNull("Configure_strValue")
                        Case "HeadOfficeFlag"
                            isHeadOfficeFlag = engine.ResultsValueNoNull("Configure_strValue")
                    End Select
                Loop
                engine = Nothing

                ' "YES" or "Y" in any case turns auditing on. Any other value, or a missing
                ' row, leaves it off.
                Select Case (UCase(auditingEnabled))
                    Case "YES", "Y" : _isAuditingEnabled = True
                    Case Else : _isAuditingEnabled = False
                End Select

                ' With auditing off, the custom auditor DLL is ignored.
                If (Not _isAuditingEnabled) Then _customAuditDllName = String.Empty

                Select Case (UCase(auditingRecordSQL))
                    Case "YES", "Y" : _isAuditingSql = True
                    Case Else : _isAuditingSql = False
                End Select

                ' Compared without uppercasing, so only an exact "Y" marks head office.
                _isHeadOffice = (isHeadOfficeFlag = "Y")
            End If

            ' Success if arrived here
            Return True
        End Function

        Private Function InitDbEngine() As Boolean
            ' Connect to db
            On Error GoTo Err_
            ' With no connection string, the engine reads its settings from the INI for the
            ' given AppId. Any error here returns False.
            If (_dbEngine Is Nothing) Then
                _dbEngine = New Calrevel.Data.DCEngine
                Dim engine As Calrevel.Data.DCEngine = _dbEngine
                If (String.IsNullOrEmpty(_dbConnectionString)) Then
                    engine.UseINI = True
                    engine.AppId = _appId
                Else
                    engine.UseINI = False
                    engine.ConnectionString = _dbConnectionString
                End If
                engine = Nothing
            End If
            Return True
Err_:
            Return False
        End Function

        Private Function InitCustomAuditor() As Boolean

            Try
                ReadConfigSettings()
                ' No custom auditor is used at head office or when no DLL is configured.
                If (String.IsNullOrEmpty(_customAuditDllName) OrElse _isHeadOffice) Then Return False
                If (_customAuditor Is Nothing) Then
                    _customAuditor = CreateCustomAuditor(_customAuditDllName)
                    If (_customAuditor Is Nothing) Then
                        ' Clearing the name stops later calls from trying to load the auditor
                        ' again.
                        _customAuditDllName = String.Empty
                        Return False
                    End If
                End If
                ' All details must be added before DoActionsBeforeDBWrite runs. Its first call
                ' in a batch clears this flag, so details added afterwards still reach
                ' tblAuditLog but are never forwarded to the custom auditor.
                If (_doClearDataInCustomAuditor) Then
                    _doClearDataInCustomAuditor = False
                    ' The custom auditor gets the same stamp, program and user details as
                    ' tblAuditLog, but an empty fifth argument and no SQL text.
                    _customAuditor.Init(_auditDatetimeStamp, _programUsedLocalLangText, _programDllName, _userId, String.Empty, _workstation)
                    _customAuditor.SetDbEngine(_dbEngine)
                    For Each detail As AuditDetail In _auditDetailCollection
                        _customAuditor.Add(detail.DbAction, _
                                           detail.TableName, _
                                           detail.RecordsAffectedFieldValueList, _
                                           String.Empty)
                    Next
                End If

                Return True
            Catch ex As Exception
                _customAuditDllName = String.Empty
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Tries a .NET assembly from the application folder first, then a COM object of the
        ''' same name. Returns Nothing if both fail, and logs each failure.
        ''' </summary>
        Private Function CreateCustomAuditor(ByVal customAuditorName As String) As Object
            Dim baseAppPath As String = Config.GetAppPath
            Dim customAuditorPath As String
            Dim customAuditorFilename = customAuditorName
            Dim customAuditor As Object = Nothing
            Try
                ' "Audit" becomes "Audit.dll". The check is case-sensitive, so a name ending
                ' in ".DLL" gets a second extension.
                If (Not customAuditorFilename.EndsWith(".dll")) Then _
                    customAuditorFilename = customAuditorFilename & ".dll"
                customAuditorPath = IO.Path.Combine(baseAppPath, customAuditorFilename)
                If Not System.IO.File.Exists(customAuditorPath) Then
                    Config.LogMessage(APP_NAME, "Unable to locate Custom Auditor '" & customAuditorName & "' using path: " & customAuditorPath, Nothing)
                Else
                    Try
                        Dim auditorAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(customAuditorPath)
                        ' The type looked up is the configured name plus ".Auditor". If
                        ' GetType finds no such type it returns Nothing, CreateInstance then
                        ' throws, and the COM attempt below is tried next.
                        Dim auditorType As Type = auditorAssembly.GetType(customAuditorName & ".Auditor")
                        customAuditor = Activator.CreateInstance(auditorType)
                    Catch ex As Exception
                        Config.LogMessage(APP_NAME, "Unexpected exception loading .Net Custom Auditor '" & customAuditorName & "'. " & _
                                     "Details: " & ex.Message, Nothing)
                    End Try
                End If
                If (customAuditor Is Nothing) Then
                    Try
                        ' Try VB6 version...
                        customAuditor = CreateObject(String.Format("{0}.Auditor", _customAuditDllName), "")
                        Return customAuditor
                    Catch ex As Exception
                        Config.LogMessage(APP_NAME, "Unexpected exception loading VB6 Custom Auditor '" & customAuditorName & "'. " & _
                                     "Details: " & ex.Message, Nothing)
                        Return Nothing
                    End Try
                End If
                Return customAuditor
            Catch ex As Exception
                Config.LogMessage(APP_NAME, "Unexpected exception loading Custom Auditor '" & customAuditorName & "'. " & _
                             "Details: " & ex.Message, Nothing)
                Return Nothing
            End Try
        End Function

        Private Function ClearAuditDetails() As Boolean
            ' Auto-destroys the previous one ...
            _auditDetailCollection = New Collection
            _doClearDataInCustomAuditor = True
        End Function

        ''' <summary>
        ''' The server clock is used so all workstations stamp entries alike. Local Now is kept
        ''' if the query fails or returns no row.
        ''' </summary>
        Private Function GetSqlDateTime() As DateTime
            On Error GoTo Err_Recover
            GetSqlDateTime = Now
            Dim ReturnDate As Date = GetSqlDateTime

            ' The return value is ignored. If no engine exists, the error jumps to Err_Recover
            ' and local time is used.
            InitDbEngine()
            Dim sql As String
            sql = _
                 "SELECT GETDATE() as ServerDate"
            Dim engine As Calrevel.Data.DCEngine = _dbEngine
            If engine.OpenResultSet(sql) Then
                Do While engine.ResultsMoveNextRow
                    GetSqlDateTime = engine.ResultsValue("ServerDate")
                Loop
            End If
            engine = Nothing

            Exit Function
Err_Recover:
            Return Now
        End Function

    End Class
End Class
