' Renders an ASP.NET composite control for administering membership users. It has a header, an
' optional user list, a panel for the selected member and one of ten swappable detail views, plus
' about, tools and roles panels. CreateChildControls builds this tree once, after license and role
' checks, filling the view container with page templates or built-in defaults chosen by
' GetTemplate. The active view is an integer kept in ViewState; the setView methods hide every
' panel, rebind the header and member panels, then let the view container show that view. The
' selected member comes from the grid, or from UserID when BindToUserID is set, and is cached
' until cleared.
Option Strict On
Option Explicit On


Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security.Permissions
Imports System.ComponentModel
Imports System.Web.UI.Adapters
Imports System.Collections.Generic
Imports System.Web.Security
Imports System.Drawing
Imports EldaFen.Web.Security
Imports System.ComponentModel.Design
Namespace UI.WebControls
''' <summary>
''' The license provider attribute is what LicenseManager.IsValid in the constructor consults to
''' find a run-time license. The designer attribute supplies the design-surface behaviour, and the
''' toolbox markup places the control on a page with a width of 560.
''' </summary>
<LicenseProvider(GetType(QDLicenseProvider)), _
DefaultProperty("Title"), _
Designer(GetType(MembershipManagerDesigner)), _
ToolboxData("<{0}:MembershipManager runat=server width=""560""></{0}:MembershipManager>")> _
Public Class MembershipManager
    Inherits CompositeControl
    Implements IProduct

    ''' <summary>
    ''' Control constants
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class constants
        ''' <summary>
        ''' Padding values are CSS shorthand in top, right, bottom, left order, so this gives 2px
        ''' above and below and 5px on each side.
        ''' </summary>
        Public Shared BarPanelPadding As String = "2px 5px 2px 5px"
        Public Shared ViewPanelPadding As String = "10px 10px 10px 10px"
        ''' <summary>
        ''' The 15px left value indents detail content from the left edge, while the 0px right side
        ''' lets it run to the edge of its container.
        ''' </summary>
        Public Shared SummaryPanelDetailPadding As String = "2px 0px 5px 15px"
        Public Shared HeaderPanelPadding As String = "2px 0px 5px 5px"
    End Class


    ''' <summary>
    ''' Display background color of highlighted row in User List
    ''' </summary>
    ''' <remarks></remarks>
    Private _rowHighlightColor As System.Drawing.Color

    ''' <summary>
    ''' Display a message in place of the control
    ''' </summary>
    ''' <param name="backgroundColor"></param>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Private Sub ShowDisabledControl(ByVal backgroundColor As String, ByVal message As String)
        ' Builds a fixed-height bordered box from three literal controls appended to Controls: an
        ' opening div, the message and a closing div. Literal controls write their text as given,
        ' so the message may carry markup. The box width is taken from the control's Width
        ' property, and the colour string goes straight into the inline style.
        Me.Controls.Add(New LiteralControl("<div style=""background-color:" & backgroundColor & "; border:solid 1px #000000; height:200px; width:" & _
            Me.Width.ToString & "px; text-align:center; vertical-align:middle; padding: 100px 10px 10px 10px;"">"))
        Me.Controls.Add(New LiteralControl(message))
        Me.Controls.Add(New LiteralControl("</div>"))
    End Sub
#Region "Templates"
    ''' <summary>
    ''' The Template displayed when no detail view has been selected selected user
    ''' </summary>
    ''' <remarks></remarks>
    <TemplateContainer(GetType(ViewContainer)), _
    TemplateInstance(TemplateInstance.Single), _
    Browsable(False), _
    PersistenceMode(PersistenceMode.InnerProperty), _
    Description("Default View"), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Content), _
    DefaultValue(GetType(ITemplate), Nothing)> _
    Public Property SummaryTemplate() As ITemplate
        Get
            ' Each template property only stores and returns its field. A Nothing value is what
            ' makes GetTemplate fall back to the built-in default for that view. TemplateContainer
            ' names the container type the page parser uses for data-binding expressions inside
            ' the template, and the Single instance setting exposes the controls declared in it
            ' directly to the page.
            Return _summaryTemplate
        End Get
        Set(ByVal Value As ITemplate)
            _summaryTemplate = Value
        End Set
    End Property
    ''' <summary>
    ''' Stays Nothing unless the page declares a nested SummaryTemplate element, as the
    ''' InnerProperty persistence mode expects.
    ''' </summary>
    Private _summaryTemplate As ITemplate = Nothing


    ''' <summary>
    ''' The template displayed when user changes email
    ''' </summary>
    ''' <remarks></remarks>
    <TemplateContainer(GetType(ViewContainer)), _
   TemplateInstance(TemplateInstance.Single), _
   Browsable(False), _
   PersistenceMode(PersistenceMode.InnerProperty), _
   Description("Change Email View"), _
   DefaultValue(GetType(ITemplate), Nothing)> _
   Public Property ChangeEmailTemplate() As ITemplate
        Get
            ' Read by GetTemplate(changeEmail, False); while it is Nothing, the change-email view
            ' is built from DefaultChangeEmailTemplate instead.
            Return _changeEmailTemplate
        End Get
        Set(ByVal Value As ITemplate)
            _changeEmailTemplate = Value
        End Set
    End Property
    Private _changeEmailTemplate As ITemplate = Nothing

    ''' <summary>
    ''' The template displayed when user changes password
    ''' </summary>
    ''' <remarks></remarks>
    <TemplateContainer(GetType(ViewContainer)), _
    TemplateInstance(TemplateInstance.Single), _
   Browsable(False), _
      PersistenceMode(PersistenceMode.InnerProperty), _
    Description("Change Pasword View"), _
    DefaultValue(GetType(ITemplate), Nothing)> _
    Public Property ChangePasswordTemplate() As ITemplate
        Get
            ' Read by GetTemplate(changePassword, False); while it is Nothing, the change-password
            ' view comes from DefaultChangePasswordTemplate.
            Return _changePasswordTemplate
        End Get
        Set(ByVal Value As ITemplate)
            _changePasswordTemplate = Value
        End Set
    End Property
    Private _changePasswordTemplate As ITemplate = Nothing

    ''' <summary>
    ''' The template displayed when user password is reset
    ''' </summary>
    ''' <remarks></remarks>
    <TemplateContainer(GetType(ViewContainer)), _
   TemplateInstance(TemplateInstance.Single), _
   Browsable(False), _
      PersistenceMode(PersistenceMode.InnerProperty), _
    Description("Reset Pasword View"), _
    DefaultValue(GetType(ITemplate), Nothing)> _
    Public Property ResetPasswordTemplate() As ITemplate
        Get
            ' Read by GetTemplate(resetPassword, False); a Nothing value selects
            ' DefaultResetPasswordTemplate.
            Return _resetPasswordTemplate
        End Get
        Set(ByVal Value As ITemplate)
            _resetPasswordTemplate = Value
        End Set
    End Property
    Private _resetPasswordTemplate As ITemplate = Nothing

    ''' <summary>
    ''' The template displayed when user changes question/answer
    ''' </summary>
    ''' <remarks></remarks>
    <TemplateContainer(GetType(ViewContainer)), _
    TemplateInstance(TemplateInstance.Single), _
   Browsable(False), _
        PersistenceMode(PersistenceMode.InnerProperty), _
    Description("Change QA View"), _
    DefaultValue(GetType(ITemplate), Nothing)> _
    Public Property ChangeQATemplate() As ITemplate
        Get
            ' Read by GetTemplate(changeQA, False); a Nothing value selects
            ' DefaultChangeQATemplate.
            Return _changeQATemplate
        End Get
        Set(ByVal Value As ITemplate)
            _changeQATemplate = Value
        End Set
    End Property
    Private _changeQATemplate As ITemplate = Nothing
    ''' <summary>
    ''' The template displayed when user changes user name
    ''' </summary>
    ''' <remarks></remarks>
    <TemplateContainer(GetType(ViewContainer)), _
   TemplateInstance(TemplateInstance.Single), _
   Browsable(False), _
    PersistenceMode(PersistenceMode.InnerProperty), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Content), _
  Description("Change Username"), _
    DefaultValue(GetType(ITemplate), Nothing)> _
    Public Property ChangeUserNameTemplate() As ITemplate
        Get
            ' Read by GetTemplate(changeUserName, False); a Nothing value selects
            ' DefaultChangeUserNameTemplate.
            Return _changeUserNameTemplate
        End Get
        Set(ByVal Value As ITemplate)
            _changeUserNameTemplate = Value
        End Set
    End Property
    Private _changeUserNameTemplate As ITemplate = Nothing

    ''' <summary>
    ''' The template displayed when user edits comments
    ''' </summary>
    ''' <remarks></remarks>
    <TemplateContainer(GetType(ViewContainer)), _
    TemplateInstance(TemplateInstance.Single), _
   Browsable(False), _
     PersistenceMode(PersistenceMode.InnerProperty), _
    Description("Edit Comments View"), _
    DefaultValue(GetType(ITemplate), Nothing)> _
    Public Property EditCommentsTemplate() As ITemplate
        Get
            ' Read by GetTemplate(editComments, False); a Nothing value selects
            ' DefaultEditCommentsTemplate.
            Return _editCommentsTemplate
        End Get
        Set(ByVal Value As ITemplate)
            _editCommentsTemplate = Value
        End Set
    End Property
    Private _editCommentsTemplate As ITemplate = Nothing

    ''' <summary>
    ''' The template displayed for the user list
    ''' </summary>
    ''' <remarks></remarks>
    <TemplateContainer(GetType(GridContainer)), _
    TemplateInstance(TemplateInstance.Single), _
    Browsable(False), _
         PersistenceMode(PersistenceMode.InnerProperty), _
    Description("User List"), _
    DefaultValue(GetType(ITemplate), Nothing)> _
    Public Property GridTemplate() As ITemplate
        Get
            ' Read directly in CreateChildControls rather than through GetTemplate. When it is
            ' Nothing, a DefaultGridTemplate fills the GridContainer. It is ignored when
            ' BindToUserID is True, because no grid cell is built in that mode.
            Return _gridTemplate
        End Get
        Set(ByVal Value As ITemplate)
            _gridTemplate = Value
        End Set
    End Property
    ''' <summary>
    ''' Its container type is GridContainer, unlike the view templates, which all use ViewContainer.
    ''' </summary>
    Private _gridTemplate As ITemplate = Nothing
    ''' <summary>
    ''' The template displayed when deleting a user
    ''' </summary>
    ''' <remarks></remarks>
    <TemplateContainer(GetType(ViewContainer)), _
  TemplateInstance(TemplateInstance.Single), _
  Browsable(False), _
            PersistenceMode(PersistenceMode.InnerProperty), _
    Description("Delete Membership User"), _
    DefaultValue(GetType(ITemplate), Nothing)> _
    Public Property DeleteMemberTemplate() As ITemplate
        Get
            ' Read by GetTemplate(deleteMember, False); a Nothing value selects
            ' DefaultDeleteMemberTemplate.
            Return _deleteMemberTemplate
        End Get
        Set(ByVal Value As ITemplate)
            _deleteMemberTemplate = Value
        End Set
    End Property
    Private _deleteMemberTemplate As ITemplate = Nothing

    ''' <summary>
    ''' The template displayed when creating a user
    ''' </summary>
    ''' <remarks></remarks>
    <TemplateContainer(GetType(ViewContainer)), _
    TemplateInstance(TemplateInstance.Single), _
      Browsable(False), _
             PersistenceMode(PersistenceMode.InnerProperty), _
    Description("Create Membership User"), _
    DefaultValue(GetType(ITemplate), Nothing)> _
    Public Property NewMemberTemplate() As ITemplate
        Get
            ' Read by GetTemplate(newMember, False); a Nothing value selects
            ' DefaultNewMemberTemplate.
            Return _newMemberTemplate
        End Get
        Set(ByVal Value As ITemplate)
            _newMemberTemplate = Value
        End Set
    End Property
    Private _newMemberTemplate As ITemplate = Nothing

    ''' <summary>
    ''' The template displayed when editing roles
    ''' </summary>
    ''' <remarks></remarks>
    <TemplateContainer(GetType(ViewContainer)), _
    TemplateInstance(TemplateInstance.Single), _
 Browsable(False), _
       PersistenceMode(PersistenceMode.InnerProperty), _
    Description("Edit Roles"), _
    DefaultValue(GetType(ITemplate), Nothing)> _
    Public Property EditRolesTemplate() As ITemplate
        Get
            ' Read by GetTemplate(editRoles, False); a Nothing value selects
            ' DefaultEditRolesTemplate.
            Return _editRolesTemplate
        End Get
        Set(ByVal Value As ITemplate)
            _editRolesTemplate = Value
        End Set
    End Property
    Private _editRolesTemplate As ITemplate = Nothing

