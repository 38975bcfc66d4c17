' Stand-in for the mod server at AppHttpPath, which can't be had here: an HttpListener that
' answers under /uitool/ what the program reads, computed from the catalogue and the mod
' folders in data/. The program reaches it through http_proxy.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text

Public Class Server
    Private ReadOnly Listener As New HttpListener()
    Private ReadOnly Version As String
    Private ReadOnly NewVersionFile As String
    Private ReadOnly Data As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")

    ' Arguments: the port, the newest version ("0": down for maintenance), the new version's file.
    Public Shared Sub Main(ByVal args() As String)
        Call New Server(args(0), args(1), args(2)).Start()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub New(ByVal port As Integer, ByVal version As String, ByVal newVersionFile As String)
        Me.Version = version
        Me.NewVersionFile = newVersionFile
        Listener.Prefixes.Add("http://*:" & port & "/")
        Listener.Start()
    End Sub

    ' Answers the requests on a background thread, for a caller that goes on.
    Public Sub Start()
        Dim thread As New Threading.Thread(Sub()
                                               Do
                                                   Answer(Listener.GetContext())
                                               Loop
                                           End Sub)
        thread.IsBackground = True
        thread.Start()
    End Sub

    ' Each mod of the catalogue: id;last updated;name;home page
    Private Function Catalogue() As String()()
        Return File.ReadAllLines(Path.Combine(Data, "catalogue.txt")).Select(Function(line) line.Split(";"c)).ToArray()
    End Function

    Private Function FindMod(ByVal id As String) As String()
        Return Catalogue().FirstOrDefault(Function(m) m(0) = id)
    End Function

    ' The add-on folders of a mod, in whichever layout its zip has them.
    Private Function AddOnFolders(ByVal id As String) As String()
        Dim root As String = Path.Combine(Data, id)
        For Each layout As String In {"Interface/AddOns", "AddOns"}
            If Directory.Exists(Path.Combine(root, layout)) Then root = Path.Combine(root, layout) : Exit For
        Next
        Return Directory.GetDirectories(root).Select(Function(folder) Path.GetFileName(folder)).ToArray()
    End Function

    Private Function InstallLink(ByVal m As String(), ByVal host As String) As String
        Return "<a href=""install.php?id=" & m(0) & "&mod=" & m(0) & ";http://" & host & "/uitool/files/" & m(0) & ".zip;" & m(1) & ";" & m(2) & """>Install " & m(2) & "</a> (updated " & m(1) & ") <a href=""go.php$" & m(3) & """>Home page</a><br />"
    End Function

    Private Shared Function Page(ByVal body As String) As String
        Return "<html><body><h3>UI Central</h3><a href=""index.php"">Your mods</a><br /><br />" & body & "</body></html>"
    End Function

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim query As Specialized.NameValueCollection = request.QueryString
        Dim name As String = request.Url.AbsolutePath.Replace("/uitool/", "")
        Dim body As Byte() = Nothing
        Dim text As String = Nothing
        Dim found As String() = FindMod(query("id"))
        Select Case name
            Case "update.txt"
                text = Version
            Case "uicentral.exe"
                body = File.ReadAllBytes(NewVersionFile)
            Case "index.php"
                text = Page("<div id=""yourmods""></div><div id=""view"">" & String.Concat(Catalogue().Select(Function(m) InstallLink(m, request.UserHostName))) & "<br /><a href=""scan.php"">Scan for mods</a></div>")
            Case "install.php"
                text = Page("<div id=""view""></div>")
            Case "update.php"
                If found IsNot Nothing Then text = Page("<div id=""view"">" & InstallLink(found, request.UserHostName) & "</div>")
            Case "remove.php", "scan.php"
                text = Page("<div id=""yourmods""></div>")
            Case "name.php"
                If found IsNot Nothing Then text = found(2)
            Case "scansearch.php"
                Dim match As String() = Catalogue().FirstOrDefault(Function(m) AddOnFolders(m(0)).Contains(query("folder")))
                text = If(match Is Nothing, "N", match(0) & ";" & match(1) & ";" & match(2))
            Case Else
                Dim id As String = Path.GetFileNameWithoutExtension(name)
                If name = "files/" & id & ".zip" AndAlso FindMod(id) IsNot Nothing Then body = Zip(Path.Combine(Data, id))
        End Select
        If text IsNot Nothing Then body = Encoding.ASCII.GetBytes(text)
        If body Is Nothing Then
            context.Response.StatusCode = 404
        Else
            context.Response.ContentLength64 = body.Length
            context.Response.OutputStream.Write(body, 0, body.Length)
        End If
        context.Response.Close()
    End Sub

    Private Shared Function Zip(ByVal folder As String) As Byte()
        Dim stream As New MemoryStream()
        Using archive As New ZipArchive(stream, ZipArchiveMode.Create, True)
            For Each file As String In Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
                archive.CreateEntryFromFile(file, file.Substring(folder.Length + 1).Replace("\"c, "/"c))
            Next
        End Using
        Return stream.ToArray()
    End Function
End Class
