<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="../uc_Options.ascx.vb" Inherits="alreDor.Modules.Nuntio.Content.uc_Options" %>
<div class="nc_options">
  <p><asp:DropDownList ID="cboRoles" runat="server" AutoPostBack="true" DataTextField="RoleName" DataValueField="RoleName" /></p>
  <asp:DataGrid ID="grdContent" runat="server" AutoGenerateColumns="false" CssClass="nc_grid" GridLines="None">
    <Columns>
      <asp:TemplateColumn HeaderText="Role">
        <ItemTemplate>
          <asp:LinkButton ID="cmdContent" runat="server" CommandArgument='<%# Eval("Role") %>' OnClick="cmdContent_Click" Text='<%# Server.HtmlEncode(GetRolename(Eval("Role"))) %>' />
        </ItemTemplate>
      </asp:TemplateColumn>
      <asp:BoundColumn HeaderText="Priority" DataField="Priority" />
      <asp:TemplateColumn>
        <ItemTemplate>
          <asp:ImageButton ID="cmdUp" runat="server" CommandName="up" CommandArgument='<%# Eval("Role") & "|" & Eval("Priority") %>' OnClick="ContentButton_Click" ImageUrl="~/Desktopmodules/Nuntio.Content/images/up.gif" AlternateText="up" />
        </ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn>
        <ItemTemplate>
          <asp:ImageButton ID="cmdDown" runat="server" CommandName="down" CommandArgument='<%# Eval("Role") & "|" & Eval("Priority") %>' OnClick="ContentButton_Click" ImageUrl="~/Desktopmodules/Nuntio.Content/images/down.gif" AlternateText="down" />
        </ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn>
        <ItemTemplate>
          <asp:ImageButton ID="cmdDeleteRole" runat="server" CommandName="delete" CommandArgument='<%# Eval("Role") & "|" & Eval("Priority") %>' OnClick="ContentButton_Click" ImageUrl="~/Desktopmodules/Nuntio.Content/images/delete.gif" AlternateText="delete" />
        </ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <asp:Literal ID="lblResult" runat="server" />
</div>
