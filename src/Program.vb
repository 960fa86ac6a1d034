Module Program

''' <summary>
''' Point d'entrée principal de l'application Jingle Machine.
''' </summary>
<STAThread>
Public Sub Main()
    ' Configuration WinForms
    Application.EnableVisualStyles()
    ' This must run before the first window is created, which is why it comes before
    ' Application.Run.
    Application.SetCompatibleTextRenderingDefault(False)

    ' Lancement de l'application
    Application.Run(New MainForm())
End Sub

End Module
