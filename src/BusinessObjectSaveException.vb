''' <summary>
''' Exception raised when saving business objects fails. It carries the database error category and,
''' when built with the three-argument constructor, the list of database error numbers. DBErrorType
''' is NONE and DBErrorNumbers is Nothing unless they are supplied, and both can still be set after
''' construction.
''' </summary>
Public Class BusinessObjectSaveException
    Inherits System.ApplicationException
    '---------------------------------------------------------------------
    ' Usage: Exception for working with Business Objects
    '---------------------------------------------------------------------
    Public Sub New(ByVal Msg As String, ByVal ErrorType As Data.DBErrorType)
        MyBase.New(Msg)
        Me.DBErrorType = ErrorType
    End Sub
    Public Sub New(ByVal Msg As String, ByVal ErrorType As Data.DBErrorType, ByVal DBErrorNumbers As List(Of Integer))
        MyBase.New(Msg)
        Me.DBErrorType = ErrorType
        ' The caller's list is stored as given, so the exception and the caller refer to the same
        ' list object.
        Me.DBErrorNumbers = DBErrorNumbers
    End Sub

    Private m_DBErrorType As Data.DBErrorType = Calrevel.Data.DBErrorType.NONE
    Private m_listDBErrorNumbers As List(Of Integer)

    Public Property DBErrorType() As Data.DBErrorType
        Get
            Return m_DBErrorType
        End Get
        Set(ByVal Value As Data.DBErrorType)
            m_DBErrorType = Value
        End Set
    End Property
    Public Property DBErrorNumbers() As List(Of Integer)
        Get
            Return m_listDBErrorNumbers
        End Get
        Set(ByVal Value As List(Of Integer))
            m_listDBErrorNumbers = Value
        End Set
    End Property
End Class
