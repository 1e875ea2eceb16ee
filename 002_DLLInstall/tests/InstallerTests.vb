Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

' Run in HOME, a scratch folder where the Makefile laid the driver package's stand-ins, which
' record in driver.log that they ran.
Public Class InstallerTests
    Implements IDisposable

    ' Answers every modal message box from the test thread's own message loop.
    Private ReadOnly Answer As New Timer With {.Interval = 100}
    ''' <summary>
    ''' Each xUnit test case gets a fresh instance, so Reply starts at Yes and Asked at 0 for every
    ''' case.
    ''' </summary>
    Private Reply As DialogResult = DialogResult.Yes
    Private Asked As Integer

    Public Sub New()
        ' Relative paths such as driver.log resolve in the folder set here, for the whole process.
        Directory.SetCurrentDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        ' Clears the previous case's record; File.Delete does not throw when the file is absent.
        File.Delete("driver.log")
        AddHandler Answer.Tick, AddressOf AnswerBox
        Answer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Answer.Stop()
    End Sub

    Private Sub AnswerBox(sender As Object, e As EventArgs)
        ' Answers at most one modal form per tick, counting it in Asked.
        For Each form As Form In Application.OpenForms
            If form.Modal Then
                Asked += 1
                form.DialogResult = Reply
                Return
            End If
        Next
    End Sub

    Private Shared Function Installer(version As String) As Installer1
        ' The variable is process-wide and set before the constructor runs.
        Environment.SetEnvironmentVariable("WINDOWS_VERSION", version)
        Return New Installer1()
    End Function

    ' What the stand-ins recorded, once Shell's process has had time to run.
    Private Shared Function Ran() As String
        ' Polls 20 times at 100 ms, about 2 seconds. Returning "" after that is what the cases
        ' expecting no run compare against.
        For i = 1 To 20
            If File.Exists("driver.log") Then Return File.ReadAllText("driver.log").Trim()
            Threading.Thread.Sleep(100)
        Next
        Return ""
    End Function

    <Theory>
    <InlineData("5.1", "", "5.01")>
    <InlineData("6.0", "", "6.00")>
    <InlineData("5.1", "de-DE", "5.01")>
    Public Sub GetWinVersionGivesMajorAndMinor(version As String, culture As String, expected As String)
        Dim saved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma, so the third case checks that the result keeps the
        ' dot whatever the thread culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(culture)
        Try
            Assert.Equal(expected, Installer(version).GetWinVersion())
        Finally
            ' Restored because the culture belongs to the thread, which may run later tests.
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    ''' <summary>
    ''' On 6.0 no box appears. On 5.1, Yes leads to a second box and the script, while No ends after
    ''' one box.
    ''' </summary>
    <Theory>
    <InlineData("6.0", DialogResult.Yes, 0, "")>
    <InlineData("5.1", DialogResult.Yes, 2, "install_SubDSP.bat ran")>
    <InlineData("5.1", DialogResult.No, 1, "")>
    Public Sub InstallAsksOnXpAndRunsTheDriverScriptOnYes(version As String, answer As DialogResult, boxes As Integer, script As String)
        Reply = answer
        Installer(version).Install(New Hashtable())
        Assert.Equal(boxes, Asked)
        Assert.Equal(script, Ran())
    End Sub

    <Theory>
    <InlineData("5.1", "drvuninstall.exe ran")>
    <InlineData("6.0", "")>
    Public Sub UninstallStopsTheSyncProgramAndRunsTheDriverUninstaller(version As String, uninstaller As String)
        Dim program As String = Path.GetFullPath("BRIVERIA uFOTO File Sync")
        ' A sleep copy under the sync program's name stays running for 60 seconds unless something
        ' ends it.
        File.Copy("/bin/sleep", program, True)
        Dim sync As Process = Process.Start(program, "60")
        ' Mono's installer host calls the protected step as this does.
        GetType(Installer1).GetMethod("OnBeforeUninstall", BindingFlags.NonPublic Or BindingFlags.Instance) _
            .Invoke(Installer(version), {New Hashtable()})
        ' Passes only if the uninstall step ends that process within 5 seconds.
        Assert.True(sync.WaitForExit(5000))
        Assert.Equal(uninstaller, Ran())
    End Sub
End Class
