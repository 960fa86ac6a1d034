' Shows one playing pad as a fixed 170×65 panel of three labels: pad number, title and an
' elapsed/total timer. The constructor stores the data and builds the labels. The owner then calls
' UpdateElapsedTime, which reformats the timer through FormatTime. OnPaint draws a gradient and a
' green border behind the transparent labels.
Imports System.Drawing.Drawing2D

Namespace Controls
    ''' <summary>
    ''' Badge Ableton Live 12 minimaliste montrant les informations d'une piste active
    ''' Design épuré : PAD numéro + titre + timer + couleur verte
    ''' </summary>
    Public Class ActiveTrackBadge
        Inherits Panel

        Private _padNumber As Integer
        Private _trackTitle As String
        Private _elapsedTime As TimeSpan
        Private _totalDuration As TimeSpan

        ' Contrôles internes
        Private lblPadNumber As Label
        Private lblTitle As Label
        Private lblTimer As Label

        Public Sub New(padNumber As Integer, trackTitle As String, totalDuration As TimeSpan)
            _padNumber = padNumber
            ' Must not be Nothing, because the title's Length is read to cut any title over 20
            ' characters down to 17 plus an ellipsis.
            _trackTitle = trackTitle
            _totalDuration = totalDuration
            _elapsedTime = TimeSpan.Zero

            InitializeComponent()
        End Sub

        Private Sub InitializeComponent()
            ' Configuration du Panel (plus compact)
            Me.Size = New Size(170, 65)
            Me.BackColor = Color.FromArgb(25, 30, 25)
            Me.BorderStyle = BorderStyle.None
            Me.Padding = New Padding(5)

            ' Label PAD numéro (top)
            lblPadNumber = New Label() With {
                .Text = $"PAD {_padNumber}",
                .Location = New Point(5, 3),
                .Size = New Size(160, 18),
                .ForeColor = Color.FromArgb(0, 255, 136),
                .Font = New Font("Consolas", 10, FontStyle.Bold),
                .BackColor = Color.Transparent
            }

            ' Label Titre (milieu) - avec troncature intelligente
            Dim displayTitle = If(_trackTitle.Length > 20,
                                  _trackTitle.Substring(0, 17) & "...",
                                  _trackTitle)
            lblTitle = New Label() With {
                .Text = displayTitle,
                .Location = New Point(5, 22),
                .Size = New Size(160, 16),
                .ForeColor = Color.White,
                .Font = New Font("Segoe UI", 8, FontStyle.Regular),
                .BackColor = Color.Transparent
            }

            ' Label Timer (bottom)
            lblTimer = New Label() With {
                .Text = "00:00 / " & FormatTime(_totalDuration),
                .Location = New Point(5, 42),
                .Size = New Size(160, 16),
                .ForeColor = Color.FromArgb(180, 255, 180),
                .Font = New Font("Consolas", 8, FontStyle.Regular),
                .BackColor = Color.Transparent
            }

            ' Ajout des contrôles
            Me.Controls.Add(lblPadNumber)
            Me.Controls.Add(lblTitle)
            Me.Controls.Add(lblTimer)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)

            ' Gradient de fond subtil
            Using gradientBrush As New LinearGradientBrush(Me.ClientRectangle,
                                                           Color.FromArgb(26, 31, 26),
                                                           Color.FromArgb(37, 42, 37),
                                                           LinearGradientMode.Vertical)
                e.Graphics.FillRectangle(gradientBrush, Me.ClientRectangle)
            End Using

            ' Bordure verte Ableton Live 12
            Using pen As New Pen(Color.FromArgb(0, 255, 136), 2)
                ' A 2-pixel pen straddles its line, so the outline is inset by 1 and shrunk by 3
                ' to stay inside the panel; on 170×65 it spans 1,1 to 168,63.
                e.Graphics.DrawRectangle(pen, 1, 1, Me.Width - 3, Me.Height - 3)
            End Using
        End Sub

        Public Sub UpdateElapsedTime(elapsed As TimeSpan)
            _elapsedTime = elapsed
            lblTimer.Text = FormatTime(_elapsedTime) & " / " & FormatTime(_totalDuration)
        End Sub

        Private Function FormatTime(ts As TimeSpan) As String
            ' Minutes are the floored total, so they can pass 59 or two digits: 75.5 seconds gives
            ' 01:15, and 125 minutes gives 125:00.
            Return $"{CInt(Math.Floor(ts.TotalMinutes)):D2}:{ts.Seconds:D2}"
        End Function

        ''' <summary>
        ''' A label does not dispose the font given to it, so the badge disposes its three fonts.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
            If disposing Then
                lblPadNumber.Font.Dispose()
                lblTitle.Font.Dispose()
                lblTimer.Font.Dispose()
            End If
        End Sub

        Public ReadOnly Property PadNumber As Integer
            Get
                Return _padNumber
            End Get
        End Property
    End Class
End Namespace
