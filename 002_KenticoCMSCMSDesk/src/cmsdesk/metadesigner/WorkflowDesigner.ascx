<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.WorkflowDesigner" %>
<script language="javascript">
  function confirmDelete() { return confirm(document.getElementById('confirmdelete').innerHTML); }
  function AddRole() { window.open('AddStepRole.aspx?stepid=' + document.getElementById('<%= lstSteps.ClientID %>').value, 'AddStepRole', 'width=400,height=450,resizable=yes,scrollbars=yes'); }
  function RefreshRoles() { <%= Page.GetPostBackEventReference(btnUpdate) %>; }
</script>
<asp:Literal ID="ltlConfirmText" runat="server" />
<asp:Literal ID="ltlScript" runat="server" />
<asp:Label ID="lblWorkflowSteps" runat="server" />
<asp:Label ID="lblErrorMessage" runat="server" />
<asp:Label ID="lblInfo" runat="server" />
<asp:Label ID="lblStepEdit" runat="server" />
<asp:Label ID="lblSteps" runat="server" />
<asp:ListBox ID="lstSteps" runat="server" AutoPostBack="true" />
<asp:ImageButton ID="btnUpStep" runat="server" ImageUrl="~/cmsdesk/Design/Icons/blank.gif" AlternateText="Up" />
<asp:ImageButton ID="btnDownStep" runat="server" ImageUrl="~/cmsdesk/Design/Icons/blank.gif" AlternateText="Down" />
<asp:ImageButton ID="btnNewStep" runat="server" ImageUrl="~/cmsdesk/Design/Icons/blank.gif" AlternateText="New" />
<asp:ImageButton ID="btnDeleteStep" runat="server" ImageUrl="~/cmsdesk/Design/Icons/blank.gif" AlternateText="Delete" />
<asp:Label ID="lblStepPublished" runat="server" />
<asp:Label ID="lblStepProperties" runat="server" />
<asp:Label ID="lblStepDisplayName" runat="server" />
<asp:TextBox ID="txtStepDisplayName" runat="server" />
<asp:Label ID="lblStepName" runat="server" />
<asp:TextBox ID="txtStepName" runat="server" />
<asp:Button ID="btnOK" runat="server" />
<asp:Panel ID="pnlRoles" runat="server">
  <asp:Label ID="lblAllowedRoles" runat="server" />
  <asp:ListBox ID="lstAllowedRoles" runat="server" SelectionMode="Multiple" />
  <asp:ImageButton ID="btnAddRole" runat="server" ImageUrl="~/cmsdesk/Design/Icons/blank.gif" AlternateText="Add" />
  <asp:ImageButton ID="btnRemoveRole" runat="server" ImageUrl="~/cmsdesk/Design/Icons/blank.gif" AlternateText="Remove" />
</asp:Panel>
<asp:TextBox ID="txtUpdate" runat="server" style="display:none" />
<asp:Button ID="btnUpdate" runat="server" style="display:none" />
