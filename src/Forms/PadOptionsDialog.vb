' Dialog that shows a pad's repeat and fade-out flags as two check boxes. The constructor seeds
' them from the view model after InitializeComponent creates them.
Imports System.Windows.Forms

Namespace Forms
Public Class PadOptionsDialog

    ' Accesseurs pour les valeurs
    Public ReadOnly Property RepeatEnabled As Boolean
        Get
            ' This reads the live check box state, so it reflects the user's edits; the view model
            ' itself is not changed by this dialog.
            Return chkRepeat.Checked
        End Get
    End Property

    Public ReadOnly Property FadeOutEnabled As Boolean
        Get
            Return chkFadeOut.Checked
        End Get
    End Property

    Private _viewModel As Models.JingleButtonViewModel

    Public Sub New(viewModel As Models.JingleButtonViewModel)
        _viewModel = viewModel
        InitializeComponent()
        LoadCurrentSettings()
    End Sub

    Private Sub LoadCurrentSettings()
        chkRepeat.Checked = _viewModel.IsRepeatEnabled
        chkFadeOut.Checked = _viewModel.IsFadeOutEnabled
    End Sub

End Class
End Namespace
