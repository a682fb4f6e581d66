<%@ Page AutoEventWireup="false" Inherits="Presentaion._Default" %>
<!DOCTYPE html>
<html>
<head><title>Boots</title></head>
<body>
<form id="form1" runat="server">
<asp:GridView ID="grdBoots" runat="server" AutoGenerateColumns="false" ShowFooter="true">
  <Columns>
    <asp:TemplateField HeaderText="Boot / Head / Shell">
      <ItemTemplate>
        <asp:HiddenField ID="hfBootID" runat="server" Value='<%# Eval("iBootID") %>' />
        <asp:HiddenField ID="hfHeadID" runat="server" Value='<%# Eval("oHeadSet[0].iHeadID") %>' />
        <asp:HiddenField ID="hfShellID" runat="server" Value='<%# Eval("oShellSet[0].iShellID") %>' />
        <%# Eval("iBootID") %> / <%# Eval("oHeadSet[0].iHeadID") %> / <%# Eval("oShellSet[0].iShellID") %>
      </ItemTemplate>
      <FooterTemplate>
        <asp:HiddenField ID="hfBootID" runat="server" />
        <asp:HiddenField ID="hfHeadID" runat="server" Value='<%# GetHeadID() %>' />
        <asp:HiddenField ID="hfShellID" runat="server" Value='<%# GetShellID() %>' />
        <asp:Label ID="lblEnterBoot" runat="server" Text="New boot:" Visible="false" />
      </FooterTemplate>
    </asp:TemplateField>
    <asp:TemplateField HeaderText="Boot type">
      <ItemTemplate>
        <asp:DropDownList ID="cboBootType" runat="server" DataTextField="Name" DataValueField="ID" Enabled="false" />
      </ItemTemplate>
      <FooterTemplate>
        <asp:DropDownList ID="cboNewBootType" runat="server" DataTextField="Name" DataValueField="ID" Visible="false" />
      </FooterTemplate>
    </asp:TemplateField>
    <asp:TemplateField HeaderText="Head">
      <ItemTemplate>
        <asp:DropDownList ID="cboListHeadLocations" runat="server" DataTextField="Name" DataValueField="ID" Enabled="false" />
        <asp:DropDownList ID="cboHeadShape" runat="server" DataTextField="Name" DataValueField="ID" Enabled="false" />
        <asp:Panel ID="pnlOrientation" runat="server" Enabled="false" />
        <asp:Panel ID="pnlListShellMaterials" runat="server" Enabled="false" />
        <asp:Panel ID="pnlListHeadMaterials" runat="server" Enabled="false" />
      </ItemTemplate>
    </asp:TemplateField>
    <asp:TemplateField>
      <ItemTemplate>
        <asp:ImageButton ID="ibtnEditBootRow" runat="server" AlternateText="Edit" CommandName="EnableControlsforEdit" CommandArgument='<%# Container.DataItemIndex %>' />
        <asp:ImageButton ID="ibtnSaveBootRow" runat="server" AlternateText="Save" CommandName="SaveBootRow" CommandArgument='<%# Container.DataItemIndex %>' Visible="false" />
        <asp:ImageButton ID="ibtnCancelEditBootRow" runat="server" AlternateText="Cancel" CommandName="CancelEditBootRow" CommandArgument='<%# Container.DataItemIndex %>' Visible="false" />
      </ItemTemplate>
      <FooterTemplate>
        <asp:ImageButton ID="ibtnAddNewBoot" runat="server" AlternateText="Add" CommandName="AddNewBoot" />
        <asp:ImageButton ID="ibtnSaveNewBoot" runat="server" AlternateText="Save" CommandName="SaveNewBoot" Visible="false" />
        <asp:ImageButton ID="ibtnCancelNewBoot" runat="server" AlternateText="Cancel" CommandName="CancelAddNewBoot" Visible="false" />
      </FooterTemplate>
    </asp:TemplateField>
  </Columns>
</asp:GridView>
</form>
</body>
</html>
