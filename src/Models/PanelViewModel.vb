Imports System.ComponentModel
Imports System.IO
Imports Newtonsoft.Json

Namespace Models
''' <summary>
''' A panel of pads with JSON save and load. IsDirty tracks changes made since the last successful
''' save or load.
''' </summary>
Public Class PanelViewModel
    Implements INotifyPropertyChanged

    ' === PROPRIÉTÉS PANEL ===
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _titre As String = "Nouveau Panel"
    Public Property Titre() As String
        Get
            Return _titre
        End Get
        Set(ByVal value As String)
            If _titre <> value Then
                _titre = value
                OnPropertyChanged("Titre")
                IsDirty = True
            End If
        End Set
    End Property

    Private _dossier As String = "./sounds/"
    Public Property Dossier() As String
        Get
            Return _dossier
        End Get
        Set(ByVal value As String)
            If _dossier <> value Then
                _dossier = value
                OnPropertyChanged("Dossier")
                IsDirty = True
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
                ' Unlike the pad property, this value is not clamped here.
                _masterVolumeDb = value
                OnPropertyChanged("MasterVolumeDb")
                IsDirty = True
            End If
        End Set
    End Property

    ' Pour savoir si le panel a été modifié depuis la dernière sauvegarde
    Private _isDirty As Boolean = False
    Public Property IsDirty() As Boolean
        Get
            Return _isDirty
        End Get
        Set(ByVal value As Boolean)
            If _isDirty <> value Then
                _isDirty = value
                OnPropertyChanged("IsDirty")
            End If
        End Set
    End Property

    ' === COLLECTION DES BOUTONS ===
    Public Property Boutons() As List(Of JingleButtonViewModel)

    ' === CONSTRUCTEUR ===
    Public Sub New()
        ' Starts empty. Loading only fills pads that already exist, so the caller must add them
        ' first.
        Boutons = New List(Of JingleButtonViewModel)
    End Sub

    ' === SAUVEGARDE ===
    Public Function SaveToFile(ByVal filePath As String, Optional ByVal presetName As String = Nothing) As Boolean
        Try
            ' Créer le dossier parent s'il n'existe pas
            Dim parentDir As String = Path.GetDirectoryName(filePath)
            ' A bare file name gives an empty parent directory: the file goes to the current one.
            If parentDir <> "" AndAlso Not Directory.Exists(parentDir) Then
                Directory.CreateDirectory(parentDir)
            End If

            ' Utiliser le nom du preset pour le dossier parent dans le JSON
            Dim dossierParent As String = If(presetName, Path.GetFileNameWithoutExtension(filePath))

            ' Créer l'objet PanelData
            Dim data As New PanelData With {
                .Titre = Me.Titre,
                .Dossier = dossierParent,
                .MasterVolumeDb = Me.MasterVolumeDb,
                .Boutons = New List(Of ButtonData)
            }

            ' Ajouter tous les boutons
            For i = 0 To Me.Boutons.Count - 1
                Dim bouton = Me.Boutons(i)
                ' Only the file name of each sound is stored, giving for example
                ' Sounds\Morning\intro.mp3. No file is copied, so the sound must already sit there
                ' under the startup folder for loading to find it.
                data.Boutons.Add(New ButtonData With {
                    .Index = i + 1,
                    .Nom = If(String.IsNullOrEmpty(bouton.SoundPath), "", Path.GetFileName(bouton.SoundPath)),
                    .CheminRelatif = If(String.IsNullOrEmpty(bouton.SoundPath), "", Path.Combine("Sounds", dossierParent, Path.GetFileName(bouton.SoundPath))),
                    .VolumeDb = bouton.VolumeDb,
                    .Auto = bouton.AutoChain,
                    .IsLooping = bouton.IsLooping,
                    .IsRepeatEnabled = bouton.IsRepeatEnabled,
                    .IsFadeOutEnabled = bouton.IsFadeOutEnabled
                })
            Next

            ' Sérialiser en JSON
            Dim json = JsonConvert.SerializeObject(data, Formatting.Indented)
            File.WriteAllText(filePath, json)

            ' Cleared only after the write has succeeded.
            Me.IsDirty = False
            Return True

        Catch ex As Exception
            ' The exception is swallowed and the caller sees only False.
            Console.WriteLine($"Erreur sauvegarde: {ex.Message}")
            Return False
        End Try
    End Function

    ' === CHARGEMENT ===
    Public Function LoadFromFile(ByVal filePath As String) As Boolean
        Try
            Dim json = File.ReadAllText(filePath)
            Dim data = JsonConvert.DeserializeObject(Of PanelData)(json)
            ' An empty file, one containing "null" or one without Boutons returns False before
            ' any pad is reset.
            If data?.Boutons Is Nothing Then Return False

            ' Remettre tous les boutons à zéro une fois le fichier lu et analysé: un fichier
            ' illisible laisse les boutons tels quels
            ResetAll()

            ' Charger les propriétés du panel
            Me.Titre = data.Titre
            Me.Dossier = data.Dossier
            ' Stored without clamping and not copied to the pads' MasterVolumeDb.
            Me.MasterVolumeDb = data.MasterVolumeDb

            ' Charger SEULEMENT les boutons avec des fichiers sons
            For i = 0 To data.Boutons.Count - 1
                Dim boutonData = data.Boutons(i)
                ' Utiliser boutonData.Index s'il est renseigné, sinon la position dans la liste
                Dim buttonIndex = If(boutonData.Index > 0, boutonData.Index - 1, i)
                ' Entries beyond the existing pads are ignored.
                If buttonIndex >= 0 AndAlso buttonIndex < Me.Boutons.Count Then
                    Dim bouton = Me.Boutons(buttonIndex)
                    ' Charger le fichier son seulement s'il existe et n'est pas vide
                    If Not String.IsNullOrEmpty(boutonData.Nom) Then
                        ' Dossier par défaut Jingle Machine
                        Dim dossierName As String = If(String.IsNullOrEmpty(data.Dossier) OrElse data.Dossier = "./sounds/",
                                                       "Jingle Machine",
                                                       data.Dossier)
                        Dim soundPath As String = ""

                        ' Essayer d'abord avec le chemin relatif s'il existe
                        If Not String.IsNullOrEmpty(boutonData.CheminRelatif) Then
                            ' CheminRelatif wins over Dossier. It resolves against the application
                            ' folder, not the preset file's folder.
                            soundPath = Path.Combine(Application.StartupPath, boutonData.CheminRelatif)
                        Else
                            ' Fallback: reconstruire le chemin
                            soundPath = Path.Combine(Application.StartupPath, "Sounds", dossierName, boutonData.Nom)
                        End If

                        If File.Exists(soundPath) Then
                            bouton.SoundPath = soundPath
                            bouton.SoundName = Path.GetFileNameWithoutExtension(boutonData.Nom)
                        Else
                            ' Fichier son manquant
                            Console.WriteLine($"Warning: Sound file missing for PAD {buttonIndex + 1}: {soundPath}")
                            ' This clears the pad, so the HasSound check below skips its settings.
                            bouton.Reset()
                        End If
                    End If

                    ' Charger les propriétés UNIQUEMENT si le bouton a un son valide
                    If bouton.HasSound Then
                        bouton.VolumeDb = boutonData.VolumeDb
                        bouton.AutoChain = boutonData.Auto
                        bouton.IsLooping = boutonData.IsLooping
                        bouton.IsRepeatEnabled = boutonData.IsRepeatEnabled
                        bouton.IsFadeOutEnabled = boutonData.IsFadeOutEnabled
                    End If
                End If
            Next

            ' This overrides the dirty flag set by ResetAll and by the setters above.
            Me.IsDirty = False
            Return True

        Catch ex As Exception
            Console.WriteLine($"Erreur chargement: {ex.Message}")
            Return False
        End Try
    End Function

    ' === RESET COMPLET ===
    Public Sub ResetAll()
        For Each bouton In Me.Boutons
            bouton.Reset()
        Next
        ' Clearing counts as a change, even when no pad had a sound.
        Me.IsDirty = True
    End Sub

    ' === COMPTAGE DES BOUTONS ASSIGNÉS ===
    Public Function CountAssignedButtons() As Integer
        Return Me.Boutons.Where(Function(b) b.HasSound).Count()
    End Function

    ' === MÉTHODE HELPER ===
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace
