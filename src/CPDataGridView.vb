' Extends DataGridView so that a row can be expanded to show a copy of a chosen node control
' beneath its cells, with a drawn + or - button in the row header. A row's state lives in its Tag:
' "" or "collapsed" means closed and "expanded" means open. The copy for an expanded row is kept
' in the Tag of its first cell and is added to the grid's Controls, named with the node control's
' name plus the row index. Clicks on the header button run ExpandRow or CollapseRow, which change
' the Tag, raise the expanding or collapsing event, then add or remove the copy and resize the
' row. Each paint redraws the buttons and moves each copy into its row, while creation, sorting
' and a new data source clear all child controls.
Imports System.ComponentModel

''' <summary>
''' CPDataGridView class
''' </summary>
Public Class CPDataGridView
    Inherits DataGridView

    ''' <summary>
    ''' The four events carry no arguments; when they are raised, CurrentRow is the row being
    ''' expanded or collapsed.
    ''' </summary>
    Delegate Sub RowExpandedEventHandler()
    Delegate Sub RowCollapsedEventHandler()
    Delegate Sub RowExpandingEventHandler()
    Delegate Sub RowCollapsingEventHandler()

    Private x As Double
    Private y As Double
    Private plusString As String = "+"
    Private plusSize As SizeF
    Private plusWidth As Double
    Private plusHeight As Double
    ''' <summary>
    ''' Font used for the glyph of both the + and the - button; drawButton measures the glyph with
    ''' it to centre it, and plusBrush paints it.
    ''' </summary>
    Private plusFont As New System.Drawing.Font("Segoe UI", 10, FontStyle.Regular)
    Private plusBrush As Brush = New SolidBrush(Color.FromArgb(34, 34, 34))
    Private minString As String = "-"
    Private minSize As SizeF
    Private minWidth As Double
    Private minHeight As Double
    Private minFont As New System.Drawing.Font("Segoe UI", 10, FontStyle.Regular)
    Private minBrush As Brush = Brushes.Transparent
    Private plusRect As Rectangle
    Private plusRectWidth As Integer = 10
    Private plusRectHeight As Integer = 10
    Private plusRectYPoint As Integer
    Private minRect As Rectangle
    ''' <summary>
    ''' Must equal the plusRect size, since clicks are hit-tested against minRect while the drawn
    ''' square comes from plusRect.
    ''' </summary>
    Private minRectWidth As Integer = 10
    Private minRectHeight As Integer = 10
    Private minRectXPoint As Integer
    Private minRectYPoint As Integer
    Private pt1 As Point
    Private pt2 As Point
    Private pt3 As Point
    Private linePen1 As New Pen(Color.Transparent)
    Private linePen2 As New Pen(Color.Transparent)
    Private linePen3 As New Pen(Color.Transparent)
    ''' <summary>
    ''' Set from the current PaintEventArgs in OnPaint and used by drawButton, so it only refers to
    ''' the surface of the paint in progress.
    ''' </summary>
    Private g As Graphics
    ''' <summary>
    ''' Written by drawButton and calculateMinusButtonPosition; drawCollapseButton reads it right
    ''' after drawButton to place the node copy.
    ''' </summary>
    Private rowRectangle As Rectangle
    ''' <summary>
    ''' Working reference shared by AddNodeControl and drawCollapseButton for the node copy being
    ''' handled.
    ''' </summary>
    Private ctl As Control


    Public Event RowExpanded As RowExpandedEventHandler
    Public Event RowCollapsed As RowCollapsedEventHandler
    Public Event RowExpanding As RowExpandingEventHandler
    Public Event RowCollapsing As RowCollapsingEventHandler

    ''' <summary>
    ''' The Default fill and border are used on rows that are not expanded, the Collapsed pair on
    ''' expanded rows.
    ''' </summary>
    Private _ButtonExpandDefaultColor As Brush = Brushes.Gainsboro
    Private _ButtonExpandCollapsedColor As Brush = Brushes.Gainsboro
    Private _ButtonExpandBorderDefaultColor As Pen = Pens.DimGray
    Private _ButtonExpandBorderCollapsedColor As Pen = Pens.DimGray
    Private _Expandable As Boolean = False
    Private _nodeControl As Control

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Property ButtonExpandDefaultColor() As Brush
        Get
            Return Me._ButtonExpandDefaultColor
        End Get
        Set(ByVal value As Brush)
            Me._ButtonExpandDefaultColor = value
            Me.Refresh()
        End Set
    End Property

    Private Property ButtonExpandCollapsedColor() As Brush
        Get
            Return Me._ButtonExpandCollapsedColor
        End Get
        Set(ByVal value As Brush)
            Me._ButtonExpandCollapsedColor = value
            Me.Refresh()
        End Set
    End Property

    Private Property ButtonExpandBorderDefaultColor() As Pen
        Get
            Return Me._ButtonExpandBorderDefaultColor
        End Get
        Set(ByVal value As Pen)
            Me._ButtonExpandBorderDefaultColor = value
            Me.Refresh()
        End Set
    End Property

    Private Property ButtonExpandBorderCollapsedColor() As Pen
        Get
            Return Me._ButtonExpandBorderCollapsedColor
        End Get
        Set(ByVal value As Pen)
            Me._ButtonExpandBorderCollapsedColor = value
            Me.Refresh()
        End Set
    End Property

    Public Property Expandable() As Boolean
        Get
            Return _Expandable
        End Get
        Set(ByVal value As Boolean)
            ' Turning expansion on aligns cell content to the top so it stays above the node copy,
            ' shows the row headers where buttons are drawn, and selects by row header; turning it
            ' off leaves those settings as they are and only stops buttons, expanding and
            ' collapsing.
            _Expandable = value
            If value Then
                Me.DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
                Me.RowHeadersVisible = True
                Me.SelectionMode = DataGridViewSelectionMode.RowHeaderSelect
            End If
            Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Template control: the grid never shows it itself but looks up a same-named control on a
    ''' fresh form instance and shows that copy. Its Name and Height are read on every expand and
    ''' collapse.
    ''' </summary>
    Public Property NodeControl() As Control
        Get
            Return Me._nodeControl
        End Get
        Set(ByVal value As Control)
            Me._nodeControl = value
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

        ' Any exception raised while drawing buttons is caught and discarded, so the base painting
        ' already done is kept.
        Try
            If Expandable = False Then Exit Sub

            If RowCount > 0 Then
                g = e.Graphics

                ' Plus buttons are drawn first; drawCollapseButton then draws minus buttons and
                ' repositions the node copies.
                drawExpandButton()
                drawCollapseButton(e)

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Each displayed row that is not expanded gets a "+" button.
    ''' </summary>
    Private Sub drawExpandButton()
        For i As Integer = 0 To RowCount - 1
            If Rows(i).Displayed AndAlso Rows(i).Tag <> "expanded" Then
                drawButton(i, plusString, ButtonExpandDefaultColor, ButtonExpandBorderDefaultColor)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each expanded row gets a "-" button, and its node control copy is placed in the row's grown
    ''' part, shown only while the row is displayed.
    ''' </summary>
    Private Sub drawCollapseButton(ByVal e As PaintEventArgs)
        For i As Integer = 0 To RowCount - 1
            If Rows(i).Tag = "expanded" Then
                ' AddNodeControl stored the copy in the first cell's Tag; it is hidden while its
                ' row is scrolled out of view.
                ctl = Rows(i).Cells(0).Tag
                ctl.Visible = Rows(i).Displayed
                If ctl.Visible Then
                    drawButton(i, minString, ButtonExpandCollapsedColor, ButtonExpandBorderCollapsedColor)
                    ' Uses rowRectangle as just set by drawButton for this row, so the copy sits
                    ' right of the row header and 22 pixels below the row top. For a row at Y = 40
                    ' with headers 41 wide, it goes to (X + 41, 62).
                    ctl.Location = New Point(rowRectangle.X + RowHeadersWidth, rowRectangle.Y + 22)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The button is a square centred in the first 22 pixels of the row's header. rowRectangle is
    ''' left at the row.
    ''' </summary>
    Private Sub drawButton(ByVal rowIndex As Integer, ByVal text As String, ByVal fill As Brush, ByVal border As Pen)
        rowRectangle = GetRowDisplayRectangle(rowIndex, False)
        ' Integer division centres the 10-pixel square in the 22-pixel band: (22 - 10) \ 2 = 6
        ' pixels from the top and left.
        plusRectYPoint = rowRectangle.Y + (22 - plusRectHeight) \ 2
        plusRect = New Rectangle(rowRectangle.X + (22 - plusRectWidth) \ 2, plusRectYPoint, plusRectWidth, plusRectHeight)
        g.FillRectangle(fill, plusRect)
        g.DrawRectangle(border, plusRect)
        plusSize = g.MeasureString(text, plusFont)
        ' The glyph is centred in the square from its measured size, using floating-point
        ' division.
        g.DrawString(text, plusFont, plusBrush, plusRect.X + (plusRect.Width - plusSize.Width) / 2, plusRect.Y + (plusRect.Height - plusSize.Height) / 2)
    End Sub

    ''' <summary>
    ''' Sets minRect to the button square of CurrentRow, in client coordinates.
    ''' </summary>
    Private Sub calculateMinusButtonPosition()
        ' Uses CurrentRow rather than the event's row index; the square computed matches the one
        ' drawButton draws for that row.
        rowRectangle = GetRowDisplayRectangle(CurrentRow.Index, False)
        minRectXPoint = rowRectangle.X + (22 - minRectWidth) \ 2
        minRectYPoint = rowRectangle.Y + (22 - minRectHeight) \ 2
        minRect = New Rectangle(minRectXPoint, minRectYPoint, minRectWidth, minRectHeight)
    End Sub

    Protected Overrides Sub OnRowHeaderMouseClick(ByVal e As DataGridViewCellMouseEventArgs)
        MyBase.OnRowHeaderMouseClick(e)
        calculateMinusButtonPosition()

        ' MousePosition is in screen coordinates, so it is converted to client coordinates first;
        ' a header click outside the square only does the base handling.
        If minRect.Contains(Me.PointToClient(MousePosition)) Then
            ' A Tag of "" or "collapsed" expands and "expanded" collapses; any other Tag does
            ' nothing.
            If CurrentRow.Tag = "" Or CurrentRow.Tag = "collapsed" Then
                ExpandRow()
            ElseIf CurrentRow.Tag = "expanded" Then
                CollapseRow()
            End If

        End If

    End Sub

    Protected Overrides Sub OnRowHeaderMouseDoubleClick(ByVal e As DataGridViewCellMouseEventArgs)
        MyBase.OnRowHeaderMouseDoubleClick(e)
        calculateMinusButtonPosition()

        ' Same hit test and toggle as a single header click.
        If minRect.Contains(Me.PointToClient(MousePosition)) Then
            If CurrentRow.Tag = "" Or CurrentRow.Tag = "collapsed" Then
                ExpandRow()
            ElseIf CurrentRow.Tag = "expanded" Then
                CollapseRow()
            End If
        End If

    End Sub

    Public Overridable Sub AddNodeControl()
        ' Nothing means no same-named control was found on the fresh form; the row drops back to
        ' "collapsed" and RowExpanded is not raised, though RowExpanding already was.
        ctl = cloneControl(NodeControl)
        If ctl Is Nothing Then
            CurrentRow.Tag = "collapsed"
            Exit Sub
        End If
        ' HideNodeControl finds the copy by this name; a node control named panel1 on row 3 gives
        ' panel13.
        ctl.Name = NodeControl.Name & CurrentRow.Index
        ' Kept hidden until drawCollapseButton positions it during the next paint.
        ctl.Visible = False
        Rows(CurrentRow.Index).Cells(0).Tag = ctl

        Me.Controls.Add(ctl)

        ' The row grows by the template's height, e.g. 22 + 150 = 172 for a 150-pixel node
        ' control, leaving room under the button band.
        Rows(CurrentRow.Index).Height = Rows(CurrentRow.Index).Height + NodeControl.Height

        RaiseEvent RowExpanded()
    End Sub

    Public Overridable Sub HideNodeControl()
        ' Collapsing sets the height to 22 rather than subtracting the node height.
        Rows(CurrentRow.Index).Height = 22

        ' Only the first copy with the matching name is removed, and the loop stops right after
        ' the collection changes. RowCollapsed is raised only when a copy is found, before the
        ' copy is disposed.
        For Each ctl As Control In Me.Controls
            If ctl.Name = NodeControl.Name & CurrentRow.Index Then
                Me.Controls.Remove(ctl)

                RaiseEvent RowCollapsed()
                ctl.Dispose()

                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Depth-first walk that appends every control under the container, each parent before its
    ''' children, to the list passed in and returns that same list. A missing container shows a
    ''' critical message box and returns the list unchanged.
    ''' </summary>
    Private Function CollectControls(ByVal controlContainer As Control, ByVal controlList As List(Of Control)) As List(Of Control)
        If controlContainer Is Nothing Then
            MsgBox("Control not found." & vbCrLf & "Tempatkan node control dan parent control pada container yang sama.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            Return controlList
        End If

        For Each ctl As Control In controlContainer.Controls
            controlList.Add(ctl)
            If ctl.HasChildren Then
                CollectControls(ctl, controlList)
            End If
        Next
        Return controlList
    End Function

    Private Function cloneControl(ByVal ctrl As Control) As Control
        ' Creates a new instance of the template's container type, using the SplitContainer when
        ' the container is a SplitterPanel; Activator.CreateInstance needs a public parameterless
        ' constructor.
        Dim ctrlParentType As Type = ctrl.Parent.GetType
        Dim parentRootType As Type

        Dim ctrlParent As Control
        If ctrlParentType IsNot GetType(SplitterPanel) Then

            ctrlParent = CType(Activator.CreateInstance(ctrlParentType), Control)
        Else
            ctrlParentType = ctrl.Parent.Parent.GetType
            ctrlParent = CType(Activator.CreateInstance(ctrlParentType), Control)
        End If

        Dim parentRoot As Control
        ' Only a container of exactly type Form is searched directly; otherwise a fresh instance
        ' of the form hosting this grid is created and searched.
        If ctrlParent.GetType Is GetType(Form) Then
            parentRoot = ctrlParent
        Else
            parentRootType = Me.Parent.FindForm().GetType
            parentRoot = CType(Activator.CreateInstance(parentRootType), Control)
        End If

        Dim controlList As New List(Of Control)

        CollectControls(parentRoot, controlList)

        ' The first control whose Name equals the template's is returned. A plain DataGridView or
        ' CPDataGridView copy gets the template's DataSource; other types are returned as the new
        ' form built them.
        For i As Integer = 0 To controlList.Count - 1
            If controlList(i).Name = ctrl.Name Then
                If controlList(i).GetType Is GetType(System.Windows.Forms.DataGridView) Then
                    Dim ctlDGV As DataGridView = CType(ctrl, DataGridView)
                    Dim ctl2DGV As DataGridView = CType(controlList(i), DataGridView)
                    ctl2DGV.DataSource = ctlDGV.DataSource
                    Return ctl2DGV
                ElseIf controlList(i).GetType Is GetType(CPDataGridView) Then
                    Dim ctlDGV As CPDataGridView = CType(ctrl, CPDataGridView)
                    Dim ctl2DGV As CPDataGridView = CType(controlList(i), CPDataGridView)
                    ctl2DGV.DataSource = ctlDGV.DataSource
                    Return ctl2DGV
                End If
                Return controlList(i)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Order: check Expandable and NodeControl, set the Tag, raise RowExpanding, then call
    ''' AddNodeControl. Selection is cleared and the grid repainted even when the row was already
    ''' expanded.
    ''' </summary>
    Public Overridable Sub ExpandRow()
        If Expandable = False Then Exit Sub

        If NodeControl Is Nothing Then
            MsgBox("Node control is nothing.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        Else

            If CurrentRow.Tag = "" Or CurrentRow.Tag = "collapsed" Then
                CurrentRow.Tag = "expanded"

                RaiseEvent RowExpanding()

                AddNodeControl()
            End If

            ClearSelection()
            Me.Refresh()

        End If

    End Sub

    ''' <summary>
    ''' Mirrors ExpandRow: the Tag becomes "collapsed", RowCollapsing is raised, then
    ''' HideNodeControl raises RowCollapsed.
    ''' </summary>
    Public Overridable Sub CollapseRow()
        If Expandable = False Then Exit Sub

        If NodeControl Is Nothing Then
            MsgBox("Node control is nothing.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        Else
            If CurrentRow.Tag = "expanded" Then
                CurrentRow.Tag = "collapsed"

                RaiseEvent RowCollapsing()

                HideNodeControl()
            End If

            ClearSelection()
            Me.Refresh()

        End If


    End Sub

    Public Overridable Sub ClearNodeControls()
        ' The collection is copied to an array so that removal does not alter the sequence being
        ' walked; every child control is removed, not only node copies.
        For Each ctl As Control In Me.Controls.Cast(Of Control).ToArray()
            Me.Controls.Remove(ctl)
        Next

        Me.Refresh()
    End Sub

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()

        ' Node copies are tied to row indexes by name, so they are cleared whenever rows may be
        ' rebuilt or reordered: on creation, after sorting and when the data source changes.
        ClearNodeControls()
    End Sub

    Protected Overrides Sub OnSorted(ByVal e As System.EventArgs)
        MyBase.OnSorted(e)

        ClearNodeControls()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)

        ' Resizes and header or row height changes repaint so that buttons and node copies follow
        ' the new layout.
        Me.Refresh()
    End Sub

    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)

        Me.Refresh()
    End Sub

    Protected Overrides Sub OnRowHeadersWidthChanged(ByVal e As System.EventArgs)
        MyBase.OnRowHeadersWidthChanged(e)

        Me.Refresh()
    End Sub

    Protected Overrides Sub OnRowHeightChanged(ByVal e As System.Windows.Forms.DataGridViewRowEventArgs)
        MyBase.OnRowHeightChanged(e)

        Me.Refresh()
    End Sub

    Protected Overrides Sub OnRowsAdded(ByVal e As System.Windows.Forms.DataGridViewRowsAddedEventArgs)
        MyBase.OnRowsAdded(e)
    End Sub

    Protected Overrides Sub OnRowsRemoved(ByVal e As System.Windows.Forms.DataGridViewRowsRemovedEventArgs)
        MyBase.OnRowsRemoved(e)

    End Sub

    Protected Overrides Sub OnDataSourceChanged(ByVal e As System.EventArgs)
        MyBase.OnDataSourceChanged(e)

        ClearNodeControls()
    End Sub
End Class
