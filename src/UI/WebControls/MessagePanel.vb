' Builds a fixed-size bordered box that shows a message under a title strip, with a column of
' coloured bars to its left and colours taken from the parent control's styles. Everything is
' built in the constructor, so the colours are read from the parent once, at creation.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace UI.WebControls
<ToolboxItem(False)> _
Public Class MessagePanel
    'inherited to overcome dreaded "FILE ALREADY COMPILED as ASCX" error
    Inherits Panel

    ''' <summary>
    ''' MessageText goes into a LiteralControl and renders as given, so callers can pass HTML.
    ''' </summary>
    Friend Sub New(ByVal parentControl As MembershipManager, ByVal MessageText As String)

        Me.BorderColor = parentControl.BorderColor
        Me.BorderStyle = BorderStyle.Solid
        Me.BorderWidth = New Unit(1)
        Me.Height = New Unit(300)
        Me.Width = New Unit(100, UnitType.Percentage)
        Me.BackColor = parentControl.CurrentUserPanelStyle.BackColor
        Me.ForeColor = parentControl.CurrentUserPanelStyle.ForeColor

        Dim tbl As New Table
        Dim row As New TableRow
        Dim cell As New TableCell

        tbl.CellPadding = 0
        tbl.CellSpacing = 0
        tbl.Width = New Unit(100, UnitType.Percentage)

        row.BackColor = parentControl.TitleBarStyle.BackColor
        row.ForeColor = parentControl.TitleBarStyle.ForeColor
        ' The title cell spans both columns of the row below: the 80-pixel decor column and the
        ' message column.
        cell.ColumnSpan = 2
        row.Controls.Add(cell)
        cell.Style.Add(HtmlTextWriterStyle.Padding, "3px")
        cell.Controls.Add(New LiteralControl("Membership Manager Control"))
        tbl.Controls.Add(row)

        row = New TableRow
        cell = New TableCell
        cell.VerticalAlign = VerticalAlign.Top
        cell.Width = New Unit(80)
        cell.Controls.Add(New LiteralControl(getDecor()))
        row.Controls.Add(cell)

        cell = New TableCell
        cell.Controls.Add(New LiteralControl(MessageText))
        row.Controls.Add(cell)

        tbl.Controls.Add(row)

        Me.Controls.Add(tbl)

    End Sub

    Private Function getDecor() As String
        Dim s As New System.Text.StringBuilder

        ' Eight floated bars sit side by side. Their widths, 2+4+2+6+2+8+2+5, add up to 31 pixels,
        ' which fits the 80-pixel cell, and the tallest transparent spacers are 250 pixels inside
        ' the 300-pixel panel.
        s.AppendLine(getDecorHelper(Color.Transparent, 250, 2))
        s.AppendLine(getDecorHelper(Color.LightSteelBlue, 170, 4))
        s.AppendLine(getDecorHelper(Color.Transparent, 250, 2))
        s.AppendLine(getDecorHelper(Color.SteelBlue, 100, 6))
        s.AppendLine(getDecorHelper(Color.Transparent, 250, 2))
        s.AppendLine(getDecorHelper(Color.LightSteelBlue, 160, 8))
        s.AppendLine(getDecorHelper(Color.Transparent, 250, 2))
        s.AppendLine(getDecorHelper(Color.LightSteelBlue, 80, 5))
        Return s.ToString

    End Function

    Private Function getDecorHelper(ByVal decorColor As Color, ByVal decorHeight As Integer, ByVal decorWidth As Integer) As String
        ' ColorTranslator turns the Color into an HTML color string for the inline style; the
        ' empty div shows only its background.
        Dim html As String = System.Drawing.ColorTranslator.ToHtml(decorColor)
        Return String.Format("<div style=""background-color:{0};height:{1}px;width:{2}px;float:left;""></div>", _
                             html, _
                             decorHeight.ToString, _
                             decorWidth.ToString)

    End Function
End Class
End Namespace
