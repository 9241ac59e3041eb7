Imports System.IO

' Each install copies the package into InstallPath and the program's own folder, which under
' dotnet test is the test host's: what it puts there is removed after each test.
Public Class InstallTests
    Implements IDisposable

    ''' <summary>
    ''' Each test points InstallPath at this folder path, which is new for each test instance.
    ''' </summary>
    Private ReadOnly _sInstallPath As String = NewFolderPath()
    ''' <summary>
    ''' The test expects the started VirtualDesk to run in the program's own folder, so its log is
    ''' looked for there.
    ''' </summary>
    Private ReadOnly _sLog As String = Path.Combine(Application.StartupPath, "VirtualDesk.log")
    ''' <summary>
    ''' Yes answers the install question and OK answers the close prompt; the order matches
    ''' _oQuestions.
    ''' </summary>
    Private ReadOnly _oAnswers() As String = {"Yes", "OK"}
    ''' <summary>
    ''' The exact box texts, misspellings included, because the comparisons are literal.
    ''' </summary>
    Private ReadOnly _oQuestions() As String = {"Virutal Desk: New update is available. Do you whant Install", "Virtual Desk: Close Virtual Desk Application Before Press OK."}

    ''' <summary>
    ''' File.Delete does nothing when a file is absent, so a test that installed nothing is still
    ''' disposed without error.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(_sLog)
        File.Delete(Path.Combine(Application.StartupPath, "VirtualDesk.exe"))
    End Sub

    Private Sub AssertVirtualDeskInstalledAndStarted()
        Assert.Equal(VirtualDeskExe, File.ReadAllBytes(Path.Combine(_sInstallPath, "VirtualDesk.exe")))
        For i As Integer = 1 To 100
            If File.Exists(_sLog) AndAlso Process.GetProcessesByName("VirtualDesk").Length = 0 Then Exit Sub
            Threading.Thread.Sleep(100)
        Next
        Assert.Fail("VirtualDesk.exe did not run to its end")
    End Sub

    <Fact>
    Public Sub InstallsAnEncryptedPackageAndRecordsTheUpdate()
        ' Kept in a variable so its encrypted length can be compared with the stored
        ' ContentLength.
        Dim oPackage() As Byte = Encrypt(Package())
        Using oServer As New UpdateServer(oPackage)
            SetSettings(oServer.Url, _sInstallPath, "1")
            Assert.Equal(_oQuestions, Run(False, _oAnswers))
            AssertVirtualDeskInstalledAndStarted()
            ' The server sends Last-Modified in UTC, and the stored date is expected in local
            ' time.
            Assert.Equal(oServer.LastModified.ToLocalTime(), CDate(GetSetting("LastUpdateDate")))
            ' Both sides are compared as text, whatever type the setting is stored as.
            Assert.Equal(oPackage.Length.ToString(), GetSetting("ContentLength").ToString())

            ' A second start finds the same package and ends with no question.
            Assert.Empty(Run(False))
        End Using
    End Sub

    <Fact>
    Public Sub APasswordOfMoreThanEightCharactersDecryptsWithItsFirstEight()
        ' The package is encrypted with "vdesk-lo", the first eight characters of the
        ' twelve-character setting, so the install succeeds only if the rest are ignored.
        Using oServer As New UpdateServer(Encrypt(Package(), "vdesk-lo"))
            SetSettings(oServer.Url, _sInstallPath, "1", "vdesk-longer")
            Assert.Equal(_oQuestions, Run(False, _oAnswers))
            AssertVirtualDeskInstalledAndStarted()
        End Using
    End Sub

    <Fact>
    Public Sub InstallsAPackageThatIsNotEncryptedWhenEncryptedIsZero()
        Using oServer As New UpdateServer(Package())
            ' With Encrypted set to "0", the downloaded bytes must be taken as a plain zip.
            SetSettings(oServer.Url, _sInstallPath, "0")
            Assert.Equal(_oQuestions, Run(False, _oAnswers))
            AssertVirtualDeskInstalledAndStarted()
        End Using
    End Sub

    <Fact>
    Public Sub SkipsAZipEntryThatWouldLandOutsideTheTemporaryFolder()
        ' A unique name, so a file of that name in the temp folder could only come from this
        ' package.
        Dim sOutside As String = Path.GetFileName(NewFolderPath()) & ".txt"
        ' The entry ../name points one level above the folder the package is extracted into.
        Using oServer As New UpdateServer(Package("../" & sOutside))
            SetSettings(oServer.Url, _sInstallPath, "0")
            Assert.Equal(_oQuestions, Run(False, _oAnswers))
            AssertVirtualDeskInstalledAndStarted()
        End Using
        ' With the extraction folder under the temp path, the ../ entry would have landed here.
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), sOutside)))
        Assert.Equal({"VirtualDesk.exe"}, Directory.GetFiles(_sInstallPath).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub AFileThatCannotBeCopiedShowsTheErrorAndRecordsNoUpdate()
        ' Created first so that the locked file can be opened inside it.
        Directory.CreateDirectory(_sInstallPath)
        ' FileShare.None holds the target file open without sharing, so the program's copy onto it
        ' fails.
        Using oServer As New UpdateServer(Package()), oLocked As New FileStream(Path.Combine(_sInstallPath, "VirtualDesk.exe"), FileMode.Create, FileAccess.Write, FileShare.None)
            SetSettings(oServer.Url, _sInstallPath, "0")
            ' A third OK answers the error box that follows the two questions.
            Dim oShown As List(Of String) = Run(False, "Yes", "OK", "OK")
            Assert.Equal(_oQuestions, oShown.Take(2))
            Assert.Equal(3, oShown.Count)
            ' The error text ends with the path that could not be written.
            Assert.EndsWith(Path.Combine(_sInstallPath, "VirtualDesk.exe"), oShown(2))
        End Using
        Assert.Null(GetSetting("LastUpdateDate"))
    End Sub

    <Fact>
    Public Sub ARunningVirtualDeskIsClosedAndNothingInstalled()
        ' A copy of sleep named VirtualDesk stands for a running instance.
        Using oRunning As Process = StartProcessNamed("VirtualDesk"), oServer As New UpdateServer(Package())
            SetSettings(oServer.Url, _sInstallPath, "0")
            ' A VirtualDesk process is found, so a third prompt asks to close it; Run(True) then
            ' closes the form once the three answers are used.
            Assert.Equal(_oQuestions.Concat({"Virtual Desk: Close Virtual Desk Application. Before Press OK"}), Run(True, "Yes", "OK", "OK"))
            ' The run must end that process, and the test waits up to 10 s for it to exit.
            Assert.True(oRunning.WaitForExit(10000))
        End Using
        Assert.Empty(Directory.GetFileSystemEntries(_sInstallPath))
        Assert.Null(GetSetting("LastUpdateDate"))
    End Sub
End Class
