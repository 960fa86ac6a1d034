Imports Newtonsoft.Json

Namespace Models
''' <summary>
''' Shape of the preset JSON. Property names are the JSON keys, so renaming one stops existing
''' presets from loading that field.
''' </summary>
Public Class PanelData

    ' PanelData.vb - DTO POUR LA SÉRIALISATION JSON

    Public Property Titre() As String
    Public Property Dossier() As String
    Public Property MasterVolumeDb() As Integer
    Public Property Boutons() As List(Of ButtonData)
End Class


Public Class ButtonData

    ' ButtonData - DTO pour la sérialisation JSON des boutons

    Public Property Index() As Integer
    Public Property Nom() As String
    Public Property CheminRelatif() As String
    Public Property VolumeDb() As Integer
    Public Property Auto() As Boolean
    Public Property IsLooping() As Boolean

    ' Champs pour les modes de lecture
    Public Property IsRepeatEnabled() As Boolean
    Public Property IsFadeOutEnabled() As Boolean
End Class
End Namespace
