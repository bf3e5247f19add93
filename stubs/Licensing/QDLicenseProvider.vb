' Stand-in for the vendor's licence component, which is not in this source and can't be had.
' It issues no licence: every check is refused, so the control shows its licence message.
Imports System.ComponentModel

Namespace UI.WebControls
''' <summary>
''' Always refuses: GetLicense gives Nothing, or throws a LicenseException when exceptions are
''' allowed.
''' </summary>
Public Class QDLicenseProvider
    Inherits LicenseProvider

    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        If allowExceptions Then
            Throw New LicenseException(type, instance)
        End If
        Return Nothing
    End Function
End Class

''' <summary>
''' A trial licence. The stand-in provider never issues one.
''' </summary>
Public Class ExpiringLicense
    Inherits License

    Public Overrides ReadOnly Property LicenseKey() As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Overrides Sub Dispose()
    End Sub
End Class
End Namespace