#End Region

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' LicenseManager.IsValid fills the license field through its output argument. On failure
        ' the field is forced to Nothing. CreateChildControls checks for that outside design mode
        ' and replaces the whole interface with a purchase message.
        If Not LicenseManager.IsValid(GetType(MembershipManager), Me, Me.license) Then
            Me.license = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Run-time license of the control
    ''' </summary>
    ''' <remarks></remarks>
    Friend license As License

    ''' <summary>
    ''' Array of product codes for this control
    ''' </summary>
    ''' <remarks></remarks>
    Private _productCodes As String() = New String() {"MMWL", "MMSL"}
    ''' <summary>
    ''' Exposes the two product codes through IProduct. The getter returns the field's own array
    ''' instance.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property ProductCodes() As String() Implements IProduct.ProductCodes
        Get
            Return _productCodes
        End Get
    End Property

    ''' <summary>
    ''' Create the Membership Manager child controls.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub CreateChildControls()
        ' Any exception thrown while the tree is being built is caught at the end. Its message is
        ' then added as literal text after whatever controls were already in place when the throw
        ' happened.
        Try
            ' Clearing first lets the method run again without duplicating children, for example
            ' after ClearChildControls resets ChildControlsCreated and EnsureChildControls calls
            ' back in.
            Me.Controls.Clear()

            ' The license and role gates apply only at run time, so the designer always renders
            ' the full layout.
            If Not Me.DesignMode Then
                ' Exits before any panel is built, leaving the panel fields Nothing.
                ' SetErrorMessage and hideAllPanels check for that before they touch them.
                If IsNothing(license) Then
                    Me.Controls.Add(New MessagePanel(Me, String.Format("The Membership Manager Control requires a run-time license which is missing or expired. Please contact <a href=""{0}"" target=""_blank"">Contoso Controls Ltd.</a> to purchase a license.", qdWeb.PurchaseURL)))
                    Exit Sub
                End If
                ' An empty MembershipRole turns the role gate off. When the property has never
                ' been set it returns Administrator, so by default only members of that role see
                ' the control.
                If Not String.IsNullOrEmpty(Me.MembershipRole) Then
                    ' With a role configured but the role manager disabled, the control shows a
                    ' message and stops, instead of skipping the check.
                    If Roles.Enabled = False Then
                        Me.Controls.Add(New MessagePanel(Me, String.Format("This control is configured for viewing by members of the {0} role, but Roles have not be enabled for this web site.", MembershipRole)))
                        Exit Sub
                    Else
                        ' The single-argument IsUserInRole tests the user of the current request
                        ' against the configured role.
                        If Not Roles.IsUserInRole(MembershipRole) Then
                            Me.Controls.Add(New MessagePanel(Me, String.Format("This control may only be viewed by members of the {0} role", MembershipRole)))
                            Exit Sub

                        End If
                    End If
                End If
            End If


            ' The layout is a two-row table. Row one holds the header across both columns; row two
            ' holds the optional user-list cell and then the content cell.
            _contentTable = New Table
            Dim contentPanel As New Panel
            _headerPanel = New HeaderPanel(Me)
            _currentUserPanel = New CurrentUserPanel(Me)
            Dim c As TableCell
            ' The table takes the control's own background, border colour, width and style, so the
            ' outer appearance settings show on the rendered table.
            With _contentTable
                .CellSpacing = 0
                .CellPadding = 0
                .BackColor = MyBase.BackColor
                .BorderColor = MyBase.BorderColor
                .BorderWidth = MyBase.BorderWidth
                .BorderStyle = MyBase.BorderStyle
                .Style.Add(HtmlTextWriterStyle.Width, "100%")

            End With
            Dim r As New TableRow
            'Main Content Table
            c = New TableCell
            ' A column span of 2 stretches the header over the grid column and the content column.
            ' When BindToUserID leaves the grid cell out, the second row has a single cell under
            ' it.
            c.ColumnSpan = 2
            c.Controls.Add(_headerPanel)
            r.Cells.Add(c)
            _contentTable.Rows.Add(r)
            r = New TableRow

            ' In BindToUserID mode the grid cell is never created and _gridContainer stays
            ' Nothing. ReBind and getSelectedUserID both follow this split between grid mode and
            ' bound mode.
            If Not BindToUserID Then
                c = New TableCell
                ' The list column is fixed at 200, and the content cell created next takes the
                ' rest of the width.
                c.Width = 200
                c.VerticalAlign = VerticalAlign.Top
                c.Style.Add(HtmlTextWriterStyle.Padding, "10px 5px 10px 10px")
                ' A page-supplied GridTemplate takes priority; otherwise the built-in
                ' DefaultGridTemplate supplies the user list.
                Dim gt As ITemplate = _gridTemplate
                If gt Is Nothing Then
                    gt = New DefaultGridTemplate()
                End If
                _gridContainer = New GridContainer(Me)
                ' The template's controls are instantiated first, so they already sit inside the
                ' container when Initialize runs with the owner and the design-mode flag.
                gt.InstantiateIn(_gridContainer)
                _gridContainer.Initialize(Me, Me.DesignMode)
                c.Controls.Add(_gridContainer)
                r.Cells.Add(c)
            End If

            ' The content cell stretches to full width and stacks the current-user panel above the
            ' view container.
            c = New TableCell
            c.Style.Add(HtmlTextWriterStyle.Width, "100%")
            c.VerticalAlign = VerticalAlign.Top
            c.Style.Add(HtmlTextWriterStyle.Padding, "10px 10px 10px 5px")
            c.Controls.Add(_currentUserPanel)
            ' A new view container is created on every build. Later, setView tells it which of the
            ' instantiated views to show.
            ViewContainer = New ViewContainer(Me)
            c.Controls.Add(ViewContainer)
            ' At run time all ten views are instantiated into the same container, each through
            ' GetTemplate, which picks the page template or the default. In design mode none are
            ' instantiated, so the designer shows only the surrounding layout.
            If Not Me.DesignMode Then
                Me.GetTemplate( _
                 MembershipManager.TemplateViews.summaryView).InstantiateIn(ViewContainer)
                Me.GetTemplate(MembershipManager.TemplateViews.changeUserName).InstantiateIn(ViewContainer)
                Me.GetTemplate(MembershipManager.TemplateViews.changeEmail).InstantiateIn(ViewContainer)
                Me.GetTemplate(MembershipManager.TemplateViews.changePassword).InstantiateIn(ViewContainer)
                Me.GetTemplate(MembershipManager.TemplateViews.resetPassword).InstantiateIn(ViewContainer)
                Me.GetTemplate(MembershipManager.TemplateViews.changeQA).InstantiateIn(ViewContainer)
                Me.GetTemplate(MembershipManager.TemplateViews.editComments).InstantiateIn(ViewContainer)
                Me.GetTemplate(MembershipManager.TemplateViews.deleteMember).InstantiateIn(ViewContainer)
                Me.GetTemplate(MembershipManager.TemplateViews.newMember).InstantiateIn(ViewContainer)
                Me.GetTemplate(MembershipManager.TemplateViews.editRoles).InstantiateIn(ViewContainer)
                ' Bindings are initialized as the last step, after every view has been added to
                ' the container.
                ViewContainer.InitializeBindings()
            End If
            r.Cells.Add(c)
            _contentTable.Rows.Add(r)
            ' The content table is added to Controls before the side panels, so it renders first.
            Me.Controls.Add(_contentTable)
            ' The about, tools and roles panels are siblings of the table rather than part of it.
            ' hideAllPanels hides all four together so that one area can then be shown by itself.
            _aboutPanel = New AboutPanel(Me)
            Me.Controls.Add(_aboutPanel)
            _toolsPanel = New ToolsPanel(Me)
            Me.Controls.Add(_toolsPanel)

            _rolesPanel = New RolesPanel(Me)
            Me.Controls.Add(_rolesPanel)
            ' In the designer a sample error and a full setView pass give a representative
            ' preview. In this mode setView binds the grid instead of clearing the error.
            If Me.DesignMode Then
                SetErrorMessage("Sample Error Message")
                setView()
            End If
        Catch ex As Exception
            ' The error text is rendered as a literal control, and the partly built tree stays in
            ' place.
            Me.Controls.Add(New LiteralControl(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Assigned only in CreateChildControls when BindToUserID is False; it stays Nothing in bound
    ''' mode.
    ''' </summary>
    Private _gridContainer As GridContainer
    ''' <summary>
    ''' Holds one instantiated copy of every view template. Which one shows is decided through its
    ''' setView method.
    ''' </summary>
    Friend ViewContainer As ViewContainer
    ''' <summary>
    ''' Hidden by hideAllPanels and shown again by setView, so the main table and the side panels
    ''' take turns occupying the control.
    ''' </summary>
    Private _contentTable As Table
    Private _headerPanel As HeaderPanel
    Private _currentUserPanel As CurrentUserPanel
    ''' <summary>
    ''' The side panels start as Nothing so that hideAllPanels can run safely before
    ''' CreateChildControls has built them.
    ''' </summary>
    Private _aboutPanel As AboutPanel = Nothing
    Private _toolsPanel As ToolsPanel = Nothing
    Private _rolesPanel As RolesPanel = Nothing

    Private Function GetTemplate(ByVal view As TemplateViews) As ITemplate
        ' Tries the page template first and falls back to the default. For example, with no
        ' ChangeEmailTemplate declared, GetTemplate(changeEmail) returns a new
        ' DefaultChangeEmailTemplate tied to this control.
        Dim rtnView As ITemplate = GetTemplate(view, False)
        If IsNothing(rtnView) Then
            rtnView = GetTemplate(view, True)
        End If

        Return rtnView
    End Function

    ''' <summary>
    ''' Retieve the template for the current view, specifying whether to retrieve default 
    ''' </summary>
    ''' <param name="getDefaultTemplate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetTemplate(ByVal getDefaultTemplate As Boolean) As ITemplate
        ' Casts the stored CurrentView integer to the enum. An integer outside 0 to 9 matches no
        ' case in the overload below and yields Nothing.
        Return GetTemplate(CType(CurrentView, TemplateViews), getDefaultTemplate)
    End Function


    ''' <summary>
    ''' Specifically retrieve a particular template
    ''' </summary>
    ''' <param name="view"></param>
    ''' <param name="getDefaultTemplate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetTemplate(ByVal view As TemplateViews, ByVal getDefaultTemplate As Boolean) As ITemplate
        ' Each default template is constructed with this control as its owner, so every call for a
        ' default returns a new instance. Page templates are returned as stored, which may be
        ' Nothing.
        Select Case view
            Case TemplateViews.changeEmail
                If getDefaultTemplate Then
                    Return New DefaultChangeEmailTemplate(Me)
                Else
                    Return Me.ChangeEmailTemplate
                End If
            Case TemplateViews.changePassword
                If getDefaultTemplate Then
                    Return New DefaultChangePasswordTemplate(Me)
                Else
                    Return Me.ChangePasswordTemplate
                End If
            Case TemplateViews.changeQA
                If getDefaultTemplate Then
                    Return New DefaultChangeQATemplate(Me)
                Else
                    Return Me.ChangeQATemplate
                End If
            Case TemplateViews.changeUserName
                If getDefaultTemplate Then
                    Return New DefaultChangeUserNameTemplate(Me)
                Else
                    Return Me.ChangeUserNameTemplate
                End If
            Case TemplateViews.editComments
                If getDefaultTemplate Then
                    Return New DefaultEditCommentsTemplate(Me)
                Else
                    Return Me.EditCommentsTemplate
                End If
            Case TemplateViews.resetPassword
                If getDefaultTemplate Then
                    Return New DefaultResetPasswordTemplate(Me)
                Else
                    Return Me.ResetPasswordTemplate
                End If
            Case TemplateViews.summaryView
                If getDefaultTemplate Then
                    Return New DefaultSummaryTemplate(Me)
                Else
                    Return Me.SummaryTemplate
                End If
            Case TemplateViews.deleteMember
                If getDefaultTemplate Then
                    Return New DefaultDeleteMemberTemplate(Me)
                Else
                    Return Me.DeleteMemberTemplate
                End If
            Case TemplateViews.newMember
                If getDefaultTemplate Then
                    Return New DefaultNewMemberTemplate(Me)
                Else
                    Return Me.NewMemberTemplate
                End If
            Case TemplateViews.editRoles
                If getDefaultTemplate Then
                    Return New DefaultEditRolesTemplate(Me)
                Else
                    Return Me.EditRolesTemplate
                End If
        End Select
        ' Reached only for a value that is not one of the ten TemplateViews members.
        Return Nothing
    End Function

    ''' <summary>
    ''' Control the view each time the DataBind() method is invoked on the control or any children.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub DataBind()
        ' EnsureChildControls builds the tree if it is missing. Marking ChildControlsCreated
        ' afterwards stops a later EnsureChildControls in this request from building it again.
        Me.EnsureChildControls()
        Me.ChildControlsCreated = True
        ' With BindToUserID set, the control skips the usual recursive DataBind and switches to
        ' the summary view. That switch rebinds the header and current-user panels for the bound
        ' member.
        If (BindToUserID) Then
            setView(TemplateViews.summaryView)
        Else
            ' Grid mode runs the standard recursive DataBind over all children, including the grid
            ' and every instantiated view.
            MyBase.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Clear the ChildControls in preparation for collection
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ClearChildControls()
        ' Empties Controls and clears the flag, so the next EnsureChildControls runs
        ' CreateChildControls again from scratch.
        Me.Controls.Clear()
        Me.ChildControlsCreated = False
    End Sub

    ''' <summary>
    ''' Perform Initial data binding at page load
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' Initial binding happens only on the first request. On postbacks the children restore
        ' their own state, and the event handlers below drive any view changes.
        If Not Page.IsPostBack Then
            DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Restore the panel to the default state
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ReBind()
        ' Dropping both caches forces CurrentUser and CurrentUserEx to reload from the provider,
        ' so changes just written show up.
        _user = Nothing
        _userinfo = Nothing
        ' The user list exists only when BindToUserID is False; a bound member has none to rebind.
        If _gridContainer IsNot Nothing Then _gridContainer.DataBind()
        ' The view is reset before DataBind runs. In BindToUserID mode, DataBind then switches to
        ' the summary view again through setView.
        setView(TemplateViews.summaryView)
        DataBind()
    End Sub

    ''' <summary>
    ''' Set the view to the selected index
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub setView(ByVal selectedView As TemplateViews)
        ' The CurrentView setter stores the integer in ViewState and runs the parameterless
        ' setView. ViewChanged is raised only once the display has been updated, and it carries
        ' the requested view.
        CurrentView = selectedView
        setView()
        RaiseEvent ViewChanged(Me, _
            New MembershipManagerViewChangeEventArgs(selectedView))
    End Sub

    ''' <summary>
    ''' Raises the ViewOKSelected Event
    ''' </summary>
    ''' <param name="selectedView"></param>
    ''' <remarks></remarks>
    Friend Sub RaiseOKEvent(ByVal selectedView As TemplateViews)
        ' Leaves the view unchanged. It only tells page handlers which view's OK action ran,
        ' passing that view in the event arguments.
        RaiseEvent ViewOKSelected(Me, _
            New MembershipManagerViewChangeEventArgs(selectedView))
    End Sub
    ''' <summary>
    ''' Sets the current view and invokes corresponding member functions to display selected panels
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub setView()

        Try
            ' This method can run from the CurrentView setter before the normal build, so
            ' EnsureChildControls first makes sure the panels exist.
            Me.EnsureChildControls()
            ' At run time a view change clears any earlier error message. In the designer the grid
            ' is bound instead, so the preview includes the list.
            If Not Me.DesignMode Then
                Me.SetErrorMessage(String.Empty)
            Else
                _gridContainer.DataBind()
            End If
            ' The header and current-user panels are rebound on every view change, so they reflect
            ' the current member and view.
            _headerPanel.DataBind()
            _currentUserPanel.DataBind()
            ' Everything is hidden first and then only the content table is shown again. This
            ' restores the main layout when coming back from the about, tools or roles panel.
            hideAllPanels()
            _contentTable.Visible = True
            ' The view container decides which of its instantiated views becomes visible for the
            ' CurrentView value.
            Me.ViewContainer.setView(CType(Me.CurrentView, TemplateViews))
        Catch ex As Exception
            ' A failure while switching is shown in the header's error area instead of
            ' propagating. If the header was never built, the message is dropped.
            SetErrorMessage(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Hide all collapsible panels
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub hideAllPanels()
        ' Each reference is checked because this can run before CreateChildControls, or after it
        ' stopped early at a license or role gate.
        If Not IsNothing(_contentTable) Then
            _contentTable.Visible = False
        End If
        If Not IsNothing(_aboutPanel) Then
            _aboutPanel.Visible = False
        End If
        If Not IsNothing(_toolsPanel) Then
            _toolsPanel.Visible = False
        End If
        If Not IsNothing(_rolesPanel) Then
            _rolesPanel.Visible = False
        End If
    End Sub


    ''' <summary>
    ''' Set view to RolesPanel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub setViewRoles(ByVal sender As Object, ByVal e As EventArgs)
        hideAllPanels()
        ' Passing Nothing for e skips rebinding, so a caller can show the roles panel with its
        ' current content. Any non-Nothing argument forces a fresh DataBind first.
        If Not IsNothing(e) Then
            _rolesPanel.DataBind()
        End If
        ' ShowPanel runs after hideAllPanels, so the roles panel is the only area left visible.
        _rolesPanel.ShowPanel()
    End Sub
    ''' <summary>
    ''' Set view to AboutPanel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub setViewAbout(ByVal sender As Object, ByVal e As EventArgs)
        ' The about panel is only shown here; unlike the roles panel, it is never rebound.
        hideAllPanels()
        _aboutPanel.ShowPanel()
    End Sub
    ''' <summary>
    ''' Set view to ToolsPanel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub setViewTools(ByVal sender As Object, ByVal e As EventArgs)
        ' The tools panel is shown the same way, with no rebinding.
        hideAllPanels()
        _toolsPanel.ShowPanel()
    End Sub
    ''' <summary>
    ''' Raises the UserSelected event and returns to the summary view
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub SelectedUserChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' UserSelected carries the result of CurrentUser, which is the cached member if one is
        ' already loaded. Page handlers run before the switch to the summary view.
        RaiseEvent UserSelected(Me, _
            New MembershipManagerUserSelectedEventArgs(CurrentUser))
        ' The sender and event arguments pass through unchanged; setViewSummary does not use them.
        setViewSummary(sender, e)
    End Sub
    ''' <summary>
    ''' Set view to editing Summary Panel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub setViewSummary(ByVal sender As Object, ByVal e As EventArgs)
        ' The sender and e parameters match the event-handler signature, so this method and the
        ' setters below can be wired straight to control events. Only the fixed view value
        ' matters.
        setView(TemplateViews.summaryView)
    End Sub


    ''' <summary>
    ''' Set view to ChangeEmailPanel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub setViewChangeEmail(ByVal sender As Object, ByVal e As EventArgs)
        ' Each of these handlers maps to exactly one TemplateViews value and relies on setView for
        ' refreshing the panels and raising ViewChanged.
        setView(TemplateViews.changeEmail)
    End Sub
    ''' <summary>
    ''' Set view to ChangePasswordPanel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub setViewChangePassword(ByVal sender As Object, ByVal e As EventArgs)
        setView(TemplateViews.changePassword)
    End Sub
    ''' <summary>
    ''' Set view to ChangeQAPanel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub setViewChangeQA(ByVal sender As Object, ByVal e As EventArgs)
        setView(TemplateViews.changeQA)
    End Sub

    ''' <summary>
    ''' Set view to changeUsernamePanel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub setViewChangeUserName(ByVal sender As Object, ByVal e As EventArgs)
        setView(TemplateViews.changeUserName)
    End Sub
    ''' <summary>
    '''Set view to editCommentsPanel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub setViewEditComments(ByVal sender As Object, ByVal e As EventArgs)
        setView(TemplateViews.editComments)
    End Sub

    ''' <summary>
    '''Set view to resetPasswordPanel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub setViewResetPassword(ByVal sender As Object, ByVal e As EventArgs)
        setView(TemplateViews.resetPassword)
    End Sub

    ''' <summary>
    '''Set view to deleteMemberPanel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub setViewDeleteMember(ByVal sender As Object, ByVal e As EventArgs)
        setView(TemplateViews.deleteMember)
    End Sub
    ''' <summary>
    ''' Set view to editmRolesPanel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub setViewEditRoles(ByVal sender As Object, ByVal e As EventArgs)
        setView(TemplateViews.editRoles)
    End Sub

    ''' <summary>
    ''' Set view to newMemberPanel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub setViewNewMember(ByVal sender As Object, ByVal e As EventArgs)
        ' The new-member view uses the same path, so ViewChanged reports newMember even though no
        ' existing member is involved.
        setView(TemplateViews.newMember)
    End Sub

    ''' <summary>
    ''' Get the UserID of the currently selected record
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getSelectedUserID() As Guid
        Try
            ' In BindToUserID mode the UserID property set by the page is the selection; otherwise
            ' the grid reports its selected row.
            If Me.BindToUserID Then
                Return Me.UserID
            Else
                ' If the lookup throws, for example before the grid exists, the exception is
                ' discarded. The function then ends without a Return and yields the default Guid
                ' value.
                Return _gridContainer.getSelectedUserID()
            End If
        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Membership user being managed in the current View
    ''' </summary>
    ''' <remarks></remarks>
    Private _user As MembershipUser
    Public Function CurrentUser() As MembershipUser
        ' The member is loaded once and reused until ReBind or the UserID setter clears the cache.
        If _user Is Nothing Then
            ' In the designer a sample member with a new random Guid and current timestamps is
            ' built in memory, so the templates have data to display without a database.
            If Me.DesignMode Then

                _user = New MembershipUser("AspNetSqlMembershipProvider", _
                 "Sample User", _
                 Guid.NewGuid, _
                 "sample@sample.com", _
                 "Sample question", _
                 "sample comment", _
                 True, _
                 False, _
                 Now, _
                 Now, _
                 Now, _
                 Now, _
                 Now)


            Else


                ' The selection is resolved first, so bound mode and grid mode both feed the same
                ' lookup.
                Dim selectedUser As Guid = getSelectedUserID()
                ' Loaded through the shared GetUser of the imported SqlMembershipProvider class,
                ' with ProviderName passed as is; its empty default goes to the lookup unchanged.
                _user = EldaFen.Web.Security.SqlMembershipProvider.GetUser(selectedUser, Me.ProviderName)
            End If
        End If
        Return _user
    End Function

    ''' <summary>
    ''' Extended user information being managed in the current View
    ''' </summary>
    ''' <remarks></remarks>
    Private _userinfo As MembershipUserEx

    Public Function CurrentUserEx() As MembershipUserEx
        ' Cached in the same way as CurrentUser. ReBind and a new UserID clear _userinfo.
        If _userinfo Is Nothing Then
            If Me.DesignMode Then

                ' Design mode uses an in-memory MembershipUserEx built with a True argument
                ' instead of a provider lookup.
                _userinfo = New MembershipUserEx(True)

            Else

                Dim selectedUser As Guid = getSelectedUserID()
                ' Looked up the same way as CurrentUser, with the same selected ID and provider
                ' name.
                _userinfo = EldaFen.Web.Security.SqlMembershipProvider.GetMembershipUserEx(selectedUser, Me.ProviderName)
            End If
        End If
        Return _userinfo
    End Function

    Public Overloads Function FindControl(ByVal id As String, _
            ByVal recursive As Boolean) As Control
        ' Non-recursive calls keep the standard search within this control's naming container. The
        ' single-argument FindControl calls elsewhere in this class also use that standard
        ' version.
        If recursive Then
            Return RecurseFindControl(Me, id)
        Else
            Return MyBase.FindControl(id)
        End If
    End Function


    Private Function RecurseFindControl(ByVal parent As Control, ByVal id As String) As Control

        ' parent.FindControl searches the parent's naming container first. Only if that fails does
        ' the search go into each child in order, depth first, and return the first match.
        ' Controls behind further naming containers, such as those inside the templates, are
        ' reached this way.
        Dim ctlFound As Control = parent.FindControl(id)

        If Not IsNothing(ctlFound) Then
            Return ctlFound
        End If
        Dim sub_ctlFound As Control
        ' Every child is searched fully before the next sibling, so when two controls share an ID,
        ' the one found earliest in child order wins.
        For Each ctl As Control In parent.Controls
            sub_ctlFound = RecurseFindControl(ctl, id)

            If Not IsNothing(sub_ctlFound) Then
                Return sub_ctlFound
            End If
        Next
        ' Nothing means no control with that ID was found anywhere below parent.
        Return Nothing

    End Function
    ''' <summary>
    ''' Display error message
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Friend Sub SetErrorMessage(ByVal message As String)
        ' Does nothing when the header panel has not been built. Messages set before
        ' CreateChildControls, or after an early exit at a gate, are therefore not shown.
        If Not IsNothing(_headerPanel) Then
            _headerPanel.SetErrorMessage(message)
        End If
    End Sub


    ''' <summary>
    ''' Get the current selection in the Find mode drop list
    ''' </summary>
    ''' <remarks></remarks>
    <Browsable(False)> _
    Public ReadOnly Property FindMode() As Integer
        Get
            ' Uses the non-recursive FindControl, so the drop-down has to be reachable from this
            ' control's naming container. When it is not found, the first mode, index 0, is
            ' reported.
            Dim ddl As DropDownList = CType(Me.FindControl("FindMode"), DropDownList)
            If Not ddl Is Nothing Then
                Return ddl.SelectedIndex
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Get the PageSize DropDown object
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property PageSizeDropDown() As DropDownList
        Get
            ' Returns Nothing when no PageSize drop-down is found, so callers have to check the
            ' result.
            Dim ddl As DropDownList = CType(Me.FindControl("PageSize"), DropDownList)
            Return ddl
        End Get
    End Property
    Public ReadOnly Property FindModeDropDown() As DropDownList
        Get
            ' Same lookup as FindMode, but it returns the control itself, or Nothing.
            Dim ddl As DropDownList = CType(Me.FindControl("FindMode"), DropDownList)
            Return ddl
        End Get
    End Property
    ''' <summary>
    ''' Get the current selection in the PageSize List Box
    ''' </summary>
    ''' <remarks></remarks>
    Friend ReadOnly Property PageSize() As Integer
        Get
            ' Starts at 70 and keeps that unless the drop-down text is numeric and between 1 and
            ' 998. For example, 25 gives 25; 0, 1000 or abc give 70; and 12.6 is rounded by CInt
            ' to 13.
            Dim rtn As Integer = 70
            Dim ddl As DropDownList = CType(Me.FindControl("PageSize"), DropDownList)
            If Not ddl Is Nothing Then
                With ddl
                    If IsNumeric(.Text) AndAlso CInt(.Text) > 0 AndAlso CInt(.Text) < 999 Then
                        rtn = CInt(.Text)
                    End If
                End With
            End If
            Return rtn
        End Get
    End Property
    ''' <summary>
    ''' Remove all formatting from the control
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub RemoveFormatting()
        ' The title bar style is reset in place, while the other seven are replaced with new Style
        ' objects. Each property getter starts tracking on its new object the next time it is read
        ' while the control is tracking.
        _titleBarStyle.Reset()

        _toolBarStyle = New Style
        _errorPanelStyle = New Style
        _viewPanelStyle = New Style
        _viewPanelTitleStyle = New Style
        _viewPanelHeadingStyle = New Style
        _currentUserPanelStyle = New Style
        _userListPanelStyle = New Style

        ' Clearing the base appearance also clears what CreateChildControls copies onto the
        ' content table the next time the tree is built.
        Me.BackColor = Nothing
        Me.BorderColor = Nothing
        Me.BorderStyle = BorderStyle.NotSet

        Me.BorderWidth = Nothing
        Me.Font.Names = Nothing
        Me.Font.Size = Nothing

        ' Assigning Nothing stores Color.Empty in ViewState, so the getter returns that rather
        ' than its Transparent default.
        RowHighlightColor = Nothing
        SaveViewState()
    End Sub


    Protected Overrides Sub LoadViewState(ByVal savedState As Object)

        ' The saved state is an array: index 0 holds the base ViewState and indexes 1 to 8 hold
        ' the eight styles in a fixed order. This order has to match SaveViewState, or styles
        ' would load into the wrong objects.
        Dim state() As Object = Nothing
        If Not savedState Is Nothing Then
            state = CType(savedState, Object())
            ' The base state is restored before the styles, mirroring slot 0 in SaveViewState.
            MyBase.LoadViewState(state(0))
            CType(_titleBarStyle, IStateManager).LoadViewState(state(1))
            CType(_toolBarStyle, IStateManager).LoadViewState(state(2))
            CType(_errorPanelStyle, IStateManager).LoadViewState(state(3))
            CType(_viewPanelStyle, IStateManager).LoadViewState(state(4))
            CType(_viewPanelTitleStyle, IStateManager).LoadViewState(state(5))
            CType(_viewPanelHeadingStyle, IStateManager).LoadViewState(state(6))
            CType(_currentUserPanelStyle, IStateManager).LoadViewState(state(7))
            CType(_userListPanelStyle, IStateManager).LoadViewState(state(8))

        End If
    End Sub

    Protected Overrides Function SaveViewState() As Object

        ' Dim state(9) gives ten slots, numbered 0 to 9. Slots 0 to 8 are filled here in the order
        ' LoadViewState reads them back: base, title bar, toolbar, error panel, view panel, view
        ' title, view heading, current user, user list.
        Dim state(9) As Object
        state(0) = MyBase.SaveViewState
        state(1) = CType(_titleBarStyle, IStateManager).SaveViewState
        state(2) = CType(_toolBarStyle, IStateManager).SaveViewState
        state(3) = CType(_errorPanelStyle, IStateManager).SaveViewState
        state(4) = CType(_viewPanelStyle, IStateManager).SaveViewState
        state(5) = CType(_viewPanelTitleStyle, IStateManager).SaveViewState
        state(6) = CType(_viewPanelHeadingStyle, IStateManager).SaveViewState
        state(7) = CType(_currentUserPanelStyle, IStateManager).SaveViewState
        state(8) = CType(_userListPanelStyle, IStateManager).SaveViewState

        Return state

    End Function


    Protected Overrides Sub TrackViewState()
        ' Tracking starts on each style before the base control, so style changes made from this
        ' point are recorded and saved. Each style is checked for Nothing before use.
        If _titleBarStyle IsNot Nothing Then
            CType(_titleBarStyle, IStateManager).TrackViewState()
        End If
        If _toolBarStyle IsNot Nothing Then
            CType(_toolBarStyle, IStateManager).TrackViewState()
        End If
        If _errorPanelStyle IsNot Nothing Then
            CType(_errorPanelStyle, IStateManager).TrackViewState()
        End If
        If _viewPanelStyle IsNot Nothing Then
            CType(_viewPanelStyle, IStateManager).TrackViewState()
        End If
        If _viewPanelTitleStyle IsNot Nothing Then
            CType(_viewPanelTitleStyle, IStateManager).TrackViewState()
        End If
        If _viewPanelHeadingStyle IsNot Nothing Then
            CType(_viewPanelHeadingStyle, IStateManager).TrackViewState()
        End If
        If _currentUserPanelStyle IsNot Nothing Then
            CType(_currentUserPanelStyle, IStateManager).TrackViewState()
        End If
        If _userListPanelStyle IsNot Nothing Then
            CType(_userListPanelStyle, IStateManager).TrackViewState()
        End If
        ' Base tracking is switched on last, after all the styles.
        MyBase.TrackViewState()
    End Sub

    'Styles

    ''' <summary>
    ''' **Title bar style**
    ''' </summary>
    ''' <remarks></remarks>
    <Localizable(True), _
    Description("Formatting style of the TitleBar"), _
    NotifyParentProperty(True), _
    Bindable(True), _
    Category("Appearance"), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property TitleBarStyle() As Style
        Get
            ' When the control is already tracking, the style starts tracking before it is handed
            ' out. Changes the caller then makes are marked dirty and saved by SaveViewState in
            ' slot 1.
            If Me.IsTrackingViewState Then
                CType(_titleBarStyle, IStateManager).TrackViewState()
            End If
            Return _titleBarStyle
        End Get
    End Property
    ''' <summary>
    ''' Created with the control, so the getter never returns Nothing. RemoveFormatting resets this
    ''' instance in place rather than replacing it.
    ''' </summary>
    Private _titleBarStyle As Style = New Style
    ''' <summary>
    ''' **Toolbar PANEL Style**
    ''' </summary>
    ''' <remarks></remarks>
    <Localizable(True), _
    Description("Formatting style of the ToolBar"), _
    NotifyParentProperty(True), _
    Bindable(True), _
    Category("Appearance"), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property ToolBarStyle() As Style
        Get
            If Me.IsTrackingViewState Then
                CType(_toolBarStyle, IStateManager).TrackViewState()
            End If
            Return _toolBarStyle
        End Get
    End Property
    ''' <summary>
    ''' Replaced with a new Style by RemoveFormatting; saved in slot 2 of the control's state.
    ''' </summary>
    Private _toolBarStyle As Style = New Style

    ''' <summary>
    ''' **Error Panel Style**
    ''' </summary>
    ''' <remarks></remarks>
    <Localizable(True), _
    Description("Formatting style of the error message Panel"), _
    NotifyParentProperty(True), _
    Bindable(True), _
    Category("Appearance"), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property ErrorPanelStyle() As Style
        Get
            If Me.IsTrackingViewState Then
                CType(_errorPanelStyle, IStateManager).TrackViewState()
            End If
            Return _errorPanelStyle
        End Get
    End Property
    ''' <summary>
    ''' Replaced by RemoveFormatting; saved in slot 3.
    ''' </summary>
    Private _errorPanelStyle As Style = New Style

    ''' <summary>
    ''' **View Panel Style**
    ''' </summary>
    ''' <remarks></remarks>
    <Localizable(True), _
    Description("Formatting style of the panels for viewing/editing data"), _
    NotifyParentProperty(True), _
    Bindable(True), _
    Category("Appearance"), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property ViewPanelStyle() As Style
        Get
            If Me.IsTrackingViewState Then
                CType(_viewPanelStyle, IStateManager).TrackViewState()
            End If
            Return _viewPanelStyle
        End Get
    End Property
    ''' <summary>
    ''' Replaced by RemoveFormatting; saved in slot 4.
    ''' </summary>
    Private _viewPanelStyle As Style = New Style
    ''' <summary>
    ''' **View Panel Title Style**
    ''' </summary>
    ''' <remarks></remarks>
    <Localizable(True), _
    Description("Formatting style of the title bars for data view panels"), _
    NotifyParentProperty(True), _
    Bindable(True), _
    Category("Appearance"), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property ViewPanelTitleStyle() As Style
        Get
            If Me.IsTrackingViewState Then
                CType(_viewPanelTitleStyle, IStateManager).TrackViewState()
            End If
            Return _viewPanelTitleStyle
        End Get
    End Property
    ''' <summary>
    ''' Replaced by RemoveFormatting; saved in slot 5.
    ''' </summary>
    Private _viewPanelTitleStyle As Style = New Style

    ''' <summary>
    ''' **View Panel Heading Style**
    ''' </summary>
    ''' <remarks></remarks>
    <Localizable(True), _
    Description("Formatting style for headings in the data view panels"), _
    NotifyParentProperty(True), _
    Bindable(True), _
    Category("Appearance"), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property ViewPanelHeadingStyle() As Style
        Get
            If Me.IsTrackingViewState Then
                CType(_viewPanelHeadingStyle, IStateManager).TrackViewState()
            End If
            Return _viewPanelHeadingStyle
        End Get
    End Property
    ''' <summary>
    ''' Replaced by RemoveFormatting; saved in slot 6.
    ''' </summary>
    Private _viewPanelHeadingStyle As Style = New Style
    ''' <summary>
    ''' **Current User Panel Style**
    ''' </summary>
    ''' <remarks></remarks>
    <Localizable(True), _
     Description("Formatting style of the current user panel"), _
     NotifyParentProperty(True), _
     Bindable(True), _
     Category("Appearance"), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property CurrentUserPanelStyle() As Style
        Get
            If Me.IsTrackingViewState Then
                CType(_currentUserPanelStyle, IStateManager).TrackViewState()
            End If
            Return _currentUserPanelStyle
        End Get
    End Property
    ''' <summary>
    ''' Replaced by RemoveFormatting; saved in slot 7.
    ''' </summary>
    Private _currentUserPanelStyle As Style = New Style

    ''' <summary>
    ''' **User List Panel Style**
    ''' </summary>
    ''' <remarks></remarks>
    <Localizable(True), _
    Description("Formatting style of the user list"), _
    NotifyParentProperty(True), _
    Bindable(True), _
    Category("Appearance"), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property UserListPanelStyle() As Style
        Get
            If Me.IsTrackingViewState Then
                CType(_userListPanelStyle, IStateManager).TrackViewState()
            End If
            Return _userListPanelStyle
        End Get
    End Property
    ''' <summary>
    ''' Replaced by RemoveFormatting; saved in slot 8, the last one filled.
    ''' </summary>
    Private _userListPanelStyle As Style = New Style

    'Properties
    ''' <summary>
    ''' Tracks what view is currently active
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The Active control view"), _
    PersistenceMode(PersistenceMode.InnerProperty), _
    Localizable(True), _
    Bindable(True), _
    Category("Data"), _
    DefaultValue(0), _
    Browsable(False)> _
    Public Property CurrentView() As Integer
        Get
            ' Stored as an integer but read back through its string form. A missing or unparsable
            ' entry yields summaryView, 0. For example, a stored 3 returns 3, which the template
            ' methods treat as changeQA.
            Dim o As Object = Me.ViewState("CurrentView")
            Try
                If Not IsNothing(o) Then
                    Return Integer.Parse(CStr(o))
                Else
                    Return TemplateViews.summaryView
                End If
            Catch ex As Exception
                Return TemplateViews.summaryView
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' Setting the value refreshes the display at once through setView, which builds the
            ' child controls first if they do not exist yet.
            Me.ViewState("CurrentView") = Value
            Me.setView()
        End Set
    End Property

    ''' <summary>
    ''' Name of the Membership provider which will be used for operations
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The name of a non-default membership provider as defined in web.config"), _
    DefaultValue(""), _
    Category("Membership Manager (General)"), _
    Bindable(True), _
    Localizable(True)> _
    Public Property ProviderName() As String
        Get
            ' An unset provider name reads as an empty string, and that is what the provider
            ' lookups in CurrentUser and CurrentUserEx receive.
            Dim s As String = CStr(Me.ViewState("ProviderName"))
            If s Is Nothing Then
                Return String.Empty
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ProviderName") = Value
        End Set
    End Property
    ''' <summary>
    ''' **Title** displayed atop the control
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that is displayed in the title area at the top of the control"), _
    DefaultValue("Membership Manager"), _
    Localizable(True), _
    Category("Membership Manager (General)"), _
    Bindable(True)> _
    Public Property Title() As String
        Get
            ' The text properties below follow this pattern. The value is kept in ViewState under
            ' the property's name, and an unset entry returns the same text as the DefaultValue
            ' attribute. The designer therefore treats an unchanged value as the default.
            Dim s As String = CStr(Me.ViewState("Title"))
            If s Is Nothing Then
                Return "Membership Manager"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("Title") = Value
        End Set
    End Property

    ''' <summary>
    ''' Determine if control usage is limited to members of a specific role
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Description("The membership role that is required by users to access the control on the web"), _
DefaultValue("Administrator"), _
Localizable(True), _
Category("Membership Manager (General)"), _
Bindable(True)> _
    Public Property MembershipRole() As String
        Get

            ' Unset reads as Administrator, which enables the role gate in CreateChildControls;
            ' only an explicit empty string turns that gate off.
            Dim s As String = CStr(Me.ViewState("MembershipRole"))
            If s Is Nothing Then
                Return "Administrator"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("MembershipRole") = Value
        End Set
    End Property
    ''' <summary>
    ''' Color of highlighted row in UserList
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Bindable(True), _
     Localizable(True), _
    Category("Membership Manager (General)"), _
    Description("Background color of selected row in the User List")> _
    Public Property RowHighlightColor() As Drawing.Color
        Get
            ' An unset entry gives Color.Transparent. A stored value that cannot be converted to
            ' Color is caught and returns Nothing, which is Color.Empty.
            Dim s As Object = ViewState("RowHighlightColor")
            If s Is Nothing Then
                Return Color.Transparent
            Else
                Try

                    Return CType(s, System.Drawing.Color)
                Catch ex As Exception

                    Return Nothing
                End Try

            End If
        End Get
        Set(ByVal Value As Drawing.Color)
            Me.ViewState("RowHighlightColor") = Value
        End Set
    End Property
    ''' <summary>
    ''' Link text **Change** displayed in user list
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that appears in the hyperlinks to load other views from the summary panel"), _
  Bindable(True), _
  DefaultValue("change"), _
  Category("Summary View"), _
   Localizable(True)> _
    Public Property ChangeLinkText() As String
        Get
            ' Being in ViewState, a change made in code survives postbacks without being set
            ' again.
            Dim s As String = CStr(Me.ViewState("ChangeLinkText"))
            If s Is Nothing Then
                Return "change"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ChangeLinkText") = Value
        End Set
    End Property

    ''' <summary>
    ''' Value for 'OK' buttons on detail forms
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text for the button on each detail view that is used to perform the change"), _
DefaultValue("OK"), _
Localizable(True), _
Category("Membership Manager (General)"), _
Bindable(True)> _
    Public Property OKButtonText() As String
        Get
            ' According to its description, this caption is shared by the OK button of every
            ' detail view, so one setting covers all of them.
            Dim s As String = CStr(Me.ViewState("OKButtonText"))
            If s Is Nothing Then
                Return "OK"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("OKButtonText") = Value
        End Set
    End Property
    ''' <summary>
    ''' Value for 'Cancel' buttons on detail forms
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text for the button on each detail view that cancels changes and returns to the summary view"), _
DefaultValue("Cancel"), _
Localizable(True), _
Category("Membership Manager (General)"), _
Bindable(True)> _
    Public Property CancelButtonText() As String
        Get
            ' Shared in the same way by the Cancel button of every detail view.
            Dim s As String = CStr(Me.ViewState("CancelButtonText"))
            If s Is Nothing Then
                Return "Cancel"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("CancelButtonText") = Value
        End Set
    End Property
    ''' <summary>
    ''' The text which will be displayed at the top of the summary view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that appears at the top of the summary panel"), _
  DefaultValue("Summary View"), _
  Localizable(True), _
  Category("Summary View"), _
  Bindable(True)> _
    Public Property SummaryTitle() As String
        Get
            ' Shown at the top of the summary view, which is also the view the control falls back
            ' to.
            Dim s As String = CStr(Me.ViewState("SummaryTitle"))
            If s Is Nothing Then
                Return "Summary View"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("SummaryTitle") = Value
        End Set
    End Property

    ''' <summary>
    ''' The text for the link used to delete the currently selected user in the Summary View
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text for the link used to delete the currently selected user in the Summary View"), _
    DefaultValue("Delete member"), _
    Localizable(True), _
    Category("Summary View"), _
    Bindable(True)> _
    Public Property DeleteMemberLinkText() As String
        Get
            Dim s As String = CStr(Me.ViewState("DeleteMemberLinkText"))
            If s Is Nothing Then
                Return "Delete member"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("DeleteMemberLinkText") = Value
        End Set
    End Property


    ''' <summary>
    ''' **Roles Section Heading Text** displayed in summary view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that appears at the top of the Roles section in the summary view"), _
  DefaultValue("Roles"), _
   Localizable(True), _
  Category("Summary View"), _
  Bindable(True)> _
    Public Property RolesHeading() As String
        Get
            Dim s As String = CStr(Me.ViewState("RolesHeading"))
            If s Is Nothing Then
                Return "Roles"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("RolesHeading") = Value
        End Set
    End Property

    ''' <summary>
    ''' **UserName Section Heading Text** displayed in summary view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that appears at the top of the user name section in the summary view"), _
