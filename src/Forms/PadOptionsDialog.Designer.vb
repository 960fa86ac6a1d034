Imports System.Windows.Forms
Imports JingleMachine.Services

Namespace Forms
Partial Class PadOptionsDialog
    Inherits Form

    ' Contrôles
    Private chkRepeat As CheckBox
    Private chkFadeOut As CheckBox
    Private btnOK As Button
    Private btnCancel As Button

    Private Sub InitializeComponent()
        Dim backgroundColor As Color = Color.FromArgb(52, 52, 52)
        Dim controlBackColor As Color = Color.FromArgb(45, 52, 58)
        Dim titleForeColor As Color = Color.FromArgb(0, 220, 84) ' ABLETON_GREEN
        Dim controlForeColor As Color = Color.FromArgb(230, 230, 230)

        ' Inclure le nom du son dans le titre si disponible
        Dim dialogTitle As String = LocalizationService.Instance.Translate("BTN_OPTIONS") & $" - PAD {_viewModel.Number}"
        If Not String.IsNullOrEmpty(_viewModel.SoundName) Then
            dialogTitle &= $" - {_viewModel.SoundName}"
        End If
        Me.Text = dialogTitle

        Me.Size = New Size(500, 300)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = backgroundColor
        Me.ForeColor = controlForeColor

        ' Panel principal
        Dim mainPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(20),
            .BackColor = backgroundColor
        }

        ' Option 1: Répétition
        Dim lblRepeatTitle = New Label() With {
            .Text = LocalizationService.Instance.Translate("LBL_REPEAT_TITLE"),
            .Location = New Point(20, 20),
            .Size = New Size(450, 25),
            .Font = FontService.CreateAgencyFont(16, FontStyle.Bold),
            .ForeColor = titleForeColor,
            .BackColor = Color.Transparent
        }

        chkRepeat = New CheckBox() With {
            .Location = New Point(20, 50),
            .Size = New Size(20, 20),
            .BackColor = backgroundColor,
            .FlatStyle = FlatStyle.Standard,
            .Cursor = Cursors.Hand
        }
        chkRepeat.FlatAppearance.BorderColor = controlBackColor

        Dim lblRepeatDesc = New Label() With {
            .Text = LocalizationService.Instance.Translate("LBL_REPEAT_DESC"),
            .Location = New Point(50, 48),
            .Size = New Size(420, 45),
            .Font = FontService.CreateAgencyFont(11),
            .ForeColor = controlForeColor,
            .BackColor = Color.Transparent,
            .Cursor = Cursors.Hand
        }
        AddHandler lblRepeatDesc.Click, Sub(sender, e) chkRepeat.Checked = Not chkRepeat.Checked

        Dim lblFadeTitle = New Label() With {
            .Text = LocalizationService.Instance.Translate("LBL_FADE_TITLE"),
            .Location = New Point(20, 110),
            .Size = New Size(450, 25),
            .Font = FontService.CreateAgencyFont(16, FontStyle.Bold),
            .ForeColor = titleForeColor,
            .BackColor = Color.Transparent
        }

        chkFadeOut = New CheckBox() With {
            .Location = New Point(20, 140),
            .Size = New Size(20, 20),
            .BackColor = backgroundColor,
            .FlatStyle = FlatStyle.Standard,
            .Cursor = Cursors.Hand
        }
        chkFadeOut.FlatAppearance.BorderColor = controlBackColor

        Dim lblFadeDesc = New Label() With {
            .Text = LocalizationService.Instance.Translate("LBL_FADE_DESC"),
            .Location = New Point(50, 138),
            .Size = New Size(420, 45),
            .Font = FontService.CreateAgencyFont(11),
            .ForeColor = controlForeColor,
            .BackColor = Color.Transparent,
            .Cursor = Cursors.Hand
        }
        AddHandler lblFadeDesc.Click, Sub(sender, e) chkFadeOut.Checked = Not chkFadeOut.Checked

        ' Boutons en bas
        btnOK = New JingleMachine.Controls.ModernButton() With {
            .Text = LocalizationService.Instance.Translate("BTN_VALIDATE"),
            .Location = New Point(255, 210),
            .Size = New Size(100, 45),
            .BackColor = titleForeColor,
            .ForeColor = Color.Black,
            .Font = FontService.CreateAgencyFont(12, FontStyle.Bold),
            .DialogResult = DialogResult.OK,
            .HasSound = True
        }

        btnCancel = New JingleMachine.Controls.ModernButton() With {
            .Text = LocalizationService.Instance.Translate("BTN_CANCEL"),
            .Location = New Point(365, 210),
            .Size = New Size(100, 45),
            .BackColor = controlBackColor,
            .ForeColor = controlForeColor,
            .Font = FontService.CreateAgencyFont(12),
            .DialogResult = DialogResult.Cancel,
            .HasSound = True
        }

        ' Ajouter les contrôles au panel
        mainPanel.Controls.Add(lblRepeatTitle)
        mainPanel.Controls.Add(chkRepeat)
        mainPanel.Controls.Add(lblRepeatDesc)
        mainPanel.Controls.Add(lblFadeTitle)
        mainPanel.Controls.Add(chkFadeOut)
        mainPanel.Controls.Add(lblFadeDesc)
        mainPanel.Controls.Add(btnOK)
        mainPanel.Controls.Add(btnCancel)

        Me.Controls.Add(mainPanel)

        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
    End Sub

End Class
End Namespace
