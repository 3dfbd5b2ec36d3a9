' Defines the public log severities, the cumulative flag sets that enable them, and a logger with
' plain, formatted and exception writes.
#Region " Imports "
#End Region

Public Enum LogLevel
   Critical = 1
   [Error] = 2
   Warning = 4
   Information = 8
   Trace = 16
End Enum

<Flags()> _
Public Enum EnabledLogLevels
   Off = 0
   Critical = 1
   ''' <summary>
   ''' Each enabled level ORs in the levels above it. For example, Warning = 1 Or 2 Or 4 = 7, which
   ''' also turns on Critical and Error, and Trace = 31. All = -1 sets every bit.
   ''' </summary>
   [Error] = Critical Or 2
   Warning = [Error] Or 4
   Information = Warning Or 8
   Trace = Information Or 16
   All = -1
End Enum

Public Interface ILogger
   Property Level() As EnabledLogLevels

   Sub Write(ByVal severity As LogLevel, ByVal message As String)
   Sub WriteFormatted(ByVal severity As LogLevel, ByVal message As String, ByVal ParamArray messageParams() As Object)
   Sub WriteException(ByVal severity As LogLevel, ByVal ex As Exception, ByVal message As String, Optional ByVal includeStackTrace As Boolean = True)

End Interface
