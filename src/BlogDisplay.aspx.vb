' Shows blog entries from an OLE DB database in a DataList. Entries are chosen by date, by
' category, by a single id or by a search term, and the calendar marks the days that have entries.
' Each query method opens its own connection from the conStringBlog app setting, binds the result
' to the list and then shows its own caption label. Page_Load hides every caption and both next
' buttons on each request, so only the method run by that request turns its parts back on. Date
' queries save the first and last rows' time and id in ViewState, and the next button reads them
' to fetch the following older entries.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Configuration


Public Class blogDisplay
    Inherits System.Web.UI.Page

#Region " Web フォーム デザイナで生成されたコード "

    '''<summary>
    '''デザイナ サポートに必要なメソッドです。
    '''コード エディタで内容を変更しないでください。
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents lblDisplayStartDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblDisplaySearchTerm As System.Web.UI.WebControls.Label
    Protected WithEvents lblDisplayCategory As System.Web.UI.WebControls.Label
    Protected WithEvents lblDisplayPermalink As System.Web.UI.WebControls.Label
    Protected WithEvents btnNext As System.Web.UI.WebControls.Button
    Protected WithEvents calBlog As System.Web.UI.WebControls.Calendar
    Protected WithEvents txtSearch As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearch As System.Web.UI.WebControls.Button
    Protected WithEvents repCategories As System.Web.UI.WebControls.Repeater
    Protected WithEvents dlstContent As System.Web.UI.WebControls.DataList
    Protected WithEvents btnNext2 As System.Web.UI.WebControls.Button

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: この呼び出しは、Web フォーム デザイナで必要です。
        'のいずれも変更しないでください。
        InitializeComponent()
    End Sub

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblDisplayStartDate.Visible = False
        lblDisplayCategory.Visible = False
        lblDisplayPermalink.Visible = False
        lblDisplaySearchTerm.Visible = False
        btnNext.Visible = False
        btnNext2.Visible = False
        ' On the first request the calendar is set to today before any query runs, because
        ' GetCalendarDates reads VisibleDate. A permalink parameter wins over categoryid. Either
        ' value must parse as an integer, or Integer.Parse throws.
        If Not IsPostBack Then
            calBlog.VisibleDate = Date.Today
            calBlog.SelectedDate = Date.Today
            calBlog.TodaysDate = Date.Today
            GetCategories()
            If Not Request.QueryString("permalink") Is Nothing Then
                Dim intBlogID As Integer
                intBlogID = Integer.Parse(Request.QueryString("permalink"))
                GetEntriesByPermalink(intBlogID)
            ElseIf Not Request.QueryString("categoryid") Is Nothing Then
                Dim intCategoryID As Integer
                intCategoryID = Integer.Parse(Request.QueryString("categoryid"))
                GetEntriesByCategory(intCategoryID)
            Else
                ' Passing tomorrow as the cutoff includes every entry made today, since the query
                ' keeps times at or before that midnight. Integer.MaxValue lets the BlogID filter
                ' pass every lower id.
                GetEntriesByDate(Date.Today.AddDays(1), Integer.MaxValue)
                lblDisplayStartDate.Text = Date.Today.ToString("D")
                lblDisplayStartDate.Visible = True
            End If
        End If
    End Sub
    Sub Paging_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs) Handles btnNext.Command
        DoPaging(CStr(e.CommandArgument))
    End Sub
    ''' <summary>
    ''' Days after today can't be clicked, so a selection never asks for future entries.
    ''' </summary>
    Private Sub calBlog_DayRender(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DayRenderEventArgs) Handles calBlog.DayRender
        If e.Day.Date > Date.Today Then
            e.Day.IsSelectable = False
        End If
    End Sub
    Private Sub calBlog_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles calBlog.SelectionChanged
        Dim dtmStartDate As DateTime
        txtSearch.Text = String.Empty
        ' The selected date is read before GetEntriesByDate runs, because GetCalendarDates inside
        ' it clears SelectedDates and refills them with entry dates.
        dtmStartDate = calBlog.SelectedDate
        ' Adding a day moves the cutoff to the next midnight, so entries made on the chosen day
        ' itself are listed.
        GetEntriesByDate(dtmStartDate.AddDays(1), Integer.MaxValue)
        lblDisplayStartDate.Text = dtmStartDate.ToString("D")
        lblDisplayStartDate.Visible = True
    End Sub
    Private Sub calBlog_VisibleMonthChanged(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MonthChangedEventArgs) Handles calBlog.VisibleMonthChanged
        Dim dtmStartDate As DateTime
        txtSearch.Text = String.Empty
        ' VisibleDate already holds the newly shown month here. One month is added, so a
        ' VisibleDate in March gives an April cutoff, and the label then shows that April date.
        dtmStartDate = calBlog.VisibleDate.AddMonths(1)
        GetEntriesByDate(dtmStartDate, Integer.MaxValue)
        lblDisplayStartDate.Text = dtmStartDate.ToString("D")
        lblDisplayStartDate.Visible = True
    End Sub
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        Dim strSearchTerm As String
        ' The term is matched in its HTML-encoded form, so typing "<b" searches for "&lt;b".
        strSearchTerm = Server.HtmlEncode(txtSearch.Text)
        ' A term typed with ';' or '--' after its first character runs no query. The typed text is
        ' checked, as the encoded form of "<b" holds a ';' of its own.
        If txtSearch.Text.IndexOf(";") > 0 OrElse txtSearch.Text.IndexOf("--") > 0 Then
        Else
            GetEntriesBySearchTerm(strSearchTerm)
        End If
    End Sub
    ''' <summary>
    ''' Fetches the next page: entries at or before the last shown row's time and with a smaller
    ''' BlogID. For example, if the last row had BlogID 42, the next query asks for BlogID &lt; 42.
    ''' The ViewState values are the ones GetEntriesByDate saved on the earlier request.
    ''' </summary>
    Sub DoPaging(ByVal strDirection As String)
        Dim dtmStartDate As DateTime
        Dim dtmEndDate As DateTime
        Dim intStartBlogID As Integer
        Dim intEndBlogID As Integer
        dtmStartDate = ViewState("StartDate")
        dtmEndDate = ViewState("EndDate")
        intStartBlogID = ViewState("StartBlogID")
        intEndBlogID = ViewState("EndBlogID")
        GetEntriesByDate(dtmEndDate, intEndBlogID)
    End Sub
    Sub GetCategories()
        Dim cmdSelect As OleDbCommand
        Dim cnBlog As OleDbConnection
        Dim strSQL As String
        Dim strConnection As String
        ' The inner joins keep only categories linked to at least one entry, and GROUP BY
        ' collapses them to one row per category.
        strSQL = _
            "SELECT l.CategoryID, c.CategoryName FROM tblCategories As c " & _
            "INNER JOIN (tblBlog As b INNER JOIN tblBlogCatLinks As l ON b.BlogID = l.BlogID) " & _
            "ON c.CategoryID = l.CategoryID " & _
            "GROUP BY l.CategoryID, c.CategoryName"
        strConnection = ConfigurationSettings.AppSettings("conStringBlog")
        cnBlog = New OleDbConnection(strConnection)
        cmdSelect = New OleDbCommand(strSQL, cnBlog)
        cnBlog.Open()
        ' The reader needs the open connection while the repeater reads it, so DataBind must run
        ' before Close.
        repCategories.DataSource = cmdSelect.ExecuteReader()
        repCategories.DataBind()
        cnBlog.Close()
    End Sub
    Sub GetEntriesByDate(ByVal dtmStartDate As DateTime, ByVal intBlogID As Integer)
        Dim cmdSelect As OleDbCommand
        Dim cnBlog As OleDbConnection
        Dim adpBlog As OleDbDataAdapter
        Dim dtbBlog As DataTable
        Dim strSQL As String
        Dim strConnection As String
        ' Returns the newest rows first, at most five, each at or before the cutoff and with an id
        ' below intBlogID.
        strSQL = _
            "SELECT TOP 5 * FROM tblBlog " & _
            "WHERE EntryDateTime <= @StartDate AND BlogID < @BlogID " & _
            "ORDER BY EntryDateTime Desc"
        strConnection = ConfigurationSettings.AppSettings("conStringBlog")
        cnBlog = New OleDbConnection(strConnection)
        cmdSelect = New OleDbCommand(strSQL, cnBlog)
        adpBlog = New OleDbDataAdapter(cmdSelect)
        dtbBlog = New DataTable
        ' OLE DB binds parameters by position, so these Adds must follow the order of the
        ' placeholders in the SQL.
        cmdSelect.Parameters.Add("@StartDate", dtmStartDate)
        cmdSelect.Parameters.Add("@BlogID", intBlogID)
        ' Fill opens the closed connection itself and closes it again afterwards, so no Open call
        ' is needed here.
        adpBlog.Fill(dtbBlog)
        dlstContent.DataSource = dtbBlog
        dlstContent.DataBind()
        GetCalendarDates()
        ' With no rows, the earlier ViewState values stay and the next buttons stay hidden as
        ' Page_Load left them.
        If dtbBlog.Rows.Count > 0 Then
            ' Row 0 is the newest and the last row the oldest, because of the descending sort.
            ViewState("StartDate") = dtbBlog.Rows(0).Item("EntryDateTime")
            ViewState("EndDate") = dtbBlog.Rows(dtbBlog.Rows.Count - 1).Item("EntryDateTime")
            ViewState("StartBlogID") = dtbBlog.Rows(0).Item("BlogID")
            ViewState("EndBlogID") = dtbBlog.Rows(dtbBlog.Rows.Count - 1).Item("BlogID")
            btnNext.Visible = True
            btnNext2.Visible = True
        End If
    End Sub
    Sub GetEntriesByPermalink(ByVal intBlogID As Integer)
        Dim cmdSelect As OleDbCommand
        Dim cnBlog As OleDbConnection
        Dim strSQL As String
        Dim strConnection As String
        strSQL = _
            "SELECT * FROM tblBlog " & _
            "WHERE BlogID = @BlogID"
        strConnection = ConfigurationSettings.AppSettings("conStringBlog")
        cnBlog = New OleDbConnection(strConnection)
        cmdSelect = New OleDbCommand(strSQL, cnBlog)
        cmdSelect.Parameters.Add("@BlogID", intBlogID)
        cnBlog.Open()
        ' As in GetCategories, the reader is bound before the connection closes.
        dlstContent.DataSource = cmdSelect.ExecuteReader()
        dlstContent.DataBind()
        cnBlog.Close()
        ' The next buttons stay hidden on this path, since Page_Load hid them and nothing here
        ' shows them.
        lblDisplayPermalink.Text = String.Format("固定リンク: {0}", intBlogID)
        lblDisplayPermalink.Visible = True
    End Sub
    Sub GetEntriesByCategory(ByVal intCategoryID As Integer)
        Dim cmdSelect As OleDbCommand
        Dim cnBlog As OleDbConnection
        Dim strSQL As String
        Dim strConnection As String
        ' There is no row limit: every entry in the category is returned, highest id first.
        strSQL = _
            "SELECT b.* FROM tblBlog As b " & _
            "INNER JOIN tblBlogCatLinks As l ON b.BlogID = l.BlogID " & _
            "WHERE l.CategoryID = @CategoryID " & _
            "ORDER BY b.BlogID DESC"
        strConnection = ConfigurationSettings.AppSettings("conStringBlog")
        cnBlog = New OleDbConnection(strConnection)
        cmdSelect = New OleDbCommand(strSQL, cnBlog)
        cmdSelect.Parameters.Add("@CategoryID", intCategoryID)
        cnBlog.Open()
        dlstContent.DataSource = cmdSelect.ExecuteReader()
        dlstContent.DataBind()
        cnBlog.Close()
        ' GetCategoryName opens a second connection after this one has been closed.
        lblDisplayCategory.Text = String.Format("カテゴリー[{0}]", GetCategoryName(intCategoryID))
        lblDisplayCategory.Visible = True
    End Sub
    Sub GetEntriesBySearchTerm(ByVal strSearchTerm As String)
        Dim cmdSelect As OleDbCommand
        Dim cnBlog As OleDbConnection
        Dim strSQL As String
        Dim strConnection As String
        strSQL = _
            "SELECT * FROM tblBlog " & _
            "WHERE Title Like @Title OR Description Like @Description " & _
            "ORDER BY BlogID DESC"
        strConnection = ConfigurationSettings.AppSettings("conStringBlog")
        cnBlog = New OleDbConnection(strConnection)
        cmdSelect = New OleDbCommand(strSQL, cnBlog)
        ' Wrapping the term in % lets it match anywhere in the text; for example, "cat" becomes
        ' "%cat%".
        Dim strLikePattern As String = String.Format("%{0}%", strSearchTerm)
        ' Parameters bind by position, so this first value fills the Title placeholder and the
        ' next Add fills Description.
        cmdSelect.Parameters.Add("@Title", strLikePattern)
        cmdSelect.Parameters.Add("@Description", strLikePattern)

        cnBlog.Open()
        dlstContent.DataSource = cmdSelect.ExecuteReader()
        dlstContent.DataBind()
        cnBlog.Close()
        ' The label shows the encoded term, which is the same text that was searched for.
        lblDisplaySearchTerm.Text = String.Format("検索条件[{0}]", strSearchTerm)
        lblDisplaySearchTerm.Visible = True
    End Sub
    Function GetCategoriesForBlogEntry(ByVal intBlogID As Integer) As String
        Dim cmdSelect As OleDbCommand
        Dim cnBlog As OleDbConnection
        Dim drwResult As OleDbDataReader
        Dim strSQL As String
        Dim strConnection As String
        Dim strReturnString As String
        strSQL = _
            "SELECT l.CategoryID, c.CategoryName FROM tblCategories As c " & _
            "INNER JOIN tblBlogCatLinks As l ON c.CategoryID = l.CategoryID " & _
            "WHERE l.BlogID = @BlogID " & _
            "ORDER BY l.CategoryID"
        strConnection = ConfigurationSettings.AppSettings("conStringBlog")
        cnBlog = New OleDbConnection(strConnection)
        cmdSelect = New OleDbCommand(strSQL, cnBlog)
        cmdSelect.Parameters.Add("@BlogID", intBlogID)
        cnBlog.Open()
        drwResult = cmdSelect.ExecuteReader()
        strReturnString = String.Empty
        ' Column 1 is CategoryName. Names are joined with ";" in CategoryID order, so two rows
        ' named A and B give "A;B". An entry with no categories gives an empty string.
        Do While drwResult.Read
            If strReturnString.Length = 0 Then
                strReturnString = drwResult(1).ToString
            Else
                strReturnString = strReturnString & ";" & drwResult(1).ToString
            End If
        Loop
        cnBlog.Close()
        Return strReturnString
    End Function
    Function GetCategoryName(ByVal intCategoryID As Integer) As String
        Dim cmdSelect As OleDbCommand
        Dim cnBlog As OleDbConnection
        Dim strSQL As String
        Dim strConnection As String
        Dim strCategoryName As String
        strSQL = _
            "SELECT CategoryName FROM tblCategories " & _
            "WHERE CategoryID = @CategoryID"
        strConnection = ConfigurationSettings.AppSettings("conStringBlog")
        cnBlog = New OleDbConnection(strConnection)
        cmdSelect = New OleDbCommand(strSQL, cnBlog)
        cmdSelect.Parameters.Add("@CategoryID", intCategoryID)
        cnBlog.Open()
        ' ExecuteScalar returns the first column of the first row, or Nothing when no category has
        ' the id, in which case this function also returns Nothing.
        strCategoryName = cmdSelect.ExecuteScalar()
        cnBlog.Close()
        Return strCategoryName
    End Function
    Sub GetCalendarDates()
        Dim cmdSelect As OleDbCommand
        Dim cnBlog As OleDbConnection
        Dim adpBlog As OleDbDataAdapter
        Dim dtbBlog As DataTable
        Dim strSQL As String
        Dim strConnection As String
        Dim dtmStartDate As DateTime
        ' Entry times from one month before VisibleDate onward are loaded, with no upper bound.
        dtmStartDate = calBlog.VisibleDate.AddMonths(-1)
        strSQL = _
            "SELECT EntryDateTime FROM tblBlog " & _
            "WHERE EntryDateTime >= @StartDate"
        strConnection = ConfigurationSettings.AppSettings("conStringBlog")
        cnBlog = New OleDbConnection(strConnection)
        cmdSelect = New OleDbCommand(strSQL, cnBlog)
        adpBlog = New OleDbDataAdapter(cmdSelect)
        dtbBlog = New DataTable
        cmdSelect.Parameters.Add("@StartDate", dtmStartDate)
        adpBlog.Fill(dtbBlog)
        ' Every entry time becomes a selected date, so days with entries render as selected. The
        ' user's own selection is replaced here.
        calBlog.SelectedDates.Clear()
        Dim dtrResult As DataRow
        For Each dtrResult In dtbBlog.Rows
            calBlog.SelectedDates.Add(dtrResult.Item("EntryDateTime"))
        Next
        ' With zero or one entry, a fixed early date parsed from "1/1/1" under the current culture
        ' is also added, so the collection then holds one or two dates.
        If dtbBlog.Rows.Count < 2 Then
            calBlog.SelectedDates.Add(Convert.ToDateTime("1/1/1"))
        End If
    End Sub
End Class
