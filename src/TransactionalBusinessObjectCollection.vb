Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Collects the SQL of its items into a caller's StringBuilder through AddToBuffer instead of
''' executing it.
''' </summary>
Public MustInherit Class TransactionalBusinessObjectCollection(Of T As TransactionalBusinessObject)
    Inherits Calrevel.Common.BusinessObjectCollection(Of T)
    Implements ITransactionalBusinessObjectParent

    Private _BulkKeyGenerator As IBulkPrimaryKeyGenerator
    Private _BufferedSql As StringBuilder

    Protected Sub New(ByVal dbEngine As Calrevel.Data.DCEngine, ByVal table As String, ByVal primaryKeyField As String)
        MyBase.New(dbEngine, table, primaryKeyField)
    End Sub

    Protected Sub New(ByVal dbEngine As Calrevel.Data.DCEngine, ByVal table As String, ByVal primaryKeyField As String, ByVal primaryKeyCreateMode As Calrevel.Common.BusinessObject.PrimaryKeyCreateMode)
        MyBase.New(dbEngine, table, primaryKeyField, primaryKeyCreateMode)

    End Sub

    Protected Sub New(ByVal dbEngine As Calrevel.Data.DCEngine, ByVal table As String, ByVal primaryKeyFields() As String, ByVal primaryKeyCreateMode As Calrevel.Common.BusinessObject.PrimaryKeyCreateMode)
        MyBase.New(dbEngine, table, primaryKeyFields, primaryKeyCreateMode)
    End Sub

    ''' <summary>
    ''' This method is crucially important to the way in which the SaveToString() method bypasses standard SQL execution.  
    ''' It is called within the SaveMode and GetInsertSQLCommand/UpdateSQLCommand and DeleteSQLCommand for every busines object in the collection.  
    ''' The relevant SQL for each of those methods populate a list of SQL strings called 'Buffer' in the Business Object.  
    ''' When the business object uses BuildBufferSQLParameter method within that SQL it converts the list of string SQL statements into a string of SQL text. 
    ''' When this text is converted back into a list of SQL strings by the ExecuteBuffer method, the SQL statement is added to the parent's list usinfg this method
    ''' The parent's SQL list can now be processed and saved in SaveToString() in the the right order (debugging the SQL is easier that way too)
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <remarks></remarks>
    Public Sub AddToBuffer(ByVal sql As String) Implements ITransactionalBusinessObjectParent.AddToBuffer
        ' _BufferedSql is assigned only by SaveToString, so this call is valid only once that
        ' method has begun. Before then the field is Nothing.
        _BufferedSql.AppendLine(sql) 'add string on new line
    End Sub

    ''' <summary>
    ''' When this is set, each child's GetNextPKCode takes its key from this generator.
    ''' </summary>
    Public Property BulkKeyGenerator As IBulkPrimaryKeyGenerator Implements ITransactionalBusinessObjectParent.BulkKeyGenerator
        Get
            Return _BulkKeyGenerator
        End Get
        Set(value As IBulkPrimaryKeyGenerator)
            _BulkKeyGenerator = value
        End Set
    End Property


    ''' <summary>
    ''' this method has been overridden and the Obsolete flag set on it so that calling it will cause an error.  To call Save, call SaveToString and ExecuteNonQuery on the connection object manually 
    ''' </summary>
    ''' <param name="deletedBizObjs"></param>
    ''' <param name="changedBizObjs"></param>
    ''' <remarks></remarks>
    <Obsolete("Never use this. Use SaveToString instead.", True)>
    Public Overrides Sub Save(ByVal deletedBizObjs As System.Collections.Generic.List(Of Calrevel.Common.BusinessObject), ByVal changedBizObjs As System.Collections.Generic.List(Of Calrevel.Common.BusinessObject))
        'it should be impossible to call this function, however it is defined here to override the base class function
        'so that it outputs an error message instead of SQL if it is called  
        Throw New InvalidOperationException("The regular Save function cannot be used in a TransactionalBusinessObjectCollection")

    End Sub

    ''' <summary>
    ''' Saves the business objects to a string, which can be executed directly or saved as SQL text in a file for later execution.
    ''' </summary>
    ''' <param name="deletedBizObjs"></param>
    ''' <param name="changedBizObjs"></param>
    ''' <param name="sb">The string builder object to save to.  This method adds to the string builder contents, it does not reset it first.</param>
    ''' <remarks></remarks>
    Public Sub SaveToString(ByVal deletedBizObjs As List(Of Calrevel.Common.BusinessObject), ByVal changedBizObjs As List(Of Calrevel.Common.BusinessObject), ByVal sb As StringBuilder)
        Try
            ' The reference stays set after return, so later AddToBuffer calls still append to
            ' this sb.
            _BufferedSql = sb 'save a refernce to the sb. All business objects in the collection will write to that sb

            'we replcae the regular Save methodology with the transactional environment in the BizObjColl.SaveToString method
            'it behaves exactly the same, exxcept SaveToString calls the BizObj.Save method in TransactionalBusinessObject objects

            'save the delay or group of sp calls to a list first, then add them to the bufer when they are executed in OAAS and OABS calls
            Dim DBBeforeStatements As New List(Of String)
            ' Batch-level before statements go into sb first, ahead of any item's SQL.
            Me.OnBeforeSaveBusinessObjects(deletedBizObjs, changedBizObjs, DBBeforeStatements)
            For Each s In DBBeforeStatements
                sb.AppendLine(s)
            Next

            Dim bizObj As TransactionalBusinessObject

            ' Order follows Items, not the order of the two lists. An item in both lists is only
            ' deleted, and an item in neither is skipped. List entries that are not in Items are
            ' not written.
            For Each bizObj In Items
                If deletedBizObjs.Contains(bizObj) Then
                    'delete it
                    Dim beforeDBstring = New List(Of String)
                    Me.OnBeforeSaveBusinessObject(bizObj, beforeDBstring)
                    For Each s In beforeDBstring
                        sb.AppendLine(s)
                    Next

                    Dim afterDBstring = New List(Of String)
                    ' After statements are handed to Save rather than appended here, so Save
                    ' decides where they fall relative to the object's own SQL.
                    Me.OnAfterSaveBusinessObject(bizObj, afterDBstring)
                    bizObj.Save("DELETE", afterDBstring)

                ElseIf changedBizObjs.Contains(bizObj) Then

                    Dim beforeDBString = New List(Of String)
                    OnBeforeSaveBusinessObject(bizObj, beforeDBString)
                    For Each s In beforeDBString
                        sb.AppendLine(s)
                    Next

                    Dim afterDBString = New List(Of String)
                    OnAfterSaveBusinessObject(bizObj, afterDBString)
                    ' The object's own SQL reaches sb during this call, through ExecuteBuffer and
                    ' AddToBuffer.
                    bizObj.Save(Me.SaveMode(bizObj), afterDBString) 'call the specialised business object save function

                End If
            Next

            Dim DBAfterStatements As New List(Of String)
            ' Batch-level after statements come last, behind every item's SQL.
            Me.OnAfterSaveBusinessObjects(deletedBizObjs, changedBizObjs, DBAfterStatements)

            For Each s In DBAfterStatements
                sb.AppendLine(s)
            Next


        Finally
            ' This runs on failure too, so no item keeps stale SQL for a later save. After an
            ' error, sb still holds whatever was appended before it and should be discarded.
            For Each bizobj In Items
                bizobj.ClearBuffer()
            Next

        End Try

    End Sub

    Protected Overrides Function SaveMode(ByVal bizObj As Calrevel.Common.BusinessObject) As String
        ' IsNewRecord alone picks INSERT or UPDATE and is not set here, so the owner must keep it
        ' correct.
        If Not CType(bizObj, TransactionalBusinessObject).IsNewRecord Then
            Return "UPDATE"
        Else
            Return "INSERT"
        End If
    End Function
End Class
