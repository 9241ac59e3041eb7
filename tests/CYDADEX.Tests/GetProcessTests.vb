Imports System.IO

Public Class GetProcessTests
    <Fact>
    Public Sub KillsARunningProcessOfTheNameElseReturnsFalse()
        Dim sName As String = "vdtest" & New Random().Next(100000, 999999)
        Dim sFile As String = Path.Combine(NewFolderPath(), sName)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.Copy("/bin/sleep", sFile)
        Using oForm As New CYDADEX.frmLiveUpdate(), oChild As Process = Process.Start(sFile, "60")
            Threading.Thread.Sleep(500)
            Assert.True(oForm.getProcess(sName))
            Assert.True(oChild.WaitForExit(10000))
            Assert.False(oForm.getProcess(sName))
        End Using
    End Sub
End Class
