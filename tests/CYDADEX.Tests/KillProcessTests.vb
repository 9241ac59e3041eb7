''' <summary>
''' Checks KillProcess on a randomly named sleep process: it returns True while one is running and
''' ends it, then returns False once none of that name remains.
''' </summary>
Public Class KillProcessTests
    <Fact>
    Public Sub KillsARunningProcessOfTheNameElseReturnsFalse()
        Dim sName As String = "vdtest" & New Random().Next(100000, 999999)
        Using oForm As New CYDADEX.frmLiveUpdate(), oChild As Process = StartProcessNamed(sName)
            Assert.True(oForm.KillProcess(sName))
            Assert.True(oChild.WaitForExit(10000))
            Assert.False(oForm.KillProcess(sName))
        End Using
    End Sub
End Class
