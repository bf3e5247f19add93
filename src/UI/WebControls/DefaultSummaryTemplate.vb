Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web.security
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace UI.WebControls
	''' <summary>
	''' The default summary layout is a single table in which a heading row, styled with padding, is
	''' followed by value rows that are indented. No control built here is kept in a field, so the
	''' IDs are the only way to reach a control after instantiation, and renaming one breaks any
	''' lookup that uses the old ID.
	''' </summary>
	Public NotInheritable Class DefaultSummaryTemplate
		Inherits TemplateBase

		Friend Sub New(ByVal parentControl As MembershipManager)
			MyBase.New(parentControl)
		End Sub

#Region " Style Helper Functions "
		''' <returns > a heading style that allows padding </returns>
		Private Function HeadingPanelStyle() As String
			' Uses the same padding injection as TitlePanelStyle, but starts from the heading
			' style, so the result depends on that style rendering a ";" followed by a closing
			' quote.
			Dim str As String = getStyleString(m_membershipManager.ViewPanelHeadingStyle)

			str = str.Replace(";""", String.Format(";padding:{0}""", MembershipManager.constants.BarPanelPadding))
			Return str
		End Function

		''' <returns > returns a style allowing padding of detail results </returns>
		Private Function DetailStyle() As String
			' A fixed indent sets the value rows apart from the heading rows. It does not depend
			' on the manager's styles.
			Return "style=""padding-left:10px;"""
		End Function
#End Region

