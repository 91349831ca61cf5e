<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="../uc_Editor.ascx.vb" Inherits="alreDor.Modules.Nuntio.Content.uc_Editor" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<div class="nc_editor">
  <p><asp:Literal ID="lblTitle" runat="server" /> <asp:TextBox ID="txtTitle" runat="server" CssClass="nc_title" /></p>
  <p><asp:CheckBox ID="chkIsPublished" runat="server" /></p>
  <dnn:TextEditor ID="ctlContent" runat="server" />
  <p><asp:Literal ID="lblComment" runat="server" /> <asp:TextBox ID="txtComment" runat="server" CssClass="nc_comment" /></p>
  <asp:Panel ID="pnlHistory" runat="server" CssClass="nc_history">
    <h3><asp:Literal ID="lblShowHistory" runat="server" /></h3>
    <table>
      <asp:Repeater ID="rptHistory" runat="server">
        <ItemTemplate>
          <tr class="<%# GetRowCss(Eval("Version").ToString(), Eval("Comment")) %>">
            <td><%# GetDate(Eval("CreatedDate").ToString()) %></td>
            <td><%# Server.HtmlEncode(GetUser(Eval("CreatedBy").ToString())) %></td>
            <td><%# Server.HtmlEncode(GetComment(Eval("Comment"), Eval("UserComment"))) %></td>
            <td><asp:Literal runat="server" Visible='<%# GetVersionVisibility(Eval("Comment")) %>' Text='<%# "v" & Eval("Version") %>' /></td>
            <td><asp:PlaceHolder runat="server" Visible='<%# GetToolsVisibility(Eval("Version").ToString(), Eval("Comment")) %>'>
              <asp:LinkButton ID="cmdLoad" runat="server" CommandArgument='<%# Eval("Version") & "|" & Eval("Locale") %>' OnClick="cmdLoad_Click" Text='<%# GetText("cmdLoad") %>' />
              <asp:LinkButton ID="cmdDelete" runat="server" CommandArgument='<%# Eval("ContentId") & "|" & Eval("Locale") %>' OnClick="cmdDelete_Click" Text='<%# GetText("cmdDelete") %>' />
            </asp:PlaceHolder></td>
          </tr>
        </ItemTemplate>
      </asp:Repeater>
    </table>
  </asp:Panel>
</div>
