''' <summary>
''' The cached text of one language file and its custom file, keyed "section|code", with the
''' language attributes read from the file.
''' </summary>
Friend Class LangDictionary

    Public Property Language As New Dictionary(Of String, String)
    Public Property LanguageCustom As New Dictionary(Of String, String)
    Public Property IETFLangCode As String
    Public Property DisplayName As String
    Public Property CalrevelLangCode As String

End Class
