#Region " Imports "
Imports Calrevel.Data
#End Region

''' <summary>
''' Keys come back as Strings, and the DCEngine is supplied on each GenerateNextKey call rather than
''' set once.
''' </summary>
Public Interface IBulkPrimaryKeyGenerator

   ' Set the number of keys requested 
   Sub SetNumberOfKeysToRequest(numberOfKeys As Integer)

   ' Generate the next key value from a buffer of keys
   Function GenerateNextKey(dbEngine As DCEngine) As String

End Interface
