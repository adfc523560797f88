<%@ Page %>
<%@ Register Assembly="MyCustomControls" Namespace="MyCustomControls" TagPrefix="cc" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>AutoFilterGridView over an XmlDataSource</title></head>
<body>
<form runat="server">
<cc:AutoFilterGridView ID="grid" runat="server" DataSourceID="books" IncludeFilters="true" />
<asp:XmlDataSource ID="books" runat="server"><Data><books><book title="Emma" /><book title="Persuasion" /></books></Data></asp:XmlDataSource>
<asp:Button runat="server" Text="Refresh" />
</form>
</body>
</html>
