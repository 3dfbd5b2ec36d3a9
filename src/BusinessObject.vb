Public Class BusinessObject
    Implements IV3BusinessObject


#Region " Class Variables and Constants "

    ' Save Mode Constants
    Private Const ADD_MODE As String = "A"
    Private Const COPY_MODE As String = "C"
    Private Const EDIT_MODE As String = "E"
    Private Const DELETE_MODE As String = "D"

    ' Field Delimiter
    Private Const FIELD_DELIM As String = "~"

    ' Error Messages
    Friend Const ERRMSG_DBENGINE As String = " - Please consult the DB Engine Error Log for more details."
    Friend Const ERRMSG_MISSINGARGS As String = "One or more required arguments are missing."
    Friend Const ERRMSG_AUTOPRIMKEY As String = "Cannot autocreate a Primary Key."
    Friend Const ERRMSG_DELETE As String = "An error was encountered while attempting to delete the record."
    Friend Const ERRMSG_DELETE_CONSTRAINT As String = "The record could not be deleted.  It may be referenced by other related records."
    Friend Const ERRMSG_SAVE As String = "An error was encountered while attempting to save the record."
    Friend Const ERRMSG_ADD As String = "An error was encountered while attempting to add the record. "

    Private m_dictColumnInfo As New Dictionary(Of String, ColumnInfo)     ' Keeps the Column Information (Length and other) for each SQL column in the current object. Column name is the key value
    Private m_strColumnInfoCurrentTable As String = ""                    ' Keeps a copy of the tablename which the column information was last loaded for

    Private m_dictPrSetFields As New Dictionary(Of Integer, String)     ' Holds the field names sent to PrSet() for each row in Datatable
    Private m_PrimaryKeyFields As New List(Of String)               ' Holds the primary key(s) for the current object. Can hold 1 or more PKs
    Private m_PKCreateMode As PrimaryKeyCreateMode = PrimaryKeyCreateMode.AUTOCREATESTANDARD    ' how to create Auto PK values
    Private m_strTableName As String = ""                           ' The table name that the business object is using 
    Private m_DBEngine As Calrevel.Data.DCEngine = Nothing             ' DB Access Object
    Private m_intLastIdPK As Integer = -1                           ' When creating a new PK this is the value of the Auto Increment column
    Private m_blnErrorIfFieldNotExist As Boolean = True             ' flag whether to return an error if the Field to be Written to within the DB is not found

    ' Auditing Object
    Private m_Auditor As DataPack.Auditor = Nothing

    Private m_strAppID As String = ""

    ' Datatable Holder
    Private m_DataTable As DataTable = Nothing

    ' Special Properties Holder
    Private m_dictSpecialValues As New Dictionary(Of String, Object)

    Private m_intCurrentRow As Integer = -1

    Private m_blnPKPadding As Boolean = True

    Private m_parent As IBusinessObjectParent

    Private m_dictPlaceHolderDelegates As New Dictionary(Of String, PlaceHolderDelegate)

    Private m_dictTableFieldUsedPKCodes As New Dictionary(Of String, Dictionary(Of String, String))   ' Holds the PK codes that have already been used
    Private _dictTableFieldBufferedPKCodes As New Dictionary(Of String, Dictionary(Of String, String))

    Dim _keysToSelect As Integer = 0

    Public Const SQL_FIELD_TAG As String = "[SQL]"
    Public Const PK_FIELD_TAG As String = "[PK]"

    Protected Property ClearFieldsAfterSave As Boolean = True
    Protected Property UseUnicodePrimaryKeyFormatting As Boolean = True
#End Region

#Region " Enum and Delegate Declarations "

    Public Delegate Function PlaceHolderDelegate(ByVal bizObj As BusinessObject) As String

    Public Enum SaveMode
        UPDATE = 0
        INSERT = 1
        DELETE = 2
        AUTODETECT = 3
    End Enum

    Public Enum PrimaryKeyCreateMode
        AUTOCREATESTANDARD = 0
        SKIPAUTOCREATE = 1
        SQLIDENTITY = 2
        ALPHANUMERIC = 3
        FILLGAPS = 4
    End Enum

    <Flags()> _
    Public Enum StoredProcedureTypeFlag
        UPDATE = 1
        INSERT = 2
        DELETE = 4
        READ = 8
    End Enum

#End Region

#Region " Public UCBO Properties and Methods "
    Public ReadOnly Property Auditor() As DataPack.Auditor
        Get
            If Parent Is Nothing Then
                Return m_Auditor
            Else
                Return Parent.Auditor
            End If
        End Get
    End Property

    ' Initializes the Data Pack to the specified table and primary key field
    Public Overloads Overridable Sub InitDataPack(ByVal FileTableName As String, ByVal FileIDFieldName As String, ByVal DBEngine As Calrevel.Data.DCEngine)
        Dim lst As New List(Of String)

        lst.Add(FileIDFieldName)

        Me.InitDataPack(FileTableName, lst, DBEngine)

    End Sub


    Public Overloads Overridable Sub InitDataPack(ByVal FileTableName As String, ByVal FileIDFieldName As List(Of String), ByVal DBEngine As Calrevel.Data.DCEngine)
        Me.DBEngine = DBEngine

        ' Clears all existing data from the datatool object
        ClearData()
        ClearPrimaryKeyFields()

        ' Sets the SQL Tablename and loads the table's relevant Column Information
        Me.SetTableName(FileTableName)

        ' Sets up the Primary Key variables
        For Each strFieldName As String In FileIDFieldName
            Me.AddPrimaryKeyField(strFieldName)
        Next


    End Sub

    Friend Overridable Sub InitDataPackFromParent(FileTableName As String, FileIDFieldName As List(Of String), TableStructureInfo As Dictionary(Of String, ColumnInfo))
        ' Clears all existing data from the datatool object
        Me.ClearData()
        ClearPrimaryKeyFields()

        m_strTableName = FileTableName
        m_strColumnInfoCurrentTable = FileTableName

        m_dictColumnInfo = TableStructureInfo

        ' Sets up the Primary Key variables
        For Each strFieldName As String In FileIDFieldName
            Me.AddPrimaryKeyField(strFieldName)
        Next

        If Not m_dictPrSetFields.ContainsKey(Me.m_intCurrentRow) Then
            m_dictPrSetFields.Add(Me.m_intCurrentRow, Me.GetFieldDelimiter)
        End If

        If m_DataTable Is Nothing Then
            m_intCurrentRow = -1
        End If

    End Sub

    ' Initializes the Data Pack to class to corresponding Stored Procedure
    Public Sub InitStoredProcedure(ByVal SPName As String, ByVal SPTypeFlags As StoredProcedureTypeFlag)
        InitStoredProcedure(SPName, SPTypeFlags, Nothing)
    End Sub

    ' Initializes the Data Pack to class to corresponding Stored Procedure
    Public Sub InitStoredProcedure(ByVal SPName As String, ByVal SPTypeFlags As StoredProcedureTypeFlag, ByVal SPParamPropertyMap As Dictionary(Of String, String))

        If (SPTypeFlags And StoredProcedureTypeFlag.READ) <> 0 Then
            m_strSPRead = SPName
            m_dictSPRead = SPParamPropertyMap
        End If

        If (SPTypeFlags And StoredProcedureTypeFlag.INSERT) <> 0 Then
            m_strSPInsert = SPName
            m_dictSPInsert = SPParamPropertyMap
        End If

        If (SPTypeFlags And StoredProcedureTypeFlag.UPDATE) <> 0 Then
            m_strSPUpdate = SPName
            m_dictSPUpdate = SPParamPropertyMap
        End If

        If (SPTypeFlags And StoredProcedureTypeFlag.DELETE) <> 0 Then
            m_strSPDelete = SPName
            m_dictSPDelete = SPParamPropertyMap
        End If

    End Sub

    ' Resets the DataPack Class to default behavior (i.e., no Stored Procedures used)
    Public Sub ClearStoredProcedure()

        m_strSPRead = ""
        m_dictSPRead = Nothing

        m_strSPInsert = ""
        m_dictSPInsert = Nothing

        m_strSPUpdate = ""
        m_dictSPUpdate = Nothing

        m_strSPDelete = ""
        m_dictSPDelete = Nothing

    End Sub

    Public Property DBEngine As Calrevel.Data.DCEngine
        Get
            If Parent Is Nothing Then
                Return m_DBEngine
            Else
                Return Parent.DBEngine
            End If
        End Get
        Set(value As Calrevel.Data.DCEngine)
            m_DBEngine = value

            If Not m_DBEngine Is Nothing Then
                Try
                    m_strAppID = m_DBEngine.AppId
                Catch
                End Try
            End If

        End Set
    End Property

    Public Property AppId As String
        Get
            Return m_strAppID
        End Get
        Set(value As String)
            m_strAppID = value
        End Set
    End Property

    Public Function GetUsedPkCodes(TableName As String, CodeField As String) As String

        Dim lookupTableFieldKey As String = String.Format("{0}|{1}", TableName, CodeField)

        Return GetUsedPkCodes(lookupTableFieldKey)

    End Function

    Public Function GetUsedPkCodes(TableFieldKey As String) As String

        Dim currentPkCodes As Dictionary(Of String, String) = Nothing

        Dim pkCodes As New Text.StringBuilder

        If Not m_dictTableFieldUsedPKCodes.ContainsKey(TableFieldKey) Then
            m_dictTableFieldUsedPKCodes.Add(TableFieldKey, New Dictionary(Of String, String))
        End If

        currentPkCodes = m_dictTableFieldUsedPKCodes(TableFieldKey)

        For Each currentCode As String In currentPkCodes.Values
            pkCodes.Append(currentCode)
            pkCodes.Append("|")
        Next

        Return pkCodes.ToString.Trim("|"c)

    End Function

    Public Sub SetUsedPkCodes(TableName As String, CodeField As String, CodeString As String)

        Dim lookupTableFieldKey As String = String.Format("{0}|{1}", TableName, CodeField)
        Dim currentPkCodes As Dictionary(Of String, String) = Nothing

        If Not m_dictTableFieldUsedPKCodes.ContainsKey(lookupTableFieldKey) Then
            m_dictTableFieldUsedPKCodes.Add(lookupTableFieldKey, New Dictionary(Of String, String))
        End If

        currentPkCodes = m_dictTableFieldUsedPKCodes(lookupTableFieldKey)

        For Each currentCode As String In CodeString.Split("|"c)
            If Not String.IsNullOrEmpty(currentCode) Then
                currentPkCodes(currentCode) = currentCode
            End If
        Next

    End Sub

    Public Function GetBufferedPkCodes(TableName As String, CodeField As String) As Dictionary(Of String, String)

        Dim lookupTableFieldKey As String = String.Format("{0}|{1}", TableName, CodeField)
        Return _dictTableFieldBufferedPKCodes(lookupTableFieldKey)

    End Function

    Public Sub SetBufferedPkCodes(TableName As String, CodeField As String, CodeDictionary As Dictionary(Of String, String))

        Dim lookupTableFieldKey As String = String.Format("{0}|{1}", TableName, CodeField)
        If Not _dictTableFieldBufferedPKCodes.ContainsKey(lookupTableFieldKey) Then
            _dictTableFieldBufferedPKCodes.Add(lookupTableFieldKey, New Dictionary(Of String, String))
        End If
        _dictTableFieldBufferedPKCodes(lookupTableFieldKey) = CodeDictionary

    End Sub

    Public Property KeysToSelect As Integer
        Get
            Return _keysToSelect
        End Get
        Set(value As Integer)
            _keysToSelect = value
        End Set
    End Property

    Public Sub ClearData()

        ClearBuffer()

        ' Resets the last Primary Key
        LastIdentityPK = -1

    End Sub

    ' Sets the table name of the current object and loads its column information
    Public Sub SetTableName(ByVal strTablename As String)

        If DBEngine Is Nothing Then
            DBEngine = New Calrevel.Data.DCEngine
        End If

        ' Proceed ONLY if the new Tablename is different than the previous one
        If m_strTableName <> strTablename Then
            m_strTableName = strTablename

            ' Load the Column Information for this new table
            GetTableStructureInfo()
        End If

    End Sub

    ' Returns Table's DataTable object which holds the data (records) of this object or of its parent
    Public ReadOnly Property DataTable As DataTable
        Get
            If Not m_DataTable Is Nothing Then
                Return m_DataTable
            End If

            If Not m_parent Is Nothing Then
                Return m_parent.DataTable
            End If

            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property TableName As String
        Get
            ' Returns current table name
            Return m_strTableName
        End Get
    End Property

    ' Returns/Sets saved last Primary Key value. Primary Key is an integer value
    Public Property LastIdentityPK() As Integer
        Get
            ' Returns saved last Primary Key value
            Return m_intLastIdPK
        End Get
        Set(ByVal value As Integer)
            ' Sets the saved last Primary Key value
            m_intLastIdPK = value
        End Set
    End Property

    ' Gets/Sets flag denoting whether an error will be generated if the field is not present
    Public Property ErrorIfFieldNotExist() As Boolean
        Get
            Return Me.m_blnErrorIfFieldNotExist
        End Get
        Set(ByVal Value As Boolean)
            Me.m_blnErrorIfFieldNotExist = Value
        End Set
    End Property


    ' Property that returns "~" 
    Public Shared ReadOnly Property DelimiterChar() As String
        Get
            Return "~"
        End Get
    End Property

    ' Gets the number of rows in the table
    Public ReadOnly Property RowCount() As Integer
        Get
            If Not (Me.DataTable Is Nothing) Then
                Return Me.DataTable.Rows.Count
            Else
                Return 0
            End If
        End Get
    End Property

    Public Property PKPadding As Boolean
        Get
            Return m_blnPKPadding
        End Get
        Set(ByVal value As Boolean)
            m_blnPKPadding = value
        End Set
    End Property

    Dim m_blnIncludeBranchCodeInKey As Boolean = False

    Public Property IncludeBranchCodeInKey As Boolean
        Get
            Return m_blnIncludeBranchCodeInKey
        End Get
        Set(value As Boolean)
            m_blnIncludeBranchCodeInKey = value
        End Set
    End Property

    Public Property Parent As IBusinessObjectParent
        Get
            Return m_parent
        End Get
        Set(value As IBusinessObjectParent)
            m_parent = value
        End Set
    End Property

    Public ReadOnly Property PlaceHolderDelegates As Dictionary(Of String, PlaceHolderDelegate)
        Get
            Return m_dictPlaceHolderDelegates
        End Get
    End Property
