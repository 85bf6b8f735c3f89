' Runs with MONO_REGISTRY_PATH and HOME at temporary folders and ProgramFiles and SystemRoot set,
' as the README's test command does: every test clears and seeds that registry.
Public Class ScanTests

    Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    ''' <summary>
    ''' The trailing backslash lets a test append an executable name, as in Ifeo &amp; "ctfmon.exe",
    ''' to get that program's own subkey.
    ''' </summary>
    Const Ifeo As String = "Software\Microsoft\Windows NT\CurrentVersion\Image File Execution Options\"
    ''' <summary>
    ''' Nine startup keys across both hives; the removal and report tests expect exactly nine log
    ''' lines, one for the worm value seeded in each of these keys.
    ''' </summary>
    Shared ReadOnly StartupKeys() As Tuple(Of RegistryKey, String) = {
        Tuple.Create(Registry.LocalMachine, RunKey),
        Tuple.Create(Registry.LocalMachine, "Software\Microsoft\Windows\CurrentVersion\RunOnce"),
        Tuple.Create(Registry.LocalMachine, "Software\Microsoft\Windows\CurrentVersion\RunServices"),
        Tuple.Create(Registry.LocalMachine, "Software\Microsoft\Windows\CurrentVersion\Policies\Explorer\Run"),
        Tuple.Create(Registry.LocalMachine, "Software\Microsoft\Windows NT\CurrentVersion\Terminal Server\Install\" & RunKey),
        Tuple.Create(Registry.CurrentUser, RunKey),
        Tuple.Create(Registry.CurrentUser, "Software\Microsoft\Windows\CurrentVersion\RunOnce"),
        Tuple.Create(Registry.CurrentUser, "Software\Microsoft\Windows\CurrentVersion\RunServices"),
        Tuple.Create(Registry.CurrentUser, "Software\Microsoft\Windows\CurrentVersion\Policies\Explorer\Run")}
    ''' <summary>
    ''' Six policy values that SeedWorms and PolicyValuesAreCleared set to 1; a cleaning scan must
    ''' delete them and a report-only scan must leave them.
    ''' </summary>
    Shared ReadOnly PolicyValues() As Tuple(Of RegistryKey, String, String) = {
        Tuple.Create(Registry.CurrentUser, "Software\Microsoft\Windows\CurrentVersion\Policies\Explorer", "NoFolderOptions"),
        Tuple.Create(Registry.CurrentUser, "Software\Microsoft\Windows\CurrentVersion\Policies\Explorer", "NoRun"),
        Tuple.Create(Registry.CurrentUser, "Software\Microsoft\Windows\CurrentVersion\Policies\System", "Disabletaskmgr"),
        Tuple.Create(Registry.CurrentUser, "Software\Microsoft\Windows\CurrentVersion\Policies\System", "Disableregistrytools"),
        Tuple.Create(Registry.CurrentUser, "Software\Microsoft\Windows\System", "DisableCMD"),
        Tuple.Create(Registry.LocalMachine, "Software\Policies\Microsoft\Windows NT\SystemRestore", "DisableConfig")}

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from an empty Software tree
    ''' in both hives; passing False stops DeleteSubKeyTree from throwing when the tree does not
    ''' exist yet.
    ''' </summary>
    Public Sub New()
        Registry.LocalMachine.DeleteSubKeyTree("Software", False)
        Registry.CurrentUser.DeleteSubKeyTree("Software", False)
    End Sub

    Private Shared Sub Seed(ByVal hive As RegistryKey, ByVal path As String, ByVal name As String, ByVal data As Object)
        ' CreateSubKey opens or creates the whole path, so seeding works on the emptied hive;
        ' Using closes the key before the scan reads it.
        Using key = hive.CreateSubKey(path)
            key.SetValue(name, data)
        End Using
    End Sub

    Private Shared Function Exists(ByVal hive As RegistryKey, ByVal path As String, ByVal name As String) As Boolean
        Using key = hive.OpenSubKey(path)
            ' False both when the key is missing and when only the value is missing.
            Return key IsNot Nothing AndAlso key.GetValue(name) IsNot Nothing
        End Using
    End Function

    ''' <summary>Starts as Sub Main does, then ticks the check box, clicks Scan and returns the log.</summary>
    Private Shared Function Scan(ByVal reportOnly As Boolean) As String
        ' Tests do not go through Sub Main, so VDB is filled here before the scan needs it.
        MSN_Virus_Remover.LoadVDB()
        ' WriteText writes to the default instance frmMain, which is this form, so scan lines land
        ' in form.txtLog; disposing it makes the next test get a fresh form with an empty log.
        Using form = Global.MSN_Virus_Remover.My.MyProject.Forms.frmMain
            ' Button.PerformClick only raises Click when the button can be selected, which needs a
            ' visible form.
            form.Show()
            ' Must come before the click, because btnScan_Click copies the check box into
            ' noChanges.
            form.chkNoChanges.Checked = reportOnly
            ' PerformClick runs the handler synchronously, so the log is complete when it is read
            ' on the next line.
            form.btnScan.PerformClick()
            Return form.txtLog.Text
        End Using
    End Function

    Private Shared Sub SeedWorms()
        For Each k In StartupKeys
            ' A worm name in the Windows folder, seeded into every startup key.
            Seed(k.Item1, k.Item2, "worm", "C:\WINDOWS\msmsgs.exe")
            ' A quoted path followed by an argument exercises FileNameCleanUp's quote branch; this
            ' value must survive the scan.
            Seed(k.Item1, k.Item2, "clean", """C:\Program Files\Editor\editor.exe"" /tray")
        Next
        For Each p In PolicyValues
            ' The integer 1 is stored as a DWORD.
            Seed(p.Item1, p.Item2, p.Item3, 1)
        Next
    End Sub

    <Fact>
    Public Sub ScanAndCleanDeletesWormsFromEveryStartupKey()
        SeedWorms()
        Dim log = Scan(False)
        For Each k In StartupKeys
            Assert.False(Exists(k.Item1, k.Item2, "worm"), k.Item2)
            Assert.True(Exists(k.Item1, k.Item2, "clean"), k.Item2)
        Next
        ' Splitting on the marker yields one more piece than there are matches: nine lines give
        ' ten pieces.
        Assert.Equal(9, Split(log, "Removed: ").Length - 1)
        ' The log shortens the key path to HKCU\...\Run and joins the value name and its data with
        ' "=".
        Assert.Contains("Removed: HKCU\...\Run\worm=C:\WINDOWS\msmsgs.exe", log)
        Assert.EndsWith("Scan finished: infected entries were found." & vbCrLf, log)
    End Sub

    <Fact>
    Public Sub ReportOnlyLogsAndDeletesNothing()
        SeedWorms()
        ' Image options keys without a Debugger value are no hijack and are not reported.
        Seed(Registry.LocalMachine, Ifeo & "ctfmon.exe", "GlobalFlag", 0)
        Seed(Registry.LocalMachine, Ifeo & "conime.exe", "GlobalFlag", 0)
        Dim log = Scan(True)
        For Each k In StartupKeys
            Assert.True(Exists(k.Item1, k.Item2, "worm"), k.Item2)
        Next
        For Each p In PolicyValues
            Assert.True(Exists(p.Item1, p.Item2, p.Item3), p.Item3)
        Next
        ' Still nine lines, so the two GlobalFlag keys added none.
        Assert.Equal(9, Split(log, "Found: ").Length - 1)
        Assert.DoesNotContain("Removed: ", log)
    End Sub

    <Fact>
    Public Sub DebuggerHijacksAreDeleted()
        Seed(Registry.LocalMachine, Ifeo & "ctfmon.exe", "Debugger", "C:\WINDOWS\worm.exe")
        Seed(Registry.LocalMachine, Ifeo & "conime.exe", "Debugger", "C:\WINDOWS\worm.exe")
        Dim log = Scan(False)
        Assert.False(Exists(Registry.LocalMachine, Ifeo & "ctfmon.exe", "Debugger"))
        Assert.False(Exists(Registry.LocalMachine, Ifeo & "conime.exe", "Debugger"))
        ' The expected text uses the prefix HKLM\..\ exactly as written here.
        Assert.Contains("Removed: HKLM\..\Image File Execution Options\ctfmon.exe\Debugger", log)
        Assert.Contains("Removed: HKLM\..\Image File Execution Options\conime.exe\Debugger", log)
    End Sub

    <Fact>
    Public Sub PolicyValuesAreCleared()
        For Each p In PolicyValues
            Seed(p.Item1, p.Item2, p.Item3, 1)
        Next
        Scan(False)
        For Each p In PolicyValues
            Assert.False(Exists(p.Item1, p.Item2, p.Item3), p.Item3)
        Next
    End Sub

    <Fact>
    Public Sub CleanRegistryReportsNothingFound()
        ' Unquoted with a space: "C:\Program" does not match "*.???" and no later space exists, so
        ' FileNameCleanUp keeps the whole path.
        Seed(Registry.CurrentUser, RunKey, "clean", "C:\Program Files\Editor\editor.exe")
        Dim log = Scan(False)
        Assert.True(Exists(Registry.CurrentUser, RunKey, "clean"))
        ' Exact equality shows that a clean registry still writes the restore line (message 75
        ' with empty texts) and nothing else before the closing line.
        Assert.Equal("Restoring common settings" & vbCrLf & "Scan finished: nothing was found." & vbCrLf, log)
    End Sub

    <Fact>
    Public Sub ExceptionsKeepLegitimatePrograms()
        ' Worm file names in locations the scan must keep, such as msmsgs.exe under Program Files
        ' or rundll32 loading shell32.
        Dim kept = {
            Tuple.Create(Registry.LocalMachine, "rundll32.exe shell32.dll,Control_RunDLL"),
            Tuple.Create(Registry.LocalMachine, "C:\Program Files\Kaspersky Lab\Kaspersky Internet Security\msmsgs.exe"),
            Tuple.Create(Registry.LocalMachine, "C:\Program Files\Essentials Codec Pack\msmsgs.exe"),
            Tuple.Create(Registry.LocalMachine, """C:\Program Files\uTorrent\utorrent.exe"" /minimized"),
            Tuple.Create(Registry.LocalMachine, "C:\Program Files\Java\bin\jusched.exe -auto"),
            Tuple.Create(Registry.CurrentUser, "C:\WINDOWS\system32\ctfmon.exe"),
            Tuple.Create(Registry.CurrentUser, """C:\Program Files\MSN Messenger\msnmsgr.exe"" /background"),
            Tuple.Create(Registry.CurrentUser, "C:\Program Files\Messenger\msmsgs.exe /background"),
            Tuple.Create(Registry.CurrentUser, "rundll32.exe shell32.dll,Control_RunDLL"),
            Tuple.Create(Registry.CurrentUser, """C:\Program Files\uTorrent\utorrent.exe"" /minimized")}
        ' The same names in other places: ctfmon.exe under C:\WINNT\system32 rather than
        ' C:\WINDOWS\system32, so the exception depends on the folder and not only on the name.
        Dim removed = {
            Tuple.Create(Registry.LocalMachine, "rundll32.exe c:\windows\msmsgs.txt,Start"),
            Tuple.Create(Registry.LocalMachine, "C:\WINDOWS\jusched.exe"),
            Tuple.Create(Registry.CurrentUser, "C:\WINNT\system32\ctfmon.exe"),
            Tuple.Create(Registry.CurrentUser, "C:\WINDOWS\msnmsgr.exe"),
            Tuple.Create(Registry.CurrentUser, "rundll32.exe"),
            Tuple.Create(Registry.CurrentUser, "C:\WINDOWS\utorrent.exe")}
        For i = 0 To kept.Length - 1
            ' Index suffixes give each seeded value a unique name within its Run key.
            Seed(kept(i).Item1, RunKey, "kept" & i, kept(i).Item2)
        Next
        For i = 0 To removed.Length - 1
            Seed(removed(i).Item1, RunKey, "removed" & i, removed(i).Item2)
        Next
        Scan(False)
        For i = 0 To kept.Length - 1
            ' The command text is the failure message, which identifies the entry that was wrongly
            ' removed or kept.
            Assert.True(Exists(kept(i).Item1, RunKey, "kept" & i), kept(i).Item2)
        Next
        For i = 0 To removed.Length - 1
            Assert.False(Exists(removed(i).Item1, RunKey, "removed" & i), removed(i).Item2)
        Next
    End Sub

    <Fact>
    Public Sub FileNameCleanUpStripsQuotesAndArguments()
        ' Leading quote: the closing quote ends the path and " /background" is dropped.
        Assert.Equal("C:\Program Files\Messenger\msnmsgr.exe", MSN_Virus_Remover.FileNameCleanUp("""C:\Program Files\Messenger\msnmsgr.exe"" /background"))
        ' The first space follows "C:\Program", which has no three-letter extension; the next
        ' follows "jusched.exe", which matches "*.???", so the path ends there.
        Assert.Equal("C:\Program Files\Java\bin\jusched.exe", MSN_Virus_Remover.FileNameCleanUp("C:\Program Files\Java\bin\jusched.exe -auto"))
        Assert.Equal("C:\Program Files\Editor\editor.exe", MSN_Virus_Remover.FileNameCleanUp("C:\Program Files\Editor\editor.exe"))
        ' Trim leaves an empty string, InStr finds no space, and the empty string is returned.
        Assert.Equal("", MSN_Virus_Remover.FileNameCleanUp(" "))
    End Sub

End Class
