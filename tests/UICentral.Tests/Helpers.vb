Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Helpers

    ' Answers the program's message boxes in turn and keeps their texts.
    Public Function AnswerMessageBoxes(ByVal ParamArray answers() As DialogResult) As List(Of String)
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

    Public Function ClosedPort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ClosedPort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function
End Module
