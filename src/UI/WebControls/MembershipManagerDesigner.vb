' Provides the Visual Studio design-time behaviour for the MembershipManager control: template
' editing, an inline editable region, property-grid filtering, auto-format presets and smart-tag
' actions. Everything is keyed on the control's CurrentView, so each template operation acts on
' whichever view the control is showing. GetDesignTimeHtml and CreateChildControls work as a pair:
' when the current view has a template, one editable region is registered and the view container
' is tagged as region 0. The region content methods then persist or parse that template through
' the designer host, and SetTemplate writes it back to the matching template property.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.Design
Imports System.Web.UI.Design.WebControls
Imports System.Drawing

Namespace UI.WebControls

Public Class MembershipManagerDesigner
    Inherits CompositeControlDesigner

#Region "Fields"

    ''' <summary>
    ''' Set once in Initialize; every other member reads the control's CurrentView and templates
    ''' through this reference.
    ''' </summary>
    Private _membershipManagerControl As MembershipManager
    ''' <summary>
    ''' Built lazily on first access to TemplateGroups and cached, so the definitions are created
    ''' only once per designer.
    ''' </summary>
    Private _templateGroups As TemplateGroupCollection = Nothing
    ''' <summary>
    ''' Cached list of presets, filled on the first read of AutoFormats.
    ''' </summary>
    Private _autoFormats As DesignerAutoFormatCollection = Nothing

#End Region

#Region "Constructor and Overrides"

    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' The component must be a MembershipManager; any other type makes the CType throw an
    ''' InvalidCastException. The TemplateEditing view flag is cleared, so in-place editing goes
    ''' through the editable region built in GetDesignTimeHtml.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal component As System.ComponentModel.IComponent)

        MyBase.Initialize(component)

        Me._membershipManagerControl = CType(component, MembershipManager)

        SetViewFlags(ViewFlags.TemplateEditing, False)

    End Sub


    ''' <summary>
    ''' Lets the control be resized on the design surface.
    ''' </summary>
    Public Overrides ReadOnly Property AllowResize() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Template Operations"

    ''' <summary>
    ''' Assigns the template to the property for the control's current view; a view not listed here
    ''' leaves every template unchanged. SetEditableDesignerRegionContent relies on this routing
    ''' because it ignores which region was edited.
    ''' </summary>
    Friend Sub SetTemplate(ByVal template As ITemplate)
        ' Can implement an interface here but we only have one type of template so don't need to add an interface to the control.
        Select Case _membershipManagerControl.CurrentView
            Case MembershipManager.TemplateViews.changeEmail
                _membershipManagerControl.ChangeEmailTemplate = template
            Case MembershipManager.TemplateViews.changePassword
                _membershipManagerControl.ChangePasswordTemplate = template
            Case MembershipManager.TemplateViews.changeQA
                _membershipManagerControl.ChangeQATemplate = template
            Case MembershipManager.TemplateViews.changeUserName
                _membershipManagerControl.ChangeUserNameTemplate = template
            Case MembershipManager.TemplateViews.editComments
                _membershipManagerControl.EditCommentsTemplate = template
            Case MembershipManager.TemplateViews.resetPassword
                _membershipManagerControl.ResetPasswordTemplate = template
            Case MembershipManager.TemplateViews.summaryView
                _membershipManagerControl.SummaryTemplate = template
            Case MembershipManager.TemplateViews.deleteMember
                _membershipManagerControl.DeleteMemberTemplate = template
            Case MembershipManager.TemplateViews.newMember
                _membershipManagerControl.NewMemberTemplate = template
            Case MembershipManager.TemplateViews.editRoles
                _membershipManagerControl.EditRolesTemplate = template
        End Select
    End Sub


    ''' <summary>
    ''' When the current view has a template, the view container is tagged with region index 0,
    ''' which points it at the single editable region that GetDesignTimeHtml adds. Otherwise the
    ''' result of GetTemplate(True) is instantiated into the container for display.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        MyBase.CreateChildControls()

        If Me.HaveTemplate Then
            _membershipManagerControl.ViewContainer.Attributes(DesignerRegion.DesignerRegionAttributeName) = CStr(0)
        Else
            Dim template As ITemplate = _membershipManagerControl.GetTemplate(True)
            If Not IsNothing(template) Then
                template.InstantiateIn(_membershipManagerControl.ViewContainer)
            End If
        End If
    End Sub


    ''' <summary>
    ''' True when the given view has a template, as reported by GetTemplate with False.
    ''' PostFilterProperties uses this to hide properties that only apply to generated content.
    ''' </summary>
    Friend Function HaveTemplate(ByVal view As MembershipManager.TemplateViews) As Boolean
        Return Not IsNothing(_membershipManagerControl.GetTemplate(view, False))
    End Function


    ''' <summary>
    ''' Same test as the overload above, applied to the current view. GetDesignTimeHtml and
    ''' CreateChildControls use it, so they agree on whether a region exists.
    ''' </summary>
    Friend Function HaveTemplate() As Boolean
        Return Not IsNothing(_membershipManagerControl.GetTemplate(False))
    End Function

#End Region

    ''' <summary>
    ''' The region collection is cleared and given at most one entry, named after the current view.
    ''' That entry is index 0, which matches the attribute value set in CreateChildControls.
    ''' </summary>
    Public Overrides Function GetDesignTimeHtml( _
               ByVal regions As DesignerRegionCollection) As String

        regions.Clear()

        If HaveTemplate() Then
            regions.Add(New EditableDesignerRegion( _
            Me, _membershipManagerControl.CurrentView.ToString, False))
        End If

        Return MyBase.GetDesignTimeHtml

    End Function


    ''' <summary>
    ''' Serializes the current view's template to markup through the designer host so it can be
    ''' edited in place. It returns an empty string when no host is available or the view has no
    ''' template.
    ''' </summary>
    Public Overrides Function GetEditableDesignerRegionContent(ByVal region As _
    EditableDesignerRegion) As String

        Dim host As IDesignerHost = CType(Me.Component.Site.GetService(GetType(IDesignerHost)), IDesignerHost)
        Dim template As ITemplate

        If Not IsNothing(host) Then
            template = _membershipManagerControl.GetTemplate(False)
            If Not IsNothing(template) Then
                Return ControlPersister.PersistTemplate(template, host)
            End If
        End If

        Return String.Empty
    End Function


    ''' <summary>
    ''' A Nothing content is ignored. Otherwise the markup is parsed into a template and stored in
    ''' the current view's property through SetTemplate. Parsing needs the designer host, so nothing
    ''' is written when the host is missing.
    ''' </summary>
    Public Overrides Sub SetEditableDesignerRegionContent( _
               ByVal region As EditableDesignerRegion, ByVal content As String)

        If IsNothing(content) Then
            Return
        End If

        Dim host As IDesignerHost = CType(Me.Component.Site.GetService(GetType(IDesignerHost)), IDesignerHost)

        If Not IsNothing(host) Then
            Dim template As ITemplate = ControlParser.ParseTemplate(host, content)

            If Not IsNothing(template) Then
                SetTemplate(template)
            End If
        End If
    End Sub


    ''' <summary>
    ''' The child controls are cleared so that the next render rebuilds them with the new styles,
    ''' and the design-time HTML is then refreshed.
    ''' </summary>
    Public Overrides Sub OnAutoFormatApplied(ByVal appliedAutoFormat As DesignerAutoFormat)
        MyBase.OnAutoFormatApplied(appliedAutoFormat)
        _membershipManagerControl.ClearChildControls()
        UpdateDesignTimeHtml()
    End Sub


    ''' <summary>
    ''' Switches the control to another view and re-renders, so the region and the property grid
    ''' follow the new CurrentView.
    ''' </summary>
    Friend Sub setView(ByVal view As MembershipManager.TemplateViews)
        _membershipManagerControl.setView(view)
        UpdateDesignTimeHtml()
    End Sub


    ''' <summary>
    ''' Persists the current view's template from GetTemplate(True) into the matching
    ''' TemplateDefinition's Content, which writes that markup into the control's template property.
    ''' Any exception is shown to the user in a message box rather than thrown to the designer.
    ''' </summary>
    Friend Sub ConvertToTemplate()
        Try
            Dim template As ITemplate = _membershipManagerControl.GetTemplate(True)
            Dim templateDefinition As TemplateDefinition = GetCurrentTemplateDefinition()

            If (Not IsNothing(templateDefinition) AndAlso Not IsNothing(template)) Then

                Dim designerHost As IDesignerHost = CType(Me.Component.Site.GetService( _
            GetType(IDesignerHost)), IDesignerHost)
                templateDefinition.Content = ControlPersister.PersistTemplate(template, designerHost)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Sets the current view's template content to an empty string. Exceptions are reported in a
    ''' message box.
    ''' </summary>
    Friend Sub ResetTemplate()
        Try
            Dim templateDefinition As TemplateDefinition = GetCurrentTemplateDefinition()

            If (Not IsNothing(templateDefinition)) Then
                templateDefinition.Content = String.Empty
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Searches the first template group for a definition whose name equals the current view's enum
    ''' name. This works because TemplateGroups names each definition with TemplateViews.ToString.
    ''' It returns Nothing when no name matches.
    ''' </summary>
    Private Function GetCurrentTemplateDefinition() As TemplateDefinition
        Dim templatedefinitionCollection As TemplateDefinition() = TemplateGroups.Item(0).Templates
        Dim templateDefinition As TemplateDefinition = Nothing
        Dim template As String = CType(_membershipManagerControl.CurrentView, MembershipManager.TemplateViews).ToString()
        For i As Integer = 0 To templatedefinitionCollection.Length - 1
            If (templatedefinitionCollection(i).Name = template) Then
                templateDefinition = templatedefinitionCollection(i)
                Exit For
            End If
        Next

        Return templateDefinition
    End Function


    ''' <summary>
    ''' A property is hidden when the view that uses it has a template. IsNone is true only when all
    ''' eight checked views have templates; for example, if only summaryView lacks a template, the
    ''' shared style properties stay visible. Prompts used by several views are hidden only when
    ''' every one of those views has a template.
    ''' </summary>
    Protected Overrides Sub PostFilterProperties(ByVal properties As IDictionary)
        Dim IsSummary As Boolean = Me.HaveTemplate(MembershipManager.TemplateViews.summaryView)
        Dim IsChangeEmail As Boolean = Me.HaveTemplate(MembershipManager.TemplateViews.changeEmail)
        Dim IsChangePassword As Boolean = Me.HaveTemplate(MembershipManager.TemplateViews.changePassword)
        Dim IsChangeQA As Boolean = Me.HaveTemplate(MembershipManager.TemplateViews.changeQA)
        Dim IsChangeUserName As Boolean = Me.HaveTemplate(MembershipManager.TemplateViews.changeUserName)
        Dim IsEditComments As Boolean = Me.HaveTemplate(MembershipManager.TemplateViews.editComments)
        Dim IsResetPassword As Boolean = Me.HaveTemplate(MembershipManager.TemplateViews.resetPassword)
        Dim IsEditRoles As Boolean = Me.HaveTemplate(MembershipManager.TemplateViews.editRoles)
        Dim IsNone As Boolean = IsSummary And IsChangeEmail And IsChangePassword And _
                     IsChangeQA And IsChangeUserName And IsEditComments And _
                     IsResetPassword And IsEditRoles

        'summary elements
        SetPropertyHidden(properties, "TitleBarStyle", IsNone)
        SetPropertyHidden(properties, "ViewPanelStyle", IsNone)
        SetPropertyHidden(properties, "ViewPanelTitleStyle", IsNone)
        SetPropertyHidden(properties, "OKButtonText", IsNone)
        SetPropertyHidden(properties, "CancelButtonText", IsNone)
        SetPropertyHidden(properties, "PasswordPrompt", IsSummary And IsChangePassword And IsResetPassword)
        SetPropertyHidden(properties, "PasswordAnswerPrompt", IsSummary And IsChangePassword And IsChangeQA)
        SetPropertyHidden(properties, "RequiredFieldMessage", IsChangePassword And IsResetPassword And IsChangeQA And IsChangeEmail And IsChangeUserName)

        'summary view
        SetPropertyHidden(properties, "ViewPanelHeadingStyle", IsSummary)
        SetPropertyHidden(properties, "ChangeLinkText", IsSummary)
        SetPropertyHidden(properties, "SummaryTitle", IsSummary)
        SetPropertyHidden(properties, "DeleteMemberLinkText", IsSummary)
        SetPropertyHidden(properties, "UserNameHeading", IsSummary)
        SetPropertyHidden(properties, "EmailAddressHeading", IsSummary)
        SetPropertyHidden(properties, "StatusHeading", IsSummary)
        SetPropertyHidden(properties, "ActivityHeading", IsSummary)
        SetPropertyHidden(properties, "PasswordHeading", IsSummary)
        SetPropertyHidden(properties, "MaskPasswords", IsSummary)
        SetPropertyHidden(properties, "QAHeading", IsSummary)
        SetPropertyHidden(properties, "PasswordQuestionPrompt", IsSummary)
        SetPropertyHidden(properties, "CommentsHeading", IsSummary)
        SetPropertyHidden(properties, "CreationDatePrompt", IsSummary)
        SetPropertyHidden(properties, "LastLoginDatePrompt", IsSummary)
        SetPropertyHidden(properties, "LastActivityDatePrompt", IsSummary)
        SetPropertyHidden(properties, "LastPasswordChangedPrompt", IsSummary)
        SetPropertyHidden(properties, "FailedPasswordAttemptsPrompt", IsSummary)
        SetPropertyHidden(properties, "FailedPasswordAnswerAttemptsPrompt", IsSummary)

        'changeEmail
        SetPropertyHidden(properties, "ChangeEmailTitle", IsChangeEmail)
        SetPropertyHidden(properties, "ChangeEmailPrompt", IsChangeEmail)
        SetPropertyHidden(properties, "ChangeEmailComment", IsChangeEmail)
        SetPropertyHidden(properties, "EmailInvalidMessage", IsChangeEmail)


        'changePassword
        SetPropertyHidden(properties, "ChangePasswordTitle", IsChangePassword)
        SetPropertyHidden(properties, "NewPasswordPrompt", IsChangePassword)
        SetPropertyHidden(properties, "ConfirmPasswordPrompt", IsChangePassword)

        'changeQA
        SetPropertyHidden(properties, "ChangeQATitle", IsChangeQA)
        SetPropertyHidden(properties, "NewQuestionPrompt", IsChangeQA)
        SetPropertyHidden(properties, "NewAnswerPrompt", IsChangeQA)

        'changeUsername
        SetPropertyHidden(properties, "ChangeUserNameTitle", IsChangeUserName)
        SetPropertyHidden(properties, "ChangeUserNamePrompt", IsChangeUserName)

        'editComments
        SetPropertyHidden(properties, "EditCommentsTitle", IsEditComments)
        SetPropertyHidden(properties, "EditCommentsPrompt", IsEditComments)

        'resetPassword
        SetPropertyHidden(properties, "ResetPasswordTitle", IsResetPassword)
        SetPropertyHidden(properties, "ResetPasswordFormatPrompt", IsResetPassword)

        'editRoles
        SetPropertyHidden(properties, "EditRolesTitle", IsEditRoles)

        MyBase.PostFilterProperties(properties)
    End Sub

    ''' <summary>
    ''' True for hidden hides the property from the grid and from editor lists, and False shows it.
    ''' A name that is absent from the dictionary makes prop Nothing; the resulting exception is
    ''' swallowed, so that name is skipped without effect.
    ''' </summary>
    Private Sub SetPropertyHidden(ByVal properties As IDictionary, ByVal propName As String, ByVal hidden As Boolean)

        Dim prop As PropertyDescriptor

        Try
            prop = CType(properties.Item(propName), PropertyDescriptor)

            If hidden = True Then
                ' CreateProperty copies the descriptor with the added attributes; putting the copy
                ' back into the dictionary is what changes the grid.
                prop = TypeDescriptor.CreateProperty(prop.ComponentType, prop, _
                       New Attribute() {New BrowsableAttribute(False), _
                       New EditorBrowsableAttribute(EditorBrowsableState.Never)})
            Else
                prop = TypeDescriptor.CreateProperty(prop.ComponentType, prop, _
                    New Attribute() {New BrowsableAttribute(True), _
                        New EditorBrowsableAttribute(EditorBrowsableState.Always)})
            End If

            properties.Item(propName) = prop
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

