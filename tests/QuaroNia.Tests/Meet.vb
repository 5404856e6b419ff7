Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: a scratch copy of the sample meet (stubs/meet) as the working folder, the form's
''' default instance started on it, and the program's log.
''' </summary>
Friend Module Meet
    Public Const ProviderKey As String = "TypeLib\{50BAEECA-ED25-11D2-B97B-000000000000}"

    Public Function RepositoryFolder() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(folder, "stubs", "meet"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return folder
    End Function

    ''' <summary>
    ''' Copies the sample meet and the settings files that ship with the program to a new folder,
    ''' registers the provider stand-in and makes the folder the working folder.
    ''' </summary>
    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "quaronia-" & Guid.NewGuid().ToString("N"))
        Dim sample As String = Path.Combine(RepositoryFolder(), "stubs", "meet")
        For Each source As String In Directory.GetFiles(sample, "*", SearchOption.AllDirectories)
            Dim target As String = Path.Combine(folder, source.Substring(sample.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(source, target)
        Next
        Dim program As String = AppDomain.CurrentDomain.BaseDirectory
        File.Copy(Path.Combine(program, "dataxchange.fenmeno"), Path.Combine(folder, "dataxchange.fenmeno"))
        File.Copy(Path.Combine(program, "dataxchange.remote"), Path.Combine(folder, "dataxchange.remote"))
        Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(ProviderKey).Close()
        Environment.CurrentDirectory = folder
        Return folder
    End Function

    Public Function Settings() As XDocument
        Return XDocument.Load("dataxchange.fenmeno")
    End Function

    Public Sub ChangeSettings(change As Action(Of XDocument))
        Dim document As XDocument = Settings()
        change(document)
        document.Save("dataxchange.fenmeno")
    End Sub

    ''' <summary>Shows the form's default instance, the one that allgemein reads, so that main_Load runs.</summary>
    Public Function StartForm() As Global.QuaroNia.main
        Dim form As Global.QuaroNia.main = Global.QuaroNia.My.MyProject.Forms.main
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Public Function LogText() As String
        Return String.Concat(Directory.GetFiles(".", "dataxchange_*.log").Select(Function(log) File.ReadAllText(log)))
    End Function
End Module

''' <summary>
''' Answers the modal dialogs that the form opens, from a WinForms timer that runs inside their
''' message loops: each answer is a DialogResult for the next message box, or a path that the next
''' file dialog returns as its FileName (Nothing cancels it). Message boxes beyond the answers get OK.
''' </summary>
Friend Class Dialogs
    Implements IDisposable
    Private ReadOnly Answers As Queue(Of Object)
    Public ReadOnly Messages As New List(Of String)
    Private WithEvents Timer As New Timer With {.Interval = 50}

    Public Sub New(ParamArray answers As Object())
        Me.Answers = New Queue(Of Object)(answers)
        Timer.Start()
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
        For Each open As Form In Application.OpenForms.Cast(Of Form)().ToList()
            Dim answer As Object = If(Answers.Count > 0, Answers.Peek(), DialogResult.OK)
            If open.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(open.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(open)))
                If Answers.Count > 0 Then Answers.Dequeue()
                open.DialogResult = If(TypeOf answer Is DialogResult, answer, DialogResult.OK)
            ElseIf open.GetType().Name = "DialogForm" AndAlso Answers.Count > 0 AndAlso Not TypeOf answer Is DialogResult Then
                Answers.Dequeue()
                Dim dialog As FileDialog = open.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(open)
                If answer Is Nothing Then
                    open.DialogResult = DialogResult.Cancel
                Else
                    CType(FileDialogControl(dialog, "fileNameComboBox"), ComboBox).Text = answer
                    CType(FileDialogControl(dialog, "openSaveButton"), Button).PerformClick()
                End If
            End If
        Next
    End Sub

    Private Shared Function FileDialogControl(dialog As FileDialog, name As String) As Control
        Return GetType(FileDialog).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Timer.Dispose()
    End Sub
End Class
