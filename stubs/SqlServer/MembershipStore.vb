' Part of the SQL Server stand-in (see Program.vb): the membership database held in memory and
' the stored procedures its callers run, doing on it what their T-SQL does.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace SqlServer
Friend Class ProcedureResult
    Public ResultSets As New List(Of ResultSet)
    Public ReturnStatus As Integer
    Public Outputs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
End Class

''' <summary>
''' A row of aspnet_Users with its aspnet_Membership columns (HasMembership False: no such row).
''' </summary>
Friend Class UserRow
    Public ApplicationName As String
    Public UserId As Guid
    Public UserName As String
    Public LastActivityDate As Date
    Public HasMembership As Boolean
    Public Password, PasswordSalt, Email, PasswordQuestion, PasswordAnswer, Comment As String
    Public PasswordFormat As Integer
    Public IsApproved, IsLockedOut As Boolean
    Public CreateDate, LastLoginDate, LastPasswordChangedDate, LastLockoutDate As Date
    Public FailedPasswordAttemptCount, FailedPasswordAnswerAttemptCount As Integer
    Public FailedPasswordAttemptWindowStart, FailedPasswordAnswerAttemptWindowStart As Date
End Class

Friend Class RoleRow
    Public ApplicationName As String
    Public RoleName As String
    Public Members As New HashSet(Of Guid)
End Class

Friend Class MembershipStore
    Private Shared ReadOnly Databases As New Dictionary(Of String, MembershipStore)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly NoDate As New Date(1754, 1, 1)

    Private ReadOnly _applications As New HashSet(Of String)
    Private ReadOnly _users As New List(Of UserRow)
    Private ReadOnly _roles As New List(Of RoleRow)
    Private ReadOnly _procedures As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The store of one database, empty when first named.
    ''' </summary>
    Public Shared Function Open(ByVal database As String) As MembershipStore
        SyncLock Databases
            ' An unknown database name gets a new, empty store here, whereas SQL Server refuses to
            ' open a database that does not exist.
            If Not Databases.ContainsKey(database) Then Databases(database) = New MembershipStore
            Return Databases(database)
        End SyncLock
    End Function

    ''' <summary>
    ''' Declared parameter order of the procedures that SqlHelper runs with values by position.
    ''' </summary>
    Public Shared Function Parameters(ByVal procName As String) As String()
        Select Case ProcedureName(procName)
            Case "aspnet_membership_getpasswordwithformat"
                Return {"@ApplicationName", "@UserName", "@UpdateLastLoginActivityDate", "@CurrentTimeUtc"}
            Case "aspnet_membership_resetpassword"
                Return {"@ApplicationName", "@UserName", "@NewPassword", "@MaxInvalidPasswordAttempts", "@PasswordAttemptWindow", "@PasswordSalt", "@CurrentTimeUtc", "@PasswordFormat", "@PasswordAnswer"}
            Case "qd_aspnet_membership_changeusername"
                Return {"@ApplicationName", "@UserId", "@NewUserName"}
            Case "qd_aspnet_membership_getpasswordanswer"
                Return {"@UserId"}
        End Select
        Return New String() {}
    End Function

    Private Shared Function ProcedureName(ByVal procName As String) As String
        Return procName.Replace("[", "").Replace("]", "").ToLowerInvariant().Replace("dbo.", "")
    End Function

    Public Sub CreateProcedure(ByVal name As String)
        SyncLock Me
            If _procedures.Contains(name) Then Throw New SqlError(2714, String.Format("There is already an object named '{0}' in the database.", name))
            _procedures.Add(name)
        End SyncLock
    End Sub

    ''' <summary>
    ''' INFORMATION_SCHEMA.ROUTINES: the procedures created by batches (the aspnet_ ones are part of
    ''' the installed schema and are not listed).
    ''' </summary>
    Public Function Routines(ByVal name As String) As ResultSet
        Dim rs As New ResultSet({"ROUTINE_NAME", "ROUTINE_TYPE"}, {SqlType.NVarChar, SqlType.NVarChar})
        SyncLock Me
            If _procedures.Contains(name) Then rs.Rows.Add(New Object() {name, "PROCEDURE"})
        End SyncLock
        Return rs
    End Function

    Public Function Execute(ByVal procName As String, ByVal args As Dictionary(Of String, Object)) As ProcedureResult
        Dim name As String = ProcedureName(procName)
        SyncLock Me
            ' Only the name of a qd_ procedure is recorded by CreateProcedure, so whatever body
            ' the creating batch gave it, the code that runs is the fixed case below, whereas SQL
            ' Server runs the body that was created.
            If name.StartsWith("qd_") AndAlso Not _procedures.Contains(name) Then
                Throw New SqlError(2812, String.Format("Could not find stored procedure '{0}'.", procName))
            End If
            ' Arguments are looked up by name and any the procedure does not read are ignored,
            ' whereas SQL Server rejects a call that passes a parameter name the procedure does
            ' not declare.
            Dim run As New ProcedureCall(Me, args)
            Select Case name
                Case "aspnet_checkschemaversion" : Return run.Done(0)
                Case "aspnet_membership_createuser" : Return run.CreateUser()
                Case "aspnet_membership_getuserbyname" : Return run.GetUserByName()
                Case "aspnet_membership_getuserbyuserid" : Return run.GetUserByUserId()
                Case "aspnet_membership_getuserbyemail" : Return run.GetUserByEmail()
                Case "aspnet_membership_getallusers" : Return run.FindUsers(Nothing, Nothing)
                Case "aspnet_membership_findusersbyname" : Return run.FindUsers("UserName", run.Text("@UserNameToMatch"))
                Case "aspnet_membership_findusersbyemail" : Return run.FindUsers("Email", run.Text("@EmailToMatch"))
                Case "qd_aspnet_membership_findunapprovedusers" : Return run.FindUnapprovedUsers()
                Case "aspnet_membership_updateuser" : Return run.UpdateUser()
                Case "aspnet_membership_updateuserinfo" : Return run.UpdateUserInfo()
                Case "aspnet_membership_getpassword" : Return run.GetPassword()
                Case "aspnet_membership_getpasswordwithformat" : Return run.GetPasswordWithFormat()
                Case "aspnet_membership_setpassword" : Return run.SetPassword()
                Case "aspnet_membership_resetpassword" : Return run.ResetPassword()
                Case "aspnet_membership_unlockuser" : Return run.UnlockUser()
                Case "aspnet_membership_changepasswordquestionandanswer" : Return run.ChangePasswordQuestionAndAnswer()
                Case "qd_aspnet_membership_changeusername" : Return run.ChangeUserName()
                Case "qd_aspnet_membership_getpasswordanswer" : Return run.GetPasswordAnswer()
                Case "aspnet_users_deleteuser" : Return run.DeleteUser()
                Case "aspnet_roles_createrole" : Return run.CreateRole()
                Case "aspnet_roles_deleterole" : Return run.DeleteRole()
                Case "aspnet_roles_roleexists" : Return run.Done(If(run.FindRole() Is Nothing, 0, 1))
                Case "aspnet_roles_getallroles" : Return run.GetAllRoles()
                Case "aspnet_usersinroles_adduserstoroles" : Return run.AddUsersToRoles()
                Case "aspnet_usersinroles_removeusersfromroles" : Return run.RemoveUsersFromRoles()
                Case "aspnet_usersinroles_getrolesforuser" : Return run.GetRolesForUser()
                Case "aspnet_usersinroles_getusersinroles" : Return run.GetUsersInRoles()
                Case "aspnet_usersinroles_isuserinrole" : Return run.IsUserInRole()
            End Select
            Throw New SqlError(2812, String.Format("Could not find stored procedure '{0}'.", procName))
        End SyncLock
    End Function

    ''' <summary>
    ''' One procedure run: its arguments and the rows it reads and changes.
    ''' </summary>
    Private Class ProcedureCall
        Private ReadOnly _db As MembershipStore
        Private ReadOnly _args As Dictionary(Of String, Object)
        Private ReadOnly _result As New ProcedureResult

        Private Shared ReadOnly UserColumns() As String = {"Email", "PasswordQuestion", "Comment", "IsApproved", "CreateDate", "LastLoginDate", "LastActivityDate", "LastPasswordChangedDate"}
        Private Shared ReadOnly UserTypes() As SqlType = {SqlType.NVarChar, SqlType.NVarChar, SqlType.NVarChar, SqlType.Bit, SqlType.DateTime, SqlType.DateTime, SqlType.DateTime, SqlType.DateTime}

        Public Sub New(ByVal db As MembershipStore, ByVal args As Dictionary(Of String, Object))
            _db = db
            _args = args
        End Sub

