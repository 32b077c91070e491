Imports System.Data
Imports CodeProject.Windows.ControlLib

''' <summary>
''' A titled grid of orders whose rows expand to show a grid of order lines. The lines grid is the
''' hidden node control template; each copy comes from a fresh instance of this form.
''' </summary>
Public Class ExampleForm
    Inherits Form

    Private ReadOnly title As New CPLabel With {.Text = "Orders", .Dock = DockStyle.Top, .Height = 30, .LineWidth = 2}
    Private ReadOnly orders As New CPDataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False}
    Private ReadOnly lines As New DataGridView With {.Name = "lines", .Visible = False, .Size = New Size(300, 100)}

    Public Shared Sub Main()
        Application.Run(New ExampleForm)
    End Sub

    Public Sub New()
        Text = "CPDataGridView example"
        Size = New Size(560, 400)
        orders.Columns.Add("Order", "Order")
        orders.Columns.Add("Customer", "Customer")
        orders.Rows.Add("1001", "Ana")
        orders.Rows.Add("1002", "Budi")
        orders.Rows.Add("1003", "Citra")

        Dim items As New DataTable
        items.Columns.Add("Item")
        items.Columns.Add("Quantity", GetType(Integer))
        items.Rows.Add("Paper", 5)
        items.Rows.Add("Pens", 12)
        items.Rows.Add("Stapler", 1)
        lines.DataSource = items

        Controls.Add(orders)
        Controls.Add(title)
        Controls.Add(lines)
        orders.NodeControl = lines
        orders.Expandable = True
    End Sub

    ''' <summary>
    ''' Mono's grid does not raise the row-header click, so the second order is expanded here.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        orders.CurrentCell = orders.Rows(1).Cells(0)
        orders.ExpandRow()
    End Sub
End Class
