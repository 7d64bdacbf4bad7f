Imports System.Net
Imports ICSharpCode.SharpZipLib
Imports System.IO

Public Class mainForm
    ''' <summary>
    ''' Both delegates let BackgroundWorker1_DoWork push label, progress bar and completion updates
    ''' onto the UI thread through Invoke.
    ''' </summary>
    Delegate Sub ChangeTextsSafe(ByVal length As Long, ByVal position As Integer, ByVal percent As Integer, ByVal speed As Double)
    Delegate Sub DownloadCompleteSafe(ByVal cancelled As Boolean)

    ''' <summary>
    ''' This runs on the UI thread after every download ends. Unpacking and exiting happen only when
    ''' done is "Yes", which btnstartupdate_Click sets just before starting the zip download.
    ''' Otherwise the start button is enabled only if update.txt exists on disk.
    ''' </summary>
    Sub DownloadComplete(ByVal cancelled As Boolean)
        If cancelled Then
            Label4update.Text = "Cancelled"
        Else
            Label4update.Text = "Successfully downloaded"
        End If
        Me.ProgressBar1update.Value = 0
        Label4update.Text = ""
        ' done is still Nothing while mainForm_Load fetches update.txt, so that first download
        ' never triggers Unpack.
        If done = "Yes" AndAlso Not cancelled Then
            Unpack()
            Me.Hide()
            MessageBox.Show("Please Click OK and restart CryTools", "Update successful")
            Application.Exit()
        End If
        btnstartupdate.Enabled = File.Exists(updateTxtPath)
    End Sub

    Sub ChangeTexts(ByVal length As Long, ByVal position As Integer, ByVal percent As Integer, ByVal speed As Double)
        ' For example, position 51200 and length 102400 with percent 50 show "Downloaded 50 KB of
        ' 100KB (50%)".
        Label4update.Text = "Downloaded " & Math.Round(position / 1024, 2) & " KB of " & Math.Round(length / 1024, 2) & "KB (" & percent & "%)"
        Me.ProgressBar1update.Value = percent
    End Sub

    ''' <summary>
    ''' This copies the response for downloadUrl into whereToSave in 4096-byte reads. One worker
    ''' serves both the update.txt check and the zip download, and the globals set before
    ''' RunWorkerAsync choose the source and target.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim response As Net.HttpWebResponse
        Dim request As Net.HttpWebRequest
        Try
            request = WebRequest.Create(downloadUrl)
            response = request.GetResponse
        Catch ex As Exception
            MessageBox.Show("An error occurred while downloading file. Possibe causes:" & ControlChars.CrLf & "1) File doesn't exist" & ControlChars.CrLf & "2) Remote server error", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' A failed request is reported as cancelled, so DownloadComplete skips unpacking.
            Invoke(New DownloadCompleteSafe(AddressOf DownloadComplete), True)
            Exit Sub
        End Try
        Dim resplength As Long = response.ContentLength
        Dim showProgress As New ChangeTextsSafe(AddressOf ChangeTexts)
        Invoke(showProgress, New Object() {resplength, 0, 0, 0})
        Dim writer As New IO.FileStream(whereToSave, IO.FileMode.Create)
        Dim timer As New Stopwatch
        Dim speed As Double = -1
        Dim timercount As Integer = 0
        Dim position As Integer
        Do While True
            If Me.BackgroundWorker1.CancellationPending Then
                Exit Do
            End If
            timer.Start()
            Dim buffer(4095) As Byte
            Dim innerPos As Integer = response.GetResponseStream.Read(buffer, 0, buffer.Length)
            position += innerPos
            ' ContentLength is -1 when the server sends no length, and percent then stays 0. For
            ' example, 2048 bytes of 8192 give 25.
            Dim percent As Int16 = If(resplength > 0, Math.Round(CDbl(position) * 100 / resplength), 0)
            Invoke(showProgress, New Object() {resplength, position, percent, speed})
            ' Progress is reported before the end-of-stream check, so the final call shows the
            ' full byte count.
            If innerPos = 0 Then Exit Do
            writer.Write(buffer, 0, innerPos)
            timer.Stop()
            timercount += 1
            If timercount >= 5 Then
                ' Five reads are counted as 20 KB, which is 5 × 4096 bytes. For example, 100 ms
                ' elapsed gives 20480 / 0.1 = 204800 bytes per second.
                speed = 20 * 1024 / (timer.ElapsedMilliseconds / 1000)
                timer.Reset()
                timercount = 0
            End If
        Loop

        response.GetResponseStream.Close()
        writer.Close()

        If Me.BackgroundWorker1.CancellationPending Then
            ' A cancelled download deletes the partly written file.
            File.Delete(whereToSave)
            Invoke(New DownloadCompleteSafe(AddressOf DownloadComplete), True)
        Else
            Try
                ' Unpack runs inside DownloadComplete, so an extraction exception surfaces from
                ' this Invoke. GetBaseException reports its innermost cause.
                Invoke(New DownloadCompleteSafe(AddressOf DownloadComplete), False)
            Catch ex As Exception
                MessageBox.Show("An error occurred while unpacking the update." & ControlChars.CrLf & ex.GetBaseException.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' The installed version comes from the registry-backed application settings and defaults to
    ''' "0" if absent. The form then starts fetching update.txt into the CryTools subfolder.
    ''' </summary>
    Private Sub mainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            installedVersion = GetSetting("CryTools", "ConfigPaths", "Version", "0")
        Catch ex As Exception
        End Try
        Label4update.Text = ""
        updateTxtPath = Application.StartupPath()
        updateTxtPath &= "\CryTools\update.txt"
        downloadUrl = "http://www.crytools-updates.example/CryToolsRelease/update.txt"
        whereToSave = updateTxtPath
        btnstartupdate.Enabled = False
        BackgroundWorker1.RunWorkerAsync()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        BackgroundWorker1.CancelAsync()
    End Sub

    Private Sub btnstartupdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnstartupdate.Click
        btnstartupdate.Enabled = False
        done = "No"
        ' These implicit String-to-Decimal conversions use the current culture.
        Dim CurrentVer As Decimal = installedVersion
        Dim sr As New StreamReader(updateTxtPath)
        strContents = sr.ReadToEnd
        sr.Close()
        ' Only the first three characters are compared as the version, such as "1.5". A file
        ' shorter than three characters throws here.
        strContents = strContents.Substring(0, 3)
        Dim NewVer As Decimal = strContents
        If CurrentVer = NewVer Then
            MessageBox.Show("No update required or available")
            ' Close returns without stopping this method, but the two checks below are both false
            ' for equal versions.
            Me.Close()
        End If
        If CurrentVer < NewVer Then
            done = "Yes"
            Me.Label1update.Text = "Please wait, downloading update..."
            downloadUrl = "http://www.crytools-updates.example/CryToolsRelease/New/Release.zip"
            whereToSave = Application.StartupPath & "\CryTools\LastestUpdate\Release.zip"
            BackgroundWorker1.RunWorkerAsync()
        End If
        ' A newer remote version and an older one fetch the same Release.zip. Only the label text
        ' differs.
        If CurrentVer > NewVer Then
            done = "Yes"
            Me.Label1update.Text = "Please wait, downloading rollback..."
            downloadUrl = "http://www.crytools-updates.example/CryToolsRelease/New/Release.zip"
            whereToSave = Application.StartupPath & "\CryTools\LastestUpdate\Release.zip"
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub
End Class
