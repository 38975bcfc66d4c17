Imports Xunit

Public Class ModListTests
    Inherits ProgramTest

    <Fact>
    Public Sub InstalledModsAreListedByNameWithRemoveLinks()
        StartProgram()
        Visit(InstallLink("1", "2026-11-02"))
        Visit(InstallLink("2", "2026-10-15"))
        Visit(InstallLink("3", "2026-12-01"))

        ' The install links name the mods Mod1 to Mod3, so the names expected below do not come
        ' from those links.
        Dim page As String = Visit("index.php")

        Assert.Contains("BagSort remove.php?id=1", page)
        Assert.Contains("ChatStamp remove.php?id=2", page)
        Assert.Contains("RaidFrames remove.php?id=3", page)
    End Sub
End Class
