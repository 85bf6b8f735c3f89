''' <summary>
''' Removes autostart registry entries whose program name appears in VDB, and clears a few values
''' that block system tools. ScanRegistry opens each Run-style key under HKLM and HKCU for writing.
''' It gets parallel name and data arrays from EnumRegValues, reduces each data string to a
''' lowercased file name without its last four characters, and deletes the value when that name is
''' found in VDB. The shared noChanges flag stops the deletions but keeps the same WriteText
''' messages. EnumRegValues appends to its values array, so callers must reset that array to Nothing
''' before each call.
''' </summary>
Module mdlRegistry

''' <summary>
''' Returns True if at least one startup value or IFEO Debugger value was removed, or would have
''' been removed when noChanges is set; otherwise it returns the default False. The closing policy
''' cleanup never changes the result.
''' </summary>
Public Function ScanRegistry() As Boolean
    ' strReg and strData are parallel: strReg(i) is a value name and strData(i) is that value's
    ' data, both filled by EnumRegValues.
    Dim strReg() As String = Nothing
    Dim strData() As String = Nothing
    Dim intct As Integer
    Dim strFileName As String
    Dim strFilePath As String
    Dim blnFound As Boolean
   
    Dim ex As Exception

    Dim key As Microsoft.Win32.RegistryKey

    Dim strPath() As String
    
    ' Scan HKLM

    key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
    ' OpenSubKey returns Nothing for a missing key. The ValueCount guard means EnumRegValues
    ' yields at least one element, so the For loop over UBound(strData) never meets an empty
    ' array.
    If Not key Is Nothing AndAlso key.ValueCount > 0 Then
        EnumRegValues(key, strReg, strData)
        For intct = 0 To UBound(strData)
            
            ' blnFound starts True for every entry; the exemption tests below can only clear it,
            ' which spares the entry whatever VDB holds.
            blnFound = True
            strFilePath = LCase(FileNameCleanUp(strData(intct)))
            ' In VB, comparing a String with Nothing is also True for an empty string, so empty
            ' cleanup results are skipped too.
            If strFilePath = Nothing Then
                GoTo nextIteration
            End If
            strPath = Split(strFilePath, "\")
            ' The last path segment must be longer than four characters because four are cut off
            ' next; for example, "x.e" is skipped.
            If strPath(UBound(strPath)).Length <= 4 Then
                GoTo nextIteration
            End If
            ' Example: "c:\windows\bad.exe" splits to a last segment "bad.exe" of length 7, and
            ' Left keeps 3 characters, giving "bad".
            strFileName = Left(strPath(UBound(strPath)), strPath(UBound(strPath)).Length - 4)
            ' A rundll32 entry is exempt unless its raw data contains "msmsgs.txt". That second
            ' InStr passes no compare mode, so it follows the module's Option Compare setting.
            If InStr(1, strData(intct), "rundll32.exe", vbTextCompare) Then
                If InStr(strData(intct), "msmsgs.txt") = 0 Then
                    blnFound = False
                End If
            ElseIf InStr(1, strData(intct), "Kaspersky Lab\Kaspersky Internet Security", vbTextCompare) Then
                blnFound = False
            ElseIf InStr(1, strData(intct), "\Essentials Codec Pack", vbTextCompare) Then
                blnFound = False
            ElseIf strPath(UBound(strPath)) = "utorrent.exe" And InStr(1, strData(intct), programFilesDir) Then
                blnFound = False
            ElseIf strPath(UBound(strPath)) = "jusched.exe" And InStr(1, strData(intct), programFilesDir) Then
                blnFound = False
            End If

            ' Compare to VDB
            If blnFound AndAlso Array.BinarySearch(VDB, strFileName) >= 0 Then
                ' remove it from start up list
                Try
                    ' Array.BinarySearch only finds names reliably if VDB is sorted, and
                    ' strFileName is lowercased with no extension, so VDB entries must match that
                    ' form. With noChanges set the value stays, but code 65 is still logged and
                    ' the result becomes True.
                    If Not noChanges Then key.DeleteValue(strReg(intct))
                    WriteText(65, "HKLM\...\Run\" & strReg(intct) & "=" & strData(intct), "")
                    ScanRegistry = True
                Catch ex
                    ' If the delete or the log call throws, code 60 is written instead and the
                    ' result is left unchanged for this entry.
                    WriteText(60, "HKLM\...\Run\" & strReg(intct) & "=" & strData(intct), "")
                End Try
            End If
' Skipped entries jump here, straight to Next, with nothing logged.
nextIteration:
        Next
        ' The key is closed only inside the If, because OpenSubKey may have returned Nothing.
        key.Close()
    End If
    ' These must be reset before the next EnumRegValues call; otherwise strData would keep this
    ' key's data and grow past strReg, misaligning names and data.
    strReg = Nothing
    strData = Nothing

    ' RunOnce entries have no exemption list: every entry whose file name is in VDB is removed.
    key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\RunOnce", True)
    If Not key Is Nothing AndAlso key.ValueCount > 0 Then
        EnumRegValues(key, strReg, strData)
        For intct = 0 To UBound(strData)
            
            blnFound = True
            strFilePath = LCase(FileNameCleanUp(strData(intct)))
            If strFilePath = Nothing Then
                GoTo nextIteration2
            End If
            strPath = Split(strFilePath, "\")
            If strPath(UBound(strPath)).Length <= 4 Then
                GoTo nextIteration2
            End If
            strFileName = Left(strPath(UBound(strPath)), strPath(UBound(strPath)).Length - 4)

            ' blnFound is always True at this point, since this section has no exemption tests.
            If blnFound AndAlso Array.BinarySearch(VDB, strFileName) >= 0 Then
                ' remove it from start up list
                Try
                    If Not noChanges Then key.DeleteValue(strReg(intct))
                    WriteText(65, "HKLM\...\RunOnce" & strReg(intct) & "=" & strData(intct), "")
                    ScanRegistry = True
                Catch ex
                    WriteText(60, "HKLM\...\RunOnce" & strReg(intct) & "=" & strData(intct), "")
                End Try
            End If
nextIteration2:
        Next
        key.Close()
    End If
    strReg = Nothing
    strData = Nothing

    ' RunServices follows the same steps as RunOnce, with its own label.
    key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\RunServices", True)
    If Not key Is Nothing AndAlso key.ValueCount > 0 Then
        EnumRegValues(key, strReg, strData)
        For intct = 0 To UBound(strData)
            
            blnFound = True
            strFilePath = LCase(FileNameCleanUp(strData(intct)))
            If strFilePath = Nothing Then
                GoTo nextIteration3
            End If
            strPath = Split(strFilePath, "\")
            If strPath(UBound(strPath)).Length <= 4 Then
                GoTo nextIteration3
            End If
            strFileName = Left(strPath(UBound(strPath)), strPath(UBound(strPath)).Length - 4)

            If blnFound AndAlso Array.BinarySearch(VDB, strFileName) >= 0 Then
                ' remove it from start up list
                Try
                    If Not noChanges Then key.DeleteValue(strReg(intct))
                    WriteText(65, "HKLM\...\RunServices" & strReg(intct) & "=" & strData(intct), "")
                    ScanRegistry = True
                Catch ex
                    WriteText(60, "HKLM\...\RunServices" & strReg(intct) & "=" & strData(intct), "")
                End Try
            End If
nextIteration3:
        Next
        key.Close()
    End If
    strReg = Nothing
    strData = Nothing

    key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Policies\Explorer\Run", True)
    If Not key Is Nothing AndAlso key.ValueCount > 0 Then
        EnumRegValues(key, strReg, strData)
        For intct = 0 To UBound(strData)
            
            blnFound = True
            strFilePath = LCase(FileNameCleanUp(strData(intct)))
            If strFilePath = Nothing Then
                GoTo nextIteration4
            End If
            strPath = Split(strFilePath, "\")
            If strPath(UBound(strPath)).Length <= 4 Then
                GoTo nextIteration4
            End If
            strFileName = Left(strPath(UBound(strPath)), strPath(UBound(strPath)).Length - 4)

            If blnFound AndAlso Array.BinarySearch(VDB, strFileName) >= 0 Then
                ' remove it from start up list
                Try
                    If Not noChanges Then key.DeleteValue(strReg(intct))
                    WriteText(65, "HKLM\...\Policies\Explorer\Run" & strReg(intct) & "=" & strData(intct), "")
                    ScanRegistry = True
                Catch ex
                    WriteText(60, "HKLM\...\Policies\Explorer\Run" & strReg(intct) & "=" & strData(intct), "")
                End Try
            End If
nextIteration4:
        Next
        key.Close()
    End If
    strReg = Nothing
    strData = Nothing


    ' This Terminal Server install copy of the Run key is handled like RunOnce, with no
    ' exemptions.
    key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( _
          "Software\Microsoft\Windows NT\CurrentVersion\Terminal Server\Install\Software\Microsoft\Windows\CurrentVersion\Run", _
          True)
    If Not key Is Nothing AndAlso key.ValueCount > 0 Then
        EnumRegValues(key, strReg, strData)
        For intct = 0 To UBound(strData)

            blnFound = True
            strFilePath = LCase(FileNameCleanUp(strData(intct)))
            If strFilePath = Nothing Then
                GoTo nextIteration5
            End If
            strPath = Split(strFilePath, "\")
            If strPath(UBound(strPath)).Length <= 4 Then
                GoTo nextIteration5
            End If
            strFileName = Left(strPath(UBound(strPath)), strPath(UBound(strPath)).Length - 4)

            If blnFound AndAlso Array.BinarySearch(VDB, strFileName) >= 0 Then
                ' remove it from start up list
                Try
                    If Not noChanges Then key.DeleteValue(strReg(intct))
                    WriteText(65, "HKLM\...\Terminal Server\...\Run" & strReg(intct) & "=" & strData(intct), "")
                    ScanRegistry = True
                Catch ex
                    WriteText(60, "HKLM\...\Terminal Server\...\Run" & strReg(intct) & "=" & strData(intct), "")
                End Try
            End If
nextIteration5:
        Next
        key.Close()
    End If
    strReg = Nothing
    strData = Nothing


    ' Scan HKCU
    key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
    If Not key Is Nothing AndAlso key.ValueCount > 0 Then
        EnumRegValues(key, strReg, strData)
        For intct = 0 To UBound(strData)
            
            blnFound = True
            strFilePath = LCase(FileNameCleanUp(strData(intct)))
            If strFilePath = Nothing Then
                GoTo nextIteration6
            End If
            strPath = Split(strFilePath, "\")
            If strPath(UBound(strPath)).Length <= 4 Then
                GoTo nextIteration6
            End If
            strFileName = Left(strPath(UBound(strPath)), strPath(UBound(strPath)).Length - 4)
            ' The ctfmon.exe entry is exempt only when its data holds the sysDir path, compared
            ' case-insensitively.
            If InStr(1, strData(intct), sysDir & "\ctfmon.exe", vbTextCompare) Then
                blnFound = False
            ElseIf (strPath(UBound(strPath)) = "msnmsgr.exe" Or strPath(UBound(strPath)) = "msmsgs.exe") And _
                    InStr(1, strData(intct), programFilesDir, vbTextCompare) Then
                blnFound = False '    C:\Program Files\MSN Messenger\msnmsgr.exe
            ElseIf strPath(UBound(strPath)) = "rundll32.exe" And Len(Mid(strData(intct), InStr(1, strData(intct), "rundll32.exe", vbBinaryCompare) + 12)) <> 0 Then
                blnFound = False
            ElseIf strPath(UBound(strPath)) = "utorrent.exe" And InStr(1, strData(intct), programFilesDir) Then
                blnFound = False
            End If

            ' Compare to VDB
            If blnFound AndAlso Array.BinarySearch(VDB, strFileName) >= 0 Then
                ' remove it from start up list
                Try
                    If Not noChanges Then key.DeleteValue(strReg(intct))
                    WriteText(65, "HKCU\...\Run\" & strReg(intct) & "=" & strData(intct), "")
                    ScanRegistry = True
                Catch ex
                    WriteText(60, "HKCU\...\Run\" & strReg(intct) & "=" & strData(intct), "")
                    
                End Try
            End If
nextIteration6:
        Next
        key.Close()
    End If
    strReg = Nothing
    strData = Nothing


    ' The HKCU RunOnce, RunServices and Policies Run sections below repeat the HKLM pattern, with
    ' no exemptions.
    key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\RunOnce", True)
    If Not key Is Nothing AndAlso key.ValueCount > 0 Then
        EnumRegValues(key, strReg, strData)
        For intct = 0 To UBound(strData)

            blnFound = True
            strFilePath = LCase(FileNameCleanUp(strData(intct)))
            If strFilePath = Nothing Then
                GoTo nextIteration7
            End If
            strPath = Split(strFilePath, "\")
            If strPath(UBound(strPath)).Length <= 4 Then
                GoTo nextIteration7
            End If
            strFileName = Left(strPath(UBound(strPath)), strPath(UBound(strPath)).Length - 4)
            
            If blnFound AndAlso Array.BinarySearch(VDB, strFileName) >= 0 Then
                ' remove it from start up list
                Try
                    If Not noChanges Then key.DeleteValue(strReg(intct))
                    WriteText(65, "HKCU\...\RunOnce" & strReg(intct) & "=" & strData(intct), "")
                    ScanRegistry = True
                Catch ex
                    WriteText(60, "HKCU\...\RunOnce" & strReg(intct) & "=" & strData(intct), "")
                End Try
            End If
nextIteration7:
        Next
        key.Close()
    End If
    strReg = Nothing
    strData = Nothing


    key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\RunServices", True)
    If Not key Is Nothing AndAlso key.ValueCount > 0 Then
        EnumRegValues(key, strReg, strData)
        For intct = 0 To UBound(strData)

            blnFound = True
            strFilePath = LCase(FileNameCleanUp(strData(intct)))
            If strFilePath = Nothing Then
                GoTo nextIteration8
            End If
            strPath = Split(strFilePath, "\")
            If strPath(UBound(strPath)).Length <= 4 Then
                GoTo nextIteration8
            End If
            strFileName = Left(strPath(UBound(strPath)), strPath(UBound(strPath)).Length - 4)

            If blnFound AndAlso Array.BinarySearch(VDB, strFileName) >= 0 Then
                ' remove it from start up list
                Try
                    If Not noChanges Then key.DeleteValue(strReg(intct))
                    WriteText(65, "HKCU\...\RunServices" & strReg(intct) & "=" & strData(intct), "")
                    ScanRegistry = True
                Catch ex
                    WriteText(60, "HKCU\...\RunServices" & strReg(intct) & "=" & strData(intct), "")
                End Try
            End If
nextIteration8:
        Next
        key.Close()
    End If
    strReg = Nothing
    strData = Nothing


    key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Policies\Explorer\Run", True)
    If Not key Is Nothing AndAlso key.ValueCount > 0 Then
        EnumRegValues(key, strReg, strData)
        For intct = 0 To UBound(strData)
            
            blnFound = True
            strFilePath = LCase(FileNameCleanUp(strData(intct)))
            If strFilePath = Nothing Then
                GoTo nextIteration9
            End If
            strPath = Split(strFilePath, "\")
            If strPath(UBound(strPath)).Length <= 4 Then
                GoTo nextIteration9
            End If
            strFileName = Left(strPath(UBound(strPath)), strPath(UBound(strPath)).Length - 4)

            If blnFound AndAlso Array.BinarySearch(VDB, strFileName) >= 0 Then
                ' remove it from start up list
                Try
                    If Not noChanges Then key.DeleteValue(strReg(intct))
                    WriteText(65, "HKCU\...\Policies\Explorer\Run" & strReg(intct) & "=" & strData(intct), "")
                    ScanRegistry = True
                Catch ex
                    WriteText(60, "HKCU\...\Policies\Explorer\Run" & strReg(intct) & "=" & strData(intct), "")
                End Try
            End If
nextIteration9:
        Next
        key.Close()
    End If
    strReg = Nothing
    strData = Nothing

    ' Clean trash
    ' Clean IFEO 
    key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("software\Microsoft\Windows NT\CurrentVersion\Image File Execution Options\ctfmon.exe", True)
    ' An existing IFEO key for ctfmon.exe is kept; only its Debugger value is removed.
    If Not key Is Nothing Then
        Try
            ' A key without a Debugger value is left: nothing is logged and the result stays
            ' unchanged, in report mode too.
            If key.GetValue("Debugger") Is Nothing Then Exit Try
            If Not noChanges Then key.DeleteValue("Debugger")
            WriteText(65, "HKLM\..\Image File Execution Options\ctfmon.exe\Debugger", "")
            ScanRegistry = True
        Catch ex
            ' Errors are not logged; the catch only processes pending UI messages before the key
            ' is closed.
            Application.DoEvents()
        End Try
        key.Close()
    End If


    ' This repeats the ctfmon.exe IFEO step for conime.exe.
    key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("software\Microsoft\Windows NT\CurrentVersion\Image File Execution Options\conime.exe", True)
    If Not key Is Nothing Then
        Try
            If key.GetValue("Debugger") Is Nothing Then Exit Try
            If Not noChanges Then key.DeleteValue("Debugger")
            WriteText(65, "HKLM\..\Image File Execution Options\conime.exe\Debugger", "")
            ScanRegistry = True
        Catch ex
            Application.DoEvents()
        End Try
        key.Close()
    End If

    ' Clean common keys

    WriteText(75, "", "")

    ' DeleteValue with False does not throw when the value is absent. These policy removals are
    ' neither logged one by one nor counted in the result.
    key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Policies\Explorer", True)
    If Not key Is Nothing Then
        If Not noChanges Then key.DeleteValue("NoFolderOptions", False)
        If Not noChanges Then key.DeleteValue("NoRun", False)
        key.Close()
    End If

    ' Both values are removed from the same Policies\System key, if they exist.
    key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Policies\System", True)
    If Not key Is Nothing Then
        If Not noChanges Then key.DeleteValue("Disabletaskmgr", False)
        If Not noChanges Then key.DeleteValue("Disableregistrytools", False)
        key.Close()
    End If

    ' DisableCMD lives under Software\Microsoft\Windows\System, not under Policies.
    key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\System", True)
    If Not key Is Nothing Then
        If Not noChanges Then key.DeleteValue("DisableCMD", False)
        key.Close()
    End If

    'HKEY_LOCAL_MACHINE\Software\Policies\Microsoft\Windows NT\SystemRestore
    key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Policies\Microsoft\Windows NT\SystemRestore", True)
    ' This HKLM key holds DisableConfig, the last value cleared; nothing changes when noChanges is
    ' set.
    If Not key Is Nothing Then
        If Not noChanges Then key.DeleteValue("DisableConfig", False)
        key.Close()
    End If

End Function

''' <summary>
''' Fills valueNames with the key's value names and appends each value's data to values in the same
''' order. A Nothing key leaves both arrays untouched.
''' </summary>
Public Sub EnumRegValues(ByVal reg As Microsoft.Win32.RegistryKey, ByRef valueNames() As String, ByRef values() As String)

    If Not reg Is Nothing Then
        valueNames = reg.GetValueNames
        Dim intCt As Integer
        For intCt = 0 To UBound(valueNames)
            Try
                ' UBound throws on a Nothing array, and the catch then creates a one-element
                ' array. Starting from Nothing, the arrays line up index by index: the first value
                ' goes to values(0), the next to values(1).
                ReDim Preserve values(UBound(values) + 1)
            Catch ex As Exception
                ReDim Preserve values(0)
            End Try
            ' GetValue returns an Object, which is converted implicitly to String when stored, so
            ' non-string data is kept as its string form.
            values(UBound(values)) = reg.GetValue(valueNames(intCt))
        Next
    End If

End Sub


''' <summary>
''' Replaces keyNames with the key's subkey names; a Nothing key leaves keyNames unchanged.
''' </summary>
Public Sub EnumSubKeys(ByVal reg As Microsoft.Win32.RegistryKey, ByRef keyNames() As String)

    If Not reg Is Nothing Then
        keyNames = reg.GetSubKeyNames
    End If

End Sub

End Module
