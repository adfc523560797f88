<%@ Page %>
<%@ Register Assembly="MyCustomControls" Namespace="MyCustomControls" TagPrefix="cc" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>AutoFilterGridView</title></head>
<body>
<form runat="server">
<cc:AutoFilterGridView ID="grid" runat="server" DataSourceID="products" IncludeFilters="true" ShowHeaderWhenEmpty="true" AutoGenerateColumns="false">
  <Columns>
    <asp:TemplateField />
    <asp:BoundField DataField="Name" HeaderText="Name" />
    <asp:BoundField DataField="Quantity" HeaderText="Quantity" />
    <asp:BoundField DataField="Price" HeaderText="Price" />
    <asp:BoundField DataField="Added" HeaderText="Added" />
    <asp:CheckBoxField DataField="InStock" HeaderText="In stock" />
    <asp:BoundField DataField="Featured" HeaderText="Featured" />
  </Columns>
</cc:AutoFilterGridView>
<asp:SqlDataSource ID="products" runat="server" ProviderName="Mono.Data.Sqlite"
    ConnectionString="Data Source=|DataDirectory|example.db" SelectCommand="SELECT * FROM Products">
  <%-- Mono fails every postback after a filter unless this collection exists before the view state loads. --%>
  <FilterParameters></FilterParameters>
</asp:SqlDataSource>
</form>
</body>
</html>
