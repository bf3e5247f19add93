Imports System.Data.SqlClient
Imports System.Web.Security
Imports System.Web.Configuration
Imports System.Web.HttpContext
Imports System.Configuration
Imports System.Text
Imports System.IO
Imports EldaFen.Web.Security.MembershipSupport.SqlHelper


Namespace Security

''' <summary>
''' Extends the standard SQL membership provider with shared helpers that pick a provider by name
''' (the default when the name is empty), load a user by ID or name, change one field such as email,
''' approval or comments, and save it with UpdateUser. Other helpers work around the provider: they
''' read the stored password, format and salt through membership stored procedures, and call custom
''' procedures that are created on first use and remembered in application state. The password
''' helpers chain together: GuessPassword supplies the current password to the change methods, and
''' ResetPassword unlocks the user, reads the stored state through GetMembershipUserEx, then
''' ChangePasswordFormat rewrites the format, password and question/answer. Connection strings are
''' resolved from the default membership provider's configuration and cached after the first lookup.
''' EmailCredentials mails a user name and recovered password, using a template file or built-in
''' text.
''' </summary>
Public Class SqlMembershipProvider : Inherits System.Web.Security.SqlMembershipProvider

#Region "Stored Procedures"
    ''' <summary>
    ''' Procedure names passed to SqlHelper by name; GetMembershipUserEx calls the
    ''' GetPasswordWithFormat one and ChangePasswordFormat calls the ResetPassword one.
    ''' </summary>
    Private Const aspnet_Membership_GetPasswordWithFormat As String = "aspnet_Membership_GetPasswordWithFormat"
    Private Const aspnet_Membership_ChangePasswordQuestionAndAnswer As String = "aspnet_Membership_ChangePasswordQuestionAndAnswer"
    Private Const aspnet_Membership_ResetPassword As String = "aspnet_Membership_ResetPassword"
    Private Const aspnet_Membership_SetPassword As String = "aspnet_Membership_SetPassword"
#End Region

    ''' <summary>
    ''' Filled by Initialize from this provider instance's own connectionStringName; the shared
    ''' helpers do not read it and resolve their connection through getConnectionString instead.
    ''' </summary>
    Private _connectionString As String

    Public Overrides Sub Initialize(ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection)
        'set the private connectionstring variable to the string in config or the default string
        Dim connectionStringName As String = CStr(config("connectionStringName"))
        ' The name is read before MyBase.Initialize processes the same config collection. A name
        ' with no matching connectionStrings entry makes the lookup return Nothing, so reading
        ' ConnectionString then throws.
        If Not String.IsNullOrEmpty(connectionStringName) Then _connectionString = ConfigurationManager.ConnectionStrings(connectionStringName).ConnectionString

        MyBase.Initialize(name, config)
    End Sub

    ''' <summary>
    ''' Decides which provider every shared helper works against: a null or empty name gives
    ''' Membership.Provider, a configured name gives that provider, and an unknown name throws
    ''' rather than falling back to the default.
    ''' </summary>
    Private Shared Function GetMembershipProvider(ByVal providerName As String) As MembershipProvider
        If Not String.IsNullOrEmpty(providerName) Then
            ' Attempt to retrieve provider
            Dim provider As MembershipProvider = Membership.Providers(providerName)
            If provider Is Nothing Then
                ' Throw error if specified provider not availale
                Throw New Exception(String.Format("Invalid provider name ""{0}"" specified in the ProviderName property of MembershipManager control", providerName))
            Else
                Return provider
            End If
        End If
        ' If provider not specified, retrieve default
        Return Membership.Provider
    End Function

    ''' <summary>
    ''' Reads the connectionStringName attribute of the provider marked as default in
    ''' system.web/membership. Any failure, such as no default entry or no such attribute, is
    ''' swallowed and yields Nothing, which getConnectionString treats as "use the first connection
    ''' string".
    ''' </summary>
    Private Shared Function getConnectionStringName() As String
        Dim name As String = Nothing
        Try
            Dim membershipSection As MembershipSection = CType(WebConfigurationManager.GetSection("system.web/membership"), MembershipSection)
            If Not IsNothing(membershipSection) Then name = membershipSection.Providers.Item(membershipSection.DefaultProvider).Parameters("connectionStringName")
        Catch ex As Exception
        End Try
        Return name
    End Function

    Private Shared Function getConnectionString() As String
        ' A Static local keeps its value across calls of this shared function, so the lookup runs
        ' once and later calls return the cached string.
        Static s_connectionString As String = Nothing
        If IsNothing(s_connectionString) Then
            Dim connectionStrings As ConnectionStringSettingsCollection = ConfigurationManager.ConnectionStrings
            Dim connectionStringName As String = getConnectionStringName()

            ' With no connection strings at all there is nothing to fall back on, so the
            ' configuration is reported as broken here.
            If connectionStrings.Count = 0 Then Throw New ConfigurationErrorsException("QD SqlMembershipProvider requires a connection String in Web.Config")
            ' Prefers the default provider's named string; if that name is missing or absent from
            ' the collection, the first entry of the merged ConnectionStrings collection is used
            ' instead.
            If Not IsNothing(connectionStringName) AndAlso Not IsNothing(connectionStrings(connectionStringName)) Then
                s_connectionString = connectionStrings(connectionStringName).ConnectionString
            Else
                s_connectionString = connectionStrings(0).ConnectionString
            End If
        End If
        Return s_connectionString
    End Function

    Public Shared Function GetUser(ByVal userID As Guid, ByVal providerName As String) As MembershipUser
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)

        Return provider.GetUser(userID, False)
    End Function

    ''' <summary>
    ''' Membership.GetUser with no arguments reads the currently authenticated user; an anonymous
    ''' request gets Nothing and so an empty string here.
    ''' </summary>
    Public Shared Function CurrentUserName() As String
        Dim user As MembershipUser = Membership.GetUser

        If Not user Is Nothing Then Return user.UserName
        Return String.Empty
    End Function

    Public Shared Function CurrentUserEmail() As String
        Dim user As MembershipUser = Membership.GetUser
        If Not user Is Nothing Then
            Return user.Email
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' ProviderUserKey is an Object that is converted to Guid on return; with no signed-in user
    ''' Nothing is returned, which a Guid function turns into the default Guid.
    ''' </summary>
    Public Shared Function CurrentUserID() As Guid
        Dim user As MembershipUser = Membership.GetUser
        If Not user Is Nothing Then
            Return user.ProviderUserKey
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up through the default provider only, while the overload below takes a provider name.
    ''' The False argument asks the provider not to mark the user as online.
    ''' </summary>
    Public Shared Function GetUserID(ByVal username As String) As Guid
        Dim user As MembershipUser = Membership.GetUser(username, False)

        If Not IsNothing(user) Then Return user.ProviderUserKey
        Return Nothing
    End Function

    Public Shared Function GetUserID(ByVal userName As String, ByVal providerName As String) As Guid
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        Dim user As MembershipUser = provider.GetUser(userName, False)

        If user Is Nothing Then
            Return Nothing
        End If

        Return user.ProviderUserKey
    End Function

    ''' <summary>
    ''' Like the other helpers keyed by user ID, an unknown ID throws instead of returning Nothing.
    ''' </summary>
    Public Shared Function GetEmail(ByVal userID As Guid, ByVal providerName As String) As String
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        Dim user As MembershipUser = provider.GetUser(userID, False)
        If user Is Nothing Then
            Throw New Exception("Invalid User ID provided to aspNetUser.GetEmail.")
        Else
            Return user.Email
        End If
    End Function

    ''' <summary>
    ''' The change is made on the in-memory MembershipUser and only reaches the store through
    ''' UpdateUser, so the comment append must happen before that call. Empty comments skip the
    ''' append.
    ''' </summary>
    Public Shared Sub SetEmail(ByVal userID As Guid, ByVal emailAddress As String, ByVal comments As String, ByVal timeStampComments As Boolean, ByVal providerName As String)
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        Dim user As MembershipUser = provider.GetUser(userID, False)

        If user Is Nothing Then
            Throw New Exception("Invalid User ID provided to aspNetUser.SetEmail.")
        Else
            user.Email = emailAddress
            If Not String.IsNullOrEmpty(comments) Then AppendComments(user, comments, timeStampComments)
            provider.UpdateUser(user)
        End If
    End Sub

    ''' <summary>
    ''' provider.UnlockUser writes the lockout reset itself; the following UpdateUser is what saves
    ''' any appended comment.
    ''' </summary>
    Public Shared Sub UnlockUser(ByVal userID As Guid, ByVal comments As String, ByVal timeStampComments As Boolean, ByVal providerName As String)
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        Dim user As MembershipUser = provider.GetUser(userID, False)

        If user Is Nothing Then
            Throw New Exception("Invalid User ID provided to aspNetUser.UnlockUser.")
        Else
            provider.UnlockUser(user.UserName)
            If Not String.IsNullOrEmpty(comments) Then AppendComments(user, comments, timeStampComments)
            provider.UpdateUser(user)
        End If
    End Sub

    ''' <summary>
    ''' Unlike SetEmail, comments are appended even when empty, so an empty value still adds a line
    ''' break after existing text and, with addTimeStamp, a bare time stamp.
    ''' </summary>
    Public Shared Sub SetApproved(ByVal userID As Guid, ByVal Approved As Boolean, ByVal comments As String, ByVal addTimeStamp As Boolean, ByVal providerName As String)
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        Dim user As MembershipUser = provider.GetUser(userID, False)

        If user Is Nothing Then
            Throw New Exception("Invalid User ID provided to aspNetUser.SetApproved.")
        Else
            AppendComments(user, comments, addTimeStamp)
            user.IsApproved = Approved
            provider.UpdateUser(user)
        End If
    End Sub

    ''' <summary>
    ''' The comment is chosen from the state before the flip: an approved user gets
    ''' disapprovedComment and becomes unapproved, and the reverse for an unapproved user.
    ''' </summary>
    Public Shared Sub ToggleApproved(ByVal UserID As Guid, ByVal approvedComment As String, ByVal disapprovedComment As String, ByVal addTimeStamp As Boolean, ByVal providerName As String)
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        Dim user As MembershipUser = provider.GetUser(UserID, False)

        If user Is Nothing Then
            Throw New Exception("Invalid User ID provided to aspNetUser.ToggleApproved.")
        Else
            If user.IsApproved Then
                AppendComments(user, disapprovedComment, addTimeStamp)
            Else
                AppendComments(user, approvedComment, addTimeStamp)
            End If
            user.IsApproved = Not user.IsApproved
            provider.UpdateUser(user)
        End If
    End Sub

    Public Shared Function GetComments(ByVal userID As Guid, ByVal providerName As String) As String
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        Dim user As MembershipUser = provider.GetUser(userID, False)
        If user Is Nothing Then
            Throw New Exception("Invalid User ID provided to aspNetUser.GetComments.")
        Else
            Return user.Comment
        End If
    End Function

    ''' <summary>
    ''' Replaces the whole comment field; AppendComments keeps the existing text.
    ''' </summary>
    Public Shared Sub SetComments(ByVal userID As Guid, ByVal Comments As String, ByVal providerName As String)
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        Dim user As MembershipUser = provider.GetUser(userID, False)

        If user Is Nothing Then
            Throw New Exception("Invalid User ID provided to aspNetUser.SetComments.")
        Else
            user.Comment = Comments
            provider.UpdateUser(user)
        End If
    End Sub

    ''' <summary>
    ''' Builds the new comment as the existing text, a line break, then the new text, optionally
    ''' prefixed with the local time. Example: existing "Joined" and comments "Email changed" with a
    ''' time stamp give "Joined", a newline, then "&lt;Now.ToString&gt;: Email changed". It only
    ''' edits the object; callers persist with UpdateUser.
    ''' </summary>
    Private Shared Sub AppendComments(ByVal user As MembershipUser, ByVal comments As String, ByVal addTimeStamp As Boolean)
        Dim sb As StringBuilder = New StringBuilder

        ' With no existing comment the line break is skipped, so the first entry starts the field.
        If Not String.IsNullOrEmpty(user.Comment) Then
            sb.AppendLine(user.Comment)
        End If
        If addTimeStamp Then
            sb.Append(Now.ToString & ": " & comments)
        Else
            sb.Append(comments)
        End If
        user.Comment = sb.ToString
    End Sub

    ''' <summary>
    ''' Public entry that loads the user, appends through the private overload above and saves in
    ''' one step.
    ''' </summary>
    Public Shared Sub AppendComments(ByVal userID As Guid, ByVal comments As String, ByVal addTimeStamp As Boolean, ByVal providerName As String)
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        Dim user As MembershipUser = provider.GetUser(userID, False)

        If user Is Nothing Then
            Throw New Exception("Invalid User ID provided to aspNetUser.AppendComments.")
        Else
            AppendComments(user, comments, addTimeStamp)
            provider.UpdateUser(user)
        End If
    End Sub

    ''' <summary>
    ''' Maps an application-relative path such as "~/mail/reminder.txt" to "mail\reminder.txt" under
    ''' the application's physical folder and reads it. A null name, a missing file or any read
    ''' error gives an empty builder, which EmailCredentials takes as the signal to use its built-in
    ''' text.
    ''' </summary>
    Private Shared Function GetTemplateContents(ByVal templateFileName As String) As StringBuilder
        Dim templateContents As New StringBuilder
        Dim tempReader As StreamReader = Nothing

        Try
            If Not IsNothing(templateFileName) Then
                templateFileName = templateFileName.Replace("~", String.Empty)
                templateFileName = templateFileName.Replace("/", "\")
                ' Path.Combine returns the second part alone when it starts with a separator, so
                ' the leading backslash is removed to keep the application path.
                If templateFileName.StartsWith("\") Then templateFileName = templateFileName.Substring(1)
                templateFileName = Path.Combine(Current.Request.PhysicalApplicationPath, templateFileName)

                If File.Exists(templateFileName) Then
                    tempReader = New StreamReader(templateFileName)
                    templateContents.Append(tempReader.ReadToEnd)
                End If

            End If
        Catch ex As Exception
        Finally
            ' Finally closes the reader whether the read succeeded or its exception was swallowed.
            If Not IsNothing(tempReader) Then
                tempReader.Close()
            End If
        End Try
        Return templateContents
    End Function

    ''' <summary>
    ''' Finds the user name for the address, tries to recover the password, fills the template and
    ''' mails it. When retrieval is disabled, sendIfLookupDisabled decides between throwing and
    ''' sending with a "-Unknown-" placeholder.
    ''' </summary>
    Public Shared Sub EmailCredentials(ByVal eMailAddress As String, ByVal templateFileName As String, ByVal fromEmail As String, ByVal sendIfLookupDisabled As Boolean, ByVal providerName As String)
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)

        Dim userName As String = provider.GetUserNameByEmail(eMailAddress)

        If userName Is Nothing Then
            Throw New Exception("No user found for this Email")
        Else
            Dim pwd As String = Nothing

            If provider.EnablePasswordRetrieval Then
                ' GuessPassword can itself throw, for example for an encrypted password without a
                ' machine key, and that exception reaches the caller unchanged.
                pwd = GuessPassword(userName, providerName)
            Else
                'if we are being called from MembershipManager.FindUsers or context.GetUserByName no attempt to 
                'retrieve password will be made
                If Not sendIfLookupDisabled Then Throw New Exception("Password Retrieval is disabled.")
            End If

            ' pwd is still Nothing only on the path where retrieval is disabled and sending was
            ' allowed.
            If pwd Is Nothing Then pwd = "-Unknown-"

            Dim templateContents As StringBuilder = GetTemplateContents(templateFileName)

            If templateContents.Length = 0 Then
                templateContents.AppendLine("Hello.")
                templateContents.AppendLine("This is to remind you that your login credentials are:")
                templateContents.AppendLine()
                templateContents.AppendLine("User Name: <%UserName%>")
                templateContents.AppendLine("Password: <%Password%>")
                templateContents.AppendLine()
                templateContents.AppendLine("Please return to our web site and try logging in again.")
                templateContents.AppendLine()
                templateContents.AppendLine("Best Regards,")
                templateContents.AppendLine()
                templateContents.AppendLine("Your Support Team")
            End If
            ' Placeholders are replaced in a loaded template and in the default text alike, so
            ' custom templates must use the same <%UserName%> and <%Password%> markers.
            templateContents.Replace("<%UserName%>", userName)
            templateContents.Replace("<%Password%>", pwd)
            Try
                'scenario: a developer calls Membership.EmailCredentials directly without in config pointing to settings.fromEmailAddressUsedWhenMailing
                If String.IsNullOrEmpty(fromEmail) Then fromEmail = SysEmail.service
                Emailer.sendMail(eMailAddress, "Your Login Credentials", templateContents.ToString, fromEmail)
            Catch ex As Exception
                ' Any failure while choosing the sender or sending is replaced by this fixed
                ' message without the inner exception.
                Throw New Exception("Unable to send mail. Please try again later")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Selects the filter FindUsers applies; Unapproved is served by FindUnapprovedUsers rather
    ''' than the provider.
    ''' </summary>
    Public Enum findMode
        Email
        UserName
        Unapproved
    End Enum

    'the purpose of this overload is to pass a ref value to GetAllUsers
    'the lack of a ref variable returns the number of records that meet criteria
    Public Shared Function FindUsers(ByVal mode As findMode, ByVal searchKey As String, ByVal maximumRows As Integer, ByVal startRowIndex As Integer, ByRef totalRecords As Integer) As MembershipUserCollection


        ' Unapproved mode ignores searchKey and reads through the custom procedure on the resolved
        ' default connection string.
        If mode = findMode.Unapproved Then
            Return FindUnapprovedUsers(String.Empty, maximumRows, startRowIndex, totalRecords)
        End If

        Dim provider As MembershipProvider = GetMembershipProvider(String.Empty)
        Dim userList As MembershipUserCollection = Nothing
        Dim pageIndex As Integer
        ' A page size of zero would divide by zero below, so it becomes 10.
        If maximumRows = 0 Then maximumRows = 10

        ' Converts a row offset into the page number the provider expects, e.g. startRowIndex 20
        ' with maximumRows 10 gives page 2.
        pageIndex = CInt(startRowIndex / maximumRows)

        If Not String.IsNullOrEmpty(searchKey) Then
            ' Wraps the key in % wildcards for a contains match, e.g. "smith" becomes "%smith%"; a
            ' key that already holds % is used as given so callers can shape the pattern.
            If Not searchKey.Contains("%") Then searchKey = String.Format("%{0}%", searchKey)
        End If

        ' An empty key in Email or UserName mode falls through to GetAllUsers.
        If mode = findMode.Email And Not String.IsNullOrEmpty(searchKey) Then
            userList = provider.FindUsersByEmail(searchKey, pageIndex, maximumRows, totalRecords)
        ElseIf mode = findMode.UserName And Not String.IsNullOrEmpty(searchKey) Then
            userList = provider.FindUsersByName(searchKey, pageIndex, maximumRows, totalRecords)
        Else
            userList = provider.GetAllUsers(pageIndex, maximumRows, totalRecords)
        End If

        Return userList
    End Function

    'returns a list of all users awaiting approval, paged..
    Public Shared Function FindUnapprovedUsers(ByVal ConnectionString As String, ByVal maximumRows As Integer, ByVal startRowIndex As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
        ' An empty connection string means the one resolved from the default membership provider.
        If String.IsNullOrEmpty(ConnectionString) Then ConnectionString = getConnectionString()

        'find out if eldafen proc has been verified and/or created.
        Dim applicationState As HttpApplicationState = Current.Application
        ' The custom procedure is checked or created once per application; the flag is set only
        ' after success, so a failed attempt is retried on the next call.
        If applicationState("FindUnapprovedUsersProcedureVerified") Is Nothing Then
            Try
                SQLProc.EnsureFindUnapprovedUsersProcedureExists(ConnectionString)
                applicationState("FindUnapprovedUsersProcedureVerified") = True
            Catch ex As Exception
            End Try
        End If
        applicationState = Nothing

        'grab our provider
        Dim provider As MembershipProvider = GetMembershipProvider(String.Empty)
        ' GetMembershipProvider returns Membership.Provider for an empty name, so this catches the
        ' case where no default provider is available.
        If IsNothing(provider) Then Throw New Exception("Unable to retrieve default provider")

        'grab name
        Dim ProviderName As String = provider.Name

        Dim usersList As MembershipUserCollection = New MembershipUserCollection

        Try
            Using sqlConn As New SqlConnection(ConnectionString)
                Dim sqlCmd As New SqlCommand(SQLProc.ProcNames.qd_aspnet_Membership_FindUnapprovedUsers, sqlConn)
                sqlCmd.CommandType = CommandType.StoredProcedure
                ' The procedure's return value carries the total count of matching users; it is
                ' bound as a ReturnValue parameter rather than read as a result column.
                sqlCmd.Parameters.Add("@TotalRecords", SqlDbType.Int, 4).Direction = ParameterDirection.ReturnValue
                sqlCmd.Parameters.Add("@ApplicationName", SqlDbType.NVarChar, 256).Value = provider.ApplicationName
                ' Uses integer division: startRowIndex 25 with maximumRows 10 gives page 2, and a
                ' page size of zero or less sends page 0. Unlike FindUsers, maximumRows gets no
                ' default here.
                sqlCmd.Parameters.Add("@PageIndex", SqlDbType.Int).Value = If(maximumRows > 0, startRowIndex \ maximumRows, 0)
                sqlCmd.Parameters.Add("@PageSize", SqlDbType.Int).Value = maximumRows
                sqlConn.Open()
                ' CloseConnection ties the connection to the reader, so closing the reader also
                ' closes the connection.
                Using sdr As SqlDataReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
                    If Not IsNothing(sdr) Then
                        If sdr.HasRows Then
                            'Loop through reader
                            While sdr.Read
                                'add users into collection
                                usersList.Add(GetMembershipUser(ProviderName, sdr))
                            End While
                        End If
                    End If
                    sdr.Close()
                End Using
                sqlConn.Close()
                ' A return-value parameter is filled only once the reader has been closed, so
                ' totalRecords has to be read after the reader's Using block.
                totalRecords = CInt(sqlCmd.Parameters.Item("@TotalRecords").Value)
            End Using
        Catch ex As Exception
            ' Any failure, including a missing procedure, surfaces with this fixed message and
            ' without the SQL error.
            Throw New Exception("Error accessing FindUnapprovedUsers Stored Procedure")
        End Try
        Return usersList
    End Function

    ''' <summary>
    ''' Builds a MembershipUser from one result row by column name; the row must carry every listed
    ''' column, and CDate fails on a null date column.
    ''' </summary>
    Private Shared Function GetMembershipUser(ByVal providername As String, ByVal dr As SqlDataReader) As MembershipUser
        Return New MembershipUser( _
        providername, _
        dr.Item("username").ToString, _
        CType(dr.Item("UserID"), Guid), _
        dr.Item("email").ToString, _
        dr.Item("PasswordQuestion").ToString, _
        dr.Item("Comment").ToString, _
        CBool(dr.Item("IsApproved")), _
        CBool(dr.Item("IsLockedOut")), _
        CDate(dr.Item("CreateDate")), _
        CDate(dr.Item("LastLoginDate")), _
        CDate(dr.Item("LastActivityDate")), _
        CDate(dr.Item("LastPasswordChangedDate")), _
        CDate(dr.Item("LastLockoutDate")))
    End Function

    ''' <summary>
    ''' Recovers the current plain password so other helpers can pass it where the provider demands
    ''' the old one. Without a question-and-answer requirement it asks the provider with an empty
    ''' answer; with one, it can only return a password stored in Clear format and otherwise throws.
    ''' </summary>
    Private Shared Function GuessPassword(ByVal username As String, ByVal providerName As String) As String
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        Dim userID As Guid = GetUserID(username, providerName)
        Dim userInfo As MembershipUserEx = GetMembershipUserEx(userID, providerName)
        ' GetMembershipUserEx returns Nothing for unknown or locked-out users, when no row comes
        ' back and on database errors, so all of those end here.
        If userInfo Is Nothing Then Throw New Exception("Unable to retrieve User Info.")
        Dim machineKey As Boolean = HaveMachineKey()

        ' The provider needs an explicit machine key to decrypt encrypted passwords, so this fails
        ' early instead of inside the provider.
        If Not machineKey And userInfo.PasswordFormat = MembershipPasswordFormat.Encrypted Then
            Throw New Exception("Current password encrypted but MachineKey is not defined in web.config")
        Else
            ' provider.GetPassword still throws when password retrieval is disabled.
            If Not provider.RequiresQuestionAndAnswer Then

                'most likely the programmer is trying to email user password on their behalf
                Return provider.GetPassword(username, String.Empty)
            Else
                Try
                    ' Reading the stored value directly avoids the provider's answer check, which
                    ' is only possible in Clear format.
                    If userInfo.PasswordFormat = MembershipPasswordFormat.Clear Then Return userInfo.Password
                Catch ex As Exception
                End Try
                Throw New Exception("Provider configured to disable Password Retrieval and require Q&A")
            End If
        End If

    End Function

    ''' <summary>
    ''' Depends on GuessPassword succeeding, because the provider changes the question and answer
    ''' only when given the current password.
    ''' </summary>
    Public Shared Sub ChangePasswordQuestionAndAnswer(ByVal userName As String, ByVal newPasswordQuestion As String, ByVal newPasswordAnswer As String, ByVal providerName As String)
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        Dim password As String = GuessPassword(userName, providerName)
        If Not provider.ChangePasswordQuestionAndAnswer(userName, password, newPasswordQuestion, newPasswordAnswer) Then
            Throw New Exception("Unable to change Password Question/Answer")
        End If
    End Sub

    ''' <summary>
    ''' The recovered current password stands in for the old one that provider.ChangePassword
    ''' requires.
    ''' </summary>
    Public Shared Sub ChangePassword(ByVal userName As String, ByVal newPassword As String, ByVal providerName As String)
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        Dim password As String = GuessPassword(userName, providerName)
        If Not provider.ChangePassword(userName, password, newPassword) Then Throw New Exception("Unable to change password")
    End Sub

    ''' <summary>
    ''' Cached in a Static local like getConnectionString; if the read fails the cache stays Nothing
    ''' and the next call tries again.
    ''' </summary>
    Public Shared Function GetMachineKeySection() As MachineKeySection
        Static _machineKey As MachineKeySection = Nothing
        Try
            If _machineKey Is Nothing Then _machineKey = CType(WebConfigurationManager.GetSection("system.web/machineKey"), MachineKeySection)
        Catch ex As Exception
        End Try
        Return _machineKey
    End Function

    ''' <summary>
    ''' IsPresent is True only when a machineKey element is actually declared in configuration, not
    ''' when defaults apply. If the section cannot be read, the function reaches its end and returns
    ''' False, the default Boolean.
    ''' </summary>
    Public Shared Function HaveMachineKey() As Boolean
        Dim machineKey As MachineKeySection = GetMachineKeySection()
        If machineKey IsNot Nothing Then
            Return machineKey.ElementInformation.IsPresent
        End If
    End Function

    ''' <summary>
    ''' The ByRef totalRecords argument receives a temporary here, so the count is discarded and
    ''' only the page is returned.
    ''' </summary>
    Public Function FindUsers(ByVal mode As findMode, ByVal searchKey As String, ByVal maximumRows As Integer, ByVal startRowIndex As Integer) As MembershipUserCollection
        Return FindUsers(mode, searchKey, maximumRows, startRowIndex, Nothing)
    End Function

    ''' <summary>
    ''' Asks for a single row from offset zero; only the count written to totalRecords is returned.
    ''' </summary>
    Public Function getUserCount(ByVal mode As findMode, ByVal searchKey As String, ByVal maximumRows As Integer, ByVal startRowIndex As Integer) As Integer
        Dim totalRecords As Integer
        FindUsers(mode, searchKey, 1, 0, totalRecords)
        Return totalRecords
    End Function

    ''' <summary>
    ''' Loads the stored password data for a user through the default connection string.
    ''' </summary>
    Public Shared Function GetMembershipUserEx(ByVal userID As Guid, ByVal providerName As String) As MembershipUserEx
        Return GetMembershipUserEx(Nothing, userID, providerName)
    End Function

    ''' <summary>
    ''' Combines the provider's user record with a direct read of
    ''' aspnet_Membership_GetPasswordWithFormat to expose the password, format, salt and failure
    ''' counters. Unknown or locked-out users, an empty result and any database error give Nothing.
    ''' </summary>
    Private Shared Function GetMembershipUserEx(ByVal connectionString As String, ByVal userID As Guid, ByVal providerName As String) As MembershipUserEx
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        If String.IsNullOrEmpty(connectionString) Then connectionString = getConnectionString()
        Dim user As MembershipUser = provider.GetUser(userID, False)

        If user Is Nothing Then Return Nothing
        If user.IsLockedOut Then Return Nothing

        Dim username As String = user.UserName
        Dim dr As SqlDataReader = Nothing

        Try
            ' Values are passed by position: application name, user name, a False flag and the
            ' current UTC time.
            Dim parameters(3) As Object
            parameters(0) = provider.ApplicationName
            parameters(1) = username
            parameters(2) = False
            parameters(3) = Date.Now.ToUniversalTime
            dr = SqlHelper.ExecuteReader(connectionString, aspnet_Membership_GetPasswordWithFormat, parameters)
            If Not dr Is Nothing Then
                If dr.HasRows Then
                    Dim userInfo As MembershipUserEx
                    userInfo = New MembershipUserEx
                    dr.Read()

                    userInfo.UserName = username
                    ' Columns are read by ordinal, so this mapping follows the procedure's result
                    ' order: password, format, salt, two failure counters, approval, then two
                    ' dates.
                    userInfo.Password = dr.GetString(0)
                    userInfo.PasswordFormat = CType(dr.GetInt32(1), MembershipPasswordFormat)
                    userInfo.PasswordSalt = dr.GetString(2)
                    userInfo.FailedPasswordAttemptCount = dr.GetInt32(3)
                    userInfo.FailedPasswordAnswerAttemptCount = dr.GetInt32(4)
                    userInfo.IsApproved = dr.GetBoolean(5)
                    userInfo.LastLoginDate = dr.GetDateTime(6)
                    userInfo.LastActivityDate = dr.GetDateTime(7)

                    ' The stored answer is fetched only in Clear format; ResetPassword copies it
                    ' back only for that format as well.
                    If userInfo.PasswordFormat = MembershipPasswordFormat.Clear Then
                        userInfo.PasswordAnswer = SqlMembershipProvider.GetPasswordAnswer(connectionString, userID)
                    Else
                        userInfo.PasswordAnswer = String.Empty
                    End If
                    ' Returning from inside Try still runs Finally, which closes the reader.
                    Return userInfo
                End If
            End If
        Catch ex As Exception
            '---An error occurred when connecting to the database or ecexute the stored procedure
        Finally
            If Not dr Is Nothing Then
                dr.Close()
            End If
        End Try
        Return Nothing
    End Function

#Region "Change UserName"
    ''' <summary>
    ''' Public entry that uses the default connection string.
    ''' </summary>
    Public Shared Sub ChangeUserName(ByVal userID As Guid, ByVal newUserName As String, ByVal providerName As String)
        ChangeUserName(Nothing, userID, newUserName, providerName)
    End Sub

    Private Shared Sub ChangeUserName(ByVal ConnectionString As String, ByVal userID As Guid, ByVal newUserName As String, ByVal providerName As String)
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        If String.IsNullOrEmpty(ConnectionString) Then ConnectionString = getConnectionString()
        ' Checks that the new name is free before renaming; a match is accepted only when it is
        ' the same user, e.g. renaming to the name already held.
        Dim user As MembershipUser = provider.GetUser(newUserName, False)
        If Not user Is Nothing Then
            'a returned user indicates a valid username, same UserID allows current user to change name to same thing
            If CType(user.ProviderUserKey, Guid) <> userID Then Throw New Exception("UserName already in use")
        End If

        'find out if eldafen proc has been verified and/or created.
        Dim applicationState As HttpApplicationState = Current.Application
        ' Same once-per-application procedure check as in FindUnapprovedUsers.
        If applicationState("ChangeUserNameProcedureVerified") Is Nothing Then
            Try
                SQLProc.EnsureChangeUserNameProcedureExists(ConnectionString)
                applicationState("ChangeUserNameProcedureVerified") = True
            Catch ex As Exception
            End Try
        End If
        applicationState = Nothing

        Try
            ' Arguments go by position: application name, user ID, new name.
            SqlHelper.ExecuteNonQuery(ConnectionString, SQLProc.ProcNames.qd_aspnet_Membership_ChangeUserName, provider.ApplicationName, userID, newUserName)
        Catch ex As Exception
            Throw New Exception("Error accessing ChangeUserName Stored Procedure")
        End Try
    End Sub

    ''' <summary>
    ''' Throws when the chosen provider has no user by that name.
    ''' </summary>
    Private Shared Sub VerifyUserName(ByVal username As String, ByVal providerName As String)
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        If provider.GetUser(username, False) Is Nothing Then Throw New Exception("Invalid UserName.")
    End Sub
#End Region

#Region "Reset Password"
    ''' <summary>
    ''' Rewrites a user's password, storage format and question and answer in one go; empty values
    ''' keep whatever can be recovered from the current record.
    ''' </summary>
    Public Shared Sub ResetPassword(ByVal userID As Guid, ByVal newPassword As String, ByVal newPasswordFormat As MembershipPasswordFormat, ByVal newPasswordQuestion As String, ByVal newPasswordAnswer As String, ByVal providerName As String)
        ResetPassword(Nothing, userID, newPassword, newPasswordFormat, newPasswordQuestion, newPasswordAnswer, providerName)
    End Sub

    Private Shared Sub ResetPassword(ByVal connectionString As String, ByVal userID As Guid, ByVal newPassword As String, ByVal newPasswordFormat As MembershipPasswordFormat, ByVal newPasswordQuestion As String, ByVal newPasswordAnswer As String, ByVal providerName As String)
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)
        If String.IsNullOrEmpty(connectionString) Then connectionString = getConnectionString()

        Dim user As MembershipUser = GetUser(userID, providerName)
        If user Is Nothing Then Throw New Exception("Invalid UserID. Unable to retrieve User Info.")

        ' Unlocking must come before GetMembershipUserEx, which returns Nothing for locked-out
        ' users and would make this reset fail.
        If user.IsLockedOut Then
            'if we ever get a provider that doesn't implement Unlock then this tightly coupled call needs readdress
            user.UnlockUser()
        End If

        Dim userInfo As MembershipUserEx = GetMembershipUserEx(connectionString, userID, providerName)
        If userInfo Is Nothing Then Throw New Exception("Unable to retrieve User Info.")

        Dim retrievedPassword As String = Nothing

        ' Recovers the current password where possible: as stored in Clear format, or through
        ' GetPassword when retrieval is enabled and the format is Encrypted. For Hashed passwords
        ' it stays Nothing.
        If userInfo.PasswordFormat = MembershipPasswordFormat.Clear Then
            retrievedPassword = userInfo.Password
        Else
            If provider.EnablePasswordRetrieval AndAlso userInfo.PasswordFormat <> MembershipPasswordFormat.Hashed Then
                If Not HaveMachineKey() And userInfo.PasswordFormat = MembershipPasswordFormat.Encrypted Then
                    Throw New Exception("Current password encrypted but MachineKey not defined in web.config")
                Else
                    retrievedPassword = user.GetPassword()
                End If
            End If
        End If

        ' Example: a Hashed user with no newPassword ends up with Nothing here, and
        ' ChangePasswordFormat then throws because a new password is required.
        If String.IsNullOrEmpty(newPassword) Then newPassword = retrievedPassword
        ' If either part is missing, both are replaced: Clear format keeps the existing question
        ' and stored answer, while other formats get a placeholder question and a random GUID
        ' answer.
        If String.IsNullOrEmpty(newPasswordQuestion) Or String.IsNullOrEmpty(newPasswordAnswer) Then
            If userInfo.PasswordFormat = MembershipPasswordFormat.Clear Then
                newPasswordAnswer = userInfo.PasswordAnswer
                newPasswordQuestion = user.PasswordQuestion
            Else
                newPasswordQuestion = "Password Answer requires reset"
                newPasswordAnswer = System.Guid.NewGuid.ToString
            End If
        End If

        ChangePasswordFormat(connectionString, userInfo, user, newPassword, newPasswordFormat, newPasswordQuestion, newPasswordAnswer, providerName)
    End Sub
    ''' <summary>
    ''' ChangePasswordFormat hands the generated password back to ChangePassword, which on Mono
    ''' refuses one holding a comma, so a generated password holds none.
    ''' </summary>
    Public Overrides Function GeneratePassword() As String
        Return MyBase.GeneratePassword().Replace(","c, "."c)
    End Function

    ''' <summary>
    ''' Switches the stored format first by calling aspnet_Membership_ResetPassword directly with
    ''' the new format code, then lets the provider reset the password, change it to newPassword and
    ''' set the question and answer. The provider encodes with the user's stored format, so this
    ''' order is what stores the new password in newPasswordFormat.
    ''' </summary>
    Private Shared Sub ChangePasswordFormat(ByVal connectionString As String, ByVal userInfo As MembershipUserEx, ByVal user As MembershipUser, ByVal newPassword As String, ByVal newPasswordFormat As MembershipPasswordFormat, ByVal newPasswordQuestion As String, ByVal newPasswordAnswer As String, ByVal providerName As String)
        Dim provider As MembershipProvider = GetMembershipProvider(providerName)

        If String.IsNullOrEmpty(newPassword) Then Throw New Exception("New password is required when changing password format")
        If provider.EnablePasswordReset = False Then Throw New Exception("Unable to reset password unless EnablePasswordReset=True in Web.Config")
        ' provider.ResetPassword below passes no answer, which the provider rejects when a
        ' question and answer are required.
        If provider.RequiresQuestionAndAnswer Then Throw New Exception("Unable to reset password unless RequiresQuestionAndAnswer=False in Web.config")

        ' Without an explicit machine key, neither moving to Encrypted nor starting from Encrypted
        ' can be handled, so both are refused up front.
        If Not HaveMachineKey() Then
            If userInfo.PasswordFormat <> newPasswordFormat Then
                If newPasswordFormat = MembershipPasswordFormat.Encrypted Then
                    Throw New Exception("Unable to set to Encrypted format with a MachineKey in web.config")
                End If
            End If
            If userInfo.PasswordFormat = MembershipPasswordFormat.Encrypted Then
                Throw New Exception("Current password is encrypted but MachineKey is not defined in web.config")
            End If
        End If

        Dim maxAttempts As Integer = provider.MaxInvalidPasswordAttempts
        Dim windowMinutes As Integer = provider.PasswordAttemptWindow

        ' A zero from the provider is replaced by 5 for both the attempt limit and the window in
        ' minutes.
        If maxAttempts = 0 Then maxAttempts = 5
        If windowMinutes = 0 Then windowMinutes = 5

        Try
            ' Writes an empty password with the existing salt and the new format code; the real
            ' password is set by the provider calls that follow.
            SqlHelper.ExecuteNonQuery(connectionString, _
                                        aspnet_Membership_ResetPassword, _
                                        provider.ApplicationName, _
                                        userInfo.UserName, _
                                        String.Empty, _
                                        maxAttempts, _
                                        windowMinutes, _
                                        userInfo.PasswordSalt, _
                                        Date.Now.ToUniversalTime, _
                                        CInt(newPasswordFormat), _
                                        Nothing)
        Catch ex As Exception
            Throw New Exception("Error accessing ResetPassword Stored Procedure")
        End Try
        ' The generated password comes from the GeneratePassword override above and is used at
        ' once as the old password for ChangePassword.
        Dim resetPwd As String = provider.ResetPassword(userInfo.UserName, Nothing)
        If Not provider.ChangePassword(userInfo.UserName, resetPwd, newPassword) Then Throw New Exception("Unable to change password")
        ' newPassword is now the current password, so it authorises the question and answer
        ' change.
        provider.ChangePasswordQuestionAndAnswer(userInfo.UserName, newPassword, newPasswordQuestion, newPasswordAnswer)
    End Sub
#End Region

    ''' <summary>
    ''' Returns the stored password answer through the custom procedure, using the default
    ''' connection string.
    ''' </summary>
    Public Shared Function GetPasswordAnswer(ByVal userID As Guid) As String
        Return GetPasswordAnswer(Nothing, userID)
    End Function

    Private Shared Function GetPasswordAnswer(ByVal connectionString As String, ByVal userID As Guid) As String
        If String.IsNullOrEmpty(connectionString) Then connectionString = getConnectionString()


        'find out if eldafen proc has been verified and/or created.
        Dim applicationState As HttpApplicationState = Current.Application
        ' Same once-per-application procedure check as in FindUnapprovedUsers.
        If applicationState("GetPasswordAnswerProcedureVerified") Is Nothing Then
            Try
                SQLProc.EnsureGetPasswordAnswerProcedureExists(connectionString)
                applicationState("GetPasswordAnswerProcedureVerified") = True
            Catch ex As Exception
            End Try
        End If
        applicationState = Nothing

        Dim sPasswordAnswer As String = String.Empty
        Try
            ' Any failure, including a missing procedure or a result that cannot convert to
            ' String, leaves the empty string.
            sPasswordAnswer = CStr(SqlHelper.ExecuteScalar(connectionString, _
                                                            SQLProc.ProcNames.qd_aspnet_Membership_GetPasswordAnswer, _
                                                             userID))
        Catch ex As Exception
        End Try
        Return sPasswordAnswer

    End Function

End Class

End Namespace