DefaultValue("User Name"), _
 Localizable(True), _
     Category("Summary View"), _
     Bindable(True)> _
    Public Property UserNameHeading() As String
        Get
            Dim s As String = CStr(Me.ViewState("UserNameHeading"))
            If s Is Nothing Then
                Return "User Name"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("UserNameHeading") = Value
        End Set
    End Property


    ''' <summary>
    ''' **Email Address Section Heading Text** displayed in summary view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that appears at the top of the Email Address section in the summary view"), _
DefaultValue("Email Address"), _
Localizable(True), _
Category("Summary View"), _
Bindable(True)> _
    Public Property EmailAddressHeading() As String
        Get
            Dim s As String = CStr(Me.ViewState("EmailAddressHeading"))
            If s Is Nothing Then
                Return "Email Address"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("EmailAddressHeading") = Value
        End Set
    End Property


    ''' <summary>
    ''' **Status Section Heading Text** displayed in summary view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that appears at the top of the status section in the summary view"), _
  DefaultValue("Status"), _
  Localizable(True), _
  Category("Summary View"), _
  Bindable(True)> _
    Public Property StatusHeading() As String
        Get
            Dim s As String = CStr(Me.ViewState("StatusHeading"))
            If s Is Nothing Then
                Return "Status"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("StatusHeading") = Value
        End Set
    End Property

    ''' <summary>
    ''' **Activity Section Heading Text** displayed in summary view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that appears at the top of the activity section in the summary view"), _
