Imports System.Windows.Forms
Imports UICentralNamespace.My
Imports Xunit

Public Class LinkTests
    Inherits ProgramTest

    <Fact>
    Public Sub ALinkThatIsNotHttpStartsNothingAndIsCancelled()
        StartProgram()
        Dim cancelled As Boolean = False
        ' This keeps the Cancel value of the last navigation. Here that is the go.php link, whose
        ' target is an ftp address.
        AddHandler MyProject.Forms.UICentral.WebBrowser1.Navigating, Sub(sender As Object, e As WebBrowserNavigatingEventArgs) cancelled = e.Cancel

        Visit("go.php$ftp://mods.example/bagsort")

        Assert.True(cancelled)
    End Sub
End Class
