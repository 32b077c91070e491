''' <summary>
''' Label that draws a horizontal rule in its ForeColor: after the text, near the bottom of the
''' measured text, or along the bottom edge when the text is empty. Changes to size, text, colours,
''' font or LineWidth each repaint it.
''' </summary>
Public Class CPLabel
    Inherits Label

    Private g As Graphics
    Private stringSize As SizeF
    Private _LineWidth As Single = 1

    ''' <summary>
    ''' Raised only by the LineWidth setter and handled by onLineWidthChanged to repaint.
    ''' </summary>
    Private Event LineWidthChanged()

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

        g = e.Graphics

        stringSize = g.MeasureString(Text, Font)


        ' The pen width comes from LineWidth, and the pen is disposed after each paint.
        Using linePen As New Pen(Me.ForeColor, LineWidth)
            If Text <> "" Then
                ' The line starts at the measured text width, one pixel above the measured text
                ' height, and ends at Location.X + Width.
                e.Graphics.DrawLine(linePen, stringSize.Width, stringSize.Height - 1, Me.Location.X + Me.Width, stringSize.Height - 1)
            Else
                e.Graphics.DrawLine(linePen, 0, Me.Height - 1, Me.Location.X + Me.Width, Me.Height - 1)
            End If
        End Using
    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)

        Me.Refresh()
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        MyBase.OnTextChanged(e)

        Me.Refresh()
    End Sub

    Protected Overrides Sub OnForeColorChanged(ByVal e As System.EventArgs)
        MyBase.OnForeColorChanged(e)

        Me.Refresh()
    End Sub

    Protected Overrides Sub OnBackColorChanged(ByVal e As System.EventArgs)
        MyBase.OnBackColorChanged(e)

        Me.Refresh()
    End Sub

    Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
        MyBase.OnFontChanged(e)

        Me.Refresh()
    End Sub

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()

        ' AutoSize is turned off so the label keeps the width it is given for the rule.
        Me.AutoSize = False
    End Sub

    Protected Overridable Sub onLineWidthChanged() Handles Me.LineWidthChanged
        Me.Refresh()
    End Sub

    Public Property LineWidth() As Single
        Get
            Return _LineWidth
        End Get
        Set(ByVal value As Single)
            _LineWidth = value
            RaiseEvent LineWidthChanged()
        End Set
    End Property
End Class
