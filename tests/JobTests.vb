Imports JingleMachine.Controls
Imports JingleMachine.Models
Imports JingleMachine.Services
Imports NAudio.Wave
Imports Newtonsoft.Json

''' <summary>One test for each job of the program, through the handlers that the window runs.</summary>
Public Class JobTests
    Inherits FormTest

    ''' <summary>
    ''' Both old layouts are set up here: a Default folder, and a loose file at the root of Sounds.
    ''' Starting the window must merge both into Sounds/Jingle Machine, delete Default and write the
    ''' preset file.
    ''' </summary>
    <Fact>
    Public Sub Job1_StartShowsThePanelAndMigratesOldSounds()
        Directory.CreateDirectory(Path.Combine(Root, "Sounds", "Default"))
        File.Copy(WriteWav("old.wav", 0.1), Path.Combine(Root, "Sounds", "Default", "old.wav"))
        File.Copy(WriteWav("loose.wav", 0.1), Path.Combine(Root, "Sounds", "loose.wav"))

        Dim form = StartForm()

        Dim grid = Field(Of TableLayoutPanel)(form, "buttonsPanel")
        Assert.Equal(50, grid.Controls.Count)
        ' Pads come in five banks of ten, one per modifier: none, Alt, Ctrl, Shift, Ctrl+Alt. For
        ' example, index 24 is bank 24 \ 10 = 2 (Ctrl) and key 24 Mod 10 + 1 = 5, giving "Ctrl+5".
        ' The tenth pad of a bank, such as index 9 or 49, takes key 0.
        Assert.Equal({"1", "0", "Alt+1", "Ctrl+5", "Shift+9", "Ctrl+Alt+0"},
                     {0, 9, 10, 24, 38, 49}.Select(Function(i) CType(Pads(form)(i).Button, PadButton).KeyboardShortcut))
        Assert.Equal(50, Field(Of List(Of MixerFader))(form, "mixerTrackBars").Count)
        Assert.Equal(50, Field(Of List(Of VUMeter))(form, "mixerVuMeters").Count)
        Assert.NotNull(Field(Of VUMeter)(form, "masterVuMeter"))
        Assert.Equal(6, Field(Of ComboBox)(form, "cmbLanguage").Items.Count)
        ' The clock is filled in as soon as the window shows, in hh:mm:ss, so the test does not
        ' wait for a timer tick.
        Assert.Matches("^\d\d:\d\d:\d\d$", Field(Of Label)(form, "clockLabel").Text)
        Dim moved = Path.Combine(Root, "Sounds", "Jingle Machine")
        Assert.True(File.Exists(Path.Combine(moved, "old.wav")) AndAlso File.Exists(Path.Combine(moved, "loose.wav")))
        Assert.False(Directory.Exists(Path.Combine(Root, "Sounds", "Default")))
        Assert.True(File.Exists(Path.Combine(Root, "Presets", "Jingle Machine.json")))
    End Sub

    <Fact>
    Public Sub Job2_ClickingAnEmptyPadAssignsTheChosenSound()
        Dim form = StartForm()
        Dim pad = Pads(form)(0)

        ' Data is not deleted by the FormTest constructor, which clears only Sounds, Presets and
        ' Input. The absolute path starts with "/", so Answering types it into the file dialog.
        Answering(Sub() pad.Button.PerformClick(), Path.Combine(Root, "Data", "tone.mp3"))

        Assert.True(File.Exists(Path.Combine(Root, "Sounds", "Jingle Machine", "tone.mp3")))
        Dim button = CType(pad.Button, PadButton)
        Assert.Equal("tone", button.TitleText)
        Assert.Equal("00:01", button.TimeText)
        ' The first mixer strip takes the pad's title, with the extension dropped just as on the
        ' button.
        Assert.Equal("tone", Field(Of List(Of Label))(form, "mixerTitleLabels")(0).Text)
        Assert.Contains("tone.mp3", PresetJson("Jingle Machine"))
    End Sub

    <Fact>
    Public Sub Job3_ClickPlaysAPadUntilTheClipEnds()
        Dim form = StartForm()
        Dim pad = Pads(form)(0)
        ' This calls the handler directly, with no file dialog. The .ogg goes through NVorbis in
        ' the stub reader.
        Assign(form, pad, Path.Combine(Root, "Data", "tone.ogg"))
        Dim meter = Field(Of List(Of VUMeter))(form, "mixerVuMeters")(0)
        Dim master = Field(Of VUMeter)(form, "masterVuMeter")
        Dim badges = Field(Of Dictionary(Of Integer, ActiveTrackBadge))(form, "activeBadges")
        Dim audio = Field(Of AudioService)(form, "audioPlayer")
        ' The key is the pad's 1-based number, so Pads(form)(0) is key 1. The badges dictionary
        ' uses the same numbering.
        Dim players = Field(Of Dictionary(Of Integer, IWavePlayer))(audio, "audioPlayers")
        Dim meterPeak, masterPeak As Single
        Dim offThread = False
        ' OrElse makes the flag stick once any repaint of the meter has come from a thread that
        ' does not own it.
        AddHandler meter.Invalidated, Sub() offThread = offThread OrElse meter.InvokeRequired

        pad.Button.PerformClick()

        Assert.True(pad.IsPlaying AndAlso pad.Button.IsPlaying)
        Assert.True(badges.ContainsKey(1))
        ' Played again while it plays, the pad starts over: the earlier fade ends only its own playback.
        audio.PlaySound(pad)
        ' 700 ms is long enough for a fade started by the first play to have ended its playback.
        ' The pad still playing after it shows the restart was not cut off.
        Pump(700)
        Assert.True(pad.IsPlaying)
        ' WaitFor calls the condition about every 10 ms for up to 5 s. Each call samples both
        ' meters, so the peaks seen during playback are kept.
        Assert.True(WaitFor(Function()
                                meterPeak = Math.Max(meterPeak, meter.Level)
                                masterPeak = Math.Max(masterPeak, master.Level)
                                Return Not pad.IsPlaying
                            End Function))
        Assert.True(meterPeak > 0.1 AndAlso masterPeak > 0.1)
        ' The playback thread hands the levels to the window's thread.
        Assert.False(offThread)
        Assert.False(pad.Button.IsPlaying)
        Assert.Empty(badges)
        ' The meter is reset to zero when the clip ends, not left at its last peak.
        Assert.Equal(0, meter.Level)
        ' Closing the window stops a pad that still plays.
        pad.Button.PerformClick()
        ' The player is taken before closing, so its state can still be read after the window has
        ' gone.
        Dim player = players(1)
        form.Close()
        ' A plain sleep is enough here. The stub player's thread sets Stopped itself, after its
        ' last read of about 50 ms, and needs no message loop.
        Threading.Thread.Sleep(200)
        Assert.Equal(PlaybackState.Stopped, player.PlaybackState)
    End Sub

    <Fact>
    Public Sub Job4_PadOptionsTurnOnRepeatAndFadeOut()
        Dim form = StartForm()
        Dim pad = Pads(form)(0)
        Assign(form, pad, WriteWav("intro.wav", 0.2))
        ' The button text is French because FormTest sets Français before each test. The dialog's
        ' checkboxes are ticked in whatever order they are found.
        Dim tickBoth = New Action(Of Form)(Sub(dialog)
                                               For Each box In AllControls(dialog).OfType(Of CheckBox)()
                                                   box.Checked = True
                                               Next
                                               AllControls(dialog).OfType(Of Button)().First(Function(b) b.Text = "VALIDER").PerformClick()
                                           End Sub)

        ' Item 1 of the pad menu is the options entry, the second of the three items checked in
        ' Job10.
        Answering(Sub() pad.Button.ContextMenuStrip.Items(1).PerformClick(), tickBoth)

        Assert.True(pad.IsRepeatEnabled AndAlso pad.IsFadeOutEnabled)
        Dim button = CType(pad.Button, PadButton)
        Assert.True(button.IsRepeatEnabled AndAlso button.IsFadeOutEnabled)
        Dim saved = JsonConvert.DeserializeObject(Of PanelData)(PresetJson("Jingle Machine")).Boutons(0)
        Assert.True(saved.IsRepeatEnabled AndAlso saved.IsFadeOutEnabled)
    End Sub

    <Fact>
    Public Sub Job5_RemovingASoundDeletesItsFileAndEmptiesThePad()
        Dim form = StartForm()
        Dim pad = Pads(form)(0)
        Assign(form, pad, WriteWav("intro.wav", 0.2))
        Dim fader = Field(Of List(Of MixerFader))(form, "mixerTrackBars")(0)
        ' Both faders are moved away from 0 so the test can tell which volume the removal resets
        ' and which it keeps.
        fader.Value = -12
        MasterFader(form).Value = -40

        ' Item 2 is the remove entry, and "Yes" answers its confirmation box.
        Answering(Sub() pad.Button.ContextMenuStrip.Items(2).PerformClick(), "Yes")

        ' Intro.wav was the only file in the preset folder, so the folder itself must be gone, not
        ' just emptied.
        Assert.False(Directory.Exists(Path.Combine(Root, "Sounds", "Jingle Machine")))
        Assert.False(pad.HasSound OrElse pad.Button.HasSound)
        ' An empty pad shows its 1-based number.
        Assert.Equal("PAD 1", CType(pad.Button, PadButton).TitleText)
        Assert.Equal(0, fader.Value)
        Assert.DoesNotContain("intro.wav", PresetJson("Jingle Machine"))
        Assign(form, pad, WriteWav("next.wav", 0.2))
        ' The pad's own volume went back to 0 dB and the master kept -40, so 0 + (-40) = -40.
        Assert.Equal(-40, pad.EffectiveVolume)
    End Sub

    <Fact>
    Public Sub Job6_FadersSetThePlayingVolumeInDecibels()
        Dim form = StartForm()
        Dim pad = Pads(form)(0)
        Assign(form, pad, WriteWav("long.wav", 3))
        pad.Button.PerformClick()
        Dim reader = Field(Of Dictionary(Of Integer, NAudio.Wave.AudioFileReader))(Field(Of Object)(form, "audioPlayer"), "audioReaders")(1)
        Dim fader = Field(Of List(Of MixerFader))(form, "mixerTrackBars")(0)
        Dim tips = Field(Of ToolTip)(form, "faderToolTip")

        ' The volume is 10^(dB/20): -6 dB gives 10^-0.3 ≈ 0.501.
        fader.Value = -6
        Assert.Equal(0.501, reader.Volume, 3)
        Assert.Equal("-6 dB", tips.GetToolTip(fader))
        ' The pad and master decibels add up: -6 + (-10) = -16 dB, and 10^-0.8 ≈ 0.158.
        MasterFader(form).Value = -10
        Assert.Equal(-16, pad.EffectiveVolume)
        Assert.Equal(0.158, reader.Volume, 3)
        ' At -60 dB the sum is clamped to -60, which is treated as silence: the volume is exactly
        ' 0, not 10^-3, and the tooltip says MUTE.
        MasterFader(form).Value = -60
        Assert.Equal(0, reader.Volume)
        Assert.Equal("Master: MUTE", tips.GetToolTip(MasterFader(form)))

        ' The values were saved with no save click, so fader changes write the current preset file
        ' themselves.
        Dim saved = JsonConvert.DeserializeObject(Of PanelData)(PresetJson("Jingle Machine"))
        Assert.Equal(-6, saved.Boutons(0).VolumeDb)
        Assert.Equal(-60, saved.MasterVolumeDb)
    End Sub

    <Fact>
    Public Sub Job7_SaveCopiesTheSoundsAndMakesThePresetCurrent()
        Dim form = StartForm()
        Assign(form, Pads(form)(0), WriteWav("intro.wav", 0.2))

        ' The handler is invoked with a null sender. The first answer fills in the save dialog and
        ' the second closes the confirmation message.
        Answering(Sub() CallPrivate(form, "BtnSave_Click", Nothing, EventArgs.Empty),
                  Path.Combine(Root, "Presets", "Live.json"), "OK")

        Assert.True(File.Exists(Path.Combine(Root, "Sounds", "Live", "intro.wav")))
        Dim saved = JsonConvert.DeserializeObject(Of PanelData)(PresetJson("Live"))
        ' The stored path is relative to the startup folder, and the folder name comes from the
        ' preset file name.
        Assert.Equal(Path.Combine("Sounds", "Live", "intro.wav"), saved.Boutons(0).CheminRelatif)
        Assert.Contains("[Live]", form.Text)
        Assert.Contains("LIVE", Field(Of Label)(form, "lblMixer").Text)
    End Sub

    <Fact>
    Public Sub Job8_LoadRestoresAPresetAndTouchesNoOtherFile()
        Dim form = StartForm()
        Assign(form, Pads(form)(0), WriteWav("a.wav", 0.2))
        Directory.CreateDirectory(Path.Combine(Root, "Sounds", "Live"))
        File.Copy(WriteWav("b.wav", 0.2), Path.Combine(Root, "Sounds", "Live", "b.wav"))
        ' Index is 1-based, so Index 2 lands on panel(1). Later, -12 on the pad plus -6 on the
        ' master gives the -18 checked below.
        Dim live As New PanelData With {.Titre = "Live", .Dossier = "Live", .MasterVolumeDb = -6, .Boutons = New List(Of ButtonData) From {
            New ButtonData With {.Index = 2, .Nom = "b.wav", .CheminRelatif = Path.Combine("Sounds", "Live", "b.wav"), .VolumeDb = -12, .IsRepeatEnabled = True}}}
        File.WriteAllText(Path.Combine(Root, "Presets", "Live.json"), JsonConvert.SerializeObject(live))
        MasterFader(form).Value = -6
        ' Every preset file is captured byte for byte, including Live.json and the autosaved
        ' Jingle Machine.json, so the loop below catches any rewrite caused by loading.
        Dim before = Directory.GetFiles(Path.Combine(Root, "Presets")).ToDictionary(Function(f) f, Function(f) File.ReadAllBytes(f))

        Answering(Sub() CallPrivate(form, "BtnLoad_Click", Nothing, EventArgs.Empty),
                  Path.Combine(Root, "Presets", "Live.json"), "OK")

        For Each kept In before
            Assert.Equal(kept.Value, File.ReadAllBytes(kept.Key))
        Next
        Dim panel = Pads(form)
        ' The pad that held a.wav is emptied, because loading replaces the whole panel rather than
        ' merging into it.
        Assert.False(panel(0).HasSound)
        Assert.Equal("b", CType(panel(1).Button, PadButton).TitleText)
        Assert.True(panel(1).IsRepeatEnabled AndAlso CType(panel(1).Button, PadButton).IsRepeatEnabled)
        Assert.Equal(-12, Field(Of List(Of MixerFader))(form, "mixerTrackBars")(1).Value)
        Assert.Equal(-6, MasterFader(form).Value)
        Assert.Equal(-18, panel(1).EffectiveVolume)
        Assert.Contains("[Live]", form.Text)
    End Sub

    <Fact>
    Public Sub Job9_ChangesAreAutosavedAndRestoredAtTheNextStart()
        Dim first = StartForm()
        Assign(first, Pads(first)(0), WriteWav("intro.wav", 0.2))
        MasterFader(first).Value = -10
        ' The option is set on the model, not through the dialog, so autosaving must follow model
        ' changes too.
        Pads(first)(0).IsFadeOutEnabled = True
        ' The indicator shows that the change was written without any save click.
        Assert.Equal("💾", Field(Of Label)(first, "lblSaveIndicator").Text)
        first.Close()

        ' The second window has nothing to start from but the files the first one left.
        Dim second = StartForm()

        Dim pad = Pads(second)(0)
        Assert.Equal("intro", CType(pad.Button, PadButton).TitleText)
        Assert.True(pad.IsFadeOutEnabled AndAlso CType(pad.Button, PadButton).IsFadeOutEnabled)
        Assert.Equal("intro", Field(Of List(Of Label))(second, "mixerTitleLabels")(0).Text)
        Assert.Equal(-10, MasterFader(second).Value)
        Assert.Contains("[Jingle Machine]", second.Text)
    End Sub

    <Fact>
    Public Sub Job10_TheChosenLanguageIsKeptAndAppliedAtTheNextStart()
        Dim first = StartForm()
        ' The new language applies to the open window at once, before any restart.
        Field(Of ComboBox)(first, "cmbLanguage").SelectedItem = "Deutsch"
        Assert.Equal("LADEN", Field(Of Panel)(first, "topPanel").Controls.Find("btnLoad", True).Single().Text)
        first.Close()
        ' The shared instance is put back to French, so the second window can only get Deutsch
        ' from settings.ini.
        Services.LocalizationService.Instance.CurrentLanguage = "Français"

        Dim second = StartForm()

        Assert.Contains("Language=Deutsch", File.ReadAllText(Path.Combine(Root, "settings.ini")))
        ' The last pad, index 49, gets translated menu texts too.
        Assert.Equal({"SOUND ÄNDERN", "OPTIONEN", "SOUND ENTFERNEN"},
                     Pads(second)(49).Button.ContextMenuStrip.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
        Assert.Equal("SPEICHERN", Field(Of Panel)(second, "topPanel").Controls.Find("btnSave", True).Single().Text)
    End Sub
End Class
