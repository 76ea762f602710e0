<%@ Page AutoEventWireup="false" Inherits="passwords_documents_passwordlistdocuments" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
  <title>Password List Documents</title>
  <asp:Literal ID="litHead" runat="server" />
  <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server"><script>
    function openMyRadWindow(url, width, height) { window.open(url, '_blank', 'width=' + width + ',height=' + height); }
    function displayPopupMessage(message) { alert(message); }
  </script></telerik:RadCodeBlock>
</head>
<body>
<form id="form1" runat="server">
  <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
  <telerik:RadFilter ID="RadFilter1" runat="server" />
  <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
  <telerik:RadCodeBlock ID="RadCodeBlock2" runat="server"><script>
    // The add, upload and edit windows call refreshGrid when they close.
    function refreshGrid() { __doPostBack('RadAjaxManager1', ''); }
    function openDocument(values) { document.getElementById('hiddenDocumentProperties').value = values; document.getElementById('OpenDocumentButton').click(); }
    function openInNewTab() { window.open('/passwords/documents/opendocument.aspx', '_blank'); }
    function initiateDownloadDocument() { document.getElementById('DownloadDocumentButton').click(); }
    function UploadUpdatedDocument() { top.openMyRadWindow('/passwords/documents/uploaddocument.aspx?PasswordListDocument=True&Folder=False&LinkID=', 600, 300); }
  </script></telerik:RadCodeBlock>
  <div id="ActionsToolbar" runat="server">
    <asp:LinkButton ID="ReturnPasswordsButton" runat="server" Text="Return to Passwords" />
    <span id="ModifyActions" runat="server"><asp:LinkButton ID="AddButton" runat="server" Text="Add Document" OnClientClick="top.openMyRadWindow('/passwords/documents/adddocument.aspx?PasswordListDocument=True&Folder=False&LinkID=', 600, 410); return false;" /></span>
    <asp:LinkButton ID="ToggleIDsButton" runat="server" Text="Show/Hide IDs" />
    <span id="GridActions" runat="server">
      <telerik:RadComboBox ID="GridActionsComboBox" runat="server" AutoPostBack="true"><Items>
        <telerik:RadComboBoxItem Text="Grid Layout Actions..." Value="Grid Layout Actions..." />
        <telerik:RadComboBoxItem Text="10 Rows" Value="10" />
        <telerik:RadComboBoxItem Text="25 Rows" Value="25" />
        <telerik:RadComboBoxItem Text="50 Rows" Value="50" />
        <telerik:RadComboBoxItem Text="All Rows" Value="0" />
        <telerik:RadComboBoxItem Text="Save Layout" Value="Save" />
      </Items></telerik:RadComboBox>
    </span>
  </div>
  <telerik:RadAjaxPanel ID="MainPanel" runat="server">
    <telerik:RadGrid ID="RadGrid1" runat="server" AllowPaging="true" PageSize="10">
      <MasterTableView DataKeyNames="DocumentID,DocumentName">
        <Columns>
          <telerik:GridBoundColumn DataField="DocumentID" UniqueName="DocumentID" HeaderText="ID" />
          <telerik:GridTemplateColumn UniqueName="DocumentName" HeaderText="Document Name"><ItemTemplate>
            <a href="#" data-values="<%# Eval("DocumentID") %>¿<%# Eval("DocumentName") %>" onclick="openDocument(this.getAttribute('data-values')); return false;"><%# Eval("DocumentName") %></a>
          </ItemTemplate></telerik:GridTemplateColumn>
          <telerik:GridBoundColumn DataField="Modified" UniqueName="Modified" HeaderText="Modified" />
          <telerik:GridTemplateColumn UniqueName="Actions" HeaderText="Actions"><ItemTemplate>
            <telerik:RadMenu ID="RadMenu1" runat="server" OnItemClick="RadMenu1_ItemClick"><Items>
              <telerik:RadMenuItem Text="Download Document" />
              <telerik:RadMenuItem Text="Upload Updated Document" />
              <telerik:RadMenuItem Text="Edit Properties" />
              <telerik:RadMenuItem Text="Delete" />
            </Items></telerik:RadMenu>
          </ItemTemplate></telerik:GridTemplateColumn>
        </Columns>
        <NestedViewTemplate><asp:Label ID="Label1" runat="server" Text='<%# Eval("DocumentDescription") %>' /></NestedViewTemplate>
      </MasterTableView>
    </telerik:RadGrid>
  </telerik:RadAjaxPanel>
  <input type="hidden" id="hiddenDocumentProperties" runat="server" />
  <a id="OpenDocumentButton" runat="server" style="display:none"></a>
  <a id="DownloadDocumentButton" runat="server" style="display:none"></a>
</form>
</body>
</html>