#End Region

#Region " Primary Key Properties and Methods "

    ' Clears the list of Primary Keys
    Public Sub ClearPrimaryKeyFields()
        Me.m_PrimaryKeyFields.Clear()
    End Sub

    ' Adds Primary Key field to the list of Primary Keys the Pack will use
    Public Sub AddPrimaryKeyField(ByVal strPK As String)
        Me.m_PrimaryKeyFields.Add(strPK)
    End Sub

    ' Get/Set how the Primary Key column should be calculated
    Public Property PKCreateMode() As PrimaryKeyCreateMode
        Get
            Return Me.m_PKCreateMode
        End Get
        Set(ByVal Value As PrimaryKeyCreateMode)
            Me.m_PKCreateMode = Value
        End Set
    End Property

#End Region

#Region " Selective Fields Update Methods "

    ' Public Read-Only Access to List of Primary Keys
    Public ReadOnly Property PrimaryKeyFields() As List(Of String)
        Get
            Return m_PrimaryKeyFields
        End Get
    End Property

    Private m_strOverrideDelimiterChar As String = "" ' If this string is NOT empty, then it overrides the default DelimChar in GetFieldDelimiter

    Public Property OverrideDelimiterChar() As String
        Get
            Return m_strOverrideDelimiterChar
        End Get
        Set(ByVal value As String)
            m_strOverrideDelimiterChar = value
        End Set
    End Property

    Private Function GetFieldDelimiter() As String

        If String.IsNullOrEmpty(m_strOverrideDelimiterChar) Then
            Return BusinessObject.DelimiterChar
        Else
            Return m_strOverrideDelimiterChar
        End If

    End Function

    ' Clears data properties currently stored by class
    Public Sub Clear()

        ' Clear out the current data in the table if it exists
        If Not m_DataTable Is Nothing Then m_DataTable.Rows.Clear()

        ' Clears property update tracker
        Me.m_dictPrSetFields.Clear()

        ' Clears special values tracker
        Me.m_dictSpecialValues.Clear()

        ' Sets that no rows are present in the datatable
        Me.m_intCurrentRow = -1

    End Sub

    ' Identifies whether there is a record loaded
    Public Function IsEmpty() As Boolean
        Return m_intCurrentRow = -1
    End Function

    Public Function IsNotEmpty() As Boolean
        Return Not IsEmpty()
    End Function

    ' Sets a value for specified property - e.g., oBO.PrSet("FirstName", "Fred")
    ' -- values that are null, SQL-tagged or not contained in the datatable columns are treated as special values
    Public Sub PrSet(ByVal PropName As String, ByVal PropValue As Object) Implements IV3BusinessObject.PrSet


        Dim blnIsSpecial As Boolean = False
        Dim strSpecialId As String = ""

        If PropName.Contains(GetFieldDelimiter()) Then
            Exit Sub
        End If

        If DataTable Is Nothing Then
            m_DataTable = New DataTable()
        End If

        ' Load the table structure if no columns are present yet
        If Me.TableName <> "" Then
            If DataTable.Columns.Count = 0 Then
                Me.LoadBusinessObjectForSQL("SELECT * FROM " & Me.TableName & " WHERE 1=0")
            End If
        End If

        ' newly cleared or empty?
        If m_intCurrentRow = -1 Then

            ' add a new row
            DataTable.Rows.Add(DataTable.NewRow)

            ' Define current row as the only one
            m_intCurrentRow = DataTable.Rows.Count - 1

        End If

        ' Use this as an index into the Special Values tracker
        strSpecialId = Me.m_intCurrentRow & Me.GetFieldDelimiter & PropName

        ' Check if the Special Value is in fact null
        If PropValue Is Nothing Then
            blnIsSpecial = True
        ElseIf PropValue Is DBNull.Value Then
            blnIsSpecial = True
        Else
            ' If value being set is being set to a "SQL" value
            If PropValue.GetType Is GetType(String) AndAlso UCase(Left(PropValue, 5)) = SQL_FIELD_TAG Then
                blnIsSpecial = True
            End If
        End If

        ' if column not found then must be treated as special
        If DataTable.Columns.IndexOf(PropName) < 0 Then
            blnIsSpecial = True
        End If

        ' If value is special, 
        If blnIsSpecial Then

            ' Then save it to the Special Value Tracker
            If m_dictSpecialValues.ContainsKey(strSpecialId) Then
                m_dictSpecialValues.Item(strSpecialId) = PropValue
            Else
                m_dictSpecialValues.Add(strSpecialId, PropValue)
            End If

        Else
            ' Value is not special, therefore we don't want it polluting the Special Values Tracker so we will remove it
            If m_dictSpecialValues.ContainsKey(strSpecialId) Then
                m_dictSpecialValues.Remove(strSpecialId)
            End If

            Try
                DataTable.Rows(m_intCurrentRow).Item(PropName) = PropValue

            Catch
                ' try to cast the value to the column's data type
                Dim castValue As Object = Nothing
                If Not TryCastValue(PropValue, DataTable.Columns(PropName).DataType, castValue) Then
                    Throw New ArgumentException("Invalid Value", PropName)
                Else
                    ' success, reprocess set with real cast value
                    DataTable.Rows(m_intCurrentRow).Item(PropName) = castValue
                End If
            End Try
        End If

        ' Check to see if a field has been PrSet before for this row
        If m_dictPrSetFields.ContainsKey(Me.m_intCurrentRow) Then
            ' If already set, then simply add this fields to the list of Set Properties
            Dim strCurrentPrSetFields As String = m_dictPrSetFields.Item(Me.m_intCurrentRow)

            ' If Field already exists in the m_PrSetFields dictionary then don't add it
            If Not strCurrentPrSetFields.Contains(GetFieldDelimiter() & PropName & GetFieldDelimiter()) Then
                m_dictPrSetFields.Item(Me.m_intCurrentRow) &= PropName & GetFieldDelimiter()
            End If

        Else
            ' If not, then create a new key for this row index in the dictionary and set the first property in the list
            m_dictPrSetFields.Add(Me.m_intCurrentRow, GetFieldDelimiter() & PropName & GetFieldDelimiter())
        End If

    End Sub

    ' Attempts to cast values so that writes go more smoothly
    '   -- empty strings written to numeric columns are converted to DBNull
    Private Function TryCastValue(ByVal Value As Object, ByVal typeTarget As Type, ByRef objReturn As Object) As Object
        Dim varReturn As Object

        Select Case typeTarget.Name.ToUpper

            Case "Boolean".ToUpper
                Try
                    objReturn = CBool(Value)
                    varReturn = True
                Catch
                    varReturn = False
                End Try
                Exit Select

                ' numerics
            Case "Int16".ToUpper, "UInt16".ToUpper, _
              "Int32".ToUpper, "UInt32".ToUpper, "Int64".ToUpper, "UInt64".ToUpper, _
              "Single".ToUpper, "Double".ToUpper, "Decimal".ToUpper

                ' empty strings cannot be auto-cast to numeric values, they are written as null
                If Value = "" Then
                    Try
                        objReturn = DBNull.Value
                        varReturn = True
                    Catch
                        varReturn = False
                    End Try
                    Exit Select
                End If

                Return False

            Case Else

                Return False

        End Select

        Return varReturn

    End Function

    ' Retrieves value of specifed property (ex.  Pr("FirstName") )
    Public Overloads Function Pr(ByRef PropName As String) As Object Implements IV3BusinessObject.Pr

        ' Check for the delimiter, which indicates a list of fields whose string values are joined
        If PropName.Contains(GetFieldDelimiter()) Then
            Dim strFinal As String = ""
            Dim strWorkArea As String = PropName

            Do While strWorkArea.Contains(GetFieldDelimiter())
                strFinal &= StringValue(GetTextBefore(strWorkArea, GetFieldDelimiter())) & GetFieldDelimiter()
                strWorkArea = GetTextAfter(strWorkArea, GetFieldDelimiter())
            Loop

            strFinal &= StringValue(strWorkArea)

            Return strFinal
        Else
            Return PrWithDefault(PropName, Nothing)
        End If

    End Function

    ' Retrieves value of specifed property (ex.  Pr("FirstName") ) but replaces the Null value by the DefaultValue specified
    Public Function PrNoNull(ByRef PropName As String, ByVal DefaultValue As Object) As Object Implements IV3BusinessObject.PrNoNull

        Dim strFinal As Object = PrWithDefault(PropName, DefaultValue)

        If strFinal Is DBNull.Value Then
            Return DefaultValue
        Else
            Return strFinal
        End If

    End Function

    ' Extended Version of PrNoNull which also returns the DefaultValue if the property value retrieved was Nothing
    Public Function PrNoNull(ByRef PropName As String, ByVal DefaultValue As Object, ByVal CheckForNothing As Boolean) As Object Implements IV3BusinessObject.PrNoNull
        Dim strFinal As Object = PrWithDefault(PropName, DefaultValue)

        If CheckForNothing Then
            If strFinal Is Nothing OrElse strFinal Is DBNull.Value Then
                Return DefaultValue
            End If
        Else
            If strFinal Is DBNull.Value Then
                Return DefaultValue
            End If
        End If

        Return strFinal
    End Function

    ' Retrieves the value of the property, or the value given if it is not present
    Public Function PrWithDefault(ByVal PropName As String, ByVal ValueIfNothing As Object) As Object Implements IV3BusinessObject.PrWithDefault

        Dim strSpecialId As String = ""

        ' Use this as an index into the Special Values tracking dictionary
        strSpecialId = Me.m_intCurrentRow & Me.GetFieldDelimiter & PropName

        If Me.m_dictSpecialValues.ContainsKey(strSpecialId) Then
            Return Me.m_dictSpecialValues.Item(strSpecialId)
        Else
            If Not DataTable Is Nothing AndAlso DataTable.Columns.IndexOf(PropName) >= 0 _
                And m_intCurrentRow >= 0 Then
                ' Return current value
                Return DataTable.Rows(m_intCurrentRow).Item(PropName)
            End If

            Return ValueIfNothing
        End If

    End Function

    ' Returns true if the key exists / has been set in this BO
    Public Function ContainsPr(ByVal PropName As String) As Boolean Implements IV3BusinessObject.ContainsPr
        Dim strSpecialId As String = ""

        ' Use this as an index into the Special Values tracking dictionary
        strSpecialId = Me.m_intCurrentRow & Me.GetFieldDelimiter & PropName

        If m_dictSpecialValues.ContainsKey(strSpecialId) Then
            Return True
        Else
            If DataTable Is Nothing Then
                Return False
            End If

            Return (DataTable.Columns.IndexOf(PropName) >= 0)
        End If

    End Function

    ' Verifies that the primary key is populated
    '      returns true if at least 1 Primary Key has a value
    Private Function PrimaryKeyHasValue() As Boolean

        If m_PrimaryKeyFields.Count = 0 Then
            Return False
        Else

            For Each strPK As String In m_PrimaryKeyFields

                If Not (Pr(strPK)?.ToString = "") Then
                    Return True
                End If

            Next

        End If

        Return False

    End Function

