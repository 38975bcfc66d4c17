Imports System.IO
Imports System.Net
Imports Microsoft.Win32
Imports Xceed.Zip
Imports Xceed.FileSystem

Public Class UICentral
    ''' <summary>
    ''' Sent to the server as the "v" query value when StartUp loads the index page.
    ''' </summary>
    Public AppVersion As Integer
    ''' <summary>
    ''' Base address that every server page in this class is built from: index.php, scansearch.php
    ''' and name.php.
    ''' </summary>
    Public AppHttpPath As String
    ''' <summary>
    ''' Install folder with no trailing backslash, which is why every path built from it starts its
    ''' suffix with "\". GetWoWPath fills it in StartUp.
    ''' </summary>
    Public WoWPath As String

    Private Sub UICentral_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The Xceed Zip licence has to be set before ZipArchive is used in InstallMod.
        Xceed.Zip.Licenser.LicenseKey = "YOUR-XCEED-ZIP-LICENSE-KEY"

        AppVersion = 6
        AppHttpPath = "http://ui.example/uitool"

        ' StartUp is not called from this handler, so WoWPath and the browser page stay unset
        ' until something else calls it.
        UICentralUpdate.Show()
        UICentralUpdate.InitiateUpdate()
    End Sub

    ''' <summary>
    ''' Loads the server index page first, then resolves WoWPath. The index page's DocumentCompleted
    ''' handler (YourMods) reads WoWPath, so the lookup only needs to finish before that event is
    ''' raised.
    ''' </summary>
    Public Sub StartUp()
        WebBrowser1.Navigate(AppHttpPath & "/index.php?v=" & AppVersion)
        WoWPath = GetWoWPath()
    End Sub

    Public Function GetWoWPath()
        ' Reads InstallPath from HKLM. When the key exists but the value is missing, the supplied
        ' default folder is returned instead. When the key itself is missing, GetValue returns
        ' Nothing.
        Dim Path As Object = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Blizzard Entertainment\World of Warcraft", "InstallPath", "C:\Program Files\World of Warcraft\")
        Dim WoWFolder As New DiskFolder(Path)
        If WoWFolder.Exists Then
            ' Drops the last character of the registry path, which is expected to be a trailing
            ' backslash. For example, "D:\Games\Client\" becomes "D:\Games\Client", matching how
            ' the other paths append "\UICentral" and "\Interface\AddOns".
            Return Path.ToString.Remove(Path.ToString.Length - 1, 1)
        Else
            ' On a missing folder the function reports the error, closes the form and hands back
            ' False as its result.
            GetWoWPath = False
            MsgBox("Could not find your WoW directory.", MsgBoxStyle.Critical, "UI Central - Error")
            Me.Close()
        End If
    End Function

    ''' <summary>
    ''' Routes on the page that finished loading. The server pages act as commands, and the query
    ''' string carries their arguments.
    ''' </summary>
    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        Dim Url As String = e.Url.AbsoluteUri

        If Url.Contains("index.php") Then
            YourMods()
        ElseIf Url.Contains("remove.php") Then
            ' Takes the text after the first '='. For example, ".../remove.php?id=15" yields ModID
            ' "15".
            RemoveMod(Url.Split("=")(1))
        ElseIf Url.Contains("scan.php") Then
            ScanMods()
        ElseIf Url.Contains("install.php") Then
            ' The install fields are read from the segment after the second '=' in the URL, not
            ' the first.
            Dim ModData As String() = Url.Split("=")
            Dim InstallData As String() = ModData(2).Split(";")
            InstallMod(InstallData(0), New Uri(InstallData(1)), InstallData(2), InstallData(3))
        End If
    End Sub

    Private Sub WebBrowser1_Navigating(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserNavigatingEventArgs) Handles WebBrowser1.Navigating
        ' Any go.php link is cancelled so the embedded browser never leaves the app's pages. The
        ' target after '$' is opened in the default browser, and only if it parses as an absolute
        ' http or https address.
        If e.Url.ToString.Contains("go.php") Then
            Dim LinkTarget As String = e.Url.ToString.Split("$")(1)
            Dim LinkUri As Uri = Nothing
            If Uri.TryCreate(LinkTarget, UriKind.Absolute, LinkUri) AndAlso (LinkUri.Scheme = Uri.UriSchemeHttp OrElse LinkUri.Scheme = Uri.UriSchemeHttps) Then
                Process.Start(LinkTarget)
            End If
            e.Cancel = True
        End If
    End Sub

    Public Sub YourMods()
        ' Lets the freshly loaded page settle before its "yourmods" element is rewritten.
        System.Windows.Forms.Application.DoEvents()
        ' Navigation is blocked while the list is rebuilt, so clicks cannot start another command
        ' midway. Every path through this method turns navigation back on.
        WebBrowser1.AllowNavigation = False
        WebBrowser1.Document.GetElementById("yourmods").InnerHtml = "<em>Click the bin to delete a mod, or the mod name to check for updates.<br /><br />Mods that are in red have an update avaliable, and you should download the new version.</em><br />"
        Dim WoWUICentralFolder As New DiskFolder(WoWPath & "\UICentral")

        ' Each installed mod is represented by a "<ID>.VersionIndex" file in WoWPath\UICentral.
        For Each FolderItem As DiskFile In WoWUICentralFolder.GetFiles(False)
            If FolderItem.Name.EndsWith(".VersionIndex") Then
                ' For "15.VersionIndex" the ID is "15". The name comes from the server through
                ' ModIDToName, so the list makes one web request per mod. The update and remove
                ' links route back through DocumentCompleted.
                WebBrowser1.Document.GetElementById("yourmods").InnerHtml += ("<br /><a href='update.php?id=" & FolderItem.Name.Split(".")(0) & "'>") + ModIDToName(FolderItem.Name.Split(".")(0))
                WebBrowser1.Document.GetElementById("yourmods").InnerHtml &= "</a> <a href='remove.php?id=" & FolderItem.Name.Split(".")(0) & "'><img src='images/trash.gif' align='absmiddle' border='0' /></a>"
            End If
            System.Windows.Forms.Application.DoEvents()
        Next
        WebBrowser1.AllowNavigation = True
    End Sub

    Public Sub RemoveMod(ByVal ModID As String)
        ' The VersionIndex file holds one AddOns folder name per line, as written by InstallMod or
        ' ScanMods. Blank lines are discarded. This read sits outside the Try, so a missing index
        ' file raises here before anything is deleted.
        Dim ModFolders As String() = GetFileContents(WoWPath & "\UICentral\" & ModID & ".VersionIndex").Split(New String() {vbNewLine}, StringSplitOptions.RemoveEmptyEntries)

        Try
            For Each ModFolder As String In ModFolders
                ' Deletes each listed folder and everything inside it.
                Directory.Delete(WoWPath & "\Interface\AddOns\" & ModFolder, True)
            Next
        Catch ex As DirectoryNotFoundException

        Catch ex As Exception
            ' Any other deletion failure stops the method here, leaving the mod's record files in
            ' place so the mod still appears in the list.
            WebBrowser1.Document.GetElementById("yourmods").InnerHtml = "An error was encountered while attempting to remove the mod."
            Exit Sub
        End Try

        Try
            ' Both record files are deleted inside one Try, so if the first delete throws, the
            ' second is skipped without any message. The .VersionName file is not removed here.
            File.Delete(WoWPath & "\UICentral\" & ModID & ".VersionDate")
            File.Delete(WoWPath & "\UICentral\" & ModID & ".VersionIndex")
        Catch ex As Exception

        End Try

        WebBrowser1.Document.GetElementById("yourmods").InnerHtml = "The mod has been sucessfully removed."
    End Sub

    ''' <summary>
    ''' Installs in this order: compare versions, download the zip to TEMP.TMP, extract it to a
    ''' per-mod staging folder, copy the add-on folders into Interface\AddOns, write the record
    ''' files and markers, then delete the staging folder and the download. Each early exit turns
    ''' navigation back on.
    ''' </summary>
    Public Sub InstallMod(ByVal ModID As String, ByVal ZipFileURL As Uri, ByVal LastUpdated As String, ByVal ModName As String)
        WebBrowser1.AllowNavigation = False

        Try
            ' Makes sure the UICentral record folder exists before any file is opened in it.
            ' CreateDirectory does nothing if the folder is already there.
            Directory.CreateDirectory(WoWPath & "\UICentral")
        Catch ex As Exception

        End Try

        WebBrowser1.Document.GetElementById("view").InnerHtml = "Checking for current version..."
        Dim CurrentVersion As DiskFile = New DiskFile(WoWPath & "\UICentral\" & ModID & ".VersionDate")
        If CurrentVersion.Exists Then
            Dim sr As StreamReader
            Dim ReadStream As FileStream
            ReadStream = New FileStream(WoWPath & "\UICentral\" & ModID & ".VersionDate", FileMode.Open, FileAccess.Read)
            sr = New StreamReader(ReadStream)
            Dim CurrentUpdated As Object = sr.ReadToEnd
            sr.Close()
            ReadStream.Close()

            ' Both values are compared as text, so the last-updated strings must sort in the same
            ' order as the versions for an out-of-date copy to be detected. If the stored value is
            ' equal or later, the method returns without downloading.
            If CurrentUpdated < LastUpdated Then
                WebBrowser1.Document.GetElementById("view").InnerHtml &= "done. Your version is out of date."
            Else
                WebBrowser1.Document.GetElementById("view").InnerHtml &= "done.<br /><strong>Your version of this mod is up to date.</strong>"
                WebBrowser1.AllowNavigation = True
                Exit Sub
            End If
        Else
            WebBrowser1.Document.GetElementById("view").InnerHtml &= "none found.<br />"
        End If

        ' Each download overwrites the same fixed temporary file.
        Dim SaveFile As New FileStream(WoWPath & "\UICentral\TEMP.TMP", FileMode.Create)

        Dim buf(1024) As Byte
        Dim bytesread As Integer
        Dim DownloadedBytes As Integer = 0
        ' The status text is captured once, so each progress update replaces the previous
        ' percentage instead of appending another line.
        Dim HTMLStatus As Object = WebBrowser1.Document.GetElementById("view").InnerHtml

        Try
            ' The request is made from the Uri's original text, exactly as it arrived in the page
            ' URL.
            Dim WebRequest As HttpWebRequest = HttpWebRequest.Create(ZipFileURL.OriginalString)
            Dim WebResp As HttpWebResponse = WebRequest.GetResponse
            Dim stream As IO.Stream = WebRequest.GetResponse.GetResponseStream
            Do
                ' Reads up to 1024 bytes per pass and stops after a read returns 0. That final
                ' pass writes nothing.
                bytesread = stream.Read(buf, 0, 1024)
                DownloadedBytes += bytesread
                ' The percentage is bytes received over the response's ContentLength. For example,
                ' 512000 of 2048000 bytes shows 25%.
                WebBrowser1.Document.GetElementById("view").InnerHtml = HTMLStatus + "<br /><strong>Downloading:</strong> " + CStr(Math.Round(DownloadedBytes / WebResp.ContentLength * 100)) + "% complete"
                SaveFile.Write(buf, 0, bytesread)
                System.Windows.Forms.Application.DoEvents()
            Loop While bytesread <> 0
            stream.Close()
            SaveFile.Close()
        Catch ex As Exception
            SaveFile.Close()
            WebBrowser1.Document.GetElementById("view").InnerHtml &= "<br />An error was encountered while attempting to download the mod."
            WebBrowser1.AllowNavigation = True
            Exit Sub
        End Try

        ' The finished download line becomes the new fixed prefix for the install status.
        HTMLStatus = WebBrowser1.Document.GetElementById("view").InnerHtml
        WebBrowser1.Document.GetElementById("view").InnerHtml = HTMLStatus + "<br /><strong>Installing:</strong> 0% complete"

        System.Windows.Forms.Application.DoEvents()

        Try
            ' Removes any staging folder left over from an earlier run so stale files cannot be
            ' copied along with the new ones. A failure, such as the folder not existing, is
            ' ignored.
            System.IO.Directory.Delete(WoWPath & "\UICentral\" & ModID, True)
        Catch ex As Exception

        End Try

        Try
            System.IO.Directory.CreateDirectory(WoWPath & "\UICentral\" & ModID)

            Dim ModZip As New ZipArchive(New DiskFile(WoWPath & "\UICentral\TEMP.TMP"))
            ' Extracts the whole archive into the staging folder, replacing files that already
            ' exist there.
            ModZip.CopyFilesTo(New DiskFolder(WoWPath & "\UICentral\" & ModID), True, True)
        Catch ex As Exception
            WebBrowser1.Document.GetElementById("view").InnerHtml &= "<br /><br /><b>Error while extracting.</b>"
            WebBrowser1.AllowNavigation = True
            Exit Sub
        End Try

        Dim ExtractLocation As DiskFolder
        ' Archives can be packed in three layouts. One wraps the add-ons in Interface\AddOns, one
        ' wraps them in AddOns, and one puts the add-on folders at the root. The first layout
        ' found decides which folder's subfolders are copied and then recorded.
        If (New DiskFolder(WoWPath & "\UICentral\" & ModID & "\Interface\AddOns")).Exists Then
            ExtractLocation = New DiskFolder(WoWPath & "\UICentral\" & ModID & "\Interface\AddOns")
            ExtractLocation.CopyFilesTo(New DiskFolder(WoWPath & "\Interface\AddOns"), True, True)
        ElseIf (New DiskFolder(WoWPath & "\UICentral\" & ModID & "\AddOns")).Exists Then
            ExtractLocation = New DiskFolder(WoWPath & "\UICentral\" & ModID & "\AddOns")
            ExtractLocation.CopyFilesTo(New DiskFolder(WoWPath & "\Interface\AddOns"), True, True)
        Else
            ExtractLocation = New DiskFolder(WoWPath & "\UICentral\" & ModID)
            ExtractLocation.CopyFilesTo(New DiskFolder(WoWPath & "\Interface\AddOns"), True, True)
        End If

        Dim fs As FileStream
        Dim fs2 As FileStream
        Dim fs3 As FileStream

        ' The three record files are keyed by mod ID. VersionDate is compared on the next install,
        ' VersionName stores the display name, and VersionIndex lists the folders that RemoveMod
        ' deletes.
        fs = New FileStream(WoWPath & "\UICentral\" & ModID & ".VersionDate", FileMode.Create)
        Dim sw As New StreamWriter(fs)
        sw.Write(LastUpdated)
        sw.Close()

        fs3 = New FileStream(WoWPath & "\UICentral\" & ModID & ".VersionName", FileMode.Create)
        Dim sw3 As New StreamWriter(fs3)
        sw3.Write(ModName)
        sw3.Close()

        Dim sw2 As StreamWriter
        fs2 = New FileStream(WoWPath & "\UICentral\" & ModID & ".VersionIndex", FileMode.Create)
        sw2 = New StreamWriter(fs2)
        ' Each top-level folder of the chosen layout is recorded as belonging to this mod.
        For Each ModFolder As DiskFolder In ExtractLocation.GetFolders(False)
            sw2.Write(ModFolder.Name & vbNewLine)

            Dim fs4 As FileStream
            Dim sw4 As StreamWriter
            ' Each installed folder gets a UICentral.ModIndex marker holding the mod ID. ScanMods
            ' uses this marker to skip folders it already knows.
            fs4 = New FileStream(WoWPath & "\Interface\AddOns\" & ModFolder.Name & "\UICentral.ModIndex", FileMode.Create)
            sw4 = New StreamWriter(fs4)
            sw4.Write(ModID)
            sw4.Close()
        Next
        sw2.Close()

        ' Deletes the staging folder and the downloaded zip only after every copy and record write
        ' has succeeded.
        Directory.Delete(WoWPath & "\UICentral\" & ModID, True)
        File.Delete(WoWPath & "\UICentral\TEMP.TMP")

        WebBrowser1.Document.GetElementById("view").InnerHtml = HTMLStatus + "<br /><strong>Installing:</strong> 100% complete<br /><br /><em><strong>Installation complete! Your mod is set up and ready to use.</strong></em>"
        WebBrowser1.AllowNavigation = True
    End Sub

    ''' <summary>
    ''' Runs two passes. The first rewrites the folder markers from every VersionIndex file. The
    ''' second asks the server about each AddOns folder that still has no marker.
    ''' </summary>
    Public Sub ScanMods()
        If MsgBox("UI Central will now scan for mods which it does not recognise." & vbNewLine & "You only need to do this if you have mods which it is not recognising." & vbNewLine & "Do you want to continue?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "UI Central - Scan") = MsgBoxResult.Yes Then
            WebBrowser1.AllowNavigation = False
            WebBrowser1.Document.GetElementById("yourmods").InnerHtml = "<b>Scanning AddOns directory for mod folders.</b><br /><br />"
            System.Windows.Forms.Application.DoEvents()
            Try
                Dim WoWUICentralFolder As New DiskFolder(WoWPath & "\UICentral")

                ' Any failure in this first pass aborts the whole scan.
                For Each FolderItem As DiskFile In WoWUICentralFolder.GetFiles(False)
                    If FolderItem.Name.EndsWith(".VersionIndex") Then
                        Dim Folders As Object = GetFileContents(FolderItem.FullName).Split(New String() {vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
                        For Each FolderName As String In Folders
                            Dim sw As StreamWriter
                            Dim fs As FileStream
                            fs = New FileStream(WoWPath & "\Interface\AddOns\" & FolderName & "\UICentral.ModIndex", FileMode.Create)
                            sw = New StreamWriter(fs)
                            ' The mod ID is the file name before the first '.', so
                            ' "15.VersionIndex" writes "15".
                            sw.Write(Split(FolderItem.Name, ".")(0))
                            sw.Close()
                            fs.Close()
                        Next
                    End If
                Next
            Catch ex As Exception
                WebBrowser1.Document.GetElementById("yourmods").InnerHtml &= "Error, aborting.<br />"
                WebBrowser1.AllowNavigation = True
                Exit Sub
            End Try

            Dim WoWInterfaceAddOns As New DiskFolder(WoWPath & "\Interface\AddOns")
            ' Each folder has its own Try, so one failing folder is reported and the loop moves on
            ' to the next.
            For Each ModFolder As DiskFolder In WoWInterfaceAddOns.GetFolders(False)
                Try
                    Dim ModIndex As DiskFile = New DiskFile(ModFolder.FullName & "\UICentral.ModIndex")
                    If ModIndex.Exists Then
                        WebBrowser1.Document.GetElementById("yourmods").InnerHtml &= ModFolder.Name & " was installed using UI Central, skipping.<br />"
                        System.Windows.Forms.Application.DoEvents()
                        Continue For
                    End If

                    ' Folders whose names start with "Blizzard_" are never looked up on the
                    ' server.
                    If Not ModFolder.Name.StartsWith("Blizzard_") Then
                        Dim webRequest As Object = Net.WebRequest.Create(AppHttpPath & "/scansearch.php?folder=" & ModFolder.Name)
                        Dim response As Object = webRequest.GetResponse()
                        Dim responseStream As Object = response.GetResponseStream()
                        Dim responseBytes(1024) As Byte
                        ' A single Read of up to 1024 bytes. Unused buffer bytes stay zero and are
                        ' trimmed off on the next line.
                        responseStream.Read(responseBytes, 0, 1024)
                        response.Close()
                        ' The reply is either "N" for no match or "ID;versiondate;name".
                        Dim responseContents As Object = System.Text.Encoding.ASCII.GetString(responseBytes).TrimEnd(Chr(0))
                        Dim ModData As Object = Split(responseContents, ";")

                        If responseContents = "N" Then
                            WebBrowser1.Document.GetElementById("yourmods").InnerHtml &= ModFolder.Name & " was not found in the database."
                        Else
                            ' Nothing is recorded until the user confirms the mod name returned by
                            ' the server.
                            If MsgBox("Please confirm that you have the following mod installed:" & vbNewLine + ModData(2), MsgBoxStyle.YesNo + MsgBoxStyle.Question, "UI Central - Scan") = MsgBoxResult.Yes Then
                                Dim ModID As Object = ModData(0)
                                Dim VersionDate As Object = ModData(1)
                                Dim VersionName As Object = ModData(2)

                                Dim fs As FileStream
                                Dim fs2 As FileStream
                                Dim fs3 As FileStream

                                fs = New FileStream(WoWPath & "\UICentral\" + ModID + ".VersionDate", FileMode.Create)
                                Dim sw As New StreamWriter(fs)
                                sw.Write(VersionDate)
                                sw.Close()

                                fs3 = New FileStream(WoWPath & "\UICentral\" + ModID + ".VersionName", FileMode.Create)
                                Dim sw3 As New StreamWriter(fs3)
                                sw3.Write(VersionName)
                                sw3.Close()

                                Dim sw2 As StreamWriter
                                ' A scanned mod's VersionIndex always holds exactly one folder,
                                ' the one being scanned. A second folder matched to the same ID
                                ' replaces the file rather than adding to it.
                                fs2 = New FileStream(WoWPath & "\UICentral\" + ModID + ".VersionIndex", FileMode.Create)
                                sw2 = New StreamWriter(fs2)
                                sw2.Write(ModFolder.Name & vbNewLine)

                                Dim fs4 As FileStream
                                Dim sw4 As StreamWriter
                                ' Writes the marker so this folder is skipped on later scans.
                                fs4 = New FileStream(WoWPath & "\Interface\AddOns\" & ModFolder.Name & "\UICentral.ModIndex", FileMode.Create)
                                sw4 = New StreamWriter(fs4)
                                sw4.Write(ModID)
                                sw4.Close()
                                sw2.Close()

                                WebBrowser1.Document.GetElementById("yourmods").InnerHtml &= "<b>" & ModFolder.Name & " is now recognised by UI Central!</b><br />"
                                System.Windows.Forms.Application.DoEvents()
                            Else
                                WebBrowser1.Document.GetElementById("yourmods").InnerHtml &= ModFolder.Name & " was an incorrect match, skipping.<br />"
                                System.Windows.Forms.Application.DoEvents()
                                Continue For
                            End If
                        End If
                    End If
                Catch ex As Exception
                    WebBrowser1.Document.GetElementById("yourmods").InnerHtml &= "Error scanning " & ModFolder.Name & "<br />"
                End Try
            Next

            WebBrowser1.Document.GetElementById("yourmods").InnerHtml &= "<br /><b>Scan complete!</b>"
            WebBrowser1.AllowNavigation = True
        Else
            WebBrowser1.Document.GetElementById("yourmods").InnerHtml = "Scan aborted by user."
        End If
    End Sub

    Public Function ModIDToName(ByVal ID As String)
        ' Sends the stored VersionDate along with the ID. The server reply is shown as the link
        ' text in YourMods.
        Dim webRequest As Object = Net.WebRequest.Create(AppHttpPath & "/name.php?VersionDate=" & GetFileContents(WoWPath & "\UICentral\" & ID & ".VersionDate") & "&id=" & ID)
        Dim response As Object = webRequest.GetResponse()
        Dim responseStream As Object = response.GetResponseStream()
        Dim responseBytes(256) As Byte
        ' One Read of at most 256 bytes, so only the start of a longer reply is kept. Trailing
        ' zero bytes from the unused buffer are removed.
        responseStream.Read(responseBytes, 0, 256)
        response.Close()
        Return System.Text.Encoding.ASCII.GetString(responseBytes).TrimEnd(Chr(0))
    End Function

    Public Function GetFileContents(ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As String
        Dim strContents As String
        Dim objReader As StreamReader
        ' Reads the whole file as text. StreamReader throws if the file cannot be opened, and the
        ' exception reaches the caller.
        objReader = New StreamReader(FullPath)
        strContents = objReader.ReadToEnd()
        objReader.Close()
        Return strContents
    End Function
End Class
