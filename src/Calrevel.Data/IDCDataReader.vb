Namespace Global.Calrevel.Data

    ''' <summary>A forward-only reader over the rows of a query.</summary>
    Public Interface IDCDataReader
        Inherits IDisposable

        Function Read() As Boolean
        Function GetString(ByVal index As Integer) As String

    End Interface

End Namespace