#End Region

#Region " Load Data Methods "

    Private m_strSPRead As String = ""
    Private m_dictSPRead As Dictionary(Of String, String) = Nothing

    ' Populates the datatable for the record with the given primary key value(s)
    Public Overridable Function Load(PKValueList As List(Of Object)) As Boolean

        If m_strSPRead = "" Then
            Dim strSQL As String = GenerateSQLforLoad(PKValueList)

            ' "": Table or PrimaryKey information not set
            If strSQL = "" Then Return False

            Return LoadBusinessObjectForSQL(strSQL)
        Else
            Return LoadBusinessObjectForSP(m_strSPRead, m_dictSPRead, PKValueList)
        End If

    End Function

    Public Function Load(PKValue As Object) As Boolean
        Dim PKValueList As New List(Of Object)

        If Not PKValue Is Nothing Then
            ' Check for delimiter value in the PKValue
            Do While PKValue.ToString.Contains(GetFieldDelimiter)
                ' If it contains a delimiter value then get the value before the first delimiter as one of the PK values
                PKValueList.Add(Left(PKValue, InStr(PKValue, GetFieldDelimiter) - 1))

                ' Strip out the value up to the delimiter
                PKValue = Mid(PKValue, InStr(PKValue, GetFieldDelimiter) + 1)
            Loop

            ' Add last value or full value if no delimiter in it
            PKValueList.Add(PKValue)
        End If

        Return Load(PKValueList)
    End Function

    Protected Overridable Function GenerateSQLforLoad(PKValueList As List(Of Object)) As String

        Dim strSQL As New System.Text.StringBuilder("")

        If TableName = "" Then
            Return ""
        End If

        If m_PrimaryKeyFields.Count = 0 Then
            Return ""
        ElseIf m_PrimaryKeyFields.Count <> PKValueList.Count Then
            Return ""
        Else
            strSQL.AppendFormat("SELECT * FROM {0} WHERE ", Me.TableName)
            For i As Integer = 0 To m_PrimaryKeyFields.Count - 1
                strSQL.AppendFormat("{0} = {1} AND ", m_PrimaryKeyFields(i), SQLServerStrLocal(PKValueList(i), True))
            Next

            ' Get rid of last AND
            strSQL.Remove(strSQL.Length - 5, 5)

            Return strSQL.ToString
        End If

    End Function

    ' Load Data from first row of SQL Resultset
    Protected Function LoadBusinessObjectForSQL(ByVal strSQL As String) As Boolean

        If DBEngine Is Nothing Then
            Return False
        Else
            Dim ListResults As Calrevel.Data.DCList = Nothing

            ' Gets the database results into the DataTable object
            If DBEngine.GetList(strSQL, ListResults) Then
                Return LoadBusinessObjectFromDCList(ListResults)
            Else
                Return False
            End If
        End If

    End Function

    '  load the datatable from an existing DC list object, initialize to the first record
    Public Function LoadBusinessObjectFromDCList(ByRef objDCList As Calrevel.Data.DCList) As Boolean

        ' Clears any existing data in the datatable object
        Clear()

        ' Sets the current row to the first row
        Me.m_intCurrentRow = System.Math.Min(0, objDCList.DataTable.Rows.Count - 1)

        ' if this is not a child object, then load the datatable otherwise it is provided by the parent
        If m_DataTable Is Nothing OrElse m_parent Is Nothing Then
            m_DataTable = objDCList.DataTable.Clone
        End If

        If m_intCurrentRow >= 0 Then
            ' assign the first row only
            DataTable.ImportRow(objDCList.DataTable.Rows(m_intCurrentRow))
        End If

        If Not m_dictPrSetFields.ContainsKey(Me.m_intCurrentRow) Then
            m_dictPrSetFields.Add(Me.m_intCurrentRow, Me.GetFieldDelimiter)
        End If

        OnAfterLoadBusinessObject()

        Return True

    End Function

    '  load the datatable from an existing DC list object, initialize to the indexed record
    Public Function LoadBusinessObjectFromDCList(ByRef objDCList As Calrevel.Data.DCList, index As Integer) As Boolean

        ' check input
        If objDCList Is Nothing Then
            Throw New ArgumentNullException("dcList")
        ElseIf index < 0 Then
            Throw New ArgumentOutOfRangeException("rowIndex")
        ElseIf index > objDCList.RowCount - 1 Then
            Throw New ArgumentOutOfRangeException("rowIndex")
        End If

        ' if this is not a child object, then load the datatable otherwise it is provided by the parent
        If m_DataTable Is Nothing _
            OrElse m_parent Is Nothing Then
            m_DataTable = objDCList.DataTable.Clone
        End If

        ' copy the datatable row given by the index
        DataTable.ImportRow(objDCList.DataTable.Rows(index))

        ' Sets the current row to the row just copied (the last one of a child's kept table)
        Me.m_intCurrentRow = DataTable.Rows.Count - 1

        If Not m_dictPrSetFields.ContainsKey(Me.m_intCurrentRow) Then
            m_dictPrSetFields.Add(Me.m_intCurrentRow, Me.GetFieldDelimiter)
        End If

        OnAfterLoadBusinessObject()

        Return True

    End Function

    Public Sub LoadDataForDatabaseRecord(ByVal FileTableName As String, ByVal FileIDFieldName As List(Of String), ByVal FileCurrentID As Object)

        ' Initiates the Data Pack into the class
        InitDataPack(FileTableName, FileIDFieldName, DBEngine)

        ' Loads the Data into the Pack based on the ID Passed
        Me.Load(FileCurrentID)


    End Sub

    Public Sub LoadDataForDatabaseRecord(ByVal FileTableName As String, ByVal FileIDFieldName As String, ByVal FileCurrentID As String)
        Dim fileIds As New List(Of String)

        fileIds.Add(FileIDFieldName)

        LoadDataForDatabaseRecord(FileTableName, fileIds, FileCurrentID)
    End Sub
    Protected Overridable Sub OnAfterLoadBusinessObject()

    End Sub

#End Region

