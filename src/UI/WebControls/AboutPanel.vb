' Builds a read-only panel that reports the assembly version and the default membership provider's
' settings, followed by notes on which other panels those settings let work. The constructor
' builds the whole table once, so the values show the provider as configured when the panel is
' created. getContentTable lays out the rows through three row helpers, each of which adds one
' TableRow to the same table, and GetSummaryInfo supplies the text of the notes row.
Imports System.ComponentModel
Imports System.Text
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace UI.WebControls

<ToolboxItem(False)> _
Partial Public Class AboutPanel
    Inherits PanelBase

    ''' <summary>
    ''' All content is built here, so Membership.Provider must already be configured when the parent
    ''' creates this panel.
    ''' </summary>
    Friend Sub New(ByVal parentControl As MembershipManager)
        MyBase.New(parentControl)
        TitleText = "About Membership Manager"
        ContentContainer.Controls.Add(getContentTable())
    End Sub

    Private Function GetSummaryInfo() As String
        Dim s As New System.Text.StringBuilder

        If (Membership.Provider.PasswordFormat = MembershipPasswordFormat.Hashed) Then
            s.AppendLine("Password Format is Hashed. Provider will disallow PasswordRetrieval")
        End If
        ' The reset note is only added inside the retrieval check, so if retrieval is enabled, a
        ' disabled reset produces no note.
        If Membership.Provider.EnablePasswordRetrieval = False Then
            s.AppendLine("Since EnablePasswordRetrieval is disabled, the ChangePassword and Change Q & A panels will not function.")
            If Membership.Provider.EnablePasswordReset = False Then
                s.AppendLine("Also, EnablePasswordReset is disabled. ResetPassword panel will not function.")
            End If
        End If
        If Membership.Provider.RequiresQuestionAndAnswer = True Then
            s.AppendLine("Provider configured to require Question and Answer. Passwords may not be changed or reset unless they are in clear format.")
        End If
        ' The fallback note is chosen only when none of the three provider checks added text. The
        ' machine key check runs after it, so the fallback and the machine key note can appear
        ' together.
        If s.Length = 0 Then
            s.AppendLine("You should be able to change unhashed passwords, change Q & A and reset passwords")

        End If

        If Not EldaFen.Web.Security.SqlMembershipProvider.HaveMachineKey() Then
            s.AppendLine("Encrypted passwords are not supported since a MachineKey Section has not been specified in web.config.")
        End If

        ' AppendLine ends each note with Environment.NewLine. Where that is vbCrLf, every note
        ' ends in two HTML breaks, e.g. two notes become "A<br/><br/>B<br/><br/>". The result goes
        ' into a LiteralControl, so the tags render as markup.
        s.Replace(vbCrLf, "<br/><br/>")
        Return s.ToString
    End Function

    ''' <summary>
    ''' The assembly version, the default provider's settings and the notes about them.
    ''' </summary>
    Private Function getContentTable() As Table
        Dim tbl As New Table
        Dim provider As MembershipProvider = Membership.Provider

        AddHeading("Version", tbl)
        ' Reads the version of the assembly that defines MembershipManager, shown as
        ' Major.Minor.Build.Revision after the product text.
        AddVersionInfo(String.Format("Membership Manager {0}", GetType(MembershipManager).Assembly.GetName().Version), tbl)

        AddHeading("Membership Provider", tbl)
        AddProviderInfo("Name", provider.Name, tbl)
        AddProviderInfo("Application Name", provider.ApplicationName, tbl)
        ' Enum and Boolean settings are shown through ToString, so the page shows values such as
        ' Hashed or False.
        AddProviderInfo("Password Format", provider.PasswordFormat.ToString, tbl)
        AddProviderInfo("Enable Password Retrieval", provider.EnablePasswordRetrieval.ToString, tbl)
        AddProviderInfo("Enable Password Reset", provider.EnablePasswordReset.ToString, tbl)
        AddProviderInfo("Requires Question And Answer", provider.RequiresQuestionAndAnswer.ToString, tbl)
        AddProviderInfo("Requires Unique Email", provider.RequiresUniqueEmail.ToString, tbl)
        AddProviderInfo("Max Invalid Password Attempts", provider.MaxInvalidPasswordAttempts.ToString, tbl)
        AddProviderInfo("Password Attempt Window", provider.PasswordAttemptWindow.ToString, tbl)

        AddHeading("Notes", tbl)
        AddVersionInfo(GetSummaryInfo(), tbl)

        ' The back link gets its own two-column row so it sits below the notes at full width.
        Dim row As New TableRow
        Dim cell As New TableCell
        cell.ColumnSpan = 2
        cell.Controls.Add(GetBackLinkButton("AboutBackLinkButton"))
        row.Controls.Add(cell)
        tbl.Controls.Add(row)
        Return tbl
    End Function

    ''' <summary>
    ''' Adds any full-width, indented text row, and the notes use it too. The text is rendered as
    ''' given, which lets the notes' &lt;br/&gt; tags work.
    ''' </summary>
    Private Sub AddVersionInfo(ByVal text As String, ByVal tbl As System.Web.UI.WebControls.Table)
        Dim row As New TableRow
        Dim cell As TableCell

        cell = New TableCell
        cell.ColumnSpan = 2
        cell.Style.Add(HtmlTextWriterStyle.PaddingLeft, "10px")
        cell.Controls.Add(New LiteralControl(text))
        row.Controls.Add(cell)

        tbl.Controls.Add(row)

    End Sub

    ''' <summary>
    ''' Adds a two-cell prompt and value row; headings and text rows span both columns to line up
    ''' with it.
    ''' </summary>
    Private Sub AddProviderInfo(ByVal prompt As String, _
                                  ByVal text As String, _
                                  ByVal tbl As Table)
        Dim row As New TableRow
        Dim cell As TableCell

        cell = New TableCell
        cell.Controls.Add(New LiteralControl(prompt))
        row.Controls.Add(cell)

        cell = New TableCell
        cell.Controls.Add(New LiteralControl(text))
        row.Controls.Add(cell)

        tbl.Controls.Add(row)
    End Sub

    ''' <summary>
    ''' A bold, bottom-aligned, 40-pixel row, so each section title sits just above its rows with
    ''' space above it.
    ''' </summary>
    Private Sub AddHeading(ByVal text As String, _
                           ByVal tbl As Table)
        Dim row As New TableRow
        Dim cell As TableCell

        cell = New TableCell
        cell.ColumnSpan = 2
        cell.VerticalAlign = VerticalAlign.Bottom
        cell.Height = New Unit(40)
        cell.Font.Bold = True

        cell.Controls.Add(New LiteralControl(text))
        row.Controls.Add(cell)

        tbl.Controls.Add(row)
    End Sub

End Class

End Namespace
