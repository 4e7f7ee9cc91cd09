<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.BizFormDesigner" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<cms:BasicDataGrid ID="BasicDataGrid1" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnMoveUp" runat="server" CommandName="MoveUp" CommandArgument='<%# Eval("FieldColumn") %>' OnCommand="btnMoveUp_Command" ImageUrl="~/cmsdesk/Design/Controls/Grid/moveup.gif" AlternateText="Up" /><asp:ImageButton ID="btnMoveDown" runat="server" CommandName="MoveDown" CommandArgument='<%# Eval("FieldColumn") %>' OnCommand="btnMoveDown_Command" ImageUrl="~/cmsdesk/Design/Controls/Grid/movedown.gif" AlternateText="Down" /><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("FieldColumn") %>' OnCommand="btnDelete_Command" ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn><ItemTemplate><a href="javascript:EditField(<%# FormID %>, '<%# Eval("FieldColumn") %>')" title="<%# editHint %>">Edit</a></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="FieldName" />
        <asp:BoundColumn DataField="FieldType" />
      </Columns>
    </cms:BasicDataGrid>
