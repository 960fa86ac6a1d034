' Holds one process-wide instance with a fixed table of interface strings in six languages,
' indexed first by language name and then by string key. The private constructor fills the table
' once. Translate then looks a key up under CurrentLanguage, falls back to the French table, and
' finally returns the key itself. The names listed by SupportedLanguages are the same strings used
' as table keys, so any of them selects its own table. The table is only written during
' construction; afterwards only the current language changes.
Namespace Services
    Public Class LocalizationService
        ''' <summary>
        ''' Stays Nothing until Instance is first read; the shared lock below guards its creation.
        ''' </summary>
        Private Shared _instance As LocalizationService
        ''' <summary>
        ''' Starts on the French table, which is also the fallback in Translate.
        ''' </summary>
        Private _currentLanguage As String = "Français"
        ''' <summary>
        ''' The outer key is a language name such as "English"; each inner dictionary maps a key
        ''' such as "BTN_SAVE" to its text.
        ''' </summary>
        Private _translations As New Dictionary(Of String, Dictionary(Of String, String))
        Private Shared ReadOnly _lock As New Object()

        ''' <summary>
        ''' Private, so instances come only from Instance, and InitializeTranslations runs once per
        ''' instance; a second run would make Dictionary.Add throw on the repeated language names.
        ''' </summary>
        Private Sub New()
            InitializeTranslations()
        End Sub

        Public Shared ReadOnly Property Instance As LocalizationService
            Get
                ' Double-checked creation: this outer test skips the lock once the instance
                ' exists, and the inner test stops two threads that both saw Nothing here from
                ' each building an instance.
                If _instance Is Nothing Then
                    SyncLock _lock
                        If _instance Is Nothing Then
                            _instance = New LocalizationService()
                        End If
                    End SyncLock
                End If
                Return _instance
            End Get
        End Property

        Public Property CurrentLanguage As String
            Get
                Return _currentLanguage
            End Get
            Set(value As String)
                ' Any string is stored without checking; a name with no table makes Translate
                ' return the French text for every key.
                _currentLanguage = value
            End Set
        End Property

        Public ReadOnly Property SupportedLanguages As String()
            Get
                ' A new array is built on each read; every entry matches a language key added in
                ' InitializeTranslations, in the same order.
                Return {"Français", "English", "Deutsch", "Español", "Italiano", "Português"}
            End Get
        End Property

        ''' <summary>
        ''' Each language dictionary carries the same 19 keys. MSG_CONFIRM_REMOVE holds the
        ''' composite-format placeholders {0} and {1}, which must be filled, for example with
        ''' String.Format, before the text is shown; the other texts are complete as they stand.
        ''' </summary>
        Private Sub InitializeTranslations()
            ' FRANÇAIS (Langue par défaut)
            Dim frDict As New Dictionary(Of String, String) From {
                {"BTN_SAVE", "SAUVEGARDER"},
                {"BTN_LOAD", "CHARGER"},
                {"BTN_OPTIONS", "OPTIONS"},
                {"BTN_REMOVE", "RETIRER LE SON"},
                {"BTN_CHANGE", "CHANGER LE SON"},
                {"BTN_VALIDATE", "VALIDER"},
                {"BTN_CANCEL", "ANNULER"},
                {"LBL_MIXER", "TABLE DE MIXAGE - VOLUMES INDIVIDUELS"},
                {"LBL_MASTER", "MASTER"},
                {"LBL_NO_SOUND", "AUCUN SON EN DIFFUSION"},
                {"LBL_REPEAT_TITLE", "REPETITION DU SON (REPEAT)"},
                {"LBL_REPEAT_DESC", "ACTIVE LA LECTURE EN BOUCLE : LE SON REDÉMARRE AUTOMATIQUEMENT DÈS QU'IL SE TERMINE."},
                {"LBL_FADE_TITLE", "FONDU EN FIN DE LECTURE (FADE OUT)"},
                {"LBL_FADE_DESC", "ACTIVE LE FONDU : LE SON DIMINUE PROGRESSIVEMENT PENDANT LES 2 DERNIÈRES SECONDES AU LIEU DE S'ARRÊTER BRUSQUEMENT."},
                {"MSG_SAVE_SUCCESS", "Panel sauvegardé avec succès !"},
                {"MSG_CONFIRM_REMOVE", "Retirer le son '{0}' du PAD {1} ?"},
                {"MSG_INVALID_FORMAT", "Format non supporté. Utilisez MP3, WAV ou OGG."},
                {"DLG_PICK_JINGLE", "Sélectionner un jingle"},
                {"DLG_SAVE_PANEL", "Sauvegarder le panel"}
            }
            ' The French table must always be added, because Translate indexes it directly without
            ' first testing that the language exists.
            _translations.Add("Français", frDict)

            ' ENGLISH
            Dim enDict As New Dictionary(Of String, String) From {
                {"BTN_SAVE", "SAVE"},
                {"BTN_LOAD", "LOAD"},
                {"BTN_OPTIONS", "OPTIONS"},
                {"BTN_REMOVE", "REMOVE SOUND"},
                {"BTN_CHANGE", "CHANGE SOUND"},
                {"BTN_VALIDATE", "VALIDATE"},
                {"BTN_CANCEL", "CANCEL"},
                {"LBL_MIXER", "MIXER - INDIVIDUAL VOLUMES"},
                {"LBL_MASTER", "MASTER"},
                {"LBL_NO_SOUND", "NO SOUND PLAYING"},
                {"LBL_REPEAT_TITLE", "REPETITION (REPEAT)"},
                {"LBL_REPEAT_DESC", "ENABLES LOOP PLAYBACK: THE SOUND RESTARTS AUTOMATICALLY AS SOON AS IT ENDS."},
                {"LBL_FADE_TITLE", "FADE OUT"},
                {"LBL_FADE_DESC", "ENABLES FADING: THE SOUND GRADUALLY DECREASES DURING THE LAST 2 SECONDES INSTEAD OF STOPPING ABRUPTLY."},
                {"MSG_SAVE_SUCCESS", "Panel saved successfully!"},
                {"MSG_CONFIRM_REMOVE", "Remove sound '{0}' from PAD {1}?"},
                {"MSG_INVALID_FORMAT", "Format not supported. Use MP3, WAV or OGG."},
                {"DLG_PICK_JINGLE", "Select a jingle"},
                {"DLG_SAVE_PANEL", "Save panel"}
            }
            ' The remaining tables mirror the French keys; a key left out of one of them would
            ' show the French text through the fallback in Translate.
            _translations.Add("English", enDict)

            ' DEUTSCH
            Dim deDict As New Dictionary(Of String, String) From {
                {"BTN_SAVE", "SPEICHERN"},
                {"BTN_LOAD", "LADEN"},
                {"BTN_OPTIONS", "OPTIONEN"},
                {"BTN_REMOVE", "SOUND ENTFERNEN"},
                {"BTN_CHANGE", "SOUND ÄNDERN"},
                {"BTN_VALIDATE", "VALIDIEREN"},
                {"BTN_CANCEL", "ABBRECHEN"},
                {"LBL_MIXER", "MISCHPULT - INDIVIDUELLE LAUTSTÄRKE"},
                {"LBL_MASTER", "MASTER"},
                {"LBL_NO_SOUND", "KEIN TON WIRD ABGESPIELT"},
                {"LBL_REPEAT_TITLE", "WIEDERHOLUNG (REPEAT)"},
                {"LBL_REPEAT_DESC", "AKTIVIERT DIE SCHLEIFENWIEDERGABE: DER TON STARTET AUTOMATISCH NEU, SOBALD ER ENDET."},
                {"LBL_FADE_TITLE", "AUSBLENDEN (FADE OUT)"},
                {"LBL_FADE_DESC", "AKTIVIERT DAS AUSBLENDEN: DER TON WIRD IN DEN LETZTEN 2 SEKUNDEN ALLMÄHLICH LEISER, ANSTATT ABRUPT AUFZUHÖREN."},
                {"MSG_SAVE_SUCCESS", "Panel erfolgreich gespeichert!"},
                {"MSG_CONFIRM_REMOVE", "Sound '{0}' von PAD {1} entfernen?"},
                {"MSG_INVALID_FORMAT", "Format nicht unterstützt. Verwenden Sie MP3, WAV oder OGG."},
                {"DLG_PICK_JINGLE", "Jingle auswählen"},
                {"DLG_SAVE_PANEL", "Panel speichern"}
            }
            _translations.Add("Deutsch", deDict)

            ' ESPAÑOL
            Dim esDict As New Dictionary(Of String, String) From {
                {"BTN_SAVE", "GUARDAR"},
                {"BTN_LOAD", "CARGAR"},
                {"BTN_OPTIONS", "OPCIONES"},
                {"BTN_REMOVE", "QUITAR SONIDO"},
                {"BTN_CHANGE", "CAMBIAR SONIDO"},
                {"BTN_VALIDATE", "VALIDAR"},
                {"BTN_CANCEL", "CANCELAR"},
                {"LBL_MIXER", "MESA DE MEZCLAS - VOLÚMENES INDIVIDUALES"},
                {"LBL_MASTER", "MASTER"},
                {"LBL_NO_SOUND", "NINGÚN SONIDO EN REPRODUCCIÓN"},
                {"LBL_REPEAT_TITLE", "REPETICIÓN (REPEAT)"},
                {"LBL_REPEAT_DESC", "ACTIVA LA REPRODUCCIÓN EN BUCLE: EL SONIDO SE REINICIA AUTOMÁTICAMENTE TAN PRONTO COMO TERMINA."},
                {"LBL_FADE_TITLE", "DESVANECIMIENTO (FADE OUT)"},
                {"LBL_FADE_DESC", "ACTIVA EL DESVANECIMIENTO: EL SONIDO DISMINUYE GRADUALMENTE DURANTE LOS ÚLTIMOS 2 SEGUNDOS EN LUGAR DE DETENERSE BRUSCAMENTE."},
                {"MSG_SAVE_SUCCESS", "¡Panel guardado con éxito!"},
                {"MSG_CONFIRM_REMOVE", "¿Quitar el sonido '{0}' del PAD {1}?"},
                {"MSG_INVALID_FORMAT", "Formato no soportado. Use MP3, WAV u OGG."},
                {"DLG_PICK_JINGLE", "Seleccionar un jingle"},
                {"DLG_SAVE_PANEL", "Guardar el panel"}
            }
            _translations.Add("Español", esDict)

            ' ITALIANO
            Dim itDict As New Dictionary(Of String, String) From {
                {"BTN_SAVE", "SALVA"},
                {"BTN_LOAD", "CARICA"},
                {"BTN_OPTIONS", "OPZIONI"},
                {"BTN_REMOVE", "RIMUOVI SUONO"},
                {"BTN_CHANGE", "CAMBIA SUONO"},
                {"BTN_VALIDATE", "CONVALIDA"},
                {"BTN_CANCEL", "ANNULLA"},
                {"LBL_MIXER", "MIXER - VOLUMI INDIVIDUALI"},
                {"LBL_MASTER", "MASTER"},
                {"LBL_NO_SOUND", "NESSUN SUONO IN RIPRODUZIONE"},
                {"LBL_REPEAT_TITLE", "RIPETIZIONE (REPEAT)"},
                {"LBL_REPEAT_DESC", "ATTIVA LA RIPRODUZIONE A CICLO CONTINUO: IL SUONO RICOMINCIA AUTOMATICAMENTE NON APPENA FINISCE."},
                {"LBL_FADE_TITLE", "DISSOLVENZA (FADE OUT)"},
                {"LBL_FADE_DESC", "ATTIVA LA DISSOLVENZA: IL SUONO DIMINUISCE GRADUALMENTE DURANTE GLI ULTIMI 2 SECONDI INVECE DI FERMARSI BRUSCAMENTE."},
                {"MSG_SAVE_SUCCESS", "Panel salvato con successo!"},
                {"MSG_CONFIRM_REMOVE", "Rimuovere il suono '{0}' dal PAD {1}?"},
                {"MSG_INVALID_FORMAT", "Formato non supportato. Usa MP3, WAV o OGG."},
                {"DLG_PICK_JINGLE", "Seleziona un jingle"},
                {"DLG_SAVE_PANEL", "Salva il pannello"}
            }
            _translations.Add("Italiano", itDict)

            ' PORTUGUÊS
            Dim ptDict As New Dictionary(Of String, String) From {
                {"BTN_SAVE", "SALVAR"},
                {"BTN_LOAD", "CARREGAR"},
                {"BTN_OPTIONS", "OPÇÕES"},
                {"BTN_REMOVE", "REMOVER SOM"},
                {"BTN_CHANGE", "ALTERAR SOM"},
                {"BTN_VALIDATE", "VALIDAR"},
                {"BTN_CANCEL", "CANCELAR"},
                {"LBL_MIXER", "MESA DE MISTURA - VOLUMES INDIVIDUAIS"},
                {"LBL_MASTER", "MASTER"},
                {"LBL_NO_SOUND", "NENHUM SOM EM REPRODUÇÃO"},
                {"LBL_REPEAT_TITLE", "REPETIÇÃO (REPEAT)"},
                {"LBL_REPEAT_DESC", "ATIVA A REPRODUÇÃO EM LOOP: O SOM REINICIA AUTOMATICAMENTE ASSIM QUE TERMINA."},
                {"LBL_FADE_TITLE", "DESVANECIMENTO (FADE OUT)"},
                {"LBL_FADE_DESC", "ATIVA O DESVANECIMENTO: O SOM DIMINUI GRADUALMENTE DURANTE OS ÚLTIMOS 2 SEGUNDOS EM VEZ DE PARAR BRUSCAMENTE."},
                {"MSG_SAVE_SUCCESS", "Painel guardado com sucesso!"},
                {"MSG_CONFIRM_REMOVE", "Remover o som '{0}' do PAD {1}?"},
                {"MSG_INVALID_FORMAT", "Formato não suportado. Use MP3, WAV ou OGG."},
                {"DLG_PICK_JINGLE", "Selecionar um jingle"},
                {"DLG_SAVE_PANEL", "Salvar o painel"}
            }
            _translations.Add("Português", ptDict)
        End Sub

        ''' <summary>
        ''' Example: with CurrentLanguage "English", "BTN_SAVE" gives "SAVE"; with a language name
        ''' that has no table, it gives "SAUVEGARDER" from the French table; an unknown key such as
        ''' "BTN_X" comes back unchanged as "BTN_X".
        ''' </summary>
        Public Function Translate(key As String) As String
            ' Both ContainsKey tests run first because the dictionary indexer throws
            ' KeyNotFoundException for a missing language or key.
            If _translations.ContainsKey(_currentLanguage) AndAlso
               _translations(_currentLanguage).ContainsKey(key) Then
                Return _translations(_currentLanguage)(key)
            End If

            If _translations("Français").ContainsKey(key) Then
                Return _translations("Français")(key)
            End If

            ' Returning the key means the caller receives the identifier itself rather than an
            ' exception or an empty string.
            Return key
        End Function
    End Class
End Namespace
