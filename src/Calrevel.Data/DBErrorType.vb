Namespace Global.Calrevel.Data

    ''' <summary>The kind of the last database error that a DCEngine met.</summary>
    Public Enum DBErrorType
        NONE = 0
        CONNECTION_ERROR = 1
        SQL_ERROR = 2
        FK_CONSTRAINT = 3
        DUPLICATE_KEY = 4
        MISSING_ARGS_ERROR = 5
    End Enum

End Namespace
