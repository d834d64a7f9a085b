<%@ Page Language="vb" AutoEventWireup="false" Inherits="SearchControlSample.WebForm1" %>
<%@ Register TagPrefix="DradeVex" Namespace="DradeVex" Assembly="DradeVex" %>
<html>
<head><title>Lyrics search</title></head>
<body>
<form id="Form1" method="post" runat="server">
  <asp:Panel id="pnlAdv1" runat="server">
    <DradeVex:WebSearchControl id="search" runat="server" />
    <asp:DropDownList id="cboTypeOfSearch" runat="server">
      <asp:ListItem>All Words</asp:ListItem>
      <asp:ListItem>Any Word</asp:ListItem>
      <asp:ListItem>Exact Phrase</asp:ListItem>
      <asp:ListItem>Boolean Expression</asp:ListItem>
    </asp:DropDownList>
    <asp:DropDownList id="cboAlbums" runat="server">
      <asp:ListItem Value="-1">All albums</asp:ListItem>
      <asp:ListItem Value="1">Harbour Lights</asp:ListItem>
      <asp:ListItem Value="2">Dry Season</asp:ListItem>
    </asp:DropDownList>
    <asp:DropDownList id="cboPageSize" runat="server">
      <asp:ListItem>5</asp:ListItem>
      <asp:ListItem>10</asp:ListItem>
      <asp:ListItem>20</asp:ListItem>
    </asp:DropDownList>
    <asp:CheckBox id="chkHighlight" runat="server" Text="Highlight search terms" Checked="True" />
    <asp:Button id="btnAdvSearch1" runat="server" Text="Search" />
  </asp:Panel>
  <asp:Panel id="Panel1" runat="server">
    <asp:Label id="lblResultsNumber" runat="server" />
  </asp:Panel>
  <asp:Panel id="Panel2" runat="server">
    <asp:DataGrid id="dgSearchResults" runat="server" AllowPaging="True" AutoGenerateColumns="False">
      <Columns>
        <asp:BoundColumn DataField="Album_Name" HeaderText="Album" />
        <asp:BoundColumn DataField="Song_Name" HeaderText="Song" />
        <asp:BoundColumn DataField="Writer" HeaderText="Writer" />
        <asp:TemplateColumn HeaderText="Lyrics">
          <ItemTemplate><%# HighlightSearchTerms(DataBinder.Eval(Container.DataItem, "Lyrics")) %></ItemTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
  </asp:Panel>
</form>
</body>
</html>
