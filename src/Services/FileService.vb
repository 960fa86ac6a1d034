' Keeps the sound folder in place and works with the files in it. It checks files by extension
' before copying, converts between full paths and paths relative to the folder, deletes files that
' are not listed as used, and measures the folder's size. Copy errors are logged and rethrown.
' Path conversion, cleanup and size measurement fall back to a file name, a partial count, or 0.
Imports System.IO
Imports System.Linq

Namespace Services
''' <summary>
''' This class manages a "Sounds" folder under basePath, which defaults to the startup folder.
''' Copying into it is delegated to PresetManager.
''' </summary>
Public Class FileService
    Private ReadOnly soundsDirectory As String
    Private ReadOnly presetManager As PresetManager
    ''' <summary>
    ''' Lower-case with the leading dot, which is the form IsAudioFile compares against.
    ''' </summary>
    Public Shared ReadOnly SupportedExtensions As String() = {".mp3", ".wav", ".ogg"}

    Public Sub New(Optional basePath As String = Nothing, Optional presetMgr As PresetManager = Nothing)
        If String.IsNullOrEmpty(basePath) Then basePath = Application.StartupPath
        soundsDirectory = Path.Combine(basePath, "Sounds")
        presetManager = If(presetMgr, New PresetManager())
        EnsureSoundsDirectoryExists()
    End Sub

    Private Sub EnsureSoundsDirectoryExists()
        If Not Directory.Exists(soundsDirectory) Then
            Directory.CreateDirectory(soundsDirectory)
        End If
    End Sub

    Public Shared Function IsAudioFile(filePath As String) As Boolean
        ' Lower-casing makes the check case-insensitive, so "Jingle.MP3" passes. A name without an
        ' extension gives an empty string and fails.
        Dim extension = Path.GetExtension(filePath).ToLower()
        Return SupportedExtensions.Contains(extension)
    End Function

    Public Function CopySoundFile(sourcePath As String) As String
        Try
            If Not File.Exists(sourcePath) Then
                Throw New FileNotFoundException("Fichier source introuvable", sourcePath)
            End If

            If Not IsAudioFile(sourcePath) Then
                Throw New InvalidOperationException("Format audio non supporté")
            End If

            ' Returns whatever path PresetManager produces. The exceptions raised above are logged
            ' and then rethrown unchanged.
            Return presetManager.CopySoundToPreset(sourcePath)
        Catch ex As Exception
            Console.WriteLine($"Erreur copie fichier: {ex.Message}")
            Throw
        End Try
    End Function

    Public Function GetRelativePath(fullPath As String) As String
        Try
            ' The trailing separator makes the folder the base directory, so a file inside it
            ' yields just its name. For example, "a b.mp3" gives "a%20b.mp3", which is unescaped
            ' to "a b.mp3". Files elsewhere give a path starting with "..", and a relative
            ' fullPath makes Uri throw, so the method falls back to the file name.
            Dim baseUri = New Uri(soundsDirectory & Path.DirectorySeparatorChar)
            Dim fileUri = New Uri(fullPath)
            Return Uri.UnescapeDataString(baseUri.MakeRelativeUri(fileUri).ToString()).Replace("/"c, Path.DirectorySeparatorChar)
        Catch ex As Exception
            Return Path.GetFileName(fullPath)
        End Try
    End Function

    Public Function GetFullPath(relativePath As String) As String
        ' If relativePath is rooted, Path.Combine returns it unchanged.
        Return Path.Combine(soundsDirectory, relativePath)
    End Function

    ''' <summary>
    ''' Compares full paths case-insensitively against the folder's top-level files, so usedPaths
    ''' must hold full paths in the same form. Every unlisted file is deleted, whatever its
    ''' extension. An error stops the loop, and the count so far is returned.
    ''' </summary>
    Public Function CleanUnusedSounds(usedPaths As IEnumerable(Of String)) As Integer
        Dim deletedCount As Integer = 0
        Try
            Dim allFiles = Directory.GetFiles(soundsDirectory)
            Dim usedFiles = New HashSet(Of String)(usedPaths.Select(Function(p) p.ToLower()))
            For Each soundFile In allFiles
                If Not usedFiles.Contains(soundFile.ToLower()) Then
                    File.Delete(soundFile)
                    deletedCount += 1
                End If
            Next
        Catch ex As Exception
            Console.WriteLine($"Erreur nettoyage: {ex.Message}")
        End Try
        Return deletedCount
    End Function

    Public Function GetSoundsFolderSize() As Double
        Try
            Dim files = Directory.GetFiles(soundsDirectory, "*.*", SearchOption.AllDirectories)
            ' Includes subfolders. Bytes are divided by 1,048,576, so 3,145,728 bytes give 3.0.
            Return files.Sum(Function(f) New FileInfo(f).Length) / (1024.0 * 1024.0)
        Catch ex As Exception
            Return 0
        End Try
    End Function
End Class
End Namespace
