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
        CopyFolder(Path.Combine(RepositoryFolder(), "stubs", "meet"), folder)
        Dim program As String = AppDomain.CurrentDomain.BaseDirectory
        File.Copy(Path.Combine(program, "dataxchange.fenmeno"), Path.Combine(folder, "dataxchange.fenmeno"))
        File.Copy(Path.Combine(program, "dataxchange.remote"), Path.Combine(folder, "dataxchange.remote"))
        Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(ProviderKey).Close()
        Environment.CurrentDirectory = folder
        Return folder
    End Function

    Private Sub CopyFolder(source As String, target As String)
        For Each file As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim copy As String = Path.Combine(target, file.Substring(source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(copy))
            IO.File.Copy(file, copy)
        Next
    End Sub

    ''' <summary>
    ''' Starts the results-server stand-in on a free loopback port, with a copy of its sample state in
    ''' the subfolder "server", and points the settings at it with the stand-in's account.
    ''' </summary>
    Public Function StartServer() As ResultsServer.Server
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        CopyFolder(Path.Combine(RepositoryFolder(), "stubs", "server", "state"), "server")
        ChangeSettings(Sub(settings)
                           settings.<FENMENO>.<LOGIN>.<SERVER>.Value = "Alternative myResults Server"
                           settings.<FENMENO>.<LOGIN>.<SERVER_ALTADDRESS>.Value = "http://127.0.0.1:" & port & "/exchange/"
                           settings.<FENMENO>.<LOGIN>.<GUID>.Value = "3f2a9c1e-7b4d-4e8a-9c61-0d5e2b8f4a17"
                           settings.<FENMENO>.<LOGIN>.<USERNAME>.Value = "4711_timing"
                           settings.<FENMENO>.<LOGIN>.<PASSWORD>.Value = "pool-2026"
                       End Sub)
        Return New ResultsServer.Server(port, Path.GetFullPath("server"))
    End Function

    ''' <summary>What the server stand-in stored for the sample meet's account.</summary>
    Public Function Stored(action As String) As XDocument
        Return XDocument.Load(Path.Combine("server", "4711", action & ".xml"))
    End Function

    ''' <summary>Presses the sync button as a user does and returns the messages that it showed.</summary>
    Public Function Sync(form As main, ParamArray answers As Object()) As List(Of String)
        Using dialogs As New Dialogs(answers)
            form.btn_start.PerformClick()
            Return dialogs.Messages
        End Using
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
    Public Function StartForm() As main
        Dim form As main = Global.QuaroNia.My.MyProject.Forms.main
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Public Function NewImage(file As String) As String
        Using bitmap As New Drawing.Bitmap(4, 4)
            bitmap.Save(file, Drawing.Imaging.ImageFormat.Png)
        End Using
        Return file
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
