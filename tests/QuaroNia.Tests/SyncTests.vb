''' <summary>
''' The sync jobs as a user runs them: choose the action, select events, press the sync button and
''' answer the dialogs, against the results-server stand-in.
''' </summary>
Public Class SyncTests
    Implements IDisposable
    ''' <summary>
    ''' Each test gets its own folder and server; Dispose stops the server so the next test starts a
    ''' new one.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly Server As ResultsServer.Server = StartServer()

    Public Sub Dispose() Implements IDisposable.Dispose
        Global.QuaroNia.My.MyProject.Forms.main.Dispose()
        Server.Stop()
    End Sub

    <Fact>
    Public Sub UploadEventStructure()
        Dim form As main = StartForm()
        form.action1.Checked = True
        ' This action asks for confirmation; Yes lets it proceed, and the final message reports
        ' the result.
        Assert.Equal("Meet structure updated. ", Sync(form, DialogResult.Yes).Last())
        Dim meetStructure As XDocument = Stored("EVENTS")
        Assert.Equal({"1", "2"}, meetStructure.Root.<session>.Select(Function(session) session.@number))
        Assert.Equal({"1", "2", "3", "4"}, meetStructure...<event>.Select(Function(meetEvent) meetEvent.@number))
        ' Records are stored as HTML table cells inside the record element.
        Assert.Contains("<td>Meet record</td><td>06/14/2025</td><td>Muster, Anna</td>", meetStructure...<record>.First().Value)
        ' Age groups keep the order in which the meet defines them, not alphabetical order.
        Assert.Equal({"Age class 2010", "Age class 2008/2009", "Open class"}, meetStructure...<event>.First().<agegroup>.<title>.Select(Function(title) title.Value))
    End Sub

    <Fact>
    Public Sub UpdateMeetImageAndWithNoImageRemoveIt()
        Dim image As String = NewImage(Path.Combine(Folder, "logo.png"))
        ChangeSettings(Sub(settings) settings.<FENMENO>.<EXCHANGE>.<IMAGE>.<IMAGELOCATION>.Value = image)
        Dim form As main = StartForm()
        form.action2.Checked = True
        Assert.Equal({"Meet image updated. "}, Sync(form))
        ' The server copy must match the local image byte for byte.
        Assert.Equal(File.ReadAllBytes(image), File.ReadAllBytes("server/4711/image.png"))

        ' With no image chosen, the same action deletes the server copy and reports the same
        ' message.
        form.btn_imageremove.PerformClick()
        Assert.Equal({"Meet image updated. "}, Sync(form))
        Assert.False(File.Exists("server/4711/image.png"))
        Assert.Contains("MultipartformFile: dataxchange.remote", LogText())
    End Sub

    <Fact>
    Public Sub DownloadOnlineEntriesSavesTheZipWhereTheUserPicksAndRemembersThePath()
        Dim target As String = Path.Combine(Folder, "entries.lxf")
        Dim form As main = StartForm()
        form.action3.Checked = True
        ' The path passed here answers the save dialog, and the message repeats it.
        Assert.Equal({"Online entries downloaded to " & target}, Sync(form, target))
        ' The downloaded .lxf is a zip holding exactly one entries.lef.
        Using entries As New Compression.ZipArchive(File.OpenRead(target))
            Assert.Equal("entries.lef", entries.Entries.Single().Name)
        End Using
        Assert.Equal(target, Settings().<FENMENO>.<EXCHANGE>.<ONLINEENTRIES>.<LASTDOWNLOADSAVEPATH>.Value)
    End Sub

    <Fact>
    Public Sub UploadStartListForTheSelectedEvents()
        Dim form As main = StartForm()
        form.action4.Checked = True
        form.startlistevents.Items(0).Selected = True
        form.startlistevents.Items(2).Selected = True
        Assert.Equal({"Meet startlist updated. "}, Sync(form))
        Dim starts As XDocument = Stored("STARTS")
        ' "0" marks an upload that keeps existing data; the remove actions send "1" with no
        ' events.
        Assert.Equal("0", starts.Root.<removeexisting>.Value)
        ' List items 0 and 2 map to events 1 and 3, sent in list order.
        Assert.Equal({"1", "3"}, starts.Root.<event>.Select(Function(meetEvent) meetEvent.@number))
        ' Starters come in heat-then-lane order, as in the DBFReader2Table test.
        Assert.Equal({"Klein", "Beispiel", "Muster"}, starts.Root.<event>.First().<start>.<participant>.<lastname>.Select(Function(name) name.Value))
    End Sub

    <Fact>
    Public Sub RemoveStartList()
        Dim form As main = StartForm()
        form.action4a.Checked = True
        Assert.Equal({"Meet startlist removed. "}, Sync(form))
        Assert.Equal("1", Stored("STARTS").Root.<removeexisting>.Value)
        Assert.Empty(Stored("STARTS").Root.<event>)
    End Sub

    <Fact>
    Public Sub UploadResultsForTheSelectedEvents()
        Dim form As main = StartForm()
        form.action5.Checked = True
        form.resultlistevents.Items(2).Selected = True
        Assert.Equal({"Meet results updated. "}, Sync(form))
        Dim results As XDocument = Stored("RESULTS")
        Assert.Equal("3", results.Root.<event>.Single().@number)
        Assert.Equal("1. Team", results...<relayname>.Single().Value)

        ' Once presse.dbf is gone, the upload fails with one message naming that table.
        File.Delete("protokol/meet2026/presse.dbf")
        form.resultlistevents.Items.Cast(Of ListViewItem).ToList().ForEach(Sub(item) item.Selected = True)
        Assert.Contains("(presse)", Assert.Single(Sync(form)))
        ' The stored results must be unchanged, so nothing was sent, and btn_start must be enabled
        ' again after the failure.
        Assert.Equal(results.ToString(), Stored("RESULTS").ToString())
        Assert.True(form.btn_start.Enabled)
    End Sub

    <Fact>
    Public Sub RemoveResults()
        Dim form As main = StartForm()
        form.action5a.Checked = True
        Assert.Equal({"Meet results removed. "}, Sync(form))
        Assert.Equal("1", Stored("RESULTS").Root.<removeexisting>.Value)
        Assert.Empty(Stored("RESULTS").Root.<event>)
    End Sub

    <Fact>
    Public Sub TheCredentialCheckRefusesAndSendsNothing()
        ' Each login set breaks one rule of the local credential check (user format, empty
        ' password, user/GUID lengths); the log lines below show which.
        For Each login As String() In {({"timing", "pool-2026", "3f2a9c1e"}), ({"4711_timing", "", "3f2a9c1e"}), ({"4711_timekeeper-longname", "pool-2026", "3f2a"})}
            ChangeSettings(Sub(settings)
                               settings.<FENMENO>.<LOGIN>.<USERNAME>.Value = login(0)
                               settings.<FENMENO>.<LOGIN>.<PASSWORD>.Value = login(1)
                               settings.<FENMENO>.<LOGIN>.<GUID>.Value = login(2)
                           End Sub)
            Dim form As main = StartForm()
            form.action3.Checked = True
            Assert.Equal({"Starting the communication with FENMENO® myResults not possible. Please check your credentials."}, Sync(form))
            form.Dispose()
        Next
        ' No file is saved and no download is logged, so a rejected login stops before any
        ' request.
        Assert.Empty(Directory.GetFiles(Folder, "*.lxf"))
        Assert.Contains("ERROR - Communication with FENMENO® myResults not possible: User not correct - .", LogText())
        Assert.Contains("ERROR - Communication with FENMENO® myResults not possible: Pwd not correct - .", LogText())
        Assert.Contains("ERROR - Communication with FENMENO® myResults not possible: User/GUID not correct - timekeeper-longname/3f2a.", LogText())
        Assert.DoesNotContain("Downloading online entries", LogText())
    End Sub

    <Fact>
    Public Sub AWrongPasswordShowsTheServersAnswerAndLogsAnError()
        ChangeSettings(Sub(settings) settings.<FENMENO>.<LOGIN>.<PASSWORD>.Value = "wrong")
        Dim form As main = StartForm()
        form.action4a.Checked = True
        ' A wrong password does reach the server; the message joins the local text, a line break
        ' and the server's answer.
        Assert.Equal({"Error while trying to remove meet startlist. " & vbCrLf & "Wrong password."}, Sync(form))
        Assert.Contains("ERROR - Wrong password.", LogText())
        Assert.False(File.Exists("server/4711/STARTS.xml"))
    End Sub

    <Fact>
    Public Sub DownloadWithABadLoginShowsTheErrorAndSavesNothing()
        ChangeSettings(Sub(settings) settings.<FENMENO>.<LOGIN>.<GUID>.Value = "00000000-wrong")
        Dim form As main = StartForm()
        form.action3.Checked = True
        Dim target As String = Path.Combine(Folder, "entries.lxf")
        ' A rejected GUID ends the message with a line break, and no file is created at the chosen
        ' path.
        Assert.Equal({"Error while trying to download online entries. Please check your credentials. " & vbCrLf}, Sync(form, target))
        Assert.False(File.Exists(target))
        Assert.Contains("ERROR - Downloading online entries was not successful.", LogText())
    End Sub
End Class
