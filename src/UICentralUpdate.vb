''' <summary>
''' Checks a server for a newer build of the program and, when one exists, downloads it and swaps it
''' in through a batch script. InitiateUpdate reads a short version text from update.txt under
''' UICentral.AppHttpPath. A value of 0 means maintenance and ends the program. A version no newer
''' than UICentral.AppVersion closes this form and hands control to UICentral.StartUp. Anything else
''' streams the new build into uicentral.tmp, after which update.bat puts it in place of
''' uicentral.exe and starts it, while Label2 and ProgressBar1 report each stage.
''' </summary>
Public Class UICentralUpdate

    ''' <summary>
    ''' Receives at most 32 bytes of version text; the array holds 33, so bytes that are not filled
    ''' stay zero and are decoded along with the text.
    ''' </summary>
    Private UpdateVersionByte(32) As Byte
    Private UpdateVersionString As String
    Private UpdateRequest As System.Net.WebRequest
    Private UpdateResponse As System.Net.WebResponse
    Private UpdateStream As System.IO.Stream

    Private Sub UICentralUpdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Public Sub InitiateUpdate()
        Label2.Text = "Checking for updates..."
        ProgressBar1.Value = 50
        ' DoEvents lets the label and bar repaint before the blocking request starts.
        Application.DoEvents()
        Try
            UpdateRequest = System.Net.WebRequest.Create(UICentral.AppHttpPath & "/update.txt")
            UpdateResponse = UpdateRequest.GetResponse()
            UpdateStream = UpdateResponse.GetResponseStream()
            UpdateStream.Read(UpdateVersionByte, 0, 32)
            UpdateResponse.Close()
            UpdateVersionString = System.Text.Encoding.ASCII.GetString(UpdateVersionByte)

            If UpdateVersionString = 0 Then
                Label2.Text = "Down for maintainance."
                ProgressBar1.Value = 100
                MsgBox("UI Central is down for maintainance at this time." & vbNewLine & "Please try again later.", MsgBoxStyle.Critical, "UI Central - Error")
                UICentral.Close()


            ElseIf UICentral.AppVersion >= UpdateVersionString Then
                Label2.Text = "No update avaliable."
                ProgressBar1.Value = 100
                Application.DoEvents()
                Me.Close()
                UICentral.StartUp()
            Else

                Label2.Text = "A new version is avaliable. Downloading..."
                ProgressBar1.Value = 0
                Dim fstr As New System.IO.FileStream("uicentral.tmp", System.IO.FileMode.Create)
                Dim ReadArray(1024) As Byte
                Dim TotalBytes As Integer = 0
                Dim ReadBytes As Integer
                Try
                    Dim fReq As System.Net.HttpWebRequest = System.Net.WebRequest.Create(UICentral.AppHttpPath & "/uicentral.exe")
                    Dim fResp As System.Net.HttpWebResponse = fReq.GetResponse()
                    Dim ReadStr As System.IO.Stream = fReq.GetResponse().GetResponseStream()
                    Do
                        ReadBytes = ReadStr.Read(ReadArray, 0, 1024)
                        TotalBytes = TotalBytes + ReadBytes
                        ' ContentLength is -1 when the server sends no length, so the percentage
                        ' is shown only when it is known; for example, 512 of 2048 bytes shows
                        ' 25%.
                        If fResp.ContentLength > 0 Then
                            Label2.Text = "A new version is avaliable. Downloading... (" & Math.Round((TotalBytes / fResp.ContentLength) * 100) & "%)"
                            ProgressBar1.Value = Math.Round((TotalBytes / fResp.ContentLength) * 100)
                        End If
                        fstr.Write(ReadArray, 0, ReadBytes)
                        Application.DoEvents()
                    Loop While Not ReadBytes = 0
                    ReadStr.Close()
                    fstr.Close()
                Catch
                    fstr.Close()
                    Label2.Text = "Unable to download."
                    ProgressBar1.Value = 100
                    MsgBox("There was a problem while attempting to download the update.", MsgBoxStyle.Critical, "UI Central - Error")
                    UICentral.Close()
                    Exit Sub
                End Try

                ' The script deletes uicentral.exe, moves uicentral.tmp into its name, starts the
                ' new copy and deletes itself; the ping lines are used only for their wait, with
                ' output discarded.
                Dim fstr2 As New System.IO.FileStream("update.bat", IO.FileMode.Create)
                Dim strValue As New IO.StreamWriter(fstr2)
                strValue.Write("ping 1.1.1.1 -n 1 -w 1000 >NUL" & vbNewLine)
                strValue.Write("del uicentral.exe" & vbNewLine)
                strValue.Write("move /Y uicentral.tmp uicentral.exe" & vbNewLine)
                strValue.Write("ping 1.1.1.1 -n 1 -w 1000 >NUL" & vbNewLine)
                strValue.Write("start uicentral.exe" & vbNewLine)
                strValue.Write("del update.bat" & vbCrLf)
                strValue.Write("exit")
                strValue.Close()
                fstr2.Close()


                ' The main form is closed before the hidden script runs, and this method still
                ' goes on to launch it.
                UICentral.Close()

                Shell("update.bat", AppWinStyle.Hide)


            End If


        Catch ex As Exception
            Label2.Text = "Unable to connect."
            ProgressBar1.Value = 100
            MsgBox("There was a problem while attempting to communicate with the update server." & vbNewLine & "Please ensure you are connected to the Internet and try again.", MsgBoxStyle.Critical, "UI Central - Error")
            UICentral.Close()
        End Try
    End Sub
End Class