#Region " Arguments and lookups "
        ''' <summary>
        ''' Text, Number, Time and Key give Nothing, 0, the current UTC time and Guid.Empty for an
        ''' argument that was not passed, whereas SQL Server fails the call when a parameter without
        ''' a default is not supplied.
        ''' </summary>
        Public Function Text(ByVal name As String) As String
            Dim value As Object = Nothing
            If _args.TryGetValue(name, value) AndAlso value IsNot Nothing Then Return CStr(value)
            Return Nothing
        End Function

        Private Function Number(ByVal name As String) As Integer
            Dim value As Object = Nothing
            If _args.TryGetValue(name, value) AndAlso value IsNot Nothing Then Return CInt(value)
            Return 0
        End Function

        Private Function Flag(ByVal name As String) As Boolean
            Return Number(name) <> 0
        End Function

        Private Function Time(ByVal name As String) As Date
            Dim value As Object = Nothing
            If _args.TryGetValue(name, value) AndAlso value IsNot Nothing Then Return CDate(value)
            Return Date.UtcNow
        End Function

        Private Function Key(ByVal name As String) As Guid
            Dim value As Object = Nothing
            If _args.TryGetValue(name, value) AndAlso value IsNot Nothing Then Return CType(value, Guid)
            Return Guid.Empty
        End Function

        Private ReadOnly Property Application() As String
            Get
                Return If(Text("@ApplicationName"), String.Empty).ToLowerInvariant()
            End Get
        End Property

        Private Function FindUser(ByVal userName As String) As UserRow
            Dim app As String = Application
            Return _db._users.FirstOrDefault(Function(u) u.ApplicationName = app AndAlso String.Equals(u.UserName, userName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' The member named by @UserName: a user row that has a membership row.
        ''' </summary>
        Private Function FindMember() As UserRow
            Dim user As UserRow = FindUser(Text("@UserName"))
            If user Is Nothing OrElse Not user.HasMembership Then Return Nothing
            Return user
        End Function

        Public Function FindRole() As RoleRow
            Return FindRole(Text("@RoleName"))
        End Function

        Private Function FindRole(ByVal roleName As String) As RoleRow
            Dim app As String = Application
            Return _db._roles.FirstOrDefault(Function(r) r.ApplicationName = app AndAlso String.Equals(r.RoleName, roleName, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function Members() As IEnumerable(Of UserRow)
            Dim app As String = Application
            Return _db._users.Where(Function(u) u.ApplicationName = app AndAlso u.HasMembership)
        End Function

        ''' <summary>
        ''' LIKE with % and _ wildcards, case-insensitive.
        ''' </summary>
        Private Shared Function IsLike(ByVal value As String, ByVal pattern As String) As Boolean
            If value Is Nothing Then Return False
            ' Only % and _ become wildcards, because Regex.Escape leaves a [ ] group literal,
            ' whereas T-SQL LIKE reads [abc] and [^abc] as character sets.
            Dim expression As String = "^" & Regex.Escape(pattern).Replace("%", ".*").Replace("_", ".") & "$"
            Return Regex.IsMatch(value, expression, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

        Public Function Done(ByVal status As Integer) As ProcedureResult
            _result.ReturnStatus = status
            Return _result
        End Function

        Private Function NewResultSet(ByVal names() As String, ByVal types() As SqlType) As ResultSet
            Dim rs As New ResultSet(names, types)
            _result.ResultSets.Add(rs)
            Return rs
        End Function
#End Region

#Region " Users "
        Public Function CreateUser() As ProcedureResult
            Dim app As String = Application
            Dim userName As String = Text("@UserName")
            Dim user As UserRow = FindUser(userName)
            Dim userId As Guid = Key("@UserId")
            If user IsNot Nothing Then
                If user.HasMembership OrElse (userId <> Guid.Empty AndAlso userId <> user.UserId) Then Return Done(6)
            ElseIf userId <> Guid.Empty AndAlso _db._users.Any(Function(u) u.UserId = userId) Then
                Return Done(10)
            End If
            Dim email As String = Text("@Email")
            If Flag("@UniqueEmail") AndAlso Members().Any(Function(u) String.Equals(u.Email, email, StringComparison.OrdinalIgnoreCase)) Then Return Done(7)

            Dim created As Date = Time("@CreateDate")
            If user Is Nothing Then
                user = New UserRow With {.ApplicationName = app, .UserId = If(userId = Guid.Empty, Guid.NewGuid, userId), .UserName = userName}
                _db._users.Add(user)
                _db._applications.Add(app)
            End If
            With user
                .HasMembership = True
                .Password = Text("@Password")
                .PasswordSalt = If(Text("@PasswordSalt"), String.Empty)
                .PasswordFormat = Number("@PasswordFormat")
                .Email = email
                .PasswordQuestion = Text("@PasswordQuestion")
                .PasswordAnswer = Text("@PasswordAnswer")
                .IsApproved = Flag("@IsApproved")
                .IsLockedOut = False
                .CreateDate = created
                .LastLoginDate = created
                .LastActivityDate = created
                .LastPasswordChangedDate = created
                .LastLockoutDate = NoDate
                .FailedPasswordAttemptWindowStart = NoDate
                .FailedPasswordAnswerAttemptWindowStart = NoDate
                .Comment = Nothing
            End With
            _result.Outputs("@UserId") = user.UserId
            Return Done(0)
        End Function

        ''' <summary>
        ''' The single-user row: the eight common columns, then UserId or UserName, IsLockedOut and
        ''' LastLockoutDate.
        ''' </summary>
        Private Function SelectUser(ByVal user As UserRow, ByVal byName As Boolean) As ProcedureResult
            If user Is Nothing Then Return Done(-1)
            If Flag("@UpdateLastActivity") Then user.LastActivityDate = Time("@CurrentTimeUtc")
            Dim rs As ResultSet = NewResultSet(UserColumns.Concat({If(byName, "UserId", "UserName"), "IsLockedOut", "LastLockoutDate"}).ToArray(), UserTypes.Concat({If(byName, SqlType.UniqueIdentifier, SqlType.NVarChar), SqlType.Bit, SqlType.DateTime}).ToArray())
            rs.Rows.Add(UserValues(user).Concat(New Object() {If(byName, CObj(user.UserId), user.UserName), user.IsLockedOut, user.LastLockoutDate}).ToArray())
            Return Done(0)
        End Function

        Private Shared Function UserValues(ByVal user As UserRow) As Object()
            Return New Object() {user.Email, user.PasswordQuestion, user.Comment, user.IsApproved, user.CreateDate, user.LastLoginDate, user.LastActivityDate, user.LastPasswordChangedDate}
        End Function

        Public Function GetUserByName() As ProcedureResult
            Return SelectUser(FindMember(), True)
        End Function

        Public Function GetUserByUserId() As ProcedureResult
            Dim userId As Guid = Key("@UserId")
            Return SelectUser(_db._users.FirstOrDefault(Function(u) u.UserId = userId AndAlso u.HasMembership), False)
        End Function

        Public Function GetUserByEmail() As ProcedureResult
            Dim email As String = Text("@Email")
            Dim rs As ResultSet = NewResultSet({"UserName"}, {SqlType.NVarChar})
            For Each user As UserRow In Members().Where(Function(u) If(email Is Nothing, u.Email Is Nothing, String.Equals(u.Email, email, StringComparison.OrdinalIgnoreCase))).OrderBy(Function(u) u.UserName)
                rs.Rows.Add(New Object() {user.UserName})
            Next
            Return Done(If(rs.Rows.Count = 0, 1, 0))
        End Function

        ''' <summary>
        ''' One page of members (rows @PageSize * @PageIndex on), returning how many matched.
        ''' </summary>
        Private Function Page(ByVal matches As IEnumerable(Of UserRow)) As ProcedureResult
            Dim all As List(Of UserRow) = matches.ToList()
            Dim pageSize As Integer = Number("@PageSize")
            Dim rs As ResultSet = NewResultSet({"UserName"}.Concat(UserColumns).Concat({"UserId", "IsLockedOut", "LastLockoutDate"}).ToArray(), {SqlType.NVarChar}.Concat(UserTypes).Concat({SqlType.UniqueIdentifier, SqlType.Bit, SqlType.DateTime}).ToArray())
            For Each user As UserRow In all.Skip(pageSize * Number("@PageIndex")).Take(pageSize)
                rs.Rows.Add(New Object() {user.UserName}.Concat(UserValues(user)).Concat(New Object() {user.UserId, user.IsLockedOut, user.LastLockoutDate}).ToArray())
            Next
            Return Done(all.Count)
        End Function

        ''' <summary>
        ''' GetAllUsers and FindUsersByName order by user name; FindUsersByEmail matches and orders
        ''' by email (a NULL pattern finds members without one).
        ''' </summary>
        Public Function FindUsers(ByVal column As String, ByVal pattern As String) As ProcedureResult
            Select Case column
                Case "UserName"
                    Return Page(Members().Where(Function(u) IsLike(u.UserName, pattern)).OrderBy(Function(u) u.UserName, StringComparer.OrdinalIgnoreCase))
                Case "Email"
                    Return Page(Members().Where(Function(u) If(pattern Is Nothing, u.Email Is Nothing, IsLike(u.Email, pattern))).OrderBy(Function(u) u.Email, StringComparer.OrdinalIgnoreCase))
            End Select
            Return Page(Members().OrderBy(Function(u) u.UserName, StringComparer.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' SQLProc.FindUnapprovedUsersCommandText: an unknown application returns 0 and no rows.
        ''' </summary>
        Public Function FindUnapprovedUsers() As ProcedureResult
            If Not _db._applications.Contains(Application) Then Return Done(0)
            Return Page(Members().Where(Function(u) Not u.IsApproved).OrderBy(Function(u) u.UserName, StringComparer.OrdinalIgnoreCase))
        End Function

        Public Function UpdateUser() As ProcedureResult
            Dim user As UserRow = FindMember()
            If user Is Nothing Then Return Done(1)
            Dim email As String = Text("@Email")
            If Flag("@UniqueEmail") AndAlso Members().Any(Function(u) u IsNot user AndAlso String.Equals(u.Email, email, StringComparison.OrdinalIgnoreCase)) Then Return Done(7)
            user.Email = email
            user.Comment = Text("@Comment")
            user.IsApproved = Flag("@IsApproved")
            user.LastLoginDate = Time("@LastLoginDate")
            user.LastActivityDate = Time("@LastActivityDate")
            Return Done(0)
        End Function

        ''' <summary>
        ''' Counts a wrong password inside the attempt window and locks the member at the limit;
        ''' a right one clears the count and may stamp the login.
        ''' </summary>
        Public Function UpdateUserInfo() As ProcedureResult
            Dim user As UserRow = FindMember()
            If user Is Nothing Then Return Done(1)
            If user.IsLockedOut Then Return Done(2)
            Dim now As Date = Time("@CurrentTimeUtc")
            If Not Flag("@IsPasswordCorrect") Then
                If now > user.FailedPasswordAttemptWindowStart.AddMinutes(Number("@PasswordAttemptWindow")) Then
                    user.FailedPasswordAttemptWindowStart = now
                    user.FailedPasswordAttemptCount = 1
                Else
                    user.FailedPasswordAttemptWindowStart = now
                    user.FailedPasswordAttemptCount += 1
                End If
                If user.FailedPasswordAttemptCount >= Number("@MaxInvalidPasswordAttempts") Then
                    user.IsLockedOut = True
                    user.LastLockoutDate = now
                End If
            Else
                user.FailedPasswordAttemptCount = 0
                user.FailedPasswordAttemptWindowStart = NoDate
                user.FailedPasswordAnswerAttemptCount = 0
                user.FailedPasswordAnswerAttemptWindowStart = NoDate
                user.LastLockoutDate = NoDate
            End If
            If Flag("@UpdateLastLoginActivityDate") Then
                user.LastActivityDate = Time("@LastActivityDate")
                user.LastLoginDate = Time("@LastLoginDate")
            End If
            Return Done(0)
        End Function

        ''' <summary>
        ''' A wrong answer counts toward the lockout and returns 3. Mono's provider sends an empty
        ''' answer where the .NET one sends none, so an empty answer is taken as none.
        ''' </summary>
        Private Function CheckAnswer(ByVal user As UserRow) As Boolean
            Dim answer As String = Text("@PasswordAnswer")
            If String.IsNullOrEmpty(answer) Then Return True
            If user.PasswordAnswer IsNot Nothing AndAlso String.Equals(user.PasswordAnswer, answer, StringComparison.OrdinalIgnoreCase) Then
                user.FailedPasswordAnswerAttemptCount = 0
                user.FailedPasswordAnswerAttemptWindowStart = NoDate
                Return True
            End If
            Dim now As Date = Time("@CurrentTimeUtc")
            If now > user.FailedPasswordAnswerAttemptWindowStart.AddMinutes(Number("@PasswordAttemptWindow")) Then
                user.FailedPasswordAnswerAttemptCount = 1
            Else
                user.FailedPasswordAnswerAttemptCount += 1
            End If
            user.FailedPasswordAnswerAttemptWindowStart = now
            If user.FailedPasswordAnswerAttemptCount >= Number("@MaxInvalidPasswordAttempts") Then
                user.IsLockedOut = True
                user.LastLockoutDate = now
            End If
            Return False
        End Function

        Public Function GetPassword() As ProcedureResult
            Dim user As UserRow = FindMember()
            If user Is Nothing Then Return Done(1)
            If user.IsLockedOut Then Return Done(99)
            If Not CheckAnswer(user) Then Return Done(3)
            NewResultSet({"Password", "PasswordFormat"}, {SqlType.NVarChar, SqlType.Int}).Rows.Add(New Object() {user.Password, user.PasswordFormat})
            Return Done(0)
        End Function

        Public Function GetPasswordWithFormat() As ProcedureResult
            Dim user As UserRow = FindMember()
            If user Is Nothing Then Return Done(1)
            If Flag("@UpdateLastLoginActivityDate") AndAlso user.IsApproved Then
                user.LastLoginDate = Time("@CurrentTimeUtc")
                user.LastActivityDate = Time("@CurrentTimeUtc")
            End If
            NewResultSet({"Password", "PasswordFormat", "PasswordSalt", "FailedPasswordAttemptCount", "FailedPasswordAnswerAttemptCount", "IsApproved", "LastLoginDate", "LastActivityDate"}, {SqlType.NVarChar, SqlType.Int, SqlType.NVarChar, SqlType.Int, SqlType.Int, SqlType.Bit, SqlType.DateTime, SqlType.DateTime}).Rows.Add(New Object() {user.Password, user.PasswordFormat, user.PasswordSalt, user.FailedPasswordAttemptCount, user.FailedPasswordAnswerAttemptCount, user.IsApproved, user.LastLoginDate, user.LastActivityDate})
            Return Done(0)
        End Function

        Public Function SetPassword() As ProcedureResult
            Dim user As UserRow = FindMember()
            If user Is Nothing Then Return Done(1)
            user.Password = Text("@NewPassword")
            user.PasswordFormat = Number("@PasswordFormat")
            user.PasswordSalt = If(Text("@PasswordSalt"), String.Empty)
            user.LastPasswordChangedDate = Time("@CurrentTimeUtc")
            Return Done(0)
        End Function

        Public Function ResetPassword() As ProcedureResult
            Dim user As UserRow = FindMember()
            If user Is Nothing Then Return Done(1)
            If user.IsLockedOut Then Return Done(99)
            If Not CheckAnswer(user) Then Return Done(3)
            Return SetPassword()
        End Function

        Public Function UnlockUser() As ProcedureResult
            Dim user As UserRow = FindMember()
            If user Is Nothing Then Return Done(1)
            user.IsLockedOut = False
            user.FailedPasswordAttemptCount = 0
            user.FailedPasswordAttemptWindowStart = NoDate
            user.FailedPasswordAnswerAttemptCount = 0
            user.FailedPasswordAnswerAttemptWindowStart = NoDate
            user.LastLockoutDate = NoDate
            Return Done(0)
        End Function

        Public Function ChangePasswordQuestionAndAnswer() As ProcedureResult
            Dim user As UserRow = FindMember()
            If user Is Nothing Then Return Done(1)
            user.PasswordQuestion = Text("@NewPasswordQuestion")
            user.PasswordAnswer = Text("@NewPasswordAnswer")
            Return Done(0)
        End Function

        ''' <summary>
        ''' SQLProc.ChangeUserNameCommandText: 1 when the name is the user's own (in any case),
        ''' 2 when another user has it.
        ''' </summary>
        Public Function ChangeUserName() As ProcedureResult
            _db._applications.Add(Application)
            Dim existing As UserRow = FindUser(Text("@NewUserName"))
            Dim userId As Guid = Key("@UserId")
            If existing IsNot Nothing Then Return Done(If(existing.UserId = userId, 1, 2))
            For Each user As UserRow In _db._users.Where(Function(u) u.UserId = userId)
                user.UserName = Text("@NewUserName")
            Next
            Return Done(0)
        End Function

        Public Function GetPasswordAnswer() As ProcedureResult
            Dim userId As Guid = Key("@UserId")
            Dim rs As ResultSet = NewResultSet({"PasswordAnswer"}, {SqlType.NVarChar})
            For Each user As UserRow In _db._users.Where(Function(u) u.UserId = userId AndAlso u.HasMembership)
                rs.Rows.Add(New Object() {user.PasswordAnswer})
            Next
            Return Done(0)
        End Function

        ''' <summary>
        ''' Table bits: 1 membership, 2 roles (4 and 8, profiles and personalization, hold nothing
        ''' here). The user row goes when all four are asked for.
        ''' </summary>
        Public Function DeleteUser() As ProcedureResult
            Dim user As UserRow = FindUser(Text("@UserName"))
            Dim tables As Integer = Number("@TablesToDeleteFrom")
            Dim deleted As Integer = 0
            If user IsNot Nothing Then
                If (tables And 1) <> 0 AndAlso user.HasMembership Then
                    user.HasMembership = False
                    deleted += 1
                End If
                If (tables And 2) <> 0 AndAlso _db._roles.Where(Function(r) r.Members.Contains(user.UserId)).Count() > 0 Then
                    _db._roles.ForEach(Function(r) r.Members.Remove(user.UserId))
                    deleted += 1
                End If
                If (tables And 15) = 15 Then _db._users.Remove(user)
            End If
            _result.Outputs("@NumTablesDeletedFrom") = deleted
            Return Done(0)
        End Function
#End Region

#Region " Roles "
        Public Function CreateRole() As ProcedureResult
            If FindRole() IsNot Nothing Then Return Done(1)
            _db._applications.Add(Application)
            _db._roles.Add(New RoleRow With {.ApplicationName = Application, .RoleName = Text("@RoleName")})
            Return Done(0)
        End Function

        Public Function DeleteRole() As ProcedureResult
            Dim role As RoleRow = FindRole()
            If role Is Nothing Then Return Done(1)
            If Flag("@DeleteOnlyIfRoleIsEmpty") AndAlso role.Members.Count > 0 Then Return Done(2)
            _db._roles.Remove(role)
            Return Done(0)
        End Function

        Public Function GetAllRoles() As ProcedureResult
            Dim app As String = Application
            Dim rs As ResultSet = NewResultSet({"RoleName"}, {SqlType.NVarChar})
            For Each role As RoleRow In _db._roles.Where(Function(r) r.ApplicationName = app).OrderBy(Function(r) r.RoleName, StringComparer.OrdinalIgnoreCase)
                rs.Rows.Add(New Object() {role.RoleName})
            Next
            Return Done(0)
        End Function

        Private Function Names(ByVal name As String) As String()
            Return If(Text(name), String.Empty).Split(","c).Select(Function(s) s.Trim()).ToArray()
        End Function

        ''' <summary>
        ''' The roles named in @RoleNames; Nothing stands for one that does not exist.
        ''' </summary>
        Private Function NamedRoles() As List(Of RoleRow)
            Return Names("@RoleNames").Select(Function(roleName) FindRole(roleName)).ToList()
        End Function

        ''' <summary>
        ''' 2 for an unknown role, 3 when a user already has one of the roles; unknown users get a
        ''' user row, as aspnet_Users_CreateUser gives them.
        ''' </summary>
        Public Function AddUsersToRoles() As ProcedureResult
            Dim roles As List(Of RoleRow) = NamedRoles()
            If roles.Contains(Nothing) Then Return Done(2)
            Dim users As New List(Of UserRow)
            For Each userName As String In Names("@UserNames")
                Dim user As UserRow = FindUser(userName)
                If user Is Nothing Then
                    user = New UserRow With {.ApplicationName = Application, .UserId = Guid.NewGuid, .UserName = userName, .LastActivityDate = Time("@CurrentTimeUtc")}
                    _db._users.Add(user)
                End If
                If roles.Any(Function(r) r.Members.Contains(user.UserId)) Then Return Done(3)
                users.Add(user)
            Next
            roles.ForEach(Sub(r) r.Members.UnionWith(users.Select(Function(u) u.UserId)))
            Return Done(0)
        End Function

        ''' <summary>
        ''' 1 for an unknown user, 2 for an unknown role, 3 when a user lacks one of the roles.
        ''' </summary>
        Public Function RemoveUsersFromRoles() As ProcedureResult
            Dim users As List(Of UserRow) = Names("@UserNames").Select(Function(userName) FindUser(userName)).ToList()
            If users.Contains(Nothing) Then Return Done(1)
            Dim roles As List(Of RoleRow) = NamedRoles()
            If roles.Contains(Nothing) Then Return Done(2)
            If users.Any(Function(u) roles.Any(Function(r) Not r.Members.Contains(u.UserId))) Then Return Done(3)
            roles.ForEach(Sub(r) r.Members.ExceptWith(users.Select(Function(u) u.UserId)))
            Return Done(0)
        End Function

        Public Function GetRolesForUser() As ProcedureResult
            Dim user As UserRow = FindUser(Text("@UserName"))
            Dim rs As ResultSet = NewResultSet({"RoleName"}, {SqlType.NVarChar})
            If user Is Nothing Then Return Done(1)
            For Each role As RoleRow In _db._roles.Where(Function(r) r.Members.Contains(user.UserId)).OrderBy(Function(r) r.RoleName, StringComparer.OrdinalIgnoreCase)
                rs.Rows.Add(New Object() {role.RoleName})
            Next
            Return Done(0)
        End Function

        Public Function GetUsersInRoles() As ProcedureResult
            Dim role As RoleRow = FindRole()
            Dim rs As ResultSet = NewResultSet({"UserName"}, {SqlType.NVarChar})
            If role Is Nothing Then Return Done(1)
            For Each user As UserRow In _db._users.Where(Function(u) role.Members.Contains(u.UserId)).OrderBy(Function(u) u.UserName, StringComparer.OrdinalIgnoreCase)
                rs.Rows.Add(New Object() {user.UserName})
            Next
            Return Done(0)
        End Function

        Public Function IsUserInRole() As ProcedureResult
            Dim user As UserRow = FindUser(Text("@UserName"))
            If user Is Nothing Then Return Done(2)
            Dim role As RoleRow = FindRole()
            If role Is Nothing Then Return Done(3)
            Return Done(If(role.Members.Contains(user.UserId), 1, 0))
        End Function
#End Region
    End Class
End Class
End Namespace
