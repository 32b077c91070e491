Imports System.Data
Imports CodeProject.Windows.ControlLib

''' <summary>
''' A form as a program would make one: the grid and its hidden node control template, named
''' "detail", bound to data of their own. cloneControl builds a fresh one for every copy.
''' </summary>
Public Class TestForm
    Inherits Form

    ''' <summary>
    ''' ClickableGrid is used so the tests can raise the row-header click themselves; the fixed size
    ''' gives the snapshots and display rectangles a known area.
    ''' </summary>
    Public ReadOnly Grid As New ClickableGrid With {.Size = New Size(400, 300)}
    ''' <summary>
    ''' Copies looks for controls whose name starts with this Name. The tests expect an expanded row
    ''' to grow by this Height, 60 pixels.
    ''' </summary>
    Public ReadOnly Template As New DataGridView With {.Name = "detail", .Visible = False, .Height = 60}

    Public Sub New()
        ' Four rows, so the tests can expand rows 0, 1 and 2 and still have a row that is never
        ' touched.
        Grid.DataSource = Table("r0", "r1", "r2", "r3")
        Template.DataSource = Table("d0", "d1")
        Controls.Add(Grid)
        Controls.Add(Template)
        Grid.NodeControl = Template
    End Sub

    ''' <summary>
    ''' Builds a one-column table with one row per name, in the order given; with no names the table
    ''' has zero rows.
    ''' </summary>
    Public Shared Function Table(ParamArray names As String()) As DataTable
        Dim data As New DataTable
        data.Columns.Add("Name")
        For Each value As String In names
            data.Rows.Add(value)
        Next
        Return data
    End Function
End Class

