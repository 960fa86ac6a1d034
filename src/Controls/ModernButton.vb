Imports System.Drawing.Drawing2D

Namespace Controls
    ''' <summary>
    ''' Bouton moderne avec bords arrondis, effets visuels épurés et constantes communes
    ''' </summary>
    Public Class ModernButton
        Inherits Button

        ' Variables privées
        Private _isPlaying As Boolean = False
        ''' <summary>
        ''' Radius in pixels. GetRoundedRectPath shrinks it on small buttons.
        ''' </summary>
        Private _cornerRadius As Integer = 8
        Private _hasSound As Boolean = False

        ' Palette de couleurs centralisée
        Protected Shared ReadOnly ABLETON_BG As Color = Color.FromArgb(28, 32, 34)
        Protected Shared ReadOnly ABLETON_DARK As Color = Color.FromArgb(45, 52, 58)
        Protected Shared ReadOnly ABLETON_GREEN As Color = Color.FromArgb(0, 220, 84)
        Protected Shared ReadOnly ABLETON_TEXT As Color = Color.FromArgb(230, 230, 230)

        ''' <summary>
        ''' Propriété publique pour gérer l'état de lecture
        ''' </summary>
        Public Property IsPlaying As Boolean
            Get
                Return _isPlaying
            End Get
            Set(value As Boolean)
                ' Repaints on every set, even when the value is unchanged.
                _isPlaying = value
                Invalidate() ' Redessine uniquement quand nécessaire
            End Set
        End Property

        ''' <summary>
        ''' Propriété publique indiquant si un son est assigné au bouton
        ''' </summary>
        Public Property HasSound As Boolean
            Get
                Return _hasSound
            End Get
            Set(value As Boolean)
                _hasSound = value
                Invalidate() ' Redessine pour la couleur
            End Set
        End Property

        ''' <summary>
        ''' Constructeur avec styles minimalistes
        ''' </summary>
        Public Sub New()
            MyBase.New()
            FlatStyle = FlatStyle.Flat
            FlatAppearance.BorderSize = 0
            BackColor = ABLETON_DARK
            ForeColor = ABLETON_TEXT
            Cursor = Cursors.Hand
            DoubleBuffered = True
            TextAlign = ContentAlignment.MiddleCenter
        End Sub

        ''' <summary>
        ''' Dessine le bouton avec couleurs Ableton Live 12 et bords arrondis
        ''' </summary>
        Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
            Dim g = pevent.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            ' Préparation du rectangle de dessin
            Dim rect = Me.ClientRectangle
            ' Shrunk by 1 so the right and bottom edges of the 1 px border fall inside the client
            ' area.
            rect.Width -= 1
            rect.Height -= 1

            ' Chemin arrondi avec gestion des coins
            Using path = GetRoundedRectPath(rect, _cornerRadius)
                ' Détermination de la couleur de fond
                Dim bgColor = Me.BackColor

                ' Playing wins over everything, and a button without sound paints grey whatever
                ' BackColor is. BackColor, and so the hover colour, shows only on a button with
                ' sound that isn't playing.
                If _isPlaying Then
                    ' État lecture
                    bgColor = ABLETON_GREEN
                ElseIf Not _hasSound Then
                    ' État inactif
                    bgColor = Color.FromArgb(52, 52, 52)
                End If

                ' Fond principal
                Using bgBrush As New SolidBrush(bgColor)
                    g.FillPath(bgBrush, path)
                End Using

                ' Bordure
                Using borderPen As New Pen(If(Me.Focused, ABLETON_GREEN, Color.FromArgb(70, 75, 80)), 1)
                    g.DrawPath(borderPen, path)
                End Using

                ' Dessin de l'image EmptyPad.png si HasSound = False et c'est un PAD
                Dim isPad As Boolean = (Me.Text.Contains("PAD") OrElse Me.HasSound) ' Vérifie si c'est un PAD

                ' Inside this branch HasSound is false, so isPad reduces to a case-sensitive "PAD"
                ' in Text.
                If Not Me.HasSound Then ' Affiche l'image uniquement si HasSound est faux
                    If isPad Then
                        Try
                            ' The image is read from disk on every paint. A missing file is
                            ' skipped and any load error is swallowed, so painting carries on
                            ' without it.
                            Dim EmptyPadImagePath = System.IO.Path.Combine(Application.StartupPath, "Resources", "EmptyPad.png")
                            If System.IO.File.Exists(EmptyPadImagePath) Then
                                Using EmptyPadImage = Image.FromFile(EmptyPadImagePath)
                                    ' Dessiner l'image au centre du bouton, légèrement décalée vers le haut
                                    Dim imageSize = Math.Min(Me.Width, Me.Height) \ 3 ' Affiche l'image à 1/3 de la taille du bouton
                                    ' A third of the smaller side, centred and raised 10 px. A 90
                                    ' x 90 button gets a 30 px image at (30, 20).
                                    Dim imageX = (Me.Width - imageSize) \ 2
                                    Dim imageY = (Me.Height - imageSize) \ 2 - 10 ' décale l'image de 10 pixels vers le haut
                                    g.DrawImage(EmptyPadImage, imageX, imageY, imageSize, imageSize)
                                End Using
                            End If
                        Catch ex As Exception
                            ' Image optionnelle : erreur ignorée
                        End Try
                    End If
                End If

                ' Texte avec meilleur contraste
                Dim textColor = If(_isPlaying, Color.Black, ABLETON_TEXT)

                ' Dessin du texte (titre du bouton, sous l'image) avec la couleur déterminée
                Using textBrush = New SolidBrush(textColor)
                    ' Centrage du texte sur toute la surface du bouton
                    Dim vertAlignment = StringAlignment.Center
                    Dim horizAlignment = StringAlignment.Center

                    ' Si c'est un PAD vide, décaler le texte vers le bas
                    If isPad AndAlso Not Me.HasSound Then
                        ' An empty pad puts the text at the bottom, under the image. The 5 px cut
                        ' below lifts it off the edge.
                        vertAlignment = StringAlignment.Far
                    End If

                    Dim sf = New StringFormat() With {
                        .Alignment = horizAlignment,
                        .LineAlignment = vertAlignment
                    }
                    Dim textRect = New Rectangle(2, 2, Me.Width - 4, Me.Height - 4)

                    ' Réduction de la zone de texte si le PAD est vide
                    If isPad AndAlso Not Me.HasSound Then
                        textRect.Height -= 5
                    End If

                    g.DrawString(Me.Text, Me.Font, textBrush, textRect, sf)
                    sf.Dispose()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Crée un chemin arrondi pour les bords
        ''' </summary>
        Private Function GetRoundedRectPath(rect As Rectangle, radius As Integer) As GraphicsPath
            Dim path As New GraphicsPath()
            ' Diameter is limited to the smaller side so the arcs never overflow small buttons.
            Dim diameter = Math.Min(radius * 2, Math.Min(rect.Width, rect.Height))

            ' Coin supérieur gauche
            path.AddArc(rect.X, rect.Y, diameter, diameter, 180, 90)
            ' Coin supérieur droit
            path.AddArc(rect.Right - diameter, rect.Y, diameter, diameter, 270, 90)
            ' Coin inférieur droit
            path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90)
            ' Coin inférieur gauche
            path.AddArc(rect.X, rect.Bottom - diameter, diameter, diameter, 90, 90)

            path.CloseFigure()
            Return path
        End Function

        ''' <summary>
        ''' Gère le survol pour feedback visuel
        ''' </summary>
        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            MyBase.OnMouseEnter(e)
            If Not _isPlaying Then
                ' Hover only recolours a button that isn't playing.
                BackColor = If(_hasSound, ColorExtensions.Merge(ABLETON_GREEN, ABLETON_DARK, 0.7), ABLETON_MID)
            End If
        End Sub

        ' Couleur de survol pour un bouton sans son
        Private ReadOnly Property ABLETON_MID As Color
            Get
                Return Color.FromArgb(66, 75, 85)
            End Get
        End Property

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            If Not _isPlaying Then
                ' Restores the constructor's default, discarding any BackColor set from outside.
                BackColor = ABLETON_DARK
            End If
        End Sub
    End Class
End Namespace
