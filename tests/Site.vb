Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

' The tests share the site's one database, so they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The database of the running site, which the tests fill and read back.
''' </summary>
Public Module Db
    Private ReadOnly ConnectionString As String = "Data Source=" &
        Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../src/App_Data/blog.db"))

    ''' <summary>Runs the SQL with @p0, @p1… bound to the values; returns the rows as "a|b;c|d".</summary>
    Public Function Rows(ByVal strSQL As String, ByVal ParamArray values() As Object) As String
        Using con As New SqliteConnection(ConnectionString)
            con.Open()
            Dim cmd As SqliteCommand = con.CreateCommand()
            cmd.CommandText = strSQL
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim result As New List(Of String)
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Dim fields(reader.FieldCount - 1) As String
                    For i As Integer = 0 To reader.FieldCount - 1
                        fields(i) = reader.GetValue(i).ToString()
                    Next
                    result.Add(String.Join("|", fields))
                End While
            End Using
            Return String.Join(";", result)
        End Using
    End Function

    Public Sub DeletePosts()
        Rows("DELETE FROM tblBlogCatLinks")
        Rows("DELETE FROM tblBlog")
    End Sub

    ''' <summary>Writes a post with the given date and category links; returns its BlogID.</summary>
    Public Function AddPost(ByVal title As String, ByVal description As String, ByVal entryDateTime As DateTime, ByVal ParamArray categoryIDs() As Integer) As Integer
        Dim intBlogID As Integer = CInt(Rows("INSERT INTO tblBlog (Title, Description, EntryDateTime) VALUES (@p0, @p1, @p2); SELECT last_insert_rowid()", title, description, entryDateTime))
        For Each intCategoryID As Integer In categoryIDs
            Rows("INSERT INTO tblBlogCatLinks (BlogID, CategoryID) VALUES (@p0, @p1)", intBlogID, intCategoryID)
        Next
        Return intBlogID
    End Function
End Module

''' <summary>
''' Uses the site's pages as a browser does: GET a page, then post its form back with every field's
''' current value and the hidden fields.
''' </summary>
Public Class Browser
    Private Shared ReadOnly Client As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}
    Public Html As String

    Shared Sub New()
        ' A current browser's name, so that the validators render their script as for a user.
        Client.DefaultRequestHeaders.Add("User-Agent", "Mozilla/5.0 (X11; Linux x86_64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/156.0.0.0 Safari/537.36")
    End Sub

    Public Sub New(ByVal url As String)
        Html = Send(New HttpRequestMessage(HttpMethod.Get, url))
    End Sub

    ''' <summary>Posts the form back with the given name/value pairs in place of the fields' own values.</summary>
    Public Sub PostBack(ByVal ParamArray namesAndValues() As String)
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input ([^>]*)>")
            If Attribute(m.Value, "type") <> "submit" Then form(Attribute(m.Value, "name")) = Attribute(m.Value, "value")
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea[^>]* name=""([^""]*)""[^>]*>([^<]*)</textarea>")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For i As Integer = 0 To namesAndValues.Length - 1 Step 2
            form(namesAndValues(i)) = namesAndValues(i + 1)
        Next
        Dim action As String = Attribute(Regex.Match(Html, "<form [^>]*>").Value, "action")
        Html = Send(New HttpRequestMessage(HttpMethod.Post, action) With {.Content = New FormUrlEncodedContent(form)})
    End Sub

    ''' <summary>Clicks a day ("12345") or a month link ("V12345") of the calendar.</summary>
    Public Sub ClickCalendar(ByVal argument As String)
        PostBack("__EVENTTARGET", "calBlog", "__EVENTARGUMENT", argument)
    End Sub

    ''' <summary>The calendar's postback number for a day: days since 1 January 2000.</summary>
    Public Shared Function DayNumber(ByVal day As Date) As String
        Return (day - #1/1/2000#).Days.ToString()
    End Function

    Public Function Label(ByVal id As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(Html, "<span id=""" & id & """[^>]*>(.*?)</span>").Groups(1).Value)
    End Function

    Public Function InputValue(ByVal name As String) As String
        Return Attribute(Regex.Match(Html, "<input [^>]*name=""" & name & """[^>]*>").Value, "value")
    End Function

    Public Function Titles() As String
        Return String.Join(",", From m As Match In Regex.Matches(Html, "<h2>(.*?)</h2>") Select m.Groups(1).Value)
    End Function

    Private Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(tag, " " & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    Private Shared Function Send(ByVal request As HttpRequestMessage) As String
        Dim response As HttpResponseMessage = Client.Send(request)
        Dim body As String = response.Content.ReadAsStringAsync().Result
        If Not response.IsSuccessStatusCode Then Throw New HttpRequestException(response.StatusCode & ": " & body)
        Return body
    End Function
End Class