''' <summary>
''' Mono's DataGridView never raises the row-header click, so the test raises it as .NET does: the
''' row becomes current, then the protected override runs with the cursor where it is.
''' </summary>
Public Class ClickableGrid
    Inherits CPDataGridView

    ''' <summary>
    ''' The current cell is set before the override runs, as the Expand helper does before
    ''' ExpandRow. Column -1 marks the row header. The override reads the real cursor, so callers
    ''' set Cursor.Position first.
    ''' </summary>
    Public Sub ClickRowHeader(row As Integer)
        CurrentCell = Rows(row).Cells(0)
        OnRowHeaderMouseClick(New DataGridViewCellMouseEventArgs(-1, row, 0, 0, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)))
    End Sub
End Class

Public Class ControlTests
    ''' <summary>
    ''' Every handler from ShownForm appends here. xUnit makes a new ControlTests instance for each
    ''' test, so the list starts empty in each one.
    ''' </summary>
    Private ReadOnly events As New List(Of String)

    ''' <summary>
    ''' The form is shown and its messages pumped before Expandable is set. The handlers are
    ''' attached last, so events holds only what the test itself triggers.
    ''' </summary>
    Private Function ShownForm(expandable As Boolean) As TestForm
        Dim form As New TestForm
        form.Show()
        Application.DoEvents()
        form.Grid.Expandable = expandable
        AddHandler form.Grid.RowExpanding, Sub() events.Add("RowExpanding")
        AddHandler form.Grid.RowExpanded, Sub() events.Add("RowExpanded")
        AddHandler form.Grid.RowCollapsing, Sub() events.Add("RowCollapsing")
        AddHandler form.Grid.RowCollapsed, Sub() events.Add("RowCollapsed")
        Return form
    End Function

    ''' <summary>
    ''' ExpandRow acts on the current row, so that row is made current first.
    ''' </summary>
    Private Shared Sub Expand(grid As CPDataGridView, row As Integer)
        grid.CurrentCell = grid.Rows(row).Cells(0)
        grid.ExpandRow()
    End Sub

    ''' <summary>
    ''' The template is a child of the form, not of the grid, so only copies added to the grid match
    ''' the "detail" prefix.
    ''' </summary>
    Private Shared Function Copies(grid As CPDataGridView) As List(Of String)
        Dim names As New List(Of String)
        For Each ctl As Control In grid.Controls
            If ctl.Name.StartsWith("detail") Then names.Add(ctl.Name)
        Next
        Return names
    End Function

    Private Shared Function Snapshot(ctl As Control) As Bitmap
        Dim bmp As New Bitmap(ctl.Width, ctl.Height)
        ctl.DrawToBitmap(bmp, New Rectangle(Point.Empty, ctl.Size))
        Return bmp
    End Function

    ''' <summary>
    ''' Compares ARGB values because Color equality also compares names, and a pixel read back from
    ''' GetPixel never equals a named colour such as Color.Red.
    ''' </summary>
    Private Shared Function IsColor(bmp As Bitmap, x As Integer, y As Integer, c As Color) As Boolean
        Return bmp.GetPixel(x, y).ToArgb() = c.ToArgb()
    End Function

    <Fact>
    Public Sub LabelDrawsLineAfterTextOrAlongBottomEdge()
        Using label As New CPLabel With {.Text = "Title", .Size = New Size(200, 30), .ForeColor = Color.Red, .BackColor = Color.White}
            Dim textSize As SizeF
            Using g = label.CreateGraphics()
                textSize = g.MeasureString(label.Text, label.Font)
            End Using
            ' The line is expected on the text's last pixel row. For example, a height of 15.2
            ' gives CInt(14.2) = 14.
            Dim lineY = CInt(textSize.Height - 1)
            Dim bmp = Snapshot(label)
            ' With text, the line runs from just past the text to the right edge, x = 199, and not
            ' along the bottom row, y = 29.
            Assert.True(IsColor(bmp, CInt(textSize.Width) + 2, lineY, Color.Red))
            Assert.True(IsColor(bmp, 199, lineY, Color.Red))
            Assert.False(IsColor(bmp, 199, 29, Color.Red))

            ' With empty text, the line moves to the bottom row and spans the full width, 0 to
            ' 199.
            label.Text = ""
            bmp = Snapshot(label)
            Assert.True(IsColor(bmp, 0, 29, Color.Red))
            Assert.True(IsColor(bmp, 199, 29, Color.Red))
            Assert.False(IsColor(bmp, 199, lineY, Color.Red))
        End Using
    End Sub

    <Fact>
    Public Sub ExpandableShowsPlusButtonsInRowHeaders()
        Using form = ShownForm(True)
            Dim grid = form.Grid
            Assert.True(grid.RowHeadersVisible)
            Assert.Equal(DataGridViewSelectionMode.RowHeaderSelect, grid.SelectionMode)
            Assert.Equal(DataGridViewContentAlignment.TopLeft, grid.DefaultCellStyle.Alignment)

            Dim row = grid.GetRowDisplayRectangle(1, False)
            Dim bmp = Snapshot(grid)
            ' The square spans row.X + 6 to + 16 and row.Y + 6 to + 16; the plus crosses its centre.
            Assert.True(IsColor(bmp, row.X + 6, row.Y + 6, Color.DimGray))
            ' A DimGray border with Gainsboro inside it.
            Assert.True(IsColor(bmp, row.X + 7, row.Y + 7, Color.Gainsboro))
            Assert.True(bmp.GetPixel(row.X + 11, row.Y + 11).R < 100)
            ' A dark pixel three above the centre is the plus sign's vertical stroke;
            ' ExpandRowShowsCopyUnderRow checks that it is gone once the row expands.
            Assert.True(bmp.GetPixel(row.X + 11, row.Y + 8).R < 100)
        End Using
    End Sub

    <Fact>
    Public Sub ExpandRowShowsCopyUnderRow()
        Using form = ShownForm(True)
            Dim grid = form.Grid
            Expand(grid, 1)

            ' xUnit compares the array and the list item by item, so order matters: Expanding must
            ' come before Expanded.
            Assert.Equal({"RowExpanding", "RowExpanded"}, events)
            Assert.Equal("expanded", grid.Rows(1).Tag)
            ' The expanded height is 22 + 60 = 82.
            Assert.Equal(22 + form.Template.Height, grid.Rows(1).Height)
            Dim copy = CType(grid.Controls("detail1"), DataGridView)
            Assert.Same(copy, grid.Rows(1).Cells(0).Tag)
            Assert.Same(form.Template.DataSource, copy.DataSource)
            Assert.True(copy.Visible)
            Dim row = grid.GetRowDisplayRectangle(1, False)
            ' The copy sits just right of the row header and 22 pixels below the row's top.
            Assert.Equal(New Point(row.X + grid.RowHeadersWidth, row.Y + 22), copy.Location)
            Dim bmp = Snapshot(grid)
            Assert.True(bmp.GetPixel(row.X + 11, row.Y + 11).R < 100)
            ' The centre stays dark but the vertical stroke is gone, so the button now shows a
            ' minus.
            Assert.False(bmp.GetPixel(row.X + 11, row.Y + 8).R < 100)
        End Using
    End Sub

    <Fact>
    Public Sub CollapseRowRemovesCopy()
        Using form = ShownForm(True)
            Dim grid = form.Grid
            Expand(grid, 1)
            ' Cleared so that only the collapse events are checked below.
            events.Clear()
            ' Row 1 is still current from Expand, so that is the row collapsed.
            grid.CollapseRow()

            Assert.Equal({"RowCollapsing", "RowCollapsed"}, events)
            Assert.Equal("collapsed", grid.Rows(1).Tag)
            Assert.Equal(22, grid.Rows(1).Height)
            ' The copy must be removed from grid.Controls, not just hidden.
            Assert.Empty(Copies(grid))
        End Using
    End Sub

    <Fact>
    Public Sub RowHeaderClickOnButtonTogglesRow()
        Using form = ShownForm(True)
            Dim grid = form.Grid
            Dim row = grid.GetRowDisplayRectangle(2, False)

            ' Three pixels left of the header's right edge is inside the header but outside the
            ' button, so the click changes nothing.
            Cursor.Position = grid.PointToScreen(New Point(row.X + grid.RowHeadersWidth - 3, row.Y + 11))
            grid.ClickRowHeader(2)
            Assert.Empty(events)

            ' The cursor is on the button's centre, so each click toggles the row.
            Cursor.Position = grid.PointToScreen(New Point(row.X + 11, row.Y + 11))
            grid.ClickRowHeader(2)
            Assert.Equal("expanded", grid.Rows(2).Tag)
            Assert.Equal({"detail2"}, Copies(grid))
            grid.ClickRowHeader(2)
            Assert.Equal("collapsed", grid.Rows(2).Tag)
            Assert.Empty(Copies(grid))
        End Using
    End Sub

    <Fact>
    Public Sub ClearSortAndRebindDropEveryCopy()
        Dim drops As New List(Of Action(Of CPDataGridView)) From {
            Sub(grid) grid.ClearNodeControls(),
            Sub(grid) grid.Sort(grid.Columns(0), System.ComponentModel.ListSortDirection.Descending),
            Sub(grid) grid.DataSource = TestForm.Table("n0", "n1")}
        For Each drop In drops
            ' Each drop gets a fresh form, so no copies or row state carry over from the one
            ' before.
            Using form = ShownForm(True)
                Expand(form.Grid, 0)
                Expand(form.Grid, 2)
                Assert.Equal({"detail0", "detail2"}, Copies(form.Grid))
                drop(form.Grid)

                Assert.Empty(Copies(form.Grid))
                ' The grid's own two scroll bars must stay, so only copies are removed.
                Assert.Equal(2, form.Grid.Controls.OfType(Of ScrollBar).Count())
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ExpandRowDoesNothingWhenNotExpandable()
        Using form = ShownForm(False)
            Expand(form.Grid, 1)

            Assert.Empty(events)
            ' When Expandable is False, the row's Tag stays Nothing and its height stays 22.
            Assert.Null(form.Grid.Rows(1).Tag)
            Assert.Equal(22, form.Grid.Rows(1).Height)
            Assert.Empty(Copies(form.Grid))
        End Using
    End Sub
End Class
