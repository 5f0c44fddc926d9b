Imports System.Reflection
Imports Microsoft.Win32

' The tests change TEMP, Windir, HOMEPATH and the current folder, so none may run beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test drives Form1 as the program does: shown, so that Load runs, then through its menu
' items. TEMP, Windir, HOMEPATH and the working folder point into a scratch folder of its own,
' and Mono's registry lives in the scratch HOME that tests/run gives the test process.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Full key names with the hive in front, as the shared Registry.GetValue and SetValue take
    ''' them; the constructor works with the same keys by relative path under Registry.CurrentUser.
    ''' </summary>
    Const Key = "HKEY_CURRENT_USER\Software\TempCleaner"
    Const RunKey = "HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Run"
    ''' <summary>
    ''' The message Load shows when the default config of 168 hours is in force.
    ''' </summary>
    Const Announcement = "Performing cleanup. Will perform subsequent cleanup every 168 hours."

    Private ReadOnly scratch As String = Path.Combine(Path.GetTempPath(), "tempcleaner-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly temp As String = Path.Combine(scratch, "Temp")
    Private ReadOnly windowsTemp As String = Path.Combine(scratch, "Windows", "temp")
    ''' <summary>
    ''' Field initializers run before the constructor body, so this holds the working folder from
    ''' before the constructor moves it into the scratch folder.
    ''' </summary>
    Private ReadOnly originalFolder As String = Environment.CurrentDirectory
    ' Form1 keeps its config beside the executable, here the test host, not in the working folder.
    Private ReadOnly config As String = Path.Combine(Application.StartupPath, "CleanerConfig.ini")
    ''' <summary>
    ''' Filled by CloseMessageBoxes in the order the boxes appear, so tests can assert both which
    ''' messages came and their sequence.
    ''' </summary>
    Private ReadOnly messages As New List(Of String)
    Private WithEvents closer As New Timer With {.Interval = 20}
    Private form As Form1

    Public Sub New()
        ' Creating the work folder also creates the scratch folder it lies in.
        Directory.CreateDirectory(Path.Combine(scratch, "work"))
        Fill(temp)
        Fill(windowsTemp)
        Environment.SetEnvironmentVariable("TEMP", temp)
        ' Windir points at scratch\Windows, so that Windir\temp is the windowsTemp folder filled
        ' just above.
        Environment.SetEnvironmentVariable("Windir", Path.Combine(scratch, "Windows"))
        Environment.SetEnvironmentVariable("HOMEPATH", Path.Combine(scratch, "Profile"))
        Environment.CurrentDirectory = Path.Combine(scratch, "work")
        RemoveConfig()
        ' Passing False lets both removals pass quietly when the key or value is already absent,
        ' so every test starts with no stored settings and no Run entry.
        Registry.CurrentUser.DeleteSubKeyTree("Software\TempCleaner", False)
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run").DeleteValue("TempCleaner", False)
        ' MsgBox is modal: this timer ticks inside its loop, notes the message and closes it.
        closer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The closer is stopped first so it cannot tick while the form and scratch folder are
        ' being torn down.
        closer.Dispose()
        If form IsNot Nothing Then
            ' Mono leaves the tray icon out of Form1's components.
            form.NotifyIcon1.Dispose()
            form.Dispose()
        End If
        ' Takes up the quit message that Application.Exit leaves, which would end the next MsgBox.
        Application.DoEvents()
        ' The working folder lies inside the scratch folder, so it is moved back before the
        ' recursive delete.
        Environment.CurrentDirectory = originalFolder
        Directory.Delete(scratch, True)
        ' The config sits beside the test host, outside the scratch folder, so it needs its own
        ' removal.
        RemoveConfig()
    End Sub

    Private Sub RemoveConfig()
        ' A test leaves a folder at the config path; File.Delete cannot remove a folder, while on
        ' a missing file it does nothing.
        If Directory.Exists(config) Then Directory.Delete(config)
        File.Delete(config)
    End Sub

    ''' <summary>
    ''' A nested folder beside a top-level file, so an emptied folder shows that both files and
    ''' folder trees were removed.
    ''' </summary>
    Private Shared Sub Fill(folder As String)
        Directory.CreateDirectory(Path.Combine(folder, "folder", "inner"))
        File.WriteAllText(Path.Combine(folder, "folder", "inner", "file.tmp"), "x")
        File.WriteAllText(Path.Combine(folder, "file.tmp"), "x")
    End Sub

    Private Sub CloseMessageBoxes() Handles closer.Tick
        ' ToList takes a copy, because closing a box changes OpenForms during the loop. The text
        ' comes from Mono's private msgbox_text field; if that field is absent, GetField returns
        ' Nothing and the tick throws.
        For Each box In Application.OpenForms.OfType(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
            box.Close()
        Next
    End Sub

    Private Sub Start()
        form = New Form1()
        ' Showing the form raises Load, which does the checks, config handling and first cleanup
        ' these tests observe.
        form.Show()
    End Sub

    Private Sub AssertEmptied()
        Assert.Empty(Directory.EnumerateFileSystemEntries(temp))
        Assert.Empty(Directory.EnumerateFileSystemEntries(windowsTemp))
    End Sub

    ' For a case run as an ordinary user: to root, no permission denies anything.
    Private Declare Function seteuid Lib "libc" (uid As Integer) As Integer
    Private Declare Function chmod Lib "libc" (path As String, mode As Integer) As Integer

    Private Shared Sub Pump(milliseconds As Integer)
        ' DoEvents keeps the message loop turning so the form's timer and the closer can tick
        ' while the test waits.
        Dim until = Now.AddMilliseconds(milliseconds)
        Do While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
    End Sub

    <Fact>
    Public Sub StartWritesTheDefaultConfigAnnouncesCleansStampsAndReadsAutoStart()
        ' Set before Start, so Load finds AutoStart=1 and labels the menu item for disabling.
        Registry.SetValue(Key, "AutoStart", 1)
        ' One second earlier, so a stamp that keeps less precision than Now still falls in range.
        Dim before = Now.AddSeconds(-1)
        Start()
        Dim text = File.ReadAllText(config)
        Assert.StartsWith("HowOftenToRunHours (INTEGER) - How often to sort and clean the files.", text)
        Assert.EndsWith("HowOftenToRunHours=168" & Environment.NewLine, text)
        Assert.Equal({Announcement}, messages)
        AssertEmptied()
        Assert.InRange(CDate(Registry.GetValue(Key, "LastCleanup", Nothing)), before, Now)
        Assert.Equal("Disable Auto-Start Upon System Startup", form.AutoStart.Text)
        Assert.True(form.Timer1.Enabled)
    End Sub

    <Fact>
    Public Sub AConfigOfOneHourIsAnnouncedInTheSingular()
        ' A config with only the key and no header; one hour must be announced without the plural
        ' s.
        File.WriteAllText(config, "HowOftenToRunHours=1")
        Start()
        Assert.Equal({"Performing cleanup. Will perform subsequent cleanup every 1 hour."}, messages)
        Assert.Equal("Auto-start Upon System Startup", form.AutoStart.Text)
    End Sub

    <Fact>
    Public Sub StartFromInsideTempEndsWithoutCleaning()
        ' A TEMP that the program's path holds; relative, so that it lies in the scratch folder.
        Dim inside = Path.GetFileName(Application.ExecutablePath)
        ' Relative, so the folder lands in scratch\work, the working folder.
        Directory.CreateDirectory(Path.Combine(inside, "kept"))
        Environment.SetEnvironmentVariable("TEMP", inside)
        Start()
        Assert.StartsWith("You are attempting to run this application from your TEMP folder", Assert.Single(messages))
        Assert.True(Directory.Exists(Path.Combine(inside, "kept")))
        Assert.True(File.Exists(Path.Combine(windowsTemp, "file.tmp")))
        ' No config is written, because the program ends before reaching that step.
        Assert.False(File.Exists(config))
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub StartFromUnderHomepathWarnsAndGoesOn()
        ' The executable's own folder, so its path lies under HOMEPATH.
        Environment.SetEnvironmentVariable("HOMEPATH", Path.GetDirectoryName(Application.ExecutablePath))
        Start()
        ' The warning comes first and does not stop the run; the announcement and cleanup follow.
        Assert.Equal(2, messages.Count)
        Assert.StartsWith("You are attempting to run this application directly from the internet", messages(0))
        Assert.Equal(Announcement, messages(1))
        AssertEmptied()
    End Sub

    <Fact>
    Public Sub AConfigWithoutTheKeyIsReportedAndReplacedByTheDefault()
        File.WriteAllText(config, "something else" & Environment.NewLine)
        Start()
        Assert.Equal({"Error! Configuration file invalid. Reverting to default cleanup every 24 hours.", Announcement}, messages)
        Dim text = File.ReadAllText(config)
        Assert.StartsWith("HowOftenToRunHours (INTEGER)", text)
        Assert.EndsWith("HowOftenToRunHours=168" & Environment.NewLine, text)
    End Sub

    <Fact>
    Public Sub CleanNowEmptiesBothTempFolders()
        Start()
        ' Load has already emptied both folders, so they are filled again for the click to act on.
        Fill(temp)
        Fill(windowsTemp)
        form.CleanupNow.PerformClick()
        AssertEmptied()
        ' A user who may not list Windir\temp: the cleanup leaves it, and nothing is thrown.
        Fill(windowsTemp)
        ' Mode 0 clears every permission bit on the folder.
        chmod(windowsTemp, 0)
        seteuid(65534)
        Try
            form.CleanupNow.PerformClick()
        Finally
            ' Restored in Finally, so that Dispose can still delete the scratch folder.
            seteuid(0)
        End Try
        Assert.True(File.Exists(Path.Combine(windowsTemp, "file.tmp")))
    End Sub

    <Fact>
    Public Sub ATimerTickCleansOnceTheIntervalHasPassed()
        Start()
        Fill(temp)
        ' Shortened so that Timer1 ticks many times within each Pump.
        form.Timer1.Interval = 20
        Pump(200)
        ' Load has just stamped LastCleanup, so ticks before the interval has passed leave the
        ' files alone.
        Assert.True(File.Exists(Path.Combine(temp, "file.tmp")))
        Dim longAgo = Now.AddHours(-169)
        ' 169 hours ago is past the default interval of 168, so the next tick must clean.
        Registry.SetValue(Key, "LastCleanup", longAgo)
        Pump(200)
        Assert.False(File.Exists(Path.Combine(temp, "file.tmp")))
        ' longAgo plus 168 hours is one hour ago, so a later stamp shows the tick wrote a fresh
        ' one.
        Assert.True(CDate(Registry.GetValue(Key, "LastCleanup", Nothing)) > longAgo.AddHours(168))
    End Sub

    <Fact>
    Public Sub TheNotificationsItemTurnsTheBalloonOffAndOn()
        Start()
        form.DisableNotification.PerformClick()
        Assert.Equal("Enable Balloon Notifications", form.DisableNotification.Text)
        ' Blanked, so the next cleanup shows whether it set the balloon text.
        form.NotifyIcon1.BalloonTipText = ""
        form.CleanupNow.PerformClick()
        Assert.Equal("", form.NotifyIcon1.BalloonTipText)
        form.DisableNotification.PerformClick()
        Assert.Equal("Disable Balloon Notifications", form.DisableNotification.Text)
        form.CleanupNow.PerformClick()
        Assert.Equal("Performing Cleanup", form.NotifyIcon1.BalloonTipText)
    End Sub

    <Fact>
    Public Sub TheAutoStartItemWritesAndRemovesTheRunValue()
        Start()
        form.AutoStart.PerformClick()
        ' The Run value holds the executable path, here the test host's.
        Assert.Equal(Application.ExecutablePath, Registry.GetValue(RunKey, "TempCleaner", Nothing))
        Assert.Equal(1, Registry.GetValue(Key, "AutoStart", Nothing))
        Assert.Equal("Disable Auto-Start Upon System Startup", form.AutoStart.Text)
        form.AutoStart.PerformClick()
        Assert.Null(Registry.GetValue(RunKey, "TempCleaner", Nothing))
        Assert.Equal(0, Registry.GetValue(Key, "AutoStart", Nothing))
        Assert.Equal("Auto-start Upon System Startup", form.AutoStart.Text)
    End Sub

    <Fact>
    Public Sub WebsiteAboutHandsTheAddressToTheBrowser()
        Start()
        form.AboutWebsite.PerformClick()
        ' stubs/xdg-open, the browser stand-in, adds the address to xdg-open.log in the working folder.
        Dim until = Now.AddSeconds(10)
        ' The browser is a separate process, so the log is polled for up to ten seconds; the
        ' relative name resolves against scratch\work.
        Do Until File.Exists("xdg-open.log") OrElse Now > until
            Threading.Thread.Sleep(50)
        Loop
        Assert.Equal("http://www.apps-author.example/apps/" & vbLf, File.ReadAllText("xdg-open.log"))
    End Sub

    <Fact>
    Public Sub ExitEndsTheProgram()
        Start()
        form.ExitTSM.PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub CreateDefaultConfigWritesTheDefaultOrSaysSoAndEnds()
        Start()
        File.Delete(config)
        ' fCreateDefaultConfig reports through the strings "Success" and "Fail" rather than by
        ' exception.
        Assert.Equal("Success", form.fCreateDefaultConfig())
        Assert.EndsWith("HowOftenToRunHours=168" & Environment.NewLine, File.ReadAllText(config))
        File.Delete(config)
        ' A folder at the config path makes the write fail.
        Directory.CreateDirectory(config)
        Assert.Equal("Fail", form.fCreateDefaultConfig())
        Assert.StartsWith("Error! Could not create default configuration file.", messages.Last())
        Assert.True(form.IsDisposed)
    End Sub
End Class
