<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ForumPostForm" %>
<asp:Label ID="lblUserName" runat="server" />
<asp:TextBox ID="txtUserName" runat="server" />
<asp:Label ID="lblUserEmail" runat="server" />
<asp:TextBox ID="txtUserEmail" runat="server" />
<asp:Label ID="lblSubject" runat="server" />
<asp:TextBox ID="txtSubject" runat="server" />
<asp:Label ID="lblMessage" runat="server" />
<asp:TextBox ID="txtMessage" runat="server" />
<asp:Button ID="btnOK" runat="server" />
<asp:Panel ID="panParentPost" runat="server">
      <asp:Label ID="lblParentAuthorTitle" runat="server" />
      <asp:Label ID="lblParentAuthorValue" runat="server" />
      <asp:HyperLink ID="aaa" runat="server" />
      <asp:Label ID="lblParentTimeTitle" runat="server" />
      <asp:Label ID="lblParentTimeValue" runat="server" />
      <asp:Label ID="lblParentSubjectTitle" runat="server" />
      <asp:Label ID="lblParentSubjectValue" runat="server" />
      <asp:Label ID="lblParentTextValue" runat="server" />
      <asp:HyperLink ID="hypAuthorEmail" runat="server" />
    </asp:Panel>
<asp:Button ID="btnCancel" runat="server" />
