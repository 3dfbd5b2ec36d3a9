Friend Class frmPassword

    ' LogonPassword fills the captions on SetForm and checks and saves the entry on SetPassword.
    Public Event SetForm()
    Public Event SetPassword(ByVal boolSet As Boolean)

    Private Sub frmPassword_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        RaiseEvent SetForm()
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        RaiseEvent SetPassword(True)
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        RaiseEvent SetPassword(False)
    End Sub

End Class