#Region "Design Time Properties"


    ''' <summary>
    ''' One group holds a definition for each view. Each definition is named by the view's enum
    ''' string and bound to the control's template property of that name. The final False allows
    ''' templates to hold literal markup as well as server controls. The group is appended to the
    ''' base groups only on the first call.
    ''' </summary>
    Public Overrides ReadOnly Property TemplateGroups() As System.Web.UI.Design.TemplateGroupCollection
        Get
            If IsNothing(_templateGroups) Then
                _templateGroups = MyBase.TemplateGroups
                Dim tempGroup As TemplateGroup = New TemplateGroup("View Templates")

                tempGroup.AddTemplateDefinition( _
                New TemplateDefinition(Me, _
                        MembershipManager.TemplateViews.summaryView.ToString, _
                        _membershipManagerControl, _
                        "SummaryTemplate", _
                        False))

                tempGroup.AddTemplateDefinition( _
                New TemplateDefinition( _
                        Me, _
                        MembershipManager.TemplateViews.changeUserName.ToString, _
                        _membershipManagerControl, _
                        "ChangeUserNameTemplate", _
                        False))

                tempGroup.AddTemplateDefinition( _
                New TemplateDefinition( _
                        Me, _
                        MembershipManager.TemplateViews.changeEmail.ToString, _
                        _membershipManagerControl, _
                        "ChangeEmailTemplate", _
                        False))

                tempGroup.AddTemplateDefinition( _
                New TemplateDefinition(Me, MembershipManager.TemplateViews.changePassword.ToString, _
                        _membershipManagerControl, _
                        "ChangePasswordTemplate", _
                        False))

                tempGroup.AddTemplateDefinition( _
                New TemplateDefinition(Me, _
                        MembershipManager.TemplateViews.resetPassword.ToString, _
                        _membershipManagerControl, _
                        "ResetPasswordTemplate", _
                        False))

                tempGroup.AddTemplateDefinition( _
                New TemplateDefinition(Me, _
                        MembershipManager.TemplateViews.editComments.ToString, _
                        _membershipManagerControl, _
                        "EditCommentsTemplate", _
                        False))

                tempGroup.AddTemplateDefinition( _
                New TemplateDefinition(Me, _
                        MembershipManager.TemplateViews.changeQA.ToString, _
                        _membershipManagerControl, _
                        "ChangeQATemplate", _
                        False))


                tempGroup.AddTemplateDefinition( _
                New TemplateDefinition(Me, _
                        MembershipManager.TemplateViews.deleteMember.ToString, _
                        _membershipManagerControl, _
                        "DeleteMemberTemplate", _
                        False))

                tempGroup.AddTemplateDefinition( _
                New TemplateDefinition(Me, _
                        MembershipManager.TemplateViews.newMember.ToString, _
                        _membershipManagerControl, _
                        "NewMemberTemplate", _
                        False))


                tempGroup.AddTemplateDefinition( _
                New TemplateDefinition(Me, _
                        MembershipManager.TemplateViews.editRoles.ToString, _
                        _membershipManagerControl, _
                        "EditRolesTemplate", _
                        False))

                _templateGroups.Add(tempGroup)
            End If
            Return _templateGroups
        End Get
    End Property

    ''' <summary>
    ''' Built on each read: the base action lists first, then this control's ActionList, which
    ''' receives the designer so it can call members such as setView and ConvertToTemplate.
    ''' </summary>
    Public Overrides ReadOnly Property ActionLists() As System.ComponentModel.Design.DesignerActionListCollection
        Get
            Dim ActionListCollection As New System.ComponentModel.Design.DesignerActionListCollection
            ActionListCollection.AddRange(MyBase.ActionLists)
            ActionListCollection.Add(New ActionList(Me))
            Return ActionListCollection
        End Get
    End Property

    Public Overrides ReadOnly Property AutoFormats() As System.Web.UI.Design.DesignerAutoFormatCollection
        Get
            ' The presets are created once and listed in this order. Each is named by its
            ' AutoFormatStyle constant, the name setStyle matches.
            If (Me._autoFormats Is Nothing) Then
                Me._autoFormats = New System.Web.UI.Design.DesignerAutoFormatCollection
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.removeFormatting))
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.elegant))
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.classic))
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.simple))
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.professional))
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.autumn))
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.oceanica))
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.brownSugar))
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.slate))
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.sandAndSky))
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.rainyDay))
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.mistyLilac))
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.blackAndBlue))
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.midnight))
                Me._autoFormats.Add(New MembershipManagerAutoFormat(AutoFormatStyle.sunflower))
            End If
            Return Me._autoFormats
        End Get
    End Property


#End Region

    ''' <summary>
    ''' Shows the about box modally and disposes it once it has closed.
    ''' </summary>
    Friend Sub ShowAbout()
        Dim dlg As New AboutBox()
        dlg.ShowDialog()
        dlg.Dispose()
    End Sub

End Class
End Namespace
