Imports System.Data.SqlClient
Imports Xunit
Imports EldaFen.Web.Security
Imports EldaFen.Web.Security.MembershipSupport

''' <summary>
''' SQLProc creates its procedures on a database that lacks them (a fresh database of the
''' SQL Server stand-in the test site runs).
''' </summary>
<Collection("Site")>
Public Class SqlProcTests

    ''' <summary>
    ''' Checks that SQLProc's Ensure methods create three stored procedures on a database named by
    ''' replacing aspnetdb in the site's connection string with a unique name. The exists lambda
    ''' looks a procedure up by name in INFORMATION_SCHEMA.ROUTINES. This lets the test see each
    ''' procedure absent first and present afterwards.
    ''' </summary>
    <Fact>
    Public Sub EnsureCreatesTheMissingProceduresOnce()
        Dim connectionString As String = TestSite.ConnectionString.Replace("aspnetdb", TestSite.UniqueName("empty"))
        Dim names() As String = {SQLProc.ProcNames.qd_aspnet_Membership_ChangeUserName, SQLProc.ProcNames.qd_aspnet_Membership_GetPasswordAnswer, SQLProc.ProcNames.qd_aspnet_Membership_FindUnapprovedUsers}
        Dim exists As Func(Of String, Boolean) = Function(name) SqlHelper.ExecuteScalar(connectionString, CommandType.Text, String.Format("select * from INFORMATION_SCHEMA.ROUTINES where ROUTINE_NAME='{0}'", name)) IsNot Nothing
        Assert.All(names, Sub(name) Assert.False(exists(name)))
        ' Calling a procedure that does not exist yet fails with a SqlException.
        Assert.Throws(Of SqlException)(Sub() SqlHelper.ExecuteScalar(connectionString, SQLProc.ProcNames.qd_aspnet_Membership_GetPasswordAnswer, Guid.NewGuid))

        SQLProc.EnsureChangeUserNameProcedureExists(connectionString)
        SQLProc.EnsureGetPasswordAnswerProcedureExists(connectionString)
        SQLProc.EnsureFindUnapprovedUsersProcedureExists(connectionString)
        Assert.All(names, Sub(name) Assert.True(exists(name)))
        ' A second Ensure call must succeed, while calling Create directly fails because the
        ' procedure already exists.
        SQLProc.EnsureFindUnapprovedUsersProcedureExists(connectionString)
        Assert.Throws(Of SqlException)(Sub() SQLProc.CreateFindUnapprovedUsersProcedure(connectionString))
        ' Once the procedure exists, an unknown key returns no row, which gives Nothing.
        Assert.Null(SqlHelper.ExecuteScalar(connectionString, SQLProc.ProcNames.qd_aspnet_Membership_GetPasswordAnswer, Guid.NewGuid))
    End Sub
End Class
