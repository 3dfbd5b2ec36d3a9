Option Explicit On 

Imports System.Text.RegularExpressions
Imports System.Text

''' <summary>
''' deals with masking CC numbers 
''' </summary>
''' <remarks></remarks>
Friend Class PCICardMasker

    Private Shared _cardMatchRegex As Regex = New Regex("\D[3|4|5|6](?:\d[ -]*?){13,18}\D")

    ''' <summary>
    ''' Find CC numbers and mask them
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CleanString(ByVal input As String) As String

        If (String.IsNullOrEmpty(input)) Then
            Return input
        End If

        'to keep our regex for beginning and ending numeric
        input = " " & input & " "

        Dim output As String = _cardMatchRegex.Replace(input, AddressOf SixDotFourReplacement)
        output = output.Substring(1, output.Length - 2)

        Return output

    End Function

    ''' <summary>
    ''' handles a matched CC number
    ''' </summary>
    ''' <param name="match"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function SixDotFourReplacement(ByVal match As Match) As String

        Dim i As Integer = 0
        Dim numct As Integer = 0
        Dim pre As Integer = -1
        Dim post As Integer = -1
        Dim cardstring As String = match.ToString()

        'convert the string to a char array for manipulation
        Dim chars() As Char = cardstring.ToCharArray()

        Dim sb As New StringBuilder


        'find the first number, presumed to be the start of card
        For i = 0 To chars.GetUpperBound(0)
            If (IsNumeric(chars(i))) Then
                numct += 1
            End If

            'if we have six numbers...
            If (numct > 6) Then
                pre = i
                Exit For
            End If
        Next

        'work backwards to find the last four numbers
        numct = 0
        For i = chars.GetUpperBound(0) To 0 Step -1
            If (IsNumeric(chars(i))) Then
                numct += 1
            End If

            If (numct > 4) Then
                post = i
                Exit For
            End If
        Next

        'intermediate numbers, mask.
        If (pre < 0 Or post < 0) Then
            Return cardstring
        End If

        For i = pre To post
            If (IsNumeric(chars(i))) Then
                chars(i) = "x"c
            End If
        Next

        For i = 0 To chars.GetUpperBound(0)
            sb.Append(chars(i))
        Next

        Return sb.ToString()

    End Function

End Class
