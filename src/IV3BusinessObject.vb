' Defines name-keyed property access for a business object. Values are set and read by name, with
' variants that substitute a default for null or Nothing. The interface also exposes the backing
' dictionary and a check for whether a name is present.
#Region " Using "
#End Region

Public Interface IV3BusinessObject

# Region " Property Set & Get "
   Sub PrSet(ByVal PropName As String, ByVal PropValue As Object)
   Function Pr(ByRef PropName As String) As Object
   Function PrNoNull(ByRef PropName As String, ByVal DefaultValue As Object) As Object
   Function PrNoNull(ByRef PropName As String, ByVal DefaultValue As Object, ByVal CheckForNothing As Boolean) As Object
   Function PrWithDefault(ByVal PropName As String, ByVal ValueIfNothing As Object) As Object
   ReadOnly Property PropertyDictionary() As Dictionary(Of String, Object)
   Function ContainsPr(ByVal PropName As String) As Boolean
#End Region

End Interface
