<%@ Page Language="vb" AutoEventWireup="false" Codebehind="BlogEdit.aspx.vb" Inherits="wd03.blogEdit" ValidateRequest="false" %>
<%@ Register TagPrefix="FTB" Namespace="FreeTextBoxControls" Assembly="FreeTextBox" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8">
    <title>ブログ編集</title>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        タイトル: <asp:TextBox id="txtTitle" runat="server" />
        <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtTitle" ErrorMessage="タイトルを入力してください！" /><br>
        内容: <FTB:FreeTextBox id="ftbDescription" runat="server" /><br>
        カテゴリー: <asp:DropDownList id="dropCategories" runat="server" AutoPostBack="True" DataTextField="CategoryName" DataValueField="CategoryID" />
        <asp:TextBox id="txtCategoryNames" runat="server" />
        <asp:RequiredFieldValidator id="RequiredFieldValidator3" runat="server" ControlToValidate="txtCategoryNames" ErrorMessage="カテゴリーを選択してください！" /><br>
        <asp:Button id="btnSave" runat="server" Text="保存" />
        <asp:Button id="btnDelete" runat="server" Text="削除" CausesValidation="False" />
    </form>
</body>
</html>