DefaultValue("Activity"), _
 Localizable(True), _
 Category("Summary View"), _
    Bindable(True)> _
    Public Property ActivityHeading() As String
        Get
            Dim s As String = CStr(Me.ViewState("ActivityHeading"))
            If s Is Nothing Then
                Return "Activity"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ActivityHeading") = Value
        End Set
    End Property

    ''' <summary>
    ''' **Password Section Heading Text** displayed in summary view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that appears at the top of the password section in the summary view"), _
DefaultValue("Password"), _
 Localizable(True), _
     Category("Summary View"), _
     Bindable(True)> _
    Public Property PasswordHeading() As String
        Get
            Dim s As String = CStr(Me.ViewState("PasswordHeading"))
            If s Is Nothing Then
                Return "Password"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("PasswordHeading") = Value
        End Set
    End Property
    ''' <summary>
    ''' **QA Section Heading Text** displayed in summary view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that appears at the top of the Question/Answer section in the summary view"), _
DefaultValue("Question and Answer"), _
Localizable(True), _
Category("Summary View"), _
Bindable(True)> _
    Public Property QAHeading() As String
        Get
            Dim s As String = CStr(Me.ViewState("QAHeading"))
            If s Is Nothing Then
                Return "Question and Answer"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("QAHeading") = Value
        End Set
    End Property

    ''' <summary>
    ''' **Comments Section Heading Text** displayed in summary view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that appears at the top of the comments section in the summary view"), _
