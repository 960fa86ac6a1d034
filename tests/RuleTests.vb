Imports System.ComponentModel
Imports JingleMachine.Controls
Imports JingleMachine.Models
Imports JingleMachine.Services
Imports NAudio.Wave
Imports Newtonsoft.Json

''' <summary>The rules, branches and error paths that the jobs rest on.</summary>
Public Class RuleTests
    Inherits FormTest

    ''' <summary>Gives the same sample over and over, for a set number of samples.</summary>
    Private Class ConstantSamples
        Implements ISampleProvider
        ''' <summary>
        ''' Once this counts down to zero, Read returns 0, which ends the stream.
        ''' </summary>
        Public Remaining As Integer
        Public ReadOnly Property WaveFormat As WaveFormat = NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(44100, 2) Implements ISampleProvider.WaveFormat
        Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            Dim given = Math.Min(count, Remaining)
            For i = 0 To given - 1
                ' The parity of i picks the channel when offset is even: the left sample is -0.8
                ' and the right is 0.3, so the left peak in absolute value is 0.8.
                buffer(offset + i) = If(i Mod 2 = 0, -0.8F, 0.3F)
            Next
            Remaining -= given
            Return given
        End Function
    End Class

    <Fact>
    Public Sub MeterReportsThePeakOfEachWindowOf2048SamplesWhateverTheReadSizes()
        ' Reads of 1000 samples and windows of 2048 samples (not frames) do not line up. Of 5000
        ' samples, windows close at 2048 and 4096. The last 904 samples never fill a third window,
        ' so there are exactly two reports.
        Dim meter As New MeteringSampleProvider(New ConstantSamples With {.Remaining = 5000})
        Dim peaks As New List(Of Single)
        AddHandler meter.StreamVolume, Sub(s, e) peaks.Add(e.MaxSampleValues(0))
        Dim buffer(999) As Single

        ' The loop reads until the provider runs dry, which takes five full reads.
        Do While meter.Read(buffer, 0, 1000) > 0
        Loop

        Assert.Equal({0.8F, 0.8F}, peaks)
        Assert.Equal(0.8F, meter.CurrentLevel)
    End Sub

    <Fact>
    Public Sub RepeatRestartsAtTheEndButAStopFadesOutAndEndsIt()
        Dim audio As New AudioService()
        ' The pad is numbered 1, so its reader is under key 1 in audioReaders.
        Dim pad As New JingleButtonViewModel(1) With {.SoundPath = WriteWav("loop.wav", 0.3), .IsRepeatEnabled = True}
        Dim loops = 0
        AddHandler audio.SoundLooped, Sub(n) loops += 1

        audio.PlaySound(pad)
        ' Two loops of a 0.3 s clip show that it restarts more than once, not just at the first
        ' end.
        Assert.True(WaitFor(Function() loops >= 2))
        Assert.True(pad.IsPlaying)
        Dim reader = Field(Of Dictionary(Of Integer, AudioFileReader))(audio, "audioReaders")(1)
        ' Stopping a repeating pad fades it rather than cutting it. After 150 ms it still plays,
        ' but its volume is below 0.8.
        audio.StopSound(1)
        Pump(150)
        Assert.True(pad.IsPlaying AndAlso reader.Volume < 0.8)
        Dim loopsAtStop = loops
        Assert.True(WaitFor(Function() Not pad.IsPlaying, 2))
        Pump(500)
        ' The loop count has not moved since the stop, so the fade also ends the repeat.
        Assert.Equal(loopsAtStop, loops)
        Assert.False(pad.IsPlaying)
    End Sub

    <Fact>
    Public Sub FadeOutLowersTheLevelOnlyInTheLastTwoSeconds()
        Dim audio As New AudioService()
        Dim pad As New JingleButtonViewModel(1) With {.SoundPath = WriteWav("long.wav", 3), .IsFadeOutEnabled = True}
        audio.PlaySound(pad)
        Dim reader = Field(Of Dictionary(Of Integer, AudioFileReader))(audio, "audioReaders")(1)

        Pump(500)
        ' At 0.5 s into a 3 s clip there are 2.5 s left, outside the last two seconds, so the
        ' volume is untouched.
        Assert.Equal(1.0F, reader.Volume)
        ' Past 1.8 s about 1.1 s remain, inside the fade window, so the volume has dropped but is
        ' not yet zero.
        Assert.True(WaitFor(Function() reader.CurrentTime.TotalSeconds > 1.8))
        Pump(100)
        Assert.InRange(reader.Volume, 0.01F, 0.65F)
        ' The clip is stopped and waited out, so no playback is left running into the next test.
        audio.StopSound(1)
        WaitFor(Function() Not pad.IsPlaying)
    End Sub

    <Fact>
    Public Sub EffectiveVolumeStaysBetweenMinus60And0()
        Dim pad As New JingleButtonViewModel(1) With {.VolumeDb = 5}
        ' 5 dB is clamped to the 0 dB top.
        Assert.Equal(0, pad.EffectiveVolume)
        pad.VolumeDb = -20
        ' -20 + (-50) = -70, clamped to the -60 floor.
        pad.MasterVolumeDb = -50
        Assert.Equal(-60, pad.EffectiveVolume)
    End Sub

    <Fact>
    Public Sub CopySoundToPresetGivesAClashingNameATimeSuffix()
        Dim presets As New PresetManager()
        Dim source = WriteWav("intro.wav", 0.1)

        ' The first copy keeps its name and goes into the folder of the current preset.
        Assert.Equal(Path.Combine("Sounds", "Jingle Machine", "intro.wav"), presets.CopySoundToPreset(source))
        Dim second = presets.CopySoundToPreset(source)

        ' The second copy clashes with the first, so it gets a suffix of eight digits, an
        ' underscore and six digits before the extension.
        Assert.Matches("^intro_\d{8}_\d{6}\.wav$", Path.GetFileName(second))
        Assert.True(File.Exists(Path.Combine(Root, second)))
        ' A missing source throws instead of returning a path.
        Assert.Throws(Of FileNotFoundException)(Function() presets.CopySoundToPreset(Path.Combine(Root, "Input", "gone.wav")))
    End Sub

    <Fact>
    Public Sub LoadFromFileSkipsMissingSoundsAndEntriesPastThePads()
        Dim panel As New PanelViewModel()
        For n = 1 To 50
            panel.Boutons.Add(New JingleButtonViewModel(n))
        Next
        Directory.CreateDirectory(Path.Combine(Root, "Sounds", "Live"))
        File.Copy(WriteWav("b.wav", 0.1), Path.Combine(Root, "Sounds", "Live", "b.wav"))
        ' Index 1 names a file that does not exist, and Index 51 is past the 50 pads. The test
        ' expects the entry with Index 0, third in the list and with no CheminRelatif, to be found
        ' from Dossier and Nom and placed on Boutons(2).
        Dim data As New PanelData With {.Dossier = "Live", .Boutons = New List(Of ButtonData) From {
            New ButtonData With {.Index = 1, .Nom = "gone.wav", .CheminRelatif = Path.Combine("Sounds", "Live", "gone.wav"), .VolumeDb = -5},
            New ButtonData With {.Index = 51, .Nom = "b.wav", .VolumeDb = -7},
            New ButtonData With {.Index = 0, .Nom = "b.wav", .VolumeDb = -9}}}
        Dim json = Path.Combine(Root, "Input", "live.json")
        File.WriteAllText(json, JsonConvert.SerializeObject(data))

        Assert.True(panel.LoadFromFile(json))

        Assert.False(panel.Boutons(0).HasSound)
        ' The skipped entry's -5 dB is not applied either, so the pad stays at its 0 default.
        Assert.Equal(0, panel.Boutons(0).VolumeDb)
        Assert.Equal(Path.Combine(Root, "Sounds", "Live", "b.wav"), panel.Boutons(2).SoundPath)
        Assert.Equal(-9, panel.Boutons(2).VolumeDb)
        Assert.Equal(1, panel.CountAssignedButtons())
        ' Unreadable JSON and a literal null both return False and leave the pads already loaded
        ' as they were.
        File.WriteAllText(json, "not json")
        Assert.False(panel.LoadFromFile(json))
        Assert.True(panel.Boutons(2).HasSound)
        File.WriteAllText(json, "null")
        Assert.False(panel.LoadFromFile(json))
        Assert.True(panel.Boutons(2).HasSound)
    End Sub

    <Fact>
    Public Sub MigrateOldSoundsMergesDefaultIntoAnExistingFolder()
        Dim sounds = Path.Combine(Root, "Sounds")
        Directory.CreateDirectory(Path.Combine(sounds, "Default"))
        Directory.CreateDirectory(Path.Combine(sounds, "Jingle Machine"))
        File.WriteAllText(Path.Combine(sounds, "Default", "new.wav"), "old folder")
        File.WriteAllText(Path.Combine(sounds, "Default", "same.wav"), "old folder")
        File.WriteAllText(Path.Combine(sounds, "Jingle Machine", "same.wav"), "kept")
        File.WriteAllText(Path.Combine(sounds, "notes.txt"), "not audio")

        ' Call is needed to invoke a method on a New expression as a statement.
        Call New PresetManager().MigrateOldSounds()

        Assert.False(Directory.Exists(Path.Combine(sounds, "Default")))
        Assert.True(File.Exists(Path.Combine(sounds, "Jingle Machine", "new.wav")))
        ' A file already present in the target folder is kept. The Default copy of it is dropped,
        ' and its folder is still removed.
        Assert.Equal("kept", File.ReadAllText(Path.Combine(sounds, "Jingle Machine", "same.wav")))
        ' Only sound files at the root of Sounds are moved, so the text file stays.
        Assert.True(File.Exists(Path.Combine(sounds, "notes.txt")))
    End Sub

    <Fact>
    Public Sub ShortcutKeysPlayAndStopThePadsOfEachBank()
        Dim form = StartForm()
        ' The clip is 5 s long, so no pad ends on its own during the test.
        Dim sound = WriteWav("hit.wav", 5)
        For Each index In {2, 12, 22, 32, 42}
            Assign(form, Pads(form)(index), sound)
        Next
        Dim press = Function(keyData As Keys) CBool(CallPrivate(form, "ProcessCmdKey", New Message(), keyData))

        ' Index 2, 12, 22, 32 and 42 is the third pad of each bank, so D3 with each bank's
        ' modifier starts one of them.
        Assert.True(press(Keys.D3))
        Assert.True(press(Keys.D3 Or Keys.Alt))
        Assert.True(press(Keys.D3 Or Keys.Control))
        Assert.True(press(Keys.D3 Or Keys.Shift))
        Assert.True(press(Keys.D3 Or Keys.Control Or Keys.Alt))
        Assert.All({2, 12, 22, 32, 42}, Sub(i) Assert.True(Pads(form)(i).IsPlaying))
        ' Ctrl+Shift is no bank, and D4 maps to pad 3, which has no sound. Both return False, so
        ' the key is not handled.
        Assert.False(press(Keys.D3 Or Keys.Control Or Keys.Shift))
        Assert.False(press(Keys.D4))

        ' The same shortcut again stops only its own pad, with a fade, hence the wait of up to 3
        ' s. The other banks keep playing.
        Assert.True(press(Keys.D3 Or Keys.Alt))
        Assert.True(WaitFor(Function() Not Pads(form)(12).IsPlaying, 3))
        Assert.True(Pads(form)(2).IsPlaying)
        Field(Of AudioService)(form, "audioPlayer").StopAll()
        WaitFor(Function() Pads(form).All(Function(p) Not p.IsPlaying))
    End Sub

    <Fact>
    Public Sub PadMenuOffersOptionsAndRemoveOnlyForAPadWithASound()
        Dim form = StartForm()
        Dim menu = Pads(form)(0).Button.ContextMenuStrip
        ' The menu is never shown, so its Opening handler is invoked directly to refresh which
        ' items are enabled.
        Dim open = Sub() CallPrivate(menu, "OnOpening", New CancelEventArgs())

        open()
        ' On an empty pad only the first item, the one that assigns a sound, is enabled.
        Assert.Equal({True, False, False}, menu.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Enabled))
        Assign(form, Pads(form)(0), WriteWav("intro.wav", 0.1))
        open()
        Assert.Equal({True, True, True}, menu.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Enabled))
    End Sub

    <Fact>
    Public Sub DroppingAFileThatIsNotAudioWarnsAndChangesNothing()
        Dim form = StartForm()
        Dim pad = Pads(form)(0)
        Dim notes = Path.Combine(Root, "Input", "notes.txt")
        File.WriteAllText(notes, "text")
        Dim drop As New DragEventArgs(New DataObject(DataFormats.FileDrop, {notes}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)
        ' English is chosen so the warning text can be compared with a fixed sentence.
        Field(Of ComboBox)(form, "cmbLanguage").SelectedItem = "English"
        Dim warning As String = Nothing
        ' Mono's message box keeps the text it draws in its msgbox_text field.
        Dim readAndClose = New Action(Of Form)(Sub(box)
                                                   warning = Field(Of String)(box, "msgbox_text")
                                                   AllControls(box).OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                                               End Sub)

        ' The drop handler is called with the pad's button as sender, as the window would call it.
        Answering(Sub() CallPrivate(form, "JingleButton_DragDrop", pad.Button, drop), readAndClose)

        Assert.Equal("Format not supported. Use MP3, WAV or OGG.", warning)
        Assert.False(pad.HasSound)
        ' GetFiles throws when the folder is missing, so this also checks that the startup folder
        ' for the current preset exists.
        Assert.Empty(Directory.GetFiles(Path.Combine(Root, "Sounds", "Jingle Machine")))
    End Sub

    <Fact>
    Public Sub TranslateFallsBackToFrenchThenToTheKey()
        Dim texts = LocalizationService.Instance
        texts.CurrentLanguage = "Klingon"
        ' An unknown language falls back to the French text.
        Assert.Equal("SAUVEGARDER", texts.Translate("BTN_SAVE"))
        ' A key with no text in any language comes back unchanged.
        Assert.Equal("NO_SUCH_KEY", texts.Translate("NO_SUCH_KEY"))
    End Sub

    <Fact>
    Public Sub IdleTextFollowsTheLanguageAfterASoundHasPlayed()
        Dim form = StartForm()
        Dim pad = Pads(form)(0)
        Assign(form, pad, WriteWav("short.wav", 0.2))
        pad.Button.PerformClick()
        ' The idle label is shown again only after a sound has played and ended. That is the path
        ' where its text must still follow a later language change.
        Assert.True(WaitFor(Function() Not pad.IsPlaying))

        Field(Of ComboBox)(form, "cmbLanguage").SelectedItem = "English"

        Dim idle = Field(Of FlowLayoutPanel)(form, "activeBadgesPanel").Controls.Find("lblNoSound", False).Single()
        Assert.StartsWith("NO SOUND PLAYING", idle.Text)
    End Sub
End Class
