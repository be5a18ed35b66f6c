Imports System.ComponentModel
Imports System.IO

''' <summary>
''' Drives the history build, search and cancellation through the form's controls and private
''' members, waiting for its background worker after each step.
''' </summary>
Public Class HistoryJobTests

    ''' <summary>
    ''' Joins the lines and ends them with a newline, so text appended later starts on a line of its
    ''' own.
    ''' </summary>
    Private Shared Function Lines(ParamArray historyLines() As String) As String
        Return String.Join(Environment.NewLine, historyLines) & Environment.NewLine
    End Function

    <Fact>
    Public Sub HistoryBuild_OnStart_MergesSourceFilesIntoSortedUniqueHistory()

        ' Four files, of which only the three ALL.TXT names are read: one line repeats across two
        ' files, one has no date prefix, one is blank, one lacks the owner callsign, and OTHER.TXT
        ' is left out of every count below.
        Dim historyDirectory As String = NewHistoryDirectory(
            "ALL.TXT", Lines("240315_123100  14.074 Tx FT8  0  0.0 1500 K1ABC W1AW -05",
                             "240315_123045  14.074 Rx FT8 -5  0.2 1234 W1AW K1ABC FN42",
                             "240315_123050  14.074 Rx FT8 -9  0.1 1800 CQ K2XYZ FN31"),
            "2024-ALL.TXT", Lines("undated W1AW K1ABC",
                                  "",
                                  "240315_123045  14.074 Rx FT8 -5  0.2 1234 W1AW K1ABC FN42"),
            "2023-01-ALL.TXT", Lines("230101_000000  7.074 Rx FT8 -3  0.1  900 W1AW K1ABCD R-10"),
            "OTHER.TXT", Lines("220101_000000  W1AW K9OTHER"))

        Using form As frmMain = StartForm("W1AW", historyDirectory)

            Dim historyFile As String = Path.Combine(historyDirectory, "ALL_HISTORY.TXT")

            ' The 2023 line comes first although its file is listed last, and the undated line,
            ' which begins with a letter, sorts after the digit-led dated lines; the duplicate
            ' appears once, and the line without the owner callsign is dropped.
            Assert.Equal({"230101_000000  7.074 Rx FT8 -3  0.1  900 W1AW K1ABCD R-10",
                          "240315_123045  14.074 Rx FT8 -5  0.2 1234 W1AW K1ABC FN42",
                          "240315_123100  14.074 Tx FT8  0  0.0 1500 K1ABC W1AW -05",
                          "undated W1AW K1ABC"},
                         File.ReadAllLines(historyFile))

            Assert.Equal("History ready. ALL_HISTORY.TXT rebuilt successfully.", StatusLabel(form, "tslStatus").Text)
            ' Worked counts: 3 files give 6 records (3 + 2 + 1, the blank line not counted);
            ' dropping 1 without the owner callsign and 1 duplicate leaves 6 − 1 − 1 = 4; the
            ' range comes from the yymmdd_hhmmss prefixes alone.
            Assert.Equal("3 files | 4 unique | 1 duplicates | 2023-01-01 to 2024-03-15", StatusLabel(form, "tslHistoryStats").Text)
            ' The tooltip gives the same counts in full, with times to the second, the latest
            ' taken from the 240315_123100 prefix.
            Assert.Equal(String.Join(Environment.NewLine,
                                     "Source files examined: 3",
                                     "Source records read: 6",
                                     "Records excluded (owner callsign absent): 1",
                                     "Duplicate records removed: 1",
                                     "Unique records written: 4",
                                     "Earliest record: 2023-01-01 00:00:00",
                                     "Latest record: 2024-03-15 12:31:00"),
                         StatusLabel(form, "tslHistoryStats").ToolTipText)
            Assert.True(FindControl(Of StatusStrip)(form, "stsMain").ShowItemToolTips)
            ' Search becomes available only after a build has finished.
            Assert.True(FindControl(Of Button)(form, "btnSearch").Enabled)

            ' A second build replaces the history with the sources as they are now.
            File.AppendAllText(Path.Combine(historyDirectory, "ALL.TXT"), Lines("240316_000000  14.074 Rx FT8 -1  0.1  700 W1AW K3NEW"))
            ' A second build on the same form picks up the line just appended to the source.
            CallPrivate(form, "BeginHistoryBuild")
            WaitForWorker(form)

            ' The new line, dated the next day, sorts after the 2024-03-15 lines and before the
            ' undated one, so it lands at index 3.
            Assert.Equal("240316_000000  14.074 Rx FT8 -1  0.1  700 W1AW K3NEW", File.ReadAllLines(historyFile)(3))
            ' The four earlier lines plus the new one.
            Assert.Equal(5, File.ReadAllLines(historyFile).Length)
            ' Replacing the existing history leaves no .BAK file behind.
            Assert.False(File.Exists(Path.Combine(historyDirectory, "ALL_HISTORY.BAK")))

        End Using

    End Sub

    <Fact>
    Public Sub HistoryBuild_WithNoSourceFiles_RaisesAnErrorAndWritesNothing()

        ' The only file has a name the build ignores, so consolidation finds no sources.
        Dim historyDirectory As String = NewHistoryDirectory("OTHER.TXT", Lines("240315_123045 W1AW K1ABC"))
        ' ConsolidateHistoryFiles takes its worker as an argument, so a standalone worker lets the
        ' test call it directly, apart from the form's own worker.
        Dim worker As New BackgroundWorker() With {.WorkerReportsProgress = True}

        Using form As frmMain = CreateForm("W1AW", historyDirectory)

            ' CallPrivate rethrows the inner exception, so the method's own exception type reaches
            ' Assert.Throws.
            Dim failure As InvalidOperationException = Assert.Throws(Of InvalidOperationException)(
                Sub() CallPrivate(form, "ConsolidateHistoryFiles", worker, historyDirectory, Path.Combine(historyDirectory, "ALL_HISTORY.TXT")))

            Assert.StartsWith("No WSJT-X history files were found", failure.Message)
            ' The directory still holds only the original file: neither a history file nor a
            ' temporary file was created.
            Assert.Equal({"OTHER.TXT"}, Directory.GetFiles(historyDirectory).Select(AddressOf Path.GetFileName))

        End Using

    End Sub

    <Fact>
    Public Sub Search_ShowsWholeCallsignMatchesReformattedAndColoured()

        ' Besides exact matches on either side of the exchange and a lower-case copy, the lines
        ' hold a longer call that begins with the searched one, one that ends with it, and one
        ' with a slash-joined prefix.
        Dim historyDirectory As String = NewHistoryDirectory(
            "ALL.TXT", Lines("240315_123045  14.074 Rx FT8 -5  0.2 1234 W1AW K1ABC FN42",
                             "240315_123100  14.074 Tx FT8  0  0.0 1500 K1ABC W1AW -05",
                             "240316_080000  14.074 Rx FT8 -5  0.2 1234 W1AW K1ABCD FN42",
                             "240316_080015  14.074 Rx FT8 -5  0.2 1234 W1AW WK1ABC FN42",
                             "240316_080030  14.074 Rx FT8 -5  0.2 1234 W1AW VE3/K1ABC FN42",
                             "240316_080045  14.074 Rx FT8 -5  0.2 1234 W1AW k1abc RR73"))

        Using form As frmMain = StartForm("W1AW", historyDirectory)

            Dim results As RichTextBox = FindControl(Of RichTextBox)(form, "rtbResults")
            Dim search As Button = FindControl(Of Button)(form, "btnSearch")

            ' Lower-case input, to show that matching ignores case.
            FindControl(Of TextBox)(form, "txtCallsign").Text = "k1abc"
            search.PerformClick()
            WaitForWorker(form)

            ' Only three lines match, so the callsign must stand as a whole token; the prefix is
            ' rewritten as MM/dd/yyyy HH:mm:ss (240315_123045 becomes 03/15/2024 12:30:45), the
            ' rest of the line is kept, and the final empty entry comes from the trailing newline.
            Assert.Equal({"03/15/2024 12:30:45  14.074 Rx FT8 -5  0.2 1234 W1AW K1ABC FN42",
                          "03/15/2024 12:31:00  14.074 Tx FT8  0  0.0 1500 K1ABC W1AW -05",
                          "03/16/2024 08:00:45  14.074 Rx FT8 -5  0.2 1234 W1AW k1abc RR73",
                          ""},
                         results.Lines)
            results.Select(0, 5)
            ' The date of the first result line is drawn in lime.
            Assert.Equal(Color.Lime, results.SelectionColor)
            ' The offset is the first line's length plus one for the newline, which puts the
            ' selection at the start of the second line, the only Tx line.
            results.Select(results.Lines(0).Length + 1, 5)
            Assert.Equal(Color.Red, results.SelectionColor)
            Assert.Equal("3 matches", StatusLabel(form, "tslCount").Text)
            ' The count covers all six history lines, not just the matches.
            Assert.Equal("Search complete. 6 lines examined.", StatusLabel(form, "tslStatus").Text)

            ' The optional QSO date keeps only that day's lines.
            FindControl(Of CheckBox)(form, "chkUtcDate").Checked = True
            ' A time late in the day still selects all of 16 March, so only the date part is
            ' compared.
            FindControl(Of DateTimePicker)(form, "dtpUtcDate").Value = New Date(2024, 3, 16, 23, 59, 0)
            search.PerformClick()
            WaitForWorker(form)

            ' Of the three matches, only the 080045 line falls on 16 March.
            Assert.Equal("03/16/2024 08:00:45  14.074 Rx FT8 -5  0.2 1234 W1AW k1abc RR73", results.Lines(0))
            ' With one result the word is singular.
            Assert.Equal("1 match", StatusLabel(form, "tslCount").Text)

            FindControl(Of TextBox)(form, "txtCallsign").Text = "ZZ9ZZ"
            search.PerformClick()
            WaitForWorker(form)

            ' When nothing matches, the results box holds this one message instead of staying
            ' empty.
            Assert.Equal("No matching history lines were found.", results.Text)
            Assert.Equal("0 matches", StatusLabel(form, "tslCount").Text)

        End Using

    End Sub

    <Fact>
    Public Sub LineMatchesUtcDate_FindsTheDateInItsFourSpellings()

        Using form As frmMain = CreateForm("W1AW", NewHistoryDirectory())

            Dim requestedDate As New Date(2024, 3, 15)

            ' The date may appear as a yymmdd_ prefix, or anywhere as yyyyMMdd, yyyy-MM-dd or
            ' yyyy/MM/dd.
            For Each line As String In {"240315_123045 W1AW K1ABC", "W1AW K1ABC 20240315", "W1AW K1ABC 2024-03-15", "W1AW K1ABC 2024/03/15"}
                Assert.True(CBool(CallPrivate(form, "LineMatchesUtcDate", line, requestedDate)), line)
            Next

            ' The prefix is for the 16th, and the later 2024-3-15 lacks zero padding, so neither
            ' form matches.
            Assert.False(CBool(CallPrivate(form, "LineMatchesUtcDate", "240316_123045 W1AW K1ABC 2024-3-15", requestedDate)))

        End Using

    End Sub

    <Fact>
    Public Sub Cancel_StopsARunningSearchOrBuild()

        Dim sourceLines As New List(Of String)()

        ' 20,000 generated lines, each with the owner callsign, so a search or build is still
        ' running when Cancel is clicked straight after it starts.
        For index As Integer = 1 To 20000
            sourceLines.Add("240315_" & index.ToString("000000") & "  14.074 Rx FT8 W1AW K" & index.ToString() & "ABC")
        Next

        Dim historyDirectory As String = NewHistoryDirectory("ALL.TXT", Lines(sourceLines.ToArray()))

        Using form As frmMain = StartForm("W1AW", historyDirectory)

            Dim cancel As Button = FindControl(Of Button)(form, "btnCancel")
            Dim search As Button = FindControl(Of Button)(form, "btnSearch")
            Dim historyFile As String = Path.Combine(historyDirectory, "ALL_HISTORY.TXT")
            ' Kept for comparison after the cancelled rebuild.
            Dim builtHistory As String = File.ReadAllText(historyFile)

            FindControl(Of TextBox)(form, "txtCallsign").Text = "K1ABC"
            search.PerformClick()
            ' Clicked without waiting, while the search worker is still busy.
            cancel.PerformClick()
            WaitForWorker(form)

            Assert.Equal("Search cancelled.", StatusLabel(form, "tslStatus").Text)
            ' A cancelled search leaves the built history searchable.
            Assert.True(search.Enabled)
            ' Cancel is disabled again once the worker has stopped.
            Assert.False(cancel.Enabled)

            File.AppendAllText(Path.Combine(historyDirectory, "ALL.TXT"), Lines("240316_000000  14.074 Rx FT8 W1AW K3NEW"))
            ' A rebuild after new source data, cancelled at once.
            CallPrivate(form, "BeginHistoryBuild")
            cancel.PerformClick()
            WaitForWorker(form)

            Assert.Equal("History update cancelled.", StatusLabel(form, "tslStatus").Text)
            ' After a cancelled build, unlike after a cancelled search, search stays disabled.
            Assert.False(search.Enabled)
            ' The old history is left as it was, without the appended line.
            Assert.Equal(builtHistory, File.ReadAllText(historyFile))
            ' No .NEW file remains after cancellation.
            Assert.False(File.Exists(Path.Combine(historyDirectory, "ALL_HISTORY.NEW")))

            ' Consolidation itself stops with OperationCanceledException.
            Dim worker As New BackgroundWorker() With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}
            ' Cancellation is requested before the call, so the method sees it pending from its
            ' first check.
            worker.CancelAsync()
            Assert.Throws(Of OperationCanceledException)(
                Sub() CallPrivate(form, "ConsolidateHistoryFiles", worker, historyDirectory, historyFile))
            ' The direct cancelled call also leaves the history unchanged.
            Assert.Equal(builtHistory, File.ReadAllText(historyFile))

        End Using

    End Sub

End Class
