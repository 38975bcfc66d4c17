Imports System.IO
Imports System.Windows.Forms
Imports Xunit

Public Class ScanTests
    Inherits ProgramTest

    <Fact>
    Public Sub NoAtTheStartAbortsTheScan()
        StartProgram()
        ' Every question gets No, so the opening question about scanning already stops the scan,
        ' and it is the only one asked.
        Dim questions As List(Of String) = AnswerMessageBoxes(Function(text) DialogResult.No)

        Assert.Contains("Scan aborted by user.", Visit("scan.php"))
        Assert.Contains("scan for mods which it does not recognise", Assert.Single(questions))
    End Sub

    <Fact>
    Public Sub ConfirmedMatchesAreRecognisedAndTheRestSkipped()
        Dim game As String = StartProgram()
        Visit(InstallLink("1", "2026-11-02"))
        Dim addOns As String = Path.Combine(game, "Interface", "AddOns")
        ' These folders are made by hand, so none has a UICentral.ModIndex file like the one the
        ' install of mod 1 wrote into BagSort.
        For Each copiedByHand As String In {"ChatStamp", "RaidFrames", "Unknown", "Blizzard_Raid"}
            Directory.CreateDirectory(Path.Combine(addOns, copiedByHand))
        Next
        ' Yes also answers the opening question, so the scan runs.
        Dim questions As List(Of String) = AnswerMessageBoxes(Function(text) If(text.Contains("RaidFrames"), DialogResult.No, DialogResult.Yes))

        Dim page As String = Visit("scan.php")

        Assert.Contains("Scan complete!", page)
        Assert.Contains("ChatStamp is now recognised by UI Central!", page)
        Assert.Contains("RaidFrames was an incorrect match, skipping.", page)
        Assert.Contains("Unknown was not found in the database.", page)
        Assert.Contains("BagSort was installed using UI Central, skipping.", page)
        Assert.DoesNotContain("Blizzard_", page)
        ' Three questions are asked: the opening one, ChatStamp's match and RaidFrames' match.
        ' Unknown has no match, BagSort is skipped as installed, and Blizzard_Raid gets no
        ' question.
        Assert.Equal(3, questions.Count)
        Assert.Equal("2", File.ReadAllText(Path.Combine(addOns, "ChatStamp", "UICentral.ModIndex")))
        ' No install link gave mod 2 a date, so this one comes from the scansearch.php answer
        ' (id;last updated;name).
        Assert.Equal("2026-10-15", File.ReadAllText(Path.Combine(game, "UICentral", "2.VersionDate")))
        Assert.False(File.Exists(Path.Combine(game, "UICentral", "3.VersionDate")))
        Assert.False(File.Exists(Path.Combine(addOns, "UICentral.ModIndex")))
    End Sub
End Class
