' Supplies the smart-tag items for the MembershipManager designer: a view picker, a template
' command and an About command, each of which hands its work to the owning designer.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms.Design
Imports System.Web.UI.Design

Namespace UI.WebControls

    Public Class ActionList
        Inherits DesignerActionList

        Private _parent As MembershipManagerDesigner

        Sub New(ByVal parent As MembershipManagerDesigner)
            MyBase.New(parent.Component)
            _parent = parent
        End Sub

        ''' <summary>
        ''' Items name their targets as strings, which the designer framework resolves against this
        ''' class's View property and its private methods, so renaming any of them breaks the
        ''' matching item.
        ''' </summary>
        Public Overrides Function GetSortedActionItems() As System.ComponentModel.Design.DesignerActionItemCollection
            Dim items As New DesignerActionItemCollection

            ' Views
            items.Add(New DesignerActionPropertyItem("View", "Views:", "misc", "Display View"))

            'Templates
            If Me._parent.HaveTemplate() Then
                ' Reset appears only when the designer reports a template; otherwise Convert to
                ' Template appears in its place.
                items.Add(New DesignerActionMethodItem(Me, "Reset", "Reset", "misc", True))
            Else
                items.Add(New DesignerActionMethodItem(Me, "ConvertToTemplate", "Convert to Template", "misc", True))
            End If

            ' About
            items.Add(New DesignerActionMethodItem(Me, "About", "About", String.Empty, True))

            Return items
        End Function

        Private Sub ConvertToTemplate()
            Me._parent.ConvertToTemplate()
        End Sub

        Private Sub Reset()
            Me._parent.ResetTemplate()
        End Sub

        Public Property View() As MembershipManager.TemplateViews
            Get
                ' View reads the current view straight from the component, but writes go through
                ' the designer's setView.
                Return CType(CType(Me._parent.Component, MembershipManager).CurrentView, MembershipManager.TemplateViews)
            End Get
            Set(ByVal value As MembershipManager.TemplateViews)
                Me._parent.setView(value)
            End Set
        End Property

        Private Sub About()
            Me._parent.ShowAbout()
        End Sub

    End Class
End Namespace
