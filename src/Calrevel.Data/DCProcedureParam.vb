Namespace Global.Calrevel.Data

    ''' <summary>A named stored procedure parameter; ExecSP writes output values back into Value.</summary>
    Public Class DCProcedureParam

        Public Sub New(ByVal name As String, ByVal value As Object)
            Me.Name = name
            Me.Value = value
        End Sub

        Public Property Name As String
        Public Property Value As Object

    End Class

End Namespace
