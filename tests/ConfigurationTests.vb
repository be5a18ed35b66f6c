Imports System.IO

''' <summary>
''' Each test writes the shared Config.ini beside the runner through FormHarness and leaves its own
''' version behind, so each test sets the file up itself before relying on it.
''' </summary>
Public Class ConfigurationTests

    <Fact>
    Public Sub Start_BuildsTheInterfaceWithTheConfiguredValues()

        ' A fresh, empty temporary directory, so the form starts with no source files to build
        ' from.
        Dim historyDirectory As String = NewHistoryDirectory()

        ' CreateForm writes the config and constructs the form without showing it, so the build
        ' that the Shown handler starts has not begun yet.
        Using form As frmMain = CreateForm("w1aw", historyDirectory)

            Assert.Equal(historyDirectory, FindControl(Of TextBox)(form, "txtHistoryFile").Text)
            ' The config holds the callsign in lower case, and the header shows it upper-cased, so
            ' loading normalises the case.
            Assert.Equal("W1AW", FindControl(Of Label)(form, "lblHeaderCallsign").Text)
            ' The instruction text ends with the configured owner callsign in its upper-cased
            ' form.
            Assert.EndsWith("the entered callsign and W1AW.", FindControl(Of Label)(form, "lblInstructions").Text)
            Assert.Equal(LANMEVANHouseStyle.Navy, form.BackColor)
            ' Searching waits for the first history build.
            Assert.False(FindControl(Of Button)(form, "btnSearch").Enabled)

        End Using

    End Sub

    <Fact>
    Public Sub FirstRun_WritesTheConfigTemplateWithABlankOwnerCallsign()

        ' Removing the config sends the constructor down its first-run path, which must create the
        ' file again.
        File.Delete(ConfigFilePath)

        Using form As New frmMain()

            ' The file is read straight after construction, before any Show, so the constructor
            ' itself must write the template.
            Dim configLines() As String = File.ReadAllLines(ConfigFilePath)

            Assert.Contains("OwnerCallsign=", configLines)
            ' The directory entry carries a non-empty default value, while the owner entry is
            ' written blank.
            Assert.Contains(configLines, Function(line) line.StartsWith("HistoryDirectory=") AndAlso line.Length > "HistoryDirectory=".Length)
            ' A blank owner entry leaves the field empty; no default callsign takes its place.
            Assert.Equal(String.Empty, GetField(Of String)(form, "ownerCallsign"))

        End Using

    End Sub

    <Fact>
    Public Sub IsValidOwnerCallsign_AcceptsLetterAndDigitGroupsJoinedBySlashes()

        Using form As frmMain = CreateForm("W1AW", NewHistoryDirectory())

            ' Accepted inputs show that case and surrounding spaces are ignored and that
            ' slash-joined groups are allowed.
            For Each callsign As String In {"K1ABC", "ve3/k1abc/p", " K1ABC "}
                Assert.True(CBool(CallPrivate(form, "IsValidOwnerCallsign", callsign)), callsign)
            Next

            ' Rejected: a group with no digit, a trailing empty group after a slash, an inner
            ' space, a two-character call, a 21-character call (five plus sixteen), and Nothing,
            ' which gives False rather than an exception.
            For Each callsign As String In {"ABC", "K1ABC/", "K1 ABC", "K1", "K1ABC" & New String("X"c, 16), Nothing}
                Assert.False(CBool(CallPrivate(form, "IsValidOwnerCallsign", callsign)), callsign)
            Next

        End Using

    End Sub

    <Fact>
    Public Sub LoadConfiguration_ReadsKeysInAnyCaseAndKeepsTheLastNonEmptyValue()

        Using form As frmMain = CreateForm("W1AW", NewHistoryDirectory())

            ' The lines cover '#' and ';' comments, mixed-case keys with padding, an empty value,
            ' a line without '=', an empty key, and a value that itself contains '='.
            WriteConfig("# OwnerCallsign=N0PE",
                        "; HistoryDirectory=/commented",
                        "OwnerCallsign=K1ABC",
                        "  ownercallsign = ve3xyz  ",
                        "OWNERCALLSIGN=",
                        "no separator",
                        "=W9ZZZ",
                        "HistoryDirectory=/data/a=b")

            ' LoadConfiguration can be called again on a live form, so a config written after
            ' construction is picked up.
            CallPrivate(form, "LoadConfiguration")

            ' The padded lower-case value overrides the earlier one and is trimmed and
            ' upper-cased; the later empty OWNERCALLSIGN= does not clear it, and the comment,
            ' separator-less and keyless lines change nothing.
            Assert.Equal("VE3XYZ", GetField(Of String)(form, "ownerCallsign"))
            ' Only the first '=' splits key from value, so the value keeps its own '='.
            Assert.Equal("/data/a=b", GetField(Of String)(form, "initialDirectory"))

            ' A key removed from the file returns to its default.
            WriteConfig("HistoryDirectory=/data")
            ' A second load on the same form resets the fields first, so a value from the previous
            ' load does not survive.
            CallPrivate(form, "LoadConfiguration")
            Assert.Equal(String.Empty, GetField(Of String)(form, "ownerCallsign"))

        End Using

    End Sub

    <Fact>
    Public Sub Browse_SavesTheDirectoryToConfigAndRebuildsThere()

        ' One source file with one dated line, so the rebuild in the chosen directory has
        ' something to write.
        Dim chosenDirectory As String = NewHistoryDirectory("ALL.TXT", "240315_123045 Rx W1AW K1ABC" & Environment.NewLine)

        Using form As frmMain = CreateForm("W1AW", NewHistoryDirectory())

            ' Two directory entries that differ only in key case, to show which one the save
            ' replaces.
            WriteConfig("# comment", "OwnerCallsign=W1AW", "historydirectory=/old", "HistoryDirectory=/second")

            ' As btnBrowse_Click does once the folder dialog returns OK.
            FindControl(Of TextBox)(form, "txtHistoryFile").Text = chosenDirectory
            CallPrivate(form, "SaveHistoryDirectory", chosenDirectory)
            CallPrivate(form, "BeginHistoryBuild")
            WaitForWorker(form)

            ' Only the first HistoryDirectory line, found whatever the key's case, is rewritten
            ' with the canonical key; the comment, the owner line and the later entry keep their
            ' text and order.
            Assert.Equal({"# comment", "OwnerCallsign=W1AW", "HistoryDirectory=" & chosenDirectory, "HistoryDirectory=/second"},
                         File.ReadAllLines(ConfigFilePath))
            ' The rebuild wrote its output in the chosen directory, not in the one the form was
            ' created with.
            Assert.True(File.Exists(Path.Combine(chosenDirectory, "ALL_HISTORY.TXT")))

            ' Without a HistoryDirectory line, the entry is appended and the next start reads it.
            WriteConfig("OwnerCallsign=W1AW")
            CallPrivate(form, "SaveHistoryDirectory", chosenDirectory)
            ' When no entry exists, a blank line separates the appended entry from the existing
            ' lines.
            Assert.Equal({"OwnerCallsign=W1AW", "", "HistoryDirectory=" & chosenDirectory}, File.ReadAllLines(ConfigFilePath))

        End Using

        ' Built after the first form is disposed and with the saved config untouched, this form
        ' stands for the next program start.
        Using nextStart As New frmMain()
            Assert.Equal(chosenDirectory, FindControl(Of TextBox)(nextStart, "txtHistoryFile").Text)
        End Using

    End Sub

End Class
