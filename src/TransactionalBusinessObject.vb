''' <summary>
''' Business object whose SQL is handed to an ITransactionalBusinessObjectParent instead of being
''' run, so a collection can emit one ordered batch.
''' </summary>
Public Class TransactionalBusinessObject
    Inherits Calrevel.Common.BusinessObject

    ''' <summary>
    ''' IsBusinessObject starts True, so SetField writes changed values through PrSet. Set it to
    ''' False to keep changes on the fields only.
    ''' </summary>
    Public Sub New()
        Me.ClearFieldsAfterSave = False
        Me.UseUnicodePrimaryKeyFormatting = False
        Me.IsBusinessObject = True
    End Sub

    Public Overridable Property IsDirty As Boolean

    Public Property IsNewRecord As Boolean

    Public Property IsBusinessObject As Boolean

    ''' <summary>
    ''' When the parent has a BulkKeyGenerator, it supplies every key, and tableName, CodeField and
    ''' excludePreviousCodesRequested are ignored. A Parent that does not implement
    ''' ITransactionalBusinessObjectParent makes the CType throw InvalidCastException.
    ''' </summary>
    Protected Overrides Function GetNextPKCode(ByRef tableName As String, ByRef CodeField As String, Optional ByVal excludePreviousCodesRequested As Boolean = False) As String
        If Not Me.Parent Is Nothing Then
            Dim transactParent = CType(Me.Parent, ITransactionalBusinessObjectParent)
            If transactParent.BulkKeyGenerator IsNot Nothing Then
                Return transactParent.BulkKeyGenerator.GenerateNextKey(Me.DBEngine)
            End If
        End If

        Return MyBase.GetNextPKCode(tableName, CodeField, excludePreviousCodesRequested)
    End Function

    ''' <summary>
    ''' Delegate tags are replaced in each statement before it reaches the parent buffer. With no
    ''' Parent, the buffered statements are neither run nor passed on.
    ''' </summary>
    Protected Overrides Sub ExecuteBuffer(ByVal sMode As String)
        'with the string list format, they can add SQL statements to the parent's buffer and have them executed in the relevant order

        Dim sqlList = Me.GetSQLBuffer
        If Not Me.Parent Is Nothing Then
            Dim transactParent = CType(Me.Parent, ITransactionalBusinessObjectParent)
            For Each str As String In sqlList
                transactParent.AddToBuffer(Me.ReplaceDelegateTags(str))
            Next

        End If

    End Sub

    ''' <summary>
    ''' Reads the buffer without clearing it and writes one statement per line.
    ''' </summary>
    Public Function GetBufferContents() As String
        Dim sb = New System.Text.StringBuilder

        For Each str As String In Me.GetSQLBuffer()
            sb.AppendLine(str)
        Next

        Return sb.ToString

    End Function

    ''' <summary>
    ''' A method of setting field values that sets IsDirty to true if the value has changed, then overwrites the object's field value and stores it on the data object
    ''' </summary>
    ''' <typeparam name="T">The variable type is inferred fromt he field</typeparam>
    ''' <param name="field">A reference to the field</param>
    ''' <param name="value">The value to set it to</param>
    ''' <param name="dataFieldName">The name of the data field that will be set with this value. If the string is empty, no value is set.  Used only if IsBusinessObject is true</param>
    ''' <returns>False if no update was made (either because the value is not dirty or the field name isn't there), True otherwise.  Useful when referiong to methods in 'Parent' objects (e.g. banner etc)</returns>
    ''' <remarks></remarks>
    Protected Overridable Function SetField(Of T)(ByRef field As T, ByVal value As T, ByVal dataFieldName As String) As Boolean
        Return SetField(field, value, dataFieldName, False)
    End Function

    ''' <summary>
    ''' A method of setting field values that sets IsDirty to true if the value has changed, then overwrites the object's field value and stores it on the data object
    ''' </summary>
    ''' <typeparam name="T">The variable type is inferred from the field</typeparam>
    ''' <param name="field">A reference to the field</param>
    ''' <param name="value">The value to set it to</param>
    ''' <param name="dataFieldName">The name of the data field that will be set with this value. If the string is empty, no value is set.  Used only if IsBusinessObject is true</param>
    ''' <param name="emptyIsNull">If this is true and value is empty, then the PrSet sets the field to NULL</param>
    ''' <returns>False if no update was made (either because the value is not dirty or the field name isn't there), True otherwise.  Useful when referiong to methods in 'Parent' objects (e.g. banner etc)</returns>
    ''' <remarks></remarks>
    Protected Overridable Function SetField(Of T)(ByRef field As T, ByVal value As T, ByVal dataFieldName As String, ByVal emptyIsNull As Boolean) As Boolean
        ' Returns True whenever the value changed. This holds even when IsBusinessObject is False
        ' or dataFieldName is empty and nothing is written to the data field.
        If Not EqualityComparer(Of T).Default.Equals(field, value) Then
            field = value
            Me.IsDirty = True

            If Me.IsBusinessObject Then
                If Not String.IsNullOrEmpty(dataFieldName) Then
                    ' Booleans are stored as "Y" or "N", and emptyIsNull does not apply to them.
                    If TypeOf value Is Boolean Then
                        Me.PrSet(dataFieldName, If(CBool(CObj(value)), "Y", "N"))
                    Else
                        If emptyIsNull Then
                            ' With emptyIsNull, Nothing, an empty ToString, DateTime.MinValue and
                            ' Integer 0 all become DBNull. Other numeric types, such as a Long of
                            ' 0, are written as values.
                            If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString) OrElse ((TypeOf value Is DateTime) AndAlso CObj(value) = DateTime.MinValue) OrElse ((TypeOf value Is Integer) AndAlso CObj(value) = 0) Then
                                Me.PrSet(dataFieldName, DBNull.Value)
                            Else
                                Me.PrSet(dataFieldName, value)
                            End If
                        Else
                            Me.PrSet(dataFieldName, value)
                        End If
                    End If
                End If
            End If
            Return True
        Else
            Return False

        End If

    End Function
End Class
