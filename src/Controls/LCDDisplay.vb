Imports System.Drawing.Drawing2D
Imports JingleMachine.Services

Namespace Controls
    ''' <summary>
    ''' Écran LCD Professionnel pour afficher le titre de la piste en cours
    ''' Design épuré "Audio Software" avec scroller fluide et lecture optimisée
    ''' </summary>
    Public Class LCDDisplay
        Inherits Control

        ' Variables privées
        Private _text As String = "Aucun son en diffusion"
        ''' <summary>
        ''' In pixels. It advances by SCROLL_SPEED on each 100 ms tick, about 15 px per second.
        ''' </summary>
        Private scrollPosition As Single = 0
        Private scrollTimer As Timer
        Private Const SCROLL_SPEED As Single = 1.5 ' Vitesse réduite pour lisibilité
        ''' <summary>
        ''' Gap between repeated copies. It is also part of the distance after which the scroll
        ''' wraps.
        ''' </summary>
        Private Const TEXT_PADDING As Integer = 100 ' Espace entre les répétitions en pixels

        ''' <summary>
        ''' Propriété publique pour mettre à jour le texte affiché avec scroller
        ''' </summary>
        Public Property DisplayText As String
            Get
                Return _text
            End Get
            Set(value As String)
                ' Null or empty falls back to the idle text, so DisplayText is never empty.
                ' Setting the same text again keeps its scroll position.
                Dim newText = If(String.IsNullOrEmpty(value), "Aucun son en diffusion", value)
                If _text <> newText Then
                    _text = newText
                    scrollPosition = 0 ' Reset au début lors d'un nouveau texte
                    Invalidate()
                End If
            End Set
        End Property

        Private _IsMultiTrack As Boolean = False

        Public Property IsMultiTrack As Boolean
            Get
                Return _IsMultiTrack
            End Get
            Set(value As Boolean)
                ' No Invalidate here, since the timer repaints within 100 ms anyway.
                _IsMultiTrack = value
            End Set
        End Property

        ''' <summary>
        ''' Constructeur
        ''' </summary>
        Public Sub New()
            MyBase.New()
            DoubleBuffered = True
            Size = New Size(600, 50)
            BackColor = Color.Black

            ' Initialiser le timer de scroll
            scrollTimer = New Timer With {
                .Interval = 100
            }
            AddHandler scrollTimer.Tick, AddressOf ScrollTimer_Tick
            ' The timer runs for the control's whole life, also while the text is static, and is
            ' stopped only in Dispose.
            scrollTimer.Start()
        End Sub

        ''' <summary>
        ''' Tick du timer pour animer le scroller
        ''' </summary>
        Private Sub ScrollTimer_Tick(sender As Object, e As EventArgs)
            ' Mesurer la largeur du texte
            Dim textWidth = MeasureTextWidth()

            ' Avancer le scroll
            scrollPosition += SCROLL_SPEED

            ' Reset lorsque le texte a complètement défilé (plus l'espacement)
            If scrollPosition >= textWidth + TEXT_PADDING Then
                ' Wraps after one text width plus the gap. At that point copy 1 stands exactly
                ' where copy 0 began, so the jump is invisible. A 400 px text wraps after 500 px,
                ' about 334 ticks.
                scrollPosition = 0
            End If

            Invalidate()
        End Sub

        ''' <summary>
        ''' Mesure la largeur du texte à afficher
        ''' </summary>
        Private Function MeasureTextWidth() As Integer
            ' Must use the same font as OnPaint, or the wrap point and centring drift from what is
            ' drawn. Runs on every tick and every paint.
            Using g = CreateGraphics()
                Using lcdFont = FontService.CreateLcdFont(20, FontStyle.Bold)
                    Return CInt(g.MeasureString(_text, lcdFont).Width)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Dessine l'écran LCD style App Audio Moderne avec scroller
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

            ' 1. Fond noir pur
            g.FillRectangle(Brushes.Black, ClientRectangle)

            ' 2. Écran LCD clean (fond bleu très foncé)
            Using bgBrush = New SolidBrush(Color.FromArgb(10, 20, 30))
                g.FillRectangle(bgBrush, 2, 2, Width - 4, Height - 4)
            End Using

            ' 3. Effet de lignes LCD subtiles (très légères, effet matriciel)
            Using scanlinePen = New Pen(Color.FromArgb(15, 0, 40, 60))
                For y = 0 To Height Step 2
                    g.DrawLine(scanlinePen, 0, y, Width, y)
                Next
            End Using

            ' 4. Texte avec scroller (style LCD bleu gamer)
            Using lcdFont = FontService.CreateLcdFont(20, FontStyle.Bold)
                Dim textWidth = MeasureTextWidth()

                ' Si le texte est court ou mode simple, affichage centré statique
                If Not IsMultiTrack AndAlso textWidth <= Width - 20 Then
                    Dim x = (Width - textWidth) / 2
                    DrawLcdString(g, _text, lcdFont, x, 10)
                Else
                    ' Scroller horizontal avec duplication pour effet infini fluide
                    Dim xPos = 10 - scrollPosition

                    ' Dessiner le texte plusieurs fois pour effet de scroller infini
                    ' Enough copies to cover the whole width, however short the text.
                    For i = 0 To 2 + Width \ (textWidth + TEXT_PADDING)
                        ' Copies are spaced by the same distance used for the wrap in
                        ' ScrollTimer_Tick.
                        Dim currentX = xPos + (i * (textWidth + TEXT_PADDING))
                        DrawLcdString(g, _text, lcdFont, currentX, 10)
                    Next
                End If
            End Using

            ' 5. Bordure subtile
            Using borderPen = New Pen(Color.FromArgb(40, 40, 50), 2)
                g.DrawRectangle(borderPen, 1, 1, Width - 3, Height - 3)
            End Using

            ' 6. Reflets subtils en haut
            Using reflectBrush = New LinearGradientBrush(
                New Point(0, 0), New Point(0, Height \ 3),
                Color.FromArgb(30, 255, 255, 255),
                Color.FromArgb(0, 255, 255, 255))
                g.FillRectangle(reflectBrush, 2, 2, Width - 4, Height \ 3)
            End Using
        End Sub

        ''' <summary>
        ''' Dessine le texte style LCD vintage/bleu gamer avec lueur
        ''' </summary>
        Private Sub DrawLcdString(g As Graphics, lcdText As String, lcdFont As Font, x As Single, y As Single)
            ' Halo/glow bleu clair subtil (effet rétro-éclairage LCD)
            Using glowBrush = New SolidBrush(Color.FromArgb(80, 0, 200, 255))
                ' Order matters: the glow goes first at ±1 px, the main text over it, then the
                ' highlight 2 px higher on top.
                g.DrawString(lcdText, lcdFont, glowBrush, x + 1, y + 1)
                g.DrawString(lcdText, lcdFont, glowBrush, x - 1, y - 1)
            End Using

            ' Texte principal (bleu cyan vintage style, très lisible)
            Using textBrush = New SolidBrush(Color.FromArgb(0, 255, 255)) ' Cyan LCD authentique
                g.DrawString(lcdText, lcdFont, textBrush, x, y)
            End Using

            ' Petit contour clair subtil en haut pour effet "backlite"
            Using highlightBrush = New SolidBrush(Color.FromArgb(100, 200, 255, 255))
                g.DrawString(lcdText, lcdFont, highlightBrush, x, y - 2)
            End Using
        End Sub

        ''' <summary>
        ''' Affiche le nom d'une piste (méthode publique pour clarté)
        ''' </summary>
        Public Sub ShowTrack(trackName As String)
            ' Uppercased with a play mark. A one-item list uses this same form.
            DisplayText = $"▶ {trackName?.ToUpper()}"
        End Sub

        ''' <summary>
        ''' Affiche plusieurs pistes lisant simultanément
        ''' </summary>
        Public Sub ShowMultipleTracks(trackNames As List(Of String))
            ' Null entries in a longer list become empty names between separators.
            If trackNames Is Nothing OrElse trackNames.Count = 0 Then
                DisplayText = "Aucun son en diffusion"
                Return
            End If

            If trackNames.Count = 1 Then
                ShowTrack(trackNames(0))
                Return
            End If

            ' Afficher plusieurs pistes avec le nombre
            DisplayText = $"▶ {trackNames.Count} PISTES: {String.Join(" • ", trackNames.Select(Function(t) If(t IsNot Nothing, t.ToUpper(), "")))}"
        End Sub

        ''' <summary>
        ''' Réinitialise l'affichage
        ''' </summary>
        Public Sub Reset()
            DisplayText = "Aucun son en diffusion"
        End Sub

        ''' <summary>
        ''' Nettoyage du timer lors de la destruction
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The timer is only touched when disposing is true.
            If disposing Then
                scrollTimer?.Stop()
                scrollTimer?.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace
