' Defines the event data for two notifications from MembershipManager: a change of view and the
' selection of a member. Both are created only inside this assembly, but their properties stay
' settable afterwards.
Namespace UI.WebControls

Public Class MembershipManagerViewChangeEventArgs
    Inherits EventArgs

    Private _view As MembershipManager.TemplateViews

    Friend Sub New(ByVal view As MembershipManager.TemplateViews)
        _view = view
    End Sub

    Public Property View() As MembershipManager.TemplateViews
        Get
            Return _view
        End Get
        Set(ByVal value As MembershipManager.TemplateViews)
            _view = value
        End Set
    End Property
End Class

Public Class MembershipManagerUserSelectedEventArgs
    Inherits EventArgs

    Private _user As System.Web.Security.MembershipUser

    Friend Sub New(ByVal user As System.Web.Security.MembershipUser)
        _user = user
    End Sub

    ''' <summary>
    ''' Carries the selected MembershipUser object itself, not a user name.
    ''' </summary>
    Public Property User() As System.Web.Security.MembershipUser
        Get
            Return _user
        End Get
        Set(ByVal value As System.Web.Security.MembershipUser)
            _user = value
        End Set
    End Property
End Class

End Namespace
