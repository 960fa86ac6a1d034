' Vertical LED-style level meter. Callers push a level through Level, which clamps it to 0..1,
' raises the held peak when the level exceeds it, and repaints. A one-second timer, restarted on
' every new peak, clears the peak once no higher level has arrived within that time. OnPaint
' stacks LedCount segments from the bottom, using the active, warning and danger colors for the
' lower 70%, the next 20% and the rest. Unlit segments get dim tints from Merge, and the peak
' segment is drawn white.
Namespace Controls
Public Class VUMeter
    Inherits Control

    Private _level As Single = 0.0F
    Private _peakLevel As Single = 0.0F
    Private peakHoldTimer As Timer
    Public Property LedCount As Integer = 12
    Public Property LedHeight As Integer = 16

    Public Property Level As Single
        Get
            Return _level
        End Get
        Set(value As Single)
            ' Clamping example: 1.3 becomes 1 and -0.2 becomes 0.
            _level = Math.Max(0.0F, Math.Min(1.0F, value))

            ' The peak only rises here; it falls only when the timer fires or Reset runs.
            If _level > _peakLevel Then
                _peakLevel = _level
                ResetPeakTimer()
            End If

            Invalidate()
        End Set
    End Property

    Public Sub New()
        DoubleBuffered = True
        Size = New Size(8, 200)

        peakHoldTimer = New Timer() With {
            .Interval = 1000
        }
        ' The tick clears the peak and stops the timer, so it fires at most once per restart.
        AddHandler peakHoldTimer.Tick, Sub()
                                           _peakLevel = 0.0F
                                           Invalidate()
                                           peakHoldTimer.Stop()
                                       End Sub
    End Sub


    ''' <summary>
    ''' Stop followed by Start restarts the full one-second countdown from the latest peak.
    ''' </summary>
    Private Sub ResetPeakTimer()
        peakHoldTimer.Stop()
        peakHoldTimer.Start()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.Clear(Color.FromArgb(20, 20, 25))

        Dim borderWidth As Integer = 1
        ' Worked example: 200 pixels of height and 12 LEDs give (200 - 2 - 11) / 12 ≈ 15.58 pixels
        ' per segment.
        Dim segmentHeight As Double = (Height - borderWidth * 2 - (LedCount - 1)) / LedCount
        Dim activeColor As Color = Color.FromArgb(0, 220, 84)
        Dim warningColor As Color = Color.FromArgb(255, 220, 0)
        Dim dangerColor As Color = Color.FromArgb(255, 50, 50)
        Dim inactiveColor As Color = Color.FromArgb(40, 45, 50)

        For i = 0 To LedCount - 1
            ' LED i lights when the level reaches (i + 1) / LedCount. With 12 LEDs the bottom one
            ' needs about 0.083, so a level of 0 lights none.
            Dim levelThreshold = (i + 1) / CSng(LedCount)
            Dim isActive = _level >= levelThreshold
            ' The peak marks the single segment whose band [threshold, threshold + 1/LedCount)
            ' contains it. A peak of exactly 1.0 marks the top LED, and a peak of 0 marks none.
            Dim isPeak = _peakLevel >= levelThreshold AndAlso _peakLevel < levelThreshold + (1.0F / LedCount)

            Dim ledColor As Color
            ' With 12 LEDs, CInt(8.4) = 8 and CInt(10.8) = 11, so LEDs 0–7 use the active color,
            ' 8–10 the warning color, and 11 the danger color.
            If i < CInt(LedCount * 0.7) Then
                ledColor = If(isActive, activeColor, inactiveColor)
            ElseIf i < CInt(LedCount * 0.9) Then
                ledColor = If(isActive, warningColor, ColorExtensions.Merge(inactiveColor, warningColor, 0.2))
            Else
                ledColor = If(isActive, dangerColor, ColorExtensions.Merge(inactiveColor, dangerColor, 0.2))
            End If

            If isPeak Then ledColor = Color.White

            ' Index 0 is placed at the bottom, and each step up adds one segment plus a 1-pixel
            ' gap.
            Dim y As Integer = CInt(Height - borderWidth - (i + 1) * (segmentHeight + 1))
            Dim ledRect = New Rectangle(borderWidth, y, Width - borderWidth * 2, CInt(segmentHeight))

            Using brush As New SolidBrush(ledColor)
                g.FillRectangle(brush, ledRect)
            End Using
        Next
    End Sub

    Public Sub Reset()
        _level = 0.0F
        _peakLevel = 0.0F
        peakHoldTimer.Stop()
        Invalidate()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            peakHoldTimer?.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class

Friend Module ColorExtensions
    ''' <summary>
    ''' Merge interpolates each channel linearly: ratio 0 returns color1 and ratio 1 returns color2.
    ''' Alpha is dropped, so the result is opaque.
    ''' </summary>
    Public Function Merge(color1 As Color, color2 As Color, ratio As Double) As Color
        Dim r = CInt(color1.R * (1 - ratio) + color2.R * ratio)
        Dim g = CInt(color1.G * (1 - ratio) + color2.G * ratio)
        Dim b = CInt(color1.B * (1 - ratio) + color2.B * ratio)
        Return Color.FromArgb(r, g, b)
    End Function
End Module
End Namespace
