Imports System.IO
Imports Xunit

Public Class InstallTests
    Inherits ProgramTest

    ''' <summary>
    ''' Each row gives a mod id and the comma-separated add-on folders its zip must leave under
    ''' Interface/AddOns: one folder for ids 1 and 2, two for id 3.
    ''' </summary>
    <Theory>
    <InlineData("1", "BagSort")>
    <InlineData("2", "ChatStamp")>
    <InlineData("3", "RaidFrames,RaidFrames_Options")>
    Public Sub EachZipLayoutEndsInTheAddOnsFolder(ByVal id As String, ByVal folders As String)
        Dim game As String = StartProgram()

        Assert.Contains("Installation complete!", Visit(InstallLink(id, "2026-12-01")))

        For Each folder As String In folders.Split(","c)
            Assert.True(File.Exists(Path.Combine(game, "Interface", "AddOns", folder, folder & ".toc")))
            Assert.Equal(id, File.ReadAllText(Path.Combine(game, "Interface", "AddOns", folder, "UICentral.ModIndex")))
        Next
        Dim versions As String = Path.Combine(game, "UICentral", id)
        Assert.Equal("2026-12-01", File.ReadAllText(versions & ".VersionDate"))
        Assert.Equal("Mod" & id, File.ReadAllText(versions & ".VersionName"))
        ' Both sides are sorted, so the index file may list the folders in any order.
        Assert.Equal(folders.Split(","c).OrderBy(Function(f) f), File.ReadAllLines(versions & ".VersionIndex").OrderBy(Function(f) f))
        ' The three entries are the date, name and index files checked above, so nothing else is
        ' left in that folder.
        Assert.Equal(3, Directory.GetFileSystemEntries(Path.Combine(game, "UICentral")).Length)
    End Sub

    <Fact>
    Public Sub OnlyANewerDateInstallsAgain()
        Dim game As String = StartProgram()
        Dim code As String = Path.Combine(game, "Interface", "AddOns", "BagSort", "BagSort.lua")
        Visit(InstallLink("1", "2026-11-02"))
        ' Deleting one installed file shows whether the next visit extracts the zip again.
        File.Delete(code)

        ' This is the same date as before, so the file must stay deleted.
        Dim page As String = Visit(InstallLink("1", "2026-11-02"))
        Assert.Contains("Your version of this mod is up to date.", page)
        Assert.DoesNotContain("Downloading", page)
        Assert.False(File.Exists(code))

        Assert.Contains("Installation complete!", Visit(InstallLink("1", "2026-11-03")))
        Assert.True(File.Exists(code))
        Assert.Equal("2026-11-03", File.ReadAllText(Path.Combine(game, "UICentral", "1.VersionDate")))
    End Sub

    <Fact>
    Public Sub DownloadAndExtractionErrorsAreReported()
        StartProgram()

        Assert.Contains("An error was encountered while attempting to download the mod.", Visit(InstallLink("9", "2026-12-01")))
        ' With update.txt as the zip path, the download gets the server's version text, which is
        ' no zip, so extraction fails.
        Assert.Contains("Error while extracting.", Visit(InstallLink("8", "2026-12-01", "update.txt")))
    End Sub
End Class
