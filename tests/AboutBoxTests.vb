Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The designer's About box, a WinForms dialog (the test command runs under Xvfb).
''' </summary>
Public Class AboutBoxTests

    <Fact>
    Public Sub OpensWithItsResourcesAndTheHostProgramsInfo()
        Using box As New AboutBox()
            box.Show()
            Application.DoEvents()
            Dim host As AssemblyName = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly()).GetName()
            Assert.StartsWith("About ", box.Text)
            Assert.Equal(String.Format("Version {0}", host.Version), box.LabelVersion.Text)
            box.Close()
        End Using
    End Sub
End Class
