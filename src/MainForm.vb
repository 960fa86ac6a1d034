' Builds and runs the main window of a 50-pad jingle player. It has a top bar with save, load,
' language choice, active-track badges and a clock, a 10-by-5 pad grid, and a mixer with one fader
' and VU meter per pad plus a master strip. Each pad is backed by a JingleButtonViewModel in
' panelModel.Boutons at index Number - 1, and the mixer controls sit in parallel lists that share
' that index. Clicks, file drops and keyboard shortcuts lead to AssignSoundToButton or PlaySound,
' which call the audio and file services and then refresh the pad, mixer titles and badge strip.
' Changes to persisted view-model properties trigger AutoSave, which writes the panel as JSON
' under the current preset name unless _isLoading is set during a load.
Imports JingleMachine.Models
Imports JingleMachine.Services
Imports JingleMachine.Controls
Imports JingleMachine.Forms

Public Class MainForm

    ''' <summary>
    ''' Fixed pad count: CreateJingleButtons, CreateMixerTable and RearrangeMixer all loop over it,
    ''' and the 10-column by 5-row grid and the five keyboard banks of ten together hold exactly 50
    ''' pads.
    ''' </summary>
    Private Const BUTTON_COUNT As Integer = 50
    Private Const BUTTON_SIZE As Integer = 100
    Private Const BUTTON_MARGIN As Integer = 5
    Private mixerTrackHeight As Integer = 180

    ''' <summary>
    ''' File name of the default preset's panel: AutoLoad reads it at startup, and AutoSave writes
    ''' to it when the current preset is named "Jingle Machine".
    ''' </summary>
    Private Const AUTOSAVE_FILE As String = "Jingle Machine.json"
    ''' <summary>
    ''' Set while a panel is loaded from JSON, so the property changes raised by the load do not
    ''' make AutoSave write the panel back part-way through; every load path must clear it again.
    ''' </summary>
    Private _isLoading As Boolean = False
    ''' <summary>
    ''' Serializes the body of AutoSave, so two saves never write the JSON file at the same time.
    ''' </summary>
    Private saveLock As New Object()

    ''' <summary>
    ''' Holds the 50 pad view-models and the master volume; it is what SaveToFile writes and
    ''' LoadFromFile fills.
    ''' </summary>
    Private panelModel As PanelViewModel
    Private soundFileService As FileService
    Private audioPlayer As AudioService

    ''' <summary>
    ''' Badges in the top strip, keyed by 1-based pad number; UpdateLCDDisplay adds one when a pad
    ''' starts playing and removes and disposes it when the pad stops.
    ''' </summary>
    Private activeBadges As New Dictionary(Of Integer, ActiveTrackBadge)
    Private vuMeters As New List(Of VUMeter)
    ''' <summary>
    ''' The mixer lists are parallel: entry i in each belongs to pad i + 1. CreateMixerTable clears
    ''' and refills them together, and RearrangeMixer and AudioService_LevelChanged index them by
    ''' that shared position.
    ''' </summary>
    Private mixerTrackBars As New List(Of MixerFader)
    Private mixerVuMeters As New List(Of VUMeter)
    Private mixerTitleLabels As New List(Of Label)
    Private mixerNumLabelsTop As New List(Of Label)
    Private mixerNumLabelsBottom As New List(Of Label)

    ''' <summary>
    ''' One tooltip shared by every fader; SetToolTip keeps separate text per control, so each fader
    ''' shows its own dB value.
    ''' </summary>
    Private faderToolTip As New ToolTip
    ''' <summary>
    ''' Countdown timers keyed by pad number; StartPadTimer replaces any existing entry and
    ''' StopPadTimer stops, disposes and removes it, so at most one timer runs per pad.
    ''' </summary>
    Private padTimers As New Dictionary(Of Integer, Timer)
    Private padDurations As New Dictionary(Of Integer, TimeSpan)
    ''' <summary>
    ''' Supplies the current preset name and moves sounds between preset folders; FileService is
    ''' built with it, and AutoSave chooses the JSON file name from CurrentPresetName.
    ''' </summary>
    Private presets As PresetManager


    Private localizer As LocalizationService

    ' Ableton Colors
    Private Shared ReadOnly ABLETON_BG As Color = Color.FromArgb(28, 32, 34)
    Private Shared ReadOnly ABLETON_DARK As Color = Color.FromArgb(45, 52, 58)
    Private Shared ReadOnly ABLETON_MID As Color = Color.FromArgb(66, 75, 85)
    Private Shared ReadOnly ABLETON_GREEN As Color = Color.FromArgb(0, 220, 84)
    Private Shared ReadOnly ABLETON_YELLOW As Color = Color.FromArgb(255, 220, 0)
    Private Shared ReadOnly ABLETON_RED As Color = Color.FromArgb(255, 85, 85)
    Private Shared ReadOnly ABLETON_TEXT As Color = Color.FromArgb(230, 230, 230)

    ''' <summary>
    ''' The order of steps matters: presets must exist before FileService is built with it,
    ''' InitializeComponent and SetupUI create the panels that the pads and mixer are added to, and
    ''' LoadSettings and AutoLoad run last because they write into those controls.
    ''' </summary>
    Public Sub New()
        presets = New PresetManager()
        presets.MigrateOldSounds()

        soundFileService = New FileService(Nothing, presets)
        audioPlayer = New AudioService
        panelModel = New PanelViewModel()
        localizer = LocalizationService.Instance

        ' Loaded before any control is built, since SetupUI and the pad code create their fonts
        ' through FontService.
        FontService.LoadCustomFont()

        InitializeComponent()
        SetupUI()
        CreateJingleButtons()
        CreateMixerTable()
        LoadSettings()

        ' LevelChanged arrives per pad with a 1-based pad number and drives that pad's mixer
        ' meter; MasterLevelChanged drives the master meter.
        AddHandler audioPlayer.LevelChanged, AddressOf AudioService_LevelChanged
        AddHandler audioPlayer.MasterLevelChanged, AddressOf AudioService_MasterLevelChanged
        AutoLoad()
    End Sub

    ''' <summary>
    ''' Builds the top bar, the pad grid and the mixer area. The form receives them in the order
    ''' fill, bottom, top; WinForms docks the last-added control first, so the top bar and mixer
    ''' take their edges and the pad grid fills what is left.
    ''' </summary>
    Private Sub SetupUI()
        ' ===== TOP PANEL =====
        topPanel = New Panel With {
            .Dock = DockStyle.Top,
            .Height = 95,
            .BackColor = ABLETON_DARK
        }

        ' --- Left: Save/Load Buttons ---
        Dim btnSave As New ModernButton With {
            .Name = "btnSave",
            .Text = localizer.Translate("BTN_SAVE"),
            .Location = New Point(10, 10),
            .Size = New Size(120, 40),
            .Font = FontService.CreateAgencyFont(11, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        AddHandler btnSave.Click, AddressOf BtnSave_Click
        topPanel.Controls.Add(btnSave)

        Dim btnLoad As New ModernButton With {
            .Name = "btnLoad",
            .Text = localizer.Translate("BTN_LOAD"),
            .Location = New Point(140, 10),
            .Size = New Size(120, 40),
            .Font = FontService.CreateAgencyFont(11, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        AddHandler btnLoad.Click, AddressOf BtnLoad_Click
        topPanel.Controls.Add(btnLoad)

        ' --- Language Selector ---
        cmbLanguage = New ComboBox With {
            .Location = New Point(10, 55), ' Moved below Load button
            .Size = New Size(250, 30),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .BackColor = ABLETON_DARK,
            .ForeColor = ABLETON_TEXT,
            .Font = FontService.CreateAgencyFont(10, FontStyle.Regular),
            .FlatStyle = FlatStyle.Flat
        }
        ' Items and the current language are set before the handler is attached, so choosing the
        ' initial selection does not trigger a language change or a settings write.
        cmbLanguage.Items.AddRange(localizer.SupportedLanguages)
        cmbLanguage.SelectedItem = localizer.CurrentLanguage
        AddHandler cmbLanguage.SelectedIndexChanged, AddressOf CmbLanguage_SelectedIndexChanged

        topPanel.Controls.Add(cmbLanguage)

        ' Its left edge is 215 px in from the right: with its 45 px width it ends where the 160 px
        ' clock begins, 170 px in, leaving 10 px at the edge. MainForm_Resize reapplies these
        ' offsets.
        lblSaveIndicator = New Label With {
                .Location = New Point(Me.ClientSize.Width - 215, 10),
                .Size = New Size(45, 75),
                .Text = "",
                .ForeColor = Color.FromArgb(100, 120, 100),
                .Font = New Font("Segoe UI", 16, FontStyle.Bold),
                .TextAlign = ContentAlignment.MiddleCenter,
                .BackColor = Color.FromArgb(15, 20, 15),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        topPanel.Controls.Add(lblSaveIndicator)

        ' Clears the save mark two seconds after UpdateSaveStatus(True) starts it; the tick stops
        ' the timer, so it fires once per save.
        saveStatusTimer = New Timer With {
            .Interval = 2000
        }
        AddHandler saveStatusTimer.Tick, Sub()
                                             lblSaveIndicator.Text = ""
                                             saveStatusTimer.Stop()
                                             UpdateWindowTitle(False, False)
                                         End Sub

        ' --- Middle: Active Tracks Display ---
        activeBadgesPanel = New FlowLayoutPanel() With {
            .Location = New Point(280, 10),
            .Size = New Size(Me.ClientSize.Width - 280 - 215, 75),
            .BackColor = Color.FromArgb(15, 20, 15),
            .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right,
            .AutoScroll = False,
            .WrapContents = True,
            .Padding = New Padding(0)
        }
        ' The badge strip runs from x 280 to the save indicator: a 1400 px client width gives 1400
        ' - 280 - 215 = 905 px, and MainForm_Resize recomputes that width.
        topPanel.Controls.Add(activeBadgesPanel)

        ' Message d'invitation initial (sera supprimé quand un son joue)
        Dim lblNoSound As New Label() With {
            .Name = "lblNoSound",
            .Text = localizer.Translate("LBL_NO_SOUND") & vbCrLf & "Jingle Machine v1.5.0",
            .ForeColor = Color.FromArgb(100, 120, 100),
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .Size = New Size(activeBadgesPanel.Width - 10, 75),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Location = New Point(10, 0),
            .BackColor = Color.Transparent
        }
        ' The placeholder is kept in the panel's Tag. UpdateLCDDisplay takes a non-Nothing Tag to
        ' mean the placeholder is showing, removes it when the first badge appears and recreates
        ' it when no badge remains.
        activeBadgesPanel.Controls.Add(lblNoSound)
        activeBadgesPanel.Tag = lblNoSound ' Store reference for removal

        ' --- Right: Digital Clock ---
        clockLabel = New Label() With {
            .Location = New Point(Me.ClientSize.Width - 170, 10),
            .Size = New Size(160, 75),
            .ForeColor = Color.FromArgb(0, 255, 136), ' Cyan/Turquoise digital
            .Font = FontService.CreateLcdFont(18, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Text = DateTime.Now.ToString("HH:mm:ss"),
            .BackColor = Color.FromArgb(15, 20, 15),
            .BorderStyle = BorderStyle.None,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        topPanel.Controls.Add(clockLabel)

        ' Timer for clock
        clockTimer = New Timer With {.Interval = 1000}
        ' Refreshes the clock once a second from the system time; the text set at creation keeps
        ' the label from being blank before the first tick.
        AddHandler clockTimer.Tick, Sub() clockLabel.Text = DateTime.Now.ToString("HH:mm:ss")
        clockTimer.Start()

        ' ===== PADS (Top) =====
        buttonsPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = ABLETON_BG,
            .ColumnCount = 10,
            .RowCount = 5,
            .Padding = New Padding(5)
        }

        ' The default styles are cleared so the grid has exactly ten 10% columns and five 20%
        ' rows, giving every pad an equal cell at any window size.
        buttonsPanel.ColumnStyles.Clear()
        buttonsPanel.RowStyles.Clear()

        For i As Integer = 0 To 9
            buttonsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10))
        Next

        For i As Integer = 0 To 4
            buttonsPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 20))
        Next

        ' ===== MIXER (Bottom) =====
        mainMixerPanel = New Panel With {
            .Dock = DockStyle.Bottom,
            .Height = Me.Height * 0.33,
            .BackColor = ABLETON_BG
        }

        ' Panel1 holds the per-pad strips and Panel2 the master strip; the fixed splitter stops
        ' the user from moving the boundary.
        mixerSplit = New SplitContainer With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Vertical,
            .SplitterDistance = CInt(Me.ClientSize.Width * 0.9), ' même largeur que les pads
            .Panel1MinSize = 200,
            .Panel2MinSize = 120,
            .IsSplitterFixed = True ' Empêche l'utilisateur de déplacer
        }
        mixerSplit.Panel1.AutoScroll = False
        mixerSplit.Panel2.AutoScroll = False
        mainMixerPanel.Controls.Add(mixerSplit)

        ' Add TOTAL Header (Mixer Table)
        lblMixer = New Label With {
            .Name = "lblMixer",
            .Text = localizer.Translate("LBL_MIXER"),
            .Dock = DockStyle.Top, ' Top to not conflict with scroll
            .Height = 20,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter,
            .BackColor = Color.FromArgb(40, 45, 50)
        }

        mixerSplit.Panel1.Controls.Add(lblMixer)
        UpdateMixerHeader()

        ' Move mixerPanel below lblMixer or handle regions
        mixerPanel = New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = ABLETON_BG, .Padding = New Padding(10)}
        mixerSplit.Panel1.Controls.Add(mixerPanel)
        ' Child index 0 is docked last, so the Fill panel takes the space left after the
        ' Top-docked header. The calls leave mixerPanel at 0 and lblMixer at 1.
        mixerSplit.Panel1.Controls.SetChildIndex(mixerPanel, 0)
        ' Maintenir lblMixer au-dessus du mixerPanel
        mixerSplit.Panel1.Controls.SetChildIndex(lblMixer, 1)
        mixerSplit.Panel1.Controls.SetChildIndex(mixerPanel, 0)

        ' Replaces the earlier one-third height with 35% of the client height, the same ratio
        ' MainForm_Resize applies.
        mainMixerPanel.Height = CInt(Me.ClientSize.Height * 0.35)
        mainMixerPanel.Dock = DockStyle.Bottom
        mainMixerPanel.Padding = New Padding(5)

        buttonsPanel.Dock = DockStyle.Fill

        ' ===== Layout =====
        Me.Controls.Add(buttonsPanel)
        Me.Controls.Add(mainMixerPanel)
        Me.Controls.Add(topPanel)

        ' A smaller Panel1 minimum lets the next SplitterDistance assignment succeed when the
        ' mixer is narrow, because SplitContainer rejects a distance that leaves either panel
        ' below its minimum.
        mixerSplit.Panel1MinSize = 25

        ' Gives the pad strips 90% of the mixer width: at 1400 px that is 1260 px, with the rest,
        ' less the splitter, left for the master.
        mixerSplit.SplitterDistance = CInt(mainMixerPanel.Width * 0.9)

        ' Master separated on the right side within the bottom panel (Panel 2)
        masterPanel = New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(25, 28, 30),
            .Padding = New Padding(5, 5, 5, 5) ' Espace minimal pour voir la fader clairement
        }
        mixerSplit.Panel2.Controls.Add(masterPanel)
    End Sub

    ''' <summary>
    ''' Creates the 50 view-models and their pads in order, so panelModel.Boutons(i) holds pad
    ''' number i + 1; ProcessCmdKey, the fader handlers and UpdateMixerTitles rely on that. Each pad
    ''' keeps its view-model in Tag for the click and drop handlers, and the view-model keeps the
    ''' pad and its container for later updates.
    ''' </summary>
    Private Sub CreateJingleButtons()
        For index As Integer = 0 To BUTTON_COUNT - 1
            Dim buttonNumber As Integer = index + 1
            Dim viewModel = New JingleButtonViewModel(buttonNumber)
            panelModel.Boutons.Add(viewModel)

            Dim container As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(2),
            .BackColor = ABLETON_DARK,
            .BorderStyle = BorderStyle.None
            }
            viewModel.ContainerPanel = container

            Dim padBtn As New PadButton With {
                .Dock = DockStyle.Fill,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(52, 52, 52),
                .ForeColor = ABLETON_TEXT,
                .TitleText = $"PAD {buttonNumber}",
                .TimeText = "00:00",
                .Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold),
                .Tag = viewModel
            }
            padBtn.FlatAppearance.BorderSize = 0
            padBtn.FlatAppearance.BorderColor = Color.FromArgb(100, 100, 100)
            padBtn.FlatAppearance.BorderSize = 2

            ' Affecter un raccourci clavier (1..9, 0) pour chaque bloc de 10 pads
            ' Format: index 0-9 -> Pad 1-10, 10-19 -> Alt+, 20-29 -> Ctrl+, 30-39 -> Shift+, 40-49 -> Ctrl+Alt+
            ' D1 to D9 map to digits 1 to 9, and the tenth pad of each bank uses 0. For example,
            ' pad 23 gives index 22, digit 3 and bank 2, so its label is "Ctrl+3". ProcessCmdKey
            ' maps Ctrl+3 back to index 22.
            Dim digit As Integer = index Mod 10 + 1 ' 1..10
            Dim keySuffix As String = If(digit = 10, "0", digit.ToString())
            Select Case index \ 10
                Case 0
                    padBtn.KeyboardShortcut = keySuffix
                Case 1
                    padBtn.KeyboardShortcut = $"Alt+{keySuffix}"
                Case 2
                    padBtn.KeyboardShortcut = $"Ctrl+{keySuffix}"
                Case 3
                    padBtn.KeyboardShortcut = $"Shift+{keySuffix}"
                Case 4
                    padBtn.KeyboardShortcut = $"Ctrl+Alt+{keySuffix}"
            End Select
            AddHandler padBtn.Click, AddressOf JingleButton_Click
            AddHandler padBtn.MouseDown, AddressOf JingleButton_MouseDown
            AddHandler padBtn.DragEnter, AddressOf JingleButton_DragEnter
            AddHandler padBtn.DragDrop, AddressOf JingleButton_DragDrop
            ' AllowDrop must be True for DragEnter and DragDrop to be raised on the pad.
            padBtn.AllowDrop = True

            ' Add Context Menu
            Dim contextMenu As New ContextMenuStrip
            Dim mnuAssign As New ToolStripMenuItem("Changer le son")
            Dim mnuOptions As New ToolStripMenuItem("Options")
            Dim mnuRemove As New ToolStripMenuItem("Retirer le son")

            ' Options and Remove are enabled only while the pad has a sound, checked again each
            ' time the menu opens.
            AddHandler contextMenu.Opening, Sub(s, e)
                                                mnuOptions.Enabled = viewModel.HasSound
                                                mnuRemove.Enabled = viewModel.HasSound
                                            End Sub

            ' Each lambda captures this iteration's viewModel, so every menu acts on its own pad.
            AddHandler mnuAssign.Click, Sub() ShowSoundSelectionDialog(viewModel)
            AddHandler mnuOptions.Click, Sub() ShowPadOptions(viewModel)
            AddHandler mnuRemove.Click, Sub() RemoveSound(viewModel)

            ' The order change, options, remove is fixed: UpdateButtonsUI retranslates the items
            ' by positions 0, 1 and 2, so inserting an item here would shift those labels.
            contextMenu.Items.AddRange({mnuAssign, mnuOptions, mnuRemove})
            padBtn.ContextMenuStrip = contextMenu

            ' Row-major placement: pad 23 has index 22, giving column 2 and row 2, the third row.
            ' One grid row is thus one keyboard bank.
            Dim col As Integer = index Mod 10
            Dim row As Integer = index \ 10
            buttonsPanel.Controls.Add(container, col, row) ' Row-major: 5 rows of 10 pads

            viewModel.Button = padBtn
            container.Controls.Add(padBtn)
        Next

        ' The mixer is built only after all 50 view-models exist, because CreateMixerTable links
        ' each fader to panelModel.Boutons(i).
        CreateMixerTable()

        ' PropertyChanged is subscribed only after every pad and fader is wired, so assignments
        ' made during setup never reach ViewModel_PropertyChanged.
        For Each viewModel In panelModel.Boutons
            AddHandler viewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the mixer: clears mixerPanel and the parallel lists, then creates for each pad a
    ''' top number, a title, a fader, a VU meter and a bottom number in fixed 55 px columns, which
    ''' RearrangeMixer later repositions. Each fader is linked to its view-model and pushes its
    ''' changes into the model and the audio service. The master strip is rebuilt only when
    ''' masterPanel exists.
    ''' </summary>
    Private Sub CreateMixerTable()
        mixerPanel.Controls.Clear()
        mixerTrackBars.Clear()
        mixerVuMeters.Clear()
        mixerNumLabelsTop.Clear()
        mixerNumLabelsBottom.Clear()
        mixerTitleLabels.Clear()


        ' Layout settings
        Dim startX As Integer = 20
        Dim startY As Integer = 10

        ' Sibling labels layout
        Dim controlWidth As Integer = 55
        ' Pad i starts at x = 20 + 55 * i, so pad 3 (i = 2) starts at 130. A strip is 35 + 2 + 10
        ' = 47 px wide, leaving 8 px before the next one.
        Dim faderW As Integer = 35
        Dim vuW As Integer = 10
        Dim numH As Integer = 12
        Dim gap As Integer = 2
        Dim titleAreaH As Integer = 16  ' Hauteur augmentée pour le nom du son

        ' Define track bar dimensions
        Dim trackHeight As Integer = 160
        ' Vertical stack with these defaults: top number at y 10, title at 24, fader from 10 + 12
        ' + 16 + 10 = 48 down to 208, bottom number at 213.
        Dim bottomNumHeight As Integer = 16

        For i As Integer = 0 To BUTTON_COUNT - 1
            ' ==================== XP-STYLE COMPONENTS ====================
            ' Numéro de track (TOP)
            Dim numTop As New Label() With {
                .Text = (i + 1).ToString(),
                .Location = New Point(startX + i * controlWidth, startY),
                .Size = New Size(faderW + vuW + gap, numH),
                .ForeColor = Color.Gray,
                .Font = New Font("Segoe UI", 7, FontStyle.Regular),
                .TextAlign = ContentAlignment.MiddleCenter
            }
            mixerNumLabelsTop.Add(numTop)
            mixerPanel.Controls.Add(numTop)

            ' Titre track (MIDDLE)
            Dim titleLabel As New Label With {
                .Location = New Point(startX + i * controlWidth, startY + numH + 2),
                .Size = New Size(faderW + vuW + gap, titleAreaH),
                .ForeColor = ABLETON_TEXT,
                .Font = New Font("Segoe UI", 7, FontStyle.Regular),
                .TextAlign = ContentAlignment.MiddleCenter,
                .Text = $"PAD {i + 1}",
                .Tag = $"titre{i}",
                .BackColor = Color.Transparent
            }
            mixerTitleLabels.Add(titleLabel)
            mixerPanel.Controls.Add(titleLabel)

            ' ==================== ABLETON-STYLE ====================
            Dim fader As New MixerFader() With {
            .Location = New Point(startX + i * controlWidth, startY + numH + titleAreaH + 10),
                .Size = New Size(faderW, trackHeight),
                .Minimum = -60, ' Allow MUTE
                .Maximum = 12,   ' Increased headroom for +12dB
                .Value = 0,
                .BackColor = ABLETON_MID
            }

            ' ==================== VU METER VERTICAL (droite du fader) ====================
            Dim trackVuMeter As New VUMeter() With {
                .Location = New Point(fader.Right + gap, fader.Top),
                .Size = New Size(vuW, trackHeight),
                .LedCount = 12,
                .Level = 0
            }

            ' ==================== NUMÉRO DE TRACK (BOTTOM) ====================
            Dim num As New Label() With {
                .Text = (i + 1).ToString(),
                .Location = New Point(startX + i * controlWidth, fader.Bottom + 5),
                .Size = New Size(faderW + vuW + gap, bottomNumHeight),
                .ForeColor = ABLETON_TEXT,
                .Font = New Font("Segoe UI", 7, FontStyle.Regular),
                .TextAlign = ContentAlignment.MiddleCenter,
                .BackColor = Color.FromArgb(40, 45, 50)
            }
            ' Links the fader to its view-model so UpdateUIFromViewModel and RemoveSound can set
            ' its position; the bounds check covers a table built before Boutons is filled.
            If i < panelModel.Boutons.Count Then
                panelModel.Boutons(i).VolumeTrackBar = fader

            End If
            ' Copies i for the lambda below: a lambda capturing the For variable itself would see
            ' its last value, so every fader would drive the same pad.
            Dim index As Integer = i
            ' Each fader move writes VolumeDb, refreshes the titles and sends the pad's
            ' EffectiveVolume to the audio service; ViewModel_PropertyChanged watches VolumeDb for
            ' autosave. At -60 or below the tooltip reads MUTE; otherwise -6 shows as "-6 dB".
            AddHandler fader.ValueChanged, Sub(s, e)
                                               ' Mise à jour de la valeur dans le modèle
                                               If index < panelModel.Boutons.Count Then
                                                   Dim vm = panelModel.Boutons(index)
                                                   Dim newVolume = fader.Value
                                                   vm.VolumeDb = newVolume

                                                   ' Mise à jour de l'UI
                                                   UpdateMixerTitles()

                                                   ' Mise à jour du volume audio directement
                                                   audioPlayer.UpdateVolume(vm.Number, vm.EffectiveVolume)

                                                   ' Mise à jour du tooltip
                                                   Dim db As String = If(newVolume <= -60, "MUTE", $"{newVolume} dB")
                                                   faderToolTip.SetToolTip(fader, db)
                                               End If
                                           End Sub

            mixerTrackBars.Add(fader)
            mixerVuMeters.Add(trackVuMeter)
            mixerNumLabelsBottom.Add(num)
            mixerPanel.Controls.Add(fader)
            mixerPanel.Controls.Add(trackVuMeter)
            mixerPanel.Controls.Add(num)
        Next

        ' Runs only once masterPanel exists; its old contents are cleared and a fresh master fader
        ' and meter are built.
        If masterPanel IsNot Nothing Then
            masterPanel.Controls.Clear()
            Dim masterFader As New MixerFader() With {
                .Dock = DockStyle.Left,
                .Width = 45,
                .Minimum = -60,
                .Maximum = 6, ' Ajusté pour que les 0dB soient à environ 3/4
                .Value = 0,
                .BackColor = Color.FromArgb(25, 28, 30)
            }
            Dim masterVUContainer As New Panel() With {.Dock = DockStyle.Fill}
            Dim lblMaster As New Label() With {
                .Text = "MASTER",
                .Dock = DockStyle.Top,
                .Height = 20,
                .ForeColor = ABLETON_GREEN,
                .Font = New Font("Segoe UI", 8, FontStyle.Bold),
                .TextAlign = ContentAlignment.MiddleCenter
            }
            masterVuMeter = New VUMeter() With {
                .Dock = DockStyle.Fill,
                .LedCount = 14,
                .Level = 0
            }
            ' A master change is applied to every pad: each view-model gets the master dB and its
            ' EffectiveVolume is sent again, so the audio service's per-pad volume already
            ' includes the master. This handler saves itself, because ViewModel_PropertyChanged
            ' does not list MasterVolumeDb.
            AddHandler masterFader.ValueChanged, Sub()
                                                     panelModel.MasterVolumeDb = masterFader.Value
                                                     For Each bouton In panelModel.Boutons
                                                         bouton.MasterVolumeDb = masterFader.Value
                                                         audioPlayer.UpdateVolume(bouton.Number, bouton.EffectiveVolume)
                                                     Next
                                                     AutoSave()
                                                     Dim dbStr As String = If(masterFader.Value <= -60, "Master: MUTE", $"Master: {masterFader.Value} dB")
                                                     faderToolTip.SetToolTip(masterFader, dbStr)
                                                 End Sub
            ' WinForms docks the highest child index first, so the Left fader added after the
            ' container is docked first and the Fill container takes the remaining width. Inside
            ' the container, the Top label is docked before the Fill meter for the same reason.
            masterVUContainer.Controls.Add(masterVuMeter)
            masterVUContainer.Controls.Add(lblMaster)
            masterPanel.Controls.Add(masterVUContainer)
            masterPanel.Controls.Add(masterFader)
        End If

    End Sub

    ''' <summary>
    ''' An empty pad opens a file picker and assigns the chosen file; a pad with a sound toggles
    ''' playback. The view-model comes from the Tag set in CreateJingleButtons.
    ''' </summary>
    Private Sub JingleButton_Click(sender As Object, e As EventArgs)
        Dim sourceButton As Button = CType(sender, Button)
        Dim viewModel As JingleButtonViewModel = CType(sourceButton.Tag, JingleButtonViewModel)
        If Not viewModel.HasSound Then
            Using fileDialog As New OpenFileDialog()
                fileDialog.Filter = "Audio Files|*.mp3;*.wav;*.ogg|All Files|*.*"
                fileDialog.Title = localizer.Translate("DLG_PICK_JINGLE")

                If fileDialog.ShowDialog() = DialogResult.OK Then
                    AssignSoundToButton(viewModel, fileDialog.FileName)
                End If
            End Using
        Else
            If viewModel.IsPlaying Then
                ' Stopping goes straight to the audio service; the pad timer sees IsPlaying turn
                ' False on its next tick and cleans up.
                audioPlayer.StopSound(viewModel.Number)
            Else
                PlaySound(viewModel)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the picked file through FileService and points the pad at the copy, so the panel
    ''' refers to its own stored file rather than the source location. Repeat and fade-out are reset
    ''' for the new sound, the pad and mixer title are refreshed, and the panel is autosaved before
    ''' the duration is read. If the copy or a UI step throws, an error box appears and the later
    ''' steps are skipped.
    ''' </summary>
    Private Sub AssignSoundToButton(viewModel As JingleButtonViewModel, soundPath As String)
        Try
            Dim newSoundPath As String = soundFileService.CopySoundFile(soundPath)
            viewModel.SoundPath = newSoundPath
            ' The pad shows the copied file's name without extension, so a copy named intro.mp3
            ' shows as intro.
            viewModel.SoundName = IO.Path.GetFileNameWithoutExtension(newSoundPath)
            viewModel.IsRepeatEnabled = False
            viewModel.IsFadeOutEnabled = False

            ' PadButton draws its own title and time, so it receives TitleText; any other button
            ' type gets the name through Text.
            If TypeOf viewModel.Button Is PadButton Then
                Dim padBtn As PadButton = CType(viewModel.Button, PadButton)
                padBtn.TitleText = viewModel.SoundName
                padBtn.IsRepeatEnabled = False
                padBtn.IsFadeOutEnabled = False
            Else
                viewModel.Button.Text = viewModel.SoundName
            End If
            viewModel.Button.Font = FontService.CreateAgencyFont(14, FontStyle.Bold)

            viewModel.Button.HasSound = True
            viewModel.ContainerPanel.BackColor = ABLETON_DARK

            UpdateMixerTitles()
            AutoSave()

            ' The duration is read with NAudio's AudioFileReader. An unreadable file sets it to
            ' zero instead of failing the assignment, the pad then shows 00:00, and StartPadTimer
            ' tries the read again.
            Try
                Using reader As New NAudio.Wave.AudioFileReader(newSoundPath)
                    viewModel.Duration = reader.TotalTime
                End Using
            Catch
                viewModel.Duration = TimeSpan.Zero
            End Try

            If TypeOf viewModel.Button Is PadButton Then
                ' The backslash escapes the colon in the TimeSpan custom format: a 95-second sound
                ' shows 01:35. mm is the minutes component only, so a 61-minute file shows 01:00.
                CType(viewModel.Button, PadButton).TimeText = viewModel.Duration.ToString("mm\:ss")
                viewModel.Button.Invalidate()
            End If

        Catch ex As Exception
            MessageBox.Show($"Erreur lors de l'assignation: {ex.Message}", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Plays a pad only when it has a sound and its file still exists; otherwise it returns without
    ''' a message. After starting playback it refreshes the badges and starts the countdown. The
    ''' Finally block runs on every path, including the early return, and removes a leftover timer
    ''' when the pad is not playing.
    ''' </summary>
    Private Sub PlaySound(viewModel As JingleButtonViewModel)
        Try
            If Not viewModel.HasSound OrElse Not IO.File.Exists(viewModel.SoundPath) Then Return

            audioPlayer.PlaySound(viewModel)
            UpdateLCDDisplay()
            StartPadTimer(viewModel)
        Catch ex As Exception
            MessageBox.Show($"Erreur de lecture: {ex.Message}", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' On ne supprime le timer que si le son est bien fini
            If Not viewModel.IsPlaying AndAlso padTimers.ContainsKey(viewModel.Number) Then
                StopPadTimer(viewModel.Number)
            End If
        End Try
    End Sub

    Private Sub JingleButton_MouseDown(sender As Object, e As MouseEventArgs)
        Select Case e.Button
            Case MouseButtons.Left
            Case MouseButtons.Right
        End Select
    End Sub

    ''' <summary>
    ''' Same picker as a click on an empty pad, but reached from the context menu, so a pad that
    ''' already has a sound can be given a new one.
    ''' </summary>
    Private Sub ShowSoundSelectionDialog(viewModel As JingleButtonViewModel)
        Using fileDialog As New OpenFileDialog()
            fileDialog.Filter = "Audio Files|*.mp3;*.wav;*.ogg|All Files|*.*"
            fileDialog.Title = localizer.Translate("DLG_PICK_JINGLE")

            If fileDialog.ShowDialog() = DialogResult.OK Then
                AssignSoundToButton(viewModel, fileDialog.FileName)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' After a Yes answer, removes the sound from the preset, resets the view-model and returns the
    ''' pad, fader and title to their empty state. Answering No changes nothing.
    ''' </summary>
    Private Sub RemoveSound(viewModel As JingleButtonViewModel)

        ' MSG_CONFIRM_REMOVE is used as a format string: {0} receives the sound name and {1} the
        ' pad number.
        Dim result = MessageBox.Show(
        String.Format(localizer.Translate("MSG_CONFIRM_REMOVE"), viewModel.SoundName, viewModel.Number),
        "Confirmation",
        MessageBoxButtons.YesNo,
        MessageBoxIcon.Question)

        If result = DialogResult.Yes Then
            ' An empty path is not passed on, so the preset is only asked to remove a sound the
            ' pad actually had.
            If Not String.IsNullOrEmpty(viewModel.SoundPath) Then
                presets.RemoveSoundFromPreset(viewModel.SoundPath)
            End If
            viewModel.Reset()
            If TypeOf viewModel.Button Is PadButton Then
                Dim padBtn As PadButton = CType(viewModel.Button, PadButton)
                padBtn.TitleText = "PAD " & viewModel.Number.ToString()
                padBtn.TimeText = "00:00"
                padBtn.IsRepeatEnabled = False
                padBtn.IsFadeOutEnabled = False
                padBtn.Invalidate()
            Else
                viewModel.Button.Text = "PAD " & viewModel.Number.ToString()
            End If
            viewModel.Button.Font = FontService.CreateAgencyFont(12, FontStyle.Regular)
            viewModel.Button.HasSound = False
            viewModel.ContainerPanel.BackColor = ABLETON_BG

            If viewModel.VolumeTrackBar IsNot Nothing AndAlso TypeOf viewModel.VolumeTrackBar Is MixerFader Then
                CType(viewModel.VolumeTrackBar, MixerFader).Value = 0
            End If

            If viewModel.VolumeLabel IsNot Nothing Then
                viewModel.VolumeLabel.Text = "0 dB"
            End If

            UpdateMixerTitles()
            AutoSave()
        End If

    End Sub

    ''' <summary>
    ''' Only an OK result copies the dialog's repeat and fade-out flags into the view-model and
    ''' mirrors them on the pad; Cancel leaves both untouched.
    ''' </summary>
    Private Sub ShowPadOptions(viewModel As JingleButtonViewModel)
        Using dialog As New PadOptionsDialog(viewModel)
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                viewModel.IsRepeatEnabled = dialog.RepeatEnabled
                viewModel.IsFadeOutEnabled = dialog.FadeOutEnabled

                ' Synchronize with UI
                If TypeOf viewModel.Button Is PadButton Then
                    Dim padBtn As PadButton = CType(viewModel.Button, PadButton)
                    padBtn.IsRepeatEnabled = viewModel.IsRepeatEnabled
                    padBtn.IsFadeOutEnabled = viewModel.IsFadeOutEnabled
                End If

                AutoSave()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Only file drops get the copy effect. Other data keeps the no-drop effect, and WinForms then
    ''' does not raise DragDrop for it.
    ''' </summary>
    Private Sub JingleButton_DragEnter(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
    End Sub

    Private Sub JingleButton_DragDrop(sender As Object, e As DragEventArgs)
        Dim sourceButton As Button = CType(sender, Button)
        Dim viewModel As JingleButtonViewModel = CType(sourceButton.Tag, JingleButtonViewModel)

        Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
        ' Only the first file of a multi-file drop is used; the rest are ignored.
        If files.Length > 0 Then
            If FileService.IsAudioFile(files(0)) Then
                AssignSoundToButton(viewModel, files(0))
            Else
                MessageBox.Show(localizer.Translate("MSG_INVALID_FORMAT"), "Format invalide", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Save As for the whole panel: the chosen file name without extension becomes the preset name,
    ''' so saving as Morning.json gives Morning. Sounds are gathered into that preset's folder
    ''' first, and the JSON is written and the preset switched only if that succeeds, so a failed
    ''' gathering step leaves the current preset as it was.
    ''' </summary>
    Private Sub BtnSave_Click(sender As Object, e As EventArgs)
        Using saveDialog As New SaveFileDialog()
            saveDialog.Filter = "Panel JSON|*.json"
            saveDialog.Title = localizer.Translate("DLG_SAVE_PANEL")
            saveDialog.InitialDirectory = IO.Path.Combine(Application.StartupPath, "Presets")

            If saveDialog.ShowDialog() = DialogResult.OK Then
                Dim presetName = IO.Path.GetFileNameWithoutExtension(saveDialog.FileName)

                ' 1. Consolider les sons dans le dossier du nouveau preset
                If presets.ConsolidatePreset(presetName, panelModel.Boutons) Then
                    If panelModel.SaveToFile(saveDialog.FileName, presetName) Then
                        presets.SetCurrentPresetFromFileName(saveDialog.FileName)
                        UpdateMixerHeader()
                        UpdateWindowTitle(True, False)
                        MessageBox.Show(localizer.Translate("MSG_SAVE_SUCCESS"), "Succès", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show("Erreur lors de la sauvegarde du fichier JSON", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Else
                    MessageBox.Show("Erreur lors de la consolidation des sons dans le nouveau dossier", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Stops all playback, then loads with _isLoading set so property changes raised by the load do
    ''' not autosave into the file being replaced. On success the preset name, header, title and
    ''' every pad are refreshed from the model, and _isLoading is cleared after either outcome.
    ''' </summary>
    Private Sub BtnLoad_Click(sender As Object, e As EventArgs)
        Using openDialog As New OpenFileDialog()
            openDialog.Filter = "Panel JSON|*.json"
            openDialog.Title = "Charger un panel"
            openDialog.InitialDirectory = IO.Path.Combine(Application.StartupPath, "Presets")

            If openDialog.ShowDialog() = DialogResult.OK Then
                ' Arrête tous les sons avant de charger le nouveau Preset
                audioPlayer.StopAll()

                _isLoading = True
                If panelModel.LoadFromFile(openDialog.FileName) Then
                    presets.SetCurrentPresetFromFileName(openDialog.FileName)
                    UpdateMixerHeader()
                    UpdateWindowTitle(False, False)
                    UpdateUIFromViewModel()
                    MessageBox.Show("Panel chargé avec succès!", "Succès", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("Erreur lors du chargement", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                _isLoading = False
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Saves the panel one last time before the audio service is disposed.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        AutoSave()
        audioPlayer.Dispose()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, using a blocking Invoke when called from another thread. True shows
    ''' the saved mark and starts the timer that clears it; False shows an orange * and marks the
    ''' title dirty.
    ''' </summary>
    Private Sub UpdateSaveStatus(saved As Boolean)
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Sub() UpdateSaveStatus(saved)))
            Return
        End If

        If saved Then
            lblSaveIndicator.Text = "💾"
            lblSaveIndicator.ForeColor = Color.FromArgb(100, 120, 100) ' Gris sobre
            UpdateWindowTitle(True, False)
            ' Ne pas effacer : lancer le timer
            saveStatusTimer.Stop()
            saveStatusTimer.Start()
        Else
            lblSaveIndicator.Text = "*"
            lblSaveIndicator.ForeColor = Color.Orange
            UpdateWindowTitle(False, True)
        End If
    End Sub

    ''' <summary>
    ''' Only isDirty changes the text, adding a leading *; the bracketed name comes from
    ''' PresetManager.CurrentPresetName.
    ''' </summary>
    Private Sub UpdateWindowTitle(Optional isSaved As Boolean = False, Optional isDirty As Boolean = False)
        Dim saveStatus As String = ""
        If isDirty Then
            saveStatus = "*"
        End If

        Dim presetName = presets.CurrentPresetName

        ' titre avec v1.4.3
        Me.Text = $"{saveStatus}Jingle Machine by TeldaVik - v1.4.3 [{presetName}]"
    End Sub

    ''' <summary>
    ''' Writes the whole panel into the Presets folder, creating it if needed. The default preset
    ''' "Jingle Machine" maps to AUTOSAVE_FILE and any other name maps to that name plus .json, so
    ''' preset Morning saves to Morning.json. The status is set to * first and to the saved mark
    ''' only if SaveToFile returns True, so a failed save leaves * showing; exceptions go only to
    ''' the console.
    ''' </summary>
    Private Sub AutoSave()
        ' Returns while a panel is loading, so the load's own property changes are not written
        ' back part-way through.
        If _isLoading Then Return

        UpdateSaveStatus(False) ' En cours de sauvegarde...

        SyncLock saveLock
            Try
                Dim presetsDir = IO.Path.Combine(Application.StartupPath, "Presets")
                If Not IO.Directory.Exists(presetsDir) Then IO.Directory.CreateDirectory(presetsDir)

                Dim currentPreset = presets.CurrentPresetName
                Dim filename = If(currentPreset = "Jingle Machine", AUTOSAVE_FILE, $"{currentPreset}.json")
                Dim filepath = IO.Path.Combine(presetsDir, filename)

                ' Sync title to JSON
                panelModel.Titre = currentPreset

                If panelModel.SaveToFile(filepath, currentPreset) Then
                    UpdateSaveStatus(True) ' Sauvegarde réussie
                End If
            Catch ex As Exception
                Console.WriteLine($"Auto-save error: {ex.Message}")
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' At startup, loads AUTOSAVE_FILE from the Presets folder if it exists; otherwise AutoSave
    ''' writes the current empty panel, so the file exists on the next start. Only the default
    ''' preset's file is read here. The Catch clears _isLoading, since an exception from
    ''' LoadFromFile would otherwise leave autosave switched off.
    ''' </summary>
    Private Sub AutoLoad()
        Try
            Dim autoSavePath = IO.Path.Combine(Application.StartupPath, "Presets", AUTOSAVE_FILE)
            If IO.File.Exists(autoSavePath) Then
                ' Arrête tous les sons avant de charger le nouveau Preset
                audioPlayer.StopAll()
                _isLoading = True
                If panelModel.LoadFromFile(autoSavePath) Then
                    presets.SetCurrentPresetFromFileName(autoSavePath)
                    UpdateMixerHeader()
                    UpdateWindowTitle(False, False)
                    UpdateUIFromViewModel()
                    Console.WriteLine("Panel auto-chargé avec succès")
                End If
                _isLoading = False
            Else
                Console.WriteLine("Création du preset par défaut...")
                AutoSave()
            End If
        Catch ex As Exception
            _isLoading = False
            Console.WriteLine($"Auto-load error: {ex.Message}")
        End Try
    End Sub

    Private Sub AudioService_LevelChanged(buttonNumber As Integer, level As Single)
        Try
            ' Levels come from the playback thread: the meter is set on the UI thread, and the
            ' playback thread does not wait for it.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New Action(Sub() AudioService_LevelChanged(buttonNumber, level)))
                Return
            End If

            ' Update per-track VU meter
            If buttonNumber > 0 AndAlso buttonNumber <= mixerVuMeters.Count Then
                ' buttonNumber is 1-based, so pad 1 drives mixerVuMeters(0); numbers outside 1 to
                ' the meter count are ignored.
                mixerVuMeters(buttonNumber - 1).Level = level
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets the master meter directly; it stays Nothing until CreateMixerTable has built the master
    ''' strip, and errors are swallowed.
    ''' </summary>
    Private Sub AudioService_MasterLevelChanged(level As Single)
        Try

            ' Update master VU meter
            If masterVuMeter IsNot Nothing Then
                masterVuMeter.Level = level
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' IsPlaying refreshes the badge strip and the listed persisted properties trigger AutoSave.
    ''' Any other property, such as ElapsedTime set by the pad timer, is ignored, so the 100 ms
    ''' ticks never cause a save.
    ''' </summary>
    Private Sub ViewModel_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "IsPlaying" Then
            UpdateLCDDisplay()
        ElseIf e.PropertyName = "VolumeDb" OrElse
               e.PropertyName = "IsRepeatEnabled" OrElse
               e.PropertyName = "IsFadeOutEnabled" OrElse
               e.PropertyName = "AutoChain" OrElse
               e.PropertyName = "IsLooping" OrElse
               e.PropertyName = "SoundPath" OrElse
               e.PropertyName = "SoundName" Then
            AutoSave()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the top-bar widgets at their right-edge offsets and the mixer at 35% of the client
    ''' height, then lays out the strips again. Each control is checked for Nothing because Resize
    ''' can fire before SetupUI has created it.
    ''' </summary>
    Private Sub MainForm_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            If masterVuMeter IsNot Nothing AndAlso masterVuMeter.Parent IsNot Nothing Then
                masterVuMeter.Parent.Padding = New Padding(5, 5, 5, 35)
            End If
        Catch
        End Try

        ' Resize icons and components for 1400px min width
        If activeBadgesPanel IsNot Nothing Then activeBadgesPanel.Width = Me.ClientSize.Width - 280 - 215
        If clockLabel IsNot Nothing Then clockLabel.Left = Me.ClientSize.Width - 170
        If lblSaveIndicator IsNot Nothing Then lblSaveIndicator.Left = Me.ClientSize.Width - 215

        If mainMixerPanel IsNot Nothing Then
            ' An 800 px client height gives a 280 px mixer.
            mainMixerPanel.Height = Me.ClientSize.Height * 0.35
        End If

        ' Reorganisation dynamique des faders selon la largeur disponible

        RearrangeMixer()
    End Sub

    ''' <summary>
    ''' Lays the 50 strips out in two rows of 25 fitted to the mixer panel. Column spacing is the
    ''' usable width divided by 25, never below 50 px, and fader height is half the panel height
    ''' minus 104, clamped to 80..200. A 1300 x 500 panel gives width 1260 and spacing 50 (1260 / 25
    ''' = 50.4), then 210 and a fader height of 146; the row height is 12 + 16 + 146 + 16 + 20 =
    ''' 210, so the second row starts at y 220.
    ''' </summary>
    Private Sub RearrangeMixer()
        If mixerPanel IsNot Nothing Then
            ' Boutons par rangée
            Dim buttonsPerRow As Integer = 25
            ' Espace disponible en hauteur
            Dim availableHeight = CInt(mixerPanel.Height / 2) - 40  ' 1/2 de la hauteur du panel, moins la marge de titre total
            ' Hauteur du fader: 'availableHeight' moins les sous-titres et labels, mais entre 80 et 200
            Dim trackHeight As Integer = Math.Max(80, Math.Min(200, availableHeight - 64))
            ' Espace total disponible en largeur (avec marge)
            Dim availableWidth As Integer = mixerPanel.Width - 40  ' 20px de marge de chaque côté
            ' Largeur minimale souhaitée par bouton (Fader + VUMeter)
            Dim minWidthPerButton As Integer = 50
            Dim buttonSpacing As Integer = Math.Max(minWidthPerButton, CInt(availableWidth / buttonsPerRow))

            Dim startX As Integer = 20
            Dim startY As Integer = 10
            Dim titleNumHeight As Integer = 12
            Dim titleHeight As Integer = 16
            Dim numHeight As Integer = 16
            Dim rowTotalHeight As Integer = titleNumHeight + titleHeight + trackHeight + numHeight + 20

            For i As Integer = 0 To BUTTON_COUNT - 1
                If i < mixerTrackBars.Count Then
                    Dim fader = mixerTrackBars(i)
                    Dim meter = mixerVuMeters(i)
                    Dim numTop = mixerNumLabelsTop(i)
                    Dim numBottom = mixerNumLabelsBottom(i)
                    ' Pads 1 to 25 go on row 0 and pads 26 to 50 on row 1; pad 30 (i = 29) sits in
                    ' column 4 of the second row.
                    Dim row = If(i >= buttonsPerRow, 1, 0)
                    Dim colIndex = i Mod buttonsPerRow
                    Dim x = startX + colIndex * buttonSpacing
                    Dim y = startY + (row * rowTotalHeight)

                    ' Le numéro TOP
                    numTop.Left = x
                    numTop.Width = buttonSpacing
                    numTop.Top = y

                    If i < mixerTitleLabels.Count Then
                        Dim lblTitle = mixerTitleLabels(i)
                        lblTitle.Left = x
                        lblTitle.Width = buttonSpacing - 4
                        lblTitle.Top = y + titleNumHeight + 2
                        lblTitle.Size = New Size(buttonSpacing - 4, titleHeight)
                    End If

                    ' Le trackbar et vumeter
                    fader.Left = x
                    fader.Height = trackHeight
                    fader.Top = y + titleNumHeight + titleHeight + 10
                    meter.Left = fader.Right + 2
                    meter.Height = trackHeight
                    meter.Top = fader.Top
                    ' Le numéro BOTTOM
                    numBottom.Left = x
                    ' The bottom number spans fader, gap and meter: 35 + 2 + 10 = 47 px with the
                    ' default widths.
                    numBottom.Width = fader.Width + meter.Width + 2
                    numBottom.Top = fader.Bottom + 5
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gives a pad with a sound the first 12 characters of its name, so "Morning_Intro_Long"
    ''' becomes "Morning_Intr", and an empty pad "PAD n". The loop stops at the smaller of 50 and
    ''' the view-model count, and exceptions are swallowed.
    ''' </summary>
    Private Sub UpdateMixerTitles()
        Try
            For i As Integer = 0 To Math.Min(BUTTON_COUNT - 1, panelModel.Boutons.Count - 1)
                If i < mixerTitleLabels.Count Then
                    Dim titleLabel = mixerTitleLabels(i)
                    Dim vm = panelModel.Boutons(i)
                    If vm.HasSound AndAlso Not String.IsNullOrEmpty(vm.SoundName) Then
                        ' Afficher le nom du son
                        titleLabel.Text = vm.SoundName.Substring(0, Math.Min(12, vm.SoundName.Length))
                    Else
                        ' Aucun son assigné
                        titleLabel.Text = "PAD " & (i + 1).ToString()
                    End If
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The header joins the translated mixer caption with the preset name in upper case, so preset
    ''' Morning shows "PRESET : MORNING". Nothing happens until both the label and PresetManager
    ''' exist.
    ''' </summary>
    Private Sub UpdateMixerHeader()
        If lblMixer IsNot Nothing AndAlso presets IsNot Nothing Then
            lblMixer.Text = $"{localizer.Translate("LBL_MIXER")} - PRESET : {presets.CurrentPresetName.ToUpper()}"
        End If
    End Sub

    ''' <summary>
    ''' Pushes a loaded model into the controls: the master fader, each pad's text, font, flags,
    ''' colour and duration, each fader position, and finally the mixer titles. A zero duration is
    ''' read from the file; if that fails the pad shows 00:00. Both callers keep _isLoading set
    ''' while this runs, so the property changes it causes do not autosave.
    ''' </summary>
    Private Sub UpdateUIFromViewModel()
        If masterPanel IsNot Nothing Then
            ' The master fader is found by type among masterPanel's children, since no field holds
            ' it.
            Dim masterFader = masterPanel.Controls.OfType(Of MixerFader)().FirstOrDefault()
            If masterFader IsNot Nothing Then
                masterFader.Value = panelModel.MasterVolumeDb
            End If
        End If

        For Each viewModel In panelModel.Boutons
            If viewModel.Button IsNot Nothing Then
                If TypeOf viewModel.Button Is PadButton Then
                    Dim padBtn As PadButton = CType(viewModel.Button, PadButton)
                    If viewModel.HasSound Then
                        padBtn.TitleText = viewModel.SoundName
                        padBtn.Font = FontService.CreateAgencyFont(14, FontStyle.Bold)
                        padBtn.HasSound = True
                        padBtn.IsRepeatEnabled = viewModel.IsRepeatEnabled
                        padBtn.IsFadeOutEnabled = viewModel.IsFadeOutEnabled
                        viewModel.ContainerPanel.BackColor = ABLETON_DARK

                        If viewModel.Duration = TimeSpan.Zero Then
                            Try
                                Using reader As New NAudio.Wave.AudioFileReader(viewModel.SoundPath)
                                    viewModel.Duration = reader.TotalTime
                                End Using
                            Catch
                            End Try
                        End If

                        padBtn.TimeText = viewModel.Duration.ToString("mm\:ss")

                    Else
                        padBtn.TitleText = "PAD " & viewModel.Number.ToString()
                        padBtn.TimeText = "00:00"
                        padBtn.Font = FontService.CreateAgencyFont(12, FontStyle.Regular)
                        padBtn.HasSound = False
                        padBtn.IsRepeatEnabled = False
                        padBtn.IsFadeOutEnabled = False
                        viewModel.ContainerPanel.BackColor = ABLETON_BG
                    End If
                Else
                    viewModel.Button.Text = If(viewModel.HasSound, viewModel.SoundName, $"PAD {viewModel.Number}")
                End If
            End If

            If viewModel.VolumeLabel IsNot Nothing Then
                viewModel.VolumeLabel.Text = $"{viewModel.VolumeDb} dB"
            End If

            If viewModel.VolumeTrackBar IsNot Nothing Then
                ' VolumeTrackBar may hold a standard TrackBar or a MixerFader, and each is set
                ' through its own Value property.
                Dim tb = TryCast(viewModel.VolumeTrackBar, TrackBar)
                If tb IsNot Nothing Then
                    tb.Value = viewModel.VolumeDb
                Else
                    Dim mf = TryCast(viewModel.VolumeTrackBar, MixerFader)
                    If mf IsNot Nothing Then
                        mf.Value = viewModel.VolumeDb
                    End If
                End If
            End If
        Next
        UpdateMixerTitles()
    End Sub

    ''' <summary>
    ''' Matches the badge strip to playback: a pad that starts playing gets a badge, playing pads
    ''' get their elapsed time updated, and stopped pads lose their badge, which is disposed. When
    ''' the last badge goes, the placeholder is recreated and stored in Tag again. Every running pad
    ''' timer calls this on each 100 ms tick, so with three pads playing it runs about 30 times a
    ''' second.
    ''' </summary>
    Private Sub UpdateLCDDisplay()
        For Each viewModel In panelModel.Boutons
            If viewModel.IsPlaying Then

                If Not activeBadges.ContainsKey(viewModel.Number) Then
                    ' Suppression explicite du label vide (AUCUN SON) s'il existe
                    If activeBadgesPanel.Tag IsNot Nothing Then
                        ' A non-Nothing Tag means the placeholder is showing: it is removed, its
                        ' font and the label are disposed, and Tag is cleared so later calls skip
                        ' this step.
                        activeBadgesPanel.Controls.Remove(CType(activeBadgesPanel.Tag, Label))
                        CType(activeBadgesPanel.Tag, Label).Font.Dispose()
                        CType(activeBadgesPanel.Tag, Label).Dispose()
                        activeBadgesPanel.Tag = Nothing
                    End If

                    ' Création du badge dynamique
                    Dim badge As New ActiveTrackBadge(viewModel.Number, viewModel.SoundName, viewModel.Duration)
                    activeBadges.Add(viewModel.Number, badge)
                    activeBadgesPanel.Controls.Add(badge)
                End If

                ' Mise à jour temporelle
                If activeBadges.ContainsKey(viewModel.Number) Then
                    activeBadges(viewModel.Number).UpdateElapsedTime(viewModel.ElapsedTime)
                End If

            Else
                ' Suppression du badge si le son est terminé
                If activeBadges.ContainsKey(viewModel.Number) Then
                    activeBadgesPanel.Controls.Remove(activeBadges(viewModel.Number))
                    activeBadges(viewModel.Number).Dispose()
                    activeBadges.Remove(viewModel.Number)
                End If
            End If
        Next

        ' Ajout du label par défaut s'il n'y a aucun son
        If activeBadges.Count = 0 AndAlso activeBadgesPanel.Tag Is Nothing Then
            ' Recreated with the name lblNoSound, the name ApplyTranslations searches for to
            ' retranslate it.
            Dim lblNoSound As New Label() With {
            .Name = "lblNoSound",
            .Text = localizer.Translate("LBL_NO_SOUND") & vbCrLf & "Jingle Machine v1.5.0",
            .ForeColor = Color.FromArgb(100, 120, 100),
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .Size = New Size(activeBadgesPanel.Width - 10, 75),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Location = New Point(10, 0),
            .BackColor = Color.Transparent
        }
            activeBadgesPanel.Controls.Add(lblNoSound)
            activeBadgesPanel.Tag = lblNoSound
        End If
    End Sub

    ''' <summary>
    ''' Starts a 100 ms countdown for a pad, replacing any timer it already has. Duration is read
    ''' from the file if still zero, and ElapsedTime restarts at zero.
    ''' </summary>
    Private Sub StartPadTimer(viewModel As JingleButtonViewModel)
        Try
            ' Stopping first keeps one timer per pad when a pad is restarted while a timer still
            ' exists.
            StopPadTimer(viewModel.Number)

            ' If the file cannot be read here, the exception skips the whole timer setup and is
            ' only written to the console.
            If viewModel.Duration = TimeSpan.Zero Then
                Using reader As New NAudio.Wave.AudioFileReader(viewModel.SoundPath)
                    viewModel.Duration = reader.TotalTime
                End Using
            End If

            viewModel.ElapsedTime = TimeSpan.Zero

            Dim padTimer As New Timer With {.Interval = 100}
            ' Each tick adds a fixed 100 ms to ElapsedTime and shows Duration minus ElapsedTime,
            ' floored at zero: a 30-second sound shows 00:29 after the first tick. Once IsPlaying
            ' turns False the timer removes itself and the pad shows the full duration again.
            AddHandler padTimer.Tick, Sub(s, e)
                                          If viewModel.IsPlaying Then
                                              viewModel.ElapsedTime = viewModel.ElapsedTime.Add(TimeSpan.FromMilliseconds(100))

                                              Dim remainingTime As TimeSpan = viewModel.Duration - viewModel.ElapsedTime
                                              If remainingTime <= TimeSpan.Zero Then remainingTime = TimeSpan.Zero

                                              If TypeOf viewModel.Button Is PadButton Then
                                                  CType(viewModel.Button, PadButton).TimeText =
                                                      remainingTime.ToString("mm\:ss")
                                                  viewModel.Button.Invalidate()
                                              End If

                                              UpdateLCDDisplay()
                                          Else
                                              StopPadTimer(viewModel.Number)
                                              If TypeOf viewModel.Button Is PadButton Then
                                                  CType(viewModel.Button, PadButton).TimeText =
                                                      viewModel.Duration.ToString("mm\:ss")
                                                  viewModel.Button.Invalidate()
                                              End If
                                              UpdateLCDDisplay()
                                          End If
                                      End Sub

            ' Assigned through the indexer rather than Add, so an existing key is overwritten
            ' instead of throwing.
            padTimers(viewModel.Number) = padTimer
            padTimer.Start()
        Catch ex As Exception
            Console.WriteLine("Timer Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing for a pad without a timer; otherwise stops, disposes and forgets it. It is also
    ''' called from inside the timer's own Tick handler.
    ''' </summary>
    Private Sub StopPadTimer(padNumber As Integer)
        If padTimers.ContainsKey(padNumber) Then
            padTimers(padNumber).Stop()
            padTimers(padNumber).Dispose()
            padTimers.Remove(padNumber)
        End If
    End Sub

    ''' <summary>
    ''' Catches the pad shortcuts at form level, before the focused control handles the key. keyData
    ''' is split into key code and modifier bits, and the number-row keys map to positions 0..9,
    ''' with 0 as the tenth pad of a bank. A shortcut for a pad with a sound toggles playback and
    ''' returns True to consume the key; any other key goes to the base class.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim keyCode As Keys = (keyData And Keys.KeyCode)
        Dim modifiers As Keys = (keyData And Keys.Modifiers)

        ' Raccourcis clavier pour lecture/arrêt
        Dim digit As Integer = -1

        ' Only the number-row keys D0 to D9 are mapped; numeric keypad keys fall through.
        Select Case keyCode
            Case Keys.D1 : digit = 0
            Case Keys.D2 : digit = 1
            Case Keys.D3 : digit = 2
            Case Keys.D4 : digit = 3
            Case Keys.D5 : digit = 4
            Case Keys.D6 : digit = 5
            Case Keys.D7 : digit = 6
            Case Keys.D8 : digit = 7
            Case Keys.D9 : digit = 8
            Case Keys.D0 : digit = 9
        End Select

        If digit >= 0 Then
            Dim padIndex As Integer = -1
            ' Only these exact modifier sets select a bank. Other combinations, such as
            ' Ctrl+Shift, leave padIndex at -1 and the key passes on. The mapping must match the
            ' KeyboardShortcut labels set in CreateJingleButtons.
            Select Case modifiers
                Case Keys.None : padIndex = digit ' 0..9  -> Pads 1..10
                Case Keys.Alt : padIndex = 10 + digit ' 10..19 -> Pads 11..20
                Case Keys.Control : padIndex = 20 + digit ' 20..29 -> Pads 21..30
                Case Keys.Shift : padIndex = 30 + digit ' 30..39 -> Pads 31..40
                Case Keys.Control Or Keys.Alt : padIndex = 40 + digit ' 40..49 -> Pads 41..50
            End Select

            ' Alt+0 gives digit 9 and padIndex 19, so pad 20 toggles; a shortcut for an empty pad
            ' is not consumed.
            If padIndex >= 0 AndAlso padIndex < panelModel.Boutons.Count Then
                Dim vm = panelModel.Boutons(padIndex)
                If vm.HasSound Then
                    If vm.IsPlaying Then
                        audioPlayer.StopSound(vm.Number)
                    Else
                        PlaySound(vm)
                    End If
                    Return True
                End If
            End If
        End If

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Applies the new language and writes settings.ini so the choice survives a restart.
    ''' </summary>
    Private Sub CmbLanguage_SelectedIndexChanged(sender As Object, e As EventArgs)
        If cmbLanguage.SelectedItem IsNot Nothing Then
            localizer.CurrentLanguage = cmbLanguage.SelectedItem.ToString()
            ApplyTranslations()
            SaveSettings()
        End If
    End Sub

    ''' <summary>
    ''' Relabels every control that carries translated text: the save and load buttons found by
    ''' name, the mixer header, the placeholder if showing, the master caption and the pad menus.
    ''' The placeholder is looked up by name because UpdateLCDDisplay may have replaced it since
    ''' SetupUI.
    ''' </summary>
    Private Sub ApplyTranslations()
        Dim btnSave = topPanel.Controls.Find("btnSave", True).FirstOrDefault()
        If btnSave IsNot Nothing Then btnSave.Text = localizer.Translate("BTN_SAVE")

        Dim btnLoad = topPanel.Controls.Find("btnLoad", True).FirstOrDefault()
        If btnLoad IsNot Nothing Then btnLoad.Text = localizer.Translate("BTN_LOAD")

        UpdateMixerHeader()

        Dim lblNoSound = activeBadgesPanel.Controls.Find("lblNoSound", True).FirstOrDefault()
        If lblNoSound IsNot Nothing Then
            lblNoSound.Text = localizer.Translate("LBL_NO_SOUND") & vbCrLf & "Jingle Machine v1.5.0"
        End If

        UpdateMasterLabel()
        UpdateButtonsUI()
    End Sub

    ''' <summary>
    ''' Finds the master caption by scanning masterPanel's child panels for a label whose text
    ''' contains MASTER, then puts the translation in its place. Later calls find it again only if
    ''' the current translation still contains MASTER.
    ''' </summary>
    Private Sub UpdateMasterLabel()
        For Each ctrl As Control In masterPanel.Controls
            If TypeOf ctrl Is Panel Then
                For Each subCtrl As Control In ctrl.Controls
                    If TypeOf subCtrl Is Label AndAlso subCtrl.Text.Contains("MASTER") Then
                        subCtrl.Text = localizer.Translate("LBL_MASTER")
                        Exit Sub
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Menu items are translated by position, in the order change, options, remove set in
    ''' CreateJingleButtons; menus with fewer than three items are left alone.
    ''' </summary>
    Private Sub UpdateButtonsUI()
        For Each vm In panelModel.Boutons
            ' Update context menus
            If vm.Button IsNot Nothing AndAlso vm.Button.ContextMenuStrip IsNot Nothing Then
                Dim menu = vm.Button.ContextMenuStrip
                If menu.Items.Count >= 3 Then
                    menu.Items(0).Text = localizer.Translate("BTN_CHANGE")
                    menu.Items(1).Text = localizer.Translate("BTN_OPTIONS")
                    menu.Items(2).Text = localizer.Translate("BTN_REMOVE")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Overwrites settings.ini beside the executable with a [Settings] section holding only the
    ''' language line; write errors are swallowed.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            Dim iniPath = IO.Path.Combine(Application.StartupPath, "settings.ini")
            Using writer As New IO.StreamWriter(iniPath)
                writer.WriteLine("[Settings]")
                writer.WriteLine("Language=" & localizer.CurrentLanguage)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads settings.ini line by line; Substring(9) drops the nine characters of "Language=", and
    ''' the value is used only if it is a supported language. When this changes the combo box
    ''' selection, its handler also applies translations and rewrites the file. Translations are
    ''' applied whenever the file exists, and a missing file keeps the default language.
    ''' </summary>
    Private Sub LoadSettings()
        Try
            Dim iniPath = IO.Path.Combine(Application.StartupPath, "settings.ini")
            If IO.File.Exists(iniPath) Then
                For Each line In IO.File.ReadAllLines(iniPath)
                    If line.StartsWith("Language=") Then
                        Dim lang = line.Substring(9).Trim()
                        If localizer.SupportedLanguages.Contains(lang) Then
                            localizer.CurrentLanguage = lang
                            If cmbLanguage IsNot Nothing Then
                                cmbLanguage.SelectedItem = lang
                            End If
                        End If
                    End If
                Next
                ApplyTranslations()
            End If
        Catch
        End Try
    End Sub

End Class
