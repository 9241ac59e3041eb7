Imports System.IO

Public Class CheckForUpdateTests
    ''' <summary>
    ''' Each test instance gets its own new folder path under the temp path, so nothing from an
    ''' earlier run is in it.
    ''' </summary>
    Private ReadOnly _sInstallPath As String = NewFolderPath()

    <Fact>
    Public Sub AnswerNoEndsWithNothingInstalled()
        Using oServer As New UpdateServer(Encrypt(Package()))
            SetSettings(oServer.Url, _sInstallPath, "1")
            ' The server answers, so the program asks to install; answering No must end the run
            ' after that single question.
            Assert.Equal({"Virutal Desk: New update is available. Do you whant Install"}, Run(False, "No"))
        End Using
        Assert.Empty(Directory.GetFileSystemEntries(_sInstallPath))
        ' No LastUpdateDate means the declined update was not recorded.
        Assert.Null(GetSetting("LastUpdateDate"))
    End Sub

    <Fact>
    Public Sub AnUnreachableServerShowsTheErrorAndEnds()
        ' FreePort returns a port it has just released, so nothing listens there and the download
        ' fails.
        SetSettings("http://127.0.0.1:" & FreePort() & "/update.pkg", _sInstallPath, "1")
        Dim oShown As List(Of String) = Run(False, "OK")
        Assert.Single(oShown)
        ' The one box shown is the error, not the update question.
        Assert.DoesNotContain("New update", oShown(0))
        Assert.Null(GetSetting("LastUpdateDate"))
    End Sub
End Class