#Region " InstantiateIn() Method "

		''' <summary>
		''' Builds the entire summary inside one panel and only attaches the panel to the container
		''' at the end. The table, row, cell and div fragments are plain literal text that nothing
		''' validates, so every begin fragment must keep a matching end fragment in reverse order,
		''' or the page gets broken HTML.
		''' </summary>
		Public Overrides Sub InstantiateIn(ByVal container As System.Web.UI.Control)
			Dim summaryPanel As Panel = GetPanel("SummaryPanel")
			summaryPanel.ApplyStyle(m_membershipManager.ViewPanelStyle)
			summaryPanel.Controls.Add(getDiv(TitlePanelStyle))           'begin title bar div
			' A LiteralControl renders its text without encoding, so any markup in SummaryTitle
			' reaches the page unchanged.
			summaryPanel.Controls.Add(New LiteralControl(m_membershipManager.SummaryTitle))
			summaryPanel.Controls.Add(endDiv)                                'end title bar div

			summaryPanel.Controls.Add(getDiv(ContentPanelStyle))         'begin content area

			summaryPanel.Controls.Add(getTable("style=""width:auto;""", 3))    'Begin outer table

			summaryPanel.Controls.Add(getRow)                            'begin Cancel Row
			summaryPanel.Controls.Add(getCell("align=""right"""))
			' CausesValidation is False, so clicking this link posts back without running the page
			' validators. The same holds for every link button in this panel.
			summaryPanel.Controls.Add(GetLinkButton("DeleteMemberLinkButton", m_membershipManager.DeleteMemberLinkText, False))           'end Cancel link cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end Cancel Row

			summaryPanel.Controls.Add(getRow)                            'begin  UserName Heading Row
			summaryPanel.Controls.Add(getCell(HeadingPanelStyle))
			summaryPanel.Controls.Add(New LiteralControl(m_membershipManager.UserNameHeading))   'begin  UserName Heading cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end  UserName Heading Row

			summaryPanel.Controls.Add(getRow)                            'begin UserName Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin UserName value cell
			' The label starts with this default text, which stays visible until other code sets
			' the label's Text.
			summaryPanel.Controls.Add(GetLabel("UserNameLabel", "Sample Username"))
			' A single plain space separates the value from its link, and the browser may collapse
			' it with other whitespace.
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLinkButton("ChangeUserNameLinkButton", m_membershipManager.ChangeLinkText, False))           'end UserName Value cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end UserName Value Row

			summaryPanel.Controls.Add(getRow)                            'begin  Email Address Heading Row
			summaryPanel.Controls.Add(getCell(HeadingPanelStyle))
			summaryPanel.Controls.Add(New LiteralControl(m_membershipManager.EmailAddressHeading))   'begin  Email Address Heading cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end  Email Address Heading Row

			summaryPanel.Controls.Add(getRow)                            'begin Email Address Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin Email Address value cell
			summaryPanel.Controls.Add(GetLabel("EmailLabel", "Sample@sample.com"))
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLinkButton("ChangeEmailLinkButton", m_membershipManager.ChangeLinkText, False))           'end Email Address value cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end Email Address Value Row

			summaryPanel.Controls.Add(getRow)                            'begin  Roles Heading Row
			summaryPanel.Controls.Add(getCell(HeadingPanelStyle))
			summaryPanel.Controls.Add(New LiteralControl(m_membershipManager.RolesHeading))   'begin  Roles Heading cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end  Roles Heading Row

			summaryPanel.Controls.Add(getRow)                            'begin Roles Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin Roles value cell
			summaryPanel.Controls.Add(GetLabel("RolesLabel", "Administrator, Power User"))
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLinkButton("EditRolesLinkButton", m_membershipManager.ChangeLinkText, False))           'end Roles value cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end Roles Value Row

			summaryPanel.Controls.Add(getRow)                            'begin  Status Heading Row
			summaryPanel.Controls.Add(getCell(HeadingPanelStyle))
			summaryPanel.Controls.Add(New LiteralControl(m_membershipManager.StatusHeading))   'begin  Status Heading cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end  Status Heading Row

			summaryPanel.Controls.Add(getRow)                            'begin IsApproved Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin IsApproved value cell
			summaryPanel.Controls.Add(GetLabel("IsApprovedLabel", "Approved"))
			summaryPanel.Controls.Add(getSpacer(1))
			' Unlike the other links, this link text is fixed here and is not taken from the
			' manager.
			summaryPanel.Controls.Add(GetLinkButton("ChangeApprovedLinkButton", "Disapprove", False))           'end IsApproved value cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end IsApproved Value Row

			summaryPanel.Controls.Add(getRow)                            'begin CreatedDate Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin CreatedDate value cell
			summaryPanel.Controls.Add(GetLabel("CreationDatePromptLabel", "Created"))
			summaryPanel.Controls.Add(getSpacer(1))
			' Now.ToString gives the server's local time at the moment the controls are built,
			' formatted with the current culture.
			summaryPanel.Controls.Add(GetLabel("CreationDateLabel", Now.ToString))
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'End CreatedDate Value Row

			summaryPanel.Controls.Add(getRow)                            'begin LastLockoutDate Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin LastLockoutDate value cell
			summaryPanel.Controls.Add(GetLabel("LastLockoutDateLabel", "Not Locked Out"))
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLinkButton("ChangeLockedoutLinkButton", "lock out", False))           'end LastLockoutDate value cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end LastLockoutDate Value Row

			summaryPanel.Controls.Add(getRow)                            'begin  Activity Heading Row
			summaryPanel.Controls.Add(getCell(HeadingPanelStyle))
			summaryPanel.Controls.Add(New LiteralControl(m_membershipManager.ActivityHeading))   'begin  Activity Heading cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end  Activity Heading Row

			summaryPanel.Controls.Add(getRow)                            'begin LastLoginDate Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin LastLoginDate value cell
			summaryPanel.Controls.Add(GetLabel("LastLoginDatePromptLabel", "Last Login"))
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLabel("LastLoginDateLabel", Now.ToString))
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLabel("IsOnlineLabel", "Currently online"))
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end LastLoginDate Value Row

			summaryPanel.Controls.Add(getRow)                            'begin LastActivityDate Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin LastActivityDate value cell
			summaryPanel.Controls.Add(GetLabel("LastActivityDatePromptLabel", "Last Activity"))
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLabel("LastActivityDateLabel", Now.ToString))
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end LastActivityDate Value Row

			summaryPanel.Controls.Add(getRow)                            'begin  Password Heading Row
			summaryPanel.Controls.Add(getCell(HeadingPanelStyle))
			summaryPanel.Controls.Add(New LiteralControl(m_membershipManager.PasswordHeading))   'begin  Password Heading cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end  Password Heading Row

			summaryPanel.Controls.Add(getRow)                            'begin Password Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin Password value cell
			summaryPanel.Controls.Add(GetLabel("PasswordPromptLabel", m_membershipManager.PasswordPrompt))
			summaryPanel.Controls.Add(getSpacer(1))
			' This label only shows fixed asterisks and never reads a password value.
			summaryPanel.Controls.Add(GetLabel("PasswordLabel", "******"))
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLabel("PasswordFormatLabel", "(encrypted)"))
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLinkButton("ChangePasswordLinkButton", m_membershipManager.ChangeLinkText, False))           'end Password value cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end Password Value Row

			summaryPanel.Controls.Add(getRow)                            'begin LastPasswordChangedDate Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin LastPasswordChangedDate value cell
			summaryPanel.Controls.Add(GetLabel("LastPasswordChangedDatePromptLabel", m_membershipManager.LastPasswordChangedPrompt))
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLabel("LastPasswordChangedDateLabel", Now.ToString))
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end LastPasswordChangedDate Value Row

			summaryPanel.Controls.Add(getRow)                            'begin FailedPasswordAttemptCount Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin FailedPasswordAttemptCount value cell
			summaryPanel.Controls.Add(GetLabel("FailedPasswordAttemptCountPromptLabel", m_membershipManager.FailedPasswordAttemptsPrompt))
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLabel("FailedPasswordAttemptCountLabel", "0"))
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end FailedPasswordAttemptCount Value Row

			summaryPanel.Controls.Add(getRow)                            'begin  QA Heading Row
			summaryPanel.Controls.Add(getCell(HeadingPanelStyle))
			summaryPanel.Controls.Add(New LiteralControl(m_membershipManager.QAHeading))   'begin  QA Heading cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end  QA Heading Row

			summaryPanel.Controls.Add(getRow)                            'begin PasswordQuestion Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin PasswordQuestion value cell
			summaryPanel.Controls.Add(GetLabel("PasswordQuestionPromptLabel", m_membershipManager.PasswordQuestionPrompt))
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLabel("PasswordQuestionLabel", "Sample Question"))
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLinkButton("ChangeQALinkButton", m_membershipManager.ChangeLinkText, False))           'end PasswordQuestion value cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end PasswordQuestion Value Row

			summaryPanel.Controls.Add(getRow)                            'begin PasswordAnswer Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin PasswordAnswer value cell
			summaryPanel.Controls.Add(GetLabel("PasswordAnswerPromptLabel", m_membershipManager.PasswordAnswerPrompt))
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLabel("PasswordAnswerLabel", "*****"))
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end  PasswordAnswer Value Row

			summaryPanel.Controls.Add(getRow)                            'begin FailedPasswordAnswerAttemptCount Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin FailedPasswordAnswerAttemptCount value cell
			summaryPanel.Controls.Add(GetLabel("FailedPasswordAnswerAttemptCountPromptLabel", m_membershipManager.FailedPasswordAnswerAttemptsPrompt))
			summaryPanel.Controls.Add(getSpacer(1))
			summaryPanel.Controls.Add(GetLabel("FailedPasswordAnswerAttemptCountLabel", "0"))
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end FailedPasswordAnswerAttemptCount Value Row

			summaryPanel.Controls.Add(getRow)                            'begin  Comments Heading Row
			summaryPanel.Controls.Add(getCell(HeadingPanelStyle))
			summaryPanel.Controls.Add(New LiteralControl(m_membershipManager.CommentsHeading))   'begin  Comments Heading cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end  Comments Heading Row

			summaryPanel.Controls.Add(getRow)                            'begin CommentsEdit Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin CommentsEdit value cell
			summaryPanel.Controls.Add(GetLinkButton("EditCommentsLinkButton", m_membershipManager.ChangeLinkText, False))
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end CommentsEdit Value Row

			summaryPanel.Controls.Add(getRow)                            'begin Comments Value Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin Comments value cell
			' Label text is rendered without HTML encoding, so these br tags become line breaks,
			' and the same is true of any text assigned to this label later.
			summaryPanel.Controls.Add(GetLabel("CommentLabel", "Sample comments displayed here<br/>Sample comments displayed here<br/>Sample comments displayed here"))
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end Comments Value Row

			summaryPanel.Controls.Add(getRow)                            'begin  User ID Heading Row
			summaryPanel.Controls.Add(getCell(HeadingPanelStyle))
			' Unlike the other headings, this heading text is fixed here and is not taken from the
			' manager.
			summaryPanel.Controls.Add(New LiteralControl("User ID"))   'begin  User ID readonly cell
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end  User ID Heading Row

			summaryPanel.Controls.Add(getRow)                            'begin User ID Row
			summaryPanel.Controls.Add(getCell(DetailStyle))              'begin UserID cell
			summaryPanel.Controls.Add(GetLabel("UserIDLabel", "00fe4ad7-d72e-4238-99d8-8e5e2b152497"))
			summaryPanel.Controls.Add(endCell)
			summaryPanel.Controls.Add(endRow)                            'end  User ID Row

			' This closes the outer table and the content div in reverse order of opening. The
			' title div was closed earlier.
			summaryPanel.Controls.Add(endTable)                              'end Outer Table
			summaryPanel.Controls.Add(endDiv)                                'end content area

			' The panel is attached only after all its children are in place.
			container.Controls.Add(summaryPanel)
		End Sub

#End Region

	End Class

End Namespace