#Region " New Record Generation Methods "

    Public Overloads Sub Save(ByVal Mode As SaveMode)

        Dim strSave As String = ""

        Select Case Mode
            Case SaveMode.DELETE
                strSave = "DELETE"
            Case SaveMode.INSERT
                strSave = "INSERT"
            Case SaveMode.UPDATE
                strSave = "UPDATE"
            Case SaveMode.AUTODETECT
                strSave = "AUTODETECT"
        End Select

        Save(strSave, Nothing)

    End Sub

    Public Overloads Sub Save(ByVal sMode As String)

        Save(sMode, Nothing)

    End Sub

    Public Overloads Sub Save(ByVal sMode As String, ByVal AdditionalSQLStatements As List(Of String))

        ' Convert any special AUTODETECT save mode into INSERT or UPDATE mode if necessary
        If UCase(sMode) = "AUTODETECT" Then
            sMode = AutoDetectMode()
        End If

        SaveIntoExecBuffer(sMode, AdditionalSQLStatements)

        ' * Save the data into the DB
        Try
            ExecuteBuffer(sMode)

        Finally

            ' Clear only if specified to do so (otherwise derived classes could never render adjustments to data)
            If ClearFieldsAfterSave Then m_dictPrSetFields.Clear()

        End Try

    End Sub

    Protected Sub SaveIntoExecBuffer(sMode As String, AdditionalSQLStatements As List(Of String))

        Dim strQuery As String = ""

        ' Convert any special AUTODETECT save mode into INSERT or UPDATE mode if necessary
        If UCase(sMode) = "AUTODETECT" Then
            sMode = AutoDetectMode()
        End If

        ' Check for a primary key value in Edit/Delete Mode
        Select Case sMode
            Case "E", "D", "UPDATE", "DELETE"
                If Not Me.PrimaryKeyHasValue Then
                    Throw New BusinessObjectSaveException(ERRMSG_MISSINGARGS, Calrevel.Data.DBErrorType.MISSING_ARGS_ERROR, DBEngine.DBErrorNumbers)
                End If
        End Select

        ' Reload the column information if the current table was modified since it was last used
        If Me.TableName <> m_strColumnInfoCurrentTable Then
            GetTableStructureInfo()
            m_strColumnInfoCurrentTable = Me.TableName
        End If

        ' Clear any previous buffer
        ClearBuffer()

        ' Clear any previous ID
        Me.LastIdentityPK = -1

        Select Case sMode
            Case ADD_MODE, COPY_MODE, "INSERT"
                OnBeforeSaveBusinessObject("INSERT", AdditionalSQLStatements)

                ' Buffer Insert Query
                Me.InsertRecord()

                AddAdditionalSSQLStatementsToBuffer(AdditionalSQLStatements)

                strQuery = "I"

            Case EDIT_MODE, "UPDATE"
                OnBeforeSaveBusinessObject("UPDATE", AdditionalSQLStatements)

                ' Buffer Update Query
                Me.UpdateRecord()

                AddAdditionalSSQLStatementsToBuffer(AdditionalSQLStatements)

                strQuery = "U"

            Case DELETE_MODE, "DELETE"
                OnBeforeSaveBusinessObject("DELETE", AdditionalSQLStatements)

                AddAdditionalSSQLStatementsToBuffer(AdditionalSQLStatements)

                ' Buffer Delete Query
                Me.DeleteRecord()

                strQuery = "D"

            Case Else
                ' Flag that the Method Mode was not passed
                Throw New BusinessObjectSaveException("Mode was not passed to BusinessObject SAVE Method", Calrevel.Data.DBErrorType.MISSING_ARGS_ERROR, DBEngine.DBErrorNumbers)
        End Select

    End Sub

    Private Sub AddAdditionalSSQLStatementsToBuffer(AdditionalSQLStatements As List(Of String))
        If (Not AdditionalSQLStatements Is Nothing) AndAlso AdditionalSQLStatements.Count > 0 Then
            For Each sqlStatement As String In AdditionalSQLStatements
                If Not String.IsNullOrEmpty(sqlStatement) Then
                    AddToBuffer(sqlStatement)
                End If
            Next

        End If
    End Sub

    Protected Function ReplacePKTags(SQLStatement As String, IsInsertMode As Boolean) As String

        If SQLStatement.Contains(PK_FIELD_TAG) Then

            ' Special condition of [PK] must be replaced by the last identity column or by the first pk set
            If PKCreateMode = PrimaryKeyCreateMode.SQLIDENTITY Then
                If IsInsertMode Then
                    ' for insert, replace the PK special characters with last generated value
                    Return SQLStatement.Replace(PK_FIELD_TAG, SQLServerStrLocal(LastIdentityPK, True))
                Else
                    ' otherwise replace the characters with the pk code
                    Return SQLStatement.Replace(PK_FIELD_TAG, SQLServerStrLocal(Pr(m_PrimaryKeyFields(0)), True))
                End If
            Else
                Return SQLStatement.Replace(PK_FIELD_TAG, SQLServerStrLocal(Pr(m_PrimaryKeyFields(0)), True))
            End If

        Else

            ' Return original if there was no placeholder
            Return SQLStatement

        End If

    End Function

    Protected Function ReplaceDelegateTags(SQLStatement As String) As String

        Dim tmp As String = SQLStatement
        Dim key As String

        For Each key In PlaceHolderDelegates.Keys

            If tmp.Contains(key) Then
                tmp = tmp.Replace(key, PlaceHolderDelegates(key).Invoke(Me))
            End If

        Next

        Return tmp

    End Function

    Protected Overridable Sub ExecuteBuffer(sMode As String)

        If DBEngine Is Nothing Then
            Return
        Else
            If Not Me.WriteData(sMode) Then

                ' For Save Errors use the sMode property to determine what type of error to raise
                If IsInsertMode(sMode) Then
                    ' Flag Save error
                    Throw New BusinessObjectSaveException(ERRMSG_ADD & " - Please consult the DB Engine Error Log for more details.", DBEngine.DBErrorType, DBEngine.DBErrorNumbers)
                ElseIf sMode = "E" Or sMode = "UPDATE" Then
                    ' Flag Update error
                    Throw New BusinessObjectSaveException(ERRMSG_SAVE & " - Please consult the DB Engine Error Log for more details.", DBEngine.DBErrorType, DBEngine.DBErrorNumbers)
                ElseIf sMode = "D" Or sMode = "DELETE" Then
                    ' Flag Error relating to delete record
                    If DBEngine.DBErrorType = Calrevel.Data.DBErrorType.FK_CONSTRAINT Then
                        ' Entity record is probably referenced by the FK in another table
                        Throw New BusinessObjectSaveException(ERRMSG_DELETE_CONSTRAINT, DBEngine.DBErrorType, DBEngine.DBErrorNumbers)
                    Else
                        Throw New BusinessObjectSaveException(ERRMSG_DELETE & " - Please consult the DB Engine Error Log for more details.", DBEngine.DBErrorType, DBEngine.DBErrorNumbers)
                    End If

                End If
            Else
                ' Successfull insert
                If IsInsertMode(sMode) Then

                    ' store the generated identity value on the object
                    If m_PKCreateMode = PrimaryKeyCreateMode.SQLIDENTITY AndAlso Me.PrimaryKeyFields.Count > 0 _
                                                      AndAlso Me.PrimaryKeyFields.Item(0) <> "" AndAlso Me.PrimaryKeyFields.Count = 1 Then
                        Me.PrSet(PrimaryKeyFields(0), LastIdentityPK)

                    End If

                End If

            End If
        End If

    End Sub

    Private Function IsInsertMode(SaveMode As String) As Boolean
        Select Case SaveMode
            Case "A", "C", "INSERT"
                Return True
        End Select

        Return False
    End Function

    Public Function WriteData(Optional ByVal sMode As String = "") As Boolean

        If Not Auditor Is Nothing Then Auditor.DoActionsBeforeDBWrite()


        ' write the buffered SQL to the database
        If Not WriteBuffer(sMode) Then Return False

        ' Save only if Auditing is enabled
        If Not Auditor Is Nothing Then Auditor.WriteAuditDetails()

        Return True

    End Function


    ' Buffers the Update SQL query for the changed fields
    Protected Overridable Sub UpdateRecord()

        Dim strSQL As String = ""

        If Me.PrimaryKeyFields.Count = 0 Then
            Throw New ApplicationException("No Primary Keys have been added using the SetPrimaryKeyMethod")
        Else

            ' Allow stored procedures to perform updates
            If m_strSPUpdate = "" Then

                ' Standard SQL-based update
                Dim blnHasChangedFields As Boolean = False

                Dim strTempSQL As New System.Text.StringBuilder("UPDATE ")
                strTempSQL.AppendFormat("{0} SET ", Me.TableName)

                For Each strFieldName As String In GetChangedProperties()
                    If Me.TableColumnInfo.ContainsKey(strFieldName) AndAlso Not PrimaryKeyFields.Contains(strFieldName) Then
                        strTempSQL.AppendFormat("{0} = {1}, ", strFieldName, SQLServerStrLocal(Pr(strFieldName), False))

                        ' Mark this so it will be used
                        blnHasChangedFields = True
                    End If
                Next

                ' Only update record if at least one field has changed
                If Not blnHasChangedFields Then
                    Return
                End If

                ' Strip out last comma
                strTempSQL.Remove(strTempSQL.Length - 2, 2)

                ' Build where clause - none can result if the table has no primary key column(s)
                strTempSQL.Append(GetWhereClause())

                strSQL = strTempSQL.ToString

                '   Add the Update SQL line to the execution buffer
                AddToBuffer(strSQL)

            Else
                strSQL = GetSPExecStatement(m_strSPUpdate, m_dictSPUpdate)

                '   Add the Update SP to the execution buffer
                AddToBuffer(m_strSPUpdate, m_dictSPUpdate)

            End If
        End If

        ' save audit if required
        If Not Auditor Is Nothing Then AddToAuditor("U", strSQL)

    End Sub

    Private m_strSPInsert As String = ""
    Private m_dictSPInsert As Dictionary(Of String, String) = Nothing
    Private m_strSPUpdate As String = ""
    Private m_dictSPUpdate As Dictionary(Of String, String) = Nothing

    ' Buffers the Insert SQL query
    Protected Overridable Sub InsertRecord()

        ' Set the Primary Key for record
        Dim strCode As String = ""
        Dim strSQL As String = ""

        If (Me.PKCreateMode = PrimaryKeyCreateMode.AUTOCREATESTANDARD) OrElse _
           (Me.PKCreateMode = PrimaryKeyCreateMode.ALPHANUMERIC) OrElse _
           (Me.PKCreateMode = PrimaryKeyCreateMode.FILLGAPS) Then
            If Me.m_PrimaryKeyFields.Count <> 1 Then
                Throw New ApplicationException("Cannot autocreate a Primary Key. - Please consult the DB Engine Error Log for more details.")
            Else
                strCode = Me.GetNextPKCode(Me.TableName, PrimaryKeyFields(0), False)
                Me.PrSet(Me.m_PrimaryKeyFields(0), strCode)
            End If

        End If

        ' Allow stored procedures to perform inserts
        If m_strSPInsert = "" Then

            Dim strFields As System.Text.StringBuilder = New System.Text.StringBuilder
            Dim strValues As System.Text.StringBuilder = New System.Text.StringBuilder
            Dim blnIsPK As Boolean

            ' Create start of SQL Insert statement
            strFields.AppendFormat("INSERT INTO {0} (", Me.TableName)

            ' Add the rest of the fields to the Insert statement
            For Each strFieldName As String In GetChangedProperties()

                ' Table column must first exist before it can be added to the final statement
                If TableColumnInfo.ContainsKey(strFieldName) Then

                    ' Check if it is a Primary Key field
                    blnIsPK = Me.PrimaryKeyFields.Contains(strFieldName)

                    ' Skip adding PK field when using SQLIDENTITY since it will be autogenerated by the SQL database
                    If Not blnIsPK OrElse PKCreateMode <> PrimaryKeyCreateMode.SQLIDENTITY Then
                        strFields.AppendFormat("{0}, ", strFieldName)
                        strValues.AppendFormat("{0}, ", SQLServerStrLocal(Pr(strFieldName), blnIsPK))
                    End If
                End If
            Next

            ' Remove last comma
            strFields.Remove(strFields.Length - 2, 2)
            strValues.Remove(strValues.Length - 2, 2)

            ' Add fields/values to the SQL string
            strFields.AppendFormat(") VALUES ({0})", strValues.ToString)
            strSQL = strFields.ToString

            '   Add the Insert SQL line to the execution buffer
            AddToBuffer(strSQL)

        Else
            strSQL = GetSPExecStatement(m_strSPInsert, m_dictSPInsert)
            AddToBuffer(m_strSPInsert, m_dictSPInsert)

        End If

        ' save audit if required
        If Not Auditor Is Nothing Then AddToAuditor("I", strSQL)

    End Sub

    Private m_strSPDelete As String = ""
    Private m_dictSPDelete As Dictionary(Of String, String) = Nothing

    ' Buffers the delete statement
    Protected Overridable Sub DeleteRecord()

        Dim strSQL As New System.Text.StringBuilder
        Dim strWhere As String = ""

        ' Allow stored procedures to perform deletes
        If m_strSPDelete = "" Then
            ' Create the delete SQL
            strSQL.AppendFormat("DELETE {0} FROM {0}", Me.TableName)

            ' Build where clause - none can result if the table has no primary key column(s)
            strSQL.Append(GetWhereClause())

            AddToBuffer(strSQL.ToString)

        Else
            strSQL.Append(GetSPExecStatement(m_strSPDelete, m_dictSPDelete))
            AddToBuffer(m_strSPDelete, m_dictSPDelete)

        End If

        ' save audit if required
        If Not Auditor Is Nothing Then AddToAuditor("D", strSQL.ToString)

    End Sub


    ' Checks the current Primary Key Code and based on that Code either returns the 'UPDATE' or 'INSERT' Mode
    Private Function AutoDetectMode() As String

        Dim strFinal As String = "INSERT"

        If DBEngine Is Nothing Then Return strFinal

        ' Check if the primary key code was already used
        Dim objRecCount As Object = DBEngine.GetValue(Me.TableName, " Count(*) as RecCount ", GetWhereClause)

        ' Check if record already exists based on the given code
        If Not objRecCount Is Nothing Then
            If CInt(objRecCount) > 0 Then
                strFinal = "UPDATE"
            End If
        End If

        Return strFinal

    End Function

#End Region