DefaultValue("Comments"), _
   Localizable(True), _
   Category("Summary View"), _
   Bindable(True)> _
    Public Property CommentsHeading() As String
        Get
            Dim s As String = CStr(Me.ViewState("CommentsHeading"))
            If s Is Nothing Then
                Return "Comments"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("CommentsHeading") = Value
        End Set
    End Property

    ''' <summary>
    ''' **Text within Creation Date cell**
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which labels the date on which the account was created"), _
   DefaultValue("Account Created"), _
      Localizable(True), _
      Category("Summary View"), _
       Bindable(True)> _
    Public Property CreationDatePrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("CreationDatePrompt"))
            If s Is Nothing Then
                Return "Account Created"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("CreationDatePrompt") = Value
        End Set
    End Property

    ''' <summary>
    ''' **Text within Last Login Date cell**
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which labels the date on which the member last logged in"), _
   DefaultValue("Last Login"), _
      Localizable(True), _
      Category("Summary View"), _
       Bindable(True)> _
    Public Property LastLoginDatePrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("LastLoginDatePrompt"))
            If s Is Nothing Then
                Return "Last Login"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("LastLoginDatePrompt") = Value
        End Set
    End Property

    ''' <summary>
    ''' **Text within Last Activity Date cell**
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which labels the last date/time for which the member had activity"), _
DefaultValue("Last Activity"), _
        Localizable(True), _
        Category("Summary View"), _
        Bindable(True)> _
    Public Property LastActivityDatePrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("LastActivityDatePrompt"))
            If s Is Nothing Then
                Return "Last Activity"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("LastActivityDatePrompt") = Value
        End Set
    End Property

    ''' <summary>
    ''' **Text within Password cells**
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which labels the password (used in several views)"), _
DefaultValue("Password"), _
    Localizable(True), _
    Category("Membership Manager (General)"), _
    Bindable(True)> _
    Public Property PasswordPrompt() As String
        Get
            ' Listed under the general category because several views label their password field
            ' with it.
            Dim s As String = CStr(Me.ViewState("PasswordPrompt"))
            If s Is Nothing Then
                Return "Password"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("PasswordPrompt") = Value
        End Set
    End Property
    ''' <summary>
    ''' Determines whether passwords are masked in Summary view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Mask clear and encrypted passwords with asterisks in Summary View"), _
