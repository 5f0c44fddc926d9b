Imports System.IO

Public Class Form1

    'Default config file in the same directory as the .exe, in human (easy to understand) format.
    'CleanerConfig.ini holds HowOftenToRunHours=<hours>, the number of hours between cleanups.

    Dim sCleanupIntervalFileName = Path.Combine(Application.StartupPath, "CleanerConfig.ini")
    Dim sCleanupInterval 'stores the number of hours between cleanups
    Dim fNotifications = 1 '1 is Enabled, 0 is Disabled

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' CompareMethod.Text makes the match case-insensitive. A nonzero result means the
        ' executable path contains the TEMP path.
        If InStr(1, Application.ExecutablePath, Environment.GetEnvironmentVariable("TEMP"), CompareMethod.Text) Then
            MsgBox("You are attempting to run this application from your TEMP folder, which is exactly what we're trying to keep clean. Please move it to a more permanent location and run it again.")
            Application.Exit()
            ' Application.Exit does not stop this handler, so Exit Sub is needed to keep the
            ' startup cleanup from running.
            Exit Sub
        End If
        ' HOMEPATH carries no drive letter, so any executable under the user profile matches, not
        ' only the downloads folder.
        If InStr(1, Application.ExecutablePath, Environment.GetEnvironmentVariable("HOMEPATH"), CompareMethod.Text) Then
            MsgBox("You are attempting to run this application directly from the internet (from your downloads folder). I strongly suggest moving it to a permanent location")
        End If
        ' The file is looked up beside the executable, whatever the working directory.
        If My.Computer.FileSystem.FileExists(sCleanupIntervalFileName) Then
            sCleanupInterval = My.Computer.FileSystem.ReadAllText(sCleanupIntervalFileName)
        Else
            If fCreateDefaultConfig() = "Fail" Then Exit Sub
        End If
        ' InStr returns 0 when the key is missing, and that includes an empty file.
        If InStr(sCleanupInterval, "HowOftenToRunHours") = 0 Then
            'Handle corrupt configuration file reads, revert to defaults
            MsgBox("Error! Configuration file invalid. Reverting to default cleanup every 24 hours.")
            ' The default text replaces the file's content. The value used from here on comes from
            ' the resource either way.
            If fCreateDefaultConfig() = "Fail" Then Exit Sub
        End If
        ' Keeps everything after the first "=" in the text, so no other "=" may come before the
        ' HowOftenToRunHours setting.
        sCleanupInterval = Mid(sCleanupInterval, InStr(sCleanupInterval, "=") + 1)
        Me.Visible = False 'invisible
        NotifyIcon1.Visible = True
        Opacity = 0 'run in the background with an invisible window
        ShowInTaskbar = False 'no taskbar
        ' The string is compared as a number here, only to choose singular or plural wording.
        If sCleanupInterval = 1 Then
            MsgBox("Performing cleanup. Will perform subsequent cleanup every " & sCleanupInterval & " hour.")
        Else
            MsgBox("Performing cleanup. Will perform subsequent cleanup every " & sCleanupInterval & " hours.")
        End If
        fCleanup()
        'convert the hours that the user wants to cleanup on, into seconds
        sCleanupInterval = sCleanupInterval * 60
        sCleanupInterval = sCleanupInterval * 60
        Try
            ' LastCleanup must be written before Timer1 is enabled, because each tick reads it
            ' back from the registry.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\TempCleaner", "LastCleanup", Now) 'Only to be used if needed later for more refined purposes (time exact between cleanups, etc)
        Catch ex As Exception
            MsgBox("Unable to set registry key. Please run the program with the appropriate permissions and from a location that's not restricted (such as over the network)")
        End Try
        'set the text of auto-start context menu item based on registry setting
        fStartWithWindows = CInt(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\TempCleaner", "AutoStart", Nothing))
        ' A missing AutoStart value converts to 0, which shows the enable wording.
        If fStartWithWindows = 1 Then
            AutoStart.Text = "Disable Auto-Start Upon System Startup"
        Else
            AutoStart.Text = "Auto-start Upon System Startup"
        End If
        ' The timer is enabled last, so the first tick only runs once the interval and LastCleanup
        ' are set.
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Sets sCleanupInterval to the default config text and returns "Success" or "Fail".
    ''' </summary>
    Public Function fCreateDefaultConfig()
        sCleanupInterval = My.Resources.Defaultconfig
        Dim fWriteConfigTempHandle As StreamWriter
        Try
            fWriteConfigTempHandle = My.Computer.FileSystem.OpenTextFileWriter(sCleanupIntervalFileName, False)
            fWriteConfigTempHandle.WriteLine(sCleanupInterval)
            fWriteConfigTempHandle.Close()
            fCreateDefaultConfig = "Success"
        Catch ex As Exception
            MsgBox("Error! Could not create default configuration file. You might be running this program from a read-only media, or without write permissions. Please try running this from another folder, or as an administrator.")
            fCreateDefaultConfig = "Fail"
            ' Exit does not end the calling Load handler, so Load exits on "Fail" itself.
            Application.Exit()
        End Try
    End Function

    'Handle the Exit menu item

    Private Sub ExitTSM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitTSM.Click
        Application.Exit()
    End Sub

    Private Sub TimerEventProcessor(ByVal myObject As Object, _
                                    ByVal myEventArgs As EventArgs) Handles Timer1.Tick
        'this function is run every 10 seconds
        If fNotifications = 1 Then
            ' The label is refreshed on every tick, so it follows fNotifications.
            DisableNotification.Text = "Disable Balloon Notifications"
        Else
            DisableNotification.Text = "Enable Balloon Notifications"
        End If
        Dim dOldTime = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\TempCleaner", "LastCleanup", Nothing)
        ' Both sides are in seconds. With Timer1 ticking every 10 seconds, a cleanup starts at
        ' most about 10 seconds after the interval passes.
        If DateDiff(DateInterval.Second, CDate(dOldTime), Now) > sCleanupInterval Then
            fCleanup()
            ' The stamp is taken after the cleanup finishes, so the next interval counts from the
            ' end of this run.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\TempCleaner", "LastCleanup", Now)
        End If


    End Sub

    'This is the actual cleanup function

    Private Sub fCleanup()
        Dim sTempFolder As String 'holds individual folder paths within the TEMP folders, loops through all subfolders
        Dim saTempFolders() As String 'holds all folders within the TEMP folders
        Dim sTempFile As String 'individual files to be checked
        Dim saTempFiles() As String 'all remaining files in the TEMP folder (in the base directory, no subfolders)

        ' Only the balloon depends on this flag. The cleanup runs either way.
        If fNotifications = 1 Then
            'notifies the user when a cleanup is being done
            NotifyIcon1.BalloonTipTitle = "AutoCleanup"
            NotifyIcon1.BalloonTipText = "Performing Cleanup"
            NotifyIcon1.ShowBalloonTip(1000)
        End If

        'enumerate directories
        saTempFolders = Directory.GetDirectories(Environment.GetEnvironmentVariable("TEMP"))
        For Each sTempFolder In saTempFolders
            ' Each delete is tried on its own, so an item that is in use is left behind and the
            ' loop carries on.
            Try
                Directory.Delete(sTempFolder, True)
            Catch ex As Exception
            End Try
        Next

        'enumerate files
        saTempFiles = Directory.GetFiles(Environment.GetEnvironmentVariable("TEMP"))
        For Each sTempFile In saTempFiles
            Try
                File.Delete(sTempFile)
            Catch ex As Exception
            End Try
        Next

        'clean the windows base temp directory. Only works if admin.

        'enumerate folders
        ' A user who may not even list this folder leaves it as it is, and the cleanup ends here.
        Try
            saTempFolders = Directory.GetDirectories(Environment.GetEnvironmentVariable("Windir") & "\temp")
        Catch ex As UnauthorizedAccessException
            Exit Sub
        End Try
        ' Deletes here succeed only with administrator rights. Any failure is ignored.
        For Each sTempFolder In saTempFolders
            Try
                Directory.Delete(sTempFolder, True)
            Catch ex As Exception
            End Try
        Next

        saTempFiles = Directory.GetFiles(Environment.GetEnvironmentVariable("Windir") & "\temp")
        For Each sTempFile In saTempFiles
            Try
                File.Delete(sTempFile)
            Catch ex As Exception
            End Try
        Next
    End Sub

    'Handles Clean now click

    Private Sub CleanupNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CleanupNow.Click
        fCleanup()
    End Sub

    'Handle Website/About selection

    Private Sub AboutWebsite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutWebsite.Click
        Process.Start("http://www.apps-author.example/apps/")
    End Sub

    'Handle disable notifications click
    Private Sub DisableNotification_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DisableNotification.Click
        If fNotifications = 1 Then
            DisableNotification.Text = "Enable Balloon Notifications"
            fNotifications = 0
        Else
            DisableNotification.Text = "Disable Balloon Notifications"
            fNotifications = 1
        End If
    End Sub

    'Handle Start AutoCleanup with Windows

    Dim fStartWithWindows As Integer

    Private Sub AutoStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AutoStart.Click
        If fStartWithWindows = 1 Then
            Using rkRun As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                rkRun.DeleteValue("TempCleaner", False)
            End Using
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\TempCleaner", "AutoStart", 0) 'Only to be used if needed later for more refined purposes (time exact between cleanups, etc)
            AutoStart.Text = "Auto-start Upon System Startup"
            fStartWithWindows = 0
        Else
            Using rkRun As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                rkRun.SetValue("TempCleaner", Application.ExecutablePath)
            End Using
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\TempCleaner", "AutoStart", 1) 'Only to be used if needed later for more refined purposes (time exact between cleanups, etc)
            AutoStart.Text = "Disable Auto-Start Upon System Startup"
            fStartWithWindows = 1
        End If
    End Sub

End Class