#Region " Primary Key Code Methods "

    ' Alias method for GetNextPKCode
    Public Function GetNewCode(ByRef TableName As String, ByRef CodeField As String, _
                               Optional ByVal excludePreviousCodesRequested As Boolean = False _
                              ) As String
        Return GetNextPKCode(TableName, CodeField, excludePreviousCodesRequested)
    End Function

    ' Gets the Next Primary Key Code based on the Last code entered (Increments last code by 1)
    '    -- the largest int64 value is 9223372036854775807
    Protected Overridable Function GetNextPKCode(ByRef TableName As String, ByRef CodeField As String, _
                                                 Optional ByVal excludePreviousCodesRequested As Boolean = False) As String

        Dim blnFirstCode As Boolean
        Try

            If DBEngine Is Nothing Then Return ""

            blnFirstCode = False

            If (TableName = "") Or (CodeField = "") Then
                Return String.Empty

            ElseIf Me.PrimaryKeyFields.Count <> 1 Then
                Return String.Empty

            Else

                ' start: buffer coding to enable multiple pk codes between save calls
                Dim lookupTableFieldKey As String = String.Format("{0}|{1}", TableName, CodeField)
                Dim currentPkCodes As Dictionary(Of String, String) = Nothing
                Dim bufferedPkCodes As Dictionary(Of String, String) = Nothing


                If Not String.IsNullOrEmpty(lookupTableFieldKey) Then
                    If Not m_dictTableFieldUsedPKCodes.ContainsKey(lookupTableFieldKey) Then
                        m_dictTableFieldUsedPKCodes.Add(lookupTableFieldKey, New Dictionary(Of String, String))
                    End If

                    currentPkCodes = m_dictTableFieldUsedPKCodes(lookupTableFieldKey)

                    If Not _dictTableFieldBufferedPKCodes.ContainsKey(lookupTableFieldKey) Then
                        _dictTableFieldBufferedPKCodes.Add(lookupTableFieldKey, New Dictionary(Of String, String))
                    End If

                    bufferedPkCodes = _dictTableFieldBufferedPKCodes(lookupTableFieldKey)

                End If

                If bufferedPkCodes.Keys.Count > 0 Then
                    For Each pk As String In bufferedPkCodes.Keys
                        bufferedPkCodes.Remove(pk)
                        Return pk

                    Next
                End If

                ' end: buffer coding

                ' start: allow use of server side stored procedure method for autopk generation

                If PKCreateMode = PrimaryKeyCreateMode.ALPHANUMERIC Then

                    Const PK_MODULES As Integer = 36
                    If KeysToSelect < 1 Then
                        Throw New ApplicationException("A new unique key could not be auto generated for this record.")
                    End If

                    Dim newCode As String = Nothing
                    Dim usedKeys As String = String.Empty
                    If excludePreviousCodesRequested Then
                        usedKeys = GetUsedPkCodes(lookupTableFieldKey)
                    End If

                    Dim sqlSelect As New Text.StringBuilder
                    Dim procedureName As String = "spGetNextVarcharId"

                    sqlSelect.AppendFormat("exec sp_executesql N'dbo.{0} ", procedureName)
                    sqlSelect.AppendFormat(" @table=''{0}'', ", TableName)
                    sqlSelect.AppendFormat(" @column=''{0}'', ", CodeField)
                    sqlSelect.AppendFormat(" @base={0}, ", PK_MODULES)
                    sqlSelect.AppendFormat(" @servedKeys=''{0}'', ", usedKeys)
                    sqlSelect.AppendFormat(" @keysRequested={0}' ", KeysToSelect)

                    Dim strSQL As String = sqlSelect.ToString
                    Dim dcList As Calrevel.Data.DCList = Nothing

                    If Not DBEngine.GetList(strSQL, dcList) Then
                        Throw New ApplicationException("A new unique key could not be auto generated for this record.")

                    ElseIf dcList.RowCount = 0 Then
                        Throw New ApplicationException("A new unique key could not be auto generated for this record.")

                    Else

                        While dcList.MoveNext

                            newCode = CStr(dcList.FieldValue(0))
                            If Not bufferedPkCodes.ContainsKey(newCode) Then
                                bufferedPkCodes.Add(newCode, newCode)
                            End If

                        End While

                        If excludePreviousCodesRequested AndAlso Not currentPkCodes.ContainsKey(newCode) Then
                            currentPkCodes.Add(newCode, newCode)
                        End If

                        For Each pk As String In bufferedPkCodes.Keys
                            bufferedPkCodes.Remove(pk)
                            Return pk

                        Next

                        Throw New ApplicationException("A new unique key could not be auto generated for this record.")
                    End If

                End If

                If PKCreateMode = PrimaryKeyCreateMode.FILLGAPS Then

                    Const PK_MODULES As Integer = 10
                    If KeysToSelect = 0 Then
                        KeysToSelect = 1
                    End If

                    Dim newCode As String = Nothing
                    Dim usedKeys As String = String.Empty

                    Dim sqlSelect As New Text.StringBuilder
                    Dim procedureName As String = "spGetNextVarcharId"

                    sqlSelect.AppendFormat("exec sp_executesql N'dbo.{0} ", procedureName)
                    sqlSelect.AppendFormat(" @table=''{0}'', ", TableName)
                    sqlSelect.AppendFormat(" @column=''{0}'', ", CodeField)
                    sqlSelect.AppendFormat(" @base={0}, ", PK_MODULES)
                    sqlSelect.AppendFormat(" @servedKeys=''{0}'', ", usedKeys)
                    sqlSelect.AppendFormat(" @keysRequested={0}' ", KeysToSelect)

                    Dim strSQL As String = sqlSelect.ToString
                    Dim dcList As Calrevel.Data.DCList = Nothing

                    If Not DBEngine.GetList(strSQL, dcList) Then
                        Throw New ApplicationException("A new unique key could not be auto generated for this record.")

                    ElseIf dcList.RowCount = 0 Then
                        Throw New ApplicationException("A new unique key could not be auto generated for this record.")

                    Else

                        While dcList.MoveNext

                            newCode = CStr(dcList.FieldValue(0))
                            If Not bufferedPkCodes.ContainsKey(newCode) Then
                                bufferedPkCodes.Add(newCode, newCode)
                            End If

                        End While

                        For Each pk As String In bufferedPkCodes.Keys
                            bufferedPkCodes.Remove(pk)
                            Return pk

                        Next

                        Throw New ApplicationException("A new unique key could not be auto generated for this record.")
                    End If

                End If

                ' use the server procedure when at least one key is to be selected
                If KeysToSelect > 0 Then
                    Return GetNextPKBlock(TableName, CodeField, bufferedPkCodes, currentPkCodes, excludePreviousCodesRequested)
                End If

                ' end: allow use of server side stored procedure method for autopk generation


                Dim PKWidth As Integer
                Dim strQuery As String = "SELECT CHARACTER_MAXIMUM_LENGTH " & _
                                          " FROM INFORMATION_SCHEMA.COLUMNS " & _
                                          " WHERE TABLE_NAME = " & SQLServerStrLocal(TableName, False) & _
                                          " AND COLUMN_NAME = " & SQLServerStrLocal(CodeField, False)

                Dim strNumericLength As Object = DBEngine.GetValue(strQuery)

                ' Default the PK length to 10
                PKWidth = 10
                If Not strNumericLength Is Nothing Then
                    If IsNumeric(strNumericLength) Then
                        PKWidth = CInt(strNumericLength)
                    End If
                End If

                Dim PKLen As Integer = PKWidth
                Dim strSQLSelect As String = ""
                Dim objResult As Object = Nothing
                Dim strBranchCode As String = ""

                Dim theNewCode As Decimal = 0

                If Me.IncludeBranchCodeInKey Then

                    ' Prefix the key with the Branch Code
                    strBranchCode = GetEffectiveBranchCode()
                    PKLen -= strBranchCode.Length
                    If PKWidth < 3 OrElse PKLen < 1 Then Throw New ApplicationException("A new unique key could not be auto generated for this record. The Branch Code length would not allow sufficient space for a unique numeric identifier to be generated.")

                    strSQLSelect = " REPLACE(STR(ISNULL(MAX(CONVERT(BIGINT, SUBSTRING(" & CodeField & ", " & strBranchCode.Length + 1 & ", " & PKLen & "))),0)+1, " & PKLen & ", 0),' ', '0') as NewPK "
                    objResult = DBEngine.GetValue(TableName, strSQLSelect, "SUBSTRING(" & CodeField & ", 0, " & strBranchCode.Length + 1 & ") = " & SQLServerStrLocal(strBranchCode, False))
                Else

                    ' If the Branch Code need not be included then simply increment the last value in the primary key 
                    strSQLSelect = " REPLACE(STR(ISNULL(MAX(CONVERT(BIGINT," & CodeField & ")),0)+1, " & PKLen & ", 0),' ', '0') as NewPK "
                    objResult = DBEngine.GetValue(TableName, strSQLSelect, CodeField & " NOT LIKE '%[^0-9]%'")
                End If

                ' Establish whether there was no previous pk code
                If objResult Is Nothing OrElse (IsDBNull(objResult)) OrElse (Not IsNumeric(objResult)) Then

                    blnFirstCode = True

                Else

                    theNewCode = Convert.ToDecimal(objResult)

                    If Not currentPkCodes Is Nothing Then

                        If excludePreviousCodesRequested AndAlso currentPkCodes.ContainsKey(strBranchCode + objResult) Then
                            While currentPkCodes.ContainsKey(strBranchCode + objResult)
                                ' increment the whole number as it exists
                                theNewCode += 1
                                ' pad the new value as a string to produce the new code string
                                objResult = New String("0"c, PKLen - theNewCode.ToString.Length) & theNewCode
                            End While
                        End If

                    End If

                    If Not m_blnPKPadding AndAlso IsNumeric(objResult.ToString) Then
                        ' unpad as text for return value
                        objResult = Long.Parse(objResult.ToString).ToString
                    End If

                    ' check whether the code is already in use
                    If Me.IncludeBranchCodeInKey Then
                        blnFirstCode = PKValueExists(TableName, CodeField, strBranchCode & objResult.ToString)
                    Else
                        blnFirstCode = PKValueExists(TableName, CodeField, objResult)
                    End If

                End If

                ' look for the first free code in the existing numeric codes
                If blnFirstCode Then

                    If Me.IncludeBranchCodeInKey Then
                        strQuery = "SELECT Convert(NUMERIC, SUBSTRING(" & CodeField & ", " & strBranchCode.Length + 1 & ", " & PKLen & ")) as PK_ID   FROM " & TableName & _
                                    "  WHERE SUBSTRING(" & CodeField & ", 1, " & strBranchCode.Length & ") = " & SQLServerStrLocal(strBranchCode, False) & _
                                    " ORDER BY PK_ID asc"
                    Else
                        strQuery = "SELECT Convert(NUMERIC, " & CodeField & ") as PK_ID   FROM " & TableName & _
                                    "  WHERE IsNumeric(" & CodeField & ") = 1  AND PATINDEX('%[^0-9]%', " & CodeField & ") = 0 ORDER BY PK_ID asc"
                    End If

                    Dim codeList As Calrevel.Data.DCList = Nothing
                    Dim previousCode As Decimal = 0
                    Dim blnGapFound As Boolean = False
                    Dim gapCodes As New List(Of Decimal)

                    If DBEngine.GetList(strQuery, codeList) AndAlso Not codeList Is Nothing AndAlso codeList.RowCount > 0 Then
                        codeList.MoveNext()
                        previousCode = CDec(codeList.FieldValueNoNull("PK_ID", 0))

                        While codeList.MoveNext
                            theNewCode = CDec(codeList.FieldValueNoNull("PK_ID", 0))

                            If theNewCode - previousCode > 1 Then
                                theNewCode = previousCode + 1
                                blnGapFound = True
                                gapCodes.Add(theNewCode)
                                If Not excludePreviousCodesRequested Then
                                    Exit While
                                End If
                            End If

                            previousCode = theNewCode
                        End While
                    End If

                    If Not blnGapFound Then
                        theNewCode += 1
                    ElseIf excludePreviousCodesRequested AndAlso Not currentPkCodes Is Nothing Then
                        For Each gapCode As Decimal In gapCodes
                            If Not currentPkCodes.ContainsKey(CStr(gapCode)) Then
                                theNewCode = gapCode
                                Exit For
                            End If
                        Next
                    End If

                    If Not m_blnPKPadding Then
                        objResult = theNewCode.ToString
                    Else
                        objResult = New String("0"c, PKLen - theNewCode.ToString.Length) & theNewCode
                    End If

                End If

                ' restore branchcode on returned key value
                If Me.IncludeBranchCodeInKey Then

                    objResult = strBranchCode & objResult

                End If

                ' Fails if key is null, already exists or extends beyond pk width limit for the table
                If (objResult Is Nothing) OrElse (PKValueExists(TableName, CodeField, objResult)) OrElse (CStr(objResult).Length > PKWidth) Then
                    Throw New ApplicationException("A new unique key could not be auto generated for this record.")

                ElseIf currentPkCodes Is Nothing OrElse (excludePreviousCodesRequested AndAlso currentPkCodes.ContainsKey(CStr(objResult))) Then
                    Throw New ApplicationException("A new unique key could not be auto generated for this record.")

                Else

                    If (excludePreviousCodesRequested AndAlso Not currentPkCodes.ContainsKey(CStr(objResult))) Then
                        currentPkCodes.Add(CStr(objResult), CStr(objResult))
                    End If

                    Return objResult.ToString

                End If

            End If

        Catch ex As Exception

            Throw New ApplicationException("A new unique key could not be auto generated for this record.")
        End Try

    End Function

    Private Function GetNextPKBlock(ByVal tableName As String, _
                                    ByVal codeField As String, _
                                    ByVal bufferedCodes As Dictionary(Of String, String), _
                                    ByVal usedCodes As Dictionary(Of String, String), _
                                    ByVal excludePreviousCodesRequested As Boolean) As String

        Dim sqlSelect As New Text.StringBuilder
        Dim procedureName As String = "spGetNextUniqueKey"

        sqlSelect.AppendFormat("exec sp_executesql N'dbo.{0} ", procedureName)
        sqlSelect.AppendFormat(" @tableName=''{0}'', ", tableName)
        sqlSelect.AppendFormat(" @columnName=''{0}'', ", codeField)
        sqlSelect.AppendFormat(" @numberRequired={0}' ", KeysToSelect)

        Using keyReader As Calrevel.Data.IDCDataReader = DBEngine.OpenReader(sqlSelect.ToString)
            If keyReader Is Nothing Then
                Throw New ApplicationException("A new unique key could not be auto generated for this record.")

            Else
                Dim lastUniqueKey As String = Nothing

                While keyReader.Read
                    lastUniqueKey = keyReader.GetString(0)

                    Dim keyLength As Integer = lastUniqueKey.Length

                    For i As Integer = 0 To KeysToSelect - 1
                        Dim nextKeyNumber As Integer = Convert.ToInt32(lastUniqueKey) + i
                        Dim nextKey As String = nextKeyNumber.ToString.PadLeft(keyLength, "0"c)

                        If Not bufferedCodes.ContainsKey(nextKey) Then
                            bufferedCodes.Add(nextKey, nextKey)
                        End If

                    Next

                End While

                If excludePreviousCodesRequested AndAlso Not usedCodes.ContainsKey(lastUniqueKey) Then
                    usedCodes.Add(lastUniqueKey, lastUniqueKey)
                End If

                For Each bufferedKey As String In bufferedCodes.Keys
                    bufferedCodes.Remove(bufferedKey)
                    Return bufferedKey
                Next

                Throw New ApplicationException("A new unique key could not be auto generated for this record.")

            End If
        End Using

    End Function

    ' - - - - - - - - - - - - - - - - -
    ' Returns the effective branch code
    '  -- the branch code is cached so that it is available for computing all new keys
    ' - - - - - - - - - - - - - - - - -
    Dim m_strBranchCode As String = ""

    Private Function GetEffectiveBranchCode() As String

        If String.IsNullOrEmpty(m_strBranchCode) Then
            ' Gets the Branchcode either from the tblConfigure or from tblCinema
            If CStr(DBEngine.GetValueNoNull("tblConfigure", "Configure_strValue", "UPPER(Configure_strName) = 'HEADOFFICEFLAG'", "N")).ToUpper.Substring(0, 1) = "Y" Then
                m_strBranchCode = "HO"
            Else
                m_strBranchCode = CStr(DBEngine.GetValueNoNull("tblCinema", "Top 1 Cinema_strBranchNo as Cinema_strBranchNo", "", "")).Trim
            End If
        End If

        Return m_strBranchCode

    End Function

    ' Checks if the Primary Key Value already exists within the table
    Private Function PKValueExists(ByVal TableName As String, ByVal CodeField As String, ByVal objCode As Object) As Boolean

        Dim intRecCount As Integer = CNull(DBEngine.GetValue(TableName, "Count(*) as RecCount", CodeField & " = " & Calrevel.Data.DCEngine.SQLServerStr(objCode)), 0)

        If intRecCount Then
            Return True
        Else
            Return False
        End If

    End Function

    ' Event fired from the save routine before the record is saved to the database
    '   -- Use this event to add values that cannot be set through the field interface 
    '        (i.e. calculated values applied at save time only)
    Protected Overridable Sub OnBeforeSaveBusinessObject(ByVal strSaveMode As String, _
                                          ByRef AdditionalSQL As List(Of String))

    End Sub

