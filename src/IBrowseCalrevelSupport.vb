' Describes a browse request. The caller first sets credentials, cabinet identifiers, a target URL
' and a timeout as properties. Post then sends the request and returns a Boolean result. Post also
' has a ByRef string that the implementation can use to pass an error message back to the caller.
#Region " Imports "
#End Region

Public Interface IBrowseCalrevelSupport

   '====================================================================================================
   ' Description: Properties for the browse
   '
   ' Modification History:
   '
   ' Date      Comments
   ' 7/27/2006 Created
   '====================================================================================================
   Property UserName() As String
   Property UserNameID() As String
   Property CalrevelLite() As Boolean
   Property ProductVersions() As String
   Property Password() As String
   Property PasswordID() As String
   Property CabinetsID() As String
   Property CabinetsPIN() As String
   Property CabinetsUserName() As String
   Property URL() As String
   ''' <summary>
   ''' The timeout is a plain Integer, and the implementation decides its unit.
   ''' </summary>
   Property RequestTimeout() As Integer

   '====================================================================================================
   ' Description: Post the request
   '
   ' Modification History:
   '
   ' Date      Comments
   ' 7/27/2006 Created
   '====================================================================================================
   Function Post(ByRef strError As String) As Boolean

End Interface
