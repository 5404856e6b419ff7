''' <summary>
''' Tests that start the main form and check what it loads: the two event lists, the restored
''' settings, and the dialogs and log entries it produces when files or the provider are missing.
''' FormTests covers the inputs themselves: saving when focus leaves a field, which inputs each
''' action enables, the meet-image picker and DBFReader2Table. Each class gets a fresh working
''' folder from NewFolder before any form exists. Each Dispose then disposes the default main
''' instance, so the next StartForm builds a new form from the saved settings.
''' </summary>
Public Class StartTests
    Implements IDisposable

    Public Sub New()
        ' The form and its files are set up per test, so this must run before StartForm reads
        ' anything.
        NewFolder()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing the My.Forms default instance makes the next access create a new main form
        ' instead of reusing this test's state.
        Global.QuaroNia.My.MyProject.Forms.main.Dispose()
        ' Two tests delete the provider key; recreating it here restores it for later tests, and
        ' CreateSubKey simply opens the key when it already exists.
        Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(ProviderKey).Close()
    End Sub

    <Fact>
    Public Sub StartFillsBothListsInEventOrderAndRestoresTheSettings()
        ChangeSettings(Sub(settings)
                           settings.<FENMENO>.<LOGIN>.<USERNAME>.Value = "4711_anna"
                           settings.<FENMENO>.<EXCHANGE>.<ACTION>.Value = "4"
                           settings.<FENMENO>.<EXCHANGE>.<UPLOADLANGUAGE>.Value = "German"
                           ' The saved order "3,1" differs from list order, and the check below
                           ' expects "1","3", so restoring follows the list rather than the stored
                           ' sequence.
                           settings.<FENMENO>.<EXCHANGE>.<STARTLIST>.@selected = "3,1"
                           settings.<FENMENO>.<EXCHANGE>.<RESULTS>.@selected = "2"
                       End Sub)
        Dim form As main = StartForm()

        ' All four events must appear in event order, whatever the saved selection.
        Assert.Equal({"11 (1)", "12 (2)", "13 (3)", "14 (4)"}, form.startlistevents.Items.Cast(Of ListViewItem).Select(Function(item) item.SubItems(1).Text))
        Assert.Equal({"100m Freistil weiblich", "200m Lagen männlich", "4x50m Freistil Staffel mixed", "150m Lagen weiblich"}, form.resultlistevents.Items.Cast(Of ListViewItem).Select(Function(item) item.SubItems(2).Text))
        Assert.Equal({"1", "3"}, form.startlistevents.SelectedItems.Cast(Of ListViewItem).Select(Function(item) item.Text))
        Assert.Equal({"2"}, form.resultlistevents.SelectedItems.Cast(Of ListViewItem).Select(Function(item) item.Text))
        Assert.Equal("4711_anna", form.login_username.Text)
        Assert.Equal("German", form.uploadlanguage.Text)
        Assert.True(form.action4.Checked)
        Assert.Equal("Copyright © 2026 QuaroNia", form.ToolStripStatusLabel1.Text)
        ' The success entry is checked to contrast with the provider tests, where it must be
        ' absent.
        Assert.Contains("Information - Application loaded.", LogText())
    End Sub

    <Fact>
    Public Sub WithoutMainDbfTheStartShowsTheMessageAndEmptyLists()
        ' Without main.dbf the start still finishes: one message naming the table, a visible but
        ' empty form, and the load is still logged.
        File.Delete("main.dbf")
        Using dialogs As New Dialogs()
            Dim form As main = StartForm()
            Assert.Contains("(main)", Assert.Single(dialogs.Messages))
            Assert.True(form.Visible)
            Assert.Empty(form.startlistevents.Items)
        End Using
        Assert.Contains("Information - Application loaded.", LogText())
    End Sub

    <Fact>
    Public Sub WithoutTheProviderTheAnswerNoLeavesTheFormEmpty()
        ' With the provider key gone the form asks a question first; answering No leaves it
        ' visible but skips loading entirely, so even the username stays empty.
        Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(ProviderKey)
        Using dialogs As New Dialogs(DialogResult.No)
            Dim form As main = StartForm()
            Assert.StartsWith("Needed files are missing", Assert.Single(dialogs.Messages))
            Assert.True(form.Visible)
            Assert.Empty(form.startlistevents.Items)
            Assert.Equal("", form.login_username.Text)
            Assert.DoesNotContain("Application loaded.", LogText())
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTheProviderTheAnswerYesOpensTheDownloadPageAndCloses()
        Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(ProviderKey)
        Using dialogs As New Dialogs(DialogResult.Yes)
            Dim form As main = StartForm()
            ' Answering Yes adds a second message about the browser and hides the form.
            Assert.Equal(2, dialogs.Messages.Count)
            Assert.StartsWith("Your default browser will open", dialogs.Messages(1))
            Assert.False(form.Visible)
            Assert.Empty(form.startlistevents.Items)
            Assert.DoesNotContain("Application loaded.", LogText())
        End Using
    End Sub
End Class