DefaultValue(True), _
Localizable(True), _
Category("Summary View"), _
Bindable(True)> _
    Public Property MaskPasswords() As Boolean
        Get
            ' Booleans are read through GetBoolean, which parses their string form; when unset,
            ' this one is True.
            Dim o As Object = Me.ViewState("MaskPasswords")
            If o Is Nothing Then
                Return True
            Else
                ' A stored value that does not parse as a Boolean reads as False, not as the True
                ' default.
                Return GetBoolean(o)
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("MaskPasswords") = Value
        End Set
    End Property

    ''' <summary>
    ''' **Text within Password Last Changed Date cell**
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which labels the date on which the password was last changed"), _
      DefaultValue("Last Changed"), _
      Localizable(True), _
      Category("Summary View"), _
      Bindable(True)> _
    Public Property LastPasswordChangedPrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("LastPasswordChangedPrompt"))
            If s Is Nothing Then
                Return "Last Changed"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("LastPasswordChangedPrompt") = Value
        End Set
    End Property
    ''' <summary>
    ''' **Text within Failed password Attempts cell**
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which labels the number of failed password attempts"), _
DefaultValue("Failed password attempts"), _
Localizable(True), _
Category("Summary View"), _
Bindable(True)> _
    Public Property FailedPasswordAttemptsPrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("FailedPasswordAttemptsPrompt"))
            If s Is Nothing Then

                Return "Failed password attempts"

            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("FailedPasswordAttemptsPrompt") = Value
        End Set
    End Property


    ''' <summary>
    ''' **Password Question Prompt**
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which labels the member's password question"), _
DefaultValue("Question"), _
Localizable(True), _
Category("Summary View"), _
Bindable(True)> _
    Public Property PasswordQuestionPrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("PasswordQuestionPrompt"))
            If s Is Nothing Then
                Return "Question"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("PasswordQuestionPrompt") = Value
        End Set
    End Property
    ''' <summary>
    ''' **Password Answer Prompt**
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which labels the password answer (used in several views)"), _
DefaultValue("Answer"), _
Localizable(True), _
Category("Membership Manager (General)"), _
Bindable(True)> _
    Public Property PasswordAnswerPrompt() As String
        Get
            ' Also general: several views use it for the answer label.
            Dim s As String = CStr(Me.ViewState("PasswordAnswerPrompt"))
            If s Is Nothing Then
                Return "Answer"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("PasswordAnswerPrompt") = Value
        End Set
    End Property
    ''' <summary>
    ''' **Text within Failed Password Answer Attempts cell**
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which labels the number of failed Password Answer attempts"), _
DefaultValue("Failed password answer attempts"), _
Localizable(True), _
Category("Summary View"), _
Bindable(True)> _
    Public Property FailedPasswordAnswerAttemptsPrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("FailedPasswordAnswerAttemptsPrompt"))
            If s Is Nothing Then
                Return "Failed password answer attempts"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("FailedPasswordAnswerAttemptsPrompt") = Value
        End Set
    End Property

    ''' <summary>
    ''' **Title of Change Email Form**
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which appears at the top of the Change Email panel"), _
DefaultValue("Change Email Address"), _
Localizable(True), _
Category("Change Email View"), _
Bindable(True)> _
    Public Property ChangeEmailTitle() As String
        Get
            Dim s As String = CStr(Me.ViewState("ChangeEmailTitle"))
            If s Is Nothing Then
                Return "Change Email Address"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ChangeEmailTitle") = Value
        End Set
    End Property

    ''' <summary>
    ''' Prompt for new email in Change Email Form
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that prompts the user for a new Email address"), _
    DefaultValue("Enter new Email Address"), _
      Localizable(True), _
      Category("Change Email View"), _
      Bindable(True)> _
    Public Property ChangeEmailPrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("ChangeEmailPrompt"))
            If s Is Nothing Then
                Return "Enter new Email Address"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ChangeEmailPrompt") = Value
        End Set
    End Property

    ''' <summary>
    ''' Comment used when inserting Email address into Change Email Form
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The comment to insert when the email address is administratively changed"), _
DefaultValue("Admin Email Change"), _
Localizable(True), _
Category("Change Email View"), _
Bindable(True)> _
    Public Property ChangeEmailComment() As String
        Get
            Dim s As String = CStr(Me.ViewState("ChangeEmailComment"))
            ' When the address is changed administratively, this text is the comment inserted, as
            ' its description states.
            If s Is Nothing Then
                Return "Admin Email Change"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ChangeEmailComment") = Value
        End Set
    End Property

    ''' <summary>
    ''' Message displayed for an invalid Email address
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The message displayed when an invalid Email address has been entered"), _
DefaultValue("Invalid Email address"), _
Localizable(True), _
Category("Change Email View"), _
Bindable(True)> _
    Public Property EmailInvalidMessage() As String
        Get
            Dim s As String = CStr(Me.ViewState("EmailInvalidMessage"))
            If s Is Nothing Then
                Return "Invalid Email address"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("EmailInvalidMessage") = Value
        End Set
    End Property

    ''' <summary>
    ''' Title for Change Password Form
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which appears at the top of the Change Password panel"), _
DefaultValue("Change Password"), _
Localizable(True), _
Category("Change Password View"), _
Bindable(True)> _
    Public Property ChangePasswordTitle() As String
        Get
            Dim s As String = CStr(Me.ViewState("ChangePasswordTitle"))
            If s Is Nothing Then
                Return "Change Password"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ChangePasswordTitle") = Value
        End Set
    End Property
    ''' <summary>
    ''' New Password prompt for Change Password Form
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that prompts the user for a new password"), _
DefaultValue("New Password"), _
Localizable(True), _
Category("Change Password View"), _
Bindable(True)> _
    Public Property NewPasswordPrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("NewPasswordPrompt"))
            If s Is Nothing Then
                Return "New Password"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("NewPasswordPrompt") = Value
        End Set
    End Property

    ''' <summary>
    ''' Confirm Password prompt for Change Password Form
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that prompts the user to confirm a matching password"), _
DefaultValue("Confirm Password"), _
Localizable(True), _
Category("Change Password View"), _
Bindable(True)> _
    Public Property ConfirmPasswordPrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("ConfirmPasswordPrompt"))
            If s Is Nothing Then
                Return "Confirm Password"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ConfirmPasswordPrompt") = Value
        End Set
    End Property
    ''' <summary>
    ''' Used in multiple views. Displays the message that password and confirm password
    ''' must match.
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The message that informs the user that compared fields do not match (used in several views)"), _
     DefaultValue("Fields must match"), _
     Localizable(True), _
     Category("Membership Manager (General)"), _
     Bindable(True)> _
    Public Property CompareFieldsMessage() As String
        Get
            ' One message is shared by every compare check in the control, for example a new
            ' password and its confirmation.
            Dim s As String = CStr(Me.ViewState("CompareFieldsMessage"))
            If s Is Nothing Then
                Return "Fields must match"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("CompareFieldsMessage") = Value
        End Set
    End Property


    ''' <summary>
    ''' The text that appears in the hyperlink used to access the Reset Password view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The link text in the hyperlink that displays the Reset Password view"), _
   DefaultValue("advanced"), _
   Localizable(True), _
   Category("Change Password View"), _
   Bindable(True)> _
    Public Property ResetPasswordLinkText() As String
        Get
            ' Link text for the entry point into the reset-password view.
            Dim s As String = CStr(Me.ViewState("ResetPasswordLinkText"))
            If s Is Nothing Then
                Return "advanced"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ResetPasswordLinkText") = Value
        End Set
    End Property


    ''' <summary>
    ''' **Title of Change QA Form**
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which appears at the top of the Change Question/Answer panel"), _
  DefaultValue("Change Question and Answer"), _
  Localizable(True), _
  Category("Change QA View"), _
  Bindable(True)> _
    Public Property ChangeQATitle() As String
        Get
            Dim s As String = CStr(Me.ViewState("ChangeQATitle"))
            If s Is Nothing Then
                Return "Change Question and Answer"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ChangeQATitle") = Value
        End Set
    End Property

    ''' <summary>
    ''' New question in Change QA form
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that prompts the user for a new Password Question"), _
DefaultValue("New Question"), _
Localizable(True), _
Category("Change QA View"), _
Bindable(True)> _
    Public Property NewQuestionPrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("NewQuestionPrompt"))
            If s Is Nothing Then
                Return "New Question"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("NewQuestionPrompt") = Value
        End Set
    End Property

    ''' <summary>
    ''' New Answer prompt in Change QA Form
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that prompts the user for a new Password Answer"), _
DefaultValue("New Answer"), _
Localizable(True), _
Category("Change QA View"), _
Bindable(True)> _
    Public Property NewAnswerPrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("NewAnswerPrompt"))
            If s Is Nothing Then
                Return "New Answer"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("NewAnswerPrompt") = Value
        End Set
    End Property
    ''' <summary>
    ''' Used in multiple views. Displays the message that indicates a prompt
    ''' is a required field.
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The message that informs the user that a field is required (used in several views)"), _
   DefaultValue("Required Field"), _
   Localizable(True), _
   Category("Membership Manager (General)"), _
   Bindable(True)> _
    Public Property RequiredFieldMessage() As String
        Get
            ' A single required-field message is shared by all views.
            Dim s As String = CStr(Me.ViewState("RequiredFieldMessage"))
            If s Is Nothing Then
                Return "Required Field"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("RequiredFieldMessage") = Value
        End Set
    End Property

    ''' <summary>
    ''' Title of the change Change Username view 
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which appears at the top of the Change UserName panel"), _
    DefaultValue("Change User Name"), _
     Localizable(True), _
     Category("Change UserName View"), _
     Bindable(True)> _
    Public Property ChangeUserNameTitle() As String
        Get
            Dim s As String = CStr(Me.ViewState("ChangeUserNameTitle"))
            If s Is Nothing Then
                Return "Change User Name"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ChangeUserNameTitle") = Value
        End Set
    End Property


    ''' <summary>
    ''' Prompt for the new user name in the Change Username view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that prompts the user for a new User Name"), _
