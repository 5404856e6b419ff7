''' <summary>
''' The rules that the sync jobs rest on, through allgemein's public calls on the sample meet, with
''' the form's default instance started on it as the program starts it.
''' </summary>
Public Class RulesTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own scratch folder and
    ''' form; NewFolder is declared first because field initializers run in order and the form's
    ''' Load reads the working folder that NewFolder sets.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly Form As main = StartForm()

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
    End Sub

    <Fact>
    Public Sub Time2msAndCheckText()
        ' Results count hundredths of a second: 01:02.34 is 1×6000 + 2×100 + 34 = 6234, and
        ' 01h02:03,45 is 360000 + 12000 + 300 + 45 = 372345. A single decimal counts as tenths (.3
        ' gives 30) and a comma works as the decimal mark. A three-digit hour with three decimals
        ' is expected to give 0.
        Assert.Equal(6234, allgemein.Time2ms("01:02.34"))
        Assert.Equal(6230, allgemein.Time2ms(" 1:02.3 "))
        Assert.Equal(372345, allgemein.Time2ms("01h02:03,45"))
        Assert.Equal(34, allgemein.Time2ms("34"))
        Assert.Equal(0, allgemein.Time2ms("00h"))
        Assert.Equal(0, allgemein.Time2ms("001h02:03.456"))
        ' Outer spaces are trimmed, CRLF and LF followed by CR each become one <br>, and a lone LF
        ' is kept as it is.
        Assert.Equal("a<br>b<br>c" & vbLf & "d", allgemein.checkText("  a" & vbCrLf & "b" & vbLf & vbCr & "c" & vbLf & "d "))
    End Sub

    <Fact>
    Public Sub EventsCarryTheirSessionAttributesDistancesAndStrokes()
        Dim meetStructure As XDocument = XDocument.Parse(allgemein.MeetStructureData())
        ' One string per event: number, preliminary and final flags, relay, relaycount, gender,
        ' length, stroke; only event 3 is a relay, with four swimmers and gender X.
        Assert.Equal({"1 1 0 0 0 W 100 FR", "2 0 0 0 0 M 200 ME", "3 0 1 1 4 X 50 FR", "4 0 0 0 0 W 150 ME"},
                     meetStructure...<event>.Select(Function(meetEvent) String.Join(" ", meetEvent.@number, meetEvent.@preliminary, meetEvent.@final, meetEvent.<relay>.Value, meetEvent.<relaycount>.Value, meetEvent.<gender>.Value, meetEvent.<length>.Value, meetEvent.<stroke>.Value)))
        Assert.Equal({"2026-06-13 08:00:00 09:00:00", "2026-06-14 14:00:00 15:00:00"},
                     meetStructure.Root.<session>.Select(Function(session) String.Join(" ", session.<date>.Value, session.<warmup>.Value, session.<daytime>.Value)))
        ' The external number 11 differs from the number attribute 1, so this check tells the two
        ' apart.
        Assert.Equal("11", meetStructure...<event>.First().<external_number>.Value)
    End Sub

    <Fact>
    Public Sub RecordRowsMatchTypGenderCourseDistanceStrokeAndRelayInBothLanguages()
        Dim header As String = "<tr><td>Record</td><td>Date</td><td>Name</td><td>Nation</td><td>Time</td><td>Place</td></tr>"
        Dim records As List(Of String) = XDocument.Parse(allgemein.MeetStructureData())...<record>.Select(Function(record) record.Value).ToList()
        ' Dates come out as MM/dd/yyyy in English; the first event's table starts with the header
        ' row and lists the meet record before the pool record.
        Assert.Equal("<table>" & header & "<tr><td>Meet record</td><td>06/14/2025</td><td>Muster, Anna</td><td>GER</td><td>00:58.12</td><td>Berlin (GER)</td></tr>" &
                     "<tr><td>Pool record</td><td>05/04/2019</td><td>Beispiel, Berta</td><td>AUT</td><td>00:57.90</td><td>Wien (AUT)</td></tr></table>", records(0))
        Assert.Equal("<table><tr><td>Meet record</td><td>07/02/2023</td><td>Schnell, Max</td><td>GER</td><td>02:05.44</td><td>Berlin (GER)</td></tr></table>", records(1))
        ' The relay's name keeps the padding of its DBF character field, and its missing date
        ' gives an empty cell.
        Assert.Equal("<table>" & header & "<tr><td>Meet record</td><td></td><td>SC Nord" & Space(14) & "Team</td><td>GER</td><td>01:45.30</td><td>Hamburg (GER)</td></tr></table>", records(2))
        ' An event without records gets an empty record element rather than an empty table.
        Assert.Equal("", records(3))

        ' Form is the default instance that allgemein reads, so changing this control changes the
        ' next document's language; German dates then read dd.MM.yyyy.
        Form.uploadlanguage.Text = "German"
        records = XDocument.Parse(allgemein.MeetStructureData())...<record>.Select(Function(record) record.Value).ToList()
        Assert.Contains("<td>Meet record</td><td>14.06.2025</td><td>Muster, Anna</td>", records(0))
        Assert.Contains("<td>Pool record</td><td>04.05.2019</td>", records(0))
    End Sub

    <Fact>
    Public Sub AgeGroupTitlesInEnglishAndGerman()
        ' A function rather than a value, so each call rebuilds the document after the language or
        ' main.dbf has changed.
        Dim titles As Func(Of String()) = Function() XDocument.Parse(allgemein.MeetStructureData())...<agegroup>.<title>.Select(Function(title) title.Value).ToArray()
        Assert.Equal({"Age class 2010", "Age class 2008/2009", "Open class",
                      "Age class 2005 and older", "Teens", "Age class 2012 and younger", "Age class 1999 and older", "Age class 2011 and younger", "Age class 2000-2004",
                      "Open class",
                      "Age group 20", "Masters", "Age group B", "Seniors", "Open class", "Elite", "Nachwuchs", "Talente", "Kids"}, titles())
        Form.uploadlanguage.Text = "German"
        Assert.Equal({"Jahrgang 2010", "Jahrgang 2008/2009", "Offene Wertung",
                      "Jahrgang 2005 und älter", "Jugend", "Jahrgang 2012 und jünger", "Jahrgang 1999 und älter", "Jahrgang 2011 und jünger", "Jahrgang 2000-2004",
                      "Offene Wertung",
                      "Altersklasse 20", "Masters", "Altersklasse B", "Senioren", "Offene Wertung", "Elite", "Nachwuchs", "Talente", "Kids"}, titles())

        ' sonder9 1 in main.dbf: named classes get their years. It is the last byte of the one record.
        Dim main As Byte() = File.ReadAllBytes("main.dbf")
        ' Record 0 starts at the header length and spans the record length, so their sum minus 1
        ' is its last byte; e.g. header 97 and record 51 give index 147. Only the scratch copy in
        ' the working folder is changed.
        main(BitConverter.ToUInt16(main, 8) + BitConverter.ToUInt16(main, 10) - 1) = AscW("1"c)
        File.WriteAllBytes("main.dbf", main)
        ' The first 11 titles are unaffected; of the remaining eight, only the named classes gain
        ' a year range, while Altersklasse B, Senioren and Offene Wertung stay as they were.
        Assert.Equal({"Masters (Jahrgang 1980-1989)", "Altersklasse B", "Senioren", "Offene Wertung", "Elite (Jahrgang 1995 und älter)", "Nachwuchs (Jahrgang 2012/2013)", "Talente (Jahrgang 2014)", "Kids (Jahrgang 2015 und jünger)"}, titles().Skip(11))
        Form.uploadlanguage.Text = "English"
        Assert.Equal({"Masters (Age class 1980-1989)", "Age group B", "Seniors", "Open class", "Elite (Age class 1995 and older)", "Nachwuchs (Age class 2012/2013)", "Talente (Age class 2014)", "Kids (Age class 2015 and younger)"}, titles().Skip(11))
    End Sub

    <Fact>
    Public Sub StartEntriesForIndividualsAndRelays()
        For Each index As Integer In {1, 2, 3}
            ' Three items are selected, but the document below holds events 2 and 3 only, so one
            ' selected item yields no event.
            Form.startlistevents.Items(index).Selected = True
        Next
        Dim starts As XDocument = XDocument.Parse(allgemein.MeetStartlist(True))
        Assert.Equal({"2", "3"}, starts.Root.<event>.Select(Function(meetEvent) meetEvent.@number))
        Dim individual As XElement = starts.Root.<event>(0).<start>(0)
        ' An individual start carries relay 0, an empty relay name and a swimtime of 14000
        ' hundredths, which is 2:20.00.
        Assert.Equal({"1", "4", "SV Süd", "0", "", "Schnell", "Max", "2004-01-01", "M", "14000"},
                     {individual.@heat, individual.@lane, individual.<club>.<name>.Value, individual...<relay>.Value, individual...<relayname>.Value, individual...<lastname>.Value, individual...<firstname>.Value, individual...<birthdate>.Value, individual...<gender>.Value, individual...<swimtime>.Value})
        ' The guest's club is not in vernam.dbf: the start carries heat and lane only.
        Assert.Empty(starts.Root.<event>(0).<start>(1).Elements())
        Dim relay As XElement = starts.Root.<event>(1).<start>(0)
        ' A relay start has no last name, the birth date 0000-01-01 and gender X; its name comes
        ' from the upload language.
        Assert.Equal({"1", "1", "1. Team", "", "0000-01-01", "X", "11000"},
                     {relay...<relay>.Value, relay...<relaynumber>.Value, relay...<relayname>.Value, relay...<lastname>.Value, relay...<birthdate>.Value, relay...<gender>.Value, relay...<swimtime>.Value})
        Form.uploadlanguage.Text = "German"
        Assert.Equal("1. Mannschaft", XDocument.Parse(allgemein.MeetStartlist(True)).Root.<event>(1)...<relayname>.First().Value)
    End Sub

    <Fact>
    Public Sub ResultPlacesDetailsAndAdditionalTexts()
        Form.resultlistevents.Items(0).Selected = True
        Form.resultlistevents.Items(1).Selected = True
        Dim results As XDocument = XDocument.Parse(allgemein.MeetResults(True))
        ' The places across both selected events in document order; the sequence starts again at 1
        ' at the fourth entry, and the last five entries keep the fixed high values this test
        ' expects.
        Assert.Equal({"1", "2", "999999", "1", "999998", "999997", "999996", "999000"}, results...<place>.Select(Function(place) place.Value))
        ' Only the first split carries a trailing <br>, and the fourth entry joins splits,
        ' reaction time and record notes with <br>.
        Assert.Equal({"50m: 29.90<br>", "50m: 31.50", "Start vor dem Signal", "100m: 1:05.00<br>RT 0.65 PB<br>Bahnrekord", "n.a.", "Ohne Wertung", "", ""}, results...<detail>.Select(Function(detail) detail.Value))
        Assert.Equal({"MR", "", "", "Q <span style=""text-decoration: line-through"">ENM</span> MR", "ENM", "", "", ""}, results...<additional>.Select(Function(additional) additional.Value))
        ' Every entry with one of the high placeholder places has a swimtime of 0 except the last,
        ' which keeps 16000.
        Assert.Equal({"6187", "6510", "0", "13844", "0", "0", "0", "16000"}, results...<swimtime>.Select(Function(swimtime) swimtime.Value))
    End Sub

    <Fact>
    Public Sub RemoveExistingOnlyWhenEveryListedEventIsSelected()
        For Each item As ListViewItem In Form.startlistevents.Items
            item.Selected = True
        Next
        For Each item As ListViewItem In Form.resultlistevents.Items
            item.Selected = True
        Next
        Assert.Equal("1", XDocument.Parse(allgemein.MeetStartlist(True)).Root.<removeexisting>.Value)
        Assert.Equal("1", XDocument.Parse(allgemein.MeetResults(True)).Root.<removeexisting>.Value)
        Form.resultlistevents.Items(3).Selected = False
        ' Deselecting a single result event turns it to 0, which makes Store swap only the sent
        ' events, matched by number, and keep the rest.
        Assert.Equal("0", XDocument.Parse(allgemein.MeetResults(True)).Root.<removeexisting>.Value)
    End Sub
End Class