Public Class FormTests
    Implements IDisposable
    Private ReadOnly Folder As String = NewFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        Global.QuaroNia.My.MyProject.Forms.main.Dispose()
    End Sub

    <Fact>
    Public Sub LeavingAnInputSavesTheWholeFormAndTheNextStartRestoresIt()
        Dim form As main = StartForm()
        ' Focus is moved from login_guid to login_username because leaving an input triggers the
        ' save; DoEvents lets the queued focus messages run before the settings are read.
        form.login_guid.Focus()
        form.login_guid.Text = "GUID-1234"
        form.login_password.Text = "secret"
        form.action5.Checked = True
        form.uploadlanguage.Text = "German"
        form.resultlistevents.Items(2).Selected = True
        form.login_username.Focus()
        Application.DoEvents()
        Assert.Equal("GUID-1234", Settings().<FENMENO>.<LOGIN>.<GUID>.Value)
        ' A second start from the saved settings must bring back every value set above, not only
        ' the field that lost focus.
        form.Dispose()

        form = StartForm()
        Assert.Equal("GUID-1234", form.login_guid.Text)
        Assert.Equal("secret", form.login_password.Text)
        Assert.True(form.action5.Checked)
        Assert.Equal("German", form.uploadlanguage.Text)
        ' Items(2) carries text "3", so the restored selection is by event number.
        Assert.Equal({"3"}, form.resultlistevents.SelectedItems.Cast(Of ListViewItem).Select(Function(item) item.Text))
    End Sub

    <Fact>
    Public Sub EachActionEnablesOnlyTheInputsThatItUses()
        Dim form As main = StartForm()
        ' Returns the names of the enabled inputs among these five, comma-joined in array order,
        ' so each assertion covers all five at once.
        Dim enabled As Func(Of String) = Function() String.Join(",", New Control() {form.btn_imagelocation, form.btn_imageremove, form.imagelocation, form.startlistevents, form.resultlistevents}.Where(Function(input) input.Enabled).Select(Function(input) input.Name))
        form.action2.Checked = True
        Assert.Equal("btn_imagelocation,btn_imageremove,imagelocation", enabled())
        form.action1.Checked = True
        Assert.Equal("", enabled())
        form.action4.Checked = True
        Assert.Equal("startlistevents", enabled())
        form.action3.Checked = True
        Assert.Equal("", enabled())
        form.action5.Checked = True
        Assert.Equal("resultlistevents", enabled())
        form.action4a.Checked = True
        Assert.Equal("", enabled())
        ' Going from action2 to action5a checks that the image inputs are disabled again, not just
        ' left as they were.
        form.action2.Checked = True
        form.action5a.Checked = True
        Assert.Equal("", enabled())
    End Sub

    <Fact>
    Public Sub TheMeetImageTakesOnlyPngOrJpgAndTheRemoveButtonClearsIt()
        ' The upper-case ".PNG" extension must still be accepted.
        Dim image As String = NewImage(Path.Combine(Folder, "logo.PNG"))
        File.WriteAllText(Path.Combine(Folder, "notes.txt"), "no image")
        Dim form As main = StartForm()
        form.action2.Checked = True

        ' The first click rejects notes.txt with a message and leaves the path empty; the second
        ' click accepts the image.
        Using dialogs As New Dialogs(Path.Combine(Folder, "notes.txt"), DialogResult.OK, image)
            form.btn_imagelocation.PerformClick()
            Assert.Equal({"Only .png or .jpg files can be selected."}, dialogs.Messages)
            Assert.Equal("", form.imagelocation.Text)
            form.btn_imagelocation.PerformClick()
        End Using
        Assert.Equal(image, form.imagelocation.Text)
        Assert.NotNull(form.PictureBox1.Image)
        ' The chosen path is written to the settings at once, and the remove button later clears
        ' it there too.
        Assert.Equal(image, Settings().<FENMENO>.<EXCHANGE>.<IMAGE>.<IMAGELOCATION>.Value)

        form.btn_imageremove.PerformClick()
        Assert.Equal("", form.imagelocation.Text)
        Assert.Null(form.PictureBox1.Image)
        Assert.Equal("", Settings().<FENMENO>.<EXCHANGE>.<IMAGE>.<IMAGELOCATION>.Value)
    End Sub

    <Fact>
    Public Sub DBFReader2TableReturnsTheRowsInTheOrderAsked()
        ' The last argument sets the row order: sorted by lauf1, then bahn1, giving 1/3, 1/5, 2/4.
        Dim table As DataTable = allgemein.DBFReader2Table("protokol/meet2026/wettk1.dbf", "wettk1", "", "lauf1, bahn1")
        Assert.Equal({"1/3", "1/5", "2/4"}, table.Rows.Cast(Of DataRow).Select(Function(row) row("lauf1") & "/" & row("bahn1")))
        ' Trim is needed because DBF character fields come back padded to their fixed width.
        Assert.Equal({"Klein", "Beispiel", "Muster"}, table.Rows.Cast(Of DataRow).Select(Function(row) Trim(row("nachname"))))
    End Sub

    <Fact>
    Public Sub DBFReader2TableLogsAndThrowsOnAMissingFile()
        Using dialogs As New Dialogs()
            ' A missing file throws DataException, shows one message naming the table in
            ' parentheses, and writes the error to the log.
            Assert.Throws(Of DataException)(Function() allgemein.DBFReader2Table("daten/missing.dbf", "missing"))
            Assert.Contains("(missing)", Assert.Single(dialogs.Messages))
        End Using
        Assert.Contains("ERROR - DBF file is locked. Access not granted: daten/missing.dbf", LogText())
    End Sub
End Class
