' Holds the state of one jingle pad and reports every change through PropertyChanged, so bound UI
' can refresh from the model. Each setter compares the new value with the stored one and raises
' events only when they differ. Setters also raise events for the derived values that depend on
' them: HasSound follows SoundPath, and EffectiveVolume follows both volume settings.
' PanelViewModel fills these pads when loading, reads HasSound, and calls Reset to clear a pad.
Imports System.ComponentModel
Imports JingleMachine.Controls
Imports System.Drawing

Namespace Models
Public Class JingleButtonViewModel
    Implements INotifyPropertyChanged

    ' JingleButtonViewModel.vb - MODÈLE DE DONNÉES PURES POUR UN BOUTON

    ' Événement pour notifier les changements aux UI
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' === COMPOSANTS UI ASSIGNÉS ===
    Public Property ContainerPanel As Panel ' Container principal du bouton
    ''' <summary>
    ''' Of the assigned controls, only Button is read inside this class, by the IsPlaying setter;
    ''' the others are only stored here.
    ''' </summary>
    Public Property Button As ModernButton
    Public Property VolumeTrackBar As Control
    Public Property VolumeLabel As Label
    Public Property AutoCheckBox As CheckBox
    Public Property LoopCheckBox As CheckBox

    Private _number As Integer
    Public Property Number() As Integer
        Get
            Return _number
        End Get
        Set(ByVal value As Integer)
            ' An equal value raises nothing, so setting the same value again causes no redundant
            ' refresh in listeners.
            If _number <> value Then
                _number = value
                OnPropertyChanged("Number")
            End If
        End Set
    End Property

    Private _soundPath As String = ""
    Public Property SoundPath() As String
        Get
            Return _soundPath
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and "" as equal, so assigning Nothing over ""
            ' changes nothing and raises no event.
            If _soundPath <> value Then
                _soundPath = value
                OnPropertyChanged("SoundPath")
                ' HasSound has no setter and is computed from _soundPath, so its change must be
                ' announced here.
                OnPropertyChanged("HasSound")
            End If
        End Set
    End Property

    Private _soundName As String = ""
    Public Property SoundName() As String
        Get
            Return _soundName
        End Get
        Set(ByVal value As String)
            If _soundName <> value Then
                _soundName = value
                OnPropertyChanged("SoundName")
            End If
        End Set
    End Property

    Private _volumeDb As Integer = 0
    Public Property VolumeDb() As Integer
        Get
            Return _volumeDb
        End Get
        Set(ByVal value As Integer)
            If _volumeDb <> value Then
                ' The value is clamped to the range -60 to 0 dB after the comparison, so 5 is
                ' stored as 0 and -75 as -60.
                _volumeDb = Math.Max(-60, Math.Min(0, value))
                OnPropertyChanged("VolumeDb")
                ' EffectiveVolume sums this value with MasterVolumeDb, so a change to either one
                ' announces it.
                OnPropertyChanged("EffectiveVolume")
            End If
        End Set
    End Property

    Private _masterVolumeDb As Integer = 0
    Public Property MasterVolumeDb() As Integer
        Get
            Return _masterVolumeDb
        End Get
        Set(ByVal value As Integer)
            If _masterVolumeDb <> value Then
                ' The master gain uses the same -60 to 0 dB clamp as the pad volume.
                _masterVolumeDb = Math.Max(-60, Math.Min(0, value))
                OnPropertyChanged("MasterVolumeDb")
                OnPropertyChanged("EffectiveVolume")
            End If
        End Set
    End Property

    Private _autoChain As Boolean = False
    Public Property AutoChain() As Boolean
        Get
            Return _autoChain
        End Get
        Set(ByVal value As Boolean)
            If _autoChain <> value Then
                _autoChain = value
                OnPropertyChanged("AutoChain")
            End If
        End Set
    End Property

    Private _isLooping As Boolean = False
    Public Property IsLooping() As Boolean
        Get
            Return _isLooping
        End Get
        Set(ByVal value As Boolean)
            If _isLooping <> value Then
                _isLooping = value
                OnPropertyChanged("IsLooping")
            End If
        End Set
    End Property

    Private _duration As TimeSpan = TimeSpan.Zero
    Public Property Duration() As TimeSpan
        Get
            Return _duration
        End Get
        Set(ByVal value As TimeSpan)
            If _duration <> value Then
                _duration = value
                OnPropertyChanged("Duration")
            End If
        End Set
    End Property

    Private _elapsedTime As TimeSpan = TimeSpan.Zero
    Public Property ElapsedTime() As TimeSpan
        Get
            Return _elapsedTime
        End Get
        Set(ByVal value As TimeSpan)
            If _elapsedTime <> value Then
                _elapsedTime = value
                OnPropertyChanged("ElapsedTime")
            End If
        End Set
    End Property

    Private _isPlaying As Boolean = False
    Public Property IsPlaying() As Boolean
        Get
            Return _isPlaying
        End Get
        Set(ByVal value As Boolean)
            If _isPlaying <> value Then
                _isPlaying = value
                OnPropertyChanged("IsPlaying")
                ' Seulement mettre à jour Button, ne pas recalculer VU-mètre ici
                If Button IsNot Nothing Then
                    ' Button stays Nothing until the UI assigns it; until then only the event
                    ' fires.
                    Button.IsPlaying = value
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property HasSound() As Boolean
        Get
            ' LoadFromFile applies the saved volume and modes only when this is True.
            Return Not String.IsNullOrEmpty(_soundPath)
        End Get
    End Property

    Public ReadOnly Property EffectiveVolume() As Integer
        Get
            ' The sum is clamped again: a pad at -40 dB with a master at -30 dB gives -70, which
            ' is returned as -60. Both inputs lie between -60 and 0, so the sum cannot overflow.
            Return Math.Max(-60, Math.Min(0, _volumeDb + _masterVolumeDb))
        End Get
    End Property

