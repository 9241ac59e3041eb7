Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs frmLiveUpdate as Sub Main does, answers its message boxes by clicking their buttons, and
' serves update packages over HTTP on 127.0.0.1.
Module LiveUpdateRun
    Public Const sRegKey As String = "SOFTWARE\DRARONEX"
    Public Const sPassword As String = "vdesk"

    Sub New()
        ' Mono keeps Registry.LocalMachine in this folder: one of the test run's own.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", NewFolderPath())
    End Sub

    ' Writes the settings that the Virtual Desk setup leaves; Nothing for sUrl leaves none at all.
    Public Sub SetSettings(ByVal sUrl As String, ByVal sInstallPath As String, ByVal sEncrypted As String, Optional ByVal sPasswordSetting As String = sPassword)
        Registry.LocalMachine.DeleteSubKeyTree(sRegKey, False)
        If sUrl Is Nothing Then Exit Sub
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey(sRegKey)
            oKey.SetValue("DownloadUrl", sUrl)
            oKey.SetValue("InstallPath", sInstallPath)
            oKey.SetValue("Password", sPasswordSetting)
            oKey.SetValue("Encrypted", sEncrypted)
        End Using
    End Sub

    Public Function GetSetting(ByVal sName As String) As Object
        Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey(sRegKey)
            Return oKey.GetValue(sName)
        End Using
    End Function

    ' Starts the program as Sub Main does and answers each message box, in turn, with the button
    ' named; returns "caption: text" of every box shown, marked when shown off the form's thread.
    ' With bCloseAfter the form is closed once the answers are used up and no box is open.
    Public Function Run(ByVal bCloseAfter As Boolean, ByVal ParamArray sAnswers() As String) As List(Of String)
        Dim oShown As New List(Of String)
        Dim oThread As New Thread(
            Sub()
                Dim oAnswered As New HashSet(Of Form)
                Dim oTimer As New System.Windows.Forms.Timer With {.Interval = 100}
                AddHandler oTimer.Tick,
                    Sub()
                        Dim oBoxes = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible AndAlso Not oAnswered.Contains(f)).ToList()
                        For Each oBox As Form In oBoxes
                            oAnswered.Add(oBox)
                            Dim sText As String = oBox.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oBox)
                            oShown.Add(oBox.Text & ": " & sText & If(oBox.InvokeRequired, " (off the form's thread)", ""))
                            Dim sAnswer As String = If(oShown.Count <= sAnswers.Length, sAnswers(oShown.Count - 1), "")
                            Dim oButtons = oBox.Controls.OfType(Of Button)()
                            Dim oButton As Button = If(oButtons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = sAnswer), oButtons.First())
                            oButton.PerformClick()
                        Next
                        If bCloseAfter AndAlso oBoxes.Count = 0 AndAlso oShown.Count >= sAnswers.Length Then
                            Application.OpenForms.OfType(Of CYDADEX.frmLiveUpdate)().FirstOrDefault(Function(f) f.Visible)?.Close()
                        End If
                    End Sub
                oTimer.Start()
                CYDADEX.Program.Main()
                oTimer.Dispose() ' Mono's timers outlive their thread: this one must not answer the next run's boxes.
            End Sub)
        oThread.SetApartmentState(ApartmentState.STA)
        oThread.Start()
        Assert.True(oThread.Join(30000), "the program did not end; boxes shown: " & String.Join(" | ", oShown))
        Return oShown
    End Function

    Public ReadOnly VirtualDeskExe() As Byte = File.ReadAllBytes(Path.Combine(Path.GetDirectoryName(GetType(LiveUpdateRun).Assembly.Location), "VirtualDesk.exe"))

    Public Function NewFolderPath() As String
        Return Path.Combine(Path.GetTempPath(), "cydadex-" & Guid.NewGuid().ToString("N"))
    End Function

    ' Starts a process under the name given: a copy of sleep, for a minute.
    Public Function StartProcessNamed(ByVal sName As String) As Process
        Dim sFile As String = Path.Combine(NewFolderPath(), sName)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.Copy("/bin/sleep", sFile)
        StartProcessNamed = Process.Start(sFile, "60")
        Thread.Sleep(500) ' until it runs under its own name
    End Function

    ' A zip of the Virtual Desk stand-in and a text file under each name given.
    Public Function Package(ByVal ParamArray sNames() As String) As Byte()
        Using oMemory As New MemoryStream()
            Using oZip As New ZipOutputStream(oMemory)
                oZip.PutNextEntry(New ZipEntry("VirtualDesk.exe"))
                oZip.Write(VirtualDeskExe, 0, VirtualDeskExe.Length)
                For Each sName As String In sNames
                    oZip.PutNextEntry(New ZipEntry(sName))
                    oZip.Write(Encoding.ASCII.GetBytes(sName), 0, sName.Length)
                Next
            End Using
            Return oMemory.ToArray()
        End Using
    End Function

    ' Encrypts as the update packages are: Rijndael with key and IV from the padded password.
    Public Function Encrypt(ByVal oData() As Byte, Optional ByVal sKeyPassword As String = sPassword) As Byte()
        Dim oKey() As Byte = New UnicodeEncoding().GetBytes(sKeyPassword.PadRight(8, "*"c))
        Using oRijndael As New RijndaelManaged()
            Return oRijndael.CreateEncryptor(oKey, oKey).TransformFinalBlock(oData, 0, oData.Length)
        End Using
    End Function

    Public Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function
End Module

' An update server: answers every request with the package, its Content-Length and Last-Modified.
Public Class UpdateServer
    Implements IDisposable

    Public ReadOnly LastModified As Date = New Date(2026, 3, 4, 5, 6, 7, DateTimeKind.Utc)
    Public ReadOnly Url As String
    Private ReadOnly _oListener As New HttpListener()

    Public Sub New(ByVal oPackage() As Byte)
        Dim sPrefix As String = "http://127.0.0.1:" & FreePort() & "/"
        Url = sPrefix & "update.pkg"
        _oListener.Prefixes.Add(sPrefix)
        _oListener.Start()
        Dim oThread As New Thread(
            Sub()
                While _oListener.IsListening
                    Try
                        Dim oResponse As HttpListenerResponse = _oListener.GetContext().Response
                        oResponse.ContentLength64 = oPackage.Length
                        oResponse.AddHeader("Last-Modified", LastModified.ToString("R"))
                        ' In two parts, as a network delivers it: the program reads the rest as it comes.
                        oResponse.OutputStream.Write(oPackage, 0, oPackage.Length \ 2)
                        Thread.Sleep(200)
                        oResponse.OutputStream.Write(oPackage, oPackage.Length \ 2, oPackage.Length - oPackage.Length \ 2)
                        oResponse.Close()
                    Catch ex As Exception
                    End Try
                End While
            End Sub)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _oListener.Close()
    End Sub
End Class
