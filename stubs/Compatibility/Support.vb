' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility): only VB6.Support.Format.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    ' A module, so callers reach it as VB6.Format as well as VB6.Support.Format.
    <HideModuleName()>
    Public Module Support

        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "",
                               Optional ByVal DayOfWeek As FirstDayOfWeek = FirstDayOfWeek.Sunday,
                               Optional ByVal WeekOfYear As FirstWeekOfYear = FirstWeekOfYear.Jan1) As String
            ' VB6's "Medium Time" is 12-hour hours and minutes with AM/PM; Strings.Format's is the long time.
            If String.Equals(Style, "Medium Time", StringComparison.OrdinalIgnoreCase) Then Style = "hh:mm tt"
            Return Strings.Format(Expression, Style)
        End Function

    End Module

End Namespace
