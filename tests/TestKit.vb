Imports System.Reflection
Imports System.Threading
Imports JingleMachine.Models
Imports NAudio.Wave

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts from an empty startup folder (no Sounds, Presets or settings.ini), works from
''' it as the program does, and closes the windows it opened.
''' </summary>
Public MustInherit Class FormTest
    Implements IDisposable

    Protected ReadOnly Root As String = Application.StartupPath
    Private ReadOnly forms As New List(Of MainForm)

    Protected Sub New()
        Environment.CurrentDirectory = Root
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        For Each folder In {"Sounds", "Presets", "Input"}
            If Directory.Exists(Path.Combine(Root, folder)) Then Directory.Delete(Path.Combine(Root, folder), True)
        Next
        File.Delete(Path.Combine(Root, "settings.ini"))
        ' Mono's file dialogs reopen the folder they last showed, and hang when it is gone.
        File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".mono", "mwf_config"))
        Directory.CreateDirectory(Path.Combine(Root, "Input"))
        Services.LocalizationService.Instance.CurrentLanguage = "Français"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form In forms.Where(Function(f) Not f.IsDisposed)
            form.Close()
        Next
        Pump(100)
    End Sub

    Protected Function StartForm() As MainForm
        Dim form As New MainForm()
        forms.Add(form)
        form.Show()
        Pump(50)
        Return form
    End Function

    ''' <summary>A 440 Hz sine of the given length, 16-bit mono at 22.05 kHz, in Input/.</summary>
    Protected Function WriteWav(name As String, seconds As Double) As String
        Dim file = Path.Combine(Root, "Input", name)
        Using writer As New WaveFileWriter(file, New WaveFormat(22050, 16, 1))
            For i = 0 To CInt(22050 * seconds) - 1
                writer.WriteSample(CSng(0.5 * Math.Sin(2 * Math.PI * 440 * i / 22050)))
            Next
        End Using
        Return file
    End Function

    Protected Function PresetJson(name As String) As String
        Return File.ReadAllText(Path.Combine(Root, "Presets", name & ".json"))
    End Function

    Protected Shared Function Pads(form As MainForm) As List(Of JingleButtonViewModel)
        Return Field(Of PanelViewModel)(form, "panelModel").Boutons
    End Function

    Protected Shared Function MasterFader(form As MainForm) As Controls.MixerFader
        Return Field(Of Panel)(form, "masterPanel").Controls.OfType(Of Controls.MixerFader)().Single()
    End Function

    ''' <summary>What the pad's click handler calls once its file dialog has returned.</summary>
    Protected Shared Sub Assign(form As MainForm, pad As JingleButtonViewModel, file As String)
        CallPrivate(form, "AssignSoundToButton", pad, file)
    End Sub

    Protected Shared Function CallPrivate(target As Object, name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Function

    Protected Shared Function Field(Of T)(target As Object, name As String) As T
        Return CType(target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target), T)
    End Function

    Protected Shared Sub Pump(milliseconds As Integer)
        WaitFor(Function() False, milliseconds / 1000.0)
    End Sub

    ''' <summary>Runs the message loop until the condition holds; False when time ran out first.</summary>
    Protected Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Double = 5) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > deadline Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Runs a handler and answers, in order, the modal dialogs that it opens: a path is typed into
    ''' the file dialog and accepted, an Action(Of Form) works the dialog itself, and any other text
    ''' names the button to click. A dialog that no answer is left for is closed, and the test fails.
    ''' </summary>
    Protected Shared Sub Answering(handler As Action, ParamArray answers() As Object)
        Dim pending As New Queue(Of Object)(answers)
        Dim unexpected As String = Nothing
        Dim answered As Form = Nothing
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                Dim dialog = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                If dialog Is Nothing OrElse dialog Is answered Then Return
                answered = dialog
                If pending.Count = 0 Then
                    unexpected = dialog.Text
                    dialog.Close()
                    Return
                End If
                Dim answer = pending.Dequeue()
                Dim controls = AllControls(dialog)
                If TypeOf answer Is Action(Of Form) Then
                    CType(answer, Action(Of Form))(dialog)
                ElseIf CStr(answer).StartsWith("/") Then
                    controls.OfType(Of ComboBox)().Single(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = CStr(answer)
                    CType(dialog.AcceptButton, Button).PerformClick()
                Else
                    controls.OfType(Of Button)().First(Function(b) b.Text = CStr(answer)).PerformClick()
                End If
            End Sub
        timer.Start()
        Try
            handler()
        Finally
            timer.Dispose()
        End Try
        Assert.Null(unexpected)
        Assert.Empty(pending)
    End Sub

    Protected Shared Function AllControls(parent As Control) As List(Of Control)
        Dim found As New List(Of Control)
        For Each child As Control In parent.Controls
            found.Add(child)
            found.AddRange(AllControls(child))
        Next
        Return found
    End Function
End Class