DefaultValue("Enter User Name"), _
Localizable(True), _
Category("Change UserName View"), _
Bindable(True)> _
    Public Property ChangeUserNamePrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("ChangeUserNamePrompt"))
            If s Is Nothing Then
                Return "Enter User Name"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ChangeUserNamePrompt") = Value
        End Set
    End Property
    ''' <summary>
    ''' Title of the Roles view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which appears at the top of the Edit Roles panel"), _
    DefaultValue("Edit Membership Roles"), _
    Localizable(True), _
    Category("Edit Roles View"), _
    Bindable(True)> _
    Public Property EditRolesTitle() As String
        Get
            Dim s As String = CStr(Me.ViewState("EditRolesTitle"))
            If s Is Nothing Then
                Return "Edit Membership Roles"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("EditRolesTitle") = Value
        End Set
    End Property
    ''' <summary>
    ''' Prompt for a new role name in the Roles view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that prompts the user for a new Membership Role"), _
DefaultValue("Enter Role Name"), _
Localizable(True), _
Category("Edit Roles View"), _
Bindable(True)> _
    Public Property ChangeRoleNamePrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("ChangeRoleNamePrompt"))
            If s Is Nothing Then
                Return "Enter Role Name"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ChangeRoleNamePrompt") = Value
        End Set
    End Property

    ''' <summary>
    ''' Title of the Edit Comments view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which appears at the top of the Edit Comments panel"), _
    DefaultValue("Edit Comments"), _
    Localizable(True), _
    Category("Change Comments View"), _
    Bindable(True)> _
    Public Property EditCommentsTitle() As String
        Get
            Dim s As String = CStr(Me.ViewState("EditCommentsTitle"))
            If s Is Nothing Then
                Return "Edit Comments"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("EditCommentsTitle") = Value
        End Set
    End Property
    ''' <summary>
    ''' New comments used in Edit Comments view
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that prompts the user to enter comments"), _
 DefaultValue("Enter Comments"), _
 Localizable(True), _
 Category("Change Comments View"), _
 Bindable(True)> _
    Public Property EditCommentsPrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("EditCommentsPrompt"))
            If s Is Nothing Then
                Return "Enter Comments"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("EditCommentsPrompt") = Value
        End Set
    End Property

    ''' <summary>
    ''' **Title of Reset Password Form**
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text which appears at the top of the Reset Password panel"), _
    DefaultValue("Reset Password"), _
    Localizable(True), _
    Category("Reset Password View"), _
    Bindable(True)> _
    Public Property ResetPasswordTitle() As String
        Get
            Dim s As String = CStr(Me.ViewState("ResetPasswordTitle"))
            If s Is Nothing Then
                Return "Reset Password"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ResetPasswordTitle") = Value
        End Set
    End Property
    ''' <summary>
    ''' Prompt for the ResetPassword DropDown
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The text that labels the Password Format drop-down list"), _
    DefaultValue("Password Format"), _
    Localizable(True), _
    Category("Reset Password View"), _
    Bindable(True)> _
    Public Property ResetPasswordFormatPrompt() As String
        Get
            Dim s As String = CStr(Me.ViewState("ResetPasswordFormatPrompt"))
            If s Is Nothing Then
                Return "Password Format"
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ResetPasswordFormatPrompt") = Value
        End Set
    End Property
    ''' <summary>
    ''' Bind the user list grid to a specific User ID
    ''' </summary>
    ''' <remarks></remarks>
    <Description("The GUID associated with the user record to load when BindToUserID property is enabled."), _
    DefaultValue(""), _
    Localizable(True), _
    Category("Data"), _
    Bindable(True), _
    Browsable(False)> _
    Public Property UserID() As Guid
        Get
            ' A missing entry, or one that cannot be converted to Guid, gives the default Guid
            ' value. In BindToUserID mode that value is what getSelectedUserID returns.
            Dim o As Object = ViewState("UserID")
            If o Is Nothing Then
                Return Nothing
            Else
                Try
                    Return CType(o, Guid)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If

        End Get
        Set(ByVal Value As Guid)
            ' The cached member and extended information belong to the old ID, so they are
            ' dropped, and the next CurrentUser and CurrentUserEx calls load the new ones.
            _user = Nothing
            _userinfo = Nothing
            Me.ViewState("UserID") = Value
        End Set
    End Property


    ''' <summary>
    ''' Bind the user list grid to a specific User ID
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Sets the userID property to be used instead of the GridView to load membership data. Hides Grid and nav elements."), _
    DefaultValue(False), _
    Localizable(True), _
    Category("Data"), _
    Bindable(True)> _
    Public Property BindToUserID() As Boolean
        Get
            ' Read by CreateChildControls, DataBind and getSelectedUserID. A change after the tree
            ' is built does not add or remove the grid cell until the children are created again.
            Dim o As Object = ViewState("BindToUserID")
            If o Is Nothing Then
                Return False
            Else
                Return GetBoolean(o)
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("BindToUserID") = Value
        End Set
    End Property

    ''' <summary>
    ''' Determine if toolbar is visible at the top of the control
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Determines whether toolbar is visible."), _
   DefaultValue(True), _
    Localizable(True), _
    Category("Membership Manager (General)"), _
    Bindable(True)> _
    Public Property ToolbarVisible() As Boolean
        Get
            ' Unset means visible. These visibility flags all go through GetBoolean, so an
            ' unparsable stored value turns the option off.
            Dim o As Object = ViewState("ToolbarVisible")
            If o Is Nothing Then
                Return True
            Else
                Return GetBoolean(o)
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ToolbarVisible") = Value
        End Set
    End Property
    ''' <summary>
    ''' Determine if tools menu option is visible 
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Determines whether tools menu option is visible."), _
   DefaultValue(True), _
    Localizable(True), _
    Category("Membership Manager (General)"), _
    Bindable(True)> _
    Public Property ToolsOptionVisible() As Boolean
        Get
            ' Same pattern: True when unset, False when the stored text does not parse.
            Dim o As Object = ViewState("ToolsOptionVisible")
            If o Is Nothing Then
                Return True
            Else
                Return GetBoolean(o)
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ToolsOptionVisible") = Value
        End Set
    End Property

    ''' <summary>
    ''' Determine if help menu option is visible 
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Determines whether help menu option is visible."), _
DefaultValue(True), _
Localizable(True), _
Category("Membership Manager (General)"), _
 Bindable(True)> _
    Public Property HelpOptionVisible() As Boolean
        Get
            ' Same pattern as the other visibility flags.
            Dim o As Object = ViewState("HelpOptionVisible")
            If o Is Nothing Then
                Return True
            Else
                Return GetBoolean(o)
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("HelpOptionVisible") = Value
        End Set
    End Property

    ''' <summary>
    ''' Determines whether new member tool is available
    ''' </summary>
    ''' <remarks></remarks>
    <Description("Determines whether New Member menu option is visible."), _
