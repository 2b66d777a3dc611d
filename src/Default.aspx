<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="admin_errorconsole_default" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
  <title>Error Console</title>
  <asp:Literal ID="litHead" runat="server" />
  <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server" />
</head>
<body>
  <form id="form1" runat="server">
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
    <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
    <telerik:RadAjaxPanel ID="MainPanel" runat="server">
      <h1><asp:Image ID="Image2" runat="server" ImageUrl="~/images/errorconsole.png" /> Error Console</h1>
      <h2>Errors</h2>
      <telerik:RadGrid ID="RadGrid1" runat="server" AllowFilteringByColumn="True">
        <MasterTableView AutoGenerateColumns="False">
          <Columns>
            <telerik:GridBoundColumn DataField="DebugDateTime" HeaderText="Date" UniqueName="DebugDateTime" />
            <telerik:GridBoundColumn DataField="ErrorMessage" HeaderText="Error" UniqueName="ErrorMessage" />
          </Columns>
        </MasterTableView>
      </telerik:RadGrid>
      <h2>AV Errors</h2>
      <telerik:RadGrid ID="RadGrid2" runat="server" AllowFilteringByColumn="True">
        <MasterTableView AutoGenerateColumns="False">
          <Columns>
            <telerik:GridBoundColumn DataField="DebugDateTime" HeaderText="Date" UniqueName="DebugDateTime" />
            <telerik:GridBoundColumn DataField="ErrorMessage" HeaderText="Error" UniqueName="ErrorMessage" />
          </Columns>
        </MasterTableView>
      </telerik:RadGrid>
      <p>
        <asp:LinkButton ID="ExportButton" runat="server" CssClass="stLink" Text="Export" />
        <asp:LinkButton ID="PurgeButton" runat="server" CssClass="stLink" Text="Purge" OnClientClick="return confirm('Purge all errors?');" />
      </p>
    </telerik:RadAjaxPanel>
    <telerik:RadAjaxLoadingPanel ID="RadAjaxLoadingPanel1" runat="server" />
  </form>
</body>
</html>
