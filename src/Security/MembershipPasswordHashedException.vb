' Exception type that passes only a caller-supplied message to Exception.
Namespace Security
Public Class MembershipPasswordHashedException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
End Namespace
