' Plays one sound per numbered jingle button through NAudio, with fade-outs and level metering.
' PlaySound builds a chain of an AudioFileReader, then a MeteringSampleProvider, then a
' WaveOutEvent, and registers the player, reader, meter and view model under the button number in
' dictionaries that the other methods share. StopSound marks the button as stopping and fades the
' reader's volume before stopping the player. The player's PlaybackStopped handler then either
' restarts the sound for repeat or removes the button's entries through CleanupPlayer. Per-button
' Windows Forms timers apply the end-of-file fade and publish a master level averaged over all
' meters.
Imports NAudio.Wave
Imports System.Windows.Forms

Namespace Services
''' <summary>
''' Passes samples through unchanged while tracking the peak absolute value. After every 2048 values
''' read, counted across reads and across all channels in the buffer, it raises StreamVolume with
''' that peak and resets both the peak and the count.
''' </summary>
Public Class MeteringSampleProvider
    Implements ISampleProvider

    Private source As ISampleProvider
    ''' <summary>
    ''' Peak absolute sample since the last notification. CurrentLevel exposes this running value,
    ''' so it drops to 0 right after each event.
    ''' </summary>
    Private maxSample As Single = 0
    Private sampleCount As Integer = 0
    Private Const SAMPLES_PER_NOTIFICATION As Integer = 2048

    Public Event StreamVolume As EventHandler(Of StreamVolumeEventArgs)
    Public ReadOnly Property CurrentLevel As Single
        Get
            Return maxSample
        End Get
    End Property

    Public Sub New(ByVal source As ISampleProvider)
        Me.source = source
    End Sub

    Public Function Read(ByVal buffer() As Single, ByVal offset As Integer, ByVal count As Integer) As Integer Implements ISampleProvider.Read
        Dim samplesRead As Integer = source.Read(buffer, offset, count)

        For i As Integer = 0 To samplesRead - 1
            Dim sample As Single = Math.Abs(buffer(offset + i))
            maxSample = Math.Max(maxSample, sample)

            sampleCount += 1

            ' Example: a read of 1500 values followed by a read of 1000 raises one event at the
            ' 548th value of the second read. The remaining 452 values start the next window.
            If sampleCount >= SAMPLES_PER_NOTIFICATION Then
                Dim args As New StreamVolumeEventArgs()
                args.MaxSampleValues = New Single() {maxSample}
                RaiseEvent StreamVolume(Me, args)

                maxSample = 0
                sampleCount = 0
            End If
        Next

        ' Returns the source's own count, so the player sees the same end of stream as the source.
        Return samplesRead
    End Function

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return source.WaveFormat
        End Get
    End Property
End Class

Public Class StreamVolumeEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Holds a single element, the peak of the window that just ended.
    ''' </summary>
    Public Property MaxSampleValues() As Single()
End Class

