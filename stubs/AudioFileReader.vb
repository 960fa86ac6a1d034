' Stand-in for NAudio's AudioFileReader, whose package does not restore for net48 here. It
' decodes .wav through NAudio.Core's WaveFileReader, .mp3 through NLayer and .ogg through NVorbis,
' and gives 32-bit float samples scaled by Volume.
Imports NLayer
Imports NVorbis

Namespace NAudio.Wave
    Public Class AudioFileReader
        Inherits WaveStream

        Private ReadOnly format As WaveFormat
        Private ReadOnly decoder As IDisposable
        Private ReadOnly readSamples As Func(Of Single(), Integer, Integer, Integer)
        Private ReadOnly seekFrame As Action(Of Long)
        Private ReadOnly totalFrames As Long
        Private samples As Single() = New Single(-1) {}
        Private framePosition As Long

        ''' <summary>Linear gain applied to every sample read: 1 leaves them unchanged.</summary>
        Public Property Volume As Single = 1.0F

        Public Sub New(fileName As String)
            Select Case IO.Path.GetExtension(fileName).ToLowerInvariant()
                Case ".wav"
                    Dim wav As New WaveFileReader(fileName)
                    Dim provider = wav.ToSampleProvider()
                    decoder = wav
                    format = WaveFormat.CreateIeeeFloatWaveFormat(wav.WaveFormat.SampleRate, wav.WaveFormat.Channels)
                    totalFrames = wav.SampleCount
                    readSamples = AddressOf provider.Read
                    seekFrame = Sub(frame) wav.Position = frame * wav.WaveFormat.BlockAlign
                Case ".mp3"
                    Dim mp3 As New MpegFile(fileName)
                    decoder = mp3
                    format = WaveFormat.CreateIeeeFloatWaveFormat(mp3.SampleRate, mp3.Channels)
                    totalFrames = mp3.Length \ format.BlockAlign
                    readSamples = AddressOf mp3.ReadSamples
                    seekFrame = Sub(frame) mp3.Position = frame * format.BlockAlign
                Case ".ogg"
                    Dim ogg As New VorbisReader(fileName)
                    decoder = ogg
                    format = WaveFormat.CreateIeeeFloatWaveFormat(ogg.SampleRate, ogg.Channels)
                    totalFrames = ogg.TotalSamples
                    readSamples = AddressOf ogg.ReadSamples
                    seekFrame = Sub(frame) ogg.SamplePosition = frame
                ' Any extension other than .wav, .mp3 or .ogg throws here, whereas NAudio's
                ' AudioFileReader opens .aiff with AiffFileReader and hands other files to
                ' MediaFoundationReader.
                Case Else
                    Throw New InvalidOperationException($"Unsupported audio file: {fileName}")
            End Select
        End Sub

        Public Overrides ReadOnly Property WaveFormat As WaveFormat
            Get
                Return format
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return totalFrames * format.BlockAlign
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return framePosition * format.BlockAlign
            End Get
            Set(value As Long)
                framePosition = Math.Max(0, Math.Min(totalFrames, value \ format.BlockAlign))
                seekFrame(framePosition)
            End Set
        End Property

        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Dim wanted = count \ format.BlockAlign * format.Channels
            If samples.Length < wanted Then samples = New Single(wanted - 1) {}
            Dim got = readSamples(samples, 0, wanted)
            For i = 0 To got - 1
                samples(i) *= Volume
            Next
            System.Buffer.BlockCopy(samples, 0, buffer, offset, got * 4)
            framePosition += got \ format.Channels
            Return got * 4
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then decoder.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
