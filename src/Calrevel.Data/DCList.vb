Namespace Global.Calrevel.Data

    ''' <summary>The rows of a query with a row pointer that starts before the first row.</summary>
    Public Class DCList
        Implements IDisposable

        ''' <summary>
        ''' Wraps a DataTable with a row pointer that starts at -1, before the first row. MoveNext
        ''' advances it and FieldValue reads the pointed row, so a caller loops while MoveNext
        ''' returns True; ResetPointer rewinds for another pass.
        ''' </summary>
        Private m_intRow As Integer = -1

        Public Sub New(ByVal table As DataTable)
            Me.DataTable = table
        End Sub

        Public ReadOnly Property DataTable As DataTable

        Public ReadOnly Property RowCount As Integer
            Get
                Return If(DataTable Is Nothing, 0, DataTable.Rows.Count)
            End Get
        End Property

        Public ReadOnly Property CurrentRow As Integer
            Get
                Return m_intRow
            End Get
        End Property

        Public Function MoveNext() As Boolean
            ' With three rows the pointer moves -1, 0, 1, 2 and then returns False; an empty table
            ' returns False at once since -1 >= -1.
            If m_intRow >= RowCount - 1 Then Return False
            m_intRow += 1
            Return True
        End Function

        Public Sub ResetPointer()
            m_intRow = -1
        End Sub

        ''' <summary>The value of a column (name or index) in the current row.</summary>
        Public Function FieldValue(ByVal field As Object) As Object
            ' Reading before the first successful MoveNext uses row -1, which throws.
            Dim row As DataRow = DataTable.Rows(m_intRow)
            If TypeOf field Is String Then Return row(CStr(field))
            Return row(CInt(field))
        End Function

        Public Function FieldValueNoNull(ByVal field As Object, Optional ByVal defaultValue As Object = "") As Object
            Dim value As Object = FieldValue(field)
            ' Only DBNull is replaced; the default is "" unless given.
            Return If(IsDBNull(value), defaultValue, value)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If DataTable IsNot Nothing Then DataTable.Dispose()
        End Sub

    End Class

End Namespace
