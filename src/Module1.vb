Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Module Module1
    Friend updateTxtPath As String
    Friend downloadUrl As String
    Friend CurrentVer As String
    Friend NewVer As String
    Friend strContents As String
    Friend installedVersion As String
    Friend done As String
    Friend filecount2 As String
    Friend whereToSave As String

    ''' <summary>
    ''' Unpack reads the zip at whereToSave twice. The first pass only counts entries so the
    ''' progress bar step can be sized. The second pass extracts everything with FastZip into the
    ''' startup folder, calling ProcessFile for each file. DownloadComplete calls it on the UI
    ''' thread.
    ''' </summary>
    Public Function Unpack()
        mainForm.Label1update.Text = "Unzipping Update..."
        Dim filename As String = whereToSave
        Dim s As New ZipInputStream(File.OpenRead(filename))
        Dim z As ZipEntry
        z = s.GetNextEntry
        Dim fileCount As Integer = 0
        Do Until IsNothing(z)
            fileCount += 1
            z = s.GetNextEntry
        Loop
        s.Close()

        Dim events As New FastZipEvents
        Dim fz As New FastZip(events)
        mainForm.ProgressBar1update.Value = 0
        mainForm.ProgressBar1update.Maximum = 1000
        ' Step is an Integer, so the value is rounded. For example, 4 entries give 1000 / 4 = 250,
        ' and 3 entries give 333, leaving the bar at 999 after three steps.
        mainForm.ProgressBar1update.Step = mainForm.ProgressBar1update.Maximum / fileCount
        events.ProcessFile = New ProcessFileHandler(AddressOf ProcessFile)
        fz.CreateEmptyDirectories = True
        Dim extractpath As String = Application.StartupPath() & "\"
        ' This removes the backslash added on the line above, so the target is the startup path
        ' with no trailing separator.
        extractpath = extractpath.Substring(0, extractpath.Length - 1)
        fz.ExtractZip(filename, extractpath, "")
        mainForm.ProgressBar1update.Value = 0
        mainForm.Label1update.Text = "Update complete..."
        filecount2 = Nothing
    End Function

    ''' <summary>
    ''' This runs once per extracted file on the UI thread. The explicit Refresh calls repaint the
    ''' form, because the message loop is blocked until ExtractZip returns.
    ''' </summary>
    Friend Sub ProcessFile(ByVal sender As Object, ByVal e As ScanEventArgs)
        mainForm.ProgressBar1update.PerformStep()
        mainForm.ProgressBar1update.Refresh()
        mainForm.Refresh()
    End Sub

End Module
