<%@ Page Language="vb" AutoEventWireup="false" Codebehind="blogAdd.aspx.vb" Inherits="wd03.blogAdd" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8">
    <title>ブログ追加</title>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        タイトル: <asp:TextBox id="txtTitle" runat="server" />
        <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtTitle" ErrorMessage="タイトルを入力してください！" /><br>
        内容: <asp:TextBox id="txtDescription" runat="server" TextMode="MultiLine" Rows="10" Columns="60" /><br>
        カテゴリー: <asp:DropDownList id="dropCategories" runat="server" AutoPostBack="True" DataTextField="CategoryName" DataValueField="CategoryID" />
        <asp:TextBox id="txtCategoryNames" runat="server" ReadOnly="True" />
        <asp:RequiredFieldValidator id="RequiredFieldValidator3" runat="server" ControlToValidate="txtCategoryNames" ErrorMessage="カテゴリーを選択してください！" /><br>
        <asp:Button id="btnSave" runat="server" Text="保存" />
    </form>
</body>
</html>
