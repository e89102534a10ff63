Imports Xunit

''' <summary>Jobs 1 to 7: BlogDisplay.aspx.</summary>
Public Class DisplayTests

    ''' <summary>
    ''' Six posts dated one to six days back, one at 01:00 today and one tomorrow: the front page
    ''' shows five, newest first, so 過去5, 過去6 and the future post all drop out.
    ''' </summary>
    <Fact>
    Public Sub FrontPageListsTheFiveNewestPostsUpToTodayWithCategoriesAndMarkedDays()
        DeletePosts()
        For i As Integer = 6 To 1 Step -1
            AddPost("過去" & i, "本文" & i, Date.Today.AddDays(-i), 3)
        Next
        ' Today's post links categories 1 and 2, which show in that order as 日記;技術, and its BlogID
        ' builds the expected permalink.
        Dim intToday As Integer = AddPost("今日", "今日の本文", Date.Today.AddHours(1), 1, 2)
        AddPost("明日", "未来", Date.Today.AddDays(1).AddHours(1), 2)

        Dim page As New Browser("BlogDisplay.aspx")

        Assert.Equal("今日,過去1,過去2,過去3,過去4", page.Titles())
        Assert.Contains("<span class=""categories"">日記;技術</span>", page.Html)
        Assert.Contains("href='BlogDisplay.aspx?permalink=" & intToday & "'", page.Html)
        Assert.Contains(Date.Today.Year.ToString(), page.Label("lblDisplayStartDate"))
        ' Each category with posts once; the category with only a future post is listed too.
        Assert.Equal(1, CountOf(page.Html, "href='BlogDisplay.aspx?categoryid=2'>技術</a>"))
        ' Six posts link to category 3, yet its link appears once; category 4 has no post and so
        ' no link.
        Assert.Equal(1, CountOf(page.Html, "href='BlogDisplay.aspx?categoryid=3'>ニュース</a>"))
        Assert.DoesNotContain("categoryid=4'", page.Html)
        ' Today holds a post and is marked; tomorrow cannot be picked.
        Assert.Contains("'calBlog','" & Browser.DayNumber(Date.Today) & "')"" style=""color:White"">", page.Html)
        ' A future day renders with no link that carries its day number.
        Assert.DoesNotContain("'calBlog','" & Browser.DayNumber(Date.Today.AddDays(1)) & "'", page.Html)
    End Sub

    ''' <summary>
    ''' Both posts share a date; the permalink of the first must list it alone and hide the next
    ''' button.
    ''' </summary>
    <Fact>
    Public Sub PermalinkShowsThatPostAlone()
        DeletePosts()
        Dim intBlogID As Integer = AddPost("一つ目", "本文", Date.Today, 1)
        AddPost("二つ目", "本文", Date.Today, 1)

        Dim page As New Browser("BlogDisplay.aspx?permalink=" & intBlogID)

        Assert.Equal("一つ目", page.Titles())
        Assert.Equal("固定リンク: " & intBlogID, page.Label("lblDisplayPermalink"))
        Assert.DoesNotContain("id=""btnNext""", page.Html)
    End Sub

    ''' <summary>
    ''' 新しい技術 is dated a day before 古い技術 yet comes first, so this order is not by EntryDateTime
    ''' alone; 日記だけ lacks category 2 and is left out.
    ''' </summary>
    <Fact>
    Public Sub CategoryShowsItsPostsNewestFirstAndAnUnknownIdShowsNoName()
        DeletePosts()
        AddPost("古い技術", "本文", Date.Today.AddDays(-2), 2)
        AddPost("日記だけ", "本文", Date.Today.AddDays(-1), 1)
        AddPost("新しい技術", "本文", Date.Today.AddDays(-3), 1, 2)

        Dim page As New Browser("BlogDisplay.aspx?categoryid=2")
        Assert.Equal("新しい技術,古い技術", page.Titles())
        Assert.Equal("カテゴリー[技術]", page.Label("lblDisplayCategory"))

        ' An ID that matches no category still renders the label, with empty brackets, and no
        ' posts.
        page = New Browser("BlogDisplay.aspx?categoryid=99")
        Assert.Equal("", page.Titles())
        Assert.Equal("カテゴリー[]", page.Label("lblDisplayCategory"))
    End Sub

    <Fact>
    Public Sub MovingToLastMonthAndPickingADayListPostsUpToThatPoint()
        DeletePosts()
        ' lastMonth is the first of the previous month, so AddDays(8) is the 9th, AddDays(9) the
        ' 10th and AddDays(10) the 11th.
        Dim firstOfMonth As New Date(Date.Today.Year, Date.Today.Month, 1)
        Dim lastMonth As Date = firstOfMonth.AddMonths(-1)
        AddPost("九日", "本文", lastMonth.AddDays(8).AddHours(9), 1)
        AddPost("十日", "本文", lastMonth.AddDays(9).AddHours(23), 1)
        AddPost("十一日", "本文", lastMonth.AddDays(10).AddHours(9), 1)
        AddPost("今月", "本文", firstOfMonth.AddHours(12), 1)
        Dim page As New Browser("BlogDisplay.aspx")

        ' The month view lists the posts up to the start of the month after the one shown.
        page.ClickCalendar("V" & Browser.DayNumber(lastMonth))
        ' 今月, at noon on this month's first day, falls past the cutoff.
        Assert.Equal("十一日,十日,九日", page.Titles())
        ' The label carries the cutoff's year, which differs from lastMonth's when lastMonth is
        ' December.
        Assert.Contains(firstOfMonth.Year.ToString(), page.Label("lblDisplayStartDate"))
        Assert.Contains("'calBlog','" & Browser.DayNumber(lastMonth.AddDays(8)) & "')"" style=""color:White"">", page.Html)

        ' A day lists the posts up to the end of that day.
        page.ClickCalendar(Browser.DayNumber(lastMonth.AddDays(9)))
        ' The post at 23:00 on the 10th still counts, but the one on the 11th does not.
        Assert.Equal("十日,九日", page.Titles())
        Assert.Contains("10", page.Label("lblDisplayStartDate"))
    End Sub

    <Fact>
    Public Sub SearchFindsTheTermInTitleOrDescription()
        DeletePosts()
        AddPost("猫の話", "犬はいない", Date.Today, 1)
        AddPost("犬の話", "猫もいる", Date.Today, 1)
        AddPost("鳥の話", "何もいない", Date.Today, 1)
        Dim page As New Browser("BlogDisplay.aspx")

        ' 猫 is in the title of 猫の話 and the description of 犬の話; 鳥の話 has it in neither.
        page.PostBack("txtSearch", "猫", "btnSearch", "検索")

        ' The second value binds to the Description placeholder by position.
        Assert.Equal("犬の話,猫の話", page.Titles())
        Assert.Equal("検索条件[猫]", page.Label("lblDisplaySearchTerm"))
        Assert.DoesNotContain("id=""btnNext""", page.Html)
    End Sub

    <Fact>
    Public Sub SearchRunsNoQueryForSemicolonOrDashesAfterTheFirstCharacterAndMatchesTheEncodedTerm()
        DeletePosts()
        AddPost(";猫;犬", "&lt;b&gt; x--y", Date.Today, 1)
        ' A permalink to no post leaves the list empty, so a query that ran would show.
        Dim page As New Browser("BlogDisplay.aspx?permalink=0")

        ' Each term has a semicolon or a double dash after its first character, so the list and
        ' the search label stay empty.
        For Each term As String In {"猫;", "x--"}
            page.PostBack("txtSearch", term, "btnSearch", "検索")
            Assert.Equal("", page.Titles())
            Assert.Equal("", page.Label("lblDisplaySearchTerm"))
        Next

        page.PostBack("txtSearch", ";猫", "btnSearch", "検索")
        Assert.Equal(";猫;犬", page.Titles())

        page = New Browser("BlogDisplay.aspx?permalink=0")
        ' Neither the title nor the stored description holds a raw <b, so this match shows that
        ' the term is encoded before the query runs.
        page.PostBack("txtSearch", "<b", "btnSearch", "検索")
        Assert.Equal(";猫;犬", page.Titles())
        Assert.Contains("検索条件[&lt;b]", page.Html)
    End Sub

    <Fact>
    Public Sub BothNextButtonsShowTheNextOlderPageWithoutRepeatingOrSkipping()
        DeletePosts()
        ' Seven posts, from 記事1 yesterday to 記事7 seven days back: five fill the first page and two
        ' the second.
        For i As Integer = 7 To 1 Step -1
            AddPost("記事" & i, "本文", Date.Today.AddDays(-i), 1)
        Next

        For Each button As String In {"btnNext", "btnNext2"}
            Dim page As New Browser("BlogDisplay.aspx")
            Assert.Equal("記事1,記事2,記事3,記事4,記事5", page.Titles())

            page.PostBack(button, "次へ")
            Assert.Equal("記事6,記事7", page.Titles())
            ' The second button still renders when the page holds fewer than five posts.
            Assert.Contains("id=""btnNext2""", page.Html)

            ' No older posts: the list is empty and both buttons are hidden.
            page.PostBack(button, "次へ")
            Assert.Equal("", page.Titles())
            Assert.DoesNotContain("id=""btnNext""", page.Html)
            Assert.DoesNotContain("id=""btnNext2""", page.Html)
        Next
    End Sub

    ''' <summary>
    ''' Counts non-overlapping occurrences by the length removed: for "abab" and "ab", 4 characters
    ''' go and 4 \ 2 = 2. The part must not be empty, as its length is the divisor.
    ''' </summary>
    Private Shared Function CountOf(ByVal text As String, ByVal part As String) As Integer
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function
End Class
