Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports UICentralNamespace.My
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test drives the program's own forms; what a test leaves open is closed after it.
Public MustInherit Class ProgramTest
    Implements IDisposable

    Private ReadOnly Answering As New Timer With {.Interval = 50}

    ' Answers the program's message boxes as it is told by their texts, and keeps the texts.
    Protected Function AnswerMessageBoxes(ByVal answer As Func(Of String, DialogResult)) As List(Of String)
        Dim texts As New List(Of String)
        AddHandler Answering.Tick,
            Sub()
                For Each form As Form In Application.OpenForms
                    Dim text As FieldInfo = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    If text Is Nothing OrElse Not form.Visible Then Continue For
                    texts.Add(text.GetValue(form))
                    form.DialogResult = answer(texts.Last())
                    Exit For
                Next
            End Sub
        Answering.Start()
        Return texts
    End Function

    Protected Shared Function ClosedPort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ClosedPort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ' The server stand-in on a free port, reached through the default proxy as through http_proxy.
    Protected Shared Sub StartServer(ByVal version As String)
        Dim port As Integer = ClosedPort()
        Call New ModServer.Server(port, version, GetType(ProgramTest).Assembly.Location).Start()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port)
    End Sub

    ' A stand-in game install, where the program's registry value points.
    Protected Shared Function NewGame() As String
        Dim game As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(game, "Interface", "AddOns"))
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Blizzard Entertainment\World of Warcraft", "InstallPath", game & "/")
        Return game
    End Function

    ' Starts the program against an up-to-date server and returns the game folder once the mod page is shown.
    Protected Shared Function StartProgram() As String
        StartProgram = NewGame()
        StartServer("6")
        PageAfter(AddressOf MyProject.Forms.UICentral.Show)
    End Function

    Protected Shared Function InstallLink(ByVal id As String, ByVal lastUpdated As String, Optional ByVal zip As String = Nothing) As String
        Return "install.php?id=" & id & "&mod=" & id & ";http://ui.example/uitool/" & If(zip, "files/" & id & ".zip") & ";" & lastUpdated & ";Mod" & id
    End Function

    ' Follows a link of the page as a person would; returns the page's text once the program has handled it.
    Protected Shared Function Visit(ByVal link As String) As String
        Return PageAfter(Sub() MyProject.Forms.UICentral.WebBrowser1.Navigate(link))
    End Function

    ' The browser finishes a page in the same turn of the message loop that it is navigated in.
    Private Shared Function PageAfter(ByVal go As Action) As String
        Dim browser As WebBrowser = MyProject.Forms.UICentral.WebBrowser1
        Dim navigated As Boolean = False
        Dim handler As WebBrowserNavigatedEventHandler = Sub() navigated = True
        AddHandler browser.Navigated, handler
        go()
        WaitFor(Function() navigated)
        RemoveHandler browser.Navigated, handler
        Return browser.Controls(0).Text
    End Function

    Protected Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim limit As Date = Date.Now.AddSeconds(20)
        Do Until condition()
            Assert.True(Date.Now < limit, "The program did not get there in time.")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Answering.Stop()
        For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
            form.Close()
        Next
    End Sub
End Class
