''' <summary>
''' Typed collection that binds business objects of type T to one database table and handles their
''' loading, shared settings and transactional saving. Construction records the table name, key
''' fields and key creation mode in a BusinessObjectConfig. When an item is added, OnItemAdded makes
''' the collection its parent, loads the table's column metadata through DBEngine if it is not yet
''' cached for the current table name, and pushes the shared settings into the item. Loading clears
''' the collection and builds one T per result row. Save runs overridable hooks and per-item saves
''' inside one transaction and clears every item's buffer afterwards, whether it succeeded or
''' failed.
''' </summary>
Public Class BusinessObjectCollection(Of T As BusinessObject)
    Inherits BusinessObjectCollection
    Implements IBusinessObjectParent


    ''' <summary>
    ''' Created by the four-argument constructor, which every shorter constructor chains into.
    ''' </summary>
    Friend Property Config() As BusinessObjectConfig
    Public Property DBEngine() As Data.DCEngine Implements IBusinessObjectParent.DBEngine
    Public Property Auditor() As DataPack.Auditor Implements IBusinessObjectParent.Auditor

    ''' <summary>
    ''' Depends on GetTableStructureInfo having filled TableDCList; until then TableDCList is
    ''' Nothing and this getter throws NullReferenceException.
    ''' </summary>
    Public ReadOnly Property DataTable() As DataTable Implements IBusinessObjectParent.DataTable
        Get
            Return Me.Config.TableDCList.DataTable
        End Get
    End Property

#Region "Constructor"
    ''' <summary>
    ''' The three shorter constructors wrap a single key name in an array and default the create
    ''' mode to AUTOCREATESTANDARD, all ending in the four-argument form.
    ''' </summary>
    Public Sub New(ByVal dbEngine As Data.DCEngine, ByVal table As String, ByVal primaryKeyField As String)
        Me.New(dbEngine, table, New String() {primaryKeyField})
    End Sub
    Public Sub New(ByVal dbEngine As Data.DCEngine, ByVal table As String, ByVal primaryKeyFields As String())
        Me.New(dbEngine, table, primaryKeyFields, BusinessObject.PrimaryKeyCreateMode.AUTOCREATESTANDARD)
    End Sub
    Public Sub New(ByVal dbEngine As Data.DCEngine, ByVal table As String, ByVal primaryKeyField As String, ByVal primaryKeyCreateMode As BusinessObject.PrimaryKeyCreateMode)
        Me.New(dbEngine, table, New String() {primaryKeyField}, primaryKeyCreateMode)
    End Sub
    Public Sub New(ByVal dbEngine As Data.DCEngine, ByVal table As String, ByVal primaryKeyFields As String(), ByVal primaryKeyCreateMode As BusinessObject.PrimaryKeyCreateMode)
        ' A Nothing engine is accepted here; GetTableStructureInfo then exits at once and both
        ' load methods return False.
        Me.DBEngine = dbEngine
        Me.Config = New BusinessObjectConfig
        Me.Config.TableName = table
        ' Replaces any earlier key list, so the keys are kept in the order of the array.
        Me.Config.SetPrimaryKeyFields(primaryKeyFields)
        Me.Config.PKCreateMode = primaryKeyCreateMode
    End Sub
#End Region

#Region "IList Strict Implementation"
    ''' <summary>
    ''' The typed overloads restrict arguments to T at compile time and forward to the base members,
    ''' so the add and remove hooks still run.
    ''' </summary>
    Public Shadows Function Add(ByVal value As T) As Integer
        Return MyBase.Add(value)
    End Function
    Public Shadows Function Contains(ByVal value As T) As Boolean
        Return MyBase.Contains(value)
    End Function
    Public Shadows Function IndexOf(ByVal value As T) As Integer
        Return MyBase.IndexOf(value)
    End Function
    Public Shadows Sub Insert(ByVal index As Integer, ByVal value As T)
        MyBase.Insert(index, value)
    End Sub
    Default Public Shadows Property Item(ByVal index As Integer) As T
        Get
            ' DirectCast throws if the slot holds a BusinessObject that is not a T, which is
            ' possible when items were added through the base Object overloads or through Items.
            Return DirectCast(MyBase.Item(index), T)
        End Get
        Set(ByVal Value As T)
            MyBase.Item(index) = Value
        End Set
    End Property
    Public Shadows Sub Remove(ByVal value As T)
        MyBase.Remove(value)
    End Sub
#End Region

    Protected Overrides Sub OnItemAdded(ByVal item As BusinessObject)
        ' Attach the item to this collection; OnItemRemoved clears the link again.
        item.Parent = Me

        ' Column metadata is cached per table name. It is reloaded only when TableName differs
        ' from the name recorded at the end of a completed GetTableStructureInfo, so the first
        ' item triggers the query and later items reuse it. If that method exits early, no name is
        ' recorded and the next add tries again.
        If Config.TableName <> Config.ColumnInfoCurrentTable Then
            GetTableStructureInfo()
        End If

        ' Each item is handed the config's key field list and column dictionary, then the current
        ' key mode, delimiter, padding and field-check flag.
        item.InitDataPackFromParent(Config.TableName, Config.PrimaryKeyFields, Config.ColumnInfo)
        item.PKCreateMode = Config.PKCreateMode
        item.OverrideDelimiterChar = Config.OverrideDelimiterChar
        item.PKPadding = Config.PKPadding
        item.ErrorIfFieldNotExist = Config.ErrorIfFieldNotExist
    End Sub
    Protected Overrides Sub OnItemRemoved(ByVal item As BusinessObject)
        item.Parent = Nothing
    End Sub

    Public Function GetBusinessObjectByPK(ByVal primaryKey As Object) As BusinessObject
        ' Lookup supports only a single-column key; with no key list or a composite key it returns
        ' Nothing without searching.
        If Me.Config.PrimaryKeyFields Is Nothing OrElse Me.Config.PrimaryKeyFields.Count <> 1 Then Return Nothing
        Dim sPK As String = Me.Config.PrimaryKeyFields(0)
        ' Linear scan in list order: the first item whose key field equals primaryKey is returned,
        ' so any later duplicates are never reached.
        For Each biztObj As BusinessObject In Me.Items
            If biztObj.Pr(sPK) = primaryKey Then Return biztObj
        Next
        Return Nothing
    End Function

    Public Property OverrideDelimiterChar() As String
        Get
            Return Me.Config.OverrideDelimiterChar
        End Get
        Set(ByVal value As String)
            ' The config keeps the value for items added later, and the loop applies it to items
            ' already present; PKPadding and ErrorIfFieldNotExist below follow the same pattern.
            Me.Config.OverrideDelimiterChar = value
            For Each biztObj As BusinessObject In Me.Items
                biztObj.OverrideDelimiterChar = value
            Next
        End Set
    End Property

    Public Property PKPadding() As Boolean
        Get
            Return Me.Config.PKPadding
        End Get
        Set(ByVal value As Boolean)
            Me.Config.PKPadding = value
            For Each biztObj As BusinessObject In Me.Items
                biztObj.PKPadding = value
            Next
        End Set
    End Property
    Public Property ErrorIfFieldNotExist() As Boolean
        Get
            Return Me.Config.ErrorIfFieldNotExist
        End Get
        Set(ByVal thisValue As Boolean)
            Me.Config.ErrorIfFieldNotExist = thisValue
            For Each biztObj As BusinessObject In Me.Items
                biztObj.ErrorIfFieldNotExist = thisValue
            Next
        End Set
    End Property

    Protected ReadOnly Property PkCreateMode() As BusinessObject.PrimaryKeyCreateMode
        Get
            Return Me.Config.PKCreateMode
        End Get
    End Property

    ''' <summary>
    ''' Re-initialises auditing with the identity stored by the last SetAuditEnvironment, and does
    ''' nothing when no Auditor exists.
    ''' </summary>
    Public Shadows Sub CaptureAuditTime()
        If Auditor Is Nothing = False Then
            Me.SetAuditEnvironment(Me.Config.AuditProgramNameInUserLang, Me.Config.AuditProgramDLLname, Me.Config.AuditUserId, Me.Config.AuditWorkstn)
        End If
    End Sub

    Public Sub SetAuditEnvironment(ByVal AuditProgramNameInUserLang As String, ByVal AuditProgramDLLname As String, ByVal AuditUserId As String, ByVal AuditWorkstn As String)
        Try
            ' The auditor is created on demand, so calling this method is enough to turn auditing
            ' on.
            If Auditor Is Nothing Then
                Auditor = New DataPack.Auditor
            End If
            Dim delta As System.Nullable(Of TimeSpan)
            ' With no engine, empty strings are passed for the connection string and the
            ' application id.
            Auditor.Init(AuditProgramNameInUserLang, AuditProgramDLLname, AuditUserId, AuditWorkstn, If(DBEngine Is Nothing, "", DBEngine.ConnectionString), If(DBEngine Is Nothing, "", DBEngine.AppId), delta)
            ' The identity is recorded in the config only after Init succeeds; CaptureAuditTime
            ' later replays it.
            Me.Config.SetAuditConfig(AuditProgramNameInUserLang, AuditProgramDLLname, AuditUserId, AuditWorkstn)
        Catch
            ' Any failure while creating or initialising the auditor turns auditing off instead of
            ' propagating the exception.
            Auditor = Nothing
        End Try
    End Sub

    Public Sub GetTableStructureInfo()
        If DBEngine Is Nothing Then Exit Sub
        ' Drop the cached metadata first. If a query below fails, the collection is left with no
        ' column info, and ColumnInfoCurrentTable keeps its old value.
        Me.Config.ColumnInfo.Clear()
        Me.Config.TableDCList = Nothing
        'Get Table Structure Info
        Dim strSQL As String = "SELECT c.COLUMN_NAME, c.DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, " &
                                    "CAST(NUMERIC_PRECISION as INT) as NUMERIC_PRECISION, NUMERIC_SCALE " &
                                    "FROM INFORMATION_SCHEMA.COLUMNS c " &
                                    " WHERE c.TABLE_NAME = " & Data.DCEngine.SQLServerStr(Me.Config.TableName)

        ' Column names, types and sizes come from INFORMATION_SCHEMA.COLUMNS, matched on table
        ' name only, with the name passed through SQLServerStr.
        With Me.DBEngine
            If .OpenResultSet(strSQL) = False Then Exit Sub
            Do While .ResultsMoveNextRow
                ' timestamp and uniqueidentifier columns are skipped entirely, so they get no
                ' ColumnInfo entry.
                If CStr(.ResultsValueNoNull("DATA_TYPE")).ToLower <> "timestamp" And
                        CStr(.ResultsValueNoNull("DATA_TYPE")).ToLower <> "uniqueidentifier" Then
                    Dim colInfo As New BusinessObject.ColumnInfo
                    colInfo.mstrFieldName = CStr(.ResultsValueNoNull("COLUMN_NAME"))
                    colInfo.mstrDatatype = CStr(.ResultsValueNoNull("DATA_TYPE"))
                    ' When the length reads as -1, the fallback given to ResultsValueNoNull, the
                    ' size is derived instead from the numeric precision and scale by
                    ' GetMaxWholeValue.
                    colInfo.mlngDataLen = CLng(.ResultsValueNoNull("CHARACTER_MAXIMUM_LENGTH", -1))
                    If colInfo.mlngDataLen = -1 Then
                        colInfo.mlngDataLen = BusinessObject.GetMaxWholeValue(colInfo.mstrDatatype,
                                                               CInt(.ResultsValueNoNull("NUMERIC_PRECISION")), CInt(.ResultsValueNoNull("NUMERIC_SCALE")))
                    End If
                    ' Keyed by column name; Dictionary.Add throws if the same column name comes
                    ' back twice.
                    Me.Config.ColumnInfo.Add(colInfo.mstrFieldName, colInfo)
                End If
            Loop
            .ResultsClear()
            ' WHERE 1=0 returns no rows, only the table's shape, which fills TableDCList for the
            ' DataTable property.
            strSQL = "SELECT * FROM " & Me.Config.TableName & " WHERE 1=0 "
            If .GetList(strSQL, Me.Config.TableDCList) = False Then Exit Sub
        End With
        Me.Config.ColumnInfoCurrentTable = Me.Config.TableName 'So remember when not to repeat this snatching of column info/structure
    End Sub

    Public Function LoadBusinessObjectsForSQL(ByVal strSQL As String) As Boolean
        If DBEngine Is Nothing Then Return False
        Dim dcl As Data.DCList = Nothing
        ' GetList fills dcl by reference. On failure the method returns before any clearing, so
        ' the current items are kept.
        If DBEngine.GetList(strSQL, dcl) = False Then Return False
        Return LoadBusinessObjectsFromDCList(dcl)
    End Function

    Public Function LoadBusinessObjectsFromDCList(ByRef objDCList As Data.DCList) As Boolean
        If DBEngine Is Nothing Then Return False
        If objDCList Is Nothing Then Return False
        ' Clearing first detaches the old items through OnItemRemoved, and ResetPointer rewinds
        ' the list so every row is read even if it was iterated before.
        Me.Clear()
        objDCList.ResetPointer()
        Do While objDCList.MoveNext
            ' T needs a public parameterless constructor, or CreateInstance throws at run time.
            Dim biz As BusinessObject = Activator.CreateInstance(Of T)()
            ' Adding before loading means OnItemAdded has already set the parent, column info and
            ' key settings by the time the row values are applied.
            Me.Add(biz)
            biz.AppId = Me.DBEngine.AppId
            biz.LoadBusinessObjectFromDCList(objDCList, objDCList.CurrentRow)
        Loop
        ' The hook runs only after every row has been loaded.
        OnAfterLoadBusinessObjects()
        Return True
    End Function

    Protected Overridable Sub OnAfterLoadBusinessObjects()
    End Sub

#Region "Save Methods"
    Public Shadows Sub Save()
        ' The parameterless form deletes nothing and treats every item as changed, passing the
        ' live Items list as the changed list.
        Me.Save(New List(Of BusinessObject), Me.Items)
    End Sub

    Public Shadows Sub Save(ByVal deletedBizObjs As List(Of BusinessObject))
        Me.Save(deletedBizObjs, Me.Items)
    End Sub

    Public Overridable Shadows Sub Save(ByVal deletedBizObjs As List(Of BusinessObject), ByVal changedBizObjs As List(Of BusinessObject))
        Try

            ' All the work below runs in one transaction; any exception, including the ones thrown
            ' explicitly, goes to the Catch, which rolls back and rethrows.
            If DBEngine.BeginTransaction() = False Then
                Throw New BusinessObjectSaveException("An error was encountered while attempting to save the record. - Please consult the DB Engine Error Log for more details.", DBEngine.DBErrorType, DBEngine.DBErrorNumbers)
            End If

            Dim listBeforeSaveAdditionalSQL As New List(Of String)
            OnBeforeSaveBusinessObjects(deletedBizObjs, changedBizObjs, listBeforeSaveAdditionalSQL)
            For Each thisSQL As String In listBeforeSaveAdditionalSQL
                If DBEngine.Exec(thisSQL, IIf(ErrorIfFieldNotExist = False, 0, 1)) = False Then
                    DBEngine.RollBackTransaction()
                    Throw New BusinessObjectSaveException("An error was encountered while attempting to save the record. - Please consult the DB Engine Error Log for more details.", DBEngine.DBErrorType, DBEngine.DBErrorNumbers)
                End If
            Next

            ' Only items still in the collection are visited, in list order, so an object in
            ' deletedBizObjs that is not in Items is not deleted. An item in both lists is
            ' deleted, because deletedBizObjs is checked first.
            For Each biz As Common.BusinessObject In Me.Items
                If deletedBizObjs.Contains(biz) Then
                    Dim listBeforeSaveBizObjAdditionalSQL As New List(Of String)
                    OnBeforeSaveBusinessObject(biz, listBeforeSaveBizObjAdditionalSQL)
                    For Each thisSQL As String In listBeforeSaveBizObjAdditionalSQL
                        If DBEngine.Exec(thisSQL, IIf(ErrorIfFieldNotExist = False, 0, 1)) = False Then
                            DBEngine.RollBackTransaction()
                            Throw New BusinessObjectSaveException("An error was encountered while attempting to save the record. - Please consult the DB Engine Error Log for more details.", DBEngine.DBErrorType, DBEngine.DBErrorNumbers)
                        End If
                    Next

                    ' OnAfterSaveBusinessObject is called before the item's own Save; it only
                    ' collects SQL, and that list is passed to biz.Save.
                    Dim listAfterSaveBizObjAdditionalSQL As New List(Of String)
                    OnAfterSaveBusinessObject(biz, listAfterSaveBizObjAdditionalSQL)

                    biz.Save("DELETE", listAfterSaveBizObjAdditionalSQL)
                ElseIf changedBizObjs.Contains(biz) Then
                    Dim listBeforeSaveBizObjAdditionalSQL As New List(Of String)
                    OnBeforeSaveBusinessObject(biz, listBeforeSaveBizObjAdditionalSQL)
                    For Each thisSQL As String In listBeforeSaveBizObjAdditionalSQL
                        If DBEngine.Exec(thisSQL, IIf(ErrorIfFieldNotExist = False, 0, 1)) = False Then
                            DBEngine.RollBackTransaction()
                            Throw New BusinessObjectSaveException("An error was encountered while attempting to save the record. - Please consult the DB Engine Error Log for more details.", DBEngine.DBErrorType, DBEngine.DBErrorNumbers)
                        End If
                    Next

                    Dim listAfterSaveBizObjAdditionalSQL As New List(Of String)
                    OnAfterSaveBusinessObject(biz, listAfterSaveBizObjAdditionalSQL)

                    ' SaveMode lets a subclass choose the mode for each item.
                    biz.Save(SaveMode(biz), listAfterSaveBizObjAdditionalSQL)
                End If
            Next
            Dim listAfterSaveAdditionalSQL As New List(Of String)
            OnAfterSaveBusinessObjects(deletedBizObjs, changedBizObjs, listAfterSaveAdditionalSQL)
            For Each thisSQL As String In listAfterSaveAdditionalSQL
                If DBEngine.Exec(thisSQL, IIf(ErrorIfFieldNotExist = False, 0, 1)) = False Then
                    DBEngine.RollBackTransaction()
                    Throw New BusinessObjectSaveException("An error was encountered while attempting to save the record. - Please consult the DB Engine Error Log for more details.", DBEngine.DBErrorType, DBEngine.DBErrorNumbers)
                End If
            Next

            ' A failed commit is rolled back here, and the exception then passes through the Catch
            ' like every other failure.
            If (DBEngine.CommitTransaction = False) Then
                DBEngine.RollBackTransaction()
                Throw New BusinessObjectSaveException("An error was encountered while attempting to save the record. - Please consult the DB Engine Error Log for more details.", DBEngine.DBErrorType, DBEngine.DBErrorNumbers)
            End If

        Catch ex As Exception
            ' Rolls back and rethrows the original exception unchanged, so callers see
            ' BusinessObjectSaveException or whatever else was raised.
            DBEngine.RollBackTransaction()
            Throw
        Finally

            ' Buffers are cleared after success and failure alike, for every item, including items
            ' that were not saved.
            For Each biz As Common.BusinessObject In Me.Items
                biz.ClearBuffer()
            Next
        End Try
    End Sub

    Protected Overridable Sub OnBeforeSaveBusinessObject(ByVal bizObj As BusinessObject, ByVal AdditionalSQL As List(Of String))
    End Sub

    Protected Overridable Sub OnAfterSaveBusinessObject(ByVal bizObj As BusinessObject, ByVal AdditionalSQL As List(Of String))
    End Sub

    Protected Overridable Sub OnBeforeSaveBusinessObjects(ByVal bizObjectsToBeDeleted As List(Of BusinessObject), ByVal bizObjectsToBeSaved As List(Of BusinessObject), ByVal AdditionalSQL As List(Of String))
    End Sub

    Protected Overridable Sub OnAfterSaveBusinessObjects(ByVal bizObjectsToBeDeleted As List(Of BusinessObject), ByVal bizObjectsToBeSaved As List(Of BusinessObject), ByVal AdditionalSQL As List(Of String))
    End Sub

    ''' <summary>
    ''' Default mode for every changed item; overrides can return another mode per object.
    ''' </summary>
    Protected Overridable Function SaveMode(ByVal bizObj As BusinessObject) As String
        Return "AUTODETECT"
    End Function

#End Region
End Class
