' Status form of TORTERIO_DkmIN: shows the file being imported and the progress; Escape asks
' the import loop to stop after the current file.
Public Class F_DkmImportStatus
    Inherits Form

    Private ReadOnly LblFile As New Label With {.Dock = DockStyle.Top, .AutoEllipsis = True}
    Private ReadOnly Progress As New ProgressBar With {.Dock = DockStyle.Bottom}

    ''' <summary>
    ''' True once Escape has been pressed on the form.
    ''' </summary>
    Public ESCPressed As Boolean = False

    Public Sub New()
        Text = "DKM-Import (Abbruch mit ESC)"
        ClientSize = New Drawing.Size(400, 60)
        KeyPreview = True
        Controls.Add(LblFile)
        Controls.Add(Progress)
    End Sub

    Public Sub Initialize(ByVal FileCount As Integer)
        Progress.Maximum = FileCount
        Progress.Value = 0
    End Sub

    Public Sub setNextFile(ByVal FileName As String)
        LblFile.Text = FileName
        If Progress.Value < Progress.Maximum Then Progress.Value += 1
        Refresh()
    End Sub

    Private Sub F_DkmImportStatus_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then ESCPressed = True
    End Sub

End Class
