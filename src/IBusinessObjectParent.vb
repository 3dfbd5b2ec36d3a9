' Exposes a settable database engine and auditor, plus a read-only data table.
#Region " Using "
Imports Calrevel.Data
#End Region

Public Interface IBusinessObjectParent
   Property DBEngine() As DCEngine
   Property Auditor() As DataPack.Auditor
   ReadOnly Property DataTable() As DataTable

End Interface
