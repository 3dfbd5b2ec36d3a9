' Extends the audit hooks with setup. Init takes the audit timestamp, program, user and
' workstation details, and SetDbEngine hands over the engine by reference. Add then records one
' action against a table.
#Region " Imports "
Imports Calrevel.Data
#End Region

Public Interface ICustomAuditor
   Inherits IAuditor
   Function Init(ByVal auditDateTimeStamp As Date, ByVal programUsedLocalLangText As String, ByVal programDllName As String, ByVal userId As String, ByVal userName As String, ByVal workstation As String) As Boolean
   Function SetDbEngine(ByRef dbEngine As DCEngine) As Boolean
   Function Add(ByVal dbAction As DbAction, ByVal tableName As String, ByVal recordsAffectedFieldValueList As String, ByVal reservedFutureUse As String) As Boolean
End Interface
