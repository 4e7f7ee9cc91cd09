<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.WorkflowDesigner" %>
<asp:Label ID="lblErrorMessage" runat="server" />
<asp:Label ID="lblInfo" runat="server" />
<asp:Button ID="btnOK" runat="server" />
<asp:Literal ID="ltlConfirmText" runat="server" />
<asp:Literal ID="ltlScript" runat="server" />
<asp:Label ID="lblSteps" runat="server" />
<asp:ListBox ID="lstSteps" runat="server" />
<asp:ImageButton ID="btnUpStep" runat="server" />
<asp:ImageButton ID="btnDownStep" runat="server" />
<asp:ImageButton ID="btnNewStep" runat="server" />
<asp:ImageButton ID="btnDeleteStep" runat="server" />
<asp:Label ID="lblStepDisplayName" runat="server" />
<asp:TextBox ID="txtStepDisplayName" runat="server" />
<asp:Label ID="lblStepName" runat="server" />
<asp:TextBox ID="txtStepName" runat="server" />
<asp:Label ID="lblStepProperties" runat="server" />
<asp:Label ID="lblWorkflowSteps" runat="server" />
<asp:Label ID="lblStepEdit" runat="server" />
<asp:Label ID="lblStepPublished" runat="server" />
<asp:Label ID="lblAllowedRoles" runat="server" />
<asp:ListBox ID="lstAllowedRoles" runat="server" />
<asp:ImageButton ID="btnAddRole" runat="server" />
<asp:ImageButton ID="btnRemoveRole" runat="server" />
<asp:Panel ID="pnlRoles" runat="server"></asp:Panel>
<asp:TextBox ID="txtUpdate" runat="server" />
<asp:Button ID="btnUpdate" runat="server" />
