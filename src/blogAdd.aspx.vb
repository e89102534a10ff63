' Adds a blog entry. On first load the category drop-down is filled from tblCategories with a
' prompt item at the top. Each later pick adds the category's ID to a ';'-separated list kept in
' ViewState, and adds its name to txtCategoryNames. On save, InsertBlog writes one tblBlog row,
' reads back the new key, and calls InsertBlogCatLink once for each stored ID. The ID list lives
' only in ViewState, so the picks must be made on this page before saving.
Imports System.Configuration
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Public Class blogAdd
    Inherits System.Web.UI.Page

#Region " Web フォーム デザイナーにより生成されたコード "

    '既定では、Visual Basic 用 Web フォーム デザイナーにより必要なメンバーが
    '宣言されます。
    Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents dropCategories As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtCategoryNames As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSave As System.Web.UI.WebControls.Button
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
    ''' On postbacks the items come back from ViewState, so binding only here keeps the posted
    ''' selection for SelectedIndexChanged.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '設計したコードをここに配置してページを初期化してください。
        If IsPostBack = False Then
            '最初にページが読み込まれるとき、カテゴリー選択用ドロップダウンを作ってください
            PopulateCategories(dropCategories)
        End If
    End Sub

    ''' <summary>
    ''' Item values are category IDs and item texts are names. The two lists are kept in step: IDs
    ''' in ViewState, names in the text box. For picks 3 then 5, named A and B, ViewState holds
    ''' "3;5" and the box shows "A;B".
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
        ' The prompt item and a category already in the list add nothing, so picking 3, 5, 3
        ' gives "3;5".
        If strNewCat.Length = 0 OrElse (";" & strCategories & ";").IndexOf(";" & strNewCat & ";") >= 0 Then
            ' The test wraps both sides in ';' so it only matches whole IDs. With "13" stored, a
            ' pick of 3 is still added.
            Exit Sub
        End If
        ' The first pick is stored with no leading separator.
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
        Dim strDescription As String = txtDescription.Text
        'カテゴリーIDの一覧を取得
        Dim strCategories As String = ViewState("Categories")

        'ブログを挿入
        InsertBlog(strTitle, strDescription, strCategories)

    End Sub

    ''' <summary>
    ''' Binds every tblCategories row in CategoryID order. Which columns become the item text and
    ''' value is not set in this method.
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

        ' The reader is bound while the connection is still open, because a data reader needs an
        ' open connection to be read.
        ddl.DataSource = cmd.ExecuteReader()
        ddl.DataBind()

        ' The prompt is inserted after DataBind because binding replaces the item list. Its empty
        ' value is what SelectedIndexChanged skips.
        con.Close()

        '空白の0番目の選択肢を加える
        ddl.Items.Insert(0, New ListItem("選択してください！", ""))
    End Sub

    ''' <summary>
    ''' Returns only the tblBlog insert's affected count; the counts from the link inserts are
    ''' discarded.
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

        ' OleDb binds parameters by position, so these Add calls must stay in the placeholders'
        ' order.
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
        ' @@IDENTITY gives the last key generated on this connection, so it must run on the same
        ' open connection right after the insert.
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
        ' Each ID is inserted over its own connection. With "3;5" and new BlogID 12, the rows
        ' (12,3) and (12,5) are written.
        For i = 0 To strCategoryIDs.Length - 1
            '配列の中のすべてのcategoryIDに対して、カテゴリーリンクデータベースにレコードを挿入
            InsertBlogCatLink(intBlogID, Integer.Parse(strCategoryIDs(i)))
        Next
        Return intRecordsAffected
    End Function

    ''' <summary>
    ''' The Finally closes the connection even if the insert throws.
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