DefaultValue(True), _
Localizable(True), _
Category("Membership Manager (General)"), _
Bindable(True)> _
    Public Property NewMemberOptionVisible() As Boolean
        Get
            ' Same pattern as the other visibility flags.
            Dim o As Object = ViewState("NewMemberOptionVisible")
            If o Is Nothing Then
                Return True
            Else
                Return GetBoolean(o)
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("NewMemberOptionVisible") = Value
        End Set
    End Property
    ''' <summary>
    ''' Parse a boolean value
    ''' </summary>
    ''' <param name="o"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetBoolean(ByVal o As Object) As Boolean
        Try
            Dim rtn As Boolean
            ' CStr turns a stored Boolean into True or False, which TryParse accepts. If parsing
            ' fails or the conversion throws, the function ends without a Return and yields False.
            If Boolean.TryParse(CStr(o), rtn) Then
                Return rtn
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Not user settable, documentation only.
    ''' Indicates which view is currently being displayed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TemplateViews As Integer
        ''' <summary>
        ''' Display View
        ''' </summary>
        ''' <remarks></remarks>
        summaryView = 0
        ''' <summary>
        ''' Edit view where users can change their passwords
        ''' </summary>
        ''' <remarks></remarks>
        changePassword = 1

        ''' <summary>
        ''' View in which user's password is reset to a random value
        ''' </summary>
        ''' <remarks></remarks>
        resetPassword = 2

        ''' <summary>
        ''' Edit view in which a user's password question/answer can be changed
        ''' </summary>
        ''' <remarks></remarks>
        changeQA = 3

        ''' <summary>
        ''' Edit view in which a user's username can be changed
        ''' </summary>
        ''' <remarks></remarks>
        changeUserName = 4

        ''' <summary>
        ''' Edit view in which a user's email address can be changed
        ''' </summary>
        ''' <remarks></remarks>
        changeEmail = 5

        ''' <summary>
        ''' Edit view in which a user's comments can be edited
        ''' </summary>
        ''' <remarks></remarks>
        editComments = 6
        ''' <summary>
        ''' View in which user can be deleted
        ''' </summary>
        ''' <remarks></remarks>
        deleteMember = 7
        ''' <summary>
        ''' View in which a user can be created
        ''' </summary>
        ''' <remarks></remarks>
        newMember = 8

        ''' <summary>
        ''' View in which a users roles can be changed
        ''' </summary>
        ''' <remarks></remarks>
        editRoles = 9
    End Enum


#Region "Events"
    ''' <summary>
    ''' Raised by setView(selectedView) once the display has switched, carrying the requested view.
    ''' </summary>
    Event ViewChanged(ByVal sender As Object, ByVal e As MembershipManagerViewChangeEventArgs)
    ''' <summary>
    ''' Raised only through RaiseOKEvent; the view is not changed.
    ''' </summary>
    Event ViewOKSelected(ByVal sender As Object, ByVal e As MembershipManagerViewChangeEventArgs)
    ''' <summary>
    ''' Raised by SelectedUserChanged with the current member, before the control returns to the
    ''' summary view.
    ''' </summary>
    Event UserSelected(ByVal sender As Object, ByVal e As MembershipManagerUserSelectedEventArgs)

#End Region

End Class
End Namespace
