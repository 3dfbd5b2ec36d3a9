''' <summary>
''' Seeds a user group, its user, two views and their column rows, then checks which columns the
''' group or its user gets as restricted, selected or hidden. It covers both the view table path and
''' the head office path, and removes every seeded row in Finally.
''' </summary>
Public Class UserGroupViewColumnSourceTests

    <Fact>
    Public Sub D13_UserGroupViewColumnSource()
        Const Cabinet As String = "Stocktake Entry", HeadOffice As String = "Reorder Report"
        Sql("INSERT INTO tblUser_Group (UserG_strCode, UserG_strRestrictedStocktakeView, UserG_strRestrictedReorderView) VALUES ('G1', 'Y', 'y')",
            "INSERT INTO tblUser (User_intUserNo, User_strUserId, UserG_strCode) VALUES (5, 'jdoe', 'G1')",
            "INSERT INTO tblCabinetView VALUES (1, 'Stocktake Entry'), (2, 'Reorder Report')",
            "INSERT INTO tblViewColumn VALUES (1, 'Qty', 2, 'Y', '0', 11), (1, 'Cost', 1, 'Y', '0', 12), (1, 'Code', 0, 'Y', '1', 13), (2, 'Qty', 1, 'Y', '0', 11)",
            "INSERT INTO tblUserGroupViewColumn VALUES (1, 'G1', 'Qty', 'Y'), (1, 'G1', 'Cost', 'N'), (1, 'G1', 'Other', 'Y')",
            "INSERT INTO tblUserGroupRestrictedColumn VALUES ('Reorder Report', 'Price', 1, 'Y', 21, NULL), ('Reorder Report', 'Supplier', 2, 'Y', 22, NULL), ('Reorder Report', 'Price', 1, 'Y', 21, 'G1')")
        Try
            Using engine As DCEngine = NewEngine()
                ' Only the first view is expected to be restricted for user 5's group, and a form
                ' with no view row gives False.
                Assert.Equal({True, False, False}, {Cabinet, HeadOffice, "Client Order"}.Select(Function(c) UserGroupViewColumnSource.GetIsRestrictedFieldForFormFromUserID(c, engine, "5")))

                Dim fields = UserGroupViewColumnSource.GetDefaultRestrictedFields(Cabinet, engine, NewLang("Canadian", "French"))
                ' Code is not expected in the result, and Cost comes before Qty. Qty's text comes
                ' from the tblViewColumn|11 Quantity entry in the English file, reached by
                ' fallback, while Cost's code 12 has no entry.
                Assert.Equal({"Cost:12:", "Qty:11:Quantity"}, fields.Select(Function(f) f.FieldName & ":" & f.LangCode & ":" & f.LangString))
                Assert.True(fields.All(Function(f) f.IsRestricted AndAlso f.FormName = Cabinet AndAlso Not f.IsVisible))
                fields = UserGroupViewColumnSource.GetDefaultRestrictedFieldsHeadOffice(HeadOffice, engine, Nothing)
                ' Only the rows with no group count as defaults, and with no LangSupport the texts
                ' stay empty.
                Assert.Equal({"Price:21:", "Supplier:22:"}, fields.Select(Function(f) f.FieldName & ":" & f.LangCode & ":" & f.LangString))

                ' The group's Y rows are selected, including Other, which is not a column of the
                ' view; the user's list is read through the user's group.
                Assert.Equal({"Qty", "Other"}, UserGroupViewColumnSource.GetSelectedRestrictedFieldCodesFromUserGroupCode(Cabinet, engine, "G1"))
                Assert.Equal({"Qty", "Other"}, UserGroupViewColumnSource.GetSelectedRestrictedFieldCodesFromUserID(Cabinet, engine, "5"))
                Assert.Equal({"Cost"}, UserGroupViewColumnSource.GetHiddenRestrictedFieldCodesFromUserID(Cabinet, engine, "5"))
                Assert.Empty(UserGroupViewColumnSource.GetSelectedRestrictedFieldCodesFromUserGroupCode(Cabinet, engine, Nothing))

                Assert.Equal({"Price"}, UserGroupViewColumnSource.GetSelectedRestrictedFieldCodesFromUserGroupCodeHeadOffice(HeadOffice, engine, "G1"))
                Assert.Equal({"Price"}, UserGroupViewColumnSource.GetSelectedRestrictedFieldCodesFromUserIDHeadOffice(HeadOffice, engine, "5"))
                ' Hidden is the defaults less those selected: Supplier here, as Cost is for the
                ' view table path.
                Assert.Equal({"Supplier"}, UserGroupViewColumnSource.GetHiddenRestrictedFieldCodesFromUserIDHeadOffice(HeadOffice, engine, "5"))
            End Using
        Finally
            Sql("DELETE FROM tblUserGroupViewColumn", "DELETE FROM tblUserGroupRestrictedColumn", "DELETE FROM tblViewColumn",
                "DELETE FROM tblCabinetView", "DELETE FROM tblUser", "DELETE FROM tblUser_Group")
        End Try
    End Sub

End Class
