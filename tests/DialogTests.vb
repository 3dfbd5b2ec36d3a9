''' <summary>Answers a dialog from a timer of the calling thread, which runs inside the dialog's message loop.</summary>
Friend Module Dialogs

    Friend Sub Answer(ByVal match As Func(Of Form, Boolean), ByVal act As Action(Of Form))
        Dim timer As New Timer With {.Interval = 100}
        Dim ticks As Integer
        AddHandler timer.Tick, Sub()
                                   ticks += 1
                                   Dim forms As Form() = Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible).ToArray()
                                   Dim found As Form = forms.FirstOrDefault(match)
                                   If found Is Nothing AndAlso ticks < 100 Then Return
                                   timer.Dispose()
                                   If found IsNot Nothing Then act(found) Else Array.ForEach(forms, Sub(f) f.Close())
                               End Sub
        timer.Start()
    End Sub

End Module
