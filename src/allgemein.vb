''' <summary>
''' Builds the three XML upload documents for a swim meet from DBF tables: the meet structure
''' (sessions, events, records, age groups), start lists and results. Each builder starts an
''' XDocument with a myResults root carrying version, token and type, reads tables through
''' DBFReader2Table, fills elements while updating main's status label and calling
''' Application.DoEvents, then saves to dataxchange.data in the current directory and returns the
''' XML text. DBFReader2Table logs through AddLog and throws on failure, and no builder catches
''' that, so one unreadable table ends the whole export. checkText turns stored line breaks into
''' &lt;br&gt;, and Time2ms turns time text into hundredths of a second for the swimtime elements.
''' </summary>
Module allgemein
    ''' <summary>
    ''' Maps a short status code to a label and appends one timestamped line to an hourly log file
    ''' in the current directory. For example, "w" becomes "Warning" and any unlisted code becomes
    ''' "undefined". A Nothing status throws at ToUpper before anything is written. Write errors are
    ''' caught and dropped, so a failed log line never reaches the caller; DBFReader2Table relies on
    ''' this, because it logs from inside its own Catch block before it throws.
    ''' </summary>
    Function AddLog(ByVal cShortStatus As String, ByVal cStatusText As String)
        Dim sFileName As String
        Dim sw As System.IO.StreamWriter
        Dim sError As System.Exception

        ' The code is upper-cased before matching, so "ok", "Ok" and "OK" all give "OK".
        Select Case cShortStatus.ToUpper
            Case "I"
                cShortStatus = "Information"
            Case "OK"
                cShortStatus = "OK"
            Case "W"
                cShortStatus = "Warning"
            Case "E"
                cShortStatus = "ERROR"
            Case Else
                cShortStatus = "undefined"
        End Select


        ' The file name carries the date and the 24-hour clock hour, so all entries from one clock
        ' hour share a file and a new file starts with each hour.
        sFileName = "dataxchange_" & Now.ToString("yyyy-MM-dd_HH") & ".log"

        ' Creating and appending write the same line format; the existence check only decides
        ' which StreamWriter factory opens the file.
        If Not System.IO.File.Exists(sFileName) Then
            Try
                sw = System.IO.File.CreateText(sFileName)
                ' The FFFFFFF specifier prints up to seven fractional digits and drops trailing
                ' zeros, and zzz adds the UTC offset, so a line reads "timestamp: Label - text".
                sw.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF zzz") & ": " & cShortStatus & " - " & cStatusText)
                sw.Flush()
                sw.Close()
            Catch sError
            End Try
        Else
            ' Same write as the create branch, but onto the end of the file for this hour that
            ' already exists.
            Try
                sw = System.IO.File.AppendText(sFileName)
                sw.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF zzz") & ": " & cShortStatus & " - " & cStatusText)
                sw.Flush()
                sw.Close()
            Catch sError
            End Try
        End If

    End Function

    ''' <summary>
    ''' Trims the text and turns every CR-LF pair, LF-CR pair and lone CR into one &lt;br&gt; each,
    ''' so text stored with line breaks can sit in an HTML table cell. Leading and trailing breaks
    ''' are removed by Trim before the conversion, so no &lt;br&gt; appears at either end. A lone LF
    ''' is not converted and stays in the result. A Nothing argument throws at Trim.
    ''' </summary>
    Public Function checkText(ByVal cText As String) As String
        Dim cResultText As String

        ' CR-LF has to be collapsed first. With "x" CR LF CR LF "y", doing this step first gives
        ' "x" CR CR "y" and then two <br>; doing the LF-CR step first would give "x<br><br>" LF
        ' "y", leaving a stray LF.
        cResultText = cText.Trim.Replace(vbCrLf, vbCr)
        ' Pairs in the reversed order also count as one break, for example "a" LF CR "b" becomes
        ' "a" CR "b".
        cResultText = cResultText.Replace(vbLf & vbCr, vbCr)
        ' Every CR left at this point is one line break, and each becomes one <br>.
        cResultText = cResultText.Replace(vbCr, "<br>")

        Return cResultText

    End Function

    ''' <summary>
    ''' Builds the EVENTS document. It loads main, kampf, wkfol (ordered by wknr) and records,
    ''' builds a session table from wkfol, and finds the highest record type. For each session it
    ''' then emits every wkfol row with that session's absn as an event, with mapped distance,
    ''' stroke and gender codes, round flags, an HTML table of matching records, and one agegroup
    ''' element per row of that event's own ak&lt;wknr&gt;.dbf. main.dbf row 0 supplies the wkfol
    ''' folder, cmeter and sonder9, so an empty main table makes Rows(0) throw.
    ''' </summary>
    Public Function MeetStructureData() As String
        Dim vMainDBF As System.Data.DataTable
        Dim vKampfDBF As System.Data.DataTable
        Dim vWkfolDBF As System.Data.DataTable
        Dim vRecordsDBF As System.Data.DataTable
        Dim vRecordTypesDBF As System.Data.DataTable
        Dim dtSessions As System.Data.DataTable
        Dim nLastSession, nTypeNumber As Integer
        Dim nLastTypeNumber As Integer
        Dim xdXMLReportDoc As System.Xml.Linq.XDocument
        Dim rowWkfol As System.Data.DataRow
        Dim rowSession As System.Data.DataRow
        Dim rowKampf As System.Data.DataRow
        Dim rowRecords As System.Data.DataRow
        Dim rowNewSession As System.Data.DataRow

        Dim xeXMLSessionRow As System.Xml.Linq.XElement
        Dim xeXMLEvent As System.Xml.Linq.XElement
        Dim xeXMLStructure As System.Xml.Linq.XElement

        Dim rowAltersklasse As System.Data.DataRow
        Dim xeXMLAltersklasse As System.Xml.Linq.XElement


        ' The empty namespace makes every element name unqualified, so the root serialises as
        ' plain <myResults>.
        Dim ns As System.Xml.Linq.XNamespace = ""
        Dim nsRoot As System.Xml.Linq.XName = ns + "myResults"
        Dim nsVersion As System.Xml.Linq.XName = ns + "version"
        Dim nsToken As System.Xml.Linq.XName = ns + "token"
        Dim nsType As System.Xml.Linq.XName = ns + "type"


        Dim cDistanz, cDisziplin, cGeschl, cRecordGeschl, cRecordDistanz, cRecordDisziplin, cCourse As String
        Dim cRecordRelay As String
        Dim cQuery, cRecordTable As String

        Dim cBezeichnung As String


        ' The declaration names UTF-16. XDocument.ToString leaves the declaration out, so the
        ' returned string starts at <myResults>, while the saved file keeps it.
        xdXMLReportDoc = New System.Xml.Linq.XDocument(New System.Xml.Linq.XDeclaration("1.0", "UTF-16", Nothing), Nothing)
        ' The header has a fixed order: version, token, then a type of EVENTS. Version and token
        ' are created empty and filled in right after.
        xdXMLReportDoc.Add(New System.Xml.Linq.XElement(nsRoot,
                            New System.Xml.Linq.XElement(nsVersion, ""),
                            New System.Xml.Linq.XElement(nsToken, ""),
                            New System.Xml.Linq.XElement(nsType, "EVENTS")
                       ))

        ' Version and token come from main at build time, so every document carries the current
        ' application values.
        xdXMLReportDoc.Element(nsRoot).Element(nsVersion).Value = main.ApplicationVersion
        xdXMLReportDoc.Element(nsRoot).Element(nsToken).Value = main.ApplicationToken


        vMainDBF = DBFReader2Table("main.dbf", "main")
        ' Only row 0 of kampf is used later, and its bahn2 value decides the course code for every
        ' event.
        vKampfDBF = DBFReader2Table("daten" & System.IO.Path.DirectorySeparatorChar & "kampf.dbf", "kampf")
        ' Sorting by wknr matters twice. The session builder takes the first event of each session
        ' in this order, and events inside a session element appear in this order.
        vWkfolDBF = DBFReader2Table("daten" & System.IO.Path.DirectorySeparatorChar & vMainDBF.Rows(0)("wkfol") & System.IO.Path.DirectorySeparatorChar & "wkfol.dbf", "wkfol", , "wknr")
        ' This table is scanned once per event and per record type in the record-table loop.
        vRecordsDBF = DBFReader2Table("daten" & System.IO.Path.DirectorySeparatorChar & "records.dbf", "records")


        ' Columns added by name only are String columns, so absn is stored as text and later
        ' matched against absn.ToString of each event.
        dtSessions = New System.Data.DataTable
        dtSessions.Columns.Add("absn")     ' Session number
        dtSessions.Columns.Add("datum")
        dtSessions.Columns.Add("einschwimmen")
        dtSessions.Columns.Add("beginn")


        ' Determine the highest session number
        nLastSession = 0
        ' An empty wkfol leaves nLastSession at 0. Then no session rows are built and the document
        ' holds only the header.
        For Each rowWkfol In vWkfolDBF.Rows
            If rowWkfol("absn") > nLastSession Then
                nLastSession = rowWkfol("absn")
            End If
        Next

        Dim nActualSession As Integer
        nActualSession = 1

        For Each rowWkfol In vWkfolDBF.Rows
            ' Session rows are numbered by a counter, not by absn. Session k takes its date and
            ' times from its first event in wknr order, or from the k-th wkfol row when no event
            ' has absn k. If wkfol has fewer rows than the highest absn, fewer sessions are
            ' produced.
            If nActualSession <= nLastSession Then
                ' With absn values 1, 1, 3 in wknr order, nLastSession is 3. Session 1 takes the
                ' first row, session 2 finds no absn-2 row and falls back to the second row, and
                ' session 3 takes the third row. The event loop later matches by absn, so session
                ' 2 is written with no events.
                Dim rowFirstEvent As System.Data.DataRow = If(vWkfolDBF.Rows.Cast(Of System.Data.DataRow).FirstOrDefault(Function(row) row("absn") = nActualSession), rowWkfol)
                rowNewSession = dtSessions.NewRow()
                rowNewSession("absn") = CStr(nActualSession)
                ' Produces an ISO date such as 2000-01-31 from the event's datum.
                rowNewSession("datum") = Format(rowFirstEvent("datum"), "yyyy-MM-dd")
                ' Appends seconds to the stored clock text, so a zeit of 08:30 becomes 08:30:00;
                ' beginn gets the same treatment from zeit2.
                rowNewSession("einschwimmen") = rowFirstEvent("zeit") & ":00"
                rowNewSession("beginn") = rowFirstEvent("zeit2") & ":00"
                dtSessions.Rows.Add(rowNewSession)
                nActualSession += 1
            End If
        Next

        nLastTypeNumber = 0
        ' Reads records.dbf into a second table only to find the highest typ. With no record rows,
        ' nLastTypeNumber stays 0 and the per-type record loop below runs zero times for every
        ' event.
        vRecordTypesDBF = DBFReader2Table("daten" & System.IO.Path.DirectorySeparatorChar & "records.dbf", "records")
        For Each rowRecords In vRecordTypesDBF.Rows
            If rowRecords("typ") > nLastTypeNumber Then
                nLastTypeNumber = rowRecords("typ")
            End If
        Next
        ' Only the maximum is kept, so the rows are dropped right away.
        vRecordTypesDBF.Clear()


        ' One session element per dtSessions row, in counter order 1, 2, 3 and so on.
        For Each rowSession In dtSessions.Rows
            ' DoEvents lets the status label repaint and keeps the window responsive during the
            ' long nested loops.
            main.ToolStripStatusLabel1.Text = "Creating meet structure: Session " & rowSession("absn").ToString & "..."
            Application.DoEvents()

            ' The date, warmup and daytime values are wrapped in CDATA, and officialmeeting is
            ' written as an empty element.
            xeXMLSessionRow = New System.Xml.Linq.XElement("session", New System.Xml.Linq.XAttribute("number", rowSession("absn")))
            xeXMLSessionRow.Add(New System.Xml.Linq.XElement("date", New System.Xml.Linq.XCData(rowSession("datum").ToString)))
            xeXMLSessionRow.Add(New System.Xml.Linq.XElement("warmup", New System.Xml.Linq.XCData(rowSession("einschwimmen").ToString)))
            xeXMLSessionRow.Add(New System.Xml.Linq.XElement("officialmeeting", ""))
            xeXMLSessionRow.Add(New System.Xml.Linq.XElement("daytime", New System.Xml.Linq.XCData(rowSession("beginn").ToString)))

            ' Every wkfol row is checked against each session, so the work grows with sessions
            ' times events. Matching rows keep their wknr order.
            For Each rowKampf In vWkfolDBF.Rows
                If rowKampf("absn").ToString = rowSession("absn").ToString Then
                    Application.DoEvents()

                    ' These defaults are reassigned by the Select Case blocks below; only the
                    ' distance default can survive, through no path, because the Case Else there
                    ' also assigns.
                    cDistanz = "50"     ' Default length is "50"
                    cDisziplin = "FR"     ' Default stroke is "Freistil"
                    cGeschl = "W"
                    cRecordTable = ""

                    ' Ermitteln der Distanz
                    Select Case rowKampf("laenge")
                        ' laenge codes 1 to 11 map to fixed distances in metres, for example code
                        ' 4 gives "200". Any other code is treated as a free distance.
                        Case "1"
                            cDistanz = "25"
                        Case "2"
                            cDistanz = "50"
                        Case "3"
                            cDistanz = "100"
                        Case "4"
                            cDistanz = "200"
                        Case "5"
                            cDistanz = "400"
                        Case "6"
                            cDistanz = "800"
                        Case "7"
                            cDistanz = "1500"
                        Case "8"
                            cDistanz = "3000"
                        Case "9"
                            cDistanz = "5000"
                        Case "10"
                            cDistanz = "10000"
                        Case "11"
                            cDistanz = "25000"
                        ' For example, a frei of "150m Lagen" with cmeter "m" yields "150". When
                        ' the separator does not occur, the whole free text becomes the distance.
                        Case Else
                            ' Free distance: take the meter count from the free text
                            cDistanz = rowKampf("frei").ToString.Split(vMainDBF.Rows(0)("cmeter"))(0)
                    End Select

                    ' Ermitteln der Disziplin
                    Select Case rowKampf("art")
                        ' Event stroke codes for the output: 1 BA, 2 BR, 3 FR, 4 BU, 5 ME. Any
                        ' other art value gives FR.
                        Case "1"
                            cDisziplin = "BA"
                        Case "2"
                            cDisziplin = "BR"
                        Case "3"
                            cDisziplin = "FR"
                        Case "4"
                            cDisziplin = "BU"
                        Case "5"
                            cDisziplin = "ME"
                        Case Else
                            cDisziplin = "FR"     ' Default "FR"
                    End Select

                    ' Anything other than W or M, including an empty wkge, is sent as X.
                    Select Case rowKampf("wkge")
                        Case "W"
                            cGeschl = "W"
                        Case "M"
                            cGeschl = "M"
                        Case Else
                            cGeschl = "X"
                    End Select

                    ' The record table is built as an HTML string and later placed in a CDATA
                    ' element, so its markup is not escaped.
                    cRecordTable &= "<table>"
                    ' A header row with six cells is written only when ptext1 is not blank. Each
                    ' cell passes through checkText so stored line breaks become <br>.
                    If rowKampf("ptext1").ToString.Trim.Length > 0 Then
                        cRecordTable &= "<tr>"
                        cRecordTable &= "<td>" & checkText(rowKampf("ptext1").ToString) & "</td>"
                        cRecordTable &= "<td>" & checkText(rowKampf("ptext2").ToString) & "</td>"
                        cRecordTable &= "<td>" & checkText(rowKampf("ptext3").ToString) & "</td>"
                        cRecordTable &= "<td>" & checkText(rowKampf("ptext4").ToString) & "</td>"
                        cRecordTable &= "<td>" & checkText(rowKampf("ptext5").ToString) & "</td>"
                        cRecordTable &= "<td>" & checkText(rowKampf("ptext6").ToString) & "</td>"
                        cRecordTable &= "</tr>"
                    End If
                    cRecordGeschl = cGeschl
                    ' The course comes from kampf row 0: a bahn2 of 50 gives LCM and any other
                    ' value gives SCM. It is the same for every event but is re-evaluated for each
                    ' one.
                    cCourse = IIf(vKampfDBF.Rows(0)("bahn2") = 50, "LCM", "SCM")


                    ' The record distance is the event distance text. It is compared below with
                    ' the trimmed distance column of records.dbf, so "100" matches "100 " but not
                    ' "0100".
                    cRecordDistanz = cDistanz

                    ' Stroke code used in the records table
                    cRecordDisziplin = ""
                    ' The records table uses its own stroke codes, which differ from the event
                    ' codes for art 1, 4 and 5: RU, SC and LA instead of BA, BU and ME.
                    Select Case rowKampf("art")
                        Case "1"
                            cRecordDisziplin = "RU"
                        Case "2"
                            cRecordDisziplin = "BR"
                        Case "3"
                            cRecordDisziplin = "FR"
                        Case "4"
                            cRecordDisziplin = "SC"
                        Case "5"
                            cRecordDisziplin = "LA"
                        Case Else
                            ' When no stroke is provided the event is most likely a freestyle event
                            cRecordDisziplin = "FR"
                    End Select
                    ' A relay event matches records whose relay column equals its team size
                    ' staffanz. An individual event matches relay "1".
                    cRecordRelay = IIf(rowKampf("staffel") = "true", rowKampf("staffanz"), "1")


                    ' Types are visited from 1 to the highest found, so record rows come out
                    ' grouped by ascending type, and in records.dbf row order within each type.
                    For nTypeNumber = 1 To nLastTypeNumber
                        cQuery = "zeigen=.T. and typ=" & nTypeNumber & " and geschl=""" & cRecordGeschl & """ and course=""" & cCourse & """ and distance=""" & cRecordDistanz & """ and stroke=""" & cRecordDisziplin & """ and relay=" & cRecordRelay


                        For Each rowRecords In vRecordsDBF.Rows
                            ' A record row is listed only when it is marked visible and matches
                            ' type, gender, course, trimmed distance, record stroke code and relay
                            ' size. And does not short-circuit, so every column is read for every
                            ' row.
                            If rowRecords("zeigen") = "True" And
                           rowRecords("typ") = CStr(nTypeNumber) And
                           rowRecords("geschl") = cRecordGeschl And
                           rowRecords("course") = cCourse And
                           (Trim(rowRecords("distance").ToString) = cRecordDistanz) And
                           rowRecords("stroke") = cRecordDisziplin And
                           rowRecords("relay") = cRecordRelay Then

                                ' Each record row has six cells: bez11, date, holder name, holder
                                ' nation, time, and city with meet nation in parentheses.
                                cRecordTable &= "<tr>"
                                cRecordTable &= "<td>" & checkText(rowRecords("bez11")) & "</td>"
                                ' The date format follows the upload language: MM/dd/yyyy for
                                ' English and dd.MM.yyyy for German. For any other language text
                                ' no date cell is written, and the row has five cells.
                                Select Case main.uploadlanguage.Text
                                    Case "English"
                                        ' A blank m_date gives an empty cell instead of a
                                        ' formatted date.
                                        cRecordTable &= "<td>" & checkText(If(rowRecords("m_date").ToString.Trim.Length > 0, Format(rowRecords("m_date"), "MM/dd/yyyy"), "")) & "</td>"
                                    Case "German"
                                        cRecordTable &= "<td>" & checkText(If(rowRecords("m_date").ToString.Trim.Length > 0, Format(rowRecords("m_date"), "dd.MM.yyyy"), "")) & "</td>"
                                End Select
                                ' For relay events the holder is built from a_nname and a_vname
                                ' joined by a space; otherwise a_name is used as stored.
                                cRecordTable &= "<td>" & checkText(IIf(rowKampf("staffel") = "true", rowRecords("a_nname") + " " + rowRecords("a_vname"), rowRecords("a_name"))) & "</td>"
                                cRecordTable &= "<td>" & checkText(rowRecords("a_nation")) & "</td>"
                                ' Removing "00h" drops a zero hour prefix, so a time stored as
                                ' 00h01:02.34 shows as 01:02.34.
                                cRecordTable &= "<td>" & checkText(rowRecords("time")).Replace("00h", "") & "</td>"
                                cRecordTable &= "<td>" & checkText(rowRecords("m_city")) & " (" & checkText(rowRecords("m_nation")) & ")</td>"
                                cRecordTable &= "</tr>"
                            End If

                        Next

                    Next
                    cRecordTable &= "</table>"

                    ' "<table></table>" has 15 characters, so a table with neither a header row
                    ' nor a record row is emptied. Any row adds at least nine characters and keeps
                    ' the table.
                    If cRecordTable.Length < 16 Then
                        cRecordTable = ""
                    End If

                    ' The round flags come from wkfol. finale combined with fwas 1, 2 or 3 sets
                    ' exactly one of a_final, b_final or final; for example finale true with fwas
                    ' "2" gives b_final 1 and the other two 0. quarterfinal, swimoff, c_final and
                    ' d_final are always 0.
                    xeXMLEvent = New System.Xml.Linq.XElement("event", New System.Xml.Linq.XAttribute("number", rowKampf("wknr")),
                                                       New System.Xml.Linq.XAttribute("preliminary", IIf(rowKampf("vorlauf") = "true", "1", "0")),
                                                       New System.Xml.Linq.XAttribute("intermediate", IIf(rowKampf("zwlauf") = "true", "1", "0")),
                                                       New System.Xml.Linq.XAttribute("quarterfinal", "0"),
                                                       New System.Xml.Linq.XAttribute("semifinal", IIf(rowKampf("halbfinale") = "true", "1", "0")),
                                                       New System.Xml.Linq.XAttribute("swimoff", "0"),
                                                       New System.Xml.Linq.XAttribute("a_final", IIf(rowKampf("finale") = "true" And rowKampf("fwas") = "1", "1", "0")),
                                                       New System.Xml.Linq.XAttribute("b_final", IIf(rowKampf("finale") = "true" And rowKampf("fwas") = "2", "1", "0")),
                                                       New System.Xml.Linq.XAttribute("c_final", "0"),
                                                       New System.Xml.Linq.XAttribute("d_final", "0"),
                                                       New System.Xml.Linq.XAttribute("final", IIf(rowKampf("finale") = "true" And rowKampf("fwas") = "3", "1", "0"))
                                                       )
                    ' wknr2 is sent as the external event number, next to the internal wknr in the
                    ' number attribute.
                    xeXMLEvent.Add(New System.Xml.Linq.XElement("external_number", rowKampf("wknr2")))
                    xeXMLEvent.Add(New System.Xml.Linq.XElement("relay", IIf(rowKampf("staffel") = "true", "1", "0")))
                    ' relaycount is the team size for relay events and 0 for individual events.
                    xeXMLEvent.Add(New System.Xml.Linq.XElement("relaycount", IIf(rowKampf("staffel") = "true", rowKampf("staffanz"), "0")))
                    xeXMLEvent.Add(New System.Xml.Linq.XElement("title", New System.Xml.Linq.XCData(Trim(rowKampf("wkname")))))
                    xeXMLEvent.Add(New System.Xml.Linq.XElement("gender", New System.Xml.Linq.XCData(cGeschl)))
                    xeXMLEvent.Add(New System.Xml.Linq.XElement("length", New System.Xml.Linq.XCData(cDistanz)))
                    xeXMLEvent.Add(New System.Xml.Linq.XElement("stroke", New System.Xml.Linq.XCData(cDisziplin)))
                    ' limit and intermediatecount are sent as empty elements.
                    xeXMLEvent.Add(New System.Xml.Linq.XElement("limit", ""))
                    xeXMLEvent.Add(New System.Xml.Linq.XElement("intermediatecount", ""))
                    xeXMLEvent.Add(New System.Xml.Linq.XElement("record", New System.Xml.Linq.XCData(cRecordTable)))

                    Dim vAltersklassenDBF As System.Data.DataTable
                    ' Each event has its own age-class table at daten/<wkfol>/ak<wknr>.dbf, sorted
                    ' by nr. If that file cannot be read, DBFReader2Table throws and the whole
                    ' structure export ends with no file saved.
                    vAltersklassenDBF = DBFReader2Table("daten" & System.IO.Path.DirectorySeparatorChar & vMainDBF.Rows(0)("wkfol") & System.IO.Path.DirectorySeparatorChar & "ak" & rowKampf("wknr") & ".dbf",
                                                        "ak" & rowKampf("wknr"),
                                                        ,
                                                        "nr")
                    For Each rowAltersklasse In vAltersklassenDBF.Rows
                        ' When the upload language is neither English nor German, no branch runs
                        ' and the age group title stays empty.
                        cBezeichnung = ""
                        Select Case main.uploadlanguage.Text
                            Case "English"
                                ' The label is trimmed and upper-cased, then matched against
                                ' English and German keywords. The year-of-birth keywords build a
                                ' title from the von and bis range.
                                Select Case rowAltersklasse("bez").ToString.ToUpper.Trim
                                    Case "YOB SUMMARIZED", "*YOB SUMMARIZED", "YEAR OF BIRTH", "AGEGROUP", "EACH YEAR OF BIRTH ITSELF", "YEAR OF BIRTH SUMMARIZED", "JAHRGANG", "*JAHRGANG", "*JAHRGANGSWEISE", "JAHRGANGSWEISE", "JAHRGÄNGE ZUSAMMENGEFASST", "*JAHRGÄNGE ZUSAMMENGEFASST", "JAHRGÄNGE ZUSAMMENGEFAßT", "*JAHRGÄNGE ZUSAMMENGEFAßT"
                                        ' von "0" means no lower limit and bis "9999" means no
                                        ' upper limit. Since the values are birth years, von 0
                                        ' with bis 2010 gives "Age class 2010 and older", and both
                                        ' limits open give "Open class".
                                        If rowAltersklasse("von") = "0" And rowAltersklasse("bis") = "9999" Then
                                            cBezeichnung = "Open class"
                                        ElseIf rowAltersklasse("von") = "0" And rowAltersklasse("bis") <> "9999" Then
                                            cBezeichnung = "Age class " & rowAltersklasse("bis") & " and older"
                                        ElseIf rowAltersklasse("von") <> "0" And rowAltersklasse("bis") = "9999" Then
                                            cBezeichnung = "Age class " & rowAltersklasse("von") & " and younger"
                                        Else
                                            ' For a closed range: equal years give one year,
                                            ' consecutive years give "2012/2013", and wider spans
                                            ' give "2010-2014". CInt throws on a von or bis that
                                            ' is not numeric.
                                            If CInt(rowAltersklasse("von")) = CInt(rowAltersklasse("bis")) Then
                                                cBezeichnung = "Age class " & rowAltersklasse("von")
                                            ElseIf (CInt(rowAltersklasse("von")) + 1) = CInt(rowAltersklasse("bis")) Then
                                                cBezeichnung = "Age class " & rowAltersklasse("von") & "/" & rowAltersklasse("bis")
                                            Else
                                                cBezeichnung = "Age class " & rowAltersklasse("von") & "-" & rowAltersklasse("bis")
                                            End If
                                        End If

                                    ' These keywords use only one limit: bis for the "and older"
                                    ' labels and von for the "and younger" labels. The other
                                    ' column is ignored.
                                    Case "AND OLDER", "UND ÄLTER", "UND AELTER"
                                        cBezeichnung = "Age class " & rowAltersklasse("bis") & " and older"
                                    Case "AND YOUNGER", "UND JÜNGER", "UND JUENGER"
                                        cBezeichnung = "Age class " & rowAltersklasse("von") & " and younger"
                                    Case "OPEN CLASS", "OFFEN"
                                        cBezeichnung = "Open class"
                                    ' The two age-group styles take their label from different
                                    ' columns: ak2 for the numeric style and ak1 for the letter
                                    ' style.
                                    Case "AG (20 25 ...)", "AK (20 25 ...)"
                                        cBezeichnung = "Age group " & rowAltersklasse("ak2").ToString.Trim
                                    Case "AG (A B ...)", "AK (A B ...)"
                                        cBezeichnung = "Age group " & rowAltersklasse("ak1").ToString.Trim
                                    Case "SENIORS", "SENIOREN"
                                        cBezeichnung = "Seniors"
                                    Case "JUNIORS", "JUNIOREN"
                                        cBezeichnung = "Juniors"
                                    Case "CHILDREN", "KINDER"
                                        cBezeichnung = "Children"
                                    Case "SCHOOLMATES", "SCHÜLER", "SCHUELER"
                                        cBezeichnung = "Schoolmates"
                                    Case "TEENS", "JUGEND"
                                        cBezeichnung = "Teens"
                                    ' Any other non-blank label is kept as written. When main's
                                    ' sonder9 is 1, the year range is added in parentheses. A
                                    ' blank label becomes "Open class".
                                    Case Else
                                        If rowAltersklasse("bez").ToString.Trim.Length > 0 Then
                                            If CInt(vMainDBF.Rows(0)("sonder9")) = 1 Then
                                                ' Create company specific name
                                                If CInt(rowAltersklasse("von")) = CInt(rowAltersklasse("bis")) Then
                                                    cBezeichnung = rowAltersklasse("bez").ToString.Trim & " (Age class " & rowAltersklasse("von") & ")"
                                                ElseIf (CInt(rowAltersklasse("von")) + 1) = CInt(rowAltersklasse("bis")) Then
                                                    cBezeichnung = rowAltersklasse("bez").ToString.Trim & " (Age class " & rowAltersklasse("von") & "/" & rowAltersklasse("bis") & ")"
                                                Else

                                                    If CInt(rowAltersklasse("von")) = 0 Then
                                                        cBezeichnung = rowAltersklasse("bez").ToString.Trim & " (Age class " & rowAltersklasse("bis") & " and older)"
                                                    ElseIf CInt(rowAltersklasse("bis")) = 9999 Then
                                                        cBezeichnung = rowAltersklasse("bez").ToString.Trim & " (Age class " & rowAltersklasse("von") & " and younger)"
                                                    Else
                                                        cBezeichnung = rowAltersklasse("bez").ToString.Trim & " (Age class " & rowAltersklasse("von") & "-" & rowAltersklasse("bis") & ")"
                                                    End If

                                                End If
                                            Else
                                                cBezeichnung = rowAltersklasse("bez").ToString.Trim
                                            End If
                                        Else
                                            cBezeichnung = "Open class"
                                        End If

                                End Select
                            ' Mirrors the English branch with German titles ("Jahrgang", "Offene
                            ' Wertung", "Altersklasse"), using the same keyword lists and the same
                            ' limit rules.
                            Case "German"
                                Select Case rowAltersklasse("bez").ToString.ToUpper.Trim
                                    Case "YOB SUMMARIZED", "*YOB SUMMARIZED", "YEAR OF BIRTH", "AGEGROUP", "EACH YEAR OF BIRTH ITSELF", "YEAR OF BIRTH SUMMARIZED", "JAHRGANG", "*JAHRGANG", "*JAHRGANGSWEISE", "JAHRGANGSWEISE", "JAHRGÄNGE ZUSAMMENGEFASST", "*JAHRGÄNGE ZUSAMMENGEFASST", "JAHRGÄNGE ZUSAMMENGEFAßT", "*JAHRGÄNGE ZUSAMMENGEFAßT"
                                        If rowAltersklasse("von") = "0" And rowAltersklasse("bis") = "9999" Then
                                            cBezeichnung = "Offene Wertung"
                                        ElseIf rowAltersklasse("von") = "0" And rowAltersklasse("bis") <> "9999" Then
                                            cBezeichnung = "Jahrgang " & rowAltersklasse("bis") & " und älter"
                                        ElseIf rowAltersklasse("von") <> "0" And rowAltersklasse("bis") = "9999" Then
                                            cBezeichnung = "Jahrgang " & rowAltersklasse("von") & " und jünger"
                                        Else
                                            If CInt(rowAltersklasse("von")) = CInt(rowAltersklasse("bis")) Then
                                                cBezeichnung = "Jahrgang " & rowAltersklasse("von")
                                            ElseIf (CInt(rowAltersklasse("von")) + 1) = CInt(rowAltersklasse("bis")) Then
                                                cBezeichnung = "Jahrgang " & rowAltersklasse("von") & "/" & rowAltersklasse("bis")
                                            Else
                                                cBezeichnung = "Jahrgang " & rowAltersklasse("von") & "-" & rowAltersklasse("bis")
                                            End If
                                        End If
                                    Case "AND OLDER", "UND ÄLTER", "UND AELTER"
                                        cBezeichnung = "Jahrgang " & rowAltersklasse("bis") & " und älter"
                                    Case "AND YOUNGER", "UND JÜNGER", "UND JUENGER"
                                        cBezeichnung = "Jahrgang " & rowAltersklasse("von") & " und jünger"
                                    Case "OPEN CLASS", "OFFEN"
                                        cBezeichnung = "Offene Wertung"
                                    Case "AG (20 25 ...)", "AK (20 25 ...)"
                                        cBezeichnung = "Altersklasse " & rowAltersklasse("ak2").ToString.Trim
                                    Case "AG (A B ...)", "AK (A B ...)"
                                        cBezeichnung = "Altersklasse " & rowAltersklasse("ak1").ToString.Trim
                                    Case "SENIORS", "SENIOREN"
                                        cBezeichnung = "Senioren"
                                    Case "JUNIORS", "JUNIOREN"
                                        cBezeichnung = "Junioren"
                                    Case "CHILDREN", "KINDER"
                                        cBezeichnung = "Kinder"
                                    Case "SCHOOLMATES", "SCHÜLER", "SCHUELER"
                                        cBezeichnung = "Schüler"
                                    Case "TEENS", "JUGEND"
                                        cBezeichnung = "Jugend"
                                    ' Same fallback as in English: a custom label is kept, the
                                    ' year range is added when sonder9 is 1, and a blank label
                                    ' becomes "Offene Wertung".
                                    Case Else
                                        If rowAltersklasse("bez").ToString.Trim.Length > 0 Then
                                            If CInt(vMainDBF.Rows(0)("sonder9")) = 1 Then
                                                ' Create company specific name
                                                If CInt(rowAltersklasse("von")) = CInt(rowAltersklasse("bis")) Then
                                                    cBezeichnung = rowAltersklasse("bez").ToString.Trim & " (Jahrgang " & rowAltersklasse("von") & ")"
                                                ElseIf (CInt(rowAltersklasse("von")) + 1) = CInt(rowAltersklasse("bis")) Then
                                                    cBezeichnung = rowAltersklasse("bez").ToString.Trim & " (Jahrgang " & rowAltersklasse("von") & "/" & rowAltersklasse("bis") & ")"
                                                Else

                                                    If CInt(rowAltersklasse("von")) = 0 Then
                                                        cBezeichnung = rowAltersklasse("bez").ToString.Trim & " (Jahrgang " & rowAltersklasse("bis") & " und älter)"
                                                    ElseIf CInt(rowAltersklasse("bis")) = 9999 Then
                                                        cBezeichnung = rowAltersklasse("bez").ToString.Trim & " (Jahrgang " & rowAltersklasse("von") & " und jünger)"
                                                    Else
                                                        cBezeichnung = rowAltersklasse("bez").ToString.Trim & " (Jahrgang " & rowAltersklasse("von") & "-" & rowAltersklasse("bis") & ")"
                                                    End If
                                                End If
                                            Else
                                                cBezeichnung = rowAltersklasse("bez").ToString.Trim
                                            End If
                                        Else
                                            cBezeichnung = "Offene Wertung"
                                        End If

                                End Select

                        End Select

                        ' nr is used both as the agegroup number and as its external_number. von
                        ' and bis are sent as yobmin and yobmax, the birth-year limits.
                        xeXMLAltersklasse = New System.Xml.Linq.XElement("agegroup", New System.Xml.Linq.XAttribute("number", rowAltersklasse("nr")))
                        xeXMLAltersklasse.Add(New System.Xml.Linq.XElement("external_number", rowAltersklasse("nr")))
                        xeXMLAltersklasse.Add(New System.Xml.Linq.XElement("title", New System.Xml.Linq.XCData(cBezeichnung)))
                        xeXMLAltersklasse.Add(New System.Xml.Linq.XElement("yobmin", rowAltersklasse("von")))
                        xeXMLAltersklasse.Add(New System.Xml.Linq.XElement("yobmax", rowAltersklasse("bis")))
                        xeXMLEvent.Add(xeXMLAltersklasse)
                    Next
                    ' The per-event table is no longer needed once its agegroup elements exist.
                    vAltersklassenDBF.Clear()

                    ' The event is attached to its session only after all its age groups have been
                    ' added.
                    xeXMLSessionRow.Add(xeXMLEvent)


                End If
            Next

            ' The session is appended to the root after all its events, so sessions appear in
            ' counter order after the version, token and type elements.
            xeXMLStructure = xdXMLReportDoc.Elements(nsRoot)(0)
            xeXMLStructure.Add(xeXMLSessionRow)
        Next


        ' Saving overwrites dataxchange.data in the current directory, the same file the
        ' start-list and results builders write.
        xdXMLReportDoc.Save("dataxchange.data")
        Return xdXMLReportDoc.ToString

    End Function


    ''' <summary>
    ''' Builds the STARTS document. With lExportData False it writes only the header with
    ''' removeexisting 1. Otherwise it exports each event selected in main's start-list view: for
    ''' every matching wkfol row whose wettk file exists, it adds one start element per entry, in
    ''' heat and lane order. Each start carries the club, the participant and an entry with the
    ''' seeded time. Events without a wettk file produce no event element.
    ''' </summary>
    Public Function MeetStartlist(ByVal lExportData As Boolean) As String
        Dim eExportEvent As System.Windows.Forms.ListViewItem
        Dim da As System.Data.DataTable
        Dim dw As System.Data.DataTable
        Dim dp As System.Data.DataTable
        Dim dm As System.Data.DataTable
        Dim rowWkfol As System.Data.DataRow
        Dim xeXMLEvent As System.Xml.Linq.XElement
        Dim xeXMLStructure As System.Xml.Linq.XElement
        Dim xeXMLClub As System.Xml.Linq.XElement
        Dim xeXMLParticipant As System.Xml.Linq.XElement
        Dim xeXMLStart As System.Xml.Linq.XElement
        Dim rowResultmain As System.Data.DataRow
        Dim rowClub As System.Data.DataRow
        Dim xdXMLReportDoc As System.Xml.Linq.XDocument
        Dim xeXMLZeitmeldung As System.Xml.Linq.XElement

        Dim ns As System.Xml.Linq.XNamespace = ""
        Dim nsRoot As System.Xml.Linq.XName = ns + "myResults"
        Dim nsVersion As System.Xml.Linq.XName = ns + "version"
        Dim nsToken As System.Xml.Linq.XName = ns + "token"
        Dim nsType As System.Xml.Linq.XName = ns + "type"
        ' removeexisting begins at 0 and is set to 1 below for a clearing call or a full
        ' selection.
        Dim nsRemoveExisting As System.Xml.Linq.XName = ns + "removeexisting"

        xdXMLReportDoc = New System.Xml.Linq.XDocument(New System.Xml.Linq.XDeclaration("1.0", "UTF-16", Nothing), Nothing)
        xdXMLReportDoc.Add(New System.Xml.Linq.XElement(nsRoot,
                            New System.Xml.Linq.XElement(nsVersion, ""),
                            New System.Xml.Linq.XElement(nsToken, ""),
                            New System.Xml.Linq.XElement(nsType, "STARTS"),
                            New System.Xml.Linq.XElement(nsRemoveExisting, "0")
                       ))

        xdXMLReportDoc.Element(nsRoot).Element(nsVersion).Value = main.ApplicationVersion
        xdXMLReportDoc.Element(nsRoot).Element(nsToken).Value = main.ApplicationToken

        ' A call with lExportData False sends an empty start list that only asks for existing
        ' starts to be removed.
        If lExportData = False Then
            xdXMLReportDoc.Element(nsRoot).Element(nsRemoveExisting).Value = "1"
        Else
            ' Selecting every listed event also sets removeexisting to 1; for example 12 of 12
            ' gives 1, while 11 of 12 leaves 0.
            If main.startlistevents.SelectedItems.Count = main.startlistevents.Items.Count Then
                xdXMLReportDoc.Element(nsRoot).Element(nsRemoveExisting).Value = "1"
            End If

            dm = DBFReader2Table("main.dbf", "main")

            da = DBFReader2Table("daten" & System.IO.Path.DirectorySeparatorChar & "vernam.dbf", "vernam")
            ' The event list comes from the same wkfol folder named in main row 0 as in the
            ' structure export, sorted by wknr.
            dp = DBFReader2Table("daten" & System.IO.Path.DirectorySeparatorChar & dm.Rows(0)("wkfol") & System.IO.Path.DirectorySeparatorChar & "wkfol.dbf", "wkfol", , "wknr")

            ' Only selected list items are exported. SubItems(0) holds the event number to match
            ' and SubItems(1) the text shown in the status line.
            For Each eExportEvent In main.startlistevents.SelectedItems
                main.ToolStripStatusLabel1.Text = "Creating meet startlist, event " & eExportEvent.SubItems(1).Text & "..."
                Application.DoEvents()
                For Each rowWkfol In dp.Rows
                    Application.DoEvents()
                    ' The wknr value is trimmed before it is compared with the list text, so
                    ' padded DBF values still match.
                    If Trim(rowWkfol("wknr").ToString) = eExportEvent.SubItems(0).Text Then

                        xeXMLEvent = New System.Xml.Linq.XElement("event", New System.Xml.Linq.XAttribute("number", rowWkfol("wknr")))

                        ' The existence check means a selected event without a
                        ' protokol/<wkfol>/wettk<wknr>.dbf file is skipped without an error.
                        If System.IO.File.Exists("protokol" & System.IO.Path.DirectorySeparatorChar & dm.Rows(0)("wkfol") & System.IO.Path.DirectorySeparatorChar & "wettk" & rowWkfol("wknr") & ".dbf") Then
                            ' Sorting by lauf1 and then bahn1 puts the starts in heat order, with
                            ' lanes ascending inside each heat.
                            dw = DBFReader2Table("protokol" & System.IO.Path.DirectorySeparatorChar & dm.Rows(0)("wkfol") & System.IO.Path.DirectorySeparatorChar & "wettk" & rowWkfol("wknr") & ".dbf",
                                                "wettk" & rowWkfol("wknr"),
                                                ,
                                                "lauf1, bahn1")
                            For Each rowResultmain In dw.Rows
                                Application.DoEvents()

                                ' A start element is created for every entry row. Club,
                                ' participant and entry are added once for each vernam row whose
                                ' namek equals the entry's verein, so with no match the start
                                ' holds only heat and lane.
                                xeXMLStart = New System.Xml.Linq.XElement("start",
                                                New System.Xml.Linq.XAttribute("heat", Trim(rowResultmain("lauf1").ToString)),
                                                New System.Xml.Linq.XAttribute("lane", Trim(rowResultmain("bahn1").ToString)))

                                For Each rowClub In da.Rows
                                    Application.DoEvents()
                                    If rowClub("namek").ToString = rowResultmain("verein").ToString Then
                                        xeXMLClub = New System.Xml.Linq.XElement("club")
                                        ' Club fields are trimmed and wrapped in CDATA; lsv is
                                        ' sent as the region.
                                        xeXMLClub.Add(New System.Xml.Linq.XElement("name", New System.Xml.Linq.XCData(Trim(rowClub("namel")))))
                                        xeXMLClub.Add(New System.Xml.Linq.XElement("code", New System.Xml.Linq.XCData(Trim(rowClub("idverein")))))
                                        xeXMLClub.Add(New System.Xml.Linq.XElement("nation", New System.Xml.Linq.XCData(Trim(rowClub("land")))))
                                        xeXMLClub.Add(New System.Xml.Linq.XElement("website", New System.Xml.Linq.XCData(Trim(rowClub("internet")))))
                                        xeXMLClub.Add(New System.Xml.Linq.XElement("region", New System.Xml.Linq.XCData(Trim(rowClub("lsv")))))
                                        xeXMLStart.Add(xeXMLClub)

                                        xeXMLParticipant = New System.Xml.Linq.XElement("participant")
                                        ' Relay entries carry the team number snr and a generated
                                        ' name such as "2. Team" in English or "2. Mannschaft" in
                                        ' German. Names are left empty and birthdate is the
                                        ' placeholder 0000-01-01.
                                        If rowWkfol("staffel") = "True" Then
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("relay", "1"))
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("relaynumber", New System.Xml.Linq.XCData(Trim(rowResultmain("snr")))))

                                            Select Case main.uploadlanguage.Text
                                                Case "English"
                                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("relayname", New System.Xml.Linq.XCData(Trim(rowResultmain("snr")) & ". Team")))
                                                Case "German"
                                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("relayname", New System.Xml.Linq.XCData(Trim(rowResultmain("snr")) & ". Mannschaft")))
                                            End Select

                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("lastname", New System.Xml.Linq.XCData("")))
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("firstname", New System.Xml.Linq.XCData("")))
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("birthdate", New System.Xml.Linq.XCData("0000-01-01")))
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("gender", New System.Xml.Linq.XCData(Trim(rowResultmain("geschl")))))
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("nation", ""))
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("imglink", ""))
                                        Else
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("relay", "0"))
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("relaynumber", ""))
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("relayname", ""))
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("lastname", New System.Xml.Linq.XCData(Trim(rowResultmain("nachname").ToString))))
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("firstname", New System.Xml.Linq.XCData(Trim(rowResultmain("vorname").ToString))))
                                            ' Only a birth year is stored, so it becomes 1 January
                                            ' of that year; a jahrg of 2009 gives 2009-01-01.
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("birthdate", New System.Xml.Linq.XCData(Trim(rowResultmain("jahrg").ToString) & "-01-01")))
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("gender", New System.Xml.Linq.XCData(Trim(rowResultmain("geschl")))))
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("nation", ""))
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("imglink", ""))
                                        End If
                                        xeXMLStart.Add(xeXMLParticipant)


                                        ' The entry repeats heat and lane as external_heat and
                                        ' external_lane and leaves ageclass empty.
                                        xeXMLZeitmeldung = New System.Xml.Linq.XElement("entry")
                                        xeXMLZeitmeldung.Add(New System.Xml.Linq.XElement("external_heat", Trim(rowResultmain("lauf1").ToString)))
                                        xeXMLZeitmeldung.Add(New System.Xml.Linq.XElement("external_lane", Trim(rowResultmain("bahn1").ToString)))
                                        xeXMLZeitmeldung.Add(New System.Xml.Linq.XElement("ageclass", New System.Xml.Linq.XCData("")))
                                        ' The first two characters of mzeit are skipped and the
                                        ' next 11 are passed on; the appended spaces fill shorter
                                        ' values and Time2ms trims them again. For "xx01:02,34"
                                        ' the slice "01:02,34" becomes 6234 hundredths.
                                        xeXMLZeitmeldung.Add(New System.Xml.Linq.XElement("swimtime", Time2ms((rowResultmain("mzeit").ToString & Space(11)).Substring(2, 11))))
                                        xeXMLStart.Add(xeXMLZeitmeldung)

                                    End If
                                Next
                                xeXMLEvent.Add(xeXMLStart)
                            Next

                            ' The event element is added to the root only inside the file-exists
                            ' branch, after all its starts.
                            xeXMLStructure = xdXMLReportDoc.Elements(nsRoot)(0)
                            xeXMLStructure.Add(xeXMLEvent)
                        End If
                    End If

                Next
            Next
        End If

        ' Writes the same dataxchange.data file as the other builders, replacing whatever was
        ' there.
        xdXMLReportDoc.Save("dataxchange.data")
        Return xdXMLReportDoc.ToString

    End Function

    ''' <summary>
    ''' Builds the RESULTS document. With lExportData False it writes only the header with
    ''' removeexisting 1. Otherwise it reads presse.dbf once and, for each event selected in main's
    ''' result view, adds one result per presse row whose pwknr equals the event number. Each result
    ''' carries the club, the participant, the place or a status code, details, remarks, the time in
    ''' hundredths and the points. Unlike the start list, every selected event gets an event
    ''' element, even one without rows.
    ''' </summary>
    Public Function MeetResults(ByVal lExportData As Boolean) As String
        Dim eExportEvent As System.Windows.Forms.ListViewItem
        Dim da As System.Data.DataTable
        Dim dw As System.Data.DataTable
        Dim dp As System.Data.DataTable
        Dim dm As System.Data.DataTable
        Dim rowResultmain As System.Data.DataRow
        Dim rowClub As System.Data.DataRow
        Dim xeXMLEvent As System.Xml.Linq.XElement
        Dim xeXMLStructure As System.Xml.Linq.XElement
        Dim xeXMLClub As System.Xml.Linq.XElement
        Dim xeXMLParticipant As System.Xml.Linq.XElement
        Dim xeXMLResult As System.Xml.Linq.XElement
        Dim xeXMLInnerResult As System.Xml.Linq.XElement
        Dim cDetail, cMerker, cZwzeiten, cDetailsText As String
        Dim xdXMLReportDoc As System.Xml.Linq.XDocument

        Dim ns As System.Xml.Linq.XNamespace = ""
        Dim nsRoot As System.Xml.Linq.XName = ns + "myResults"
        Dim nsVersion As System.Xml.Linq.XName = ns + "version"
        Dim nsToken As System.Xml.Linq.XName = ns + "token"
        Dim nsType As System.Xml.Linq.XName = ns + "type"
        Dim nsRemoveExisting As System.Xml.Linq.XName = ns + "removeexisting"

        xdXMLReportDoc = New System.Xml.Linq.XDocument(New System.Xml.Linq.XDeclaration("1.0", "UTF-16", Nothing), Nothing)
        xdXMLReportDoc.Add(New System.Xml.Linq.XElement(nsRoot,
                            New System.Xml.Linq.XElement(nsVersion, ""),
                            New System.Xml.Linq.XElement(nsToken, ""),
                            New System.Xml.Linq.XElement(nsType, "RESULTS"),
                            New System.Xml.Linq.XElement(nsRemoveExisting, "0")
                       ))

        xdXMLReportDoc.Element(nsRoot).Element(nsVersion).Value = main.ApplicationVersion
        xdXMLReportDoc.Element(nsRoot).Element(nsToken).Value = main.ApplicationToken


        If lExportData = False Then
            xdXMLReportDoc.Element(nsRoot).Element(nsRemoveExisting).Value = "1"
        Else

            ' As in the start list, selecting every listed event asks the receiver to replace all
            ' existing results.
            If main.resultlistevents.SelectedItems.Count = main.resultlistevents.Items.Count Then
                xdXMLReportDoc.Element(nsRoot).Element(nsRemoveExisting).Value = "1"
            End If

            dm = DBFReader2Table("main.dbf", "main")
            da = DBFReader2Table("daten" & System.IO.Path.DirectorySeparatorChar & "vernam.dbf", "vernam")
            dp = DBFReader2Table("daten" & System.IO.Path.DirectorySeparatorChar & dm.Rows(0)("wkfol") & System.IO.Path.DirectorySeparatorChar & "wkfol.dbf", "wkfol", , "wknr")
            ' presse.dbf is read once for all events. The sort by ab, pwknr, sortnr and sortnr2
            ' fixes the order of results inside each event, grouped by age group sortnr.
            dw = DBFReader2Table("protokol" & System.IO.Path.DirectorySeparatorChar & dm.Rows(0)("wkfol") & System.IO.Path.DirectorySeparatorChar & "presse.dbf", "presse", , "ab, pwknr, sortnr, sortnr2")

            For Each eExportEvent In main.resultlistevents.SelectedItems
                main.ToolStripStatusLabel1.Text = "Creating meet results, event " & eExportEvent.SubItems(1).Text & "..."
                Application.DoEvents()
                ' The event number is taken from the list text, not from the DBF, so it matches
                ' the pwknr comparison below.
                xeXMLEvent = New System.Xml.Linq.XElement("event", New System.Xml.Linq.XAttribute("number", eExportEvent.SubItems(0).Text))
                For Each rowResultmain In dw.Rows
                    Application.DoEvents()
                    ' pwknr is compared without trimming, unlike the trimmed wknr match in the
                    ' start list.
                    If rowResultmain("pwknr").ToString = eExportEvent.SubItems(0).Text Then
                        ' The outer result carries the age group through sortnr; the inner result
                        ' element added below holds the actual values.
                        xeXMLResult = New System.Xml.Linq.XElement("result", New System.Xml.Linq.XAttribute("agegroupnumber", Trim(rowResultmain("sortnr").ToString)))

                        For Each rowClub In da.Rows
                            Application.DoEvents()
                            ' Clubs are matched on vkurz here instead of verein. A result with no
                            ' matching club gets neither a club nor a participant nor an inner
                            ' result.
                            If rowClub("namek").ToString = rowResultmain("vkurz").ToString Then
                                xeXMLClub = New System.Xml.Linq.XElement("club")
                                xeXMLClub.Add(New System.Xml.Linq.XElement("name", New System.Xml.Linq.XCData(Trim(rowClub("namel")))))
                                xeXMLClub.Add(New System.Xml.Linq.XElement("code", New System.Xml.Linq.XCData(Trim(rowClub("idverein")))))
                                xeXMLClub.Add(New System.Xml.Linq.XElement("nation", New System.Xml.Linq.XCData(Trim(rowClub("land")))))
                                xeXMLClub.Add(New System.Xml.Linq.XElement("website", New System.Xml.Linq.XCData(Trim(rowClub("internet")))))
                                xeXMLClub.Add(New System.Xml.Linq.XElement("region", New System.Xml.Linq.XCData(Trim(rowClub("lsv")))))
                                xeXMLResult.Add(xeXMLClub)


                                xeXMLParticipant = New System.Xml.Linq.XElement("participant")

                                ' Relay results use abmel_snr for the team number and generated
                                ' name; individual results use the abmel_nn, abmel_vn and
                                ' abmel_jhg columns.
                                If rowResultmain("staffel") = "True" Then
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("relay", "1"))
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("relaynumber", New System.Xml.Linq.XCData(Trim(rowResultmain("abmel_snr")))))

                                    Select Case main.uploadlanguage.Text
                                        Case "English"
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("relayname", New System.Xml.Linq.XCData(Trim(rowResultmain("abmel_snr")) & ". Team")))
                                        Case "German"
                                            xeXMLParticipant.Add(New System.Xml.Linq.XElement("relayname", New System.Xml.Linq.XCData(Trim(rowResultmain("abmel_snr")) & ". Mannschaft")))
                                    End Select

                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("lastname", New System.Xml.Linq.XCData("")))
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("firstname", New System.Xml.Linq.XCData("")))
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("birthdate", New System.Xml.Linq.XCData("0000-01-01")))
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("gender", New System.Xml.Linq.XCData(Trim(rowResultmain("geschl")))))
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("nation", ""))
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("imglink", ""))
                                Else
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("relay", "0"))
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("relaynumber", ""))
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("relayname", ""))
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("lastname", New System.Xml.Linq.XCData(Trim(rowResultmain("abmel_nn").ToString))))
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("firstname", New System.Xml.Linq.XCData(Trim(rowResultmain("abmel_vn").ToString))))
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("birthdate", New System.Xml.Linq.XCData(Trim(rowResultmain("abmel_jhg").ToString) & "-01-01")))
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("gender", New System.Xml.Linq.XCData(Trim(rowResultmain("geschl")))))
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("nation", ""))
                                    xeXMLParticipant.Add(New System.Xml.Linq.XElement("imglink", ""))
                                End If
                                xeXMLResult.Add(xeXMLParticipant)


                                xeXMLInnerResult = New System.Xml.Linq.XElement("result")
                                xeXMLInnerResult.Add(New System.Xml.Linq.XElement("ageclass", New System.Xml.Linq.XCData(Trim(rowResultmain("ak").ToString))))

                                ' Status flags take priority over the place, in this order: disqu
                                ' 999999, nas 999998, ow 999997, ag 999996. A row that is both
                                ' disqualified and absent gets 999999.
                                If rowResultmain("disqu").ToString = "True" Then
                                    xeXMLInnerResult.Add(New System.Xml.Linq.XElement("place", "999999"))
                                ElseIf rowResultmain("nas").ToString = "True" Then
                                    xeXMLInnerResult.Add(New System.Xml.Linq.XElement("place", "999998"))
                                ElseIf rowResultmain("ow").ToString = "True" Then
                                    xeXMLInnerResult.Add(New System.Xml.Linq.XElement("place", "999997"))
                                ElseIf rowResultmain("ag").ToString = "True" Then
                                    xeXMLInnerResult.Add(New System.Xml.Linq.XElement("place", "999996"))
                                Else
                                    ' A negative platz is sent as 999000; for example platz -1
                                    ' gives 999000, while platz 3 is sent as "3".
                                    If CInt(rowResultmain("platz").ToString) < 0 Then
                                        xeXMLInnerResult.Add(New System.Xml.Linq.XElement("place", "999000"))
                                    Else
                                        xeXMLInnerResult.Add(New System.Xml.Linq.XElement("place", New System.Xml.Linq.XCData(rowResultmain("platz").ToString)))
                                    End If
                                End If


                                ' Details start with sonderzeit and sonder2 joined by a space.
                                ' zusatztext follows after a <br> when the first part is not
                                ' empty; for example "" plus "X" with zusatztext "Y" gives
                                ' "X<br>Y".
                                cDetailsText = Trim(Trim(rowResultmain("sonderzeit").ToString) & " " & Trim(rowResultmain("sonder2").ToString))
                                If Trim(rowResultmain("zusatztext").ToString).Length > 0 Then
                                    If Trim(cDetailsText).Length > 0 Then
                                        cDetailsText = cDetailsText & "<br>"
                                    End If
                                    cDetailsText = cDetailsText & Trim(rowResultmain("zusatztext").ToString)
                                End If

                                Dim cName As String
                                ' When sortnr2 is "1" and enm is not empty, the name text is
                                ' wrapped in a line-through span; otherwise enm is used as it
                                ' stands.
                                cName = IIf(Trim(rowResultmain("sortnr2").ToString) = "1" And Trim(rowResultmain("enm").ToString).Length > 0,
                                         "<span style=""text-decoration: line-through"">" & Trim(rowResultmain("enm").ToString) & "</span>",
                                         Trim(rowResultmain("enm").ToString))


                                ' Remarks join sonder, the name text and rekord with single
                                ' spaces. Only the outer spaces are trimmed at output, so empty
                                ' sonder and enm with rekord "WR" give "WR".
                                cMerker = Trim(rowResultmain("sonder").ToString) & " " & cName & " " & Trim(rowResultmain("rekord").ToString)
                                cZwzeiten = Trim(rowResultmain("zwzeiten").ToString)
                                ' Split times keep their CR line breaks as <br> and their tabs as
                                ' spaces. A value that is only one break is treated as empty.
                                cZwzeiten = cZwzeiten.Replace(vbCr, "<br>")
                                cZwzeiten = cZwzeiten.Replace(vbTab, " ")

                                If cZwzeiten = "<br>" Then
                                    cZwzeiten = ""
                                End If

                                ' Split times and details are joined with a <br> when both exist.
                                ' Either one alone is used as it is, and when both are empty the
                                ' detail is an empty CDATA.
                                cDetail = ""
                                If Trim(cZwzeiten).Length > 0 And cDetailsText.Length > 0 Then
                                    cDetail = Trim(cZwzeiten) & "<br>" & Trim(cDetailsText)
                                ElseIf Trim(cZwzeiten).Length = 0 And cDetailsText.Length > 0 Then
                                    cDetail = Trim(cDetailsText)
                                ElseIf Trim(cZwzeiten).Length > 0 And cDetailsText.Length = 0 Then
                                    cDetail = Trim(cZwzeiten)
                                End If

                                xeXMLInnerResult.Add(New System.Xml.Linq.XElement("detail", New System.Xml.Linq.XCData(cDetail)))
                                xeXMLInnerResult.Add(New System.Xml.Linq.XElement("additional", New System.Xml.Linq.XCData(Trim(cMerker))))
                                ' endzeit goes through Time2ms, so the time is sent as a whole
                                ' number of hundredths.
                                xeXMLInnerResult.Add(New System.Xml.Linq.XElement("swimtime", New System.Xml.Linq.XCData(Time2ms(Trim(rowResultmain("endzeit").ToString)))))
                                ' The len column is sent as points.
                                xeXMLInnerResult.Add(New System.Xml.Linq.XElement("points", New System.Xml.Linq.XCData(Trim(rowResultmain("len").ToString))))
                                xeXMLResult.Add(xeXMLInnerResult)

                            End If
                        Next

                        ' The outer result is added whether or not a club matched, so an unmatched
                        ' row leaves a result carrying only agegroupnumber.
                        xeXMLEvent.Add(xeXMLResult)
                    End If
                Next

                ' Each selected event is appended to the root after all its results, in selection
                ' order.
                xeXMLStructure = xdXMLReportDoc.Elements(nsRoot)(0)
                xeXMLStructure.Add(xeXMLEvent)
            Next

        End If

        ' Writes the same dataxchange.data file as the other builders, replacing whatever was
        ' there.
        xdXMLReportDoc.Save("dataxchange.data")
        Return xdXMLReportDoc.ToString

    End Function

    ''' <summary>
    ''' Turns time text in the form HHhMM:SS.hh into hundredths of a second. Shorter values are
    ''' completed from the right end of the template 00h00:00.00, and a single fractional digit is
    ''' padded with a zero. For example "1:02.3" becomes "1:02.30", then "00h01:02.30", and gives
    ''' 6000 + 200 + 30 = 6230. Text longer than 11 characters after padding returns 0.
    ''' </summary>
    Function Time2ms(ByVal cTime As String) As Integer
        cTime = Trim(cTime)
        Dim nTimeValue As Integer = 0
        Dim nDecIndex, nCommaIndex As Integer

        ' Detect decimal point and comma separator
        nDecIndex = cTime.IndexOf(".")
        ' A comma, if present, decides the fraction check before a dot does; a value with both
        ' uses the comma.
        nCommaIndex = cTime.IndexOf(",")

        ' A bare "00h", the hour prefix with nothing after it, counts as zero time.
        If cTime.Length = 3 And cTime = "00h" Then cTime = "00h00:00.00"

        If nCommaIndex >= 0 Then
            ' With one digit after the separator, a zero is added; for example "59.9" becomes
            ' "59.90", which later gives 5990.
            If nCommaIndex + 3 > cTime.Length Then
                cTime = cTime & "0"
            End If
        ElseIf nDecIndex >= 0 Then
            If nDecIndex + 3 > cTime.Length Then
                cTime = cTime & "0"
            End If
        End If

        ' The left padding depends only on length: an empty value gives zero, and "5" gives
        ' "00h00:00.05".
        If cTime.Length = 0 Then
            cTime = "00h00:00.00"
        ElseIf cTime.Length = 1 Then
            cTime = "00h00:00.0" & cTime
        ElseIf cTime.Length = 2 Then
            cTime = "00h00:00." & cTime
        ElseIf cTime.Length = 3 Then
            cTime = "00h00:00" & cTime
        ElseIf cTime.Length = 4 Then
            cTime = "00h00:0" & cTime
        ElseIf cTime.Length = 5 Then
            cTime = "00h00:" & cTime
        ElseIf cTime.Length = 6 Then
            cTime = "00h00" & cTime
        ElseIf cTime.Length = 7 Then
            cTime = "00h0" & cTime
        ElseIf cTime.Length = 8 Then
            cTime = "00h" & cTime
        ElseIf cTime.Length = 9 Then
            cTime = "00" & cTime
        ElseIf cTime.Length = 10 Then
            cTime = "0" & cTime
        End If

        ' Fields are read at fixed positions 0, 3, 6 and 9, and the separator characters are never
        ' checked, so "." and "," both work as the decimal mark. A non-digit in any of these
        ' positions makes CDbl throw.
        If cTime.Length = 11 Then
            nTimeValue = nTimeValue + (CDbl(cTime.Substring(0, 2)) * 60 * 60 * 100)
            nTimeValue = nTimeValue + (CDbl(cTime.Substring(3, 2)) * 60 * 100)
            nTimeValue = nTimeValue + (CDbl(cTime.Substring(6, 2)) * 100)
            nTimeValue = nTimeValue + (CDbl(cTime.Substring(9, 2)) * 1)
        End If

        Return nTimeValue

    End Function


    ''' <summary>
    ''' Reads one DBF table through the Visual FoxPro OLE DB provider. DBFWhere and DBFOrder are
    ''' appended verbatim as SQL clauses. On any failure, an E entry is logged, a modal message is
    ''' shown and a DataException is thrown, so that no caller goes on with a missing table.
    ''' </summary>
    Public Function DBFReader2Table(ByVal DBFFileName As String, ByVal DBFTableName As String, Optional ByVal DBFWhere As String = "", Optional ByVal DBFOrder As String = "") As DataTable

        ' Build the connection string
        Dim connectionString As String = "Provider=vfpoledb;Data Source=" & DBFFileName & ";Collating Sequence=MACHINE; CODEPAGE=1252;"
        ' Data Source is the path of the DBF file itself; the table is then named in the FROM
        ' clause. Code page 1252 and machine collation decide how text is decoded and sorted.
        Dim SQLQuery As String

        ' Create a connection object.
        Dim connection As New System.Data.OleDb.OleDbConnection(connectionString)

        ' Create a data table to add the data
        Dim table As New DataTable()

        ' For example, table "wkfol" with order "wknr" gives "select * from wkfol order by wknr".
        SQLQuery = "select * from " & DBFTableName

        ' The where clause is appended only when it is non-empty. The builders in this module
        ' never pass one.
        If DBFWhere.Length > 0 Then
            SQLQuery = SQLQuery & " where " & DBFWhere
        End If

        ' The order clause is what sorts wkfol by wknr, wettk files by heat and lane, and presse
        ' by age group.
        If DBFOrder.Length > 0 Then
            SQLQuery = SQLQuery & " order by " & DBFOrder
        End If

        ' Create the query command
        Dim command As New System.Data.OleDb.OleDbCommand(SQLQuery, connection)

        ' Opening, executing and loading are all inside the Try, so a missing file, a lock or a
        ' bad query all take the same failure path.
        Try
            ' Open Database
            connection.Open()

            ' Read table from DBF file
            Dim reader As System.Data.OleDb.OleDbDataReader = command.ExecuteReader()

            ' Load result set into the table
            table.Load(reader)

            ' Close Database
            connection.Close()
        Catch ex As Exception
            ' The full exception text goes into the E log line. The message names a lock, but the
            ' same line is written for any failure.
            AddLog("E", "DBF file is locked. Access not granted: " & DBFFileName & " / " & ex.ToString)
            ' The modal box blocks until the user closes it, and only then is the exception
            ' thrown.
            MsgBox("FENMENO® DataXChange cannot access a needed data file (" & DBFTableName & "). Please ensure that the files are not locked. Data upload may not be complete.", vbExclamation)
            ' The file name becomes the message and the original error becomes the inner
            ' exception. None of the three builders catches it, so their export stops here.
            Throw New DataException(DBFFileName, ex)
        Finally
            ' Close also runs after a failure; calling it on a connection that is already closed
            ' does nothing.
            connection.Close()
        End Try

        ' Column types come from the provider, which is why callers compare values with late
        ' binding and ToString.
        Return table
    End Function

End Module
