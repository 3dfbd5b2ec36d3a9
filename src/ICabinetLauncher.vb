' Declares how a host application opens, lists, shows and closes cabinets, and passes an
' unregister callback into OpenCabinet.
#Region " Interface ICabinetLauncher "
#Region " Imports "
#End Region

Public Interface ICabinetLauncher
   Delegate Sub UnregisterDelegate(ByRef Application As ICabinetLauncher, ByRef Properties(,) As String)

   ''' <summary>
   ''' CancelExit is ByRef, so the implementation can set it to stop the close.
   ''' </summary>
   Sub CloseAllForms(ByRef CancelExit As Boolean)
   Sub CloseApplication(ByRef CancelExit As Boolean)
   Sub OpenCabinet(ByRef Launcher As Object, ByVal Properties(,) As String, ByVal UnregDelegate As UnregisterDelegate)
   ''' <summary>
   ''' OpenCabinets is a ByRef two-dimensional string array that the implementation fills for the
   ''' caller.
   ''' </summary>
   Sub GetOpenCabinets(ByRef ApplicationName As String, ByRef OpenCabinets(,) As String)
   Sub ShowCabinet(ByVal CabinetHandle As Integer)
End Interface
#End Region
