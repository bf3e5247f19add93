' Provides the shared frame for the full-size panels. It is a bordered box with a title row that
' also holds an optional toolbar and an error strip, and a body row with a decorative bar column
' and a content cell. Subclasses call the constructor, then fill ContentContainer and ToolbarPanel
' and set TitleText. The panel starts hidden, and only ShowPanel makes it visible. The toolbar and
' error strip also start hidden until a subclass or SetErrorMessage turns them on.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace UI.WebControls
<ToolboxItem(False)> _
Public Class PanelBase
    'inherited to overcome dreaded "FILE ALREADY COMPILED as ASCX" error
    Inherits Panel

    ''' <summary>
    ''' The owning control; subclasses read its texts and wire their back links to it.
    ''' </summary>
    Protected m_membershipManager As MembershipManager
    Private _contentContainer As TableCell
    Private _titleLabel As New Label

    Private _errorMessagePanel As New Panel
    Private _errorMessageLabel As New Label

    Private _toolbarPanel As New Panel

    Friend Sub New(ByVal parentControl As MembershipManager)
        m_membershipManager = parentControl
        ' The border takes the title bar's background colour, so the frame matches the title row.
        Me.BorderColor = parentControl.TitleBarStyle.BackColor
        Me.BorderStyle = BorderStyle.Solid
        Me.BorderWidth = New Unit(1)
        Me.Style.Add(HtmlTextWriterStyle.Height, "auto")
        Me.Style.Add(HtmlTextWriterStyle.Width, "auto")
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
        cell.ColumnSpan = 2
        row.Controls.Add(cell)

        Dim barPanel As New Panel()
        barPanel.Attributes.CssStyle.Add(HtmlTextWriterStyle.Margin, "3px 0 3px 3px")
        barPanel.Controls.Add(_titleLabel)

        cell.Controls.Add(barPanel)


        _toolbarPanel.Visible = False
        ' MergeStyle copies the parent's toolbar style only into settings this panel has not set
        ' itself.
        _toolbarPanel.MergeStyle(parentControl.ToolBarStyle)
        _toolbarPanel.Attributes.CssStyle.Add(HtmlTextWriterStyle.Padding, "3px 0 3px 3px")

        cell.Controls.Add(_toolbarPanel)

        _errorMessagePanel.Controls.Add(_errorMessageLabel)

        _errorMessagePanel.MergeStyle(parentControl.ErrorPanelStyle)
        _errorMessagePanel.Attributes.CssStyle.Add(HtmlTextWriterStyle.Padding, "3px 0 3px 3px")

        _errorMessagePanel.Visible = False
        cell.Controls.Add(_errorMessagePanel)

        tbl.Controls.Add(row)

        row = New TableRow
        row.VerticalAlign = VerticalAlign.Top
        cell = New TableCell
        cell.Width = New Unit(80)
        cell.Controls.Add(New LiteralControl(getDecor()))
        row.Controls.Add(cell)

        _contentContainer = New TableCell
        row.Controls.Add(_contentContainer)

        tbl.Controls.Add(row)

        Me.Controls.Add(tbl)

        ' Constructed hidden; ShowPanel is the only member here that shows it.
        Me.Visible = False
    End Sub

    Protected WriteOnly Property TitleText() As String
        Set(ByVal value As String)
            _titleLabel.Text = value
        End Set
    End Property

    Protected ReadOnly Property ContentContainer() As Control
        Get
            Return _contentContainer
        End Get
    End Property

    Protected ReadOnly Property ToolbarPanel() As Panel
        Get
            Return _toolbarPanel
        End Get
    End Property

    ''' <summary>
    ''' Nothing or an empty string hides the strip; any other text shows it inside the title row.
    ''' </summary>
    Protected Sub SetErrorMessage(ByVal message As String)
        _errorMessageLabel.Text = message
        _errorMessagePanel.Visible = Not String.IsNullOrEmpty(message)
    End Sub

    ''' <summary>
    ''' A link back to the member views, which stay hidden while a panel shows.
    ''' </summary>
    Protected Function GetBackLinkButton(ByVal ID As String) As LinkButton
        Dim backLink As LinkButton = TemplateBase.GetLinkButton(ID, "Back to Members", False)
        ' The click goes straight to the parent's setViewSummary, so no panel needs a handler of
        ' its own.
        AddHandler backLink.Click, AddressOf m_membershipManager.setViewSummary
        Return backLink
    End Function

    ''' <summary>
    ''' Only sets Visible; subclasses may override it to add steps before showing.
    ''' </summary>
    Friend Overridable Sub ShowPanel()
        Me.Visible = True
    End Sub

    Private Function getDecor() As String
        Dim s As New System.Text.StringBuilder

        ' These are the same bars as in the message box but taller. The widths still add up to 31
        ' pixels in the 80-pixel cell, and the 450-pixel transparent spacers make the bar column
        ' that tall.
        s.AppendLine(getDecorHelper(Color.Transparent, 450, 2))
        s.AppendLine(getDecorHelper(Color.LightSteelBlue, 200, 4))
        s.AppendLine(getDecorHelper(Color.Transparent, 450, 2))
        s.AppendLine(getDecorHelper(Color.SteelBlue, 140, 6))
        s.AppendLine(getDecorHelper(Color.Transparent, 450, 2))
        s.AppendLine(getDecorHelper(Color.LightSteelBlue, 300, 8))
        s.AppendLine(getDecorHelper(Color.Transparent, 450, 2))
        s.AppendLine(getDecorHelper(Color.LightSteelBlue, 100, 5))
        Return s.ToString

    End Function

    Private Function getDecorHelper(ByVal decorColor As Color, ByVal decorHeight As Integer, ByVal decorWidth As Integer) As String
        Dim html As String = System.Drawing.ColorTranslator.ToHtml(decorColor)
        Return String.Format("<div style=""background-color:{0};height:{1}px;width:{2}px;float:left;""></div>", _
                             html, _
                             decorHeight.ToString, _
                             decorWidth.ToString)

    End Function
End Class
End Namespace
