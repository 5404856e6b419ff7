' Main window of a desktop tool that moves meet data between local DBF tables and a remote
' exchange server. On load it checks for one registered type library, then reads the XML settings
' file, fills two event lists from DBF tables and restores their saved selection. Each Validated
' handler writes the controls back through SaveConfiguration. The Start button runs the action
' chosen by a radio button: most actions run a build step, fill the Shared Multipartform fields
' and start BackgroundWorker1, whose DoWork posts them as a multipart form and leaves the reply in
' MultipartformResult, while the UI thread pumps messages until the worker ends and then compares
' the reply with "OK". The online-entries action instead posts a URL-encoded form on the UI thread
' and saves a zip reply to a file the user picks.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Form class. The Shared fields below are the only channel between the UI thread and
''' BackgroundWorker1, so they hold one request at a time; the IsBusy guard in btn_start_Click keeps
''' a second request from overwriting them while one is in flight.
''' </summary>
Public Class main

    'GLOBAL VARS
    Public Shared ApplicationVersion As String = "2.0.0"
    ''' <summary>
    ''' Sent inside the data XML of the image upload and of the online-entries request, next to
    ''' ApplicationVersion.
    ''' </summary>
    Public Shared ApplicationToken As String = "YOUR_APPLICATION_TOKEN"

    'MULTIPART GLOBAL VARIABLES
    Public Shared MultipartformVarLink As String = ""
    ''' <summary>
    ''' Together with MultipartformVarLink above, these fields carry one request from
    ''' btn_start_Click to BackgroundWorker1_DoWork. Each is assigned on the UI thread before
    ''' RunWorkerAsync and sent as the form field of matching name (version, action, guid, meet,
    ''' user, pwd, data). They must all be set before the worker starts, because DoWork reads them
    ''' only once, at its start.
    ''' </summary>
    Public Shared MultipartformVarVersion As String = ""
    Public Shared MultipartformVarAction As String = ""
    Public Shared MultipartformVarGUID As String = ""
    Public Shared MultipartformVarMeet As String = ""
    Public Shared MultipartformVarUser As String = ""
    Public Shared MultipartformVarPwd As String = ""
    Public Shared MultipartformVarData As String = ""
    ''' <summary>
    ''' Path of the file that DoWork attaches through SendFile: dataxchange.data when the build step
    ''' left one, the chosen image for the image action, and otherwise dataxchange.remote.
    ''' </summary>
    Public Shared MultipartformFile As String = ""
    ''' <summary>
    ''' The worker thread clears it, then writes the server's response text here, and the UI thread
    ''' reads it once IsBusy is False. Only the exact text "OK" counts as success.
    ''' </summary>
    Public Shared MultipartformResult As String = ""

    'MAIN VARIABLES
    Dim StatusCopyright As String = My.Application.Info.Copyright
    ''' <summary>
    ''' Exchange endpoint used when login_server shows the fixed server label that SaveConfiguration
    ''' writes.
    ''' </summary>
    Dim OfficialMyResultsServer As String = "https://results-portal.example/exchange/"
    ''' <summary>
    ''' Filled from SERVER_ALTADDRESS at load and used whenever login_server holds any text other
    ''' than the fixed label.
    ''' </summary>
    Dim PrivateMyResultsServer As String = ""
    ''' <summary>
    ''' Full path of the last saved online-entries file. Only its directory is reused, as the start
    ''' folder of the save dialog, and it is persisted under ONLINEENTRIES.
    ''' </summary>
    Dim LastDownloadSavePath As String = ""

    ''' <summary>
    ''' Load sequence: prerequisite check, status bar reset, list columns, settings from XML,
    ''' preview image, event rows from DBF, then the saved selection. The selection step must come
    ''' after the rows exist, because it matches saved keys against items already in the lists.
    ''' </summary>
    Private Sub main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'CHECK IF MICROSOFT JET 4.0/ ODBC DRIVER/ VISUAL FOXPRO ODBC DRIVER FIELS ARE AVAILABLE
        If Registry.ClassesRoot.OpenSubKey("TypeLib\{50BAEECA-ED25-11D2-B97B-000000000000}") Is Nothing Then
            If (MsgBox("Needed files are missing to access FENMENO® WEK 6 data. Do you want to proceed and open in your web browser a Microsoft website to download and install necessary files?" & vbCrLf & vbCrLf & "Instructions:" & vbCrLf & "1. Please click DOWNLOAD on the website to download Microsoft OLE DB for Visual FoxPro 9.0" & vbCrLf & "2. Select VFPOLEDBSetup.msi and click NEXT" & vbCrLf & "3. Wait until the download completed" & vbCrLf & "4. Run the downloaded .msi file by double clicking the file in the download folder" & vbCrLf & "5. A setup wizard appears, click NEXT" & vbCrLf & "6. Click I AGREE for the license agreement, click NEXT" & vbCrLf & "7. Do not activate the option SAMPLE DATA, click NEXT" & vbCrLf & "8. Activate INSTALL FOR EVERYONE, click NEXT" & vbCrLf & "9. Click NEXT" & vbCrLf & "Wait until installation completed. You are now able to use this program.", MsgBoxStyle.ApplicationModal + MsgBoxStyle.YesNo + MsgBoxStyle.Information)) = MsgBoxResult.Yes Then
                ' Process.Start with a web address hands it to the shell, which opens the default
                ' browser; the second message box then repeats the steps while the page loads.
                Process.Start("https://www.microsoft.com/en-us/download/details.aspx?id=14839")
                MsgBox("Your default browser will open in a few seconds. Please follow the instructions below:" & vbCrLf & vbCrLf & "1. Please click DOWNLOAD on the website to download Microsoft OLE DB for Visual FoxPro 9.0" & vbCrLf & "2. Select VFPOLEDBSetup.msi and click NEXT" & vbCrLf & "3. Wait until the download completed" & vbCrLf & "4. Run the downloaded .msi file by double clicking the file in the download folder" & vbCrLf & "5. A setup wizard appears, click NEXT" & vbCrLf & "6. Click I AGREE for the license agreement, click NEXT" & vbCrLf & "7. Do not activate the option SAMPLE DATA, click NEXT" & vbCrLf & "8. Activate INSTALL FOR EVERYONE, click NEXT" & vbCrLf & "9. Click NEXT" & vbCrLf & "Wait until installation completed. You will be able to use this program after restarting it after the installation completed.", vbOKOnly + vbInformation)
                ' Closing from inside Load ends the form before it is ever shown with data.
                Me.Close()
            End If
        Else


            'NECESSARY FILES AVAILABLE, LOAD
            ToolStripStatusLabel1.Text = StatusCopyright
            ' The progress bar stays hidden until an action runs; each action shows it as a
            ' marquee and hides it again afterwards.
            ToolStripProgressBar1.Visible = False

            'CLEAR EVENTLIST
            startlistevents.Columns.Clear()
            startlistevents.Items.Clear()
            ' Column 0 has zero width and holds the event key wknr. Selection restore,
            ' SaveConfiguration and the list items all read SubItems(0), so this hidden key column
            ' must stay first in both lists.
            startlistevents.Columns.Add("int", 0, HorizontalAlignment.Left)
            startlistevents.Columns.Add("No (int)", 60, HorizontalAlignment.Left)
            startlistevents.Columns.Add("Event", 165, HorizontalAlignment.Left)
            resultlistevents.Columns.Clear()
            resultlistevents.Items.Clear()
            resultlistevents.Columns.Add("int", 0, HorizontalAlignment.Left)
            resultlistevents.Columns.Add("No (int)", 60, HorizontalAlignment.Left)
            resultlistevents.Columns.Add("Event", 165, HorizontalAlignment.Left)

            'LOAD PROGRAM CONFIG FROM XML
            Dim xfile As XDocument = XDocument.Load("dataxchange.fenmeno")

            ' The VB XML axis Value returns Nothing when an element is missing, and assigning
            ' Nothing to a TextBox Text leaves it empty rather than throwing.
            login_server.Text = xfile.<FENMENO>.<LOGIN>.<SERVER>.Value

            ' Kept in a field rather than a control; btn_start_Click picks it whenever
            ' login_server does not show the fixed label.
            PrivateMyResultsServer = xfile.<FENMENO>.<LOGIN>.<SERVER_ALTADDRESS>.Value


            login_guid.Text = xfile.<FENMENO>.<LOGIN>.<GUID>.Value
            login_username.Text = xfile.<FENMENO>.<LOGIN>.<USERNAME>.Value
            login_password.Text = xfile.<FENMENO>.<LOGIN>.<PASSWORD>.Value

            ' The ACTION text is converted to a number for each comparison. A value from 1 to 5
            ' checks exactly one of the five radios, while any other number checks none. Checking
            ' a radio raises its CheckedChanged handler, which sets which controls are enabled, so
            ' the enabled state also follows the saved action.
            action1.Checked = xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value = 1
            action2.Checked = xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value = 2
            imagelocation.Text = xfile.<FENMENO>.<EXCHANGE>.<IMAGE>.<IMAGELOCATION>.Value
            action3.Checked = xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value = 3
            ' Read between the action flags so the save dialog in DownloadOnlineEntries can start
            ' in the folder last used.
            LastDownloadSavePath = xfile.<FENMENO>.<EXCHANGE>.<ONLINEENTRIES>.<LASTDOWNLOADSAVEPATH>.Value
            action4.Checked = xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value = 4
            action5.Checked = xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value = 5

            uploadlanguage.Text = xfile.<FENMENO>.<EXCHANGE>.<UPLOADLANGUAGE>.Value

            ' Must follow the imagelocation assignment, because UpdatePicture loads the preview
            ' from that path.
            UpdatePicture()

            'LOAD EVENTLISTS
            Try
                ' The data folder name comes from the wkfol column of the first row of main.dbf.
                ' The path is then daten, that folder and wkfol.dbf, joined with the platform
                ' separator.
                Dim dtmain As DataTable = allgemein.DBFReader2Table("main.dbf", "main", "", "")
                Dim dtwkfol As DataTable = allgemein.DBFReader2Table("daten" & Path.DirectorySeparatorChar & dtmain.Rows(0).Item("wkfol") & Path.DirectorySeparatorChar & "wkfol.dbf", "wkfol", "", "wknr")
                For Each dr As DataRow In dtwkfol.Rows
                    ' New String(3) creates four slots; only the first three are filled, matching
                    ' the three columns. For wknr 12 and wknr2 5 the row shows "5 (12)" in the
                    ' number column, while the hidden key column holds 12.
                    Dim lvitem As String() = New String(3) {}
                    lvitem(0) = dr.Item("wknr")
                    lvitem(1) = dr.Item("wknr2") & " (" & dr.Item("wknr") & ")"
                    lvitem(2) = Trim(dr.Item("wkname").ToString)
                    ' The same array feeds both lists, so the start list and the result list
                    ' always hold identical rows in identical order.
                    startlistevents.Items.Add(New ListViewItem(lvitem))
                    resultlistevents.Items.Add(New ListViewItem(lvitem))
                Next
            Catch ex As DataException
                ' DBFReader2Table has already shown which data file it could not read; the lists stay
                ' empty.
            End Try

            'SELECT EVENTS IN EVENTLISTS PER CONFIG
            Dim startlistselectedstring As String = xfile.<FENMENO>.<EXCHANGE>.<STARTLIST>.@selected
            ' The selected attribute holds comma-separated keys, for example "3,7", which selects
            ' the rows whose hidden key is 3 and 7. An empty attribute splits into one empty
            ' string, which matches no row, so nothing is selected.
            Dim startlisteventsSelected() As String = startlistselectedstring.Split(",")

            Dim resultslistselectedstring As String = xfile.<FENMENO>.<EXCHANGE>.<RESULTS>.@selected
            Dim resultslisteventsSelected() As String = resultslistselectedstring.Split(",")

            For Each wknr As String In startlisteventsSelected
                For itemnumberA As Integer = 0 To startlistevents.Items.Count - 1
                    ' Every row is compared with every saved key; a key that matches no row is
                    ' ignored, and a key listed twice just selects the same row again.
                    If startlistevents.Items.Item(itemnumberA).SubItems.Item(0).Text = wknr Then startlistevents.Items.Item(itemnumberA).Selected = True
                Next
            Next

            For Each wknr As String In resultslisteventsSelected
                For itemnumberB As Integer = 0 To resultlistevents.Items.Count - 1
                    If resultlistevents.Items.Item(itemnumberB).SubItems.Item(0).Text = wknr Then resultlistevents.Items.Item(itemnumberB).Selected = True
                Next
            Next

            ' Reached only when the prerequisite check passed, so the log records only complete
            ' loads.
            allgemein.AddLog("I", "Application loaded.")
        End If
    End Sub


    ''' <summary>
    ''' Reloads the settings file, overwrites the values the form owns from the current controls,
    ''' and saves it again. Elements it does not touch, such as SERVER_ALTADDRESS, keep their stored
    ''' values because the file is read fresh on each call. The return value is always Nothing and
    ''' callers ignore it.
    ''' </summary>
    Function SaveConfiguration()
        Dim xfile As XDocument = XDocument.Load("dataxchange.fenmeno")
        ' SERVER is always written as the fixed label, whatever login_server currently shows.
        xfile.<FENMENO>.<LOGIN>.<SERVER>.Value = "FENMENO® myResults Server"
        xfile.<FENMENO>.<LOGIN>.<GUID>.Value = login_guid.Text
        xfile.<FENMENO>.<LOGIN>.<USERNAME>.Value = login_username.Text
        xfile.<FENMENO>.<LOGIN>.<PASSWORD>.Value = login_password.Text
        ' These five IIf lines each keep the stored value unless their own radio is checked, so
        ' after all five the stored value is the number of the checked radio. For example, with
        ' action3 checked and 1 stored, lines for 1 and 2 keep 1, the line for 3 sets 3 and the
        ' lines for 4 and 5 keep 3. When action4a or action5a is checked, the stored number stays
        ' unchanged.
        xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value = IIf(action1.Checked = True, 1, xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value)
        xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value = IIf(action2.Checked = True, 2, xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value)
        xfile.<FENMENO>.<EXCHANGE>.<IMAGE>.<IMAGELOCATION>.Value = imagelocation.Text
        xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value = IIf(action3.Checked = True, 3, xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value)
        xfile.<FENMENO>.<EXCHANGE>.<ONLINEENTRIES>.<LASTDOWNLOADSAVEPATH>.Value = LastDownloadSavePath
        xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value = IIf(action4.Checked = True, 4, xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value)
        xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value = IIf(action5.Checked = True, 5, xfile.<FENMENO>.<EXCHANGE>.<ACTION>.Value)
        xfile.<FENMENO>.<EXCHANGE>.<UPLOADLANGUAGE>.Value = uploadlanguage.Text

        'LIST MUST BE ENABLED TO SAVE SELECTED VALUES
        Dim selectedstartsting As String = ""
        Dim selectedresultstring As String = ""

        ' Builds a comma list of hidden keys of the selected rows in display order, for example
        ' "3,7". With no selection it stays empty, which main_Load reads back as no selection.
        For i As Integer = 0 To startlistevents.Items.Count - 1
            If startlistevents.Items.Item(i).Selected = True Then
                If selectedstartsting.Length = 0 Then
                    selectedstartsting = startlistevents.Items.Item(i).SubItems.Item(0).Text
                Else
                    selectedstartsting = selectedstartsting & "," & startlistevents.Items.Item(i).SubItems.Item(0).Text
                End If
            End If
        Next
        For i As Integer = 0 To resultlistevents.Items.Count - 1
            If resultlistevents.Items.Item(i).Selected = True Then
                If selectedresultstring.Length = 0 Then
                    selectedresultstring = resultlistevents.Items.Item(i).SubItems.Item(0).Text
                Else
                    selectedresultstring = selectedresultstring & "," & resultlistevents.Items.Item(i).SubItems.Item(0).Text
                End If
            End If
        Next
        xfile.<FENMENO>.<EXCHANGE>.<STARTLIST>.@selected = selectedstartsting
        xfile.<FENMENO>.<EXCHANGE>.<RESULTS>.@selected = selectedresultstring

        ' Load and save both use a relative file name, so both depend on the process working
        ' directory being the same.
        xfile.Save("dataxchange.fenmeno")
        Return Nothing
    End Function
    ''' <summary>
    ''' Each Validated handler saves all settings, not just its own control, whenever the control
    ''' loses focus after validation.
    ''' </summary>
    Private Sub login_guid_Validated(sender As Object, e As EventArgs) Handles login_guid.Validated
        SaveConfiguration()
    End Sub

    Private Sub login_username_Validated(sender As Object, e As EventArgs) Handles login_username.Validated
        SaveConfiguration()
    End Sub

    Private Sub login_password_Validated(sender As Object, e As EventArgs) Handles login_password.Validated
        SaveConfiguration()
    End Sub

    Private Sub action1_Validated(sender As Object, e As EventArgs) Handles action1.Validated
        SaveConfiguration()
    End Sub

    Private Sub action2_Validated(sender As Object, e As EventArgs) Handles action2.Validated
        SaveConfiguration()
    End Sub

    Private Sub action3_Validated(sender As Object, e As EventArgs) Handles action3.Validated
        SaveConfiguration()
    End Sub

    Private Sub action4_Validated(sender As Object, e As EventArgs) Handles action4.Validated
        SaveConfiguration()
    End Sub

    Private Sub action5_Validated(sender As Object, e As EventArgs) Handles action5.Validated
        SaveConfiguration()
    End Sub

    ''' <summary>
    ''' Each CheckedChanged handler acts only when its radio becomes checked. The handler of the
    ''' radio being unchecked then does nothing, and the newly checked radio alone sets which inputs
    ''' are enabled.
    ''' </summary>
    Private Sub action1_CheckedChanged(sender As Object, e As EventArgs) Handles action1.CheckedChanged
        If action1.Checked = True Then
            btn_imagelocation.Enabled = False
            btn_imageremove.Enabled = False
            imagelocation.Enabled = False
            startlistevents.Enabled = False
            resultlistevents.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' The image action is the only one that enables the image path and its two buttons.
    ''' </summary>
    Private Sub action2_CheckedChanged(sender As Object, e As EventArgs) Handles action2.CheckedChanged
        If action2.Checked = True Then
            btn_imagelocation.Enabled = True
            btn_imageremove.Enabled = True
            imagelocation.Enabled = True
            startlistevents.Enabled = False
            resultlistevents.Enabled = False
        End If
    End Sub

    Private Sub action3_CheckedChanged(sender As Object, e As EventArgs) Handles action3.CheckedChanged
        If action3.Checked = True Then
            btn_imagelocation.Enabled = False
            btn_imageremove.Enabled = False
            imagelocation.Enabled = False
            startlistevents.Enabled = False
            resultlistevents.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The start-list upload is the only action that enables the start event list.
    ''' </summary>
    Private Sub action4_CheckedChanged(sender As Object, e As EventArgs) Handles action4.CheckedChanged
        If action4.Checked = True Then
            btn_imagelocation.Enabled = False
            btn_imageremove.Enabled = False
            imagelocation.Enabled = False
            startlistevents.Enabled = True
            resultlistevents.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Removing the start list needs no event choice or image, so every optional input is disabled.
    ''' </summary>
    Private Sub action4a_CheckedChanged(sender As Object, e As EventArgs) Handles action4a.CheckedChanged
        If action4a.Checked = True Then
            btn_imagelocation.Enabled = False
            btn_imageremove.Enabled = False
            imagelocation.Enabled = False
            startlistevents.Enabled = False
            resultlistevents.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The result upload is the only action that enables the result event list.
    ''' </summary>
    Private Sub action5_CheckedChanged(sender As Object, e As EventArgs) Handles action5.CheckedChanged
        If action5.Checked = True Then
            btn_imagelocation.Enabled = False
            btn_imageremove.Enabled = False
            imagelocation.Enabled = False
            startlistevents.Enabled = False
            resultlistevents.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Removing results likewise disables every optional input.
    ''' </summary>
    Private Sub action5a_CheckedChanged(sender As Object, e As EventArgs) Handles action5a.CheckedChanged
        If action5a.Checked = True Then
            btn_imagelocation.Enabled = False
            btn_imageremove.Enabled = False
            imagelocation.Enabled = False
            startlistevents.Enabled = False
            resultlistevents.Enabled = False
        End If
    End Sub

    Private Sub uploadlanguage_Validated(sender As Object, e As EventArgs) Handles uploadlanguage.Validated
        SaveConfiguration()
    End Sub

    Private Sub startlistevents_Validated(sender As Object, e As EventArgs) Handles startlistevents.Validated
        SaveConfiguration()
    End Sub

    Private Sub resultlistevents_Validated(sender As Object, e As EventArgs) Handles resultlistevents.Validated
        SaveConfiguration()
    End Sub

    ''' <summary>
    ''' Clearing the path, then saving, then refreshing leaves an empty preview and an empty
    ''' IMAGELOCATION in the settings.
    ''' </summary>
    Private Sub btn_imageremove_Click(sender As Object, e As EventArgs) Handles btn_imageremove.Click
        imagelocation.Text = ""
        SaveConfiguration()
        UpdatePicture()
    End Sub
    Private Sub btn_imagelocation_Click(sender As Object, e As EventArgs) Handles btn_imagelocation.Click
        OpenFileDialog1.Title = "Select a meet image (.png or .jpg file)"
        If imagelocation.Text.Length > 0 Then
            ' Start the dialog in the folder of the current image when one is set.
            OpenFileDialog1.InitialDirectory = Path.GetDirectoryName(imagelocation.Text)
        End If
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Filter = "All images|*.png;*.jpg|PNG images|*.png|JPEG images|*.jpg"
        Dim DR As DialogResult = OpenFileDialog1.ShowDialog()
        If DR = DialogResult.OK Then
            ' The extension is checked again here because a name typed in the dialog can bypass
            ' the filter. The test ignores case, so "photo.JPG" passes, while ".jpeg" is rejected.
            If Path.GetExtension(OpenFileDialog1.FileName).ToUpper = ".PNG" Or Path.GetExtension(OpenFileDialog1.FileName).ToUpper = ".JPG" Then
                imagelocation.Text = OpenFileDialog1.FileName
                UpdatePicture()
            Else
                MsgBox("Only .png or .jpg files can be selected.", vbExclamation)
            End If
        End If
        ' Runs also when the dialog was cancelled or the file was rejected, which simply rewrites
        ' the current values.
        SaveConfiguration()
    End Sub
    ''' <summary>
    ''' Runs the action of the checked radio. Credentials are checked first; each upload branch then
    ''' builds data, fills the Shared fields, runs the worker and reports its reply. Every path,
    ''' including failed checks and a declined confirmation, ends at the lines that enable the
    ''' button again.
    ''' </summary>
    Private Sub btn_start_Click(sender As Object, e As EventArgs) Handles btn_start.Click
        ' The button is disabled while an action runs, but DoEvents in the wait loops still
        ' dispatches input, so this guard keeps a second run from reusing the Shared fields
        ' mid-request.
        If BackgroundWorker1.IsBusy = True Then
            MsgBox("NOCH BUSY")
            Exit Sub
        End If

        btn_start.Enabled = False
        ' Deletes any leftover data file, so that the File.Exists checks in the branches below
        ' only see a file written during this click.
        If File.Exists("dataxchange.data") Then
            File.Delete("dataxchange.data")
        End If

        'DEFINE ACTION URL
        Dim meet_baseurl_exchange As String = IIf(login_server.Text = "FENMENO® myResults Server", OfficialMyResultsServer, PrivateMyResultsServer)

        ' URL-encoding leaves a plain version such as "2.0.0" unchanged.
        Dim apiversion As String = WebUtility.UrlEncode(ApplicationVersion)

        Dim meet_guid As String = WebUtility.UrlEncode(login_guid.Text)
        Dim meet_user As String

        ' The login name is split at underscores: the part before the first one becomes meet, the
        ' second part becomes user, and any later parts are dropped. For example "1234_clerk"
        ' gives meet "1234" and user "clerk".
        Dim userstrings() As String = login_username.Text.Split("_")
        Dim userstring0 As String = ""
        Dim userstring1 As String = ""

        ' A name without an underscore has no second element; the exception is swallowed,
        ' userstring1 stays empty and the credential check below rejects the run.
        Try
            userstring0 = userstrings(0)
            userstring1 = userstrings(1)
        Catch ex As Exception
        End Try

        meet_user = WebUtility.UrlEncode(userstring0)

        Dim meet_user2 As String = WebUtility.UrlEncode(userstring1)
        ' Every value is encoded once here and then used both for the URL-encoded download body
        ' and for the multipart fields.
        Dim meet_pwd2 As String = WebUtility.UrlEncode(login_password.Text)

        Dim meet_parameter As New StringBuilder


        Try
            ' Lengths are measured on the encoded text. The run stops when user or password is
            ' empty, or when the user part is longer than 15 characters and the GUID is shorter
            ' than 5, for example a 16-character user with GUID "abc". Each failing condition is
            ' logged separately before the single message box.
            If meet_user2.Length = 0 Or meet_pwd2.Length = 0 Or (meet_user2.Length > 15 And meet_guid.Length < 5) Then 'CHECK USERNAME/PASSWORD/GUID
                If meet_user2.Length = 0 Then
                    AddLog("E", "Communication with FENMENO® myResults not possible: User not correct - " & meet_user2 & ".")
                End If
                If meet_pwd2.Length = 0 Then
                    AddLog("E", "Communication with FENMENO® myResults not possible: Pwd not correct - " & meet_pwd2 & ".")
                End If
                If meet_user2.Length > 15 And meet_guid.Length < 5 Then
                    AddLog("E", "Communication with FENMENO® myResults not possible: User/GUID not correct - " & meet_user2 & "/" & meet_guid & ".")
                End If
                MsgBox("Starting the communication with FENMENO® myResults not possible. Please check your credentials.", vbExclamation)
            ElseIf action1.Checked = True Then
                ' Declining the confirmation skips the whole branch, and nothing is built or sent.
                If (MsgBox("Do you really want to update your meet structure? If you already uploaded startlists or results, please update them afterwards to ensure data consistency.", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Question + MsgBoxStyle.YesNo)) = MsgBoxResult.Yes Then
                    'CREATE MEET STRUCTURE
                    ToolStripStatusLabel1.Text = "Creating meet structure..."
                    ToolStripProgressBar1.Visible = True
                    ToolStripProgressBar1.Style = ProgressBarStyle.Marquee
                    ' DoEvents repaints the status text and marquee before the build step blocks
                    ' the UI thread.
                    Application.DoEvents()
                    MeetStructureData()

                    'UPLOAD MEET STRUCTURE TO MYRESULTS
                    ToolStripStatusLabel1.Text = "Updating meet structure on myResults..."
                    Application.DoEvents()

                    'SET MULTIPART GLOBAL VARIAVLES
                    MultipartformVarLink = meet_baseurl_exchange
                    MultipartformVarVersion = apiversion
                    MultipartformVarAction = "EVENTS"
                    MultipartformVarGUID = meet_guid
                    MultipartformVarMeet = meet_user
                    MultipartformVarUser = meet_user2
                    MultipartformVarPwd = meet_pwd2
                    MultipartformVarData = ""
                    ' The presence of the data file after the build step decides what is attached;
                    ' without it, dataxchange.remote is sent instead.
                    If File.Exists("dataxchange.data") Then
                        MultipartformFile = "dataxchange.data"
                    Else
                        MultipartformFile = "dataxchange.remote"
                    End If
                    ' DoWork runs on a pool thread and reads the Shared fields set just above.
                    BackgroundWorker1.RunWorkerAsync()
                    AddLog("I", "Updating meet structure (" & meet_baseurl_exchange & ").")
                    ' Polls until the worker finishes. DoEvents keeps the window painting, and the
                    ' 10 ms sleep keeps the loop from spinning a core at full load.
                    While BackgroundWorker1.IsBusy = True
                        Application.DoEvents()
                        Threading.Thread.Sleep(10)
                    End While


                    'DISPLAY RESULT
                    ToolStripProgressBar1.Visible = False
                    ToolStripProgressBar1.Style = ProgressBarStyle.Blocks
                    Application.DoEvents()
                    ' Only the exact reply "OK" counts as success. DoWork clears the result first,
                    ' so if the send throws inside the worker the reply stays empty and the error
                    ' branch shows an empty message.
                    If MultipartformResult = "OK" Then
                        'ON SUCCESS DISPLAY POPUP
                        AddLog("I", "Updating meet structure OK.")
                        MsgBox("Meet structure updated. ", vbInformation)
                    Else
                        'ON FAIL DISPLAY POPUP AND ERROR
                        AddLog("E", "Updating meet structure was not successful.")
                        AddLog("E", MultipartformResult)
                        MsgBox("Error while trying to update meet structure. " & vbCrLf & MultipartformResult, vbExclamation)
                    End If
                End If
            ElseIf action2.Checked = True Then
                'UPLOAD MEET IMAGE TO MYRESULTS
                ToolStripStatusLabel1.Text = "Updating meet image on myResults..."
                ToolStripProgressBar1.Visible = True
                ToolStripProgressBar1.Style = ProgressBarStyle.Marquee
                Application.DoEvents()

                'SET MULTIPART GLOBAL VARIAVLES
                MultipartformVarLink = meet_baseurl_exchange
                MultipartformVarVersion = apiversion
                MultipartformVarAction = "IMAGE"
                MultipartformVarGUID = meet_guid
                MultipartformVarMeet = meet_user
                MultipartformVarUser = meet_user2
                MultipartformVarPwd = meet_pwd2
                ' Unlike the other uploads, the image action sends a data XML naming version,
                ' token and type IMAGE alongside the file.
                MultipartformVarData = "<?xml version='1.0'?><myResults><version>" & ApplicationVersion & "</version><token>" & ApplicationToken & "</token><type>IMAGE</type></myResults>"
                ' With no image chosen, the same fallback file as in the other actions is
                ' attached.
                If imagelocation.Text.Length < 1 Then
                    MultipartformFile = "dataxchange.remote"
                Else
                    MultipartformFile = imagelocation.Text
                End If

                ' Every outgoing field is logged except the password, which is masked.
                AddLog("I", "MultipartformVarLink: " & MultipartformVarLink)
                AddLog("I", "MultipartformVarVersion: " & MultipartformVarVersion)
                AddLog("I", "MultipartformVarAction: " & MultipartformVarAction)
                AddLog("I", "MultipartformVarGUID: " & MultipartformVarGUID)
                AddLog("I", "MultipartformVarMeet: " & MultipartformVarMeet)
                AddLog("I", "MultipartformVarUser: " & MultipartformVarUser)
                AddLog("I", "MultipartformVarPwd: ***")
                AddLog("I", "MultipartformVarData: " & MultipartformVarData)
                AddLog("I", "MultipartformFile: " & MultipartformFile)

                ' Same worker handoff and polling wait as the other uploads.
                BackgroundWorker1.RunWorkerAsync()
                AddLog("I", "Uploading meet image (" & meet_baseurl_exchange & ").")
                While BackgroundWorker1.IsBusy = True
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)
                End While


                'DISPLAY RESULT
                ToolStripProgressBar1.Visible = False
                ToolStripProgressBar1.Style = ProgressBarStyle.Blocks
                Application.DoEvents()
                If MultipartformResult = "OK" Then
                    'ON SUCCESS DISPLAY POPUP
                    AddLog("I", "Upload meet image OK.")
                    MsgBox("Meet image updated. ", vbInformation)
                Else
                    'ON FAIL DISPLAY POPUP AND ERROR
                    AddLog("E", "Upload meet image was not successful.")
                    AddLog("E", MultipartformResult)
                    MsgBox("Error while trying to update meet image. " & vbCrLf & MultipartformResult, vbExclamation)
                End If
            ElseIf action3.Checked = True Then

                'DOWNLOAD ONLINE ENTRIES FROM MEET PORTAL
                ToolStripStatusLabel1.Text = "Downloading meet online entries..."
                Application.DoEvents()
                ' The body starts with "&", so it reads "&version=...&action=...". Action and data
                ' are URL-encoded here, and the other values already are.
                meet_parameter.Append("&").Append("version=" & apiversion)
                meet_parameter.Append("&").Append("action=" & WebUtility.UrlEncode("EXPORTLENEX2"))
                meet_parameter.Append("&").Append("guid=" & meet_guid)
                meet_parameter.Append("&").Append("meet=" & meet_user)
                meet_parameter.Append("&").Append("user=" & meet_user2)
                meet_parameter.Append("&").Append("pwd=" & meet_pwd2)
                meet_parameter.Append("&").Append("data=" & WebUtility.UrlEncode("<?xml version='1.0'?><myResults><version>" & ApplicationVersion & "</version><token>" & ApplicationToken & "</token><type>EXPORTLENEX2</type></myResults>"))
                ' This action runs the request synchronously on the UI thread; the worker and the
                ' Shared fields are not used.
                DownloadOnlineEntries(meet_baseurl_exchange, "POST", meet_parameter.ToString)
            ElseIf action4.Checked = True Then
                'CREATE MEET STARTLIST
                ToolStripStatusLabel1.Text = "Creating meet startlist..."
                ToolStripProgressBar1.Visible = True
                ToolStripProgressBar1.Style = ProgressBarStyle.Marquee
                Application.DoEvents()
                ' Both start-list branches send action STARTS; they differ only in the argument
                ' passed to MeetStartlist.
                allgemein.MeetStartlist(True)

                'UPLOAD MEET STARTLIST TO MYRESULTS
                ToolStripStatusLabel1.Text = "Updating meet startlist on myResults..."
                Application.DoEvents()


                'SET MULTIPART GLOBAL VARIAVLES
                MultipartformVarLink = meet_baseurl_exchange
                MultipartformVarVersion = apiversion
                MultipartformVarAction = "STARTS"
                MultipartformVarGUID = meet_guid
                MultipartformVarMeet = meet_user
                MultipartformVarUser = meet_user2
                MultipartformVarPwd = meet_pwd2
                MultipartformVarData = ""
                If File.Exists("dataxchange.data") Then
                    MultipartformFile = "dataxchange.data"
                Else
                    MultipartformFile = "dataxchange.remote"
                End If
                BackgroundWorker1.RunWorkerAsync()
                AddLog("I", "Updating meet startlist (" & meet_baseurl_exchange & ").")
                While BackgroundWorker1.IsBusy = True
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)
                End While


                'DISPLAY RESULT
                ToolStripProgressBar1.Visible = False
                ToolStripProgressBar1.Style = ProgressBarStyle.Blocks
                Application.DoEvents()
                If MultipartformResult = "OK" Then
                    'ON SUCCESS DISPLAY POPUP
                    AddLog("I", "Updating meet startlist OK.")
                    MsgBox("Meet startlist updated. ", vbInformation)
                Else
                    'ON FAIL DISPLAY POPUP AND ERROR
                    AddLog("E", "Updating meet startlist was not successful.")
                    AddLog("E", MultipartformResult)
                    MsgBox("Error while trying to update meet startlist. " & vbCrLf & MultipartformResult, vbExclamation)
                End If
                startlistevents.Focus()
            ElseIf action4a.Checked = True Then
                'CREATE MEET STARTLIST
                ToolStripStatusLabel1.Text = "Removing meet startlist..."
                ToolStripProgressBar1.Visible = True
                ToolStripProgressBar1.Style = ProgressBarStyle.Marquee
                Application.DoEvents()
                ' Same upload path as above, with False passed to the build step.
                allgemein.MeetStartlist(False)

                'REMOVE MEET STARTLIST TO MYRESULTS
                ToolStripStatusLabel1.Text = "Removing meet startlist on myResults..."
                Application.DoEvents()


                'SET MULTIPART GLOBAL VARIAVLES
                MultipartformVarLink = meet_baseurl_exchange
                MultipartformVarVersion = apiversion
                MultipartformVarAction = "STARTS"
                MultipartformVarGUID = meet_guid
                MultipartformVarMeet = meet_user
                MultipartformVarUser = meet_user2
                MultipartformVarPwd = meet_pwd2
                MultipartformVarData = ""
                If File.Exists("dataxchange.data") Then
                    MultipartformFile = "dataxchange.data"
                Else
                    MultipartformFile = "dataxchange.remote"
                End If
                BackgroundWorker1.RunWorkerAsync()
                AddLog("I", "Removing meet startlist (" & meet_baseurl_exchange & ").")
                While BackgroundWorker1.IsBusy = True
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)
                End While


                'DISPLAY RESULT
                ToolStripProgressBar1.Visible = False
                ToolStripProgressBar1.Style = ProgressBarStyle.Blocks
                Application.DoEvents()
                If MultipartformResult = "OK" Then
                    'ON SUCCESS DISPLAY POPUP
                    AddLog("I", "Removing meet startlist OK.")
                    MsgBox("Meet startlist removed. ", vbInformation)
                Else
                    'ON FAIL DISPLAY POPUP AND ERROR
                    AddLog("E", "Removing meet startlist was not successful.")
                    AddLog("E", MultipartformResult)
                    MsgBox("Error while trying to remove meet startlist. " & vbCrLf & MultipartformResult, vbExclamation)
                End If
                startlistevents.Focus()
            ElseIf action5.Checked = True Then
                'CREATE MEET RESULTS
                ToolStripStatusLabel1.Text = "Creating meet results..."
                ToolStripProgressBar1.Visible = True
                ToolStripProgressBar1.Style = ProgressBarStyle.Marquee
                Application.DoEvents()
                ' Both result branches send action RESULTS and differ only in the argument passed
                ' to MeetResults.
                allgemein.MeetResults(True)

                'UPLOAD MEET RESULTS TO MYRESULTS
                ToolStripStatusLabel1.Text = "Updating meet results on myResults..."
                Application.DoEvents()

                'SET MULTIPART GLOBAL VARIAVLES
                MultipartformVarLink = meet_baseurl_exchange
                MultipartformVarVersion = apiversion
                MultipartformVarAction = "RESULTS"
                MultipartformVarGUID = meet_guid
                MultipartformVarMeet = meet_user
                MultipartformVarUser = meet_user2
                MultipartformVarPwd = meet_pwd2
                MultipartformVarData = ""
                If File.Exists("dataxchange.data") Then
                    MultipartformFile = "dataxchange.data"
                Else
                    MultipartformFile = "dataxchange.remote"
                End If
                BackgroundWorker1.RunWorkerAsync()
                AddLog("I", "Updating meet results (" & meet_baseurl_exchange & ").")
                While BackgroundWorker1.IsBusy = True
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)
                End While


                'DISPLAY RESULT
                ToolStripProgressBar1.Visible = False
                ToolStripProgressBar1.Style = ProgressBarStyle.Blocks
                Application.DoEvents()
                If MultipartformResult = "OK" Then
                    'ON SUCCESS DISPLAY POPUP
                    AddLog("I", "Updating meet results OK.")
                    MsgBox("Meet results updated. ", vbInformation)
                Else
                    'ON FAIL DISPLAY POPUP AND ERROR
                    AddLog("E", "Updating meet results was not successful.")
                    AddLog("E", MultipartformResult)
                    MsgBox("Error while trying to update meet results. " & vbCrLf & MultipartformResult, vbExclamation)
                End If
                resultlistevents.Focus()
            ElseIf action5a.Checked = True Then
                'CREATE MEET RESULTS
                ToolStripStatusLabel1.Text = "Removing meet results..."
                ToolStripProgressBar1.Visible = True
                ToolStripProgressBar1.Style = ProgressBarStyle.Marquee
                Application.DoEvents()
                ' Same upload path as the result upload, with False passed to the build step.
                allgemein.MeetResults(False)

                'UPLOAD MEET RESULTS TO MYRESULTS
                ToolStripStatusLabel1.Text = "Removing meet results on myResults..."
                Application.DoEvents()

                'SET MULTIPART GLOBAL VARIAVLES
                MultipartformVarLink = meet_baseurl_exchange
                MultipartformVarVersion = apiversion
                MultipartformVarAction = "RESULTS"
                MultipartformVarGUID = meet_guid
                MultipartformVarMeet = meet_user
                MultipartformVarUser = meet_user2
                MultipartformVarPwd = meet_pwd2
                MultipartformVarData = ""
                If File.Exists("dataxchange.data") Then
                    MultipartformFile = "dataxchange.data"
                Else
                    MultipartformFile = "dataxchange.remote"
                End If
                BackgroundWorker1.RunWorkerAsync()
                AddLog("I", "Removing meet results (" & meet_baseurl_exchange & ").")
                While BackgroundWorker1.IsBusy = True
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)
                End While


                'DISPLAY RESULT
                ToolStripProgressBar1.Visible = False
                ToolStripProgressBar1.Style = ProgressBarStyle.Blocks
                Application.DoEvents()
                If MultipartformResult = "OK" Then
                    'ON SUCCESS DISPLAY POPUP
                    AddLog("I", "Removing meet results OK.")
                    MsgBox("Meet results removed. ", vbInformation)
                Else
                    'ON FAIL DISPLAY POPUP AND ERROR
                    AddLog("E", "Removing meet results was not successful.")
                    AddLog("E", MultipartformResult)
                    MsgBox("Error while trying to remove meet results. " & vbCrLf & MultipartformResult, vbExclamation)
                End If
                resultlistevents.Focus()
            End If
        Catch ex As DataException
            ' DBFReader2Table has already shown which data file it could not read; nothing was
            ' uploaded.
            ToolStripProgressBar1.Visible = False
        End Try

        ' Reached after every branch, including failed credential checks, a declined confirmation
        ' and a data file that could not be read, so the button is always enabled again here.
        ToolStripStatusLabel1.Text = StatusCopyright
        ' Re-enabled after every branch, so the IsBusy guard above is the only other check that
        ' stops a second run.
        btn_start.Enabled = True

    End Sub

    ''' <summary>
    ''' Posts a URL-encoded body, reads the reply on the UI thread and saves a zip reply to a file
    ''' the user chooses. An empty StatusTextString marks a request that raised no WebException, and
    ''' that flag decides which branch runs.
    ''' </summary>
    Function DownloadOnlineEntries(url As String, method As String, data As String)
        ToolStripProgressBar1.Visible = True
        ToolStripProgressBar1.Style = ProgressBarStyle.Marquee
        AddLog("I", "Downloading online entries (" & url & ").")
        'DOWNLOAD FROM SERVER BYTEWISE TO LOCAL BY DOWNLOADPROGRESSBAR
        Dim content As Stream
        ' For an https address, WebRequest.Create returns an HTTP request whose method and headers
        ' are set below.
        Dim WebReq As WebRequest = WebRequest.Create(url)
        WebReq.Method = method


        Dim postbytes() As Byte = Encoding.UTF8.GetBytes(data)

        WebReq.ContentType = "application/x-www-form-urlencoded"
        ' ContentLength must equal the UTF-8 byte count written to the request stream, not the
        ' character count of data.
        WebReq.ContentLength = postbytes.Length

        Dim StatusTextString As String = ""

        Dim WebResp As WebResponse
        Try
            content = WebReq.GetRequestStream()
            content.Write(postbytes, 0, postbytes.Length)
            ' GetResponse raises WebException both for error status codes and for connection
            ' failures. In the second case webex.Response is Nothing, so WebResp stays Nothing.
            WebResp = WebReq.GetResponse()
        Catch webex As WebException
            ' HERE WE CAN TRAP faulty handshakes
            WebResp = webex.Response
            StatusTextString = webex.Message
            AddLog("E", webex.Status & "/" & webex.Message)
            ' and we can display a specific message
        End Try

        ToolStripProgressBar1.Visible = False
        ToolStripProgressBar1.Style = ProgressBarStyle.Blocks
        Application.DoEvents()


        ' Reached with a response only when no WebException occurred.
        If StatusTextString.Length = 0 Then
            'DOWNLOAD SUCCESS - CONTINUE DATA DOWNLOAD

            'CHECK IF APPLICATION/ZIP
            If WebResp.ContentType = "application/zip" Then
                AddLog("I", "Download LENEX OK.")
                SaveFileDialog1.Title = "Select where to download your LENEX online entries"
                ' The suggested name carries a timestamp in yyyyMMdd_HHmmss format, so repeated
                ' downloads do not propose the same name.
                SaveFileDialog1.FileName = "onlineentries_" & Now.ToString("yyyyMMdd_HHmmss") & ".lxf"
                SaveFileDialog1.Filter = "Compressed LENEX 2|*.lxf"
                If LastDownloadSavePath.Length > 0 Then
                    ' Only the folder of the last saved file is reused, not its name.
                    SaveFileDialog1.InitialDirectory = Path.GetDirectoryName(LastDownloadSavePath)
                End If

                Dim dr As DialogResult = SaveFileDialog1.ShowDialog()
                If dr = DialogResult.OK Then

                    ' The path is stored and saved before the download starts, so it is kept even
                    ' when writing the file fails.
                    LastDownloadSavePath = SaveFileDialog1.FileName
                    SaveConfiguration()


                    AddLog("I", "Saving LENEX to: " & SaveFileDialog1.FileName & ".")
                    Dim bytesRead As Integer = 0 ' Number of bytes read in each receive
                    ' FileMode.Create overwrites an existing file of the same name.
                    Dim saveStream As New FileStream(SaveFileDialog1.FileName, FileMode.Create) 'open filestream
                    Try
                        Do
                            Dim buffer(0 To 4095) As Byte  ' Create a Byte array to read into
                            ' Reads in 4096-byte chunks; a read of 0 bytes means the stream has
                            ' ended, and only bytesRead bytes of each chunk are written.
                            bytesRead = WebResp.GetResponseStream().Read(buffer, 0, 4096)  ' Get the chunk
                            If bytesRead = 0 Then Exit Do  ' Exit - number of bytes read is 0 - so we received it all
                            saveStream.Write(buffer, 0, bytesRead)  ' Write the chunk to the filestream
                        Loop
                    Catch ex As IOException
                        ' A broken connection or a failed disk write ends the download with an error.
                        AddLog("E", "Downloading online entries was not successful.")
                        MsgBox("Error while trying to download online entries. " & vbCrLf & ex.Message, vbExclamation)
                        ' Exit Function still runs the Finally block below, so both streams are
                        ' closed, but the cleanup at the end of the function is skipped.
                        Exit Function
                    Finally
                        WebResp.GetResponseStream().Close() 'close data stream
                        saveStream.Close() 'close filestream
                    End Try

                    ' Cancelling the save dialog skips this block: nothing is written and the
                    ' response is closed by the cleanup below.
                    MsgBox("Online entries downloaded to " & SaveFileDialog1.FileName, vbInformation)
                End If
            Else
                AddLog("E", "Downloading online entries was not successful.")
                MsgBox("Error while trying to download online entries. Please check your credentials. " & vbCrLf & StatusTextString, vbExclamation)
            End If
        Else
            'DOWNLOAD TO MYRESULTS FAILED - SHOW ERROR
            AddLog("E", "Downloading online entries was not successful.")
            MsgBox("Error while trying to download online entries. " & vbCrLf & StatusTextString, vbExclamation)
        End If


        ' The catch-all absorbs the exception raised when the request stream was never opened or
        ' no response arrived, so cleanup never ends the function with an error.
        Try
            content.Close()
            WebResp.Close()
        Catch ex As Exception

        End Try


    End Function

    ''' <summary>
    ''' An empty or missing path clears the preview instead of throwing. Image.FromFile keeps the
    ''' file open while the image is in use, so the previous image is disposed once replaced.
    ''' </summary>
    Function UpdatePicture()
        ' The old image is held until the new one is assigned, so the PictureBox never points at
        ' an image that has already been disposed.
        Dim previousImage As Image = PictureBox1.Image
        If File.Exists(imagelocation.Text) Then
            PictureBox1.Image = Image.FromFile(imagelocation.Text)
        Else
            PictureBox1.Image = Nothing
        End If
        If previousImage IsNot Nothing Then previousImage.Dispose()
    End Function


    ''' <summary>
    ''' Runs on a worker thread and touches no controls, only the Shared fields; btn_start_Click
    ''' reads MultipartformResult once IsBusy turns False.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        ' Cleared first so that a send that throws leaves an empty reply instead of the previous
        ' one.
        MultipartformResult = ""
        Dim mps As New MultipartForm.MultipartForm("")

        'DEFINE MULTIPART STRINGS
        mps.URL = MultipartformVarLink
        ' Each Shared field becomes a form field of the same name, in the order the UI thread
        ' filled them.
        mps.SetField("version", MultipartformVarVersion)
        mps.SetField("action", MultipartformVarAction)
        mps.SetField("guid", MultipartformVarGUID)
        mps.SetField("meet", MultipartformVarMeet)
        mps.SetField("user", MultipartformVarUser)
        mps.SetField("pwd", MultipartformVarPwd)
        mps.SetField("data", MultipartformVarData)
        ' The reply text is read only after SendFile returns, so the result reflects this request
        ' alone.
        mps.SendFile(MultipartformFile)
        MultipartformResult = mps.ResponseText
    End Sub

End Class
