Imports System.Windows.Forms
Imports UICentralNamespace.My
Imports Xunit

Public Class StartTests
    Inherits ProgramTest

    <Fact>
    Public Sub UnreachableUpdateServerIsReported()
        ' ClosedPort stops its listener after taking the port, so nothing answers there and the
        ' update check cannot connect.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & ClosedPort())
        Dim messages As List(Of String) = AnswerMessageBoxes(Function(text) DialogResult.OK)

        MyProject.Forms.UICentral.Show()

        Assert.Equal("Unable to connect.", MyProject.Forms.UICentralUpdate.Label2.Text)
        Assert.Contains("communicate with the update server", Assert.Single(messages))
    End Sub

    <Fact>
    Public Sub UpToDateServerLeadsToStartUpInTheGameFolder()
        Dim game As String = NewGame()
        ' Version 6 counts as current, so no update is offered and start-up goes on.
        StartServer("6")
        Dim update As UICentralNamespace.UICentralUpdate = MyProject.Forms.UICentralUpdate

        MyProject.Forms.UICentral.Show()

        Assert.Equal("No update avaliable.", update.Label2.Text)
        ' The registry value is the game folder with a trailing "/", yet WoWPath must equal the
        ' folder without it.
        Assert.Equal(game, MyProject.Forms.UICentral.WoWPath)
    End Sub

    <Fact>
    Public Sub ServerDownForMaintenanceClosesTheProgram()
        ' A newest version of "0" means the server is down for maintenance.
        StartServer("0")
        Dim messages As List(Of String) = AnswerMessageBoxes(Function(text) DialogResult.OK)
        Dim main As UICentralNamespace.UICentral = MyProject.Forms.UICentral

        main.Show()

        Assert.Equal("Down for maintainance.", MyProject.Forms.UICentralUpdate.Label2.Text)
        Assert.Contains("down for maintainance", Assert.Single(messages))
        Assert.False(main.Visible)
    End Sub
End Class