#End Region

#Region " Stored Procedure Execution Methods "

    ' Load Data from first row of resultset of the SP with the PK Value(s) as input parameters
    Protected Function LoadBusinessObjectForSP(SPName As String, SPParamMap As Dictionary(Of String, String), PKValueList As List(Of Object)) As Boolean

        If DBEngine Is Nothing Then
            Return False
        Else
            Dim objDCList As Calrevel.Data.DCList = Nothing
            If DBEngine.GetList(SPName, ConvertPKParams(SPParamMap, PKValueList), objDCList) Then
                Return LoadBusinessObjectFromDCList(objDCList)
            Else
                Return False
            End If
        End If

    End Function

    ' Generate SP Execution Sentence based on the current values of the parameters of the procedure
    Private Function GetSPExecStatement(SPName As String, SPParamMap As Dictionary(Of String, String)) As String

        Dim strSQL As New System.Text.StringBuilder("")
        Dim strParamName As String = ""
        Dim spParamNames As List(Of String) = GetProcedureParamNames(SPName)

        ' Assign params that are saved in the PropertyDictionary
        If Not spParamNames Is Nothing AndAlso spParamNames.Count > 0 Then
            For Each strPropertyName As String In PropertyDictionary.Keys
                ' If the Property name matches a param name, then add it to the SQL generated 
                strParamName = GetSPParamName(strPropertyName, SPParamMap)
                If spParamNames.Contains(strParamName) Then
                    If strSQL.Length > 0 Then strSQL.Append(", ")

                    ' Append parameter and its value
                    strSQL.AppendFormat(" {0} = {1}", strParamName, SQLServerStrLocal(Pr(strPropertyName), False))
                End If
            Next
        End If

        ' Assign special values (values that are not in the datatable)
        For Each strPropertyName As String In m_dictSpecialValues.Keys
            ' Remove the row part of the key
            strPropertyName = strPropertyName.Substring((Me.m_intCurrentRow & Me.GetFieldDelimiter).Length)

            ' if a property has already been assigned in the PropertyDictionary, then bypass it here
            strParamName = GetSPParamName(strPropertyName, SPParamMap)
            If spParamNames.Contains(strParamName) AndAlso Not PropertyDictionary.ContainsKey(strPropertyName) Then
                If strSQL.Length > 0 Then strSQL.Append(", ")

                ' Append parameter and its value
                strSQL.AppendFormat(" {0} = {1}", strParamName, SQLServerStrLocal(Pr(strPropertyName), False))
            End If
        Next

        ' Insert EXEC clause at start of statement
        strSQL.Insert(0, "EXEC " & SPName)

        Return strSQL.ToString

    End Function

    ' Executes a stored procedure with the current values of its parameters
    Private Function ExecSP( _
                        SPName As String, _
                        SPParamMap As Dictionary(Of String, String), _
                        ByRef paramList As Calrevel.Data.DCProcedureParam(), _
                        IsInsertMode As Boolean _
                      ) As Boolean

        Dim strParamName As String = ""
        Dim iResultCode As Integer
        Dim paramCount As Integer = 0
        ReDim paramList(paramCount)
        Dim spParamNames As List(Of String) = GetProcedureParamNames(SPName)

        ' Assign params that are saved in the PropertyDictionary
        For Each pPropertyName As String In PropertyDictionary.Keys
            ' If the Property name matches a param name, then add it to the param list
            strParamName = GetSPParamName(pPropertyName, SPParamMap)
            If spParamNames.Contains(strParamName) Then
                ReDim Preserve paramList(paramCount)
                Dim pValue As Object = GetSPParamValue(pPropertyName, IsInsertMode)
                paramList(paramCount) = GetDCParam(pPropertyName, pValue, SPParamMap)
                paramCount += 1
            End If
        Next

        ' Assign special values (values that are not in the datatable)
        For Each strPropertyName As String In m_dictSpecialValues.Keys
            ' Remove the row part of the key
            strPropertyName = strPropertyName.Substring((Me.m_intCurrentRow & Me.GetFieldDelimiter).Length)

            ' if a property has already been assigned in the PropertyDictionary, then bypass it here
            strParamName = GetSPParamName(strPropertyName, SPParamMap)
            If spParamNames.Contains(strParamName) AndAlso Not PropertyDictionary.ContainsKey(strPropertyName) Then
                ReDim Preserve paramList(paramCount)
                Dim pValue As Object = GetSPParamValue(strPropertyName, IsInsertMode)
                paramList(paramCount) = GetDCParam(strPropertyName, pValue, SPParamMap)
                paramCount += 1
            End If
        Next

        ' if the method returns true then check the result code to return a final result
        Try

            If DBEngine.ExecSP(SPName, paramList, iResultCode) Then
                Return (iResultCode = 0)
            Else
                Return False
            End If
        Catch
            Return False
        End Try


    End Function

    Private Function GetSPParamValue(PropertyName As String, _
                                     IsInsertMode As Boolean) As Object

        ' Get the current property value
        Dim pColValue As Object = CNull(Pr(PropertyName), DBNull.Value)

        ' If in INSERT mode and current value is [PK] tag, use the last generated PK Code
        If IsInsertMode AndAlso pColValue.GetType.Equals(GetType(String)) AndAlso pColValue.ToString = PK_FIELD_TAG Then
            If Me.PKCreateMode = PrimaryKeyCreateMode.SQLIDENTITY Then
                pColValue = LastIdentityPK
            Else
                pColValue = Pr(m_PrimaryKeyFields(0))
            End If
        End If

        Return pColValue

    End Function

    ' Generate DCProcedureParam() to pass to DB Stored Procedures based on the PK Value(s)
    Private Function ConvertPKParams(ByVal SPParamMap As Dictionary(Of String, String), ByVal PKValueList As List(Of Object)) As Calrevel.Data.DCProcedureParam()

        Dim SPParameters(PrimaryKeyFields.Count - 1) As Calrevel.Data.DCProcedureParam

        For i As Integer = 0 To m_PrimaryKeyFields.Count - 1
            SPParameters(i) = GetDCParam(m_PrimaryKeyFields(i), PKValueList(i), m_dictSPRead)
        Next

        Return SPParameters

    End Function

    ' Returns the DCProcedure Parameter for a Given Property Name and Value
    '  -- Nothing is passed as DBNull
    Private Function GetDCParam(ByVal PropertyName As String, _
                                ByVal PropertyValue As Object, _
                                ByVal PropertyMapDictionary As Dictionary(Of String, String) _
                               ) As Calrevel.Data.DCProcedureParam

        Dim pColumnValue As Object = PropertyValue
        If pColumnValue Is Nothing Then pColumnValue = DBNull.Value

        Return New Calrevel.Data.DCProcedureParam(GetSPParamName(PropertyName, PropertyMapDictionary), pColumnValue)

    End Function

    ' Returns the SP param for the equivalent property passed in
    '   -- the property name is used if there is no property map defined for it
    Private Function GetSPParamName(PropertyName As String, PropertyMapDictionary As Dictionary(Of String, String)) As String

        Dim paramName As String = PropertyName

        If Not PropertyMapDictionary Is Nothing AndAlso PropertyMapDictionary.ContainsKey(PropertyName) Then
            paramName = PropertyMapDictionary.Item(PropertyName)
        End If

        If Not paramName.StartsWith("@") Then
            paramName = "@" & paramName
        End If

        Return paramName

    End Function

    ' Get the Parameter names for the Stored Procedure
    Private Function GetProcedureParamNames(SPName As String) As List(Of String)

        Dim strSQL As String = "select PARAMETER_NAME " & _
                               "from INFORMATION_SCHEMA.PARAMETERS " & _
                               "where SPECIFIC_NAME = " & Calrevel.Data.DCEngine.SQLServerStr(SPName)
        Dim resultList As Calrevel.Data.DCList = Nothing
        Dim paramList As New List(Of String)

        If DBEngine.GetList(strSQL, resultList) Then
            While resultList.MoveNext
                paramList.Add(CStr(resultList.FieldValueNoNull("PARAMETER_NAME")))
            End While
        End If

        Return paramList

    End Function

    Private Function FindParamValue(ParamName As String, paramList As Calrevel.Data.DCProcedureParam()) As Object

        For Each aParam As Calrevel.Data.DCProcedureParam In paramList
            If aParam.Name = ParamName Then
                Return aParam.Value
            End If
        Next

        Return Nothing

    End Function

