Imports Xunit

''' <summary>Jobs 8 and 9: blogAdd.aspx and blogAdd2.aspx.</summary>
Public Class AddTests

    ''' <summary>Saves with no category picked, then picks technology, the prompt and diary, fills in the post and saves it; returns the page.</summary>
    Private Shared Function AddThroughPage(ByVal url As String, ByVal descriptionField As String, ByVal title As String, ByVal description As String) As Browser
        Dim page As New Browser(url)
        ' A save sent with no category picked, as from a browser without script, stores nothing.
        page.PostBack("txtTitle", title, descriptionField, description, "btnSave", "保存")
        page.PostBack("__EVENTTARGET", "dropCategories", "dropCategories", "2")
        ' Picking the prompt item again adds nothing.
        page.PostBack("__EVENTTARGET", "dropCategories", "dropCategories", "")
        page.PostBack("__EVENTTARGET", "dropCategories", "dropCategories", "1")
        Assert.Equal("技術;日記", page.InputValue("txtCategoryNames"))
        page.PostBack("txtTitle", title, descriptionField, description, "btnSave", "保存")
        Return page
    End Function

    <Fact>
    Public Sub PlainTextPostIsSavedWithItsPickedCategoriesInOrder()
        DeletePosts()
        Dim page As Browser = AddThroughPage("blogAdd.aspx", "txtDescription", "追加した記事", "本文です")

        ' The validators stop an empty title or no category in the browser.
        Assert.Contains("RequiredFieldValidator1.controltovalidate = ""txtTitle""", page.Html)
        Assert.Contains("RequiredFieldValidator3.controltovalidate = ""txtCategoryNames""", page.Html)
        Dim strBlogID As String = Rows("SELECT BlogID FROM tblBlog WHERE Title = @p0 AND Description = @p1 AND EntryDateTime >= @p2", "追加した記事", "本文です", Date.Today)
        Assert.NotEqual("", strBlogID)
        ' The links hold the new post's ID, in the order the categories were picked.
        Assert.Equal(strBlogID & "|2;" & strBlogID & "|1", Rows("SELECT BlogID, CategoryID FROM tblBlogCatLinks ORDER BY rowid"))
        Assert.Contains("<span class=""categories"">日記;技術</span>", New Browser("BlogDisplay.aspx").Html)
    End Sub

    <Fact>
    Public Sub EditorMarkupIsStoredAsItIsAndShowsAsMarkup()
        DeletePosts()
        AddPost("前の記事", "本文", Date.Today.AddDays(-1), 3)
        AddThroughPage("blogAdd2.aspx", "ftbDescription", "太字の記事", "<b>bold</b>")

        Dim strBlogID As String = Rows("SELECT BlogID FROM tblBlog WHERE Title = @p0 AND Description = @p1", "太字の記事", "<b>bold</b>")
        Assert.Equal(strBlogID & "|2;" & strBlogID & "|1", Rows("SELECT BlogID, CategoryID FROM tblBlogCatLinks WHERE CategoryID <> 3 ORDER BY rowid"))
        Assert.Contains("<div><b>bold</b></div>", New Browser("BlogDisplay.aspx").Html)
    End Sub
End Class