#Region "PLAYBACK MODES"
    Private _isRepeatEnabled As Boolean = False
    Public Property IsRepeatEnabled() As Boolean
        Get
            Return _isRepeatEnabled
        End Get
        Set(ByVal value As Boolean)
            If _isRepeatEnabled <> value Then
                _isRepeatEnabled = value
                OnPropertyChanged("IsRepeatEnabled")
            End If
        End Set
    End Property

    Private _isFadeOutEnabled As Boolean = False
    Public Property IsFadeOutEnabled() As Boolean
        Get
            Return _isFadeOutEnabled
        End Get
        Set(ByVal value As Boolean)
            If _isFadeOutEnabled <> value Then
                _isFadeOutEnabled = value
                OnPropertyChanged("IsFadeOutEnabled")
            End If
        End Set
    End Property
#End Region

    Public Sub New(ByVal number As Integer)
        ' Going through the setter means a number of 0 matches the default _number and raises
        ' nothing. No handler can be attached during construction anyway.
        Me.Number = number
    End Sub

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        ' The name passed in must match the property name exactly, or bindings listening for that
        ' property will not refresh.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' This clears settings and state but keeps Number, the panel's MasterVolumeDb and the UI
    ''' control references. Setting IsPlaying to False here also stops the button's playing
    ''' display.
    ''' </summary>
    Public Sub Reset()
        ' Each reset goes through its setter, so events fire only for values that actually change.
        ' Clearing SoundPath also announces HasSound.
        SoundPath = ""
        SoundName = ""
        VolumeDb = 0
        AutoChain = False
        IsLooping = False
        IsPlaying = False
        IsRepeatEnabled = False
        IsFadeOutEnabled = False
        Duration = TimeSpan.Zero
        ElapsedTime = TimeSpan.Zero
    End Sub

    Public Overrides Function ToString() As String
        ' For example, a pad 3 holding intro at -2 dB under a -10 dB master gives "Pad 3: intro
        ' (-12 dB)". A pad without a path shows "Empty", even if SoundName is set.
        Return $"Pad {Number}: {If(HasSound, SoundName, "Empty")} ({EffectiveVolume} dB)"
    End Function
End Class
End Namespace
