Imports Xunit

''' <summary>Jobs 10 and 11: BlogEdit.aspx.</summary>
Public Class EditTests

    ''' <summary>
    ''' The post starts in categories 1 and 2. Adding 3 on the page and saving must store the new
    ''' title, the editor markup as posted, and exactly three links in pick order.
    ''' </summary>
    <Fact>
    Public Sub EditLoadsThePostAndSaveRewritesItsTitleDescriptionAndCategoryLinks()
        DeletePosts()
        Dim intBlogID As Integer = AddPost("元の題", "<i>元の本文</i>", Date.Today, 1, 2)
        Dim page As New Browser("BlogEdit.aspx?blogid=" & intBlogID)
        Assert.Equal("元の題", page.InputValue("txtTitle"))
        ' The stored markup comes back HTML-encoded inside the editor's textarea, and PostBack
        ' decodes it when it resends the form.
        Assert.Contains("&lt;i&gt;元の本文&lt;/i&gt;</textarea>", page.Html)
        Assert.Equal("日記;技術", page.InputValue("txtCategoryNames"))

        page.PostBack("__EVENTTARGET", "dropCategories", "dropCategories", "3")
        Assert.Equal("日記;技術;ニュース", page.InputValue("txtCategoryNames"))
        page.PostBack("txtTitle", "新しい題", "ftbDescription", "<b>新しい本文</b>", "btnSave", "保存")

        ' Rows joins columns with | and rows with ;, so one row prints as title|description.
        Assert.Equal("新しい題|<b>新しい本文</b>", Rows("SELECT Title, Description FROM tblBlog WHERE BlogID = @p0", intBlogID))
        ' The links are rewritten, not added to.
        Assert.Equal("1;2;3", Rows("SELECT CategoryID FROM tblBlogCatLinks WHERE BlogID = @p0 ORDER BY rowid", intBlogID))
        Dim display As New Browser("BlogDisplay.aspx")
        Assert.Equal("新しい題", display.Titles())
        Assert.Contains("<span class=""categories"">日記;技術;ニュース</span>", display.Html)
    End Sub

    ''' <summary>
    ''' The deleted post is the only one in category 4, so that category must vanish from the
    ''' display page while the other post remains.
    ''' </summary>
    <Fact>
    Public Sub DeleteRemovesThePostAndItsLinks()
        DeletePosts()
        AddPost("残る記事", "本文", Date.Today.AddDays(-1), 1)
        Dim intBlogID As Integer = AddPost("消す記事", "本文", Date.Today, 1, 4)
        Dim page As New Browser("BlogEdit.aspx?blogid=" & intBlogID)

        page.PostBack("btnDelete", "削除")

        Assert.Equal("", Rows("SELECT BlogID FROM tblBlog WHERE BlogID = @p0", intBlogID))
        ' An empty string from Rows means that no row matched.
        Assert.Equal("", Rows("SELECT BlogID FROM tblBlogCatLinks WHERE BlogID = @p0", intBlogID))
        Dim display As New Browser("BlogDisplay.aspx")
        Assert.Equal("残る記事", display.Titles())
        Assert.DoesNotContain("categoryid=4'", display.Html)
    End Sub
End Class