Public Class AudioService
    Implements IDisposable

    ''' <summary>
    ''' Every dictionary is keyed by button number. PlaySound fills players, readers, meters and
    ''' view models once Play succeeds, and StartLevelMonitoring fills levelTimers. CleanupPlayer
    ''' removes the button from all five.
    ''' </summary>
    Private ReadOnly audioPlayers As New Dictionary(Of Integer, IWavePlayer)()
    Private ReadOnly audioReaders As New Dictionary(Of Integer, AudioFileReader)()
    Private ReadOnly meteringSampleProviders As New Dictionary(Of Integer, MeteringSampleProvider)()
    Private ReadOnly levelTimers As New Dictionary(Of Integer, System.Windows.Forms.Timer)()
    Private ReadOnly activeViewModels As New Dictionary(Of Integer, JingleMachine.Models.JingleButtonViewModel)()
    ''' <summary>
    ''' StopSound sets the entry to True, and the PlaybackStopped handler reads and removes it. This
    ''' keeps a deliberate stop from being treated as the end of the file and repeated.
    ''' </summary>
    Private ReadOnly stoppingFlags As New Dictionary(Of Integer, Boolean)()

    Public Event SoundLooped(buttonNumber As Integer)
    ''' <summary>
    ''' Carries the per-button peak from the meter, and 0 whenever that button stops or its level
    ''' timer is removed.
    ''' </summary>
    Public Event LevelChanged(buttonNumber As Integer, level As Single)
    Public Event MasterLevelChanged(level As Single)

    ''' <summary>
    ''' Setting this reapplies each active button's current EffectiveVolume to its reader through
    ''' UpdateVolume.
    ''' </summary>
    Private _masterVolume As Integer = 0
    Public Property MasterVolume As Integer
        Get
            Return _masterVolume
        End Get
        Set(value As Integer)
            _masterVolume = value
            For Each kvp In activeViewModels
                UpdateVolume(kvp.Key, kvp.Value.EffectiveVolume)
            Next
        End Set
    End Property

    Public Sub PlaySound(jingleButton As JingleMachine.Models.JingleButtonViewModel)
        Try
            ' An empty or missing path returns without touching the button's current playback or
            ' IsPlaying.
            If String.IsNullOrEmpty(jingleButton.SoundPath) OrElse Not IO.File.Exists(jingleButton.SoundPath) Then
                Return
            End If

            ' Any earlier playback on this button starts its fade here. That fade keeps running on
            ' its own player and reader while the new ones are created.
            StopSound(jingleButton.Number)

            ' The reader's Volume is a linear gain, so the button's dB setting is converted first.
            Dim reader = New AudioFileReader(jingleButton.SoundPath) With {
                .Volume = ConvertDbToLinear(jingleButton.EffectiveVolume)
            }
            Dim meteringProvider = New MeteringSampleProvider(reader.ToSampleProvider())
            Dim buttonNum = jingleButton.Number

            AddHandler meteringProvider.StreamVolume, Sub(sender, args)
                                                          ' A null array makes the comparison Nothing, which
                                                          ' If treats as false, so no event is raised.
                                                          If args.MaxSampleValues?.Length > 0 Then
                                                              RaiseEvent LevelChanged(buttonNum, args.MaxSampleValues(0))
                                                          End If
                                                      End Sub

            Dim player As IWavePlayer = New WaveOutEvent()
            ' Runs whenever this player stops, whether at the end of the file, after StopSound, or
            ' on a playback error.
            AddHandler player.PlaybackStopped, Sub(s, e)
                                                   Dim wasStopping = False
                                                   If stoppingFlags.ContainsKey(buttonNum) Then
                                                       wasStopping = stoppingFlags(buttonNum)
                                                       stoppingFlags.Remove(buttonNum)
                                                   End If

                                                   ' A newer playback has taken this button over: only
                                                   ' this playback's player and reader go.
                                                   If audioPlayers.ContainsKey(buttonNum) AndAlso audioPlayers(buttonNum) IsNot player Then
                                                       player.Dispose()
                                                       reader.Dispose()
                                                       Return
                                                   End If

                                                   ' Repeats only when StopSound did not cause the
                                                   ' stop, repeat is enabled, and playback ended
                                                   ' without an exception.
                                                   If Not wasStopping AndAlso jingleButton.IsRepeatEnabled AndAlso e.Exception Is Nothing Then
                                                       Try
                                                           If audioReaders.ContainsKey(buttonNum) Then
                                                               audioReaders(buttonNum).Position = 0
                                                               ' Restores the full gain, because the end-of-file
                                                               ' fade in the level timer has lowered it toward 0.
                                                               audioReaders(buttonNum).Volume = ConvertDbToLinear(jingleButton.EffectiveVolume)
                                                               If audioPlayers.ContainsKey(buttonNum) Then
                                                                   jingleButton.ElapsedTime = TimeSpan.Zero
                                                                   RaiseEvent SoundLooped(buttonNum)
                                                                   ' The same player and reader are reused, so the
                                                                   ' level timer and the dictionary entries stay in
                                                                   ' place.
                                                                   audioPlayers(buttonNum).Play()
                                                                   Return
                                                               End If
                                                           End If
                                                       Catch ex As Exception
                                                           Console.WriteLine($"Erreur repeat: {ex.Message}")
                                                       End Try
                                                   End If

                                                   ' Reached on a deliberate stop, on an error, when
                                                   ' repeat is off, or when the repeat attempt fails.
                                                   jingleButton.IsPlaying = False
                                                   RaiseEvent LevelChanged(buttonNum, 0)

                                                   CleanupPlayer(jingleButton.Number)

                                               End Sub

            ' The dictionaries are filled only after Play succeeds. If Init or Play throws,
            ' nothing is registered and the player and reader are disposed.
            Try
                player.Init(meteringProvider)
                player.Play()
            Catch
                player.Dispose()
                reader.Dispose()
                Throw
            End Try

            audioPlayers(jingleButton.Number) = player
            audioReaders(jingleButton.Number) = reader
            meteringSampleProviders(jingleButton.Number) = meteringProvider
            activeViewModels(jingleButton.Number) = jingleButton
            jingleButton.IsPlaying = True

            ' Monitoring starts only after registration, because its timer reads the view model
            ' and reader from the dictionaries.
            StartLevelMonitoring(jingleButton.Number)
        Catch ex As Exception
            Console.WriteLine($"Erreur playback: {ex.Message}")
            jingleButton.IsPlaying = False
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing for a button with no player. The fade runs only when both the reader and the
    ''' view model are registered; otherwise the player stops at once.
    ''' </summary>
    Public Sub StopSound(buttonNumber As Integer)
        If audioPlayers.ContainsKey(buttonNumber) Then
            Try
                stoppingFlags(buttonNumber) = True

                If audioReaders.ContainsKey(buttonNumber) AndAlso activeViewModels.ContainsKey(buttonNumber) Then
                    Dim reader = audioReaders(buttonNumber)
                    Dim player = audioPlayers(buttonNumber)
                    Dim originalVolume = reader.Volume
                    ' 25 steps at a 20 ms interval give roughly half a second of fade.
                    Dim steps As Integer = 25
                    Dim currentStep As Integer = 0

                    Dim fadeOutTimer As New System.Windows.Forms.Timer With {.Interval = 20}
                    AddHandler fadeOutTimer.Tick, Sub(s, e)
                                                      currentStep += 1
                                                      Dim fadeProgress As Single = CSng(currentStep) / steps

                                                      ' The fade ends early if the reader was already
                                                      ' removed by cleanup. It stops the player it faded,
                                                      ' even if the button has started a newer one.
                                                      If currentStep >= steps OrElse Not audioReaders.ContainsKey(buttonNumber) Then
                                                          fadeOutTimer.Stop()
                                                          fadeOutTimer.Dispose()
                                                          ' Stopping raises PlaybackStopped, whose handler
                                                          ' finds the stopping flag and cleans up instead of
                                                          ' repeating.
                                                          player.Stop()
                                                      Else
                                                          ' Uses a quadratic curve. At step 5 the factor is (1
                                                          ' - 0.2)^2 = 0.64 of the original volume; at step 20
                                                          ' it is 0.04.
                                                          Dim fadeFactor As Single = CSng(Math.Pow(1 - fadeProgress, 2))
                                                          reader.Volume = originalVolume * fadeFactor
                                                      End If
                                                  End Sub

                    fadeOutTimer.Start()
                Else
                    audioPlayers(buttonNumber).Stop()
                End If
            Catch ex As Exception
                Console.WriteLine($"Erreur stop: {ex.Message}")
            End Try
        End If
    End Sub

    Public Sub StopAll()
        ' Iterates over a copy of the entries, so the dictionary may change while the stops are
        ' issued.
        For Each player In audioPlayers.ToList()
            StopSound(player.Key)
        Next
    End Sub

    ''' <summary>
    ''' Buttons without a reader are ignored. A running end-of-file fade or stop fade overwrites
    ''' this value on its next tick.
    ''' </summary>
    Public Sub UpdateVolume(buttonNumber As Integer, effectiveVolumeDb As Integer)
        If audioReaders.ContainsKey(buttonNumber) Then
            audioReaders(buttonNumber).Volume = ConvertDbToLinear(effectiveVolumeDb)
        End If
    End Sub

    Private Sub RefreshAllVolumes()
    End Sub

    ''' <summary>
    ''' Example: 0 dB gives 1.0 and -6 dB gives 10^(-0.3) ≈ 0.501. Anything at or below -60 dB
    ''' becomes 0, and positive values give gains above 1.
    ''' </summary>
    Private Function ConvertDbToLinear(db As Integer) As Single
        If db <= -60 Then Return 0.0F
        Return CSng(Math.Pow(10, db / 20.0))
    End Function

    ''' <summary>
    ''' The level timer stops first, so no tick reads entries while they are being removed. The
    ''' master level is forced to 0 when the last meter goes.
    ''' </summary>
    Private Sub CleanupPlayer(buttonNumber As Integer)
        StopLevelMonitoring(buttonNumber)

        If meteringSampleProviders.ContainsKey(buttonNumber) Then
            meteringSampleProviders.Remove(buttonNumber)
            If meteringSampleProviders.Count = 0 Then RaiseEvent MasterLevelChanged(0)
        End If

        If audioPlayers.ContainsKey(buttonNumber) Then
            audioPlayers(buttonNumber).Dispose()
            audioPlayers.Remove(buttonNumber)
        End If

        If audioReaders.ContainsKey(buttonNumber) Then
            audioReaders(buttonNumber).Dispose()
            audioReaders.Remove(buttonNumber)
        End If

        If activeViewModels.ContainsKey(buttonNumber) Then
            activeViewModels.Remove(buttonNumber)
        End If
    End Sub

    Private Sub StartLevelMonitoring(buttonNumber As Integer)
        ' Replaces any timer already running for this button.
        StopLevelMonitoring(buttonNumber)

        Dim timer = New System.Windows.Forms.Timer() With {
            .Interval = 50
        }
        AddHandler timer.Tick, Sub(s, e)
                                   Try
                                       If activeViewModels.ContainsKey(buttonNumber) AndAlso audioReaders.ContainsKey(buttonNumber) Then
                                           Dim viewModel = activeViewModels(buttonNumber)
                                           Dim reader = audioReaders(buttonNumber)

                                           ' Applies a linear fade over the last 2 seconds. With
                                           ' 1.0 s left, fadeProgress is 0.5 and the volume is
                                           ' half the linear gain of EffectiveVolume. Outside that
                                           ' window this tick leaves the volume alone.
                                           If viewModel.IsFadeOutEnabled Then
                                               Dim remainingTime = reader.TotalTime - reader.CurrentTime
                                               Dim fadeOutDuration As Double = 2.0

                                               If remainingTime.TotalSeconds < fadeOutDuration AndAlso remainingTime.TotalSeconds > 0 Then
                                                   Dim fadeProgress As Double = remainingTime.TotalSeconds / fadeOutDuration
                                                   reader.Volume = ConvertDbToLinear(viewModel.EffectiveVolume) * CSng(fadeProgress)
                                               End If
                                           End If
                                       End If

                                       Dim totalLevel As Single = 0
                                       Dim activeMeters As Integer = 0

                                       ' Each button's timer averages all meters, so with several
                                       ' buttons playing, every timer raises MasterLevelChanged on
                                       ' every tick. Example: levels of 0.4 and 0.8 give 0.6.
                                       For Each meterKvp In meteringSampleProviders
                                           If meterKvp.Value IsNot Nothing Then
                                               Dim level = meterKvp.Value.CurrentLevel
                                               totalLevel += Math.Abs(level)
                                               activeMeters += 1
                                           End If
                                       Next

                                       If activeMeters > 0 Then
                                           RaiseEvent MasterLevelChanged(totalLevel / activeMeters)
                                       Else
                                           RaiseEvent MasterLevelChanged(0)
                                           ' With no meters left, this timer stops itself. Its
                                           ' entry stays in levelTimers until StopLevelMonitoring
                                           ' runs.
                                           timer.Stop()
                                       End If

                                   Catch ex As Exception
                                   End Try
                               End Sub

        timer.Start()

        levelTimers(buttonNumber) = timer
    End Sub

    ''' <summary>
    ''' LevelChanged with 0 is raised only when a timer was registered, which clears that button's
    ''' meter.
    ''' </summary>
    Private Sub StopLevelMonitoring(buttonNumber As Integer)
        If levelTimers.ContainsKey(buttonNumber) Then
            levelTimers(buttonNumber).Stop()
            levelTimers(buttonNumber).Dispose()
            levelTimers.Remove(buttonNumber)
            RaiseEvent LevelChanged(buttonNumber, 0)
        End If
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' StopAll only starts fades, so every player and reader is disposed here too. After the
        ' clears below, each fade timer finds no reader and ends on its next tick.
        StopAll()
        For Each player In audioPlayers.Values
            player.Dispose()
        Next
        For Each reader In audioReaders.Values
            reader.Dispose()
        Next
        For Each timer In levelTimers.Values
            timer.Stop()
            timer.Dispose()
        Next
        levelTimers.Clear()
        meteringSampleProviders.Clear()
        audioPlayers.Clear()
        audioReaders.Clear()
    End Sub
End Class
End Namespace
