''' <summary>
''' The main window: report-only check box, Scan button and the log that WriteText writes into.
''' </summary>
Public Class frmMain
    Inherits Form

    Friend WithEvents chkNoChanges As New CheckBox With {.Text = "Report only, change nothing", .Location = New Drawing.Point(12, 12), .AutoSize = True}
    Friend WithEvents btnScan As New Button With {.Text = "Scan", .Location = New Drawing.Point(400, 8)}
    Friend txtLog As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False,
        .Location = New Drawing.Point(12, 40), .Size = New Drawing.Size(464, 300),
        .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}

    Public Sub New()
        Text = "MSN Virus Remover"
        ClientSize = New Drawing.Size(488, 352)
        Controls.AddRange(New Control() {chkNoChanges, btnScan, txtLog})
    End Sub

    Private Sub btnScan_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnScan.Click
        ' noChanges is the module field WriteText reads to choose "Found: " or "Removed: ", so it
        ' has to be copied from the check box before ScanRegistry runs.
        noChanges = chkNoChanges.Checked
        ' ScanRegistry's Boolean picks the closing line, which is appended after every line
        ' WriteText wrote during the scan, so it is always the last line of the log.
        txtLog.AppendText(If(ScanRegistry(), "Scan finished: infected entries were found.", "Scan finished: nothing was found.") & vbCrLf)
    End Sub

End Class
