' Stand-in for NAudio's WaveOutEvent (NAudio.WinMM, which calls winmm.dll): there is no sound
' device here. Play pulls the provider on a background thread at the real-time pace of its
' WaveFormat and drops the bytes; PlaybackStopped is raised once per playback, through the
' SynchronizationContext of the thread that created the player.
Imports System.Threading

Namespace NAudio.Wave
    Public Class WaveOutEvent
        Implements IWavePlayer

        Private ReadOnly context As SynchronizationContext = SynchronizationContext.Current
        Private ReadOnly gate As New Object()
        Private provider As IWaveProvider
        Private playThread As Thread
        Private stopRequested As Boolean
        Private pausing As Boolean
        Private state As PlaybackState = PlaybackState.Stopped

        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped

        Public Property Volume As Single = 1.0F Implements IWavePlayer.Volume

        Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState
            Get
                Return state
            End Get
        End Property

        Public ReadOnly Property OutputWaveFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat
            Get
                Return provider?.WaveFormat
            End Get
        End Property

        Public Sub Init(waveProvider As IWaveProvider) Implements IWavePlayer.Init
            provider = waveProvider
        End Sub

        Public Sub Play() Implements IWavePlayer.Play
            SyncLock gate
                If playThread IsNot Nothing Then Return
                stopRequested = False
                state = PlaybackState.Playing
                playThread = New Thread(AddressOf PlayLoop) With {.IsBackground = True}
                playThread.Start()
            End SyncLock
        End Sub

        ''' <summary>Ends the playback; its thread raises PlaybackStopped once it has stopped reading.</summary>
        Public Sub [Stop]() Implements IWavePlayer.Stop
            stopRequested = True
        End Sub

        ''' <summary>Ends the pulling thread without raising PlaybackStopped.</summary>
        Public Sub Pause() Implements IWavePlayer.Pause
            pausing = True
            stopRequested = True
        End Sub

        Private Sub PlayLoop()
            Dim format = provider.WaveFormat
            ' About 50 ms of audio per read, in whole frames.
            Dim chunk = Math.Max(1, format.AverageBytesPerSecond \ 20 \ format.BlockAlign) * format.BlockAlign
            Dim buffer(chunk - 1) As Byte
            Dim clock = Diagnostics.Stopwatch.StartNew()
            Dim played As Long = 0
            Dim failure As Exception = Nothing
            Try
                Do Until stopRequested
                    Dim got = provider.Read(buffer, 0, chunk)
                    If got = 0 Then Exit Do
                    played += got
                    Dim ahead = played * 1000 \ format.AverageBytesPerSecond - clock.ElapsedMilliseconds
                    If ahead > 0 Then Thread.Sleep(CInt(ahead))
                Loop
            Catch ex As Exception
                failure = ex
            End Try

            Dim paused As Boolean
            SyncLock gate
                playThread = Nothing
                paused = pausing
                pausing = False
                state = If(paused, PlaybackState.Paused, PlaybackState.Stopped)
            End SyncLock
            If paused Then Return
            Dim args As New StoppedEventArgs(failure)
            If context Is Nothing Then
                RaiseEvent PlaybackStopped(Me, args)
            Else
                context.Post(Sub() RaiseEvent PlaybackStopped(Me, args), Nothing)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub
    End Class
End Namespace
