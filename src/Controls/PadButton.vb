' Owner-drawn pad tile whose look depends on whether a sound is loaded and whether it is playing.
' The repeat, fade-out and shortcut setters store a new value and call Invalidate only when it
' changes, so the next OnPaint reflects it; TitleText and TimeText are plain auto-properties, so
' assigning them alone does not repaint. OnPaint draws in layers over the outline from
' GetRoundedRectPath: background, border, the empty-pad image, title, repeat and fade-out glyphs,
' time text, then the shortcut label.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Controls
Public Class PadButton
    Inherits ModernButton

    Public Property TitleText As String = "PAD"
    Public Property TimeText As String = "00:00"

    ''' <summary>
    ''' Backing fields are read directly by OnPaint; the defaults mean no glyphs and no shortcut
    ''' label.
    ''' </summary>
    Private _isRepeatEnabled As Boolean = False
    Private _isFadeOutEnabled As Boolean = False
    Private _keyboardShortcut As String = ""

    Public Property IsRepeatEnabled As Boolean
        Get
            Return _isRepeatEnabled
        End Get
        Set(value As Boolean)
            ' The equality check skips a repaint when the same value is assigned again.
            If _isRepeatEnabled <> value Then
                _isRepeatEnabled = value
                Invalidate()
            End If
        End Set
    End Property

    Public Property IsFadeOutEnabled As Boolean
        Get
            Return _isFadeOutEnabled
        End Get
        Set(value As Boolean)
            If _isFadeOutEnabled <> value Then
                _isFadeOutEnabled = value
                Invalidate()
            End If
        End Set
    End Property

    Public Property KeyboardShortcut As String
        Get
            Return _keyboardShortcut
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and an empty string as equal, so switching
            ' between them triggers no repaint; OnPaint treats both as no shortcut through
            ' IsNullOrEmpty.
            If _keyboardShortcut <> value Then
                _keyboardShortcut = value
                Invalidate()
            End If
        End Set
    End Property

    Protected Overrides Sub OnPaint(pe As PaintEventArgs)
        Dim g = pe.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' Shrinking the width and height by one keeps the right and bottom edges of the 1-pixel
        ' border inside the client area; a path along the full ClientRectangle would have those
        ' edges clipped.
        Dim rect = ClientRectangle
        rect.Width -= 1
        rect.Height -= 1

        ' Dessiner le bouton
        Using path As GraphicsPath = GetRoundedRectPath(rect, 8)
            ' Fond
            Dim bgColor = BackColor
            ' Playing takes precedence: a playing pad always gets the highlight color, an idle pad
            ' without a sound gets dark gray, and BackColor is used otherwise.
            If IsPlaying Then
                bgColor = ABLETON_GREEN
            ElseIf Not HasSound Then
                bgColor = Color.FromArgb(52, 52, 52)
            End If

            Using brush As New SolidBrush(bgColor)
                g.FillPath(brush, path)
            End Using

            ' Bordure
            Using pen As New Pen(If(Me.Focused, ABLETON_GREEN, Color.FromArgb(70, 75, 80)), 1)
                g.DrawPath(pen, path)
            End Using

            ' Affichage de l'image EmptyPad.png si pas de son
            If Not HasSound Then
                Try
                    ' The image path is resolved from the application start folder on every paint
                    ' of an empty pad; a missing file is skipped, and any load error is swallowed
                    ' by the Catch so the rest of the pad still renders.
                    Dim emptyPadPath As String = System.IO.Path.Combine(Application.StartupPath, "Resources", "EmptyPad.png")
                    If System.IO.File.Exists(emptyPadPath) Then
                        Using img = Drawing.Image.FromFile(emptyPadPath)
                            ' Définir une taille maximale pour l'image (par exemple, 1/3 du bouton)
                            Dim maxSize As Integer = Math.Min(Me.Width, Me.Height) \ 3
                            ' Worked example for a 90x60 pad: maxSize = 60 \ 3 = 20, xPos = 35,
                            ' yPos = 20 - 10 = 10. The image is drawn into a square, so its aspect
                            ' ratio is not preserved.
                            Dim xPos As Integer = (Me.Width - maxSize) \ 2
                            Dim yPos As Integer = (Me.Height - maxSize) \ 2 - 10 ' Léger décalage vers le haut

                            ' Dessiner l'image centrée et redimensionnée
                            g.DrawImage(img, xPos, yPos, maxSize, maxSize)
                        End Using
                    End If
                Catch
                    ' Ignorer les erreurs de chargement d'image
                End Try
            End If

            ' Black on the playing background, the theme text color otherwise; this one color
            ' feeds both the title brush and the glyph pen.
            Dim primaryColor = If(IsPlaying, Color.Black, ABLETON_TEXT)

            ' Titre
            Using textBrush As New SolidBrush(primaryColor)
                ' The title occupies the upper half minus 5-pixel margins, and ellipsis trimming
                ' cuts long names instead of letting them run into the time area.
                Dim titleRect As New Rectangle(5, 5, Width - 10, Height \ 2 - 5)
                Dim titleFormat As New StringFormat() With {
                    .Alignment = StringAlignment.Center,
                    .LineAlignment = StringAlignment.Center,
                    .Trimming = StringTrimming.EllipsisCharacter
                }

                Using titleFont As New Font("Segoe UI Semibold", 10, FontStyle.Regular)
                    g.DrawString(TitleText, titleFont, textBrush, titleRect, titleFormat)
                    titleFormat.Dispose()

                    ' Indicateurs et flèches
                    If HasSound Then
                        ' Glyphs are drawn only when a sound is loaded and at least one of the two
                        ' flags is set.
                        If _isRepeatEnabled OrElse _isFadeOutEnabled Then
                            Dim fadeRadius As Integer = 14 ' Rayon de la spirale
                            ' fadeY places both glyphs just below the vertical center; on a
                            ' 60-pixel-tall pad it is 36, so the 14-pixel glyphs span y 36 to 50.
                            Dim fadeY As Integer = Me.Height \ 2 + 6 ' Position Y

                            ' Améliorer la qualité d'affichage
                            g.SmoothingMode = SmoothingMode.AntiAlias

                            ' Stylo plus épais pour la meilleure visibilité
                            Using pen As New Pen(primaryColor, 1.5F)
                                ' Flèche de répétition (cercle avec flèche)
                                If _isRepeatEnabled Then
                                    Dim repeatX As Integer = 18 ' Position X
                                    ' The repeat glyph sits 18 pixels from the left in a 14x12
                                    ' box. GDI+ arc angles run clockwise from the positive x axis,
                                    ' so sweeping 270 degrees from 0 leaves the upper-right
                                    ' quarter open. The triangle is placed at the arc's starting
                                    ' point on the right edge.
                                    Dim repeatRect As New Rectangle(repeatX, fadeY, fadeRadius, fadeRadius - 2)

                                    ' Arc presque fermé pour simuler un cercle
                                    g.DrawArc(pen, repeatRect, 0, 270)

                                    ' Tête de flèche sur la partie ouverte du cercle
                                    Dim arrowPoints() As Point = {
                                        New Point(repeatX + fadeRadius - 2, fadeY + fadeRadius \ 2 - 4),
                                        New Point(repeatX + fadeRadius + 1, fadeY + fadeRadius \ 2 - 1),
                                        New Point(repeatX + fadeRadius - 2, fadeY + fadeRadius \ 2 + 1)
                                    }
                                    ' Filled with the title brush, so the arrowhead always matches
                                    ' the text color.
                                    g.FillPolygon(textBrush, arrowPoints)
                                End If

                                ' Flèche de fade-out (spirale descendante vers la droite)
                                If _isFadeOutEnabled Then
                                    ' This mirrors the repeat glyph from the right edge. On a
                                    ' 90-pixel-wide pad, fadeOutX = 90 - 14 - 18 = 58, and the
                                    ' glyph's rightmost point reaches x 72.
                                    Dim fadeOutX As Integer = Width - fadeRadius - 18 ' Position X 
                                    ' Dessiner une spirale descendante
                                    Dim s As Integer = 2 ' Décalage pour un meilleur rendu

                                    ' Utiliser une technique de spirale plus fluide
                                    ' Premier segment
                                    Dim point1 As New Point(fadeOutX, fadeY + s)
                                    ' Second segment
                                    Dim point2 As New Point(fadeOutX + fadeRadius - 4, fadeY + s)
                                    ' Troisième segment
                                    Dim point3 As New Point(fadeOutX + fadeRadius, fadeY + fadeRadius - s)
                                    ' Point final
                                    Dim point4 As New Point(fadeOutX + fadeRadius - 4, fadeY + fadeRadius + s)

                                    ' Dessiner la spirale avec une série de segments
                                    Dim points() As Point = {point1, point2, point3, point4}
                                    ' DrawLines draws an open polyline through the four points:
                                    ' right along the top, down to the tip at the right edge, then
                                    ' back left to just below the box.
                                    g.DrawLines(pen, points)
                                End If
                            End Using
                        End If
                    End If

                    ' Affichage du temps uniquement si un son est chargé
                    If HasSound Then
                        ' Affichage du temps
                        Dim timeYOffset As Integer = If(IsPlaying, -5, 0)
                        ' While playing, the time box moves up 5 pixels and the font doubles from
                        ' 12 to 24. For a 60-pixel height, the box spans y 27 to 50 while playing
                        ' and 32 to 55 otherwise.
                        Dim timeRect As New Rectangle(5, Height \ 2 + 2 + timeYOffset, Width - 10, Height \ 2 - 7)
                        Dim timeFormat As New StringFormat() With {
                            .Alignment = StringAlignment.Center,
                            .LineAlignment = StringAlignment.Center
                        }

                        Dim timeFontSize As Single = If(IsPlaying, 24, 12)
                        Using timeFont As New Font("Consolas", timeFontSize, FontStyle.Bold)
                            Using timeBrush As New SolidBrush(If(IsPlaying, Color.Black, ABLETON_GREEN))
                                g.DrawString(TimeText, timeFont, timeBrush, timeRect, timeFormat)
                            End Using
                        End Using
                        ' The StringFormat is disposed by hand because it is not wrapped in a
                        ' Using block.
                        timeFormat.Dispose()
                    End If
                End Using
            End Using

            ' Affichage du raccourci clavier
            If Not String.IsNullOrEmpty(_keyboardShortcut) Then
                ' While playing, the shortcut is drawn in black with a label prefix, centered
                ' along the bottom. Otherwise only the key text is drawn, in the top-right corner.
                ' Because the test also requires HasSound, a pad flagged as playing without a
                ' sound falls back to the corner style.
                If IsPlaying AndAlso HasSound Then
                    ' En mode lecture, afficher le raccourci en bas avec la couleur adaptée
                    Using shortcutFont As New Font("Segoe UI", 9, FontStyle.Bold)
                        Using shortcutBrush As New SolidBrush(Color.Black)
                            Dim shortcutText = $"Raccourci: {_keyboardShortcut}"
                            Dim s = g.MeasureString(shortcutText, shortcutFont)
                            ' The measured size centers the text; for example, a 120-pixel-wide
                            ' string on a 160-pixel pad starts at x 20.
                            Dim x = (Width - s.Width) / 2
                            Dim y = Height - s.Height - 5
                            g.DrawString(shortcutText, shortcutFont, shortcutBrush, x, y)
                        End Using
                    End Using
                Else
                    ' En dehors du mode lecture, afficher le raccourci en haut à droite
                    Using shortcutFont As New Font("Segoe UI", 9, FontStyle.Bold)
                        ' Alpha 120 out of 255 makes the corner label semi-transparent white, so
                        ' it stays subdued against any background.
                        Using brush As New SolidBrush(Color.FromArgb(120, 255, 255, 255))
                            Dim size = g.MeasureString(_keyboardShortcut, shortcutFont)
                            ' The label is right-aligned by its measured width with a 4-pixel
                            ' margin; y is fixed at 3, just inside the top border.
                            Dim x = Width - size.Width - 4
                            Dim y = 3
                            g.DrawString(_keyboardShortcut, shortcutFont, brush, x, y)
                        End Using
                    End Using
                End If
            End If
        End Using
    End Sub



    ''' <summary>
    ''' The outline is built from four quarter-circle arcs, clockwise from the top-left corner.
    ''' Consecutive arcs are joined by straight segments, and CloseFigure adds the final left edge.
    ''' The caller owns the returned path; OnPaint disposes it with Using.
    ''' </summary>
    Private Function GetRoundedRectPath(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        ' The diameter is capped by the shorter side so opposite corners never overlap: radius 8
        ' on a 100x12 rectangle gives d = 12 instead of 16.
        Dim d As Integer = Math.Min(radius * 2, Math.Min(rect.Width, rect.Height))

        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()

        Return path
    End Function
End Class
End Namespace
