' Lists the kinds of database write, with zero reserved for an unknown action.
#Region " Imports "
#End Region

Public Enum DbAction
   Unknown = 0
   Insert = 1
   Update = 2
   Delete = 3
End Enum
