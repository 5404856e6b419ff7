' STAND-IN for the results server that the program uploads to and downloads online entries from,
' which cannot be had here. `mono ResultsServer.exe PORT STATEFOLDER` listens on
' http://127.0.0.1:PORT/ and keeps what it is sent in STATEFOLDER/<meet>/; the accounts (meet, user,
' password, GUID) are in accounts.xml beside it. It answers from what it is sent: a multipart POST
' with the fields version, action, guid, meet, user, pwd, data and one file stores EVENTS, STARTS and
' RESULTS documents as <action>.xml and the meet image as image.png or image.jpg (the file
' dataxchange.remote removes it), and answers exactly OK; a form-encoded POST with action
' EXPORTLENEX2 is answered with a zip of the files in STATEFOLDER/<meet>/entries/. A bad login or
' request gets a plain error text.
Public Class Server
    Private ReadOnly Listener As New HttpListener
    Private ReadOnly StateFolder As String
    Private ReadOnly Accounts As XElement = XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "accounts.xml"))
    Private Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)

    Public Shared Sub Main(args As String())
        Dim server As New Server(CInt(args(0)), args(1))
        Console.WriteLine("Results server stand-in on http://127.0.0.1:" & args(0) & "/, state in " & args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub New(port As Integer, stateFolder As String)
        Me.StateFolder = stateFolder
        Listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        Listener.Start()
        Dim serving As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    Private Sub Serve()
        While Listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = Listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            context.Response.ContentType = "text/plain; charset=utf-8"
            Dim answer As Byte()
            Try
                answer = Reply(context.Request, context.Response)
            Catch ex As Exception
                answer = Plain("Error: " & ex.Message)
            End Try
            context.Response.ContentLength64 = answer.Length
            context.Response.OutputStream.Write(answer, 0, answer.Length)
            context.Response.Close()
        End While
    End Sub

    Private Function Reply(request As HttpListenerRequest, response As HttpListenerResponse) As Byte()
        Dim body As String
        Using reader As New StreamReader(request.InputStream, Latin1)
            body = reader.ReadToEnd()
        End Using
        ' The program URL-encodes the login fields in both kinds of request; data is raw XML.
        Dim fields As New Dictionary(Of String, String)
        Dim fileName As String = ""
        Dim file As Byte() = {}
        If request.ContentType.StartsWith("multipart/form-data") Then
            Dim boundary As String = "--" & request.ContentType.Split("="c)(1)
            For Each part As String In body.Split({boundary}, StringSplitOptions.None)
                Dim headerEnd As Integer = part.IndexOf(vbCrLf & vbCrLf)
                If headerEnd < 0 Then Continue For
                Dim content As Byte() = Latin1.GetBytes(part.Substring(headerEnd + 4, part.Length - headerEnd - 6))
                Dim headers As String = part.Substring(0, headerEnd)
                Dim partFile As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(headers, "filename=""([^""]*)""")
                If partFile.Success Then
                    fileName = partFile.Groups(1).Value
                    file = content
                Else
                    Dim name As String = Text.RegularExpressions.Regex.Match(headers, "; name=""([^""]*)""").Groups(1).Value
                    fields(name) = If(name = "data", Text.Encoding.UTF8.GetString(content), WebUtility.UrlDecode(Text.Encoding.UTF8.GetString(content)))
                End If
            Next
        Else
            For Each pair As String In body.Split("&"c).Where(Function(field) field.Contains("="))
                fields(pair.Substring(0, pair.IndexOf("="c))) = WebUtility.UrlDecode(pair.Substring(pair.IndexOf("="c) + 1))
            Next
        End If

        Dim action As String = Field(fields, "action")
        Console.WriteLine("{0} {1} for meet {2}, user {3}, file {4}", Now.ToString("HH:mm:ss"), action, Field(fields, "meet"), Field(fields, "user"), fileName)
        Dim account As XElement = Accounts.Elements("account").FirstOrDefault(Function(known) known.@meet = Field(fields, "meet") AndAlso known.@user = Field(fields, "user"))
        If account Is Nothing Then Return Plain("Unknown account.")
        If account.@password <> Field(fields, "pwd") Then Return Plain("Wrong password.")
        If account.@guid <> Field(fields, "guid") Then Return Plain("Wrong GUID.")
        Dim folder As String = Path.Combine(StateFolder, account.@meet)
        Directory.CreateDirectory(folder)

        Select Case action
            Case "EVENTS", "STARTS", "RESULTS"
                Return Plain(Store(folder, action, file))
            Case "IMAGE"
                Dim extension As String = Path.GetExtension(fileName).ToLower
                If fileName <> "dataxchange.remote" AndAlso extension <> ".png" AndAlso extension <> ".jpg" Then Return Plain("The image must be a .png or .jpg file.")
                For Each stored As String In Directory.GetFiles(folder, "image.*")
                    IO.File.Delete(stored)
                Next
                If fileName <> "dataxchange.remote" Then IO.File.WriteAllBytes(Path.Combine(folder, "image" & extension), file)
                Return Plain("OK")
            Case "EXPORTLENEX2"
                Using zip As New MemoryStream
                    Using archive As New Compression.ZipArchive(zip, Compression.ZipArchiveMode.Create, True)
                        For Each entries As String In Directory.GetFiles(Path.Combine(folder, "entries"))
                            Using entry As Stream = archive.CreateEntry(Path.GetFileName(entries)).Open()
                                Dim bytes As Byte() = IO.File.ReadAllBytes(entries)
                                entry.Write(bytes, 0, bytes.Length)
                            End Using
                        Next
                    End Using
                    response.ContentType = "application/zip"
                    Return zip.ToArray()
                End Using
            Case Else
                Return Plain("Unknown action: " & action)
        End Select
    End Function

    Private Shared Function Plain(answer As String) As Byte()
        Return Text.Encoding.UTF8.GetBytes(answer)
    End Function

    Private Shared Function Field(fields As Dictionary(Of String, String), name As String) As String
        Return If(fields.ContainsKey(name), fields(name), "")
    End Function

    ''' <summary>
    ''' With removeexisting 1, and always for EVENTS, the document replaces what was stored; with
    ''' removeexisting 0 only the events it carries are replaced, by event number.
    ''' </summary>
    Private Shared Function Store(folder As String, action As String, file As Byte()) As String
        Dim sent As XDocument
        Try
            Using stream As New MemoryStream(file)
                sent = XDocument.Load(stream)
            End Using
        Catch ex As Xml.XmlException
            Return "The file is no XML document: " & ex.Message
        End Try
        If sent.Root.Name <> "myResults" OrElse sent.Root.<type>.Value <> action Then Return "The file is no myResults document of type " & action & "."
        Dim target As String = Path.Combine(folder, action & ".xml")
        If action <> "EVENTS" AndAlso sent.Root.<removeexisting>.Value = "0" AndAlso IO.File.Exists(target) Then
            Dim stored As XDocument = XDocument.Load(target)
            Dim numbers As List(Of String) = sent.Root.<event>.Select(Function(sentEvent) sentEvent.@number).ToList()
            stored.Root.<event>.Where(Function(storedEvent) numbers.Contains(storedEvent.@number)).Remove()
            stored.Root.Add(sent.Root.<event>)
            sent = stored
        End If
        sent.Save(target)
        Return "OK"
    End Function
End Class
