#Region " Imports "
#End Region

Namespace Global

''' <summary>
''' These values match the public Calrevel.Common.LogLevel one for one.
''' </summary>
Friend Enum LogLevel
   'TraceEventType has a value for Verbose = 0, which does not fit
   ' cleanly into a set of "flags"
   Critical = 1
   [Error] = 2
   Warning = 4
   Information = 8
   Trace = 16
End Enum

''' <summary>
''' Each level ORs in every more severe bit: Error = 3, Warning = 7, Information = 15 and Trace =
''' 31. All = -1 sets every bit.
''' </summary>
<Flags()> _
Friend Enum EnabledLogLevels
   Off = 0
   Critical = 1
   [Error] = Critical Or 2
   Warning = [Error] Or 4
   Information = Warning Or 8
   Trace = Information Or 16
   All = -1
End Enum

Friend Interface ILogger
   Property Level() As EnabledLogLevels

   Sub Write(ByVal severity As LogLevel, ByVal message As String)
   Sub WriteFormatted(ByVal severity As LogLevel, ByVal message As String, ByVal ParamArray messageParams() As Object)
   Sub WriteException(ByVal severity As LogLevel, ByVal ex As Exception, ByVal message As String, Optional ByVal includeStackTrace As Boolean = True)

End Interface

End Namespace
