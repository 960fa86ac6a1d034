Imports JingleMachine.Controls

Partial Class MainForm
    Inherits Form

    ' UI Elements
    Private buttonsPanel As TableLayoutPanel
    Private topPanel As Panel
    Private activeBadgesPanel As FlowLayoutPanel
    Private mixerPanel As Panel
    Private lblMixer As Label
    Private masterPanel As Panel
    Private masterVuMeter As VUMeter
    Private mainMixerPanel As Panel
    Private mixerSplit As SplitContainer
    Private clockLabel As Label
    Private clockTimer As Timer
    Private lblSaveIndicator As Label
    Private saveStatusTimer As Timer
    Private cmbLanguage As ComboBox

    Private Sub InitializeComponent()
        Me.Text = "Jingle Machine"
        Me.Size = New Size(1400, 900)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = ABLETON_BG
        Me.MinimumSize = New Size(1200, 800)
        Me.WindowState = FormWindowState.Maximized

        Try
            Dim iconPath As String = IO.Path.Combine(Application.StartupPath, "icon.png")
            If IO.File.Exists(iconPath) Then
                Me.Icon = Icon.FromHandle(New Bitmap(iconPath).GetHicon())
            End If
        Catch ex As Exception

        End Try

        UpdateWindowTitle(False, False)
    End Sub

End Class
