Module mdlMain

''' <summary>
''' File names of known worms, lowercase and without extension, sorted for Array.BinarySearch.
''' </summary>
Public VDB() As String
''' <summary>
''' Report-only mode: ScanRegistry logs what it finds and changes nothing.
''' </summary>
Public noChanges As Boolean
Public programFilesDir As String = Environment.GetEnvironmentVariable("ProgramFiles")
Public sysDir As String = Environment.GetEnvironmentVariable("SystemRoot") & "\system32"

Public Sub Main()
    LoadVDB()
    Application.Run(frmMain)
End Sub

''' <summary>
''' Reads VDB from VDB.txt beside the program, one name a line.
''' </summary>
Public Sub LoadVDB()
    VDB = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VDB.txt"))
    Array.Sort(VDB)
End Sub

''' <summary>
''' Appends the message that number stands for, then text and text2, as one line of the main
''' window's log.
''' </summary>
Public Sub WriteText(ByVal number As Integer, ByVal text As String, ByVal text2 As String)
    Dim message As String = ""
    Select Case number
        Case 65
            message = If(noChanges, "Found: ", "Removed: ")
        Case 60
            message = "Found, could not remove: "
        Case 75
            message = "Restoring common settings"
    End Select
    frmMain.txtLog.AppendText(message & text & text2 & vbCrLf)
End Sub

''' <summary>
''' The path of the program that a start-up command runs, without quotes and arguments: a quoted
''' path up to its closing quote, else up to the first space that follows a file extension.
''' </summary>
Public Function FileNameCleanUp(ByVal command As String) As String
    Dim intPos As Integer
    command = Trim(command)
    If Left(command, 1) = """" Then
        command = Mid(command, 2)
        intPos = InStr(command, """")
        If intPos > 0 Then command = Left(command, intPos - 1)
        Return command
    End If
    intPos = InStr(command, " ")
    Do While intPos > 0
        If Left(command, intPos - 1) Like "*.???" Then Return Left(command, intPos - 1)
        intPos = InStr(intPos + 1, command, " ")
    Loop
    Return command
End Function

End Module
