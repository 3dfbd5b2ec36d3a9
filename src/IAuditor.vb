' Declares two Boolean-returning audit hooks around a database write.
#Region " Imports "
#End Region
Public Interface IAuditor

   Function DoActionsBeforeDBWrite() As Boolean
   Function WriteAuditDetails() As Boolean

End Interface
