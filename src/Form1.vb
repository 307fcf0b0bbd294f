Imports System.Net
Imports System.IO
Imports System.Diagnostics
Imports System.ComponentModel

Public Class Form1

    ''' <summary>
    ''' Its DownloadProgressChanged and DownloadFileCompleted handlers carry the update forward
    ''' after StartUpdate hands off the download.
    ''' </summary>
    Private WithEvents downloader As New WebClient()

    Private fileId As String = "YOUR_DRIVE_FILE_ID"
    ''' <summary>
    ''' The archive is saved beside this executable and deleted only after a successful extraction.
    ''' </summary>
    Private tempFilePath As String = Path.Combine(Application.StartupPath, "CMS_CENTERAL_tmp.rar")
    Private mainExeName As String = "CMS_SYSTEM.exe"

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        StartUpdate()
    End Sub

    ' Bắt đầu tải bản cập nhật
    Private Sub StartUpdate()
        Try
            Label1.Text = "Checking if application is running..."
            ' Stops the main program before downloading so its files are not locked when the
            ' install folder is moved aside and replaced.
            KillMainAppIfRunning()

            Label1.Text = "Starting download..."
            ProgressBar1.Style = ProgressBarStyle.Blocks
            ProgressBar1.Value = 0

            ' The setting and the id are joined with no separator, so the setting must end exactly
            ' where the id belongs.
            Dim downloadUrl As String = My.Settings.DownloadUrl & fileId
            ' Returns at once; the rest of the update continues in DownloadFileCompleted.
            downloader.DownloadFileAsync(New Uri(downloadUrl), tempFilePath)
        Catch ex As Exception
            MessageBox.Show("Error starting update: " & ex.Message)
        End Try
    End Sub

    ' Khi tiến trình tải thay đổi
    Private Sub downloader_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles downloader.DownloadProgressChanged
        ProgressBar1.Value = e.ProgressPercentage
        Label1.Text = "Downloading... " & e.ProgressPercentage & "%"
    End Sub

    ' Khi tải xong
    Private Sub downloader_DownloadFileCompleted(sender As Object, e As AsyncCompletedEventArgs) Handles downloader.DownloadFileCompleted
        ' On a download error the form stays open and any partial temp file is left in place.
        If e.Error IsNot Nothing Then
            Label1.Text = "Error: " & e.Error.Message
        Else
            Label1.Text = "Download completed!"
            Try
                ' Returns the drive root, not the new folder, because the archive is expected to
                ' hold a top-level CMS_CENTERAL folder.
                Dim installFolder As String = PrepareInstallDirectory()

                Label1.Text = "Extracting RAR..."
                ExtractRAR(tempFilePath, installFolder)

                If File.Exists(tempFilePath) Then
                    File.Delete(tempFilePath)
                End If

                ' With the root C:\, this gives C:\CMS_CENTERAL\CMS_SYSTEM.exe.
                Dim mainAppPath As String = Path.Combine(Path.Combine(installFolder, "CMS_CENTERAL"), mainExeName)

                Label1.Text = "Launching application..."
                If File.Exists(mainAppPath) Then
                    Process.Start(mainAppPath)
                Else
                    Throw New FileNotFoundException(mainExeName & " not found after extraction.")
                End If

                MessageBox.Show("Update completed successfully.", "Success")
                Me.Close()
            Catch ex As Exception
                MessageBox.Show("Update failed: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub KillMainAppIfRunning()
        Try
            ' Process names carry no extension, so "CMS_SYSTEM.exe" is searched for as
            ' "CMS_SYSTEM".
            Dim processes = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(mainExeName))
            For Each proc As Process In processes
                proc.Kill()
                ' Waits up to five seconds per process; a failure is reported but the update still
                ' goes on.
                proc.WaitForExit(5000)
            Next
        Catch ex As Exception
            MessageBox.Show("Could not close running application: " & ex.Message)
        End Try
    End Sub

    Private Function PrepareInstallDirectory() As String
        Dim folderName As String = "CMS_CENTERAL"
        Dim drivePath As String = "C:\"
        Dim rootPath As String = Path.Combine(drivePath, folderName)

        Try
            If Directory.Exists(rootPath) Then
                ' The suffix is "_bk_" plus the time to the second, so each earlier install is
                ' kept under its own name.
                Dim timestamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
                Dim backupPath As String = rootPath & "_bk_" & timestamp
                Directory.Move(rootPath, backupPath)
            End If
            ' Leaves an empty CMS_CENTERAL folder, into which the extraction places the new files.
            Directory.CreateDirectory(rootPath)
            Return drivePath
        Catch ex As Exception
            ' Wrapping keeps only the message, so callers see a plain Exception.
            Throw New Exception("Failed to prepare installation folder: " & ex.Message)
        End Try
    End Function

    ' Giải nén file RAR vào thư mục
    Private Sub ExtractRAR(ByVal rarFilePath As String, ByVal extractPath As String)
        Try
            If Not Directory.Exists(extractPath) Then
                Directory.CreateDirectory(extractPath)
            End If

            Dim winrarPath As String = "C:\Program Files\WinRAR\WinRAR.exe"
            If Not File.Exists(winrarPath) Then
                Throw New FileNotFoundException("WinRAR not found! Please install WinRAR.")
            End If

            ' "x" extracts with stored folder paths and "-y" answers yes to every prompt,
            ' including overwrites; the trailing backslash marks the target as a folder.
            Dim arguments As String = "x -y """ & rarFilePath & """ """ & extractPath & "\"""

            Using rarProcess As New Process()
                rarProcess.StartInfo.FileName = winrarPath
                rarProcess.StartInfo.Arguments = arguments
                rarProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                rarProcess.Start()
                ' Blocks the UI thread until WinRAR finishes, so the label and progress bar do not
                ' repaint meanwhile.
                rarProcess.WaitForExit()
                If rarProcess.ExitCode <> 0 Then
                    Throw New Exception("WinRAR exited with code " & rarProcess.ExitCode)
                End If
            End Using
        Catch ex As Exception
            ' The caller shows this prefixed message in its "Update failed" box.
            Throw New Exception("Extraction error: " & ex.Message)
        End Try
    End Sub

End Class
