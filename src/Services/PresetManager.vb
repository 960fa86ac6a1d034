' Keeps each preset's sound files in a folder under Sounds beside the executable, named after the
' preset, and hands out paths relative to the startup folder; preset definitions are the .json
' files in Presets. CurrentPresetName selects the active sound folder and is read each time a path
' is built, so it has to be set, directly or through SetCurrentPresetFromFileName, before sounds
' are copied or cleaned. MigrateOldSounds gathers files from older layouts into the default preset
' folder. CopySoundToPreset and ConsolidatePreset bring files into a preset folder and produce
' relative paths, while RemoveSoundFromPreset and CleanOrphanedSounds delete files and then any
' folder left empty. Most methods log errors and carry on, but CopySoundToPreset,
' GetCurrentPresetSoundsPath and GetAvailablePresets let exceptions reach the caller.
Imports System.Collections.Generic
Imports System.Linq
Imports System.IO

Namespace Services
    Public Class PresetManager
        ''' <summary>
        ''' Both folder names are relative to Application.StartupPath, and SOUNDS_DIR is also the
        ''' first segment of every relative sound path produced here.
        ''' </summary>
        Private Const SOUNDS_DIR As String = "Sounds"
        Private Const PRESETS_DIR As String = "Presets"

        ''' <summary>
        ''' The default equals the folder MigrateOldSounds moves old files into, so a fresh manager
        ''' points at the migrated sounds.
        ''' </summary>
        Public Property CurrentPresetName As String = "Jingle Machine"

        ''' <summary>
        ''' Obtenir le chemin du dossier sounds du preset actif
        ''' </summary>
        Public Function GetCurrentPresetSoundsPath() As String
            Dim soundsPath As String = Path.Combine(Application.StartupPath, SOUNDS_DIR, CurrentPresetName)

            If Not Directory.Exists(soundsPath) Then
                ' Reading the path has a side effect: for a preset "Live", CreateDirectory builds
                ' Sounds\Live under the startup folder, including a missing Sounds parent, so
                ' callers always get an existing folder back.
                Directory.CreateDirectory(soundsPath)
            End If

            Return soundsPath
        End Function

        ''' <summary>
        ''' Copier un fichier son dans le bon dossier du preset actif
        ''' Retourne le chemin relatif pour stockage dans JSON
        ''' </summary>
        Public Function CopySoundToPreset(sourcePath As String) As String
            If Not File.Exists(sourcePath) Then
                Throw New FileNotFoundException("Fichier source introuvable", sourcePath)
            End If

            Dim destinationFolder As String = GetCurrentPresetSoundsPath()
            Dim fileName As String = Path.GetFileName(sourcePath)
            Dim destinationPath As String = Path.Combine(destinationFolder, fileName)

            ' Gérer le cas où le fichier existe déjà
            If File.Exists(destinationPath) Then
                ' On a name clash the copy gets a timestamp with one-second resolution, so
                ' kick.wav becomes kick_yyyyMMdd_HHmmss.wav with the current values, and that new
                ' name is the one returned.
                Dim nameOnly As String = Path.GetFileNameWithoutExtension(sourcePath)
                Dim extension As String = Path.GetExtension(sourcePath)
                Dim timestamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
                fileName = $"{nameOnly}_{timestamp}{extension}"
                destinationPath = Path.Combine(destinationFolder, fileName)
            End If

            ' The returned form, such as Sounds\Live\kick.wav, is the same shape
            ' CleanOrphanedSounds rebuilds for its comparison, so the two must keep building it
            ' the same way.
            File.Copy(sourcePath, destinationPath, True)

            ' Retourner le chemin relatif pour JSON
            Return Path.Combine(SOUNDS_DIR, CurrentPresetName, fileName)
        End Function

        ''' <summary>
        ''' Supprimer un son du preset actif
        ''' </summary>
        Public Sub RemoveSoundFromPreset(relativePath As String)
            Try
                ' Path.Combine returns relativePath unchanged when it is already rooted, so
                ' absolute paths are accepted as well.
                Dim absolutePath As String = Path.Combine(Application.StartupPath, relativePath)

                If File.Exists(absolutePath) Then
                    File.Delete(absolutePath)
                    Console.WriteLine($"Fichier supprimé : {relativePath}")

                    ' Nettoyer le dossier s'il est vide
                    Dim folder As String = Path.GetDirectoryName(absolutePath)
                    ' Only the file's own folder is considered, and only files are counted;
                    ' Directory.Delete without recursion fails if subfolders remain, and that
                    ' error ends in the catch below.
                    If Directory.Exists(folder) AndAlso Directory.GetFiles(folder).Length = 0 Then
                        Directory.Delete(folder)
                        Console.WriteLine($"Dossier vide supprimé : {folder}")
                    End If
                End If
            Catch ex As Exception
                Console.WriteLine($"Erreur lors de la suppression : {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Nettoyer les fichiers orphelins non utilisés par aucun bouton
        ''' </summary>
        Public Sub CleanOrphanedSounds(usedFiles As List(Of String))
            ' usedFiles must hold paths in exactly the Sounds\Live\kick.wav form; List.Contains
            ' compares case-sensitively, so a path written any other way, or an absolute one,
            ' counts as unused and its file is deleted.
            Try
                Dim soundsFolder As String = GetCurrentPresetSoundsPath()

                If Not Directory.Exists(soundsFolder) Then Return

                Dim allFiles As String() = Directory.GetFiles(soundsFolder, "*.*")
                Dim deletedCount As Integer = 0

                For Each filePath In allFiles
                    ' With preset "Live", the file Sounds\Live\kick.wav under the startup folder
                    ' maps to the relative key Sounds\Live\kick.wav for the lookup.
                    Dim relativePath As String = Path.Combine(SOUNDS_DIR, CurrentPresetName, Path.GetFileName(filePath))

                    If Not usedFiles.Contains(relativePath) Then
                        File.Delete(filePath)
                        deletedCount += 1
                        Console.WriteLine($"Fichier orphelin supprimé : {relativePath}")
                    End If
                Next

                Console.WriteLine($"Nettoyage terminé : {deletedCount} fichier(s) supprimé(s)")

                ' Supprimer le dossier s'il est vide
                If Directory.GetFiles(soundsFolder).Length = 0 Then
                    ' The emptied preset folder is removed; the next call to
                    ' GetCurrentPresetSoundsPath recreates it.
                    Directory.Delete(soundsFolder)
                    Console.WriteLine($"Dossier preset vide supprimé : {CurrentPresetName}")
                End If

            Catch ex As Exception
                Console.WriteLine($"Erreur lors du nettoyage : {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Migration : Déplacer les fichiers des anciens dossiers vers le nouveau système
        ''' - Renomme "Default" en "Jingle Machine"
        ''' - Déplace les fichiers de la racine Sounds/ vers Sounds/Jingle Machine/
        ''' </summary>
        Public Sub MigrateOldSounds()
            Try
                Dim rootSoundsPath As String = Path.Combine(Application.StartupPath, SOUNDS_DIR)

                ' Créer Sounds s'il n'existe pas
                If Not Directory.Exists(rootSoundsPath) Then
                    Directory.CreateDirectory(rootSoundsPath)
                End If

                Dim defaultOldPath As String = Path.Combine(rootSoundsPath, "Default")
                Dim defaultNewPath As String = Path.Combine(rootSoundsPath, "Jingle Machine")

                ' 1. Migration de Default vers Jingle Machine
                If Directory.Exists(defaultOldPath) Then
                    ' This step runs before the active preset folder is ensured below, so when the
                    ' default preset is active, Default can still be renamed in one move instead
                    ' of being merged file by file.
                    If Not Directory.Exists(defaultNewPath) Then
                        Directory.Move(defaultOldPath, defaultNewPath)
                        Console.WriteLine("Dossier Default migré vers Jingle Machine")
                    Else
                        ' Fusionner si les deux existent
                        For Each oldFile In Directory.GetFiles(defaultOldPath)
                            Dim dest As String = Path.Combine(defaultNewPath, Path.GetFileName(oldFile))
                            ' A file whose name already exists in the target keeps the target's
                            ' copy; the old duplicate is discarded when Default is deleted
                            ' recursively just after.
                            If Not File.Exists(dest) Then
                                File.Move(oldFile, dest)
                            End If
                        Next
                        Directory.Delete(defaultOldPath, True)
                        Console.WriteLine("Dossier Default fusionné avec Jingle Machine")
                    End If
                End If

                ' 2. S'assurer que le dossier du preset actif existe
                GetCurrentPresetSoundsPath()

                ' 3. Migration des fichiers à la racine de Sounds/ (extensions audio)
                Dim filesInRoot = Directory.GetFiles(rootSoundsPath, "*.*", SearchOption.TopDirectoryOnly)
                Dim audioExtensions As String() = {".mp3", ".wav", ".ogg", ".flac", ".m4a"}
                Dim migratedCount As Integer = 0

                ' Destination de migration : Jingle Machine
                Dim targetPath As String = defaultNewPath

                For Each filePath In filesInRoot
                    ' Extensions are lower-cased before the lookup, so "Intro.MP3" matches ".mp3";
                    ' other files at the root stay where they are.
                    Dim ext As String = Path.GetExtension(filePath).ToLower()
                    If audioExtensions.Contains(ext) Then
                        Dim fileName As String = Path.GetFileName(filePath)
                        Dim newPath As String = Path.Combine(targetPath, fileName)

                        ' A root file whose name already exists in the default preset folder stays
                        ' at the root and is not counted.
                        If Not File.Exists(newPath) Then
                            File.Move(filePath, newPath)
                            migratedCount += 1
                            Console.WriteLine($"Migré : {fileName} → Jingle Machine/")
                        End If
                    End If
                Next

                If migratedCount > 0 Then
                    Console.WriteLine($"Migration terminée : {migratedCount} fichier(s) déplacé(s) vers Jingle Machine/")
                End If

            Catch ex As Exception
                Console.WriteLine($"Erreur lors de la migration : {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Returns preset names without the .json extension, in the order Directory.GetFiles gives
        ''' them; the list is empty when the Presets folder does not exist.
        ''' </summary>
        Public Function GetAvailablePresets() As List(Of String)
            Dim presets As New List(Of String)
            Dim presetsFolder As String = Path.Combine(Application.StartupPath, PRESETS_DIR)

            If Directory.Exists(presetsFolder) Then
                Dim files = Directory.GetFiles(presetsFolder, "*.json")
                For Each presetFile In files
                    presets.Add(Path.GetFileNameWithoutExtension(presetFile))
                Next
            End If

            Return presets
        End Function

        ''' <summary>
        ''' Synchroniser CurrentPresetName avec le nom du fichier réellement utilisé
        ''' </summary>
        Public Sub SetCurrentPresetFromFileName(presetFilePath As String)
            ' For Presets\Live.json this yields "Live"; a Nothing or empty path gives Nothing or
            ' an empty name, and CurrentPresetName is then left as it was.
            Dim presetName As String = GetPresetNameFromPath(presetFilePath)
            If Not String.IsNullOrEmpty(presetName) Then
                CurrentPresetName = presetName
                Console.WriteLine($"Preset actif synchronisé : {CurrentPresetName}")
            End If
        End Sub

        ''' <summary>
        ''' Consolider tous les sons vers le dossier d'un nouveau preset
        ''' Utilisé lors du changement de preset pour empêcher les doublons
        ''' </summary>
        Public Function ConsolidatePreset(newPresetName As String, buttons As List(Of Models.JingleButtonViewModel)) As Boolean
            ' CurrentPresetName is not changed here; only the buttons' SoundPath values are
            ' rewritten. True comes back even when some sources were missing, since those are only
            ' logged; False means an exception stopped the loop, and buttons handled before it
            ' keep their new paths.
            Try
                Dim targetFolder As String = Path.Combine(Path.Combine(Application.StartupPath, SOUNDS_DIR), newPresetName)
                If Not Directory.Exists(targetFolder) Then
                    Directory.CreateDirectory(targetFolder)
                End If

                Console.WriteLine($"Consolidation du preset '{newPresetName}' vers : {targetFolder}")

                For Each button In buttons
                    If button.HasSound AndAlso Not String.IsNullOrEmpty(button.SoundPath) Then
                        Dim absoluteSource As String = button.SoundPath

                        If Not Path.IsPathRooted(absoluteSource) Then
                            ' Relative paths are resolved against the startup folder, the same
                            ' base CopySoundToPreset uses.
                            absoluteSource = Path.GetFullPath(Path.Combine(Application.StartupPath, absoluteSource))
                        End If

                        If File.Exists(absoluteSource) Then
                            Dim fileName As String = Path.GetFileName(absoluteSource)
                            Dim destination As String = Path.Combine(targetFolder, fileName)

                            ' Compared lower-cased, so a file already in the target folder, even
                            ' with different letter case in its path, is neither copied onto
                            ' itself nor given a new SoundPath.
                            If absoluteSource.ToLower() <> destination.ToLower() Then
                                ' Copying overwrites, so two buttons whose files share a name in
                                ' different folders both end up pointing at one destination that
                                ' holds the last file copied.
                                File.Copy(absoluteSource, destination, True)
                                button.SoundPath = Path.Combine(SOUNDS_DIR, newPresetName, fileName)
                                Console.WriteLine($"Copié : {fileName} -> {newPresetName}/")
                            End If
                        Else
                            Console.WriteLine($"Avertissement : Fichier source introuvable pour consolidation : {absoluteSource}")
                        End If
                    End If
                Next

                Return True
            Catch ex As Exception
                Console.WriteLine($"Erreur lors de la consolidation : {ex.Message}")
                Return False
            End Try
        End Function

        Private Function GetPresetNameFromPath(filePath As String) As String
            Try
                Return Path.GetFileNameWithoutExtension(filePath)
            Catch ex As Exception
                Console.WriteLine($"Erreur extraction nom preset : {ex.Message}")
                Return "Jingle Machine"
            End Try
        End Function
    End Class
End Namespace
