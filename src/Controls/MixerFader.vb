' Implements a vertical fader whose integer Value is clamped to Minimum..Maximum (-60 to 12 by
' default) and raises ValueChanged only when it actually changes. OnPaint maps Value to a handle
' position over the height left after the 24-pixel handle, and DrawTicks places scale marks by the
' same mapping. Dragging, the wheel and a double-click all go through the Value setter, so
' clamping and repaint happen in one place.
Imports System.Drawing.Drawing2D

Namespace Controls
    ''' <summary>
    ''' Contrôle Fader vertical style Console de Mixage (Behringer/DAW)
    ''' </summary>
    Public Class MixerFader
        Inherits Control

#Region "Palette Chromatique 'Ableton Dark'"
        Private Shared ReadOnly RAIL_COLOR As Color = Color.FromArgb(25, 28, 30)      ' Rail sombre
        Private Shared ReadOnly RAIL_BORDER As Color = Color.FromArgb(10, 12, 14)     ' Bordure du rail

        Private Shared ReadOnly HANDLE_TOP As Color = Color.FromArgb(100, 180, 220)     ' Haut de la poignée
        Private Shared ReadOnly HANDLE_BOTTOM As Color = Color.FromArgb(50, 140, 180)   ' Base de la poignée
        Private Shared ReadOnly HANDLE_BORDER As Color = Color.FromArgb(70, 160, 200)   ' Bordure poignée
        Private Shared ReadOnly HANDLE_HIGHLIGHT As Color = Color.FromArgb(150, 200, 230) ' Lueur stries

        Private Shared ReadOnly TICK_COLOR As Color = Color.FromArgb(60, 65, 70)        ' Couleur des graduations
        ''' <summary>
        ''' Only the 0 mark uses this colour, drawn 2 pixels thick and 6 long instead of 1 and 4.
        ''' </summary>
        Private Shared ReadOnly ZERO_DB_COLOR As Color = Color.FromArgb(0, 220, 84)     ' Couleur du 0db (Vert Ableton)
#End Region

#Region "Variables"
        Private _value As Integer = 0
        Private _minimum As Integer = -60
        Private _maximum As Integer = 12
        Private _isDragging As Boolean = False
        ''' <summary>
        ''' Drag anchors: the press Y and the value at that moment, so each move computes the value
        ''' from the total offset instead of adding up per-move changes.
        ''' </summary>
        Private _dragStartY As Integer = 0
        Private _dragStartValue As Integer = 0

        ' Événement standard pour la valeur
        Public Event ValueChanged As EventHandler
#End Region

#Region "Propriétés Publiques"
        Public Property Value As Integer
            Get
                Return _value
            End Get
            Set(value As Integer)
                ' Out-of-range input is clamped, not rejected: with the default range, 20 becomes
                ' 12 and -100 becomes -60.
                Dim clamped = Math.Max(_minimum, Math.Min(_maximum, value))
                ' Assigning the current value does nothing, so ValueChanged never fires for a
                ' no-op.
                If _value <> clamped Then
                    _value = clamped
                    Invalidate()
                    RaiseEvent ValueChanged(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        Public Property Minimum As Integer
            Get
                Return _minimum
            End Get
            Set(value As Integer)
                _minimum = value
                ' Goes through Value so that a value pushed up by the new minimum repaints and
                ' raises ValueChanged.
                If _value < _minimum Then Me.Value = _minimum
                Invalidate()
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return _maximum
            End Get
            Set(value As Integer)
                _maximum = value
                If _value > _maximum Then Me.Value = _maximum
                Invalidate()
            End Set
        End Property
#End Region

#Region "Constructeur"
        Public Sub New()
            ' Activation du Double Buffering natif
            SetStyle(ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.UserPaint Or
                     ControlStyles.DoubleBuffer, True)

            Width = 35
            Height = 160
        End Sub
#End Region

#Region "Dessin (OnPaint)"
        Protected Overrides Sub OnPaint(pe As PaintEventArgs)
            Dim g = pe.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.PixelOffsetMode = PixelOffsetMode.HighQuality

            ' Dimensions intérieures
            Dim railWidth = 10
            ' Integer division centres the 10-pixel rail; on the default 35-pixel width it starts
            ' at x 12.
            Dim railX = (Width - railWidth) \ 2
            Dim handleHeight = 24
            ' The handle's top edge travels from 0 to usableHeight, so the whole handle stays
            ' inside the control.
            Dim usableHeight = Height - handleHeight

            ' 1. Dessin du Rail
            Dim railRect = New Rectangle(railX, handleHeight \ 2, railWidth, Height - handleHeight)
            Using railBrush = New SolidBrush(RAIL_COLOR)
                g.FillRectangle(railBrush, railRect)
            End Using
            Using railPen = New Pen(RAIL_BORDER, 1)
                g.DrawRectangle(railPen, railRect)
            End Using

            ' 2. Graduations (Ticks)
            DrawTicks(g, railX, railWidth, handleHeight, usableHeight)

            ' 3. Calcul Position Poignée
            Dim range = _maximum - _minimum
            Dim percent = CSng(_value - _minimum) / CSng(range)
            ' Top of the handle for the current value. With defaults, value 0 gives percent 60/72
            ' ≈ 0.833 and handleY CInt(136 × 0.167) = 23; Minimum puts it at the bottom, 136.
            Dim handleY = CInt(usableHeight * (1 - percent))

            ' 4. Dessin du Curseur
            Dim handleRect = New Rectangle(2, handleY, Width - 4, handleHeight)

            Using handleGrad = New LinearGradientBrush(handleRect, HANDLE_TOP, HANDLE_BOTTOM, LinearGradientMode.Vertical)
                Dim path = GetRoundedRect(handleRect, 3)
                g.FillPath(handleGrad, path)

                Using handlePen = New Pen(HANDLE_BORDER, 1)
                    g.DrawPath(handlePen, path)
                End Using
                path.Dispose()

                Dim gripRect = New Rectangle(handleRect.X + 2, handleRect.Y + 2, handleRect.Width - 4, handleRect.Height \ 3)
                Using gripGrad = New LinearGradientBrush(gripRect, Color.FromArgb(100, HANDLE_HIGHLIGHT), Color.FromArgb(0, HANDLE_HIGHLIGHT), LinearGradientMode.Vertical)
                    Dim gripPath = GetRoundedRect(gripRect, 2)
                    g.FillPath(gripGrad, gripPath)
                    gripPath.Dispose()
                End Using

                Using linePen = New Pen(Color.FromArgb(80, 255, 255, 255), 1)
                    Dim centerY = handleRect.Y + handleRect.Height \ 2
                    ' Five grip lines, 3 pixels apart, from 6 above to 6 below the handle centre,
                    ' each inset 8 pixels from the sides.
                    For i As Integer = -2 To 2
                        g.DrawLine(linePen, handleRect.X + 8, centerY + (i * 3), handleRect.Right - 8, centerY + (i * 3))
                    Next
                End Using

                ' 5. Affichage de la Valeur
                Dim valText As String = If(_value <= -60, "MUTE", $"{_value}")
                ' The label, MUTE at -60 or below and otherwise the bare number, is measured so it
                ' can be centred on the handle with a 1-pixel offset shadow beneath it.
                Using valueFont = New Font("Segoe UI", 8, FontStyle.Bold)
                    Using textBrush = New SolidBrush(Color.White)
                        Dim textSize = g.MeasureString(valText, valueFont)
                        Dim tx = handleRect.X + ((handleRect.Width - textSize.Width) / 2.0F)
                        Dim ty = handleRect.Y + ((handleRect.Height - textSize.Height) / 2.0F)

                        Using shadowBrush = New SolidBrush(Color.FromArgb(100, 0, 0, 0))
                            g.DrawString(valText, valueFont, shadowBrush, tx + 1, ty + 1)
                        End Using
                        g.DrawString(valText, valueFont, textBrush, tx, ty)
                    End Using
                End Using
            End Using

            ' Called after the custom drawing, so handlers of the Paint event draw over the fader.
            MyBase.OnPaint(pe)
        End Sub

        Private Sub DrawTicks(g As Graphics, railX As Integer, railWidth As Integer, handleHeight As Integer, usableHeight As Integer)
            Using tickPen = New Pen(TICK_COLOR, 1)
                Using ZeroPen = New Pen(ZERO_DB_COLOR, 2)
                    Dim values = {-60, -40, -20, -10, -6, 0, 6, 12}
                    For Each v In values
                        ' Marks outside the current range are skipped, so narrowing Minimum or
                        ' Maximum removes them.
                        If v >= _minimum AndAlso v <= _maximum Then
                            Dim range = _maximum - _minimum
                            Dim percent = CSng(v - _minimum) / CSng(range)
                            ' Same mapping as handleY plus half the handle height, so a mark sits
                            ' level with the handle centre at that value: with defaults, 0 lands
                            ' at 23 + 12 = 35.
                            Dim y = CInt(usableHeight * (1 - percent)) + (handleHeight \ 2)
                            Dim currentPen = If(v = 0, ZeroPen, tickPen)
                            Dim tickLen = If(v = 0, 6, 4)

                            g.DrawLine(currentPen, railX - tickLen, y, railX, y)
                            g.DrawLine(currentPen, railX + railWidth, y, railX + railWidth + tickLen, y)
                        End If
                    Next
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Builds four corner arcs clockwise from the top-left, moving one reused arc rectangle
        ''' between corners; the caller owns and disposes the path. Radius 3 gives 6-pixel arcs.
        ''' </summary>
        Private Function GetRoundedRect(rect As Rectangle, radius As Integer) As GraphicsPath
            Dim path = New GraphicsPath()
            Dim diameter = radius * 2
            Dim arcRect = New Rectangle(rect.Location, New Size(diameter, diameter))
            path.AddArc(arcRect, 180, 90)
            arcRect.X = rect.Right - diameter
            path.AddArc(arcRect, 270, 90)
            arcRect.Y = rect.Bottom - diameter
            path.AddArc(arcRect, 0, 90)
            arcRect.X = rect.Left
            path.AddArc(arcRect, 90, 90)
            path.CloseFigure()
            Return path
        End Function
#End Region

#Region "Interaction (Action-Based Update)"
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                _isDragging = True
                _dragStartY = e.Y
                _dragStartValue = _value
                ' Capturing the mouse keeps move and up events coming even when the pointer leaves
                ' the control mid-drag.
                Capture = True
                Cursor = Cursors.SizeNS
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            If _isDragging Then
                ' 24 repeats the handle height from OnPaint; both must change together or dragging
                ' stops tracking the handle.
                Dim usableHeight = Height - 24
                Dim deltaY = _dragStartY - e.Y
                Dim range = _maximum - _minimum
                ' Moving up raises the value. With defaults, dragging 17 pixels up gives 17/136 ×
                ' 72 = 9, so a fader pressed at -20 reads -11.
                Dim valueChange = CInt((CSng(deltaY) / CSng(usableHeight)) * range)
                Me.Value = _dragStartValue + valueChange
            End If
            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            If _isDragging Then
                _isDragging = False
                Capture = False
                Cursor = Cursors.Default
            End If
            MyBase.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            ' Only the sign of Delta is used, so each wheel event moves exactly one step, clamped
            ' by Value.
            Dim change = If(e.Delta > 0, 1, -1)
            Me.Value += change
            MyBase.OnMouseWheel(e)
        End Sub

        Protected Overrides Sub OnDoubleClick(e As EventArgs)
            ' Jumps to 0, the level with the green mark; if 0 lies outside the range, the setter
            ' clamps it.
            Me.Value = 0
            MyBase.OnDoubleClick(e)
        End Sub
#End Region

    End Class
End Namespace
