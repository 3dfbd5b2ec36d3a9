''' <summary>
''' Language files as LangSupport reads them, with upper-case names (LangSupport upper-cases the
''' name, not the folder) in a lower-case folder under the test root.
''' </summary>
Friend Module LangFiles

    Friend ReadOnly Dir As String = Path.Combine(Root, "lang")
    ''' <summary>
    ''' Its initializer runs WriteAll when the module is first touched, so the files exist before
    ''' any test uses Dir or NewLang.
    ''' </summary>
    Private ReadOnly Written As Boolean = WriteAll()

    Private Function WriteAll() As Boolean
        Directory.CreateDirectory(Dir)
        ' Each entry is section|code|value. The English set is the last fallback, so codes 2, 3
        ' and 4 are found only here when another language is selected.
        Write("INTENG_APP", "en", "Text|1|Hello", "Text|2|English only", "Text|3|Fields %0 and %1", "Text|4|Saved.%A7",
              "Menu|10|File", "Menu|Save|Save as", "Message|100|Body %0", "Message|101|Title", "MSGAPPENDCODE|7|See the manual.",
              "Lookup|50|Yes (en)", "tblViewColumn|11|Quantity", "tblViewColumn|21|Price")
        Write("INTENG_APPC", "en", "Text|5|Custom English")
        Write("FRENCH_APP", "fr-FR", "Text|1|Bonjour", "Text|6|base only")
        Write("FRENCH_APPC", "fr-FR", "Text|7|base custom")
        Write("CANADIAN_APP", "fr-CA", "Text|1|Allo")
        Write("CANADIAN_APPC", "fr-CA", "Text|1|Salut", "Text|8|user custom")
        Write("CANADIAN_C", "fr-CA", "CalrevelAbout|1|A propos", "CalrevelAbout|80|Produit")
        Write("INTENG_C", "en", "Message|20000|Logon")
        Return True
    End Function

    ''' <summary>Writes a file of "section|code|value" entries.</summary>
    Private Sub Write(ByVal name As String, ByVal tag As String, ByVal ParamArray entries As String())
        ' The PK attribute is the first three letters of the name, so a name needs at least three
        ' characters. Values go in unescaped, so entries must not hold quotes, < or &.
        Dim xml As New Text.StringBuilder($"<LANGUAGE IETFTAG=""{tag}"" PK=""{name.Substring(0, 3)}"" DISPLAYNAME=""{name}"">")
        For Each section In entries.Select(Function(e) e.Split("|"c)).GroupBy(Function(p) p(0))
            xml.Append($"<FORM NAME=""{section.Key}"">")
            For Each p In section
                xml.Append($"<CONTROL CODE=""{p(1)}"" VALUE=""{p(2)}""/>")
            Next
            xml.Append("</FORM>")
        Next
        File.WriteAllText(Path.Combine(Dir, name & ".XML"), xml.Append("</LANGUAGE>").ToString())
    End Sub

    Friend Function NewLang(ByVal langName As String, ByVal baseLangName As String, Optional ByVal suffix As String = "APP", Optional ByVal langPath As String = Nothing) As LangSupport
        ' A Nothing path falls back to Dir. The suffix picks the file set: APP reads NAME_APP and
        ' NAME_APPC, as the first test shows.
        Dim lang As New LangSupport With {.LangPath = If(langPath, Dir), .BaseLangName = baseLangName, .LangName = langName}
        lang.SelectLanguage(suffix)
        Return lang
    End Function

End Module

Public Class LangSupportTests

    <Fact>
    Public Sub L1_LangSupport()
        Dim lang As LangSupport = NewLang("Canadian", "French")
        ' Lookup order traced by code: 1 comes from CANADIAN_APPC over CANADIAN_APP, 8 is user
        ' custom, 7 base custom, 6 base, 5 English custom and 2 English, while 99, found nowhere,
        ' gives an empty string.
        Assert.Equal({"Salut", "user custom", "base custom", "base only", "Custom English", "English only", ""},
                     {1, 8, 7, 6, 5, 2, 99}.Select(Function(code) lang.GetLangText(code)))
        ' CAN is the PK written for CANADIAN, and the display name is expected from the custom
        ' file.
        Assert.Equal({"fr-CA", "CAN", "CANADIAN_APPC"}, {lang.IetfLangcode, lang.CalrevelLangCode, lang.DisplayName})
        Assert.Equal("Bonjour", lang.GetBaseLangText(1))
        Assert.Equal("base custom", lang.GetBaseLangTextEx(7, "d"))
        Assert.Equal("Hello", lang.GetEnglishLangText(1))
        Assert.Equal("d", lang.GetEnglishLangTextEx(99, "d"))
        Assert.Equal("Fields a and b", lang.GetLangTextEx(3, "", "a", "b"))
        Assert.Equal("Default x", lang.GetLangTextEx(99, "Default %0", New Object() {"x"}))
        ' The Ex call expands %A7 in text 4 into two line breaks followed by MSGAPPENDCODE entry
        ' 7, while the plain call on the next line returns the raw text.
        Assert.Equal("Saved." & vbCrLf & vbCrLf & "See the manual.", lang.GetLangTextEx(4))
        Assert.Equal("Saved.%A7", lang.GetLangText(4))
        Assert.Equal("Def y", lang.GetLangSectionTextEx("Text", 99, "Def %0", New Object() {"y"}))
        Assert.Equal({"File", "d", "File", "d", "Yes (en)"}, {lang.GetLangMenuText(10), lang.GetLangMenuTextEx(99, "d"),
                     lang.GetLangINI(10, "Menu"), lang.GetLangINIEx(99, "Menu", "d"), lang.GetLangSectionText("Lookup", 50)})
        ' A % in a field value is not taken for a placeholder.
        Assert.Equal("Body 50%1", lang.GetLangMsgText(100, New Object() {"50%1"}))
        Assert.Equal("d", lang.GetLangMsgTextEx(99, Nothing, "d"))
        ' Section and code are matched without regard to case, with the leading space ignored, so
        ' MENU and " save" find Menu|Save.
        Assert.Equal({"Save as", "d"}, {lang.GetTextByStringCode("MENU", " save"), lang.GetTextByStringCode("Menu", "Open", "d")})
        Assert.Equal({"1=Salut", "6=base only"}, lang.GetLangSectionDictionary("Text").Select(Function(e) e.Key & "=" & e.Value))
        Assert.Equal("{x} 3 of 5", LangSupport.FormatDefaultText("{x} %0 of %1", 3, 5))
    End Sub

    <Fact>
    Public Sub L1_Fallbacks()
        Dim lang As LangSupport = NewLang("Klingon", "Vulcan")
        ' With neither language file present, both names fall back to INTENG and text comes from
        ' the English file.
        Assert.Equal({"INTENG", "INTENG", "Hello"}, {lang.LangName, lang.BaseLangName, lang.GetLangText(1)})
        Assert.EndsWith("INTENG_APP.XML", lang.LangFile)
        lang = NewLang("Klingon", "French")
        ' An unknown language with a known base takes the base as its language and still falls
        ' back to English for code 2.
        Assert.Equal({"French", "Bonjour", "English only"}, {lang.LangName, lang.GetLangText(1), lang.GetLangText(2)})
        Assert.Equal("d", NewLang("French", "French", "NONE").GetLangTextEx(1, "d"))

        ' In default English (an application type in the path) captions keep their designer text.
        lang = NewLang("INTENG", "INTENG", , "[TUX]" & Dir)
        Dim label As New Label With {.Text = "Designer"}
        lang.SetLangCaptionData(label, 1)
        Assert.True(lang.LangDefault)
        Assert.Equal("Designer", label.Text)
        lang.SetLangCaptionDataEx(label, 1)
        Assert.Equal("Hello", label.Text)
    End Sub

    <Fact>
    Public Sub L1_Captions()
        Dim lang As LangSupport = NewLang("Canadian", "French")
        Dim caption As New Label With {.Text = "x"}, missing As New Label With {.Text = "x"}, appended As New Label With {.Text = "x"}
        Dim box As New TextBox, menu As New ToolStripMenuItem("m")
        lang.SetLangCaptionData(caption, 1)
        ' A code with no text leaves the caption as it was.
        lang.SetLangCaptionData(missing, 99)
        ' Found text is wrapped in the given prefix and suffix and added after the existing text,
        ' giving x[base only].
        lang.SetLangCaptionDataAppendEx(appended, 6, "", "[", "]")
        lang.SetLangMenuCaptionData(menu, 10)
        lang.SetLangTextData(box, 2)
        Assert.Equal({"Salut", "x", "x[base only]", "File", "English only"}, {caption.Text, missing.Text, appended.Text, menu.Text, box.Text})
        lang.SetLangCaptionDataEx(missing, 99, "dflt")
        Assert.Equal("dflt", missing.Text)
    End Sub

    <Fact>
    Public Sub L1_Messages()
        Dim lang As LangSupport = NewLang("Canadian", "French")
        Dim seen As String = ""
        ' Message boxes are recognised by a title ending in ')', and the private field msgbox_text
        ' holds the body shown.
        Answer(Function(f) f.Text.EndsWith(")"), Sub(f)
                                                     seen = f.Text & ":" & f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
                                                     f.Controls.OfType(Of Button).First().PerformClick()
                                                 End Sub)
        Assert.Equal(MsgBoxResult.Ok, lang.DispLangMsg(100, MsgBoxStyle.OkOnly, 101, New Object() {"x"}))
        ' The title is text 101 followed by message code 100 padded to five digits, and %0 in
        ' message 100 takes x.
        Assert.Equal("Title(00100):Body x", seen)
        Answer(Function(f) f.Text.EndsWith(")"), Sub(f)
                                                     seen = f.Text
                                                     f.Controls.OfType(Of Button).First(Function(b) b.Text = "No").PerformClick()
                                                 End Sub)
        Assert.Equal(MsgBoxResult.No, lang.DispLangMsgEx(99, MsgBoxStyle.YesNo, 98, Nothing, "Default body", "Default title"))
        ' Codes 98 and 99 have no text, so the defaults are shown and the title carries 00099.
        Assert.Equal("Default title(00099)", seen)
    End Sub

    <Fact>
    Public Sub L1_LookupList()
        Sql("INSERT INTO tblLookup VALUES ('YESNO', 'Y', 'Yes', 50), ('YESNO', 'N', 'No', 0)")
        Dim lang As LangSupport = NewLang("Canadian", "French")
        Using engine As DCEngine = NewEngine()
            Dim list As Object = lang.GetLangLookupList("YESNO", engine)
            ' The 50 on the Y row matches the Lookup|50 entry, so Y shows Yes (en), while N, with
            ' 0, keeps its name No and an unknown value gives an empty string.
            Assert.Equal({"Yes (en)", "No", ""}, {lang.GetLangLookupDispName(list, "Y"), lang.GetLangLookupDispName(list, "N"), lang.GetLangLookupDispName(list, "X")})
            Assert.Equal("N", lang.GetLangLookupValue(list, "No"))
            Assert.Null(lang.GetLangLookupList("NONE", engine))
            Assert.Null(lang.GetLangLookupList("YESNO", Nothing))
        End Using
        Sql("DELETE FROM tblLookup")
    End Sub

    <Fact>
    Public Sub L2_LangDisplayName()
        Assert.Equal("Name", New LangDisplayNameAttribute(1, "Name").DisplayName)
        LangDisplayNameAttribute.LangSupport = NewLang("Canadian", "French")
        Try
            ' With a LangSupport set, code 1 gives Salut, the three-argument form reads from the
            ' Lookup section and a missing code keeps its default. An empty default is expected to
            ' give an empty name even for code 1.
            Assert.Equal({"Salut", "Yes (en)", "Other", ""}, {New LangDisplayNameAttribute(1, "Name").DisplayName,
                         New LangDisplayNameAttribute(50, "Lookup", "Name").DisplayName, New LangDisplayNameAttribute(99, "Other").DisplayName,
                         New LangDisplayNameAttribute(1, "").DisplayName})
        Finally
            ' The LangSupport property is shared, so it is reset for later tests.
            LangDisplayNameAttribute.LangSupport = Nothing
        End Try
    End Sub

End Class
