Imports System.Net
Imports System.Windows.Forms
Imports UICentralNamespace.My
Imports Xunit

Public Class StartTests
    <Fact>
    Public Sub UnreachableUpdateServerIsReported()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & ClosedPort())
        Dim messages As List(Of String) = AnswerMessageBoxes(DialogResult.OK)

        MyProject.Forms.UICentral.Show()

        Assert.Equal("Unable to connect.", MyProject.Forms.UICentralUpdate.Label2.Text)
        Assert.Contains("communicate with the update server", Assert.Single(messages))
    End Sub
End Class
