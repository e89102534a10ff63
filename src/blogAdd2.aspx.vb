' Adds a blog entry whose description comes from the ftbDescription editor. First load fills the
' category drop-down from tblCategories, with a prompt item at index 0. Each new pick appends its
' ID to a ';'-joined string in ViewState and its name to txtCategoryNames. Saving passes the
' title, the description and that string to InsertBlog. InsertBlog stores the entry, fetches the
' generated BlogID, and has InsertBlogCatLink write one link row per ID.
Imports System.Configuration
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Public Class blogAdd2
    Inherits System.Web.UI.Page

#Region " Web フォーム デザイナーにより生成されたコード "

    '既定では、Visual Basic 用 Web フォーム デザイナーにより必要なメンバーが
    '宣言されます。
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ftbDescription As FreeTextBoxControls.FreeTextBox
    Protected WithEvents txtCategoryNames As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents btnSave As System.Web.UI.WebControls.Button
    Protected WithEvents dropCategories As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtTitle As System.Web.UI.WebControls.TextBox

    'メモ: 以下のプレースホルダ宣言は Web フォーム デザイナーで必須です。
    'コードの編集には Web フォーム デザイナーのみを使用してください。
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: この呼び出しは ASP.NET Web フォーム デザイナーで必要です。
        '
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Binding only on the first request leaves the items restored from ViewState and the posted
    ''' selection intact on postbacks.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '設計したコードをここに配置してページを初期化してください。
        If IsPostBack = False Then
            '最初にページが読み込まれるとき、カテゴリー選択用ドロップダウンを作ってください
            PopulateCategories(dropCategories)
        End If
    End Sub

    ''' <summary>
    ''' Item values serve as category IDs and item texts as names, and the two are appended in step.
    ''' For picks 2 then 7, ViewState ends as "2;7".
    ''' </summary>
    Private Sub dropCategories_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dropCategories.SelectedIndexChanged
        Dim strNewCat, strNewCatName As String
        Dim strCategories As String

        '新たに選択されたカテゴリー
        strNewCat = dropCategories.SelectedItem.Value
        strNewCatName = dropCategories.SelectedItem.Text

        'カテゴリーのビューステートをチェック
        'もしすでにカテゴリーのリストがあれば、カテゴリーを追加
        strCategories = ViewState("Categories")
        ' The prompt item and a category already in the list add nothing, so 3, 5, 3 gives "3;5".
        If strNewCat.Length = 0 OrElse (";" & strCategories & ";").IndexOf(";" & strNewCat & ";") >= 0 Then
            ' The ';' on both ends makes the match whole-ID only. With "12" stored, a pick of 2
            ' still gets added.
            Exit Sub
        End If
        ' The first pick has no separator in front.
        If strCategories Is Nothing Then
            strCategories = strNewCat
            txtCategoryNames.Text = strNewCatName
        Else
            '新たに選択されたカテゴリーIDを追加
            strCategories &= ";" & strNewCat
            '新たに選択されたカテゴリーの名前を追加
            txtCategoryNames.Text &= ";" & strNewCatName
        End If

        'ビューステートを更新
        ViewState("Categories") = strCategories

    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' The validators are checked again on the server, so a save sent without the browser's
        ' script and with no title or no category picked stores nothing.
        If Not IsValid Then
            Exit Sub
        End If
        'タイトルの値を取得
        Dim strTitle As String = txtTitle.Text
        'descriptionの値を取得
        Dim strDescription As String = ftbDescription.Text
        'カテゴリーIDの一覧を取得
        Dim strCategories As String = ViewState("Categories")

        'ブログを挿入
        InsertBlog(strTitle, strDescription, strCategories)

    End Sub

    ''' <summary>
    ''' Loads all tblCategories rows ordered by CategoryID into the given list. The text and value
    ''' columns are not chosen in this method.
    ''' </summary>
    Sub PopulateCategories(ByVal ddl As DropDownList)

        '複数の場合に実装する関数
        Dim strSQL As String
        strSQL = "SELECT * FROM tblCategories " & _
                 "ORDER BY CategoryID"

        'ConnectionStringを取得
        Dim strConStringBlog As String
        strConStringBlog = ConfigurationSettings.AppSettings("conStringBlog")
        'Connectionオブジェクトのインスタンスを生成
        Dim con As OleDbConnection
        con = New OleDbConnection(strConStringBlog)

        'commandオブジェクトのインスタンスを生成
        Dim cmd As OleDbCommand
        cmd = New OleDbCommand(strSQL, con)

        'SQLクエリーの実行
        con.Open()

        ' DataBind must read the reader before con.Close, since the reader depends on the open
        ' connection.
        ddl.DataSource = cmd.ExecuteReader()
        ddl.DataBind()

        ' The prompt goes in after DataBind because binding clears the existing items. Its empty
        ' value is the one SelectedIndexChanged ignores.
        con.Close()

        '空白の0番目の選択肢を加える
        ddl.Items.Insert(0, New ListItem("選択してください！", ""))
    End Sub

    ''' <summary>
    ''' The returned count covers only the tblBlog row; the link inserts' results are not returned.
    ''' </summary>
    Function InsertBlog(ByVal strTitle As String, ByVal strDescription As String, ByVal strCategories As String) As Integer
        '関数(新しいブログを挿入して、カテゴリーリンクを挿入する)

        'タイトルが@Titleパラメータの値になるSQLクエリー
        Dim strSQL As String
        strSQL = "INSERT INTO tblBlog " & _
                 "(Title, Description) " & _
                 "VALUES(@Title, @Description)"

        'ConnectionStringを取得
        Dim strConStringBlog As String
        strConStringBlog = ConfigurationSettings.AppSettings("conStringBlog")
        'Connectionオブジェクトのインスタンスを生成
        Dim con As OleDbConnection
        con = New OleDbConnection(strConStringBlog)

        'commandオブジェクトのインスタンスを生成
        Dim cmd As OleDbCommand
        cmd = New OleDbCommand(strSQL, con)

        ' OleDb fills parameters by position, not by name, so this order must match the VALUES
        ' list.
        cmd.Parameters.Add("@Title", strTitle)
        cmd.Parameters.Add("@Description", strDescription)

        'SQLクエリーの実行
        con.Open()
        Dim intRecordsAffected As Integer
        intRecordsAffected = cmd.ExecuteNonQuery()

        '自動的に生成されたBlogIDを取得
        'SQLクエリーをIDを返すものに変更
        cmd.CommandText = "SELECT @@IDENTITY"
        'SQLクエリーの類を実行
        Dim intBlogID As Integer
        ' @@IDENTITY is per connection, which is why it runs on the connection that just did the
        ' insert, before it is closed.
        intBlogID = Integer.Parse(cmd.ExecuteScalar)

        'Close our connection
        con.Close()

        '1つのストリング内のすべてカテゴリーIDを分離
        'カテゴリーID配列に保存する
        Dim strCategoryIDs() As String
        'カテゴリーIDが";"で分離できることを伝えるために、文字の配列を作成
        Dim chrArrayForSeparators(0) As Char
        chrArrayForSeparators(0) = ";"c
        'strCatgories変数から配列を作るためにSplit関数を使う
        strCategoryIDs = strCategories.Split(chrArrayForSeparators)

        Dim i As Integer
        ' The loop makes one InsertBlogCatLink call per ID. "2;7" with BlogID 40 writes the rows
        ' (40,2) and (40,7).
        For i = 0 To strCategoryIDs.Length - 1
            '配列の中のすべてのcategoryIDに対して、カテゴリーリンクデータベースにレコードを挿入
            InsertBlogCatLink(intBlogID, Integer.Parse(strCategoryIDs(i)))
        Next
        Return intRecordsAffected
    End Function

    ''' <summary>
    ''' Writes a single link row on a fresh connection and returns its affected count. The Finally
    ''' closes the connection when ExecuteNonQuery throws too.
    ''' </summary>
    Function InsertBlogCatLink(ByVal intBlogID As Integer, ByVal intCategoryID As Integer) As Integer

        Dim strSQL As String
        strSQL = "INSERT INTO tblBlogCatLinks " & _
                 "(BlogID, CategoryID) " & _
                 "VALUES(@BlogID, @CategoryID)"

        'ConnectionStringを取得
        Dim strConStringBlog As String
        strConStringBlog = ConfigurationSettings.AppSettings("conStringBlog")
        'Connectionオブジェクトのインスタンスを生成
        Dim con As OleDbConnection
        con = New OleDbConnection(strConStringBlog)

        'commandオブジェクトのインスタンスを生成
        Dim cmd As OleDbCommand
        cmd = New OleDbCommand(strSQL, con)

        cmd.Parameters.Add("@BlogID", intBlogID)
        cmd.Parameters.Add("@CategoryID", intCategoryID)

        'SQLクエリーの実行
        con.Open()

        Dim intRecordsAffected As Integer
        Try
            intRecordsAffected = cmd.ExecuteNonQuery()
        Finally
            con.Close()
        End Try

        Return intRecordsAffected

    End Function

End Class
