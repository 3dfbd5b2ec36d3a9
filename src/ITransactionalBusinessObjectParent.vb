#Region " Imports "
#End Region

''' <summary>
''' This interface is declared outside Calrevel.Common and imports it for IBusinessObjectParent.
''' </summary>
Public Interface ITransactionalBusinessObjectParent
   Inherits IBusinessObjectParent

#Region " Interface Methods "
   Sub AddToBuffer(ByVal sql As String)
#End Region

   Property BulkKeyGenerator As IBulkPrimaryKeyGenerator

End Interface
