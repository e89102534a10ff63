Option Strict On
Option Explicit On 

Public Class blogEdit
  Inherits System.Web.UI.Page

#Region " Web フォーム デザイナで生成されたコード "

  '呼び出しは Web フォーム デザイナで必要です。
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

  End Sub

  Protected WithEvents txtTitle As System.Web.UI.WebControls.TextBox
  Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
  Protected WithEvents ftbDescription As FreeTextBoxControls.FreeTextBox
  Protected WithEvents txtCategoryNames As System.Web.UI.WebControls.TextBox
  Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
  Protected WithEvents dropCategories As System.Web.UI.WebControls.DropDownList
  Protected WithEvents btnSave As System.Web.UI.WebControls.Button
  Protected WithEvents btnDelete As System.Web.UI.WebControls.Button

  'メモ: 以下のプレースホルダ宣言は、Web フォーム デザイナで必要です。
  'Web フォーム デザイナを使用して編集してください。
  Private designerPlaceholderDeclaration As System.Object

  Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
      'この位置にユーザー コードを配置してページを初期化してください
      InitializeComponent()
  End Sub

#End Region

  ''' <summary>
  ''' Holds the entry being edited for the current request. Page_Load sets it on every request, from
  ''' the query string on first load and from ViewState on postback. If the page was opened without
  ''' a blogid, ViewState holds nothing and CInt turns that into 0.
  ''' </summary>
  Dim mintBlogID As Integer
  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      'この位置にユーザー コードを配置して、ページを初期化してください
      If Not IsPostBack Then
          '最初のページロードではクエリーストリングパラメターが存在する
          If Request.QueryString("blogid") Is Nothing Then
              ' Without a blogid, nothing is loaded and the category dropdown is never bound, so
              ' the form stays empty.
              Exit Sub
          End If

          '変数mintBlogIDにクエリーストリングパラメターを代入しStringをIntegerに変換
          mintBlogID = Integer.Parse(Request.QueryString("blogid"))
          '変更がデータベースにアップデートするので、ViewStateにブログIDを格納する
          ViewState("BlogID") = mintBlogID
          ' Order matters here. GetCategoriesForBlogEntry seeds ViewState("Categories"), and
          ' dropCategories_SelectedIndexChanged later appends to that list.
          Call GetBlogEntry(mintBlogID)
          Call GetCategoriesForBlogEntry(mintBlogID)
          PopulateCategories(dropCategories)
      Else
          'post back; ViewStateからブログIDを検索する（ブログIDなしで開いた場合は0）
          mintBlogID = CInt(ViewState("BlogID"))
      End If
  End Sub

  ''' <summary>
  ''' Adds the picked category to the semicolon-separated ID list in ViewState and its name to
  ''' txtCategoryNames. It keeps both lists in the same order.
  ''' </summary>
  Private Sub dropCategories_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dropCategories.SelectedIndexChanged

      Dim strCatID As String
      Dim strCatName As String
      Dim strCatIDList As String

      '変数にブログのカテゴリーID及びカテゴリー名を退避
      strCatID = dropCategories.SelectedItem.Value
      strCatName = dropCategories.SelectedItem.Text

      'ViewStateを検索しViewStateカテゴリーID一覧表を代入する
      strCatIDList = CStr(ViewState("Categories"))
      '空白の選択肢と一覧表に既にあるカテゴリーIDは追加しない
      If strCatID.Length = 0 OrElse (";" & strCatIDList & ";").IndexOf(";" & strCatID & ";") >= 0 Then
          Exit Sub
      End If
      ' The first ID gets no leading separator, which gives "7" rather than ";7".
      If strCatIDList Is Nothing OrElse strCatIDList.Length = 0 Then
          '一覧表に未だカテゴリーIDリストが存在せず
          strCatIDList = strCatID '　初めてのリスト
          txtCategoryNames.Text = strCatName
      Else
          '一覧表が存在　一覧にそのIDを追加
          strCatIDList &= ";" & strCatID
          txtCategoryNames.Text &= ";" & strCatName
      End If

      ''一覧表を格納
      ViewState("Categories") = strCatIDList
  End Sub
  ''' <summary>
  ''' Category links are saved from the ID list in ViewState, not from txtCategoryNames, so hand
  ''' edits to the names box do not change what is stored. UpdateBlog's row count is ignored.
  ''' </summary>
  Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
      'もとのコードを使用し、動的SQLが機能しないため静的SQL代わりの使用
      Dim strTitle As String
      Dim strDescription As String
      Dim strCategoryIDs As String

      strTitle = txtTitle.Text
      strDescription = ftbDescription.Text
      strCategoryIDs = CStr(ViewState("Categories"))
      UpdateBlog(mintBlogID, strTitle, strDescription, strCategoryIDs)
  End Sub

  Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click
      ' This uses mintBlogID as restored from ViewState in Page_Load.
      DeleteBlog(mintBlogID)
  End Sub
  ''' <summary>
  ''' Fills the title and editor from the first matching row. If no row matches, both controls keep
  ''' their current text.
  ''' </summary>
  Public Sub GetBlogEntry(ByVal intBlogID As Integer)
      Dim objReader As System.Data.OleDb.OleDbDataReader
      objReader = GetBlogByID(CStr(intBlogID))
      If objReader.Read Then
          txtTitle.Text = objReader("Title").ToString
          ftbDescription.Text = objReader("Description").ToString
      End If
      ' Closing the reader also closes its connection, because GetBlogByID opened it with
      ' CloseConnection.
      objReader.Close()
  End Sub
  ''' <summary>
  ''' Builds parallel ID and name lists from the join rows, ordered by CategoryID. Column 0 is the
  ''' ID and column 1 is the name, as GetCategoriesByID selects them. If there are no rows, both
  ''' lists end up empty.
  ''' </summary>
  Public Sub GetCategoriesForBlogEntry(ByVal intBlogID As Integer)
      Dim objReader As System.Data.OleDb.OleDbDataReader
      objReader = GetCategoriesByID(CStr(intBlogID))

      Dim strCatIDList As String = String.Empty
      Dim strCatNameList As String = String.Empty

      While objReader.Read

          If strCatIDList.Length = 0 Then
              strCatIDList = objReader.Item(0).ToString
              strCatNameList = objReader.Item(1).ToString
          Else
              strCatIDList &= (";" & objReader.Item(0).ToString)
              strCatNameList &= (";" & objReader.Item(1).ToString)
          End If
      End While

      objReader.Close()

      'カテゴリーIDはまだViewStateに必要
      ViewState("Categories") = strCatIDList
      txtCategoryNames.Text = strCatNameList

  End Sub
  ''' <summary>
  ''' Binds the whole category table to the given dropdown and then adds a prompt item at the top.
  ''' </summary>
  Public Sub PopulateCategories(ByVal ddl As System.Web.UI.WebControls.DropDownList)
      Dim strSQL As String
      strSQL = "SELECT * FROM tblCategories ORDER BY CategoryID"


      Dim CN As System.Data.OleDb.OleDbConnection
      Dim CMD As System.Data.OleDb.OleDbCommand
      Dim strConnection As String

      strConnection = System.Configuration.ConfigurationSettings.AppSettings("conStringBlog")
      CN = New System.Data.OleDb.OleDbConnection(strConnection)
      CMD = New System.Data.OleDb.OleDbCommand(strSQL, CN)

      CN.Open()
      ' DataBind reads the data reader while the connection is still open, so CN.Close must come
      ' after it.
      ddl.DataSource = CMD.ExecuteReader
      ddl.DataBind()
      CN.Close()

      'ITEM (empty) blank を挿入
      ddl.Items.Insert(0, (New System.Web.UI.WebControls.ListItem("選択してください！", "")))
  End Sub
  ''' <summary>
  ''' Updates the title and description, then rebuilds the category links by deleting all of them
  ''' and inserting one per ID in strCategories. The return value counts only the rows changed by
  ''' the UPDATE.
  ''' </summary>
  Public Function UpdateBlog(ByVal intBlogID As Integer, ByVal strTitle As String, ByVal strDescription As String, ByVal strCategories As String) As Integer
      Dim strSQL As String
      strSQL = "UPDATE tblBlog SET Title=@Title, Description=@Description WHERE BlogID=@BlogID"
      Dim CN As System.Data.OleDb.OleDbConnection
      Dim CMD As System.Data.OleDb.OleDbCommand
      Dim strConnection As String
      strConnection = System.Configuration.ConfigurationSettings.AppSettings("conStringBlog")
      CN = New System.Data.OleDb.OleDbConnection(strConnection)
      CMD = New System.Data.OleDb.OleDbCommand(strSQL, CN)

      'パラメーター設定
      CMD.Parameters.Add("@Title", strTitle)
      CMD.Parameters.Add("@Description", strDescription)
      ' OleDb binds parameters by position, not by name, so they are added in the same order as
      ' the placeholders in strSQL.
      CMD.Parameters.Add("@BlogID", intBlogID)

      '実行・値を返す
      Dim intNumChange As Integer
      CN.Open()
      intNumChange = CMD.ExecuteNonQuery
      CN.Close()

      '全てのカテゴリークロス参照をこのポストのためにデリートし、再度作成する
      DeleteBlogCatLinks(intBlogID)

      'カテゴリーの為に新しいクロス参照を作成する
      Dim strArrayCats() As String
      Dim i As Integer
      If strCategories Is Nothing Then
          strCategories = String.Empty
      End If
      'SPLITセミコロン
      strArrayCats = strCategories.Split(";"c)
      ' Splitting "3;;7" gives "3", "", "7". The empty piece is skipped, and each other piece must
      ' parse as an Integer or Integer.Parse throws. Each insert opens its own connection.
      For i = 0 To strArrayCats.Length - 1
          If strArrayCats(i).Length > 0 Then
              InsertBlogCatLink(intBlogID, Integer.Parse(strArrayCats(i)))
          End If
      Next

      Return intNumChange
  End Function
  ''' <summary>
  ''' Removes the entry's category links first and then the entry row itself. Returns the number of
  ''' tblBlog rows deleted, which is 0 if the ID matched nothing.
  ''' </summary>
  Public Function DeleteBlog(ByVal intBlogID As Integer) As Integer
      Dim strSQL As String
      strSQL = "DELETE FROM tblBlog WHERE BlogID=@BlogID"
      Dim CN As System.Data.OleDb.OleDbConnection
      Dim CMD As System.Data.OleDb.OleDbCommand
      Dim strConnection As String
      strConnection = System.Configuration.ConfigurationSettings.AppSettings("conStringBlog")
      CN = New System.Data.OleDb.OleDbConnection(strConnection)
      CMD = New System.Data.OleDb.OleDbCommand(strSQL, CN)

      '最初のブログエントリーへのすべてのクロス参照をデリート
      DeleteBlogCatLinks(intBlogID)

      'パラメーター設定
      CMD.Parameters.Add("@BlogID", intBlogID)

      'コマンド実行
      Dim intNumChange As Integer
      CN.Open()
      intNumChange = CMD.ExecuteNonQuery
      CN.Close()

      Return intNumChange
  End Function
  Public Function InsertBlogCatLink(ByVal intBlogID As Integer, ByVal intCategoryID As Integer) As Integer
      Dim strSQL As String
      strSQL = "INSERT INTO tblBlogCatLinks (BlogID, CategoryID) VALUES(@BlogID, @CategoryID)"
      Dim CN As System.Data.OleDb.OleDbConnection
      Dim CMD As System.Data.OleDb.OleDbCommand
      Dim strConnection As String
      strConnection = System.Configuration.ConfigurationSettings.AppSettings("conStringBlog")
      CN = New System.Data.OleDb.OleDbConnection(strConnection)
      CMD = New System.Data.OleDb.OleDbCommand(strSQL, CN)

      'パラメーター構成
      CMD.Parameters.Add("@BlogID", intBlogID)
      CMD.Parameters.Add("@CategoryID", intCategoryID)

      '実行　値を返す
      Dim intNumChange As Integer
      CN.Open()
      ' Try/Finally closes the connection even when the insert throws.
      Try
          intNumChange = CMD.ExecuteNonQuery
      Finally
          CN.Close()
      End Try

      Return intNumChange
  End Function

  ''' <summary>
  ''' Returns how many link rows were removed, which is 0 when the entry had none.
  ''' </summary>
  Public Function DeleteBlogCatLinks(ByVal intBlogID As Integer) As Integer
      Dim strSQL As String
      strSQL = "DELETE FROM tblBlogCatLinks WHERE BlogID=@BlogID"
      Dim CN As System.Data.OleDb.OleDbConnection
      Dim CMD As System.Data.OleDb.OleDbCommand
      Dim strConnection As String
      strConnection = System.Configuration.ConfigurationSettings.AppSettings("conStringBlog")
      CN = New System.Data.OleDb.OleDbConnection(strConnection)
      CMD = New System.Data.OleDb.OleDbCommand(strSQL, CN)

      'パラメーター設定
      CMD.Parameters.Add("@BlogID", intBlogID)

      '実行・値を返す
      Dim intNumChange As Integer
      CN.Open()
      intNumChange = CMD.ExecuteNonQuery
      CN.Close()

      Return intNumChange
  End Function
  ''' <summary>
  ''' Returns an open reader that owns its connection. The caller must close it, as GetBlogEntry
  ''' does, so that the connection is released.
  ''' </summary>
  Public Function GetBlogByID(ByVal strBlogID As String) As System.Data.OleDb.OleDbDataReader
      Dim strSQL As String
      strSQL = "SELECT * FROM tblBlog WHERE BlogID=@BlogID"
      Dim CN As System.Data.OleDb.OleDbConnection
      Dim CMD As System.Data.OleDb.OleDbCommand
      Dim strConnection As String
      strConnection = System.Configuration.ConfigurationSettings.AppSettings("conStringBlog")
      CN = New System.Data.OleDb.OleDbConnection(strConnection)
      CMD = New System.Data.OleDb.OleDbCommand(strSQL, CN)

      'strBlogIDパラメーターをセット
      CMD.Parameters.Add("@BlogID", strBlogID)

      'コマンドを実行
      CN.Open()
      GetBlogByID = CMD.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
  End Function
  ''' <summary>
  ''' Returns ID and name pairs for the entry's categories through an open reader that closes its
  ''' connection when closed. Categories with no tblCategories row are dropped by the inner join.
  ''' </summary>
  Public Function GetCategoriesByID(ByVal strBlogID As String) As System.Data.OleDb.OleDbDataReader
      Dim strSQL As String
      strSQL = "SELECT l.CategoryID, c.CategoryName "
      strSQL &= "FROM tblCategories As c INNER JOIN tblBlogCatLinks As l "
      strSQL &= "ON c.CategoryID = l.CategoryID "
      strSQL &= "WHERE l.BlogID=@BlogID ORDER BY l.CategoryID"

      Dim CN As System.Data.OleDb.OleDbConnection
      Dim CMD As System.Data.OleDb.OleDbCommand
      Dim strConnection As String
      strConnection = System.Configuration.ConfigurationSettings.AppSettings("conStringBlog")
      CN = New System.Data.OleDb.OleDbConnection(strConnection)
      CMD = New System.Data.OleDb.OleDbCommand(strSQL, CN)

      'strBlogIDパラメーターをセット
      CMD.Parameters.Add("@BlogID", strBlogID)

      'コマンドを実行
      CN.Open()
      GetCategoriesByID = CMD.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
  End Function

End Class
