<%@ Page Language="vb" AutoEventWireup="false" Codebehind="BlogDisplay.aspx.vb" Inherits="wd03.blogDisplay" ValidateRequest="false" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8">
    <title>ブログ</title>
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <asp:Label id="lblDisplayStartDate" runat="server" />
        <asp:Label id="lblDisplaySearchTerm" runat="server" />
        <asp:Label id="lblDisplayCategory" runat="server" />
        <asp:Label id="lblDisplayPermalink" runat="server" />
        <asp:Button id="btnNext" runat="server" Text="次へ" CommandArgument="Next" />
        <asp:DataList id="dlstContent" runat="server">
            <ItemTemplate>
                <h2><%# DataBinder.Eval(Container.DataItem, "Title") %></h2>
                <p><%# DataBinder.Eval(Container.DataItem, "EntryDateTime") %></p>
                <div><%# DataBinder.Eval(Container.DataItem, "Description") %></div>
                <p>
                    カテゴリー: <span class="categories"><%# GetCategoriesForBlogEntry(DataBinder.Eval(Container.DataItem, "BlogID")) %></span>
                    <a href='BlogDisplay.aspx?permalink=<%# DataBinder.Eval(Container.DataItem, "BlogID") %>'>固定リンク</a>
                </p>
            </ItemTemplate>
        </asp:DataList>
        <asp:Button id="btnNext2" runat="server" Text="次へ" CommandArgument="Next" OnCommand="Paging_Command" />
        <asp:Calendar id="calBlog" runat="server" />
        <asp:TextBox id="txtSearch" runat="server" />
        <asp:Button id="btnSearch" runat="server" Text="検索" />
        <asp:Repeater id="repCategories" runat="server">
            <ItemTemplate>
                <a href='BlogDisplay.aspx?categoryid=<%# DataBinder.Eval(Container.DataItem, "CategoryID") %>'><%# DataBinder.Eval(Container.DataItem, "CategoryName") %></a><br>
            </ItemTemplate>
        </asp:Repeater>
    </form>
</body>
</html>
