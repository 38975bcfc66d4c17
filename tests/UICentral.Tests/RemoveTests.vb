Imports System.IO
Imports Xunit

Public Class RemoveTests
    Inherits ProgramTest

    <Fact>
    Public Sub RemovingAModDeletesItsFoldersAndVersionFiles()
        Dim game As String = StartProgram()
        Visit(InstallLink("3", "2026-12-01"))

        ' Per InstallTests, mod 3 installed two folders, RaidFrames and RaidFrames_Options.
        ' Removal must delete both, which leaves AddOns empty.
        Assert.Contains("The mod has been sucessfully removed.", Visit("remove.php?id=3"))

        Assert.Empty(Directory.GetDirectories(Path.Combine(game, "Interface", "AddOns")))
        Assert.False(File.Exists(Path.Combine(game, "UICentral", "3.VersionDate")))
        Assert.False(File.Exists(Path.Combine(game, "UICentral", "3.VersionIndex")))
    End Sub
End Class
