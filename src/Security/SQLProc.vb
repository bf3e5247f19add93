' Builds T-SQL CREATE PROCEDURE scripts for three membership procedures and installs them on a SQL
' Server database through SqlHelper. The procedures read and update the aspnet_Applications,
' aspnet_Users and aspnet_Membership tables. Each Ensure method first queries
' INFORMATION_SCHEMA.ROUTINES for its procedure name. Only when that query finds nothing does it
' call the matching Create method, which runs the text from the matching CommandText function.
' Keeping this order matters because CREATE PROCEDURE fails when the procedure already exists.
Imports System.Text

Namespace Security
Public Class SQLProc
    ''' <summary>
    ''' Each constant equals its procedure name, so the CREATE text, the existence checks and the
    ''' provider's calls always agree.
    ''' </summary>
    Public Class ProcNames
        Public Const qd_aspnet_Membership_ChangeUserName As String = "qd_aspnet_Membership_ChangeUserName"
        Public Const qd_aspnet_Membership_GetPasswordAnswer As String = "qd_aspnet_Membership_GetPasswordAnswer"
        Public Const qd_aspnet_Membership_FindUnapprovedUsers As String = "qd_aspnet_Membership_FindUnapprovedUsers"
    End Class

    ''' <summary>
    ''' The generated procedure finds the application by name and numbers that application's
    ''' unapproved users in user-name order in a temp table. It then returns the columns for one
    ''' page of them and gives the count of all unapproved users as the RETURN value.
    ''' </summary>
    Public Shared Function FindUnapprovedUsersCommandText() As String
        Dim sb As New StringBuilder()
        sb.AppendLine(String.Format("CREATE PROCEDURE [dbo].[{0}]", ProcNames.qd_aspnet_Membership_FindUnapprovedUsers))
        sb.AppendLine(String.Format("{0}@ApplicationName        nvarchar(256),", vbTab))
        sb.AppendLine(String.Format("{0}@PageIndex              int,", vbTab))
        sb.AppendLine(String.Format("{0}@PageSize               int", vbTab))
        sb.AppendLine("AS")
        sb.AppendLine("BEGIN")
        sb.AppendLine(String.Format("{0}DECLARE @ApplicationId uniqueidentifier", vbTab))
        sb.AppendLine(String.Format("{0}SELECT  @ApplicationId = NULL", vbTab))
        ' Comparing LOWER(@ApplicationName) with the stored lowered name makes the lookup
        ' case-insensitive.
        sb.AppendLine(String.Format("{0}SELECT  @ApplicationId = ApplicationId FROM dbo.aspnet_Applications WHERE LOWER(@ApplicationName) = LoweredApplicationName", vbTab))
        sb.AppendLine(String.Format("{0}IF (@ApplicationId IS NULL)", vbTab))
        ' An unknown application returns 0 before any SELECT runs, so the caller gets no result
        ' set at all, not an empty one.
        sb.AppendLine(String.Format("{0}{0}Return 0", vbTab))
        sb.AppendLine(String.Empty)
        sb.AppendLine(String.Format("{0}-- Set the page bounds", vbTab))
        sb.AppendLine(String.Format("{0}DECLARE @PageLowerBound int", vbTab))
        sb.AppendLine(String.Format("{0}DECLARE @PageUpperBound int", vbTab))
        sb.AppendLine(String.Format("{0}DECLARE @TotalRecords   int", vbTab))
        ' Worked example: PageSize 10 and PageIndex 2 give a lower bound of 20 and an upper bound
        ' of 29, which selects IndexIds 20 to 29, the 21st to 30th users.
        sb.AppendLine(String.Format("{0}SET @PageLowerBound = @PageSize * @PageIndex", vbTab))
        sb.AppendLine(String.Format("{0}SET @PageUpperBound = @PageSize - 1 + @PageLowerBound", vbTab))
        sb.AppendLine(String.Empty)
        sb.AppendLine(String.Format("{0}-- Create a temp table TO store the select results", vbTab))
        sb.AppendLine(String.Format("{0}CREATE TABLE #PageIndexForUsers", vbTab))
        sb.AppendLine(String.Format("{0}(", vbTab))
        ' IDENTITY starts at 0 so page 0 begins at IndexId 0, which lines up with the lower bound
        ' PageSize * PageIndex.
        sb.AppendLine(String.Format("{0}{0}IndexId int IDENTITY (0, 1) NOT NULL,", vbTab))
        sb.AppendLine(String.Format("{0}{0}UserId uniqueidentifier", vbTab))
        sb.AppendLine(String.Format("{0})", vbTab))
        sb.AppendLine(String.Empty)
        sb.AppendLine(String.Format("{0}-- Insert into our temp table", vbTab))
        sb.AppendLine(String.Format("{0}{0}INSERT INTO #PageIndexForUsers (UserId)", vbTab))
        sb.AppendLine(String.Format("{0}Select u.UserId", vbTab))
        sb.AppendLine(String.Format("{0}FROM dbo.aspnet_Users u, dbo.aspnet_Membership m", vbTab))
        sb.AppendLine(String.Format("{0}WHERE u.ApplicationId = @ApplicationId AND u.UserId = m.UserId AND m.IsApproved = 0", vbTab))
        ' The ORDER BY on the insert decides the order in which IndexIds are given out, so the
        ' pages follow user-name order.
        sb.AppendLine(String.Format("{0}ORDER BY u.UserName", vbTab))
        sb.AppendLine(String.Empty)
        ' The result holds twelve columns in this order. Changing the list moves the positions
        ' that any reader reading by ordinal will see.
        sb.AppendLine(String.Format("{0}SELECT  u.UserName, m.Email, m.PasswordQuestion, m.Comment, m.IsApproved,", vbTab))
        sb.AppendLine(String.Format("{0}{0}m.CreateDate,", vbTab))
        sb.AppendLine(String.Format("{0}{0}m.LastLoginDate,", vbTab))
        sb.AppendLine(String.Format("{0}{0}u.LastActivityDate,", vbTab))
        sb.AppendLine(String.Format("{0}{0}m.LastPasswordChangedDate,", vbTab))
        sb.AppendLine(String.Format("{0}{0}u.UserId, m.IsLockedOut,", vbTab))
        sb.AppendLine(String.Format("{0}{0}m.LastLockoutDate", vbTab))
        sb.AppendLine(String.Format("{0}FROM dbo.aspnet_Membership m, dbo.aspnet_Users u, #PageIndexForUsers p", vbTab))
        sb.AppendLine(String.Format("{0}WHERE u.UserId = p.UserId AND u.UserId = m.UserId AND", vbTab))
        sb.AppendLine(String.Format("{0}{0}p.IndexId >= @PageLowerBound AND p.IndexId <= @PageUpperBound", vbTab))
        sb.AppendLine(String.Format("{0}ORDER BY u.UserName", vbTab))
        sb.AppendLine(String.Empty)
        ' The count covers every unapproved user in the temp table, not just the current page, and
        ' reaches the caller only as the procedure's return value.
        sb.AppendLine(String.Format("{0}SELECT @TotalRecords = COUNT(*)", vbTab))
        sb.AppendLine(String.Format("{0}FROM #PageIndexForUsers", vbTab))
        sb.AppendLine(String.Format("{0}RETURN @TotalRecords", vbTab))
        ' This format string has no placeholder, so the tab argument is ignored and "End" is
        ' written unindented. T-SQL keywords are case-insensitive, so it still closes the BEGIN.
        sb.AppendLine(String.Format("End", vbTab))

        Return sb.ToString
    End Function

    Public Shared Function ChangeUserNameCommandText() As String
        Dim sb As New StringBuilder()
        sb.AppendLine(String.Format("CREATE PROCEDURE [dbo].[{0}]", ProcNames.qd_aspnet_Membership_ChangeUserName))
        sb.AppendLine(String.Format("{0}@ApplicationName nvarchar(256),", vbTab))
        sb.AppendLine(String.Format("{0}@UserId uniqueidentifier,", vbTab))
        sb.AppendLine(String.Format("{0}@NewUserName nvarchar(256)", vbTab))
        sb.AppendLine("AS")
        sb.AppendLine("BEGIN")
        sb.AppendLine(String.Format("{0}DECLARE @ApplicationId uniqueidentifier", vbTab))
        sb.AppendLine(String.Format("{0}SELECT  @ApplicationId = NULL", vbTab))
        sb.AppendLine(String.Format("{0}DECLARE @ExistingUserId uniqueidentifier", vbTab))
        sb.AppendLine(String.Format("{0}SELECT @ExistingUserId = NULL", vbTab))
        sb.AppendLine(String.Format("{0}DECLARE @ErrorCode int", vbTab))
        sb.AppendLine(String.Format("{0}SET @ErrorCode = 0", vbTab))
        sb.AppendLine(String.Format("{0}DECLARE @TranStarted bit", vbTab))
        sb.AppendLine(String.Format("{0}SET @TranStarted = 0", vbTab))
        ' A transaction is started only when none is open, and @TranStarted records that fact. The
        ' procedure therefore commits or rolls back only its own transaction and leaves any outer
        ' one to the caller.
        sb.AppendLine(String.Format("{0}IF( @@TRANCOUNT = 0 )", vbTab))
        sb.AppendLine(String.Format("{0}{0}BEGIN", vbTab))
        sb.AppendLine(String.Format("{0}{0}BEGIN TRANSACTION", vbTab))
        sb.AppendLine(String.Format("{0}{0}SET @TranStarted = 1", vbTab))
        sb.AppendLine(String.Format("{0}{0}END", vbTab))
        sb.AppendLine(String.Format("{0}ELSE", vbTab))
        sb.AppendLine(String.Format("{0}{0}SET @TranStarted = 0", vbTab))
        ' The application id comes back through the OUTPUT parameter. An error here sets -1 and
        ' jumps to Cleanup before any user row is touched.
        sb.AppendLine(String.Format("{0}EXEC dbo.aspnet_Applications_CreateApplication @ApplicationName, @ApplicationId OUTPUT", vbTab))
        sb.AppendLine(String.Format("{0}IF( @@ERROR <> 0 )", vbTab))
        sb.AppendLine(String.Format("{0}{0}BEGIN", vbTab))
        sb.AppendLine(String.Format("{0}{0}SET @ErrorCode = -1", vbTab))
        sb.AppendLine(String.Format("{0}{0}GoTo Cleanup", vbTab))
        sb.AppendLine(String.Format("{0}{0}END", vbTab))
        ' The search is limited to the same application and matches lowered names, so names that
        ' differ only in case count as the same name.
        sb.AppendLine(String.Format("{0}SELECT  @ExistingUserId = UserId FROM dbo.aspnet_Users ", vbTab))
        sb.AppendLine(String.Format("{0}WHERE LOWER(@NewUserName) = LoweredUserName AND @ApplicationId = ApplicationId", vbTab))
        sb.AppendLine(String.Format("{0}IF ( @ExistingUserID IS NULL)", vbTab))
        sb.AppendLine(String.Format("{0}{0}BEGIN", vbTab))
        ' LoweredUserName is updated together with UserName so that later case-insensitive lookups
        ' find the new name.
        sb.AppendLine(String.Format("{0}{0}UPDATE dbo.aspnet_Users SET UserName = @NewUserName, LoweredUserName= LOWER(@NewUserName) WHERE userID=@UserID", vbTab))
        sb.AppendLine(String.Format("{0}{0}END", vbTab))
        sb.AppendLine(String.Format("{0}ELSE", vbTab))
        sb.AppendLine(String.Format("{0}{0}BEGIN", vbTab))
        sb.AppendLine(String.Format("{0}{0}IF( @ExistingUserID = @UserId)", vbTab))
        sb.AppendLine(String.Format("{0}{0}{0}BEGIN", vbTab))
        sb.AppendLine(String.Format("{0}{0}{0}SET @ErrorCode = 1", vbTab))
        sb.AppendLine(String.Format("{0}{0}{0}GOTO Cleanup", vbTab))
        sb.AppendLine(String.Format("{0}{0}{0}END", vbTab))
        sb.AppendLine(String.Format("{0}{0}ELSE", vbTab))
        sb.AppendLine(String.Format("{0}{0}{0}BEGIN", vbTab))
        sb.AppendLine(String.Format("{0}{0}{0}SET @ErrorCode = 2", vbTab))
        sb.AppendLine(String.Format("{0}{0}{0}GoTo Cleanup", vbTab))
        sb.AppendLine(String.Format("{0}{0}{0}END", vbTab))
        sb.AppendLine(String.Format("{0}{0}END", vbTab))
        ' @@ERROR reflects only the statement just before it, which on the rename path is the
        ' UPDATE.
        sb.AppendLine(String.Format("{0}IF( @@ERROR <> 0 )", vbTab))
        sb.AppendLine(String.Format("{0}{0}BEGIN", vbTab))
        sb.AppendLine(String.Format("{0}{0}SET @ErrorCode = -1", vbTab))
        sb.AppendLine(String.Format("{0}{0}GoTo Cleanup", vbTab))
        sb.AppendLine(String.Format("{0}{0}END", vbTab))
        sb.AppendLine(String.Format("{0}IF( @TranStarted = 1 )", vbTab))
        sb.AppendLine(String.Format("{0}{0}BEGIN", vbTab))
        sb.AppendLine(String.Format("{0}{0}SET @TranStarted = 0", vbTab))
        sb.AppendLine(String.Format("{0}{0}COMMIT TRANSACTION", vbTab))
        sb.AppendLine(String.Format("{0}{0}END", vbTab))
        ' Returning here on success skips the Cleanup label, so a committed rename is never
        ' followed by the rollback code.
        sb.AppendLine(String.Format("{0}Return 0", vbTab))
        ' Every failure path jumps here. It rolls back only a transaction this procedure started
        ' and then returns the code that was set.
        sb.AppendLine("Cleanup:")
        sb.AppendLine(String.Format("{0}IF( @TranStarted = 1 )", vbTab))
        sb.AppendLine(String.Format("{0}{0}BEGIN", vbTab))
        sb.AppendLine(String.Format("{0}{0}SET @TranStarted = 0", vbTab))
        sb.AppendLine(String.Format("{0}{0}ROLLBACK TRANSACTION", vbTab))
        sb.AppendLine(String.Format("{0}{0}END", vbTab))
        sb.AppendLine(String.Format("{0}RETURN @ErrorCode", vbTab))
        sb.AppendLine("END")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' The generated procedure returns the PasswordAnswer column for one user id. It yields one
    ''' row, or none when the id is unknown, and it does not filter by application.
    ''' </summary>
    Public Shared Function GetPasswordAnswerCommandText() As String
        Dim sb As New StringBuilder()

        sb.AppendLine(String.Format("create PROCEDURE [dbo].[{0}]", ProcNames.qd_aspnet_Membership_GetPasswordAnswer))
        sb.AppendLine("@UserId uniqueidentifier")
        sb.AppendLine("AS")
        sb.AppendLine("SELECT PasswordAnswer FROM dbo.aspnet_Membership WHERE UserID=@UserID")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' The text runs as plain command text. CREATE PROCEDURE must be the first statement in its
    ''' batch, which is why each script begins with it.
    ''' </summary>
    Public Shared Sub CreateChangeUserNameProcedure(ByVal connectionString As String)
        SqlHelper.ExecuteNonQuery(connectionString, CommandType.Text, ChangeUserNameCommandText)
    End Sub

    Public Shared Sub CreateGetPasswordAnswerProcedure(ByVal connectionString As String)
        SqlHelper.ExecuteNonQuery(connectionString, CommandType.Text, GetPasswordAnswerCommandText)
    End Sub

    Public Shared Sub CreateFindUnapprovedUsersProcedure(ByVal connectionString As String)
        SqlHelper.ExecuteNonQuery(connectionString, CommandType.Text, FindUnapprovedUsersCommandText)
    End Sub
    ''' <summary>
    ''' Any exception from the check or the creation is rethrown as a plain Exception. Its message
    ''' names the procedure and appends the original message, but the original exception is not
    ''' attached as an inner exception.
    ''' </summary>
    Friend Shared Sub EnsureChangeUserNameProcedureExists(ByVal connectionstring As String)
        ' The match uses ROUTINE_NAME alone, so a routine with this name in any schema counts as
        ' present and prevents creation.
        Dim sqlSelectProcText As String = String.Format("select * from INFORMATION_SCHEMA.ROUTINES where ROUTINE_NAME='{0}'", ProcNames.qd_aspnet_Membership_ChangeUserName)

        Try
            ' A Nothing scalar means no routine row matched. Only then is the procedure created,
            ' so repeated calls do not try to create it again.
            If SqlHelper.ExecuteScalar(connectionstring, CommandType.Text, sqlSelectProcText) Is Nothing Then
                CreateChangeUserNameProcedure(connectionstring)
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Unable to create stored procedure {0}. Please run SQL Script to create procedure within SQL Server. {1}", ProcNames.qd_aspnet_Membership_ChangeUserName, ex.Message))
        End Try

    End Sub
    ''' <summary>
    ''' Runs the same check, create and wrap sequence for the password-answer procedure.
    ''' </summary>
    Friend Shared Sub EnsureGetPasswordAnswerProcedureExists(ByVal connectionstring As String)
        Dim sqlSelectProcText As String = String.Format("select * from INFORMATION_SCHEMA.ROUTINES where ROUTINE_NAME='{0}'", ProcNames.qd_aspnet_Membership_GetPasswordAnswer)

        Try
            If SqlHelper.ExecuteScalar(connectionstring, CommandType.Text, sqlSelectProcText) Is Nothing Then
                CreateGetPasswordAnswerProcedure(connectionstring)
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Unable to create stored procedure {0}. Please run SQL Script to create procedure within SQL Server. {1}", ProcNames.qd_aspnet_Membership_GetPasswordAnswer, ex.Message))
        End Try
    End Sub
    ''' <summary>
    ''' Runs the same check, create and wrap sequence for the unapproved-users paging procedure.
    ''' </summary>
    Friend Shared Sub EnsureFindUnapprovedUsersProcedureExists(ByVal connectionstring As String)
        Dim sqlSelectProcText As String = String.Format("select * from INFORMATION_SCHEMA.ROUTINES where ROUTINE_NAME='{0}'", ProcNames.qd_aspnet_Membership_FindUnapprovedUsers)

        Try
            If SqlHelper.ExecuteScalar(connectionstring, CommandType.Text, sqlSelectProcText) Is Nothing Then
                CreateFindUnapprovedUsersProcedure(connectionstring)
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Unable to create stored procedure {0}. Please run SQL Script to create procedure within SQL Server. {1}", ProcNames.qd_aspnet_Membership_FindUnapprovedUsers, ex.Message))
        End Try

    End Sub
End Class
End Namespace
