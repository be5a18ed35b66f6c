Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

' One form at a time: every test shares the Config.ini beside the runner.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Creates frmMain as the program does, with Config.ini in Application.StartupPath, and reaches
''' its controls by name and its private members by reflection.
''' </summary>
Friend Module FormHarness

    Private Const AnyInstanceMember As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Public ReadOnly ConfigFilePath As String = Path.Combine(Application.StartupPath, "Config.ini")

    Public Function NewHistoryDirectory(ParamArray sourceFiles() As String) As String

        ' sourceFiles holds pairs of file name and content.
        Dim historyDirectory As String = Path.Combine(Path.GetTempPath(), "history-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(historyDirectory)

        For index As Integer = 0 To sourceFiles.Length - 1 Step 2
            File.WriteAllText(Path.Combine(historyDirectory, sourceFiles(index)), sourceFiles(index + 1))
        Next

        Return historyDirectory

    End Function

    Public Sub WriteConfig(ParamArray configLines() As String)
        File.WriteAllLines(ConfigFilePath, configLines)
    End Sub

    Public Function CreateForm(ownerCallsign As String, historyDirectory As String) As frmMain

        WriteConfig("OwnerCallsign=" & ownerCallsign, "HistoryDirectory=" & historyDirectory)

        ' The worker reports to the thread that started it, as it does under Application.Run.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Return New frmMain()

    End Function

    ''' <summary>Shows the form, which builds the history on start, and waits for that build.</summary>
    Public Function StartForm(ownerCallsign As String, historyDirectory As String) As frmMain

        Dim form As frmMain = CreateForm(ownerCallsign, historyDirectory)
        form.Show()
        WaitForWorker(form)
        Return form

    End Function

    Public Sub WaitForWorker(form As frmMain)

        ' A WithEvents field is compiled as a property.
        Dim worker As ComponentModel.BackgroundWorker =
            DirectCast(GetType(frmMain).GetProperty("historyWorker", AnyInstanceMember).GetValue(form), ComponentModel.BackgroundWorker)
        Dim deadline As Date = Date.Now.AddSeconds(30)

        ' "Ready" stays until the Shown handler has started the first build.
        Do While worker.IsBusy OrElse StatusLabel(form, "tslStatus").Text = "Ready"
            If Date.Now > deadline Then Throw New TimeoutException("The history worker did not finish.")
            Application.DoEvents()
            Thread.Sleep(5)
        Loop

    End Sub

    Public Function FindControl(Of T As Control)(form As frmMain, name As String) As T
        Return DirectCast(form.Controls.Find(name, True).Single(), T)
    End Function

    Public Function StatusLabel(form As frmMain, name As String) As ToolStripStatusLabel
        Return GetField(Of ToolStripStatusLabel)(form, name)
    End Function

    Public Function GetField(Of T)(form As frmMain, name As String) As T
        Return DirectCast(GetType(frmMain).GetField(name, AnyInstanceMember).GetValue(form), T)
    End Function

    Public Function CallPrivate(form As frmMain, name As String, ParamArray arguments() As Object) As Object

        Try
            Return GetType(frmMain).GetMethod(name, AnyInstanceMember).Invoke(form, arguments)
        Catch ex As TargetInvocationException
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Throw
        End Try

    End Function

End Module
