' Code-behind of Table.aspx: binds the grid to a DataTable built in code on every request.
Public Class TablePage
    Inherits System.Web.UI.Page

    Protected grid As MyCustomControls.AutoFilterGridView

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        Dim table As New DataTable
        table.Columns.Add("Customer", GetType(String))
        table.Columns.Add("Items", GetType(Integer))
        table.Columns.Add("Shipped", GetType(DateTime))
        table.Rows.Add("Ada", 3, New DateTime(2023, 3, 1))
        table.Rows.Add("Grace", 7, New DateTime(2023, 5, 20))
        table.Rows.Add("Alan", 1, New DateTime(2024, 1, 10))
        table.Rows.Add("Linus", 5, New DateTime(2024, 6, 30))
        grid.DataSource = table
        grid.DataBind()
    End Sub
End Class
