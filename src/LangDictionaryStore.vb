''' <summary>
''' The language dictionaries loaded by every LangSupport of the process, keyed by file name.
''' </summary>
Friend NotInheritable Class LangDictionaryStore

    Public Shared DictionaryStore As Dictionary(Of String, LangDictionary)

End Class
