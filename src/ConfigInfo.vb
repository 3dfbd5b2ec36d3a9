''' <summary>
''' Holds one named setting as a pair of strings, Name and Value, both read and written directly
''' with no checks.
''' </summary>
Friend Structure ConfigInfo
    Private _name As String
    Private _value As String

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal Value As String)
            _value = Value
        End Set
    End Property
End Structure
