' Builds the markup for the MembershipManager's templates: the abstract base holds the parent
' control, shared factories create named web controls and raw HTML tag literals, and style helpers
' turn the parent's Style objects into attribute strings. A derived template overrides
' InstantiateIn and adds controls in document order, so every opening tag literal must be followed
' later by its matching closing literal for the HTML to nest. The style helpers read the parent's
' properties at call time, so they reflect the parent's current settings.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web.security
Imports System.Web.UI.WebControls
Imports System.Web.UI

Namespace UI.WebControls

#Region " Template Base  "

	''' <summary>
	''' Derived templates reach the parent's headings, link texts and styles through
	''' m_membershipManager, which the constructor sets.
	''' </summary>
	Public MustInherit Class TemplateBase
		Implements ITemplate

		Protected m_membershipManager As MembershipManager
		''' <summary>
		''' The instance style helpers dereference the stored parent, so a template built with
		''' Nothing fails when those helpers run.
		''' </summary>
		Friend Sub New(ByVal parentControl As MembershipManager)
			m_membershipManager = parentControl
		End Sub

		''' <summary>
		''' The base adds nothing to the container; only an override produces markup.
		''' </summary>
		Public Overridable Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
		End Sub

#Region " Token Generation Shortcuts "
		''' <returns > an instance of a panel (control) with the sepecified ID </returns>
		Friend Shared Function GetPanel(ByVal ID As String) As Panel
			Dim tmp As New Panel
			tmp.ID = ID

			Return tmp
		End Function

		''' <returns > an instance of a label (control) with the specified ID </returns>
		Friend Shared Function GetLabel(ByVal ID As String, ByVal defaultText As String) As Label
			Return GetLabel(ID, defaultText, String.Empty)
		End Function

		''' <returns > an instance of a label (control) with the specified ID </returns>
		Friend Shared Function GetLabel(ByVal ID As String, ByVal defaultText As String, ByVal associatedControlID As String) As Label
			Dim tmp As New Label
			tmp.ID = ID
			' A null or empty defaultText leaves Text at the Label's default rather than assigning
			' it.
			If Not String.IsNullOrEmpty(defaultText) Then
				'assign the default text if given (else its empty)
				tmp.Text = defaultText
			End If

			' When set, the Label renders as an HTML label tied to that control; when empty it
			' stays a plain span.
			If Not String.IsNullOrEmpty(associatedControlID) Then
				'set the ID of the associated control
				tmp.AssociatedControlID = associatedControlID
			End If

			Return tmp
		End Function

		'''<returns > a TextBox (Control) with the specified ID and default text value </returns>
		Friend Shared Function GetTextBox(ByVal ID As String, ByVal defaultText As String) As TextBox
			Dim tmp As New TextBox
			tmp.ID = ID
			If Not String.IsNullOrEmpty(defaultText) Then
				tmp.Text = defaultText
			End If

			Return tmp
		End Function

		'''<returns > a TextBox (Control) with the specified ID and default text value </returns>
		Friend Shared Function GetTextBox(ByVal ID As String, ByVal defaultText As String, ByVal textMode As System.Web.UI.WebControls.TextBoxMode, ByVal height As Unit, ByVal width As Unit) As TextBox
			Dim tmp As New TextBox
			tmp.ID = ID
			If Not String.IsNullOrEmpty(defaultText) Then
				tmp.Text = defaultText
			End If
			tmp.TextMode = textMode

			' A Unit whose Value is 0 or less, such as Unit.Empty, is skipped and the TextBox
			' keeps its default size.
			If height.Value > 0 Then
				tmp.Height = height
			End If

			If width.Value > 0 Then
				tmp.Width = width
			End If

			Return tmp
		End Function

		''' <summary>
		''' The result is typed Object, so callers must cast it to Button to reach Button members.
		''' </summary>
		Friend Shared Function GetButton(ByVal ID As String, ByVal text As String, ByVal causesValidation As Boolean) As Object
			Dim tmp As New Button
			tmp.ID = ID
			tmp.Text = text
			tmp.CausesValidation = causesValidation
			Return tmp
		End Function

		Friend Shared Function GetListBox(ByVal ID As String, ByVal height As Integer, ByVal width As Integer, ByVal causesValidation As Boolean) As ListBox
			Dim tmp As New ListBox
			' New Unit(Integer) is in pixels; a height or width of 0 or less leaves that dimension
			' unset.
			If height > 0 Then
				tmp.Height = New Unit(height)
			End If
			If width > 0 Then
				tmp.Width = New Unit(width)
			End If
			tmp.CausesValidation = causesValidation
			tmp.ID = ID
			Return tmp
		End Function

		Friend Shared Function GetCheckBox(ByVal ID As String, ByVal text As String, ByVal causesValidation As Boolean, ByVal checked As Boolean) As Object
			Dim tmp As New CheckBox
			tmp.ID = ID
			tmp.Text = text
			tmp.CausesValidation = causesValidation
			tmp.Checked = checked

			Return tmp
		End Function

		Friend Shared Function GetRequiredFieldValidator(ByVal ID As String, ByVal text As String, ByVal controlToValidate As String, ByVal errorMessage As String) As System.Web.UI.WebControls.RequiredFieldValidator
			Dim tmp As New RequiredFieldValidator
			tmp.ID = ID
			tmp.Text = text
			tmp.ControlToValidate = controlToValidate
			tmp.ErrorMessage = errorMessage
			tmp.ToolTip = errorMessage

			Return tmp
		End Function

		Friend Shared Function GetEmailValidator(ByVal ID As String, ByVal text As String, ByVal controlToValidate As String, ByVal errorMessage As String) As System.Web.UI.WebControls.RegularExpressionValidator
			Dim tmp As New RegularExpressionValidator
			tmp.ID = ID
			tmp.ControlToValidate = controlToValidate
			tmp.Text = text
			tmp.ErrorMessage = errorMessage
			tmp.ToolTip = errorMessage
			tmp.ValidationExpression = "\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"

			Return tmp
		End Function

		Friend Shared Function GetCompareValidator(ByVal ID As String, ByVal text As String, ByVal controlToValidate As String, ByVal controlToCompare As String, ByVal errorMessage As String) As System.Web.UI.WebControls.CompareValidator
			Dim tmp As New CompareValidator
			tmp.ID = ID
			tmp.Text = text
			' Both values are control IDs, resolved within the same naming container as the
			' validator.
			tmp.ControlToCompare = controlToCompare
			tmp.ControlToValidate = controlToValidate
			tmp.ErrorMessage = errorMessage
			tmp.ToolTip = errorMessage

			Return tmp
		End Function

		Friend Shared Function GetLinkButton(ByVal ID As String, ByVal text As String, ByVal causesValidation As Boolean) As LinkButton
			Dim tmp As New LinkButton()
			tmp.ID = ID
			tmp.Text = text
			tmp.CausesValidation = causesValidation

			Return tmp
		End Function
#End Region

#Region " Literal Control Generation Shortcuts "
		Friend Shared Function getSpacer(ByVal spaces As Integer) As LiteralControl
			Dim tmp As New LiteralControl
			' Exactly 1 gives an ordinary space, which the browser may collapse; any other count
			' gives that many &nbsp; entities, e.g. 3 yields three, and 0 or a negative count
			' yields empty text.
			If spaces = 1 Then
				tmp.Text = " "
			Else
				For index As Integer = 1 To spaces
					tmp.Text &= "&nbsp;"
				Next
			End If

			Return tmp
		End Function

#Region " Tables, Rows, Cells "
		Friend Shared Function getTable(ByVal style As String, ByVal cellpadding As Integer) As LiteralControl
			' {0} is the raw attribute text, {1} the padding and {2} a line break;
			' getTable("style=""width:auto;""", 3) yields a line break, <table cellpadding="3"
			' style="width:auto;">, then another line break. The style is inserted unencoded.
			Return New LiteralControl(String.Format("{2}<table cellpadding=""{1}"" {0}>{2}", style, cellpadding, vbCrLf))
		End Function

		Friend Shared Function endTable() As LiteralControl
			Return New LiteralControl(String.Format("{0}</table>{0}", vbCrLf))
		End Function

		Friend Shared Function getRow() As LiteralControl
			' An empty style still leaves a space inside the tag, as in "<tr >", which browsers
			' accept.
			Return getRow(String.Empty)
		End Function

		Friend Shared Function getRow(ByVal style As String) As LiteralControl
			Return New LiteralControl(String.Format("<tr {0}>{1}", style, vbCrLf))
		End Function

		''' <summary>
		''' Each end literal only emits a closing tag, so callers must add them in the reverse order
		''' of the matching openers.
		''' </summary>
		Friend Shared Function endRow() As LiteralControl
			Return New LiteralControl(String.Format("{0}</tr>{0}", vbCrLf))
		End Function

		Friend Shared Function getCell() As LiteralControl
			Return getCell(String.Empty)
		End Function

		Friend Shared Function getCell(ByVal style As String) As LiteralControl
			Return New LiteralControl(String.Format("<td {0}>{1}", style, vbCrLf))
		End Function

		Friend Shared Function endCell() As LiteralControl
			Return New LiteralControl(String.Format("{0}</td>{0}", vbCrLf))
		End Function
#End Region

#Region " Div tags "
		Friend Shared Function getDiv() As LiteralControl
			Return getDiv(String.Empty)
		End Function

		Friend Shared Function getDiv(ByVal style As String) As LiteralControl
			Return New LiteralControl(String.Format("{1}<div {0}>{1}", style, vbCrLf))
		End Function

		Friend Shared Function endDiv() As LiteralControl
			Return New LiteralControl(String.Format("{0}</div>{0}", vbCrLf))
		End Function
#End Region
#End Region

#Region " Style Generation helper functions "
		''' <returns > a string suitable for placing as a style attribute directly into a tag </returns>
		Protected Function ViewPanelStyle() As String
			Return getStyleString(m_membershipManager.ViewPanelStyle)
		End Function

		Protected Function ContentPanelStyle() As String
			' The padding comes from a fixed constant, not from the parent's styles.
			Return String.Format("style=""padding:{0};""", MembershipManager.constants.ViewPanelPadding)
		End Function

		Protected Function TitlePanelStyle() As String
			Dim str As String = getStyleString(m_membershipManager.ViewPanelTitleStyle)
			' Padding is added only when the string ends in ;" so for style="color:Red;" the
			' result is style="color:Red;padding:" followed by the constant and the closing quote,
			' while an empty style string gets no padding.
			str = str.Replace(";""", String.Format(";padding:{0}""", MembershipManager.constants.BarPanelPadding))
			Return str
		End Function

		''' <summary>
		''' Renders the opening tag of a throwaway Label that carries the style, then removes
		''' "&lt;span " and every "&gt;" so that only the attribute text is left. For example, a red
		''' fore color gives style="color:Red;", and a style with nothing set, whose tag is a bare
		''' "&lt;span&gt;", gives an empty string.
		''' </summary>
		Protected Shared Function getStyleString(ByVal stl As System.Web.UI.WebControls.Style) As String
			Dim stemp As New Label
			stemp.MergeStyle(stl)
			Dim sb As New System.Text.StringBuilder
			Dim sw As New System.IO.StringWriter(sb)
			Dim w As New HtmlTextWriter(sw)
			stemp.RenderBeginTag(w)
			' Closing the writers first makes sure all rendered text is in sb before it is
			' stripped.
			w.Close()
			sw.Close()
			sb.Replace("<span ", "")
			' Covers the bare "<span" that remains when the style set no attributes.
			sb.Replace("<span", "")
			sb.Replace(">", "")
			Return sb.ToString
		End Function

#End Region
	End Class

#End Region

End Namespace
