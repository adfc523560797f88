<%@ Page Inherits="Example.TablePage" Culture="en-GB" %>
<%@ Register Assembly="MyCustomControls" Namespace="MyCustomControls" TagPrefix="cc" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>AutoFilterGridView over a DataTable</title></head>
<body>
<form runat="server">
<cc:AutoFilterGridView ID="grid" runat="server" IncludeFilters="true" ShowHeaderWhenEmpty="true" AutoGenerateColumns="false"
    FilterButtonsColumnIndex="4" ClientValidateFilters="false">
  <Columns>
    <asp:BoundField DataField="Customer" HeaderText="Customer" />
    <asp:BoundField DataField="Items" HeaderText="Items" />
    <asp:BoundField DataField="Shipped" HeaderText="Shipped" DataFormatString="{0:d}" />
    <asp:TemplateField />
  </Columns>
</cc:AutoFilterGridView>
</form>
</body>
</html>
