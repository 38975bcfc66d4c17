Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test drives the program's own forms; what a test leaves open is closed after it.
Public MustInherit Class ProgramTest
    Implements IDisposable

    ' Answers the program's message boxes in turn and keeps their texts.
    Protected Shared Function AnswerMessageBoxes(ByVal ParamArray answers() As DialogResult) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each form As Form In Application.OpenForms
                    Dim text As FieldInfo = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    If text Is Nothing OrElse Not form.Visible Then Continue For
                    texts.Add(text.GetValue(form))
                    form.DialogResult = answers(Math.Min(texts.Count, answers.Length) - 1)
                    If texts.Count >= answers.Length Then timer.Stop()
                    Exit For
                Next
            End Sub
        timer.Start()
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

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
            form.Close()
        Next
    End Sub
End Class
