' Merges the history text files in one directory into a single time-ordered ALL_HISTORY.TXT with
' duplicates removed, then searches that file for lines that name both a chosen callsign and the
' owner callsign. Config.ini supplies the owner callsign and the directory. The constructor loads
' it and builds every control in code, and the Shown handler checks the callsign before starting
' the first rebuild. All long work runs on one BackgroundWorker: DoWork branches on
' BuildHistoryOnly, sends updates as HistoryProgress objects, and ends in RunWorkerCompleted,
' which decides historyReady. Search stays disabled until historyReady is True, so every directory
' change forces a rebuild before any search.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' The fields in the Controls region are all assigned in BuildInterface, so they are Nothing until
''' the constructor has called it. The nested classes at the end carry data between the UI thread
''' and the worker thread.
''' </summary>
Public Class frmMain

    ' Initial directory used when the form first loads the WSJT-X history files.
    Private initialDirectory As String

    ' Amateur-radio callsign of the station owner, loaded from Config.ini.
    Private ownerCallsign As String

    ' Full path of Config.ini in the application directory.
    Private configFilePath As String

    ' Background worker used to rebuild and search the consolidated history
    ' file without freezing the interface.
    Private WithEvents historyWorker As BackgroundWorker

    ' Indicates whether ALL_HISTORY.TXT has been successfully rebuilt for the
    ' currently selected history directory.
    Private historyReady As Boolean

    ' Indicates that the active background operation is rebuilding the
    ' consolidated history file rather than performing a search.
    Private historyBuildInProgress As Boolean

    ''' <summary>
    ''' LoadConfiguration must run before BuildInterface, because BuildInterface copies
    ''' initialDirectory and ownerCallsign into the directory box, the folder dialog and the labels.
    ''' Callsign checking is deferred to the Shown event so that its message boxes have a visible
    ''' owner window.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Load configuration and build the themed interface before the form is shown.
        LoadConfiguration()
        BuildInterface()

        ' Perform first-run validation, interface population, and history
        ' consolidation after the form has completed construction and is visible.
        AddHandler Shown, AddressOf frmMain_Shown

    End Sub

    ''' <summary>
    ''' Loops until the owner callsign passes IsValidOwnerCallsign. It returns True once the
    ''' callsign is valid, including on the first check. It returns False if the user answers No or
    ''' the editor cannot be started; the Shown handler then closes the form.
    ''' </summary>
    Private Function EnsureValidOwnerCallsign() As Boolean

        While Not IsValidOwnerCallsign(ownerCallsign)

            Dim response As DialogResult = MessageBox.Show(
                Me,
                "OwnerCallsign in Config.ini is missing or invalid." & Environment.NewLine & Environment.NewLine &
                "Enter a callsign containing letters and numbers. Portable identifiers may use a slash." & Environment.NewLine & Environment.NewLine &
                "Open this Config.ini in Notepad now?" & Environment.NewLine & configFilePath,
                "Owner Callsign Required",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Error)

            If response <> DialogResult.Yes Then
                Return False
            End If

            Try

                ' The path is wrapped in quotes so that a startup folder containing spaces reaches
                ' the editor as one argument. WaitForExit blocks the UI thread, so the window does
                ' not respond until the editor is closed. If Start returns Nothing, no wait
                ' happens, the configuration is reread at once and the loop asks again.
                Dim notepadProcess As Process = Process.Start("notepad.exe", """" & configFilePath & """")

                If notepadProcess IsNot Nothing Then
                    notepadProcess.WaitForExit()
                    notepadProcess.Dispose()
                End If

            Catch ex As Exception

                MessageBox.Show(
                    Me,
                    "Config.ini could not be opened in Notepad." & Environment.NewLine & Environment.NewLine &
                    ex.Message,
                    "Configuration Editor Error",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
                Return False

            End Try

            ' Rereading resets both fields to their defaults first, so any edit to OwnerCallsign
            ' or HistoryDirectory made in the editor takes effect on the next loop check.
            LoadConfiguration()

        End While

        Return True

    End Function

    ''' <summary>
    ''' Accepts 3 to 20 characters after trimming and upper-casing, with at least one letter and one
    ''' digit. The text is made of letter-digit groups joined by single slashes. For example, W1AW
    ''' and W1AW/P pass, while ABC (no digit), W1AW/ (trailing slash) and W1 AW (space) fail.
    ''' </summary>
    Private Function IsValidOwnerCallsign(callsign As String) As Boolean

        If String.IsNullOrWhiteSpace(callsign) Then
            Return False
        End If

        ' The two lookaheads check length and character mix over the whole string. The main
        ' pattern forbids leading, trailing or doubled slashes, and any character outside A-Z, 0-9
        ' and slash.
        Return Regex.IsMatch(
            callsign.Trim().ToUpperInvariant(),
            "^(?=.{3,20}$)(?=.*[A-Z])(?=.*[0-9])[A-Z0-9]+(?:/[A-Z0-9]+)*$",
            RegexOptions.CultureInvariant)

    End Function

    ''' <summary>
    ''' Sets defaults, creates a template Config.ini if none exists, then reads key=value pairs.
    ''' Errors are reported in a warning box and never thrown, so the caller always continues, at
    ''' worst with the defaults.
    ''' </summary>
    Private Sub LoadConfiguration()

        ' Establish built-in defaults before reading or creating Config.ini.
        initialDirectory = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "WSJT-X")

        ' An empty owner callsign fails validation, so a missing OwnerCallsign key always leads to
        ' the prompt in EnsureValidOwnerCallsign.
        ownerCallsign = String.Empty
        configFilePath = Path.Combine(Application.StartupPath, "Config.ini")

        ' The template leaves OwnerCallsign blank. A freshly created file therefore fails
        ' validation until the user fills in the callsign, while HistoryDirectory is written with
        ' the default path.
        If Not File.Exists(configFilePath) Then

            Try

                Dim configBuilder As New StringBuilder()

                configBuilder.AppendLine("# WSJT-X History Viewer Configuration")
                configBuilder.AppendLine("# Lines beginning with # or ; are comments.")
                configBuilder.AppendLine()
                configBuilder.AppendLine("# Enter the amateur-radio callsign of the station owner below.")
                configBuilder.AppendLine("# Use only the callsign itself; do not include spaces or other text.")
                configBuilder.AppendLine("# Example: OwnerCallsign=LANMEVAN")
                configBuilder.AppendLine()
                configBuilder.AppendLine("OwnerCallsign=")
                configBuilder.AppendLine()
                configBuilder.AppendLine("# Directory containing the WSJT-X history files.")
                configBuilder.AppendLine("HistoryDirectory=" & initialDirectory)

                ' The file is written with the same Encoding.Default that SaveHistoryDirectory
                ' uses when it rewrites the file.
                File.WriteAllText(
                    configFilePath,
                    configBuilder.ToString(),
                    Encoding.Default)

            Catch ex As Exception

                MessageBox.Show(
                    Me,
                    "Config.ini could not be created." & Environment.NewLine & Environment.NewLine &
                    ex.Message & Environment.NewLine & Environment.NewLine &
                    "Built-in defaults will be used.",
                    "Configuration Warning",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)

            End Try

        End If

        ' Reached without a file only when creation above failed; the defaults set at the top then
        ' stand.
        If Not File.Exists(configFilePath) Then
            Exit Sub
        End If

        Try

            Dim configLines() As String = File.ReadAllLines(configFilePath)

            For Each rawLine As String In configLines

                Dim line As String = rawLine.Trim()

                If line.Length = 0 Then
                    Continue For
                End If

                If line.StartsWith("#") OrElse line.StartsWith(";") Then
                    Continue For
                End If

                ' Only the first '=' separates key from value, so a value may itself contain '='.
                ' A line with no '=' or with '=' in first place is ignored. For example,
                ' "OwnerCallsign = w1aw" gives key OwnerCallsign and value w1aw.
                Dim separatorIndex As Integer = line.IndexOf("="c)

                If separatorIndex <= 0 Then
                    Continue For
                End If

                Dim key As String = line.Substring(0, separatorIndex).Trim()
                Dim value As String = line.Substring(separatorIndex + 1).Trim()

                ' Keys are matched case-insensitively and unknown keys are ignored. If a key
                ' appears more than once, the last non-empty value wins.
                Select Case key.ToUpperInvariant()

                    Case "OWNERCALLSIGN"

                        ' An empty value keeps the default instead of clearing it. The callsign is
                        ' stored in upper case, so later comparisons with the upper-cased search
                        ' text line up.
                        If value.Length > 0 Then
                            ownerCallsign = value.ToUpperInvariant()
                        End If

                    Case "HISTORYDIRECTORY"

                        If value.Length > 0 Then
                            initialDirectory = value
                        End If

                End Select

            Next

        Catch ex As Exception

            MessageBox.Show(
                Me,
                "Config.ini could not be read." & Environment.NewLine & Environment.NewLine &
                ex.Message & Environment.NewLine & Environment.NewLine &
                "Built-in defaults will be used.",
                "Configuration Warning",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)

        End Try

    End Sub

    ''' <summary>
    ''' Rewrites Config.ini with HistoryDirectory set to the chosen folder and keeps every other
    ''' line, including comments, unchanged. A failure only shows a warning; btnBrowse_Click still
    ''' starts the rebuild with the new folder.
    ''' </summary>
    Private Sub SaveHistoryDirectory(historyDirectory As String)

        Try

            Dim configLines As New List(Of String)()

            If File.Exists(configFilePath) Then
                configLines.AddRange(File.ReadAllLines(configFilePath))
            End If

            Dim updated As Boolean = False

            For index As Integer = 0 To configLines.Count - 1

                Dim trimmedLine As String = configLines(index).Trim()

                ' The test uses the trimmed line and ignores case, and only the first matching
                ' line is replaced. Commented-out lines start with # or ; and so never match.
                If trimmedLine.StartsWith("HistoryDirectory=", StringComparison.OrdinalIgnoreCase) Then

                    configLines(index) = "HistoryDirectory=" & historyDirectory
                    updated = True
                    Exit For

                End If

            Next

            ' A blank separator line is added only when the file already had content. If
            ' Config.ini did not exist, the file is created containing just this one line.
            If Not updated Then

                If configLines.Count > 0 Then
                    configLines.Add(String.Empty)
                End If

                configLines.Add("HistoryDirectory=" & historyDirectory)

            End If

            File.WriteAllLines(
                configFilePath,
                configLines.ToArray(),
                Encoding.Default)

        Catch ex As Exception

            MessageBox.Show(
                Me,
                "The history directory could not be saved in Config.ini." & Environment.NewLine & Environment.NewLine &
                ex.Message,
                "Configuration Warning",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)

        End Try

    End Sub

    ''' <summary>
    ''' Builds the whole interface in code between SuspendLayout and ResumeLayout, so layout is
    ''' computed once at the end instead of after every control is added.
    ''' </summary>
    Private Sub BuildInterface()

        Me.SuspendLayout()

        Dim navy As Color = LANMEVANHouseStyle.Navy
        Dim panelBlue As Color = LANMEVANHouseStyle.PanelBlue
        Dim gold As Color = LANMEVANHouseStyle.Gold
        Dim borderGray As Color = LANMEVANHouseStyle.BorderGray
        Dim disabledControlColor As Color = LANMEVANHouseStyle.DisabledBlueGray
        Dim statusGreen As Color = LANMEVANHouseStyle.StatusGreen

        Dim labelFont As Font = LANMEVANHouseStyle.CreateLabelFont(10.0F)
        Dim sectionFont As Font = LANMEVANHouseStyle.CreateSectionFont(11.0F)
        Dim buttonFont As Font = LANMEVANHouseStyle.CreateButtonFont(9.5F)

        Me.Text = "LANMEVAN History Viewer for WSJT-X"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1100, 800)
        Me.MinimumSize = New Size(850, 600)
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.BackColor = navy
        Me.ForeColor = Color.White

        Dim mainLayout As New TableLayoutPanel()

        With mainLayout
            .Name = "pnlMain"
            .Dock = DockStyle.Fill
            .BackColor = navy
            .Padding = New Padding(12, 10, 12, 8)
            .ColumnCount = 1
            .RowCount = 4
        End With

        ' Row heights are fixed at 80, 192 and 52 pixels, and the results row takes whatever is
        ' left. At the initial 800-pixel client height, minus 18 pixels of vertical padding, the
        ' results row gets 782 - 324 = 458 pixels.
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 80F))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 192F))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52F))

        Dim pnlHeader As New TableLayoutPanel()

        With pnlHeader
            .Name = "pnlHeader"
            .Dock = DockStyle.Fill
            .BackColor = navy
            .ColumnCount = 2
            .RowCount = 1
            .Padding = New Padding(16, 2, 16, 6)
            .Margin = New Padding(0)
        End With

        ' The right column is a fixed 200 pixels for the owner callsign, and the title area takes
        ' the remaining width.
        pnlHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        pnlHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 200F))

        Dim pnlHeaderIdentity As New TableLayoutPanel()

        With pnlHeaderIdentity
            .Name = "pnlHeaderIdentity"
            .Dock = DockStyle.Fill
            .BackColor = navy
            .ColumnCount = 1
            .RowCount = 4
            .Margin = New Padding(0)
        End With

        ' Row 0 is a 3-pixel spacer and row 3 absorbs leftover height. Only rows 1 and 2 receive
        ' labels.
        pnlHeaderIdentity.RowStyles.Add(New RowStyle(SizeType.Absolute, 3F))
        pnlHeaderIdentity.RowStyles.Add(New RowStyle(SizeType.Absolute, 34F))
        pnlHeaderIdentity.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        pnlHeaderIdentity.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))

        Dim lblHeaderTitle As New Label()

        With lblHeaderTitle
            .Name = "lblHeaderTitle"
            .Text = "LANMEVAN History Viewer for WSJT-X"
            .Dock = DockStyle.Fill
            .ForeColor = gold
            .BackColor = navy
            .Font = New Font("Segoe UI", 21.0F, FontStyle.Bold)
            .TextAlign = ContentAlignment.MiddleLeft
            .Margin = New Padding(0)
        End With

        Dim lblHeaderSubtitle As New Label()

        With lblHeaderSubtitle
            .Name = "lblHeaderSubtitle"
            .Text = "Consolidated Callsign and QSO History Search Utility"
            .Dock = DockStyle.Fill
            .ForeColor = Color.White
            .BackColor = navy
            .Font = LANMEVANHouseStyle.CreateNormalFont(10.0F)
            .TextAlign = ContentAlignment.MiddleLeft
            .Margin = New Padding(1, 0, 0, 0)
        End With

        ' At this point ownerCallsign may still be empty or invalid. ApplyOwnerCallsignToInterface
        ' replaces this text once validation has passed.
        lblHeaderCallsign = New Label()

        With lblHeaderCallsign
            .Name = "lblHeaderCallsign"
            .Text = ownerCallsign
            .Dock = DockStyle.Fill
            .ForeColor = gold
            .BackColor = navy
            .Font = LANMEVANHouseStyle.CreateSectionFont(13.0F)
            .TextAlign = ContentAlignment.MiddleRight
            .Padding = New Padding(0, 0, 0, 12)
            .Margin = New Padding(0)
        End With

        pnlHeaderIdentity.Controls.Add(lblHeaderTitle, 0, 1)
        pnlHeaderIdentity.Controls.Add(lblHeaderSubtitle, 0, 2)

        pnlHeader.Controls.Add(pnlHeaderIdentity, 0, 0)
        pnlHeader.Controls.Add(lblHeaderCallsign, 1, 0)

        Dim grpHistory As New GroupBox()

        LANMEVANHouseStyle.StyleGroupBox(grpHistory)

        With grpHistory
            .Name = "grpHistory"
            .Text = "History Source"
            .Dock = DockStyle.Fill
            .ForeColor = gold
            .BackColor = navy
            .Font = sectionFont
            .Padding = New Padding(12, 12, 12, 10)
            .Margin = New Padding(0, 0, 0, 8)
        End With

        Dim pnlTop As New TableLayoutPanel()

        With pnlTop
            .Name = "pnlTop"
            .Dock = DockStyle.Fill
            .BackColor = navy
            .ColumnCount = 6
            .RowCount = 3
            .Padding = New Padding(10, 6, 10, 4)
        End With

        ' The five fixed columns total 745 pixels, and the single percent column takes any extra
        ' width as the form is resized.
        pnlTop.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 165.0F))
        pnlTop.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        pnlTop.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 190.0F))
        pnlTop.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150.0F))
        pnlTop.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120.0F))
        pnlTop.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120.0F))

        pnlTop.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        pnlTop.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        pnlTop.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        lblHistoryFile = New Label()

        With lblHistoryFile
            .Name = "lblHistoryFile"
            .Text = "History directory:"
            .Dock = DockStyle.Fill
            .ForeColor = Color.White
            .BackColor = navy
            .Font = labelFont
            .TextAlign = ContentAlignment.MiddleLeft
            .Margin = New Padding(4, 4, 10, 4)
        End With

        txtHistoryFile = New TextBox()

        With txtHistoryFile
            .Name = "txtHistoryFile"
            .ReadOnly = True
            .Dock = DockStyle.Fill
            .BackColor = Color.White
            .ForeColor = Color.Black
            .BorderStyle = BorderStyle.FixedSingle
            .Font = LANMEVANHouseStyle.CreateNormalFont(9.5F)
            .Margin = New Padding(3, 11, 12, 7)
            .Text = initialDirectory
        End With

        btnBrowse = New Button()

        With btnBrowse
            .Name = "btnBrowse"
            .Text = "Browse..."
            .Dock = DockStyle.Fill
            .Margin = New Padding(5, 7, 5, 7)
        End With

        StyleUtilityButton(btnBrowse, panelBlue, gold, buttonFont)

        pnlTop.Controls.Add(lblHistoryFile, 0, 0)
        pnlTop.Controls.Add(txtHistoryFile, 1, 0)
        ' Spanning four columns stretches the directory box from the flexible column through the
        ' 190, 150 and 120 pixel columns, leaving the last 120 pixel column for Browse.
        pnlTop.SetColumnSpan(txtHistoryFile, 4)
        pnlTop.Controls.Add(btnBrowse, 5, 0)

        lblCallsign = New Label()

        With lblCallsign
            .Name = "lblCallsign"
            .Text = "Callsign:"
            .Dock = DockStyle.Fill
            .ForeColor = Color.White
            .BackColor = navy
            .Font = labelFont
            .TextAlign = ContentAlignment.MiddleLeft
            .Margin = New Padding(4, 4, 10, 4)
        End With

        txtCallsign = New TextBox()

        With txtCallsign
            .Name = "txtCallsign"
            ' Typed letters are upper-cased as entered. MaxLength sets the same 20-character limit
            ' that IsValidOwnerCallsign puts on the owner callsign.
            .CharacterCasing = CharacterCasing.Upper
            .MaxLength = 20
            .Width = 165
            ' With a left anchor and no dock, the box keeps its 165-pixel width and does not
            ' stretch with the flexible column it sits in.
            .Anchor = AnchorStyles.Left
            .BackColor = Color.White
            .ForeColor = Color.Black
            .BorderStyle = BorderStyle.FixedSingle
            .Font = LANMEVANHouseStyle.CreateLabelFont(10.0F)
            .Margin = New Padding(3, 10, 18, 7)
        End With

        chkUtcDate = New CheckBox()

        With chkUtcDate
            .Name = "chkUtcDate"
            .Text = "Restrict to QSO date:"
            .Dock = DockStyle.Fill
            .AutoSize = False
            .ForeColor = Color.White
            .BackColor = navy
            .Font = labelFont
            .TextAlign = ContentAlignment.MiddleLeft
            .Margin = New Padding(3, 5, 6, 5)
        End With

        dtpUtcDate = New DateTimePicker()

        With dtpUtcDate
            .Name = "dtpUtcDate"
            .Format = DateTimePickerFormat.Short
            ' The picker starts disabled; from then on SetSearchControls alone enables it, and
            ' only while the checkbox is ticked.
            .Enabled = False
            .Dock = DockStyle.Fill
            .Font = LANMEVANHouseStyle.CreateNormalFont(9.0F)
            .Margin = New Padding(3, 10, 10, 7)
        End With

        btnSearch = New Button()

        With btnSearch
            .Name = "btnSearch"
            .Text = "Search"
            .Dock = DockStyle.Fill
            .Margin = New Padding(5, 7, 5, 7)
        End With

        StyleUtilityButton(btnSearch, panelBlue, gold, buttonFont)

        btnCancel = New Button()

        With btnCancel
            .Name = "btnCancel"
            .Text = "Cancel"
            .Dock = DockStyle.Fill
            .Enabled = False
            .Margin = New Padding(5, 7, 5, 7)
        End With

        ' Cancel starts disabled and in the disabled colour. SetSearchControls switches both
        ' together while a worker run is active.
        StyleUtilityButton(btnCancel, disabledControlColor, gold, buttonFont)

        pnlTop.Controls.Add(lblCallsign, 0, 1)
        pnlTop.Controls.Add(txtCallsign, 1, 1)
        pnlTop.Controls.Add(chkUtcDate, 2, 1)
        pnlTop.Controls.Add(dtpUtcDate, 3, 1)
        pnlTop.Controls.Add(btnSearch, 4, 1)
        pnlTop.Controls.Add(btnCancel, 5, 1)

        lblInstructions = New Label()

        With lblInstructions
            .Name = "lblInstructions"
            ' The text is fixed with whatever owner callsign was loaded at this moment.
            ' ApplyOwnerCallsignToInterface rewrites it after validation.
            .Text = "Searches ALL_HISTORY.TXT for lines containing both the entered callsign and " &
                    ownerCallsign & "."
            .Dock = DockStyle.Fill
            .ForeColor = Color.White
            .BackColor = navy
            .Font = LANMEVANHouseStyle.CreateNormalFont(9.0F)
            .TextAlign = ContentAlignment.MiddleLeft
            .Margin = New Padding(4, 2, 4, 2)
        End With

        pnlTop.Controls.Add(lblInstructions, 0, 2)
        pnlTop.SetColumnSpan(lblInstructions, 6)

        grpHistory.Controls.Add(pnlTop)

        Dim grpResults As New GroupBox()

        LANMEVANHouseStyle.StyleGroupBox(grpResults)

        With grpResults
            .Name = "grpResults"
            .Text = "Matching History Records"
            .Dock = DockStyle.Fill
            .ForeColor = gold
            .BackColor = navy
            .Font = sectionFont
            .Padding = New Padding(10, 12, 10, 10)
            .Margin = New Padding(0, 0, 0, 8)
        End With

        Dim pnlResultsBorder As New Panel()

        With pnlResultsBorder
            .Name = "pnlResultsBorder"
            .Dock = DockStyle.Fill
            .BackColor = borderGray
            .Padding = New Padding(1)
        End With

        rtbResults = New RichTextBox()

        ' The properties assigned in the With block below run after StyleLogBox, so they replace
        ' any values it set for the same properties.
        LANMEVANHouseStyle.StyleLogBox(rtbResults, 12.0F)

        With rtbResults
            .Name = "rtbResults"
            .Dock = DockStyle.Fill
            .ReadOnly = True
            ' With wrapping off and both scrollbars enabled, long history lines scroll sideways
            ' instead of breaking across rows.
            .WordWrap = False
            .DetectUrls = False
            .ScrollBars = RichTextBoxScrollBars.Both
            .Font = New Font("Consolas", 12.0F, FontStyle.Regular)
            .BackColor = Color.Black
            .ForeColor = Color.White
            .BorderStyle = BorderStyle.None
            .HideSelection = False
        End With

        pnlResultsBorder.Controls.Add(rtbResults)
        grpResults.Controls.Add(pnlResultsBorder)

        Dim pnlStatus As New Panel()

        With pnlStatus
            .Name = "pnlStatus"
            .Dock = DockStyle.Fill
            .BackColor = panelBlue
            .Padding = New Padding(10, 6, 10, 6)
            .Margin = New Padding(0)
        End With

        stsMain = New StatusStrip()

        With stsMain
            .Name = "stsMain"
            .Dock = DockStyle.Fill
            .BackColor = panelBlue
            .ForeColor = Color.White
            .SizingGrip = True
            .ShowItemToolTips = True
            .Padding = New Padding(8, 0, 8, 0)
            .RenderMode = ToolStripRenderMode.System
        End With

        tslStatus = New ToolStripStatusLabel()

        With tslStatus
            .Name = "tslStatus"
            .Text = "Ready"
            ' Spring makes the status text take all spare strip width, which pushes the statistics
            ' and match count to the right edge.
            .Spring = True
            .ForeColor = statusGreen
            .Font = labelFont
            .TextAlign = ContentAlignment.MiddleLeft
        End With

        tslCount = New ToolStripStatusLabel()

        tslHistoryStats = New ToolStripStatusLabel()

        With tslHistoryStats
            .Name = "tslHistoryStats"
            .Text = String.Empty
            .ForeColor = statusGreen
            .Font = LANMEVANHouseStyle.CreateNormalFont(8.5F)
            .TextAlign = ContentAlignment.MiddleRight
        End With

        With tslCount
            .Name = "tslCount"
            .Text = "0 matches"
            .ForeColor = statusGreen
            .Font = labelFont
            .TextAlign = ContentAlignment.MiddleRight
        End With

        stsMain.Items.Add(tslStatus)
        stsMain.Items.Add(tslHistoryStats)
        stsMain.Items.Add(tslCount)

        pnlStatus.Controls.Add(stsMain)

        dlgHistoryFolder = New FolderBrowserDialog()

        With dlgHistoryFolder
            .Description = "Select the directory containing the WSJT-X history files."
            .SelectedPath = initialDirectory
            .ShowNewFolderButton = False
        End With

        ' Assigning the WithEvents field attaches the three Handles-clause handlers below.
        ' Progress and cancellation support must be on, because ReportProgress and CancelAsync
        ' throw InvalidOperationException when these flags are off.
        historyWorker = New BackgroundWorker()

        With historyWorker
            .WorkerReportsProgress = True
            .WorkerSupportsCancellation = True
        End With

        mainLayout.Controls.Add(pnlHeader, 0, 0)
        mainLayout.Controls.Add(grpHistory, 0, 1)
        mainLayout.Controls.Add(grpResults, 0, 2)
        mainLayout.Controls.Add(pnlStatus, 0, 3)

        Me.Controls.Add(mainLayout)

        AddHandler chkUtcDate.CheckedChanged, AddressOf chkUtcDate_CheckedChanged
        AddHandler btnBrowse.Click, AddressOf btnBrowse_Click
        AddHandler btnSearch.Click, AddressOf btnSearch_Click
        AddHandler btnCancel.Click, AddressOf btnCancel_Click

        ' Pressing Enter fires the Search button only while it is enabled, so Enter does nothing
        ' while history is not ready or a run is active.
        Me.AcceptButton = btnSearch

        ' No usable consolidated history exists until a directory is chosen and
        ' ALL_HISTORY.TXT has been rebuilt for that directory.
        historyReady = False
        ' historyReady is False here, so this call disables the callsign box, date controls,
        ' Search and Cancel, while Browse stays usable.
        SetSearchControls(False)

        Me.ResumeLayout(True)

    End Sub

    ''' <summary>
    ''' Applies the shared button style first, then overrides the background, border colour and font
    ''' that differ between buttons.
    ''' </summary>
    Private Sub StyleUtilityButton(targetButton As Button,
                                   backgroundColor As Color,
                                   borderColor As Color,
                                   buttonFont As Font)

        LANMEVANHouseStyle.StyleButton(targetButton)

        With targetButton
            .BackColor = backgroundColor
            .FlatAppearance.BorderColor = borderColor
            .Font = buttonFont
        End With

    End Sub

    ''' <summary>
    ''' Removing the handler first means a later Shown event cannot repeat the callsign prompt or
    ''' start a second rebuild.
    ''' </summary>
    Private Sub frmMain_Shown(sender As Object, e As EventArgs)

        ' Run startup actions exactly once after the form becomes visible.
        RemoveHandler Shown, AddressOf frmMain_Shown

        ' Prompt for the owner callsign only after the visible interface exists.
        If Not EnsureValidOwnerCallsign() Then
            ' The user declined to fix the callsign or the editor failed to open, so the form
            ' closes right after it appears.
            Close()
            Exit Sub
        End If

        ApplyOwnerCallsignToInterface()

        ' Rebuild ALL_HISTORY.TXT immediately for the selected history directory.
        BeginHistoryBuild()

    End Sub

    ''' <summary>
    ''' Refreshes the two labels that BuildInterface filled before the callsign had been validated.
    ''' </summary>
    Private Sub ApplyOwnerCallsignToInterface()

        lblHeaderCallsign.Text = ownerCallsign
        lblInstructions.Text = "Searches ALL_HISTORY.TXT for lines containing both the entered callsign and " &
                               ownerCallsign & "."

    End Sub

    ''' <summary>
    ''' Starts a rebuild of ALL_HISTORY.TXT for the folder shown in the directory box. It does
    ''' nothing while the worker is busy, which keeps a second RunWorkerAsync from being started on
    ''' a running worker.
    ''' </summary>
    Private Sub BeginHistoryBuild()

        If historyWorker IsNot Nothing AndAlso historyWorker.IsBusy Then
            Exit Sub
        End If

        ' historyReady is cleared before the folder is checked, so a missing or empty folder
        ' leaves search disabled rather than pointing at an older result.
        historyReady = False
        SetSearchControls(False)

        ' The folder is taken from the text box, not from initialDirectory, so a folder picked
        ' with Browse is the one that gets rebuilt.
        Dim historyDirectory As String = txtHistoryFile.Text.Trim()

        If historyDirectory.Length = 0 OrElse Not Directory.Exists(historyDirectory) Then

            tslStatus.Text = "Select a valid WSJT-X history directory."
            tslHistoryStats.Text = String.Empty
            tslHistoryStats.ToolTipText = String.Empty
            btnBrowse.Focus()
            Exit Sub

        End If

        Dim historyParameters As New HistorySearchParameters()

        historyParameters.HistoryDirectory = historyDirectory
        ' The output file lives inside the history folder it summarises. IsHistorySourceFile
        ' rejects its name, so it is never read back as a source.
        historyParameters.HistoryFile = Path.Combine(historyDirectory, "ALL_HISTORY.TXT")
        historyParameters.BuildHistoryOnly = True

        ' This flag tells RunWorkerCompleted that a failure or cancellation of this run should
        ' leave historyReady False.
        historyBuildInProgress = True

        tslStatus.Text = "Updating consolidated history..."
        tslHistoryStats.Text = String.Empty
        tslHistoryStats.ToolTipText = String.Empty
        tslCount.Text = "0 matches"

        ' Passing True locks Browse and the search controls and enables Cancel for the duration of
        ' the build.
        SetSearchControls(True)

        historyWorker.RunWorkerAsync(historyParameters)

    End Sub

    ''' <summary>
    ''' Recomputes whether the date picker is enabled and how it is coloured. The checkbox can be
    ''' clicked only while no run is active, so passing False matches the real state.
    ''' </summary>
    Private Sub chkUtcDate_CheckedChanged(sender As Object, e As EventArgs)
        SetSearchControls(False)
    End Sub

    ''' <summary>
    ''' The dialog opens on the current folder when that folder exists. Cancelling the dialog
    ''' changes nothing; choosing a folder saves it and starts a rebuild at once.
    ''' </summary>
    Private Sub btnBrowse_Click(sender As Object, e As EventArgs)

        If Directory.Exists(txtHistoryFile.Text.Trim()) Then
            dlgHistoryFolder.SelectedPath = txtHistoryFile.Text.Trim()
        End If

        If dlgHistoryFolder.ShowDialog(Me) = DialogResult.OK Then

            txtHistoryFile.Text = dlgHistoryFolder.SelectedPath

            ' Persist the newly selected directory in Config.ini and rebuild
            ' the consolidated history for it.
            SaveHistoryDirectory(dlgHistoryFolder.SelectedPath)
            BeginHistoryBuild()

        End If

    End Sub

    ''' <summary>
    ''' Checks run in order: worker idle, history ready, folder present, callsign entered, callsign
    ''' differs from the owner. The first failed check shows its message and stops, so the worker is
    ''' started only after every check passes.
    ''' </summary>
    Private Sub btnSearch_Click(sender As Object, e As EventArgs)

        ' IsBusy is also True during a rebuild, and the same message is shown then.
        If historyWorker IsNot Nothing AndAlso historyWorker.IsBusy Then
            MessageBox.Show(Me, "A search is already running.", "Search in Progress",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Do not allow a search against a nonexistent or incomplete
        ' consolidated history file.
        If Not historyReady Then

            MessageBox.Show(
                Me,
                "The consolidated history is not ready." & Environment.NewLine & Environment.NewLine &
                "Select a valid history directory and allow ALL_HISTORY.TXT to finish rebuilding.",
                "History Not Ready",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)

            Exit Sub

        End If

        Dim historyDirectory As String = txtHistoryFile.Text.Trim()

        If historyDirectory.Length = 0 Then

            MessageBox.Show(Me, "Select the WSJT-X history directory first.", "History Directory Required",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            btnBrowse.Focus()
            Exit Sub

        End If

        If Not Directory.Exists(historyDirectory) Then

            MessageBox.Show(
                Me,
                "The selected history directory could not be found:" & Environment.NewLine &
                Environment.NewLine & historyDirectory,
                "History Directory Missing",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Exit Sub

        End If

        ' ownerCallsign is already upper case, and the box forces upper case, so both sides of the
        ' comparison below are normalised.
        Dim searchCallsign As String = txtCallsign.Text.Trim().ToUpperInvariant()

        If searchCallsign.Length = 0 Then

            MessageBox.Show(Me, "Enter a callsign to search for.", "Callsign Required",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtCallsign.Focus()
            Exit Sub

        End If

        ' The search needs another station, because every line must also contain the owner
        ' callsign. Entering w1aw when the owner is W1AW clears the box and stops.
        If String.Equals(searchCallsign, ownerCallsign, StringComparison.OrdinalIgnoreCase) Then

            MessageBox.Show(
                Me,
                "The home station callsign cannot be used as the search callsign." & Environment.NewLine & Environment.NewLine &
                "Enter the callsign of the other station.",
                "Different Callsign Required",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)

            txtCallsign.Clear()
            txtCallsign.Focus()
            Exit Sub

        End If

        Dim historyParameters As New HistorySearchParameters()

        historyParameters.HistoryDirectory = historyDirectory
        historyParameters.HistoryFile = Path.Combine(historyDirectory, "ALL_HISTORY.TXT")
        historyParameters.SearchCallsign = searchCallsign
        historyParameters.UtcDateEnabled = chkUtcDate.Checked
        ' Date drops the time of day. The value is passed even when the checkbox is clear, and
        ' LineMatchesSearch then ignores it.
        historyParameters.UtcDate = dtpUtcDate.Value.Date
        historyParameters.BuildHistoryOnly = False

        ' Marking the run as a search means that a failed or cancelled search leaves historyReady
        ' True, so searching can resume without a rebuild.
        historyBuildInProgress = False

        ' Results from the previous search are cleared here, because the worker only ever appends
        ' batches through ProgressChanged.
        rtbResults.Clear()
        tslStatus.Text = "Searching consolidated history..."
        tslCount.Text = "0 matches"

        SetSearchControls(True)
        historyWorker.RunWorkerAsync(historyParameters)

    End Sub

    ''' <summary>
    ''' CancelAsync only raises CancellationPending; the worker stops at its next check, and
    ''' RunWorkerCompleted restores the controls. Disabling the button prevents repeated requests in
    ''' the meantime.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs)

        If historyWorker IsNot Nothing AndAlso historyWorker.IsBusy Then

            historyWorker.CancelAsync()

            btnCancel.Enabled = False
            tslStatus.Text = "Cancellation requested..."

        End If

    End Sub

    ''' <summary>
    ''' Derives every control state from two inputs: whether a run is active and historyReady. For
    ''' example, with history ready, no run active and the checkbox ticked, everything except Cancel
    ''' is enabled. If a rebuild is running, only Cancel is enabled.
    ''' </summary>
    Private Sub SetSearchControls(searchRunning As Boolean)

        Dim canUseSearchControls As Boolean = Not searchRunning AndAlso Me.historyReady
        Dim canUseDatePicker As Boolean = canUseSearchControls AndAlso chkUtcDate.Checked

        ' The main search button, callsign entry, and UTC date checkbox become
        ' usable only after a valid consolidated history exists. The date picker
        ' is an additional refinement of the main Search button and therefore
        ' becomes usable only after its associated checkbox is selected.
        btnSearch.Enabled = canUseSearchControls
        ' Browse and the directory box depend only on whether a run is active, so a new folder can
        ' be picked even while history is not ready.
        btnBrowse.Enabled = Not searchRunning
        txtHistoryFile.Enabled = Not searchRunning
        txtCallsign.Enabled = canUseSearchControls
        chkUtcDate.Enabled = canUseSearchControls
        dtpUtcDate.Enabled = canUseDatePicker
        btnCancel.Enabled = searchRunning

        ' Cancel's background follows its enabled state, so it looks disabled whenever it cannot
        ' be used.
        If searchRunning Then
            btnCancel.BackColor = LANMEVANHouseStyle.PanelBlue
        Else
            btnCancel.BackColor = LANMEVANHouseStyle.DisabledBlueGray
        End If

        If canUseSearchControls Then

            txtCallsign.BackColor = Color.White
            txtCallsign.ForeColor = Color.Black

            chkUtcDate.ForeColor = Color.White

            btnSearch.BackColor = LANMEVANHouseStyle.PanelBlue
            btnSearch.ForeColor = Color.White
            btnSearch.FlatAppearance.BorderColor = LANMEVANHouseStyle.Gold

        Else

            txtCallsign.BackColor = LANMEVANHouseStyle.DisabledBlueGray
            txtCallsign.ForeColor = LANMEVANHouseStyle.BorderGray

            chkUtcDate.ForeColor = LANMEVANHouseStyle.BorderGray

            btnSearch.BackColor = LANMEVANHouseStyle.DisabledBlueGray
            btnSearch.ForeColor = LANMEVANHouseStyle.BorderGray
            btnSearch.FlatAppearance.BorderColor = LANMEVANHouseStyle.BorderGray

        End If

        If canUseDatePicker Then

            dtpUtcDate.BackColor = Color.White
            dtpUtcDate.ForeColor = Color.Black
            dtpUtcDate.CalendarMonthBackground = Color.White
            dtpUtcDate.CalendarForeColor = Color.Black

        Else

            dtpUtcDate.BackColor = LANMEVANHouseStyle.DisabledBlueGray
            dtpUtcDate.ForeColor = LANMEVANHouseStyle.BorderGray
            dtpUtcDate.CalendarMonthBackground = LANMEVANHouseStyle.DisabledBlueGray
            dtpUtcDate.CalendarForeColor = LANMEVANHouseStyle.BorderGray

        End If

    End Sub

    ''' <summary>
    ''' Runs on the worker thread and touches no controls. It talks to the UI only through
    ''' ReportProgress, e.Cancel and e.Result. Any exception other than cancellation during the
    ''' build leaves this method and appears as e.Error in RunWorkerCompleted.
    ''' </summary>
    Private Sub historyWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles historyWorker.DoWork

        Dim worker As BackgroundWorker = DirectCast(sender, BackgroundWorker)
        Dim parameters As HistorySearchParameters = DirectCast(e.Argument, HistorySearchParameters)

        If parameters.BuildHistoryOnly Then

            Dim historyConsolidation As HistoryConsolidationResult

            Try

                ' ConsolidateHistoryFiles signals cancellation by throwing
                ' OperationCanceledException. Catching it here turns a cancelled build into
                ' e.Cancel rather than an error.
                historyConsolidation = ConsolidateHistoryFiles(
                    worker,
                    parameters.HistoryDirectory,
                    parameters.HistoryFile)

            Catch ex As OperationCanceledException

                e.Cancel = True
                Exit Sub

            End Try

            ' This catches a cancel that arrives after consolidation returned. ALL_HISTORY.TXT has
            ' already been replaced by then, yet the run is still reported as cancelled and
            ' historyReady stays False.
            If worker.CancellationPending Then

                e.Cancel = True
                Exit Sub

            End If

            Dim completedBuild As New HistorySearchCompleted()

            completedBuild.BuildHistoryOnly = True
            completedBuild.Consolidation = historyConsolidation

            e.Result = completedBuild

            Exit Sub

        End If

        ' Both patterns are built once per search and reused for every line. The owner pattern
        ' reads ownerCallsign, which was validated before any run could start.
        Dim searchRegex As Regex = CreateCallsignRegex(parameters.SearchCallsign)
        Dim stationRegex As Regex = CreateCallsignRegex(ownerCallsign)
        Dim linesExamined As Long = 0
        Dim matchesFound As Long = 0
        Dim matchBuffer As New StringBuilder()
        Dim unreportedMatches As Long = 0

        ' The reader detects a byte-order mark if present and otherwise uses Encoding.Default, the
        ' same encoding the consolidation writer uses. The 64 KiB buffer suits sequential reads of
        ' large files.
        Using reader As New StreamReader(parameters.HistoryFile, Encoding.Default, True, 65536)

            Do

                ' Cancellation is checked before each line. Leaving the loop keeps e.Cancel True,
                ' and any buffered matches are still flushed below.
                If worker.CancellationPending Then

                    e.Cancel = True
                    Exit Do

                End If

                Dim originalLine As String = reader.ReadLine()
                If originalLine Is Nothing Then Exit Do
                linesExamined += 1

                If LineMatchesSearch(originalLine, searchRegex, stationRegex, parameters) Then
                    matchBuffer.AppendLine(originalLine)
                    matchesFound += 1
                    unreportedMatches += 1
                End If

                If unreportedMatches >= 100 Then
                    ReportSearchProgress(worker, linesExamined, matchesFound, matchBuffer.ToString())
                    matchBuffer.Length = 0
                    unreportedMatches = 0
                ElseIf linesExamined Mod 50000 = 0 Then
                    ReportSearchProgress(worker, linesExamined, matchesFound, matchBuffer.ToString())
                    matchBuffer.Length = 0
                    unreportedMatches = 0
                End If
            Loop

        End Using

        ' Sends any last partial batch. When the buffer is empty, the final counts still reach the
        ' UI through the completion result.
        If matchBuffer.Length > 0 Then ReportSearchProgress(worker, linesExamined, matchesFound, matchBuffer.ToString())

        Dim completed As New HistorySearchCompleted()
        completed.LinesExamined = linesExamined
        completed.MatchesFound = matchesFound
        ' RunWorkerCompleted checks e.Cancelled before reading Result, because reading Result of a
        ' cancelled run throws.
        completed.WasCancelled = e.Cancel
        completed.BuildHistoryOnly = False
        e.Result = completed

    End Sub

    ''' <summary>
    ''' Reads every accepted source file, keeps lines that contain the owner callsign, drops exact
    ''' duplicates, sorts by timestamp, and writes the result through a temporary file. Cancellation
    ''' throws OperationCanceledException in both the read and write phases. An existing
    ''' ALL_HISTORY.TXT is replaced only after the new content is fully written.
    ''' </summary>
    Private Function ConsolidateHistoryFiles(worker As BackgroundWorker,
                                             historyDirectory As String,
                                             outputFile As String) As HistoryConsolidationResult

        Dim parsedTimestamp As Date
        Dim historyFiles As New List(Of String)()

        ' The wildcard picks candidates, and IsHistorySourceFile keeps only the accepted name
        ' forms. ALL_HISTORY.TXT itself fits neither form, so a rebuild never reads its own
        ' output.
        For Each sourceFile As String In Directory.GetFiles(historyDirectory, "*.TXT")

            Dim fileName As String = Path.GetFileName(sourceFile)

            If IsHistorySourceFile(fileName) Then
                historyFiles.Add(sourceFile)
            End If

        Next

        ' Sorting by name fixes the read order, and that order sets each record's Sequence for
        ' later tie-breaks. For example, 2023-01-ALL.TXT sorts before 2023-ALL.TXT because '0'
        ' precedes 'A', and ALL.TXT sorts after every name that starts with a digit.
        historyFiles.Sort(New HistoryFileNameComparer())

        ' An empty folder surfaces in RunWorkerCompleted as e.Error, showing this message and
        ' leaving historyReady False.
        If historyFiles.Count = 0 Then

            Throw New InvalidOperationException(
                "No WSJT-X history files were found in:" & Environment.NewLine &
                Environment.NewLine & historyDirectory & Environment.NewLine &
                Environment.NewLine & "Expected ALL.TXT, YYYY-ALL.TXT, or YYYY-MM-ALL.TXT.")

        End If

        ' Track accepted records by their exact original line so duplicate
        ' occurrences across files are removed without altering any line.
        Dim uniqueRecords As New Dictionary(Of String, ConsolidatedRecord)(StringComparer.Ordinal)

        ' Across all files, SourceRecordsRead always equals RecordsExcludedByOwner plus
        ' DuplicateRecordsRemoved plus the number of records added to uniqueRecords, because each
        ' counted line takes exactly one of the three branches below.
        Dim summary As New HistoryConsolidationResult()
        ' Counts only accepted records, in file-then-line order. The comparer uses it to keep that
        ' order among equal or missing timestamps.
        Dim nextSequence As Long = 0
        Dim stationRegex As Regex = CreateCallsignRegex(ownerCallsign)

        summary.SourceFilesExamined = historyFiles.Count
        summary.OutputFile = outputFile

        ReportStatusProgress(
            worker,
            "Updating consolidated history...",
            historyFiles.Count.ToString("N0") & If(historyFiles.Count = 1, " source file", " source files"),
            String.Empty)

        For Each historyFile As String In historyFiles

            Using reader As New StreamReader(historyFile, Encoding.Default, True, 65536)

                Do

                    ' Throwing instead of returning lets the single catch in DoWork handle
                    ' cancellation here and in the write phase alike.
                    If worker.CancellationPending Then
                        Throw New OperationCanceledException()
                    End If

                    Dim originalLine As String = reader.ReadLine()

                    If originalLine Is Nothing Then
                        Exit Do
                    End If

                    ' Only truly empty lines are skipped without counting. A whitespace-only line
                    ' is counted, then fails the owner filter and is excluded.
                    If originalLine.Length = 0 Then
                        Continue Do
                    End If

                    summary.SourceRecordsRead += 1

                    ' Strict owner-callsign filter applied before duplicate
                    ' detection and before any file is written.
                    If Not stationRegex.IsMatch(originalLine) Then

                        summary.RecordsExcludedByOwner += 1

                    ElseIf uniqueRecords.ContainsKey(originalLine) Then

                        ' Only the first occurrence is kept, with its Sequence. Comparison is
                        ' ordinal and exact, so two lines that differ only in case or trailing
                        ' spaces both survive.
                        summary.DuplicateRecordsRemoved += 1

                    Else

                        Dim record As New ConsolidatedRecord()

                        record.OriginalLine = originalLine
                        record.Sequence = nextSequence
                        ' parsedTimestamp is shared across records and holds a useful value only
                        ' when the parse succeeds.
                        record.HasTimestamp = TryParseHistoryTimestamp(originalLine, parsedTimestamp)

                        ' Statistics use the same timestamp interpretation as the
                        ' history timestamp displayed in Matching History Records.
                        If record.HasTimestamp Then

                            record.UtcTimestamp = parsedTimestamp

                            ' The first dated record seeds both bounds, and later ones only widen
                            ' them. For example, timestamps 240315, 240101 and 240620 leave
                            ' 2024-01-01 as earliest and 2024-06-20 as latest.
                            If Not summary.HasDatedRecords Then

                                summary.EarliestRecord = parsedTimestamp
                                summary.LatestRecord = parsedTimestamp
                                summary.HasDatedRecords = True

                            Else

                                If parsedTimestamp < summary.EarliestRecord Then
                                    summary.EarliestRecord = parsedTimestamp
                                End If

                                If parsedTimestamp > summary.LatestRecord Then
                                    summary.LatestRecord = parsedTimestamp
                                End If

                            End If

                        End If

                        uniqueRecords.Add(originalLine, record)
                        nextSequence += 1

                    End If

                    ' The count runs across all files, so a report arrives every 50,000 non-empty
                    ' lines read in total, not per file.
                    If summary.SourceRecordsRead Mod 50000 = 0 Then

                        ReportStatusProgress(
                            worker,
                            "Updating consolidated history... " & summary.SourceRecordsRead.ToString("N0") & " records read",
                            historyFiles.Count.ToString("N0") & If(historyFiles.Count = 1, " source file", " source files"),
                            String.Empty)

                    End If

                Loop

            End Using

        Next

        ' Sorting happens only after every file is read, because a record's position depends on
        ' timestamps in all the files.
        Dim sortedRecords As New List(Of ConsolidatedRecord)(uniqueRecords.Values)
        sortedRecords.Sort(New ConsolidatedRecordComparer())

        ' This is set before writing starts, so the statistics sent during the write loop already
        ' show the final unique count.
        summary.UniqueRecordsWritten = sortedRecords.Count

        ' Both helper files sit in the history folder next to the output, so the replace step
        ' below stays within one folder.
        Dim temporaryFile As String = Path.Combine(historyDirectory, "ALL_HISTORY.NEW")
        Dim backupFile As String = Path.Combine(historyDirectory, "ALL_HISTORY.BAK")

        Try

            ' Passing False as the append argument truncates any ALL_HISTORY.NEW left by an
            ' earlier run.
            Using writer As New StreamWriter(temporaryFile, False, Encoding.Default, 65536)

                Dim recordsWritten As Long = 0

                For Each record As ConsolidatedRecord In sortedRecords

                    If worker.CancellationPending Then
                        Throw New OperationCanceledException()
                    End If

                    writer.WriteLine(record.OriginalLine)
                    recordsWritten += 1

                    If recordsWritten Mod 50000 = 0 Then

                        ReportStatusProgress(
                            worker,
                            "Updating consolidated history... " & recordsWritten.ToString("N0") & " unique records written",
                            BuildHistoryStatistics(summary),
                            BuildHistoryStatisticsToolTip(summary))

                    End If

                Next

            End Using

            ' Any stale backup is removed first. File.Replace then puts the new content under the
            ' output name and keeps the old content as the backup, ignoring metadata errors, and
            ' the backup is deleted afterwards. When no output exists yet, a plain move is used
            ' instead.
            If File.Exists(outputFile) Then

                If File.Exists(backupFile) Then
                    File.Delete(backupFile)
                End If

                File.Replace(temporaryFile, outputFile, backupFile, True)

                Try

                    If File.Exists(backupFile) Then
                        File.Delete(backupFile)
                    End If

                Catch

                    ' The replacement succeeded even if the backup file could
                    ' not be removed. Leave it in place for manual cleanup.

                End Try

            Else

                File.Move(temporaryFile, outputFile)

            End If

        Catch

            ' Runs for any failure, including cancellation during writing. It removes the partial
            ' temporary file, while the existing ALL_HISTORY.TXT is left untouched unless
            ' File.Replace had already completed.
            Try

                If File.Exists(temporaryFile) Then
                    File.Delete(temporaryFile)
                End If

            Catch

                ' Preserve the original error raised while writing or
                ' replacing the consolidated history file.

            End Try

            ' A bare Throw rethrows the original exception with its stack, so DoWork still sees
            ' OperationCanceledException for a cancel and the real error otherwise.
            Throw

        End Try

        Return summary

    End Function

    ''' <summary>
    ''' Accepts ALL.TXT, four-digit-year names such as 2024-ALL.TXT, and year-month names such as
    ''' 2024-03-ALL.TXT, all case-insensitively. Names such as ALL_HISTORY.TXT or 2024-3-ALL.TXT are
    ''' rejected.
    ''' </summary>
    Private Function IsHistorySourceFile(fileName As String) As Boolean

        If String.Equals(fileName, "ALL.TXT", StringComparison.OrdinalIgnoreCase) Then

            Return True

        End If

        Return Regex.IsMatch(
            fileName,
            "^\d{4}(-\d{2})?-ALL\.TXT$",
            RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

    End Function

    ''' <summary>
    ''' Parses the first 13 characters as yyMMdd_HHmmss. For example, a line starting 240315_142530
    ''' yields 2024-03-15 14:25:30. Shorter lines, or any other prefix, give False.
    ''' FormatHistoryTimestamp uses the same format, so sort order and displayed times agree.
    ''' </summary>
    Private Function TryParseHistoryTimestamp(originalLine As String,
                                              ByRef parsedTimestamp As Date) As Boolean

        If String.IsNullOrEmpty(originalLine) OrElse originalLine.Length < 13 Then
            Return False
        End If

        Return Date.TryParseExact(
            originalLine.Substring(0, 13),
            "yyMMdd_HHmmss",
            CultureInfo.InvariantCulture,
            DateTimeStyles.None,
            parsedTimestamp)

    End Function

    ''' <summary>
    ''' The percentage is always 0; ProgressChanged uses only the HistoryProgress object. Because
    ''' the count fields stay 0, the match counter shows 0 matches throughout a build.
    ''' </summary>
    Private Sub ReportStatusProgress(worker As BackgroundWorker,
                                     statusText As String,
                                     historyStatistics As String,
                                     historyStatisticsToolTip As String)

        Dim progress As New HistoryProgress()
        progress.StatusText = statusText
        progress.HistoryStatistics = historyStatistics
        progress.HistoryStatisticsToolTip = historyStatisticsToolTip

        worker.ReportProgress(0, progress)

    End Sub

    ''' <summary>
    ''' Produces the one-line strip summary, for example "3 files | 12,345 unique | 678 duplicates |
    ''' 2024-01-01 to 2024-06-20". When no record has a timestamp, the date range reads "undated".
    ''' The N0 grouping follows the current culture.
    ''' </summary>
    Private Function BuildHistoryStatistics(result As HistoryConsolidationResult) As String

        If result Is Nothing Then
            Return String.Empty
        End If

        Dim dateRangeText As String = "undated"

        If result.HasDatedRecords Then

            dateRangeText =
                result.EarliestRecord.ToString("yyyy-MM-dd") & " to " &
                result.LatestRecord.ToString("yyyy-MM-dd")

        End If

        Return result.SourceFilesExamined.ToString("N0") &
               If(result.SourceFilesExamined = 1, " file | ", " files | ") &
               result.UniqueRecordsWritten.ToString("N0") &
               " unique | " &
               result.DuplicateRecordsRemoved.ToString("N0") &
               " duplicates | " &
               dateRangeText

    End Function

    ''' <summary>
    ''' Lists every counter on its own line. The earliest and latest times show seconds here, while
    ''' the strip summary shows only dates.
    ''' </summary>
    Private Function BuildHistoryStatisticsToolTip(result As HistoryConsolidationResult) As String

        If result Is Nothing Then
            Return String.Empty
        End If

        Dim earliestRecord As String = "Not available"
        Dim latestRecord As String = "Not available"

        If result.HasDatedRecords Then

            earliestRecord = result.EarliestRecord.ToString("yyyy-MM-dd HH:mm:ss")
            latestRecord = result.LatestRecord.ToString("yyyy-MM-dd HH:mm:ss")

        End If

        Return "Source files examined: " & result.SourceFilesExamined.ToString("N0") & Environment.NewLine &
               "Source records read: " & result.SourceRecordsRead.ToString("N0") & Environment.NewLine &
               "Records excluded (owner callsign absent): " & result.RecordsExcludedByOwner.ToString("N0") & Environment.NewLine &
               "Duplicate records removed: " & result.DuplicateRecordsRemoved.ToString("N0") & Environment.NewLine &
               "Unique records written: " & result.UniqueRecordsWritten.ToString("N0") & Environment.NewLine &
               "Earliest record: " & earliestRecord & Environment.NewLine &
               "Latest record: " & latestRecord

    End Function

    ''' <summary>
    ''' Leaves StatusText and the statistics fields Nothing. ProgressChanged then builds a
    ''' lines-examined status and leaves the statistics label untouched.
    ''' </summary>
    Private Sub ReportSearchProgress(worker As BackgroundWorker,
                                     linesExamined As Long, matchesFound As Long,
                                     matchingText As String)

        Dim progress As New HistoryProgress()
        progress.LinesExamined = linesExamined
        progress.MatchesFound = matchesFound
        progress.MatchingText = matchingText
        worker.ReportProgress(0, progress)

    End Sub

    ''' <summary>
    ''' Runs on the UI thread, where it may update controls. Build and search reports share this
    ''' handler, so each field is applied only when the report carries it.
    ''' </summary>
    Private Sub historyWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles historyWorker.ProgressChanged

        Dim progress As HistoryProgress = DirectCast(e.UserState, HistoryProgress)

        If Not String.IsNullOrEmpty(progress.MatchingText) Then
            AppendFormattedResults(progress.MatchingText)
        End If

        If Not String.IsNullOrEmpty(progress.StatusText) Then

            tslStatus.Text = progress.StatusText

        Else

            tslStatus.Text = "Searching consolidated history... " &
                             progress.LinesExamined.ToString("N0") & " lines examined"

        End If

        ' Nothing means leave the label unchanged, while an empty string clears it. Build reports
        ' pass an empty tooltip, so the previous statistics tooltip is cleared when a rebuild
        ' starts.
        If Not progress.HistoryStatistics Is Nothing Then
            tslHistoryStats.Text = progress.HistoryStatistics
        End If

        If Not progress.HistoryStatisticsToolTip Is Nothing Then
            tslHistoryStats.ToolTipText = progress.HistoryStatisticsToolTip
        End If

        tslCount.Text = progress.MatchesFound.ToString("N0") &
                        If(progress.MatchesFound = 1, " match", " matches")

    End Sub

    ''' <summary>
    ''' Splits a batch back into lines, rewrites each line's timestamp for display, and appends the
    ''' lines with colours: lime for Rx, red for Tx, white otherwise. Empty entries from the
    ''' trailing newline are dropped.
    ''' </summary>
    Private Sub AppendFormattedResults(matchingText As String)

        Dim lines() As String = matchingText.Split(New String() {Environment.NewLine},
                                                   StringSplitOptions.RemoveEmptyEntries)

        For Each line As String In lines

            Dim formattedLine As String = FormatHistoryTimestamp(line)
            Dim lineColor As Color = Color.White

            ' Rx is checked first, so a line that contains both Rx and Tx tokens is shown in lime.
            If IsReceiveLine(line) Then
                lineColor = Color.Lime
            ElseIf IsTransmitLine(line) Then
                lineColor = Color.Red
            End If

            ' Placing a zero-length selection at the end makes the colour apply to the text
            ' appended next, without recolouring earlier lines.
            rtbResults.SelectionStart = rtbResults.TextLength
            rtbResults.SelectionLength = 0
            rtbResults.SelectionColor = lineColor
            rtbResults.AppendText(formattedLine & Environment.NewLine)

        Next

        ' Resets the insertion colour so later text does not inherit the last line's colour.
        rtbResults.SelectionStart = rtbResults.TextLength
        rtbResults.SelectionLength = 0
        rtbResults.SelectionColor = Color.White

    End Sub

    ''' <summary>
    ''' Replaces a leading yyMMdd_HHmmss stamp with MM/dd/yyyy HH:mm:ss and keeps the rest of the
    ''' line. Lines with no valid stamp are returned unchanged.
    ''' </summary>
    Private Function FormatHistoryTimestamp(originalLine As String) As String

        If String.IsNullOrEmpty(originalLine) Then Return originalLine
        If originalLine.Length < 13 Then Return originalLine

        Dim timestampToken As String = originalLine.Substring(0, 13)
        Dim parsedTimestamp As Date

        If Not Date.TryParseExact(timestampToken, "yyMMdd_HHmmss", CultureInfo.InvariantCulture,
                                  DateTimeStyles.None, parsedTimestamp) Then
            Return originalLine
        End If

        Dim displayTimestamp As String =
            parsedTimestamp.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture)

        ' For example, "240315_142530 rest" becomes "03/15/2024 14:25:30 rest", six characters
        ' longer than the stored line.
        Return displayTimestamp & originalLine.Substring(13)

    End Function

    ''' <summary>
    ''' Matches Rx, in any case, only as a token with whitespace on both sides, so text such as RxF
    ''' does not count.
    ''' </summary>
    Private Function IsReceiveLine(originalLine As String) As Boolean

        Return Regex.IsMatch(originalLine, "\sRx\s",
                             RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

    End Function

    Private Function IsTransmitLine(originalLine As String) As Boolean

        Return Regex.IsMatch(originalLine, "\sTx\s",
                             RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

    End Function

    ''' <summary>
    ''' Runs on the UI thread after every worker run and handles three outcomes in order: error,
    ''' cancellation, then success. Each outcome ends by calling SetSearchControls(False) to unlock
    ''' the controls.
    ''' </summary>
    Private Sub historyWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles historyWorker.RunWorkerCompleted

        If e.Error IsNot Nothing Then

            ' A failed search leaves historyReady as it was. Only a failed rebuild marks the
            ' consolidated file as unusable.
            If historyBuildInProgress Then
                Me.historyReady = False
            End If

            SetSearchControls(False)

            tslStatus.Text = "History update or search failed."

            MessageBox.Show(
                Me,
                "The history update or search failed:" & Environment.NewLine & Environment.NewLine & e.Error.Message,
                "History Error",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)

            Exit Sub

        End If

        If e.Cancelled Then

            If historyBuildInProgress Then
                Me.historyReady = False
                tslStatus.Text = "History update cancelled."
            Else
                tslStatus.Text = "Search cancelled."
            End If

            SetSearchControls(False)

            Exit Sub

        End If

        ' Reached only without an error or cancellation, so Result is safe to read and always
        ' holds a HistorySearchCompleted.
        Dim completed As HistorySearchCompleted = DirectCast(e.Result, HistorySearchCompleted)

        If completed.BuildHistoryOnly Then

            ' This is the only place where historyReady becomes True, so search is enabled only
            ' after a rebuild finishes without error or cancellation.
            Me.historyReady = True
            historyBuildInProgress = False
            tslHistoryStats.Text = BuildHistoryStatistics(completed.Consolidation)
            tslHistoryStats.ToolTipText = BuildHistoryStatisticsToolTip(completed.Consolidation)

            tslStatus.Text = "History ready. ALL_HISTORY.TXT rebuilt successfully."

            SetSearchControls(False)
            txtCallsign.Focus()
            Exit Sub

        End If

        SetSearchControls(False)

        tslStatus.Text = "Search complete. " & completed.LinesExamined.ToString("N0") & " lines examined."

        tslCount.Text = completed.MatchesFound.ToString("N0") & If(completed.MatchesFound = 1, " match", " matches")

        ' No batch was appended when nothing matched, so this message is the only text in the
        ' results box.
        If completed.MatchesFound = 0 Then

            rtbResults.Text = "No matching history lines were found."

        End If

    End Sub

    ''' <summary>
    ''' A line matches when it is non-empty, contains the search callsign and the owner callsign as
    ''' whole tokens, and, if the date filter is on, contains the chosen date. The cheaper test
    ''' fails first.
    ''' </summary>
    Private Function LineMatchesSearch(originalLine As String, searchRegex As Regex, stationRegex As Regex, parameters As HistorySearchParameters) As Boolean

        If String.IsNullOrEmpty(originalLine) Then Return False
        If Not searchRegex.IsMatch(originalLine) Then Return False
        If Not stationRegex.IsMatch(originalLine) Then Return False
        ' The date test runs only when the checkbox was ticked at search time; otherwise UtcDate
        ' is ignored.
        If parameters.UtcDateEnabled Then If Not LineMatchesUtcDate(originalLine, parameters.UtcDate) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Builds a case-insensitive whole-token pattern. A letter, digit or slash on either side
    ''' blocks a match. For example, W1AW matches in "W1AW K2XYZ" but not in "W1AWX" or "W1AW/P".
    ''' Escape keeps any regex characters in the callsign literal.
    ''' </summary>
    Private Function CreateCallsignRegex(callsign As String) As Regex

        Dim normalizedCallsign As String = callsign.Trim().ToUpperInvariant()
        Dim callsignPattern As String = "(?<![A-Z0-9/])" & Regex.Escape(normalizedCallsign) & "(?![A-Z0-9/])"

        Return New Regex(callsignPattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.CultureInvariant)

    End Function

    ''' <summary>
    ''' Accepts the line if any of four renderings of the date occurs anywhere in it. For 2024-03-15
    ''' those are 240315, 20240315, 2024-03-15 and 2024/03/15, so a timestamp beginning 240315_
    ''' matches.
    ''' </summary>
    Private Function LineMatchesUtcDate(originalLine As String, requestedDate As Date) As Boolean

        Dim yymmdd As String = requestedDate.ToString("yyMMdd", CultureInfo.InvariantCulture)
        Dim yyyymmdd As String = requestedDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
        Dim isoDate As String = requestedDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim slashDate As String = requestedDate.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)

        If originalLine.IndexOf(yymmdd, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If originalLine.IndexOf(yyyymmdd, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If originalLine.IndexOf(isoDate, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If originalLine.IndexOf(slashDate, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True

        Return False

    End Function

#Region "Controls"

    Private lblHistoryFile As Label
    ''' <summary>
    ''' Holds the current history folder. It is read-only to the user and changes only through
    ''' Browse, and BeginHistoryBuild and the search both read their folder from it.
    ''' </summary>
    Private txtHistoryFile As TextBox
    Private btnBrowse As Button
    Private lblHeaderCallsign As Label
    Private lblInstructions As Label
    Private lblCallsign As Label
    Private txtCallsign As TextBox
    Private chkUtcDate As CheckBox
    Private dtpUtcDate As DateTimePicker
    Private btnSearch As Button
    Private btnCancel As Button
    Private rtbResults As RichTextBox
    Private stsMain As StatusStrip
    Private tslStatus As ToolStripStatusLabel
    Private tslHistoryStats As ToolStripStatusLabel
    Private tslCount As ToolStripStatusLabel
    Private dlgHistoryFolder As FolderBrowserDialog

#End Region

    ''' <summary>
    ''' Created fresh for each RunWorkerAsync call and passed as its argument, so the worker never
    ''' reads controls. Search fields are left at their defaults when BuildHistoryOnly is True.
    ''' </summary>
    Private Class HistorySearchParameters
        Public HistoryDirectory As String
        Public HistoryFile As String
        Public SearchCallsign As String
        Public UtcDateEnabled As Boolean
        Public UtcDate As Date
        Public BuildHistoryOnly As Boolean
    End Class

    ''' <summary>
    ''' Build reports fill the three status fields, and search reports fill the counts and
    ''' MatchingText. A field left Nothing tells ProgressChanged to keep that part of the display.
    ''' </summary>
    Private Class HistoryProgress
        Public LinesExamined As Long
        Public MatchesFound As Long
        Public MatchingText As String
        Public StatusText As String
        Public HistoryStatistics As String
        Public HistoryStatisticsToolTip As String
    End Class

    ''' <summary>
    ''' One accepted source line. UtcTimestamp is meaningful only when HasTimestamp is True, and
    ''' Sequence records first-seen order for tie-breaks.
    ''' </summary>
    Private Class ConsolidatedRecord
        Public OriginalLine As String
        Public HasTimestamp As Boolean
        Public UtcTimestamp As Date
        Public Sequence As Long
    End Class

    ''' <summary>
    ''' Counters from one consolidation run. EarliestRecord and LatestRecord hold values only when
    ''' HasDatedRecords is True.
    ''' </summary>
    Private Class HistoryConsolidationResult
        Public SourceFilesExamined As Integer
        Public SourceRecordsRead As Long
        Public RecordsExcludedByOwner As Long
        Public DuplicateRecordsRemoved As Long
        Public UniqueRecordsWritten As Long
        Public HasDatedRecords As Boolean
        ' Earliest and latest dated history timestamps identified during consolidation.
        Public EarliestRecord As Date
        Public LatestRecord As Date
        Public OutputFile As String
    End Class

    ''' <summary>
    ''' Set as e.Result by DoWork. Consolidation is filled only for builds, and the line and match
    ''' counts only for searches.
    ''' </summary>
    Private Class HistorySearchCompleted
        Public LinesExamined As Long
        Public MatchesFound As Long
        Public WasCancelled As Boolean
        Public Consolidation As HistoryConsolidationResult
        Public BuildHistoryOnly As Boolean
    End Class

    ''' <summary>
    ''' Orders files by name alone, ignoring case, so the read order and the resulting Sequence
    ''' numbers do not depend on the folder part of the path.
    ''' </summary>
    Private Class HistoryFileNameComparer
        Implements IComparer(Of String)

        Public Function Compare(x As String, y As String) As Integer _
            Implements IComparer(Of String).Compare

            Return StringComparer.OrdinalIgnoreCase.Compare(
                Path.GetFileName(x),
                Path.GetFileName(y))

        End Function

    End Class

    ''' <summary>
    ''' Puts dated records first, in time order, then undated records. Records with equal or missing
    ''' timestamps keep their first-seen order. For example, A (undated, 0), B (2024-03-15, 1) and C
    ''' (2024-03-14, 2) sort as C, B, A.
    ''' </summary>
    Private Class ConsolidatedRecordComparer
        Implements IComparer(Of ConsolidatedRecord)

        Public Function Compare(x As ConsolidatedRecord, y As ConsolidatedRecord) As Integer _
            Implements IComparer(Of ConsolidatedRecord).Compare

            If x.HasTimestamp AndAlso Not y.HasTimestamp Then
                Return -1
            End If

            If Not x.HasTimestamp AndAlso y.HasTimestamp Then
                Return 1
            End If

            If x.HasTimestamp AndAlso y.HasTimestamp Then

                Dim timestampComparison As Integer = Date.Compare(x.UtcTimestamp, y.UtcTimestamp)

                If timestampComparison <> 0 Then
                    Return timestampComparison
                End If

            End If

            ' Sequence values are unique, so this tie-break makes the order total, and the output
            ' order is fully fixed even though List.Sort is not stable.
            Return x.Sequence.CompareTo(y.Sequence)

        End Function

    End Class

End Class