#End Region

#Region " SQL Execution Buffers "

    Private Class SQLBufferItem
        Public SQLStatement As String
        Public SPName As String
        Public SPParamMap As Dictionary(Of String, String)
    End Class

    Private m_listSQLBuffer As New List(Of SQLBufferItem)

    ' Executes all the sql statements in the SQL Buffer from first to last line with error checking
    Private Function WriteBuffer(Optional ByVal SaveMode As String = "") As Boolean

        Dim boolFirstExec As Boolean = True
        Dim ownsTansaction As Boolean

        If Parent Is Nothing Then
            ownsTansaction = True
        Else
            ownsTansaction = False
        End If

        Try

            ' Begin transaction if not in a composite save operation as a child of another save operation
            If ownsTansaction Then
                If Not DBEngine.BeginTransaction Then
                    Return False
                End If
            End If

            ' Execute every SQL statement in SQLBuffer list
            For Each pSqlExec As SQLBufferItem In m_listSQLBuffer

                If pSqlExec.SQLStatement <> "" Then
                    ' Replace SQL line's PK tag with the appropriate primary key value and adjust for delegates
                    pSqlExec.SQLStatement = ReplaceDelegateTags(ReplacePKTags(pSqlExec.SQLStatement, IsInsertMode(SaveMode)))

                    ' Execute the sql statement on the current connection
                    If Not DBEngine.Exec(pSqlExec.SQLStatement, IIf(ErrorIfFieldNotExist = False, 0, 1)) Then
                        ' If it is a single unit operation then roll back the transaction
                        If ownsTansaction Then DBEngine.RollBackTransaction()

                        Return False
                    Else
                        ' If in a PK Identity Autocreate Mode then check if Insert Mode
                        If boolFirstExec AndAlso PKCreateMode = PrimaryKeyCreateMode.SQLIDENTITY AndAlso IsInsertMode(SaveMode) Then
                            ' save the PK for the record inserted in the database (a new batch is a new scope,
                            ' so the session's last identity is read)
                            LastIdentityPK = CNull(DBEngine.GetValue("SELECT @@IDENTITY as LastId"), -1)
                        End If
                    End If

                Else
                    ' Execute stored procedure
                    Dim paramList As Calrevel.Data.DCProcedureParam() = Nothing
                    If Not ExecSP(pSqlExec.SPName, pSqlExec.SPParamMap, paramList, IsInsertMode(SaveMode)) Then

                        ' If it is a single unit operation then roll back the transaction
                        If ownsTansaction Then DBEngine.RollBackTransaction()

                        '   Flag method as UNSUCCESSFUL
                        Return False
                    Else
                        ' If in a PK Identity Autocreate Mode then check if Insert Mode
                        If boolFirstExec AndAlso PKCreateMode = PrimaryKeyCreateMode.SQLIDENTITY AndAlso IsInsertMode(SaveMode) Then
                            ' save the PK for the record inserted in the database from the procedure's parameter
                            Dim spParamName As String = GetSPParamName(PrimaryKeyFields(0), pSqlExec.SPParamMap)
                            LastIdentityPK = CNull(FindParamValue(spParamName, paramList), -1)

                            ' if the procedure did not return the value, query this session's last identity
                            If LastIdentityPK <= 0 Then
                                LastIdentityPK = CNull(DBEngine.GetValue("SELECT @@IDENTITY as LastId"), -1)
                            End If
                        End If
                    End If
                End If

                boolFirstExec = False
            Next

            If ownsTansaction Then
                If DBEngine.CommitTransaction() Then
                    Return True
                Else
                    DBEngine.RollBackTransaction()
                    Return False
                End If
            End If


        Catch ex As Exception

            If ownsTansaction Then
                DBEngine.RollBackTransaction()
                Return False
            Else
                Throw
            End If

        Finally
            ' Clear the Buffer to prepare for next Use
            If ownsTansaction Then
                ClearBuffer()
            End If
        End Try

        Return True

    End Function

    ' Clears the list of buffered statements
    Public Sub ClearBuffer()

        m_listSQLBuffer.Clear()

    End Sub

    ' Adds selected SQL line to SQL Buffer of lines to execute 
    Private Sub AddToBuffer(ByVal SQLStatement As String)
        Dim sqlExec As New SQLBufferItem

        sqlExec.SQLStatement = SQLStatement
        m_listSQLBuffer.Add(sqlExec)
    End Sub

    Private Sub AddToBuffer(ByVal SPName As String, ByVal SPParamMap As Dictionary(Of String, String))
        Dim sqlExec As New SQLBufferItem

        sqlExec.SPName = SPName
        sqlExec.SPParamMap = SPParamMap
        m_listSQLBuffer.Add(sqlExec)
    End Sub

    Protected Function GetSQLBuffer() As List(Of String)
        Dim sqlList As New List(Of String)

        ' Take out each SQL statement from the buffer and write it to a string list
        For Each pSQLBuffer As SQLBufferItem In m_listSQLBuffer
            If Not String.IsNullOrEmpty(pSQLBuffer.SQLStatement) Then
                sqlList.Add(pSQLBuffer.SQLStatement)
            Else
                sqlList.Add(GetSPExecStatement(pSQLBuffer.SPName, pSQLBuffer.SPParamMap))
            End If
        Next

        Return sqlList
    End Function

#End Region

#Region " Validation Routine "

    ' Returns the list of errors found in the class' data for the given save mode
    Public Overridable Function IsValid(ByVal strSaveMode As String, Optional ByVal blnUseStrictChecking As Boolean = True) As List(Of BizObjectError)
        Return New List(Of BizObjectError)
    End Function

    Public Class BizObjectError

        ' Complete Error Message String
        Private m_strMessage As String = ""

        ' Error Message ID for language resource file
        Private m_intLangCode As Integer = 0

        ' Name of the Field
        Private m_strDataField As String = ""

        ' An array of all the fields 
        Private m_MsgFieldsArray() As String = Nothing

        Public Property MsgFieldsArray() As String()
            Get
                Return m_MsgFieldsArray
            End Get
            Set(ByVal Value As String())
                m_MsgFieldsArray = Value
            End Set
        End Property
        ' Get/Set the Error Message returned
        Public Property Message() As String
            Get
                Return m_strMessage
            End Get
            Set(ByVal Value As String)
                m_strMessage = Value
            End Set
        End Property

        ' Get/Set the Error Lang code
        Public Property LangCode() As Integer
            Get
                Return m_intLangCode
            End Get
            Set(ByVal Value As Integer)
                m_intLangCode = Value
            End Set
        End Property

        ' Get/Set the name of the field that returned the error
        Public Property DataFieldName() As String
            Get
                Return m_strDataField
            End Get
            Set(ByVal Value As String)
                m_strDataField = Value
            End Set
        End Property

        ' Class Error Constructor
        Public Sub New(ByVal strMessage As String, ByVal intLangCode As Integer, ByVal strDataFieldname As String)
            Me.m_strMessage = strMessage
            Me.m_intLangCode = intLangCode
            Me.m_strDataField = strDataFieldname
        End Sub

        Public Sub New(ByVal strMessage As String, ByVal intLangCode As Integer, ByVal strDataFieldname As String, ByVal arrMsgFields() As String)
            Me.m_strMessage = strMessage
            Me.m_intLangCode = intLangCode
            Me.m_strDataField = strDataFieldname
            Me.m_MsgFieldsArray = arrMsgFields
        End Sub

    End Class

#End Region

#Region " CNull and Related Formatting "
    ' Replaces non-existing values (Nothing, DBNull, empty date) by the value given
    Public Function CNull(ByVal Value As Object, ByVal Replace As Object) As Object

        If Value Is Nothing Then
            Return Replace

            ' check for dbnull
        ElseIf IsDBNull(Value) Then
            Return Replace

            ' check if date field is empty
        ElseIf (Value.GetType Is GetType(Date)) AndAlso (IsNullDate(DirectCast(Value, Date))) Then
            Return Replace

        Else
            Return Value
        End If

    End Function

    ' Checks for Empty Date
    Private Function IsNullDate(ByVal Value As Date) As Boolean

        If Value = #12:00:00 AM# Then Return True

        Return False

    End Function
#End Region

