Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Shows a single borderless, topmost busy dialog on its own thread, shared by nested callers
''' through a count. Each Show should be matched by a Hide, and the dialog closes when the count
''' returns to zero or the timeout fires.
''' </summary>
Public Class WaitDialog

    Public Sub Show(message As String)
        ' Uses a default timeout of 120 seconds.
        Show(message, 120)
    End Sub

    Public Sub Show(message As String, timeoutInSeconds As Integer)
        SyncLock _lock
            _showCount += 1
            ' Only the first of nested Show calls opens a dialog. Later calls only raise the
            ' count, so their message is never displayed.
            If _showCount > 1 Then Return
            If _timer Is Nothing Then
                _timer = New System.Timers.Timer()
                ' The timeout closes the dialog however many Show calls are still open.
                AddHandler _timer.Elapsed, Sub(sender As Object, e As System.Timers.ElapsedEventArgs)
                                               SyncLock _lock
                                                   _showCount = Math.Min(_showCount, 1)
                                               End SyncLock
                                               Hide()
                                           End Sub
            Else
                ' When the timer is reused, stopping it first makes the countdown restart with the
                ' new interval.
                _timer.Stop()
            End If
            ' Converts seconds to milliseconds; for example, 120 gives 120000.
            _timer.Interval = timeoutInSeconds * 1000
            _timer.Start()
            ' The dialog runs its own modal loop on a separate thread so the caller is not
            ' blocked. The message is passed as the thread's start argument.
            Dim t = New Thread(AddressOf ShowWaitDialog)
            t.Start(message)
        End SyncLock
    End Sub

    Public Sub Hide()
        SyncLock _lock
            ' A Hide with no open Show is ignored, so the count does not go below zero.
            If _showCount <= 0 Then Return
            _showCount -= 1
            If _showCount = 0 AndAlso _timer IsNot Nothing Then
                _timer.Stop()
                _showCount = 0
                Try
                    If _waitDialog IsNot Nothing Then
                        ' The form belongs to the thread that created it, so a close requested
                        ' from another thread is passed to that thread with Invoke.
                        If Not _waitDialog.InvokeRequired Then
                            _waitDialog.Close()
                        Else
                            Dim hideDlgExec = Sub() _waitDialog.Close()
                            _waitDialog.Invoke(hideDlgExec)
                        End If
                        _waitDialog = Nothing
                    End If
                Catch ex As Exception
                    ' The reference is cleared even on failure, so the next Show can build a new
                    ' dialog. A dialog not yet shown then closes itself in its Shown handler.
                    _waitDialog = Nothing
                End Try
            End If
        End SyncLock
    End Sub

    Private Sub ShowWaitDialog(message As Object)
        Dim dialog As Form
        SyncLock _lock
            ' Builds nothing if a dialog already exists, or if Hide brought the count to zero
            ' before this thread ran.
            If _waitDialog IsNot Nothing Then Return
            If _showCount <= 0 Then Return

            Dim executingAssembly = System.Reflection.Assembly.GetExecutingAssembly()
            ' Centres the form in the primary working area. For example, a 1920-pixel-wide area at
            ' left 0 gives 0 + (1920 - 340) \ 2 = 790.
            Dim left = _screenLeft + ((_screenWidth - FormWidth) \ 2)
            Dim top = _screenTop + ((_screenHeight - FormHeight) \ 2)

            _waitDialog = New Form() With {
                .Location = New Point(left, top),
                .AutoScaleMode = System.Windows.Forms.AutoScaleMode.None,
                .BackColor = Color.FromArgb(0, 173, 198),
                .ControlBox = False,
                .ForeColor = Color.White,
                .FormBorderStyle = FormBorderStyle.None,
                .MaximizeBox = False,
                .MinimizeBox = False,
                .UseWaitCursor = True,
                .ShowIcon = False,
                .ShowInTaskbar = False,
                .Size = New Size(FormWidth, FormHeight),
                .StartPosition = FormStartPosition.Manual,
                .TopMost = True
            }
            Dim loading As PictureBox = New PictureBox()
            Dim stream As System.IO.Stream = executingAssembly.GetManifestResourceStream("Loading_OnTeal.gif")
            loading.Image = Image.FromStream(stream)
            loading.Left = 18
            loading.Top = 18
            _waitDialog.Controls.Add(loading)

            Dim label As Label = New Label()
            label.ForeColor = Color.White
            label.BackColor = Color.Transparent
            label.Text = message.ToString()
            label.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            label.TextAlign = ContentAlignment.MiddleCenter
            label.Anchor = AnchorStyles.None
            ' Centres the label on the point 170, 35, which is the middle of the 340 by 70 form.
            label.Left = 170 - (label.Width \ 2)
            label.Top = 35 - (label.Height \ 2)
            _waitDialog.Controls.Add(label)

            Dim logo As PictureBox = New PictureBox()
            Dim stream2 As System.IO.Stream = executingAssembly.GetManifestResourceStream("Calrevel_Hands_W_32x32.png")
            logo.Image = Image.FromStream(stream2)
            logo.Left = 290
            logo.Top = 18
            _waitDialog.Controls.Add(logo)

            ' Hide may run before the dialog shows: the dialog then closes as soon as it is shown.
            dialog = _waitDialog
            AddHandler dialog.Shown, Sub() If _waitDialog IsNot dialog Then dialog.Close()
        End SyncLock
        Try
            ' Blocks this thread until Hide or the Shown handler closes the dialog, then releases
            ' its resources.
            dialog.ShowDialog()
            dialog.Dispose()
        Catch ex As Exception
            'don't do anything
        End Try
    End Sub

    Private _lock As [Object] = New [Object]()
    Private _showCount As Integer = 0
    Private _timer As System.Timers.Timer
    Private _waitDialog As Form
    ''' <summary>
    ''' The screen area is read only once, when the instance is created.
    ''' </summary>
    Private _screenWidth As Integer = Screen.PrimaryScreen.WorkingArea.Width()
    Private _screenHeight As Integer = Screen.PrimaryScreen.WorkingArea.Height()
    Private _screenLeft As Integer = Screen.PrimaryScreen.WorkingArea.Left()
    Private _screenTop As Integer = Screen.PrimaryScreen.WorkingArea.Top()
    Private Const FormWidth As Integer = 340
    Private Const FormHeight As Integer = 70
End Class