#Region " String Manipulation "

    ' Returns the text after the first occurrence of the specified substring
    Private Function GetTextAfter(ByVal strSource As String, ByVal strTarget As String) As String

        ' Only process if string exists
        If strSource.Contains(strTarget) Then
            Return Trim(Mid(strSource, strSource.IndexOf(strTarget) + Len(strTarget) + 1))
        Else
            Return ""
        End If

    End Function

    ' Returns the text before the first occurrence of the specified substring
    Private Function GetTextBefore(ByVal strSource As String, ByVal strTarget As String) As String

        ' Only process if string exists
        If strSource.Contains(strTarget) Then
            Return Trim(Mid(strSource, 1, strSource.IndexOf(strTarget)))
        Else
            Return ""
        End If

    End Function

    ' Returns a string interpretation for the given property
    Private Function StringValue(ByVal strProperty As String) As String

        Dim strReturn As Object = Pr(strProperty)

        If strReturn Is Nothing Then
            Return ""
        ElseIf IsDBNull(strReturn) Then
            Return ""
        ElseIf strReturn.GetType.Equals(GetType(DateTime)) Then
            Return CDate(strReturn).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            Return strReturn
        End If

    End Function

    ' Return a sql query string safe for direct sql insert to SQL Server
    '   -- values tagged with [SQL] are written as they are
    Protected Overridable Function SQLServerStrLocal(inputValue As Object, isKey As Boolean) As String

        If Not inputValue Is Nothing AndAlso TypeOf inputValue Is String Then
            Dim strValue As String = inputValue.ToString

            If strValue.Substring(0, System.Math.Min(strValue.Length, SQL_FIELD_TAG.Length)).ToUpper = SQL_FIELD_TAG Then
                Return strValue.Substring(SQL_FIELD_TAG.Length)
            End If

            If isKey AndAlso Not UseUnicodePrimaryKeyFormatting Then
                Return Calrevel.Data.DCEngine.SqlKeyStr(inputValue.ToString)
            End If
        End If

        Return Calrevel.Data.DCEngine.SQLServerStr(inputValue)
    End Function
#End Region

#Region " Data Structure Information - for Data Truncation "

    ' Returns the list of fields set in the Business Object for the current row
    Private Function GetChangedProperties() As List(Of String)

        Dim colFields As New List(Of String)
        Dim strFields As String = ""

        ' Get List of Properties listed for the specified Row in the Table
        If Not m_dictPrSetFields.ContainsKey(Me.m_intCurrentRow) Then Return colFields
        strFields = m_dictPrSetFields.Item(Me.m_intCurrentRow)

        ' Add each field to the collection and remove it from the list
        Do While strFields.Contains(GetFieldDelimiter())
            Dim strField As String = GetTextBefore(strFields, GetFieldDelimiter())
            strFields = GetTextAfter(strFields, GetFieldDelimiter())

            If strField <> "" Then colFields.Add(strField)
        Loop

        Return colFields
    End Function

    Public Class ColumnInfo
        Public mstrFieldName As String
        Public mstrDatatype As String
        Public mlngDataLen As Long

        Public Function GetDataLenForTextBox() As Long
            GetDataLenForTextBox = mlngDataLen
        End Function
    End Class


    ' Loads the Column information into the m_dictColumnInfo collection
    Public Sub GetTableStructureInfo()

        If DBEngine Is Nothing Then Return

        ' Erases the previous column information collected
        m_dictColumnInfo.Clear()

        Dim sqlColumnInfo As ColumnInfo

        Dim strQuery As String = "SELECT c.COLUMN_NAME, c.DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, CAST(NUMERIC_PRECISION as INT) as NUMERIC_PRECISION, NUMERIC_SCALE" & _
                                 " FROM INFORMATION_SCHEMA.COLUMNS c " & _
                                 " WHERE c.TABLE_NAME = " & SQLServerStrLocal(m_strTableName, False)

        With DBEngine

            If Not .OpenResultSet(strQuery) Then Return

            Do While .ResultsMoveNextRow
                If Not (CStr(.ResultsValueNoNull("DATA_TYPE")).ToLower = "timestamp") _
                    And Not (CStr(.ResultsValueNoNull("DATA_TYPE")).ToLower = "uniqueidentifier") Then

                    ' Create new instance of the ColumnInfo class to hold results
                    sqlColumnInfo = New ColumnInfo()

                    ' Build the Column Information Structure
                    sqlColumnInfo.mstrFieldName = CStr(.ResultsValueNoNull("COLUMN_NAME"))
                    sqlColumnInfo.mstrDatatype = CStr(.ResultsValueNoNull("DATA_TYPE"))
                    sqlColumnInfo.mlngDataLen = CLng(.ResultsValueNoNull("CHARACTER_MAXIMUM_LENGTH", -1))

                    ' for numeric entries that contain no length, determine the maximum value
                    If sqlColumnInfo.mlngDataLen = -1 Then
                        sqlColumnInfo.mlngDataLen = GetMaxWholeValue(sqlColumnInfo.mstrDatatype, CInt(.ResultsValueNoNull("NUMERIC_PRECISION")), CInt(.ResultsValueNoNull("NUMERIC_SCALE")))
                    End If

                    ' Add column to collection if not TIMESTAMP or UNIQUEIDENTIFIER
                    m_dictColumnInfo.Add(sqlColumnInfo.mstrFieldName, sqlColumnInfo)
                End If

            Loop

            .ResultsClear()

        End With
    End Sub

    ' Determines the maximum whole value that a numeric column can hold
    '   -- the data type name is caseless
    Public Shared Function GetMaxWholeValue(ByVal SQLDataTypeName As String, ByVal Precision As Integer, ByVal Scale As Integer) As Long

        Const MAX_INT As Long = 2147483647
        Const MAX_BIG As Long = 9223372036854775807
        Const MAX_VALID_INT64 As Long = 17
        Dim maxWholeLength As Long = -1

        Select Case SQLDataTypeName.ToLower

            Case "int"
                ' maximum capacity for a int32
                Return MAX_INT

            Case "tinyint"
                ' maximum capacity for 1 byte
                Return 256

            Case "smallint"
                ' maximum capacity for 2 bytes
                Return 32767

            Case "bigint"
                ' maximum capacity for a int64
                Return MAX_BIG

            Case "money"
                Return MAX_INT

            Case "smallmoney"
                ' actual max value 214748.3647
                Return 214748

            Case "decimal", "numeric", "float", "real"
                ' Using precision and scale values provided, approximate the maximum numeric value that is expected
                maxWholeLength = MAX_BIG

                If Precision = 1 Then
                    maxWholeLength = 9
                ElseIf Scale > 0 Then

                    If Precision - Scale - 1 < MAX_VALID_INT64 And Precision - Scale - 1 > 0 Then
                        Long.TryParse(New String("9"c, Precision - Scale - 1), maxWholeLength)
                    End If
                ElseIf Not Long.TryParse(New String("9"c, Precision - 1), maxWholeLength) Then
                    maxWholeLength = MAX_BIG
                End If
                Return maxWholeLength


        End Select

    End Function
    ' The table for which the column information was last loaded
    Friend ReadOnly Property ColumnInfoCurrentTable() As String
        Get
            Return m_strColumnInfoCurrentTable
        End Get
    End Property

    ' - - - - - - - - - - - - - - - - - - 
    ' returns the Table's Collection of the properties of each field in the db table
    ' - - - - - - - - - - - - - - - - - - 
    Public ReadOnly Property TableColumnInfo() As Dictionary(Of String, ColumnInfo)
        Get
            ' Reload the column information if the current table was modified since it was last used
            UpdateStructureInfo()
            Return m_dictColumnInfo
        End Get
    End Property


    ' Returns the field length for the field specified
    Public Function GetFieldLen(ByVal strFieldname As Object) As Integer

        Try
            ' Reload the column information if the current table was modified since it was last used
            UpdateStructureInfo()

            ' Find the correct field and return it's length
            If m_dictColumnInfo.ContainsKey(CStr(strFieldname)) Then
                Return m_dictColumnInfo.Item(CStr(strFieldname)).GetDataLenForTextBox()
            Else
                ' Return -1 to indicate that the field was not found
                Return -1
            End If

        Catch
            Return -1
        End Try

    End Function

    ' Updates Structure information collection if the current table was modified since it was last used
    Private Sub UpdateStructureInfo()
        If Me.TableName <> m_strColumnInfoCurrentTable Then
            GetTableStructureInfo()
            m_strColumnInfoCurrentTable = Me.TableName
        End If
    End Sub

#End Region

#Region " Audit "

    Private m_strAuditProgramNameInUserLang As String
    Private m_strAuditProgramDLLname As String
    Private m_strAuditUserId As String
    Private m_strAuditWorkstn As String

    Friend ReadOnly Property AuditProgramNameInUserLang() As String
        Get
            Return m_strAuditProgramNameInUserLang
        End Get
    End Property

    Friend ReadOnly Property AuditProgramDLLname() As String
        Get
            Return m_strAuditProgramDLLname
        End Get
    End Property

    Friend ReadOnly Property AuditUserId() As String
        Get
            Return m_strAuditUserId
        End Get
    End Property

    Friend ReadOnly Property AuditWorkstn() As String
        Get
            Return m_strAuditWorkstn
        End Get
    End Property


    ' Sets the Auditing variables for the current instance of the business object
    Public Sub SetAuditEnvironment( _
              ByVal AuditProgramNameInUserLang As String, _
              ByVal AuditProgramDLLname As String, _
              ByVal AuditUserId As String, _
              ByVal AuditWorkstn As String)

        Try
            ' Sets up the class Auditor object if not been initialized yet
            If m_Auditor Is Nothing Then
                m_Auditor = New DataPack.Auditor()
            End If

            ' Initializes the class' Auditor object
            m_Auditor.Init(AuditProgramNameInUserLang, _
                           AuditProgramDLLname, _
                           AuditUserId, _
                           AuditWorkstn, _
                           If(Not DBEngine Is Nothing, DBEngine.ConnectionString, ""), _
                           m_strAppID, _
                           Nothing)

            ' Save setting in current BO
            m_strAuditProgramNameInUserLang = AuditProgramNameInUserLang
            m_strAuditProgramDLLname = AuditProgramDLLname
            m_strAuditUserId = AuditUserId
            m_strAuditWorkstn = AuditWorkstn

        Catch
            ' If for any reason errored, then set the Audit object to nothing
            m_Auditor = Nothing
        End Try

    End Sub

    ' Returns the Primary Key specific Where clause to apply to the UPDATE & DELETE queries
    ' An empty string is returned if no primary key column exists in the table
    Private Function GetWhereClause() As String

        Dim strSQL As New System.Text.StringBuilder()

        ' Check that the PK list is not empty
        If PrimaryKeyFields.Count > 0 Then

            ' Add each primary key name and the corresponding value into the where clause 
            For Each strFieldName As String In PrimaryKeyFields
                ' Add if the column exists in the current table only
                If TableColumnInfo.ContainsKey(strFieldName) Then
                    strSQL.AppendFormat("{0} = {1} AND ", strFieldName, SQLServerStrLocal(Pr(strFieldName), True))
                End If
            Next
        End If


        ' Take out trailing " AND "
        If strSQL.Length > 0 Then
            strSQL.Insert(0, " WHERE ")
            strSQL.Remove(strSQL.Length - 5, 5)
        End If

        Return strSQL.ToString()

    End Function

    Private Sub AddToAuditor(strAuditActionCode As String, strSQL As String)

        Auditor.Add(strAuditActionCode, Me.TableName, GetWhereClause, strSQL, "", "")
    End Sub

    ' Return the current value of all properties in the datatable, as a dictionary
    Public ReadOnly Property PropertyDictionary() As Dictionary(Of String, Object) Implements IV3BusinessObject.PropertyDictionary
        Get
            Dim dictionary As New Dictionary(Of String, Object)

            If Not DataTable Is Nothing Then

                For Each column As DataColumn In DataTable.Columns
                    dictionary.Add(column.ColumnName, Pr(column.ColumnName))
                Next

            End If

            Return dictionary
        End Get
    End Property

#End Region

#Region " SQL Identity Connection "

    Friend Sub SetLastIdentity()
        If m_PKCreateMode = PrimaryKeyCreateMode.SQLIDENTITY _
                AndAlso m_PrimaryKeyFields.Count = 1 Then
            ' save the PK for the record inserted in the database
            m_intLastIdPK = CNull(DBEngine.GetValue("SELECT @@IDENTITY as LastId"), -1)

        End If

    End Sub

#End Region
End Class
